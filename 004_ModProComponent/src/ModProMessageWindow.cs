/*
 * Handles one custom window message through which the server side hands over a frame: WParam
 * points to the bytes and LParam gives their count, with a message function in byte 0 and a uid in
 * byte 1 ahead of the frame proper. Each message is first checked with CRC or LRC according to
 * m_modProControl.EncodingType. A query is then written to the serial port, and a response is
 * decoded and reported through the data, coil or register events of ModProControl. Errors and
 * timeouts go to the error and timeout events, and m_BitLength carries the coil quantity of a
 * query over to the response under the same uid.
 */
using System;
using System.Collections;
using System.Text;
using Microsoft.WindowsCE.Forms;

namespace ModProComponent
{
    /// <summary>
    /// ModProMessageWindow: WinCE端处理数据通信的窗口句柄封装
    /// </summary>
    public class ModProMessageWindow : MessageWindow
    {
        ////
        // WinCE端时，数据通信的窗口消息和消息识别定义
        ////
        public const int WM_MODPRO_MSG = 0x400 + 1; //自定义数据通信窗口消息
        /// <summary>
        /// Values of byte 0 of a received buffer, which select the branch taken in WndProc; the
        /// error value is not read from the buffer but assigned locally when the length or checksum
        /// check fails.
        /// </summary>
        internal const int MESSAGE_FUNCTION_QUERY = 1; //服务端发送的通信数据包
        internal const int MESSAGE_FUNCTION_RESPONSE = 2; //服务端接收的通信数据包
        internal const int MESSAGE_FUNCTION_TIMEOUT = 3; //服务端通信超时
        private const int MESSAGE_FUNCTION_MESSAGEERROR = 4; //通信包错误
        /// <summary>
        /// These two are compared with the frame's function code, not with byte 0, so
        /// MESSAGE_WORDREAD sharing the value 3 with MESSAGE_FUNCTION_TIMEOUT causes no clash; only
        /// code 1 and code 3 are decoded further.
        /// </summary>
        internal const int MESSAGE_WORDREAD = 3; //3功能码-读寄存器 
        internal const int MESSAGE_BITREAD = 1;  //1功能码-读线圈

        public ModProControl m_modProControl; //WinCE端的ModProControl
        /// <summary>
        /// Maps uid to the coil quantity of a function-1 query; RTU queries store a boxed ushort
        /// and ASCII queries a boxed int, which is why responses read it back through ToString and
        /// ushort.Parse.
        /// </summary>
        public Hashtable m_BitLength; //记录服务端通信请求的线圈数量

        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="cModPro"></param>
        public ModProMessageWindow(ModProControl cModPro)
        {
            // The control supplies EncodingType, the checksum routines, the serial port and the
            // event raisers used in WndProc.
            m_modProControl = cModPro;
            m_BitLength = new Hashtable();
        }
               
        /// <summary>
        /// 处理窗口产生的所有消息
        /// </summary>
        /// <param name="msg">消息</param>
        protected override void WndProc(ref Microsoft.WindowsCE.Forms.Message msg)
        {
            int iFrameLength;
            int iMessageFunction;
            int iUid;

            // Any message other than WM_MODPRO_MSG falls to default and is ignored.
            switch (msg.Msg)
            {
                case WM_MODPRO_MSG: //收到服务端的数据通信包
                    ////
                    // 获取包长度信息
                    ////
                    iFrameLength = msg.LParam.ToInt32();

                    // The bytes are copied into managed memory at once, so everything below works
                    // on Info rather than through the pointer.
                    byte[] Info = new byte[iFrameLength];
                    System.Runtime.InteropServices.Marshal.Copy(msg.WParam, Info, 0, iFrameLength);

                    ////
                    // 获取Uid和Function
                    ////
                    iMessageFunction = Info[0];
                    // The uid is a single byte, so it runs from 0 to 255; it keys m_BitLength and
                    // every event argument.
                    iUid = Info[1];

                    ////
                    // CRC和LRC的验证
                    ////
                    if (iFrameLength > 2)
                    {
                        // An EncodingType other than RTU, ASC or ASCII skips both checks and also
                        // the send and decode branches, so such a message raises an event only if
                        // it is two bytes or shorter or its function byte is the timeout value.
                        if (m_modProControl.EncodingType.ToUpper().CompareTo("RTU") == 0) //CRC验证
                        {
                            // The RTU frame starts after the two header bytes; its byte at
                            // length-2 is compared with CRC_h and its last byte with CRC_l, so the
                            // CRC covers everything before them.
                            byte[] frame = new byte[iFrameLength - 2];
                            for (int i = 2; i < iFrameLength; i++)
                                frame[i - 2] = Info[i];
                            byte CRC_h = 0xff, CRC_l = 0xff;
                            m_modProControl.GetCRC(frame, frame.Length - 2, ref CRC_h, ref CRC_l);

                            // The check runs whatever byte 0 says, so a timeout message longer
                            // than two bytes also needs a valid checksum to be reported as a
                            // timeout; a mismatch means a query is not written and a response
                            // raises only the error event.
                            if (frame[frame.Length - 2] != CRC_h || frame[frame.Length - 1] != CRC_l)
                            {
                                iMessageFunction = MESSAGE_FUNCTION_MESSAGEERROR; //数据包错误
                            }
                        }
                        else if (m_modProControl.EncodingType.ToUpper().CompareTo("ASC") == 0 ||
                                 m_modProControl.EncodingType.ToUpper().CompareTo("ASCII") == 0) //LRC验证
                        {
                            // For ASCII the byte at index 2 is left out of the LRC input as well,
                            // and so are the last four bytes of what remains: the first two of
                            // them hold the LRC as two characters and the final two are not
                            // checked.
                            byte[] frame = new byte[iFrameLength - 3];
                            for (int i = 3; i < iFrameLength; i++)
                                frame[i - 3] = Info[i];
                            byte LRC_h = 0xff, LRC_l = 0xff;
                            m_modProControl.GetLRC(frame, frame.Length - 4, ref LRC_h, ref LRC_l);
                            // The computed LRC characters are compared in upper case, so
                            // lower-case hex letters in the received LRC count as a mismatch.
                            if (frame[frame.Length - 4] != char.ToUpper((char)LRC_h) ||
                                frame[frame.Length - 3] != char.ToUpper((char)LRC_l))
                            {
                                iMessageFunction = MESSAGE_FUNCTION_MESSAGEERROR; //数据包错误
                            }
                        }
                    }
                    else
                    {
                        // Two bytes or fewer carry no frame; such a message takes the error path
                        // whatever byte 0 says, timeout included.
                        iMessageFunction = MESSAGE_FUNCTION_MESSAGEERROR; //数据包错误
                    }

                    ////
                    // 请求数据通信或通过串口进行设备端数据通信
                    ////
                    if (iMessageFunction == MESSAGE_FUNCTION_QUERY)
                    {
                        // For RTU the frame after the header is binary: byte 3 is the function
                        // code and bytes 6 and 7 the big-endian coil quantity of a read request.
                        if (m_modProControl.EncodingType.ToUpper().CompareTo("RTU") == 0) //RTU方式下，发送完整的通信数据包
                        {
                            if (Info[3] == MESSAGE_BITREAD) //记录为读取线圈状态请求的长度
                            {
                                // Example: quantity bytes 0x00 0x0A give a bitlength of 10, which
                                // later trims the response to one whole byte plus two bits.
                                ushort bitlength = (ushort)((Info[6] << 8) | Info[7]);
                                // Assigning through the indexer replaces any entry left under the
                                // same uid instead of throwing on a duplicate key.
                                m_BitLength[iUid] = bitlength;
                            }

                            // Only the frame goes out; the function and uid bytes stay in this
                            // process.
                            m_modProControl.UartPort.Write(Info, 2, iFrameLength - 2);
                        }
                        else if (m_modProControl.EncodingType.ToUpper().CompareTo("ASC") == 0 ||
                                 m_modProControl.EncodingType.ToUpper().CompareTo("ASCII") == 0) //ASCII方式下，发送去除Uid和Function后的数据包
                        {
                            // In ASCII the frame is text: characters 3 and 4 hold the function
                            // code and characters 9 to 12 the coil quantity, all read as hex.
                            string frame = Encoding.ASCII.GetString(Info, 2, iFrameLength - 2);
                            if (int.Parse(frame.Substring(3, 2), System.Globalization.NumberStyles.AllowHexSpecifier) == MESSAGE_BITREAD) //记录为读取线圈状态请求的长度
                            {
                                m_BitLength[iUid] = int.Parse(frame.Substring(9, 4), System.Globalization.NumberStyles.AllowHexSpecifier);
                            }

                            // The string overload writes the text, whereas the RTU branch writes
                            // raw bytes.
                            m_modProControl.UartPort.Write(frame);
                        }
                    }
                    // 服务端回复了通信数据包
                    else if (iMessageFunction == MESSAGE_FUNCTION_RESPONSE)
                    {
                        ////
                        // RTU方式
                        ////
                        if (m_modProControl.EncodingType.ToUpper().CompareTo("RTU") == 0)
                        {
                            //复制响应数据包到引发事件的参数中(包含Function和Uid)
                            ArrayList resdata = new ArrayList();
                            // The data event gets the whole buffer, header bytes included, so its
                            // index 3 is the function code and index 4 the byte count.
                            for (int i = 0; i < Info.Length; i++)
                                resdata.Add(Info[i]);
                            ModProEventArgs args = new ModProEventArgs(iUid, resdata);

                            // Raised before the byte count is checked, so listeners also receive
                            // replies that go on to raise the error event.
                            m_modProControl.InvokeDataRecv(args); //引发数据接收事件

                            //字节计数之后需包含完整的数据区和2字节CRC
                            bool bCountValid = Info.Length > 4 && 5 + Info[4] + 2 <= Info.Length;

                            ////
                            // 收到功能码为0x01、0x02的读取线圈状态的Response
                            ////
                            if (!bCountValid)
                            {
                                // A short reply drops the stored coil quantity and raises the
                                // error event with the timeout flag false; example: a byte count
                                // of 4 in a 9-byte buffer needs 5 + 4 + 2 = 11 bytes and fails.
                                m_BitLength.Remove(iUid);
                                ModProEventArgs errArgs = new ModProEventArgs(iUid, false);
                                m_modProControl.InvokeErrorRecv(errArgs);
                            }
                            else if (Info[3] == MESSAGE_BITREAD)
                            {
                                //复制线圈响应数据包到引发事件的参数中(仅包含响应的线圈数据)
                                ArrayList bitdata = new ArrayList();

                                // Over Ethernet the reply is cut to the requested coil count,
                                // using the quantity saved when the query passed through; this
                                // needs an entry for iUid in m_BitLength.
                                if (m_modProControl.bUseSerial == false) //请求为以太网方式，需要截断Buf
                                {
                                    ushort bitlength = ushort.Parse(m_BitLength[iUid].ToString());
                                    m_BitLength.Remove(iUid);

                                    // Example: 10 coils give wholeBytes 1 and restBits 2; with a
                                    // byte count of 2, pos is 6, the loop copies Info[5] only and
                                    // the switch adds Info[6] & 0x03.
                                    int wholeBytes = bitlength / 8; //参考线圈长度需要发送的整字节数
                                    int restBits = bitlength % 8; //取数后剩余的位数
                                    int pos = 5 + Info[4] - 1;//返回Buf中线圈数据的最后一个字节
                                    if (wholeBytes > 0)
                                    {
                                        // When restBits is 0 the loop runs through pos itself, so
                                        // 16 coils copy Info[5] and Info[6] and the switch adds
                                        // nothing; with fewer than 8 coils the loop is skipped and
                                        // only the masked byte is added.
                                        for (int i = 5; i <= (pos - (restBits == 0 ? 0 : 1)); i++)
                                        {
                                            bitdata.Add(Info[i]);
                                        }
                                    }
                                    switch (restBits)
                                    {
                                        // Masking keeps the low restBits bits of the last byte;
                                        // the result is an int, so this last element is a boxed
                                        // int while the earlier elements are boxed bytes.
                                        case 1: { bitdata.Add(Info[pos] & 0x01); break; }
                                        case 2: { bitdata.Add(Info[pos] & 0x03); break; }
                                        case 3: { bitdata.Add(Info[pos] & 0x07); break; }
                                        case 4: { bitdata.Add(Info[pos] & 0x0F); break; }
                                        case 5: { bitdata.Add(Info[pos] & 0x1F); break; }
                                        case 6: { bitdata.Add(Info[pos] & 0x3F); break; }
                                        case 7: { bitdata.Add(Info[pos] & 0x7F); break; }
                                    }
                                }
                                else //通过串口与EK230D设备通信，直接获取线圈数据包
                                {
                                    // Over the serial port every data byte is passed on unchanged,
                                    // and the stored quantity stays in m_BitLength until it is
                                    // replaced or removed.
                                    for (int i = 5; i < 5 + Info[4]; i++)
                                    {
                                        bitdata.Add(Info[i]);
                                    }
                                }

                                ModProEventArgs bitArgs = new ModProEventArgs(iUid, bitdata);
                                m_modProControl.InvokeBitDataRecv(bitArgs); //引发线圈数据接收事件
                            }
                            ////
                            // 收到功能码为0x03、0x04的读取寄存器内容的Response
                            ////
                            else if (Info[3] == MESSAGE_WORDREAD)
                            {
                                //获取寄存器响应的数据包
                                ArrayList worddata = new ArrayList();
                                // Registers arrive as big-endian pairs: bytes 0x01 0x2C become
                                // 300.
                                for (int i = 5; i < 5 + Info[4]; i += 2)
                                {
                                    worddata.Add((ushort)((Info[i] << 8) | Info[i + 1]));
                                }

                                ModProEventArgs wordArgs = new ModProEventArgs(iUid, worddata);
                                m_modProControl.InvokeWordDataRecv(wordArgs); //引发寄存器数据接收事件
                            }
                        }

                        ////
                        // ASC或ASCII方式
                        ////
                        else if (m_modProControl.EncodingType.ToUpper().CompareTo("ASC") == 0 ||
                                 m_modProControl.EncodingType.ToUpper().CompareTo("ASCII") == 0)
                        {
                            // Info[2] comes before the address, so characters 5 and 6 hold the
                            // function code, read from the raw text rather than the decoded bytes.
                            int iFunCode = int.Parse(Encoding.ASCII.GetString(Info, 5, 2), System.Globalization.NumberStyles.AllowHexSpecifier);//ASCII记录的功能码

                            string frame = Encoding.ASCII.GetString(Info, 2, iFrameLength - 2);

                            //复制响应数据包到引发事件的参数中(包含Function和Uid)
                            byte[] Ascresdata = new byte[(iFrameLength - 3) / 2 + 1];

                            // Decoding starts at index 2 so Ascresdata follows the RTU buffer
                            // layout: function, uid, address, function code, byte count, data,
                            // then one LRC byte where RTU has two CRC bytes.
                            int u = 2;
                            Ascresdata[0] = (byte)iMessageFunction; Ascresdata[1] = (byte)iUid;
                            // Hex pairs are read from character 1 up to the last two characters;
                            // example: reading two registers gives 16 hex characters, a frame
                            // length of 19 and iFrameLength 21, so Ascresdata has (21 - 3) / 2 + 1
                            // = 10 bytes.
                            for (int i = 1; i < frame.Length - 2; i = i + 2)
                            {
                                Ascresdata[u++] = byte.Parse(frame.Substring(i, 2), System.Globalization.NumberStyles.AllowHexSpecifier);
                            }

                            ArrayList resdata = new ArrayList();
                            for (int i = 0; i < Ascresdata.Length; i++)
                                resdata.Add(Ascresdata[i]);
                            ModProEventArgs args = new ModProEventArgs(iUid, resdata);
                            // As in RTU, the data event fires before the byte count is checked.
                            m_modProControl.InvokeDataRecv(args);

                            //字节计数之后需包含完整的数据区和1字节LRC
                            bool bAscCountValid = Ascresdata.Length > 4 && 5 + Ascresdata[4] + 1 <= Ascresdata.Length;

                            // In the 10-byte example the check needs 5 + 4 + 1 = 10 bytes and
                            // passes; on failure the error event fires and bAscCountValid keeps
                            // both decode branches below from running.
                            if (!bAscCountValid)
                            {
                                m_BitLength.Remove(iUid);
                                ModProEventArgs errArgs = new ModProEventArgs(iUid, false);
                                m_modProControl.InvokeErrorRecv(errArgs);
                            }

                            ////////
                            // 收到功能码为1、2的读取线圈状态的Response
                            ////////
                            if (bAscCountValid && iFunCode == MESSAGE_BITREAD)
                            {
                                //复制线圈响应数据包到引发事件的参数中(仅包含响应的线圈数据)
                                ArrayList bitdata = new ArrayList();
                                // Same trimming as in RTU; the offsets into Ascresdata match those
                                // into Info because the layouts match.
                                if (m_modProControl.bUseSerial == false) //请求为以太网方式，需要截断Buf
                                {
                                    ushort bitlength = ushort.Parse(m_BitLength[iUid].ToString());
                                    m_BitLength.Remove(iUid);

                                    int wholeBytes = bitlength / 8;//参考线圈长度需要发送的整字节数
                                    int restBits = bitlength % 8; //取数后剩余的位数
                                    int pos = 5 + Ascresdata[4] - 1;//返回Buf中线圈数据的最后一个字节
                                    if (wholeBytes > 0)
                                    {
                                        for (int i = 5; i <= (pos - (restBits == 0 ? 0 : 1)); i++)
                                        {
                                            bitdata.Add(Ascresdata[i]);
                                        }
                                    }

                                    // The masked last element is again a boxed int among boxed
                                    // bytes.
                                    switch (restBits)
                                    {
                                        case 1: { bitdata.Add(Ascresdata[pos] & 0x01); break; }
                                        case 2: { bitdata.Add(Ascresdata[pos] & 0x03); break; }
                                        case 3: { bitdata.Add(Ascresdata[pos] & 0x07); break; }
                                        case 4: { bitdata.Add(Ascresdata[pos] & 0x0F); break; }
                                        case 5: { bitdata.Add(Ascresdata[pos] & 0x1F); break; }
                                        case 6: { bitdata.Add(Ascresdata[pos] & 0x3F); break; }
                                        case 7: { bitdata.Add(Ascresdata[pos] & 0x7F); break; }
                                    }
                                }
                                else //通过串口与EK230D设备通信，直接获取线圈数据包
                                {
                                    for (int i = 5; i < 5 + Ascresdata[4]; i++)
                                        bitdata.Add(Ascresdata[i]);
                                }

                                ModProEventArgs bitArgs = new ModProEventArgs(iUid, bitdata);
                                m_modProControl.InvokeBitDataRecv(bitArgs);
                            }

                            ////////
                            // 收到功能码为3、4的读取寄存器内容的Response
                            ////////
                            if (bAscCountValid && iFunCode == MESSAGE_WORDREAD)
                            {
                                ArrayList worddata = new ArrayList();
                                // Each pair of decoded bytes becomes one big-endian ushort, as in
                                // the RTU branch.
                                for (int i = 5; i < 5 + Ascresdata[4]; i += 2)
                                {
                                    worddata.Add((ushort)((Ascresdata[i] << 8) | Ascresdata[i + 1]));
                                }

                                ModProEventArgs wordArgs = new ModProEventArgs(iUid, worddata);
                                m_modProControl.InvokeWordDataRecv(wordArgs);
                            }
                        }
                    }
                    else if (iMessageFunction == MESSAGE_FUNCTION_MESSAGEERROR) //数据包错误
                    {
                        // Length and checksum failures end here; the argument carries the uid, no
                        // data and a timeout flag of false.
                        ModProEventArgs args = new ModProEventArgs(iUid, false);
                        m_modProControl.InvokeErrorRecv(args);
                    }

                    // Reached only when byte 0 held the timeout value and the length and checksum
                    // checks passed.
                    if (iMessageFunction == MESSAGE_FUNCTION_TIMEOUT)
                    {
                        // The argument's timeout flag is false, so IsTimeout returns false even
                        // here; which event fires is what tells a timeout apart.
                        ModProEventArgs args = new ModProEventArgs(iUid, false); //以报文错误回复
                        m_modProControl.InvokeTimeoutRecv(args);
                        // The pending coil quantity for this uid is dropped after the timeout
                        // event has been raised.
                        m_BitLength.Remove(iUid);
                    }
                    break;

                default:
                    break;
            }
        }
    }

}
