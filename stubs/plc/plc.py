#!/usr/bin/python3
"""Stand-in for the PLC on the serial line (a device): a Modbus slave served by Debian's python3-pymodbus.

It makes the cable with socat (a pty pair), links one end as COM1 in the folder given, and serves the other
end as slave 1 at 9600 baud 8N1, RTU framing or ASCII with --ascii. Coils 24..31 start as --coils gives them
(bit 0 is coil 24). Holding registers 28672..28676 are a signal generator: X sweeps from 0 to 470, then
round(100 sin x), round(100 cos x), round(100 sin 2x), round(100 cos 2x) for x = 2 pi X / 470, stored as
16-bit words. Prints "ready" once it serves, and runs until it is stopped.
"""
import argparse
import asyncio
import math
import os
import signal
import subprocess
import sys
import tempfile
import time

from pymodbus.datastore import ModbusSequentialDataBlock, ModbusServerContext, ModbusSlaveContext
from pymodbus.server.async_io import ModbusSerialServer
from pymodbus.transaction import ModbusAsciiFramer, ModbusRtuFramer

REGISTERS = 0x7000
SWEEP = 470


async def generate(slave):
    """Moves the signal on, one step of X every 40 ms."""
    x = 0
    while True:
        angle = 2 * math.pi * x / SWEEP
        values = [x] + [round(100 * f(k * angle)) for k in (1, 2) for f in (math.sin, math.cos)]
        slave.setValues(3, REGISTERS, [v & 0xFFFF for v in values])
        x = 0 if x >= SWEEP else x + 5
        await asyncio.sleep(0.04)


async def serve(args, device):
    coils = [(args.coils >> i) & 1 == 1 for i in range(8)]
    slave = ModbusSlaveContext(co=ModbusSequentialDataBlock(0, [False] * 24 + coils + [False] * 32),
                               hr=ModbusSequentialDataBlock(REGISTERS, [0] * 5), zero_mode=True)
    framer = ModbusAsciiFramer if args.ascii else ModbusRtuFramer
    server = ModbusSerialServer(ModbusServerContext(slaves={1: slave}, single=False), framer, port=device,
                                baudrate=9600, bytesize=8, parity="N", stopbits=1, ignore_missing_slaves=True)
    await server.start()
    print("ready", flush=True)
    await generate(slave)


def main():
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("folder", help="where the cable's end is linked as COM1")
    parser.add_argument("--ascii", action="store_true", help="ASCII framing instead of RTU")
    parser.add_argument("--coils", type=lambda s: int(s, 0), default=0, help="first state of coils 24..31")
    args = parser.parse_args()
    device = os.path.join(tempfile.mkdtemp(prefix="plc-"), "plc")
    com1 = os.path.join(os.path.abspath(args.folder), "COM1")
    signal.signal(signal.SIGTERM, lambda *_: sys.exit(0))
    cable = subprocess.Popen(["socat", "pty,raw,echo=0,link=" + com1, "pty,raw,echo=0,link=" + device])
    try:
        while not (os.path.exists(com1) and os.path.exists(device)):
            time.sleep(0.05)
        asyncio.run(serve(args, device))
    except KeyboardInterrupt:
        pass
    finally:
        cable.terminate()


if __name__ == "__main__":
    sys.exit(main())
