using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.WindowsCE.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ModProComponent.Tests
{
    public class ModProControlTests
    {
        private const int Wait = 5000;

        private static ModProControl Control(string encoding)
        {
            ModProControl control = new ModProControl(new Container());
            control.Ports = "COM1";
            control.QueryInterval = 20;
            control.Timeout = 500;
            control.EncodingType = encoding;
            return control;
        }

        private static int[] Values(ArrayList list)
        {
            // GetDatas returns an ArrayList, and each entry is converted to int whatever boxed
            // type it holds.
            return list.Cast<object>().Select(Convert.ToInt32).ToArray();
        }

        // Hands [function, uid, frame...] to the window as ModProControl does.
        private static void Send(ModProMessageWindow window, params byte[] info)
        {
            // Mirrors SendToWindow. The window here is created on a test thread with no
            // SynchronizationContext, so the message is handled before Send returns and the
            // assertions can follow right away.
            IntPtr buffer = Marshal.AllocHGlobal(info.Length);
            Marshal.Copy(info, 0, buffer, info.Length);
            Message msg = Message.Create(window.Hwnd, ModProMessageWindow.WM_MODPRO_MSG, buffer, (IntPtr)info.Length);
            MessageWindow.SendMessage(ref msg);
            Marshal.FreeHGlobal(buffer);
        }

        private static byte[] Response(ModProControl control, params byte[] reply)
        {
            byte hi = 0xFF, lo = 0xFF;
            control.GetCRC(reply, reply.Length, ref hi, ref lo);
            // Puts function byte 2 and uid 7 ahead of the reply, and appends the reply's CRC, low
            // byte first.
            return new byte[] { 2, 7 }.Concat(reply).Concat(new[] { hi, lo }).ToArray();
        }

        [Fact]
        public void CrcAndLrcOfKnownFrames()
        {
            ModProControl control = Control("RTU");
            byte hi = 0xFF, lo = 0xFF;
            // Length 6 limits the CRC to the six PDU bytes; the trailing 0x55 bytes are not
            // included.
            control.GetCRC(new byte[] { 1, 3, 0, 0, 0, 10, 0x55, 0x55 }, 6, ref hi, ref lo);
            Assert.Equal(new byte[] { 0xC5, 0xCD }, new[] { hi, lo });

            hi = lo = 0xFF;
            // Length 12 covers "010100180008" only: 0x22 summed and negated gives "DE".
            control.GetLRC(Encoding.ASCII.GetBytes("010100180008DE\r\n"), 12, ref hi, ref lo);
            Assert.Equal("DE", "" + (char)hi + (char)lo);
        }

        [Fact]
        public void BadCrcExceptionReplyAndTimeoutRaiseWhatTheWindowSays()
        {
            ModProControl control = Control("RTU");
            ModProMessageWindow window = new ModProMessageWindow(control);
            List<string> raised = new List<string>();
            control.DataReceived += e => raised.Add("data " + e.GetUid());
            control.WordDataReceived += e => raised.Add("words " + e.GetUid());
            control.RecvError += e => raised.Add("error " + e.GetUid());
            control.RecvTimeout += e => raised.Add("timeout " + e.GetUid());

            // Slave 1, function 3, byte count 2 and one register 0x1234 raise DataReceived and
            // then WordDataReceived, both tagged with uid 7.
            byte[] good = Response(control, 1, 3, 2, 0x12, 0x34);
            Send(window, good);
            Assert.Equal(new[] { "data 7", "words 7" }, raised);

            raised.Clear();
            byte[] bad = (byte[])good.Clone();
            // Flipping the last CRC byte leaves RecvError as the only event.
            bad[bad.Length - 1] ^= 0xFF;
            Send(window, bad);
            Assert.Equal(new[] { "error 7" }, raised);

            raised.Clear();
            // An exception reply, function 0x83 with code 2, raises DataReceived and then
            // RecvError.
            Send(window, Response(control, 1, 0x83, 2));
            Assert.Equal(new[] { "data 7", "error 7" }, raised);

            raised.Clear();
            // Function byte 3 with uid 7 and no frame raises RecvError alone.
            Send(window, 3, 7);
            Assert.Equal(new[] { "error 7" }, raised);

            // An ASCII reply whose function code has a hex letter: write multiple coils (0F).
            raised.Clear();
            control.EncodingType = "ASCII";
            // The LRC is valid: 01 + 0F + 00 + 18 + 00 + 08 = 0x30, and 0x100 - 0x30 = 0xD0.
            Send(window, new byte[] { 2, 7 }.Concat(Encoding.ASCII.GetBytes(":010F00180008D0\r\n")).ToArray());
            Assert.Equal(new[] { "data 7" }, raised);
        }

        [Theory]
        [InlineData("RTU", "")]
        [InlineData("ASCII", "--ascii")]
        public void AutoWordReadGetsTheSignedSignal(string encoding, string options)
        {
            using (new Plc(options))
            {
                ModProControl control = Control(encoding);
                BlockingCollection<int[]> words = new BlockingCollection<int[]>();
                control.WordDataReceived += e => words.Add(Values(e.GetDatas()));
                control.InitialIzeModProS();
                control.AutoWordRead(1, 1, 28672, 5);
                try
                {
                    int[] read;
                    Assert.True(words.TryTake(out read, Wait));
                    // The test expects word 0 to set an angle of 2π·word0/470, and the next four
                    // words to be 100·sin and 100·cos of that angle and of twice it, rounded.
                    double angle = 2 * Math.PI * read[0] / 470;
                    int[] signal = { read[0], (int)Math.Round(100 * Math.Sin(angle)), (int)Math.Round(100 * Math.Cos(angle)),
                                     (int)Math.Round(100 * Math.Sin(2 * angle)), (int)Math.Round(100 * Math.Cos(2 * angle)) };
                    // Registers come back as unsigned 16-bit values, so a negative expectation
                    // such as -1 is masked to 65535.
                    Assert.Equal(signal.Select(v => v & 0xFFFF), read);
                }
                finally
                {
                    control.Close();
                }
            }
        }

        [Theory]
        [InlineData("RTU", "", 22, 10, false, new[] { 0x94, 2 })]
        [InlineData("ASCII", "--ascii", 16, 16, false, new[] { 0, 0xA5 })]
        [InlineData("RTU", "", 22, 10, true, new[] { 0x94, 2 })]
        [InlineData("ASCII", "--ascii", 16, 16, true, new[] { 0, 0xA5 })]
        public void AutoBitReadKeepsOnlyTheCoilsAskedFor(string encoding, string options, int start, int count, bool serial, int[] expected)
        {
            using (new Plc(options + " --coils 0xA5"))
            {
                ModProControl control = Control(encoding);
                BlockingCollection<int[]> bits = new BlockingCollection<int[]>();
                control.BitDataReceived += e => bits.Add(Values(e.GetDatas()));
                control.InitialIzeModProS();
                // Set before AutoBitRead, so even the first reply is handled with this setting.
                control.bUseSerial = serial;
                control.AutoBitRead(1, 1, start, count);
                try
                {
                    int[] read;
                    for (int poll = 0; poll < 2; poll++)
                    {
                        // Two consecutive polls must both give the same values.
                        Assert.True(bits.TryTake(out read, Wait));
                        Assert.Equal(expected, read);
                    }
                }
                finally
                {
                    control.Close();
                }
            }
        }

        [Fact]
        public void ManualBitWriteIsSeenByTheNextPoll()
        {
            using (new Plc("--coils 0xA5"))
            {
                ModProControl control = Control("RTU");
                BlockingCollection<int> bits = new BlockingCollection<int>();
                control.BitDataReceived += e => bits.Add(Convert.ToInt32(e.GetDatas()[0]));
                control.InitialIzeModProS();
                control.AutoBitRead(1, 1, 24, 8);
                try
                {
                    int read;
                    Assert.True(bits.TryTake(out read, Wait));
                    Assert.Equal(0xA5, read);
                    // Turning coil 31 off clears bit 7 of that byte (24 + 7), so 0xA5 becomes
                    // 0x25.
                    control.ManualBitWrite(2, 1, 31, false);
                    // A read already sent, or the next one in the rotation, may still report 0xA5,
                    // so the loop waits until the value changes.
                    while (read == 0xA5)
                        Assert.True(bits.TryTake(out read, Wait));
                    Assert.Equal(0x25, read);
                }
                finally
                {
                    control.Close();
                }
            }
        }

        [Fact]
        public void SlaveThatDoesNotAnswerTimesOut()
        {
            using (new Plc(""))
            {
                ModProControl control = Control("RTU");
                BlockingCollection<int> timeouts = new BlockingCollection<int>();
                bool answered = false, failed = false;
                control.RecvTimeout += e => timeouts.Add(e.GetUid());
                control.DataReceived += e => answered = true;
                control.RecvError += e => failed = true;
                control.InitialIzeModProS();
                control.AutoWordRead(1, 2, 28672, 5);
                try
                {
                    int uid;
                    Assert.True(timeouts.TryTake(out uid, Wait));
                    // The timeout carries uid 1, the tag given to AutoWordRead.
                    Assert.Equal(1, uid);
                    Assert.False(answered);
                    Assert.False(failed);
                }
                finally
                {
                    control.Close();
                }
            }
        }
    }
}
