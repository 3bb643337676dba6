/*
 * Runs a Modbus master over a serial port. InitialIzeModProS opens the port, creates the message
 * window and starts a background poll thread. Each turn of the loop takes one request: a queued
 * one-shot write if there is one, otherwise the next repeated read in round-robin order.
 * BuildRequest has already framed each request as RTU with a CRC or as ASCII with an LRC. Query
 * hands the frame to the window, collects the reply until it is complete or Timeout runs out, and
 * hands either the reply or a timeout to the window; the window in turn raises the events through
 * the public Invoke methods. Both request collections are guarded by a single lock on
 * m_AutoRequests.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using Microsoft.WindowsCE.Forms;

namespace ModProComponent
{
    /// <summary>
    /// 数据通信服务的事件
    /// </summary>
    /// <param name="e">事件参数</param>
    public delegate void ModProEventHandler(ModProEventArgs e);

    /// <summary>
    /// ModProControl: 串口上的Modbus主站组件
    /// One request at a time: the query goes to the message window, which writes it to UartPort; the reply,
    /// or a timeout, goes to the window too, which raises the events on the thread that created it.
    /// </summary>
    public class ModProControl : Component
    {
        private string ports = "COM1"; //串口名称
        /// <summary>
        /// PollLoop sleeps this long after every turn, including idle turns with nothing to send.
        /// </summary>
        private int queryInterval = 20; //两次请求之间的间隔(ms)
        /// <summary>
        /// The ReadReply deadline starts only after the query has been handed to the window and the
        /// window has finished with it.
        /// </summary>
        private int timeout = 500; //等待响应的时间(ms)
        private string encodingType = "RTU"; //RTU, ASC或ASCII

        public SerialPort UartPort; //串口
        public bool bUseSerial = false; //false: 线圈响应按请求的线圈数量截断

        private ModProMessageWindow m_MessageWindow;
        /// <summary>
        /// Written by Close on the caller's thread and read by the poll thread in PollLoop and
        /// ReadReply.
        /// </summary>
        private volatile bool m_bRunning;
        private readonly List<Request> m_AutoRequests = new List<Request>(); //反复发送的请求
        /// <summary>
        /// Guarded by the lock on m_AutoRequests, not by a lock of its own.
        /// </summary>
        private readonly Queue<Request> m_ManualRequests = new Queue<Request>(); //只发送一次的请求

        public event ModProEventHandler DataReceived; //收到完整的响应包
        public event ModProEventHandler BitDataReceived; //收到线圈数据
        public event ModProEventHandler WordDataReceived; //收到寄存器数据
        public event ModProEventHandler RecvError; //响应包错误
        public event ModProEventHandler RecvTimeout; //响应超时

        /// <summary>
        /// Uid is the caller's tag, handed back with the events. SendToWindow keeps only its low
        /// byte, so 256 arrives as 0. Frame is the complete byte sequence put on the wire.
        /// </summary>
        private class Request
        {
            public int Uid;
            public byte[] Frame;
        }

        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="container">容器</param>
        public ModProControl(IContainer container)
        {
            // Adding the component to the container ties its disposal to the container.
            container.Add(this);
        }

        public string Ports
        {
            get { return ports; }
            set { ports = value; }
        }

        public int QueryInterval
        {
            get { return queryInterval; }
            set { queryInterval = value; }
        }

        public int Timeout
        {
            get { return timeout; }
            set { timeout = value; }
        }

        public string EncodingType
        {
            get { return encodingType; }
            set { encodingType = value; }
        }

        private bool IsAscii
        {
            // The comparison ignores case, so "asc" and "Ascii" select ASCII; any other value,
            // including "RTU", selects RTU framing.
            get { return encodingType.ToUpper() == "ASC" || encodingType.ToUpper() == "ASCII"; }
        }

        /// <summary>
        /// 打开串口(9600, 8N1), 创建消息窗口并开始轮询
        /// </summary>
        public void InitialIzeModProS()
        {
            // Baud rate and framing are fixed; only the port name is configurable. If Open throws,
            // no window is created and no poll thread is started.
            UartPort = new SerialPort(ports, 9600, Parity.None, 8, StopBits.One);
            UartPort.Open();
            // The window has to exist before the poll thread starts, because Query sends to its
            // Hwnd.
            m_MessageWindow = new ModProMessageWindow(this);
            m_bRunning = true;
            Thread poll = new Thread(PollLoop);
            // A background thread does not keep the process alive after the foreground threads
            // end.
            poll.IsBackground = true;
            poll.Start();
        }

        /// <summary>
        /// 反复读取寄存器(3功能码)
        /// </summary>
        public void AutoWordRead(int uid, int slave, int start, int count)
        {
            // Requests can be added before or after InitialIzeModProS. No method removes them, and
            // calling this twice with the same arguments puts the read into the rotation twice.
            lock (m_AutoRequests)
                m_AutoRequests.Add(BuildRequest(uid, slave, ModProMessageWindow.MESSAGE_WORDREAD, start, count));
        }

        /// <summary>
        /// 反复读取线圈(1功能码)
        /// </summary>
        public void AutoBitRead(int uid, int slave, int start, int count)
        {
            lock (m_AutoRequests)
                m_AutoRequests.Add(BuildRequest(uid, slave, ModProMessageWindow.MESSAGE_BITREAD, start, count));
        }

        /// <summary>
        /// 在两次轮询之间写一个线圈(5功能码)
        /// </summary>
        public void ManualBitWrite(int uid, int slave, int coil, bool on)
        {
            // Takes the lock on m_AutoRequests because PollLoop takes the same lock when it
            // dequeues. 0xFF00 is the Modbus value for coil on and 0x0000 for coil off.
            lock (m_AutoRequests)
                m_ManualRequests.Enqueue(BuildRequest(uid, slave, 5, coil, on ? 0xFF00 : 0x0000));
        }

        /// <summary>
        /// 停止轮询, 关闭串口, 释放消息窗口
        /// </summary>
        public void Close()
        {
            // Clearing the flag first ends both PollLoop and a ReadReply in progress. A read or
            // write already on the port fails once the port is closed, and PollLoop catches that
            // failure. The poll thread is not waited for.
            m_bRunning = false;
            if (UartPort != null && UartPort.IsOpen)
                UartPort.Close();
            if (m_MessageWindow != null)
                m_MessageWindow.Dispose();
        }

        /// <summary>
        /// Modbus CRC-16; hi is the byte sent first
        /// </summary>
        public void GetCRC(byte[] frame, int length, ref byte hi, ref byte lo)
        {
            // The register starts from the incoming bytes, with hi as the low half, so the 0xFF,
            // 0xFF that callers pass gives the usual 0xFFFF start. Only the first length bytes are
            // used: for 01 03 00 00 00 0A the tests expect hi = C5 and lo = CD.
            int crc = (lo << 8) | hi;
            for (int i = 0; i < length; i++)
            {
                crc ^= frame[i];
                for (int bit = 0; bit < 8; bit++)
                    crc = (crc & 1) != 0 ? (crc >> 1) ^ 0xA001 : crc >> 1;
            }
            // The low byte of the register is stored in hi, the byte sent first, as RTU puts the
            // CRC low byte on the wire first.
            hi = (byte)crc;
            lo = (byte)(crc >> 8);
        }

        /// <summary>
        /// Modbus LRC over ASCII hex characters; hi and lo are its two hex digit characters
        /// </summary>
        public void GetLRC(byte[] frame, int length, ref byte hi, ref byte lo)
        {
            byte sum = 0;
            // Sums pairs of hex characters modulo 256, so length should cover only the hex body.
            // For "010100180008": 01 + 01 + 00 + 18 + 00 + 08 = 0x22. An odd last character is
            // skipped, and a non-hex pair makes byte.Parse throw.
            for (int i = 0; i + 1 < length; i += 2)
                sum += byte.Parse(Encoding.ASCII.GetString(frame, i, 2), NumberStyles.AllowHexSpecifier);
            // The two's-complement negation gives 0x100 - 0x22 = 0xDE, written as the characters
            // 'D' and 'E'. The incoming hi and lo are ignored.
            string lrc = ((byte)-sum).ToString("X2");
            hi = (byte)lrc[0];
            lo = (byte)lrc[1];
        }

        /// <summary>
        /// The Invoke methods are public so that the message window can raise the events; handlers
        /// run on whatever thread calls them, and nothing happens when an event has no handler.
        /// </summary>
        public void InvokeDataRecv(ModProEventArgs e)
        {
            if (DataReceived != null)
                DataReceived(e);
        }

        public void InvokeBitDataRecv(ModProEventArgs e)
        {
            if (BitDataReceived != null)
                BitDataReceived(e);
        }

        public void InvokeWordDataRecv(ModProEventArgs e)
        {
            if (WordDataReceived != null)
                WordDataReceived(e);
        }

        public void InvokeErrorRecv(ModProEventArgs e)
        {
            if (RecvError != null)
                RecvError(e);
        }

        public void InvokeTimeoutRecv(ModProEventArgs e)
        {
            if (RecvTimeout != null)
                RecvTimeout(e);
        }

        ////
        // 组包: 站号, 功能码, 地址, 数量或值, 再加CRC(RTU)或LRC(ASCII)
        ////
        private Request BuildRequest(int uid, int slave, int function, int address, int value)
        {
            // Address and value go big-endian and are cut to 16 bits, and slave and function to
            // one byte. AutoWordRead(1, 1, 28672, 5) gives 01 03 70 00 00 05.
            byte[] pdu = { (byte)slave, (byte)function, (byte)(address >> 8), (byte)address, (byte)(value >> 8), (byte)value };
            // The 0xFF seed matters only to GetCRC, which starts from these values.
            byte hi = 0xff, lo = 0xff;
            Request request = new Request();
            request.Uid = uid;
            if (IsAscii)
            {
                StringBuilder hex = new StringBuilder();
                foreach (byte b in pdu)
                    hex.Append(b.ToString("X2"));
                // The LRC covers the 12 hex characters of the PDU, not the ':' or the CRLF.
                GetLRC(Encoding.ASCII.GetBytes(hex.ToString()), hex.Length, ref hi, ref lo);
                // The result is 17 bytes: ':', 12 hex characters, 2 LRC characters, then CR and
                // LF.
                request.Frame = Encoding.ASCII.GetBytes(":" + hex + (char)hi + (char)lo + "\r\n");
            }
            else
            {
                GetCRC(pdu, pdu.Length, ref hi, ref lo);
                // The result is 8 bytes: the 6-byte PDU followed by the CRC, low byte first.
                request.Frame = new byte[] { pdu[0], pdu[1], pdu[2], pdu[3], pdu[4], pdu[5], hi, lo };
            }
            return request;
        }

        ////
        // 轮询: 先发送只发一次的请求, 否则依次发送反复的请求
        ////
        private void PollLoop()
        {
            // Advances only when a repeated read is sent. Because the index is taken modulo the
            // current count, reads added while running join the rotation.
            int next = 0;
            while (m_bRunning)
            {
                Request request = null;
                lock (m_AutoRequests)
                {
                    // A queued write goes ahead of the rotation, so it is sent on the next turn.
                    // Each turn sends at most one request.
                    if (m_ManualRequests.Count > 0)
                        request = m_ManualRequests.Dequeue();
                    else if (m_AutoRequests.Count > 0)
                        request = m_AutoRequests[next++ % m_AutoRequests.Count];
                }
                // Query runs outside the lock, so callers adding requests are not held up while
                // the port is in use.
                if (request != null)
                {
                    try
                    {
                        Query(request);
                    }
                    catch (Exception)
                    {
                        //Close()关闭串口时读写失败; 事件处理中的异常不终止轮询
                    }
                }
                Thread.Sleep(queryInterval);
            }
        }

        private void Query(Request request)
        {
            // Drops bytes left over from an earlier late reply, so they are not taken as the start
            // of this one.
            UartPort.DiscardInBuffer();
            // SendToWindow returns only once the window has handled the query, and only then does
            // ReadReply start waiting.
            SendToWindow(ModProMessageWindow.MESSAGE_FUNCTION_QUERY, request.Uid, request.Frame);
            byte[] reply = ReadReply();
            if (reply != null)
                SendToWindow(ModProMessageWindow.MESSAGE_FUNCTION_RESPONSE, request.Uid, reply);
            else
                SendToWindow(ModProMessageWindow.MESSAGE_FUNCTION_TIMEOUT, request.Uid, request.Frame); //超时消息带上请求包, 以通过CRC/LRC验证
        }

        ////
        // 在Timeout内读取完整的响应包, 否则返回null
        ////
        private byte[] ReadReply()
        {
            List<byte> reply = new List<byte>();
            DateTime deadline = DateTime.Now.AddMilliseconds(timeout);
            // Gives up on the deadline or on Close, and returns null in both cases.
            while (m_bRunning && DateTime.Now < deadline)
            {
                int count = UartPort.BytesToRead;
                if (count == 0)
                {
                    // Checks the port every 2 ms while nothing has arrived.
                    Thread.Sleep(2);
                    continue;
                }
                byte[] buffer = new byte[count];
                // Read may return fewer bytes than asked for, so only the returned count is
                // copied.
                count = UartPort.Read(buffer, 0, count);
                for (int i = 0; i < count; i++)
                    reply.Add(buffer[i]);
                // Completeness is checked after each chunk, and any extra bytes past a complete
                // frame stay in the reply.
                if (IsComplete(reply))
                    return reply.ToArray();
            }
            return null;
        }

        private bool IsComplete(List<byte> reply)
        {
            int n = reply.Count;
            // For ASCII, only the trailing CRLF marks the end; the LRC is not checked here.
            if (IsAscii)
                return n >= 3 && reply[n - 2] == '\r' && reply[n - 1] == '\n';
            // Every RTU form below needs at least 5 bytes, so reply[1] and reply[2] can be read
            // safely past this point.
            if (n < 5)
                return false;
            if ((reply[1] & 0x80) != 0) //异常响应: 站号, 功能码|0x80, 异常码, CRC
                return true;
            if (reply[1] <= 4) //读线圈和寄存器: 站号, 功能码, 字节数, 数据, CRC
                return n >= 3 + reply[2] + 2;
            return n >= 8; //写: 站号, 功能码, 地址, 值, CRC
        }

        ////
        // 把[功能, Uid, 数据包]交给消息窗口, 等它在创建它的线程上处理完
        ////
        private void SendToWindow(int function, int uid, byte[] frame)
        {
            // Lays out the data as [function, uid, frame...]; function and uid keep only their low
            // byte.
            byte[] info = new byte[frame.Length + 2];
            info[0] = (byte)function;
            info[1] = (byte)uid;
            Array.Copy(frame, 0, info, 2, frame.Length);
            // The window gets a pointer to an unmanaged copy as WParam and its length as LParam.
            // The buffer is freed once SendMessage returns, which relies on SendMessage waiting
            // until the window has finished with it.
            IntPtr buffer = Marshal.AllocHGlobal(info.Length);
            try
            {
                Marshal.Copy(info, 0, buffer, info.Length);
                Message msg = Message.Create(m_MessageWindow.Hwnd, ModProMessageWindow.WM_MODPRO_MSG, buffer, (IntPtr)info.Length);
                MessageWindow.SendMessage(ref msg);
            }
            finally
            {
                Marshal.FreeHGlobal(buffer);
            }
        }
    }
}
