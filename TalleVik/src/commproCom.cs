/*
 * Runs a command-and-reply protocol over a serial port, with a background reader thread. Each
 * outgoing packet is a command header (command, checksum, session ID, reply ID) plus payload,
 * wrapped in a serial frame header, and both are checksummed with in_chksum. Init opens the port,
 * creates the events, starts ReadThreadFunc and sends command 1000 to obtain SessionID. sendcmd
 * writes a frame, lets the reader run through WaitResumeEvent, and waits on WaitDataEvent until
 * the reader has put the reply into the shared Buffer and ReplyLen. Bulk transfers keep the reader
 * paused, read the port directly, then set WaitReadBigDateFinish so the reader carries on.
 */
using System;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.IO.Ports;

//You may use SendCmd to send single command
//You may use READDATA to read large data

namespace TalleVik
{
    internal sealed class commproCom : IMyInterface
    {
        /// <summary>
        /// Size of the shared receive Buffer. EMBUDP_READ treats a length equal to this as its
        /// single-reply mode. ZEMBPRO_SENDDATA sends MAX_BUFFER_LEN - CmdHeaderSize = 1032 - 8 =
        /// 1024 payload bytes per chunk.
        /// </summary>
        public const int MAX_BUFFER_LEN = 1032;
        /// <summary>
        /// Size of sendcmd's scratch packet and frame arrays. A request whose header plus payload
        /// is larger than this is refused with Cmd 65533.
        /// </summary>
        public const int MAX_BUFFER_LEN_TCP = 65536;

        public const int FCT_EMPTY = 0xFF;
        public const int FCT_ATTLOG = 1;
        public const int FCT_WORKCODE = 8;
        public const int FCT_PIN2 = 9;
        public const int FCT_FINGERTMP = 2;
        public const int FCT_OPLOG = 4;
        public const int FCT_USER = 5;
        public const int FCT_SMS = 6;
        public const int FCT_UDATA = 7;
        public const int FCT_SYSOPTIONS = 10;
        public const int FCT_SYSTEM = 11;
        public const int FCT_SYSTEM_NONE = 0xF0;
        public const int FCT_WEBPAGES = 12;
        public const int FCT_ALL = -1;

        /// <summary>
        /// Payload bytes in each 1040-byte block that READDATA unpacks (16 framing bytes plus
        /// 1024). ZEMBPRO_READMEMORY also falls back to this block size after it has shrunk blocks
        /// below 1024.
        /// </summary>
        private const int MinBlockSize = 1024;
        /// <summary>
        /// Modulus for hashpjw, so every hash is below 0xFF0000.
        /// </summary>
        private const int PRIME_TBLSIZ = 0xFF0000;
        private const int REPCMD = 2;

        /// <summary>
        /// Handshake between the caller and the reader thread. WaitResumeEvent lets the reader poll
        /// the port. WaitDataEvent tells sendcmd that a reply is in Buffer. WaitReadFinishEvent is
        /// low while a read is in progress. WaitKillEvent stops both sides. WaitThreadEndEvent is
        /// set when the reader loop exits.
        /// </summary>
        private ManualResetEvent WaitDataEvent;
        private ManualResetEvent WaitResumeEvent;
        private ManualResetEvent WaitReadFinishEvent;
        private ManualResetEvent WaitKillEvent;
        private ManualResetEvent WaitThreadEndEvent;
        /// <summary>
        /// Set by READDATA or ReadBlock_LargeTmp once they have read bulk data, releasing a reader
        /// that is blocked after a 1500 reply.
        /// </summary>
        private ManualResetEvent WaitReadBigDateFinish;

        /// <summary>
        /// Zero until Init's command 1000 gets a 2000 reply, then the session value from that
        /// reply. It is written into every outgoing header and into the acknowledgements for
        /// command 500.
        /// </summary>
        private ushort SessionID;
        /// <summary>
        /// Starts at 1 and is advanced by sendcmd on each try. The reader uses it to drop replies
        /// to earlier commands, and ZEMBPRO_SENDDATA steps it back to resend a chunk under the same
        /// ID.
        /// </summary>
        private ushort ReplyID;
        /// <summary>
        /// Payload length of the latest accepted reply. sendcmd sets it to -1 before each try, so
        /// it stays negative when no reply arrives in time.
        /// </summary>
        private int ReplyLen;
        /// <summary>
        /// Timeout for ZEMBPRO_SENDDATA's chunk sends. It is taken from the TimeOutMS of the first
        /// call made while it is 0, and kept afterwards.
        /// </summary>
        private int DataDelay;
        private int CmdHeaderSize;
        /// <summary>
        /// Receive buffer shared between threads. The reader fills it and sets WaitDataEvent, then
        /// sendcmd and ZEMBPRO_READDATA2 read the header and payload from it.
        /// </summary>
        private byte[] Buffer;
        /// <summary>
        /// Scratch header reused by sendcmd, READDATA and ReadBlock_LargeTmp. Each overwrites it
        /// with the header of the reply it last parsed.
        /// </summary>
        private TCmdHeader cmdHeader;
        private Thread ReadThread;

        /// <summary>
        /// Invoked by the reader for incoming command 500 packets, with the session ID, the payload
        /// length and Buffer.
        /// </summary>
        private ReadCallBack ReadCallBackFunc;
        private const int CMD_RS = 0x81;
        private EndPoint endPointDst;

        private SerialPort _serialPort;
        /// <summary>
        /// Serial frame header reused for every frame sendcmd builds. It is created in the
        /// constructor so its HeaderTag array exists before the first send.
        /// </summary>
        private TRSHeader rscmdHeader;

        /// <summary>
        /// Marshals the structure into unmanaged memory, then copies its marshalled size into a new
        /// byte array. The result holds the structure's fields laid out in the same way as for
        /// native code.
        /// </summary>
        public static byte[] RawSerialize(object structure)
        {
            int size = Marshal.SizeOf(structure);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(structure, ptr, false);
            byte[] bytes = new byte[size];
            Marshal.Copy(ptr, bytes, 0, size);
            Marshal.FreeHGlobal(ptr);
            return bytes;
        }

        /// <summary>
        /// Returns null when data is shorter than the structure's marshalled size. Otherwise only
        /// the first size bytes are read, so a longer buffer such as the 1032-byte Buffer parses
        /// just its header.
        /// </summary>
        public static object RawDeserialize(byte[] data, System.Type type)
        {
            int size = Marshal.SizeOf(type);
            if (size > data.Length)
            {
                return null;
            }
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(data, 0, ptr, size);
            object result = Marshal.PtrToStructure(ptr, type);
            Marshal.FreeHGlobal(ptr);
            return result;
        }

        /// <summary>
        /// Hashes whole payloads so both ends can compare a transfer. The final modulo keeps the
        /// result below PRIME_TBLSIZ.
        /// </summary>
        private uint hashpjw(byte[] data, int len)
        {
            uint hash = 0;
            int i;
            // Each byte is added after a 4-bit shift. A nonzero top nibble is folded into bits 4-7
            // and then cleared. Example for bytes {1, 2}: hash goes 1, then (1 << 4) + 2 = 18, and
            // 18 % 0xFF0000 = 18.
            for (i = 1; i <= len; i++)
            {
                uint high;
                hash = (hash << 4) + Convert.ToUInt32(data[i - 1]);
                high = hash & 0xF0000000;
                if (high != 0)
                {
                    hash ^= high >> 24;
                    hash ^= high;
                }
            }
            return hash % PRIME_TBLSIZ;
        }

        /// <summary>
        /// Ones'-complement sum of 16-bit words, read in the machine's byte order from an unmanaged
        /// copy of the first len bytes. A trailing odd byte is added as is. Senders compute it with
        /// the checksum field zeroed, so receivers zero that field before comparing. Example on a
        /// little-endian machine: bytes {1, 0, 2, 0} give words 1 + 2 = 3, and ~3 as a ushort is
        /// 0xFFFC.
        /// </summary>
        private ushort in_chksum(byte[] data, int len)
        {
            uint sum;
            uint word;
            int pos;
            sum = 0;
            word = 0;
            IntPtr ptr = Marshal.AllocHGlobal(len);
            pos = 0;
            Marshal.Copy(data, 0, ptr, len);
            while (len > 1)
            {
                word = (ushort)Marshal.ReadInt16(ptr, pos);
                sum += word;
                pos += 2;
                // Folds the carry early once bit 31 is set, so the 32-bit sum cannot overflow on
                // long inputs.
                if ((sum & 0x80000000) != 0)
                {
                    sum = (sum & 0xFFFF) + (sum >> 16);
                }
                len -= 2;
            }
            if (len != 0)
            {
                sum = sum + Marshal.ReadByte(ptr, pos);
            }
            // Repeats the fold until the sum fits in 16 bits, because a single fold can itself
            // carry.
            while ((sum >> 16) != 0)
            {
                sum = (sum & 0xFFFF) + (sum >> 16);
            }
            Marshal.FreeHGlobal(ptr);
            return (ushort)~sum;
        }

        /// <summary>
        /// Scans indexes len-1 down to 0 and returns 0 at the first zero byte. It returns 1 when
        /// none of them is zero, and also returns 1 at once for an empty array. Example: data {5,
        /// 0, 7} with len 3 checks 7, then 0, and returns 0.
        /// </summary>
        internal static int CheckFullData(byte[] data, uint len)
        {
            if (data.Length <= 0)
            {
                return 1;
            }
            while (len-- > 0)
            {
                if (data[len] == 0)
                {
                    return 0;
                }
            }
            return 1;
        }

        /// <summary>
        /// Polls the serial port until the time window ends, checking WaitKillEvent about every
        /// millisecond. In single-reply mode it strips the 8-byte serial frame header and returns
        /// the byte count after it. In bulk mode it appends raw frames to buffer.
        /// </summary>
        public int EMBUDP_READ(byte[] buffer, int length, int timeout)
        {
            int readLen = 0;
            int available = 0;
            long startTicks;
            long waitTicks;
            DateTime now;
            startTicks = DateTime.Now.Ticks;
            // Ticks are 100 ns, so timeout * 1000 ticks is timeout / 10 milliseconds. For example,
            // the reader's timeout of 200 gives a 20 ms window.
            waitTicks = timeout * 1000;
            byte[] readBuf = new byte[262144];
            do {
                try {
                    if (WaitKillEvent.WaitOne(1, false))
                        break;
                    // Nothing is read until more than 15 bytes are waiting, which is enough for a
                    // 16-byte frame with no payload.
                    if ((null != _serialPort) && _serialPort.IsOpen)
                    {
                        available = _serialPort.BytesToRead;
                        if (available > 15) {
                            // it has data to read.
                            if (length == MAX_BUFFER_LEN) {
                                // With more than 1040 bytes waiting, only the first 24 bytes are
                                // taken, and the 16 after the frame header are kept.
                                if (available > 1040) {
                                    Thread.Sleep(30);
                                    readLen = _serialPort.Read(readBuf, 0, 24);
                                    Array.Copy(readBuf, 8, buffer, 0, 16);
                                    break;
                                }
                                else {
                                    // Waits 100 ms so the whole reply has arrived, then reads at
                                    // most length + 8 = 1040 bytes.
                                    Thread.Sleep(100);
                                    readLen = _serialPort.Read(readBuf, 0, length + 8);
                                    Array.Copy(readBuf, 8, buffer, 0, readLen - 8);
                                    break;
                                }
                            }
                            else {
                                // The bulk path keeps reading whatever is available until the
                                // window ends. Each read appends to what the earlier ones read.
                                readLen += _serialPort.Read(buffer, readLen, Math.Min(available, buffer.Length - readLen));
                            }
                            Thread.Sleep(30);
                        }
                    }
                }
                catch (Exception) {
                }
                now = DateTime.Now;
            } while ((now.Ticks - startTicks) <= waitTicks);
            // Subtracts the 8-byte frame header. A window with no read returns -8, which callers
            // treat as failure through their length <= 0 checks.
            return (readLen - 8);
        }

        /// <summary>
        /// Loops until WaitKillEvent is set. It reads only while WaitResumeEvent is set, checks
        /// each packet's checksum, answers command 500 packets itself, and passes other replies to
        /// sendcmd through Buffer, ReplyLen and WaitDataEvent.
        /// </summary>
        private void ReadThreadFunc()
        {
            int recvLen = 0;
            int lastReplyID = -1;
            byte[] ackBuf;
            TCmdHeader cmdHeader;
            TRSHeader rscmdHeader = new TRSHeader();
            WaitThreadEndEvent.Reset();
            while (true) {
                if (WaitKillEvent.WaitOne(0, false))
                    break;
                // While the gate is closed the loop wakes every 8 ms, so a kill request is still
                // seen.
                if (!WaitResumeEvent.WaitOne(8, false))
                    continue;
                WaitReadFinishEvent.Reset();
                // Uses single-reply mode with a 20 ms window.
                recvLen = this.EMBUDP_READ(Buffer, commproCom.MAX_BUFFER_LEN, 200);
                ackBuf = new byte[16];
                WaitReadFinishEvent.Set();
                if (WaitKillEvent.WaitOne(0, false))
                    break;
                // Drops empty reads and anything longer than Buffer can hold.
                if ((recvLen <= 0) || (recvLen > commproCom.MAX_BUFFER_LEN)) {
                    continue;
                }

                // The checksum field is zeroed in Buffer before recomputing over recvLen bytes,
                // matching how the sender computed it.
                cmdHeader = (TCmdHeader)RawDeserialize(Buffer, typeof(TCmdHeader));
                int recvCheckSum = cmdHeader.CheckSum;
                cmdHeader.CheckSum = 0x0;
                Array.Copy(RawSerialize(cmdHeader), 0, Buffer, 0, CmdHeaderSize);
                if (recvCheckSum != in_chksum(Buffer, recvLen)) {
                    continue;
                }

                // Command 500 packets come unrequested. The callback runs unless the packet
                // repeats the last ReplyID, and a ReplyID of 0 always runs it. Every such packet
                // is then acknowledged, including repeats.
                if (cmdHeader.Command == 500)
                {
                    if (ReadCallBackFunc != null) {
                        if ((lastReplyID != cmdHeader.ReplyID) || (lastReplyID == 0)) {
                            ReadCallBackFunc.Invoke(cmdHeader.SessionID, recvLen - CmdHeaderSize, Buffer);
                            lastReplyID = cmdHeader.ReplyID;
                        }
                    }

                    // The acknowledgement reuses the received header with command 2000 and this
                    // side's SessionID. It is sent as a 16-byte frame: the serial header, then the
                    // command header with no payload.
                    cmdHeader.Command = 2000;
                    cmdHeader.SessionID = SessionID;
                    cmdHeader.CheckSum = 0;
                    cmdHeader.CheckSum = in_chksum(RawSerialize(cmdHeader), CmdHeaderSize);
                    for (int cn = 0; cn < 2; cn++)
                    {
                        rscmdHeader.HeaderTag[cn] = 0x1;
                    }
                    rscmdHeader.Cmd = CMD_RS;
                    rscmdHeader.CmdCheck = 0x7E;
                    rscmdHeader.Len = 8;
                    rscmdHeader.CheckSum = 0;
                    Array.Copy(RawSerialize(rscmdHeader), 0, ackBuf, 0, Marshal.SizeOf(rscmdHeader));
                    Array.Copy(RawSerialize(cmdHeader), 0, ackBuf, Marshal.SizeOf(cmdHeader), 8);
                    rscmdHeader.CheckSum = in_chksum(ackBuf, 8 + Marshal.SizeOf(rscmdHeader));
                    Array.Copy(RawSerialize(rscmdHeader), 0, ackBuf, 0, Marshal.SizeOf(this.rscmdHeader));
                    // The reader writes to the port itself, so this acknowledgement can interleave
                    // with frames from sendcmd.
                    _serialPort.Write(ackBuf, 0, 16);
                    Thread.Sleep(50);
                    continue;
                }

                // ignore replies to older commands
                if (cmdHeader.ReplyID < ReplyID - 1)
                    continue;

                // WaitResumeEvent is reset before WaitDataEvent is set, so the reader stops
                // polling before sendcmd reads Buffer. A reply whose header carries ID 5 passes
                // while ReplyID is 6 (5 < 5 is false), but ID 3 is dropped.
                ReplyLen = recvLen - CmdHeaderSize;
                WaitResumeEvent.Reset();
                WaitDataEvent.Set();
                // After a 1500 reply, bulk data follows on the port. The reader blocks until
                // READDATA or ReadBlock_LargeTmp sets WaitReadBigDateFinish so it does not consume
                // those bytes.
                if (cmdHeader.Command == 1500)
                {
                    WaitReadBigDateFinish.WaitOne();
                    WaitReadBigDateFinish.Reset();
                }
            }

            // Close waits on this to know that the loop has exited.
            WaitThreadEndEvent.Set();
        }

        /// <summary>
        /// Wait is false, so the reader resumes polling after the reply.
        /// </summary>
        public int SendCmd(ref ushort Cmd, byte[] Buf, int BufLen, int SendLen, int TimeOutMS)
        {
            int noRep = 0;
            return (sendcmd(ref Cmd, Buf, BufLen, SendLen, TimeOutMS, false, ref noRep));
        }

        /// <summary>
        /// Sends one command and returns the session ID field of the reply. It returns 0 when the
        /// packet is too long, and -2 with Cmd 65534 when every try passes without an accepted
        /// reply. On a reply, Cmd becomes the reply's command, and up to BufLen payload bytes are
        /// copied into Buf.
        /// </summary>
        public int sendcmd(ref ushort Cmd, byte[] Buf, int BufLen, int SendLen, int TimeOutMS, bool Wait, ref int noRep)
        {
            byte[] packet;
            byte[] frame;
            int packetLen;
            int dataLen;
            int tries;
            int maxTries;
            int result;
            ushort nextReplyID;
            int cn;
            packet = new byte[commproCom.MAX_BUFFER_LEN_TCP];
            frame = new byte[commproCom.MAX_BUFFER_LEN_TCP];
            // Example: SendLen 4 with an 8-byte header gives packetLen 12, and 20 bytes are
            // written with the frame header.
            packetLen = SendLen + Marshal.SizeOf(cmdHeader);
            result = 0;
            // The frame array has the same 65536-byte limit.
            if (MAX_BUFFER_LEN_TCP < packetLen) {
                Cmd = 65533;
                return 0;
            }
            // The checksum is computed over the header with its checksum field at zero plus the
            // payload, and the header is then serialized again with the result.
            cmdHeader.CheckSum = 0;
            cmdHeader.Command = Cmd;
            cmdHeader.ReplyID = ReplyID;
            nextReplyID = (ushort)(ReplyID + 1);
            cmdHeader.SessionID = SessionID;
            Array.Copy(RawSerialize(cmdHeader), 0, packet, 0, CmdHeaderSize);
            if (SendLen > 0) {
                Array.Copy(Buf, 0, packet, Marshal.SizeOf(cmdHeader), SendLen);
            }
            cmdHeader.CheckSum = in_chksum(packet, packetLen);
            Array.Copy(RawSerialize(cmdHeader), 0, packet, 0, CmdHeaderSize);

            // The frame header carries packetLen and its own checksum, which covers the frame
            // header (checksum zero) and the whole packet.
            for (cn = 0; cn < 2; cn++) {
                rscmdHeader.HeaderTag[cn] = 0x1;
            }
            rscmdHeader.Cmd = CMD_RS;
            rscmdHeader.CmdCheck = 0x7E;
            rscmdHeader.Len = (ushort)packetLen;
            rscmdHeader.CheckSum = 0;
            Array.Copy(RawSerialize(rscmdHeader), 0, frame, 0, Marshal.SizeOf(rscmdHeader));
            Array.Copy(packet, 0, frame, Marshal.SizeOf(cmdHeader), packetLen);
            rscmdHeader.CheckSum = in_chksum(frame, packetLen + Marshal.SizeOf(rscmdHeader));
            Array.Copy(RawSerialize(rscmdHeader), 0, frame, 0, Marshal.SizeOf(rscmdHeader));

            // Base of 2 tries, raised to 4 when a reply payload is expected (BufLen > 0). Command
            // 1000 gets 2 tries and 1001 gets 1. A TimeOutMS of 0 overrides all of these with a
            // single try.
            tries = 0;
            maxTries = 2;

            if (BufLen > 0)
                maxTries = maxTries + 2;

            if (Cmd == 1000) {
                maxTries = 2;
            }
            else if (Cmd == 1001) {
                maxTries = 1;
            }

            if (TimeOutMS == 0)
                maxTries = 1;

            while (tries++ < maxTries) {
                // Both events are reset before writing, so a stale reply signal cannot be taken
                // for this one, and the reader stays parked until the frame is out.
                WaitDataEvent.Reset();
                WaitResumeEvent.Reset();
                if (WaitKillEvent.WaitOne(1, false))
                    break;
                // -1 marks "no reply yet" for this try.
                ReplyLen = -1;
                try {
                    _serialPort.Write(frame, 0, packetLen + 8);
                    // The frame is the same on every try, so a retry resends the same ReplyID.
                    Thread.Sleep(500);
                }
                catch (Exception ex) {
                    Console.WriteLine(ex.ToString());
                }
                // ReplyID is advanced before the reader is released, so its ReplyID - 1 filter
                // accepts the reply to this frame.
                ReplyID = nextReplyID;
                WaitResumeEvent.Set();
                if (WaitKillEvent.WaitOne(1, false))
                    break;

                // The wait is a fixed 2100 ms whatever TimeOutMS is. If it expires, ReplyLen is
                // still -1 and the next try starts.
                WaitDataEvent.WaitOne(2100, false);

                if (ReplyLen < 0)
                    continue;

                dataLen = ReplyLen;
                cmdHeader = (TCmdHeader)RawDeserialize(Buffer, typeof(TCmdHeader));
                // The payload is cut to BufLen. With BufLen 0, nothing is copied into Buf, and Buf
                // may be null.
                if (dataLen > BufLen) {
                    dataLen = BufLen;
                }
                if (dataLen > 0) {
                    Array.Copy(Buffer, CmdHeaderSize, Buf, 0, dataLen);
                }
                // A 2003 reply uses up the try and the frame is sent again. Other codes end the
                // loop.
                if (cmdHeader.Command == 2004) {
                    Cmd = 2004;
                }
                else {
                    if (cmdHeader.Command == 2003)
                        continue;
                    Cmd = cmdHeader.Command;
                }

                result = cmdHeader.SessionID;
                break;
            }

            // Only running out of tries leaves tries above maxTries. For example, with maxTries 2
            // the third check ends the loop at tries = 3.
            if (tries > maxTries) {
                Cmd = 65534;
                result = -2;
            }
            // With Wait true, the reader stays parked, so the caller can read bulk data directly
            // from the port.
            if (!Wait) {
                WaitResumeEvent.Set();
            }

            return result;
        }

        /// <summary>
        /// Sends the request with the reader parked. If the reply is 1500, it reads the following
        /// stream of 1040-byte blocks directly into cp. Each block's 1024 payload bytes start after
        /// 16 framing bytes, and they are packed into buf. It returns the packed length with Cmd
        /// 2000. Otherwise Cmd keeps the reply code.
        /// </summary>
        public int READDATA(ref ushort Cmd, byte[] Sbuf, int Slen, byte[] buf, int blen, bool lastpkt, int ms, ref int recv, byte[] rbuf)
        {
            int remaining = 0;
            int readLen = 0;
            int noRep = 0;
            int srcOffset = 16;
            int dstOffset = 0;
            byte[] cp;
            cp = new byte[blen];
            sendcmd(ref Cmd, Sbuf, commproCom.MAX_BUFFER_LEN, Slen, ms, true, ref noRep);
            // The reply payload is copied into Sbuf with room for MAX_BUFFER_LEN bytes.
            if (Cmd == 1500) {
                WaitResumeEvent.Reset();
                readLen = EMBUDP_READ(cp, blen, ms);
                // Adds the frame header back, so remaining counts every raw byte read. Example
                // with 2080 raw bytes: the first block copies 1024 bytes, leaving 1040. The last
                // block copies 1024 more, and the return is 1024 + 1040 - 16 = 2048.
                remaining = readLen + 8;
                while (remaining > 0) {
                    if (remaining <= 1040) {
                        cmdHeader = (TCmdHeader)RawDeserialize(cp, typeof(TCmdHeader));
                        Array.Copy(cp, srcOffset, buf, dstOffset, Math.Min(remaining - 16, buf.Length - dstOffset));
                        break;
                    }
                    // Stops unpacking when another full block would go past either array.
                    if (srcOffset + MinBlockSize > cp.Length || dstOffset + MinBlockSize > buf.Length)
                        break;
                    cmdHeader = (TCmdHeader)RawDeserialize(buf, typeof(TCmdHeader));
                    Array.Copy(cp, srcOffset, buf, dstOffset, MinBlockSize);
                    remaining -= 1040;
                    srcOffset += 1040;
                    dstOffset += MinBlockSize;
                }
                Cmd = 2000;
            }
            // Releases a reader blocked after a 1500 reply and reopens polling on every path,
            // including when the reply was not 1500.
            WaitReadBigDateFinish.Set();
            WaitResumeEvent.Set();
            return Cmd == 2000 ? dstOffset + remaining - 16 : 0;
        }

        /// <summary>
        /// Retries READDATA until it returns 2000 or 2001. It makes 1 try, or 6 when CheckData is
        /// set. Cmd becomes 65534 when the tries run out.
        /// </summary>
        private int ZEMBPRO_READDATA1(ref ushort Cmd, byte[] Buf, int BufLen, int SendLen, bool CheckData, int TimeOutMS)
        {
            int recv;
            int retry;
            byte[] sendBuf;
            byte[] saveBuf;
            byte[] marks;
            int recvLen;
            ushort cmd;
            recv = 0;
            retry = 1;
            // Each try starts from the caller's original command, because READDATA replaces cmd
            // with the reply code.
            cmd = Cmd;
            sendBuf = new byte[MinBlockSize];
            saveBuf = new byte[MinBlockSize];
            marks = new byte[2048];
            recvLen = 0;
            if (SendLen > 0) {
                Array.Copy(Buf, 0, sendBuf, 0, SendLen);
                Array.Copy(Buf, 0, saveBuf, 0, SendLen);
            }

            if (CheckData) {
                retry = 6;
            }

            while (retry > 0) {
                cmd = Cmd;
                if (SendLen > 0) {
                    // The request is restored from saveBuf on every try, because READDATA can overwrite
                    // sendBuf.
                    Array.Copy(saveBuf, sendBuf, SendLen);
                }
                recv = READDATA(ref cmd, sendBuf, SendLen, Buf, BufLen, CheckData, TimeOutMS, ref recvLen, marks);
                // A 2001 reply ends the retries whatever recv is.
                if (cmd == 2001)
                    break;
                if (recv >= 0)
                {
                    if (cmd == 2000)
                        break;
                }

                retry = retry - 1;
            }

            // Success breaks out before retry is decremented, so this sets 65534 only when the
            // last try returned 2000 with a negative count. Every other outcome hands back the
            // last reply code.
            if ((retry <= 0) && (cmd == 2000) && CheckData)
            {
                Cmd = 65534;
            }
            else
            {
                Cmd = cmd;
            }

            return recv;
        }

        /// <summary>
        /// Reads Length bytes starting at iOffset into dwRetData, one block at a time, and returns
        /// the number of bytes read. A -2 from ReadBlock is returned as it is, and -3 means
        /// repeated failures at the 1024-byte size.
        /// </summary>
        private int ZEMBPRO_READMEMORY(ushort Cmd, uint iOffset, uint Length, uint blockSize, int Retries, byte[] dwRetData)
        {
            uint RetLen;
            uint retries;
            uint dataOffset;
            byte[] data;
            int ret;

            retries = 10;
            dataOffset = 0;
            data = new byte[blockSize];

            // data is sized from the starting blockSize, and blocks only shrink after that, so
            // every block fits.
            while (Length > 0) {
                RetLen = blockSize;
                if (RetLen > Length) {
                    RetLen = Length;
                }

                ret = ReadBlock(Cmd, iOffset, RetLen, Retries, data);

                if (ret == 0) {
                    Length = Length - RetLen;
                    iOffset = iOffset + RetLen;
                    Array.Copy(data, 0, dwRetData, dataOffset, RetLen);
                    retries = 10;
                    dataOffset = dataOffset + RetLen;
                    continue;
                }

                // -2 means an unexpected reply code, which no smaller block size can cure.
                if (ret == -2) {
                    return -2;
                }

                // A failed block is tried again at one eighth of the size while that is at least
                // 1024. Below that, a retry is counted and the size resets to 1024. Example from
                // 65536: 8192, then 1024, then 128, which resets to 1024. After eleven counted
                // failures in a row, -3 is returned, and any success resets the count to 10.
                blockSize = blockSize / 8;
                if (blockSize >= 1024) {
                    continue;
                }
                if (retries-- == 0) {
                    return -3;
                }
                blockSize = MinBlockSize;
            }

            return (int)dataOffset;
        }

        /// <summary>
        /// The request is 8 bytes in host byte order: offset, then length.
        /// 65531, 1501 and 65533 are retried. Any other non-2000
        /// reply ends the read with -2.
        /// </summary>
        private int ReadBlock(ushort Cmd, uint iOffset, uint Len, int Retries, byte[] rtData)
        {
            ushort replyCmd;

            // rtData carries the request out and the reply back, so offset and length are written
            // again on each try.
            while (Retries-- != 0) {
                Array.Copy(BitConverter.GetBytes(iOffset), rtData, 4);
                Array.Copy(BitConverter.GetBytes(Len), 0, rtData, 4, 4);
                replyCmd = Cmd;
                // Allows a reply of Len bytes plus one block of headroom. CheckData gives up to 6
                // READDATA tries for each pass of this loop.
                ZEMBPRO_READDATA1(ref replyCmd, rtData, (int)Len + MinBlockSize, 8, true, 32000);

                if (replyCmd == 2000)
                    return 0;

                if ((replyCmd != 65531) && (replyCmd != 1501) && (replyCmd != 65533))
                    return -2;
            }
            return -1;
        }

        /// <summary>
        /// Sends a 1503 request naming the command to read. A 1501 reply carries small data inline
        /// in Buffer. A 2000 reply describes data held on the other side, which is fetched with
        /// 1504 reads until its hash matches. It returns the byte count, 0, -1, or -100 when the
        /// data would not fit.
        /// </summary>
        public int ZEMBPRO_READDATA2(ref ushort Cmd, byte[] Buf, int BufLen, int SendLen, int blockSize, int TimeOutMS)
        {
            int read;
            int retryCount = 5;
            int remoteStatus = 0;
            int RemoteDataLen;
            uint RemoteBufferLen, RemoteChecksum;

            byte[] ReqBuffer;
            byte[] CmdBuffer;
            ReqBuffer = new byte[1048];
            CmdBuffer = new byte[MinBlockSize];

            // Request layout: byte 0 is 0, bytes 1-2 are the command in host byte order, and up to
            // 8 parameter bytes start at byte 3. That is 11 bytes.
            ReqBuffer[0] = 0;
            Array.Copy(BitConverter.GetBytes(Cmd), 0, ReqBuffer, 1, 2);

            if (SendLen > 0)
            {
                if (SendLen > 8)
                {
                    SendLen = 8;
                }
                Array.Copy(Buf, 0, ReqBuffer, 3, SendLen);
                Array.Copy(Buf, 0, CmdBuffer, 3, SendLen);
            }

            Cmd = 1503;
            read = SendCmd(ref Cmd, ReqBuffer, 1048, 11, 4 + TimeOutMS);

            // Inline data follows the 8-byte command header in Buffer and is capped by ReplyLen
            // and by both arrays.
            if (Cmd == 1501) {
                Cmd = 2000;
                read = Math.Min(ReplyLen, Math.Min(Buf.Length, this.Buffer.Length - 8));
                Array.Copy(this.Buffer, 8, Buf, 0, read);
                return read;
            }
            // A 2001 reply counts as no data (0), and other codes as failure (-1).
            if (Cmd != 2000)
                return Cmd == 2001 ? 0 : -1;

            // The 2000 reply is copied into ReqBuffer: status byte, then data length, buffer
            // length and hash as host-order 32-bit values at bytes 1, 5 and 9.
            remoteStatus = ReqBuffer[0];
            RemoteDataLen = BitConverter.ToInt32(ReqBuffer, 1);
            RemoteBufferLen = (uint)BitConverter.ToInt32(ReqBuffer, 5);
            RemoteChecksum = (uint)BitConverter.ToInt32(ReqBuffer, 9);

            // A zero or negative length means there is nothing to fetch.
            if ((RemoteBufferLen <= 0) || (RemoteDataLen <= 0))
                return 0;

            // Example: BufLen 1000 with a reported buffer length of 2000 sends 1502 and returns
            // -100 without reading.
            if ((BufLen < RemoteBufferLen) || (remoteStatus == 0 && RemoteDataLen > Buf.Length) || (remoteStatus != 0 && RemoteDataLen > BufLen))
            {
                Cmd = 1502;
                read = SendCmd(ref Cmd, ReqBuffer, MinBlockSize, 0, TimeOutMS);
                return -100;
            }

            byte[] RetData;
            // A nonzero status reads into a scratch array of the reported size, copied into Buf
            // once read.
            if (remoteStatus != 0)
            {
                RetData = new byte[RemoteDataLen];
            }
            else
            {
                RetData = Buf;
            }

            // Up to 5 full reads. A memory read error stops at once, and a hash mismatch sets read
            // to 0 and tries again.
            while (retryCount-- > 0)
            {
                read = ZEMBPRO_READMEMORY(1504, 0, (uint)RemoteDataLen, (uint)blockSize, 5, RetData);

                if (read <= 0) // memory read error
                    break;

                // exit loop if successfull read data
                if (hashpjw(RetData, RemoteDataLen) == RemoteChecksum)
                    break;

                read = 0;
            }

            // 1502 is sent after any fetch attempt, whether or not it succeeded.
            Cmd = 1502;
            SendCmd(ref Cmd, ReqBuffer, MinBlockSize, 0, TimeOutMS);

            if (read > 0 && remoteStatus != 0)
                Array.Copy(RetData, Buf, RemoteDataLen);
            if (read > 0)
                return (int)RemoteBufferLen;
            return read;
        }

        /// <summary>
        /// The flag is written as a 2-byte short at the start of Buffer. Since SendLen is 1, only
        /// the first of those bytes goes into the command 7 request.
        /// </summary>
        public int ZEMBPRO_READDB(byte DBFlag, int BlockSize, byte[] Buffer, int BufferSize)
        {
            int recevied;
            ushort Cmd = 7;
            Array.Copy(BitConverter.GetBytes((short)DBFlag), Buffer, Math.Min(2, BufferSize));
            recevied = ZEMBPRO_READDATA2(ref Cmd, Buffer, BufferSize, 1, BlockSize, 1000);
            return recevied;
        }

        /// <summary>
        /// Commands 7, 111, 13, 34, 9, 120 and 11 go through ZEMBPRO_READDATA2, and any other
        /// command through ZEMBPRO_READDATA1 with data checking.
        /// </summary>
        public int ZEMBPRO_READDATA(ref ushort Cmd, byte[] Buf, int BufLen, int SendLen, int BlockSize, int TimeOutMS)
        {
            ushort tmpCmd = Cmd;

            if (!(tmpCmd == 7 || tmpCmd == 111 || tmpCmd == 13 || tmpCmd == 34 ||
                tmpCmd == 9 || tmpCmd == 120 || tmpCmd == 11))
            {
                return ZEMBPRO_READDATA1(ref Cmd, Buf, BufLen, SendLen, true, TimeOutMS);
            }

            // Block sizes under 496 are replaced by 8192.
            int tmpval = ZEMBPRO_READDATA2(ref Cmd, Buf, BufLen, SendLen, ((BlockSize < 496) ? 8192 : BlockSize), TimeOutMS);
            // A 65535 reply makes it try again through ZEMBPRO_READDATA1 with the original
            // command.
            if (Cmd == 65535)
            {
                Cmd = tmpCmd;
                return ZEMBPRO_READDATA1(ref Cmd, Buf, BufLen, SendLen, true, TimeOutMS);
            }

            if (Cmd == 2001)
                return 0;

            return tmpval;
        }

        /// <summary>
        /// Announces the total length with command 1500, then sends the data as 1501 chunks of at
        /// most 1024 bytes. Example: 2500 bytes go as 1024, 1024 and 452. It returns true only when
        /// every byte was sent, or when BufLen is 0.
        /// </summary>
        public bool ZEMBPRO_SENDDATA(byte[] Buf, int BufLen, int TimeOutMS)
        {
            ushort Cmd;
            byte[] ReqBuf;
            byte[] CmdBuffer;
            int offset;
            int SendLen;
            int reTries;

            Cmd = 1500;
            SendLen = BufLen;
            offset = 0;
            ReqBuf = new byte[16];
            CmdBuffer = new byte[MAX_BUFFER_LEN];
            // The length goes out as a 4-byte int in host byte order.
            Array.Copy(BitConverter.GetBytes(SendLen), ReqBuf, 4);

            if (DataDelay == 0)
                DataDelay = TimeOutMS;

            SendCmd(ref Cmd, ReqBuf, 16, 4, TimeOutMS);
            if (Cmd != 2000)
                return (BufLen == 0);

            while (BufLen > 0)
            {
                SendLen = commproCom.MAX_BUFFER_LEN - CmdHeaderSize;
                if (SendLen > BufLen)
                {
                    SendLen = BufLen;
                }

                // Up to 5 tries per chunk. A 2002, 2000 or 2004 reply accepts the chunk.
                reTries = 5;
                while (reTries-- > 0)
                {
                    Cmd = 1501;

                    // Send the buffer
                    Array.Copy(Buf, offset, CmdBuffer, 0, SendLen);
                    SendCmd(ref Cmd, CmdBuffer, 0, SendLen, DataDelay);
                    if (Cmd == 2002 || Cmd == 2000 || Cmd == 2004)
                    {
                        Cmd = 2000;
                        break;
                    }
                    // sendcmd advanced ReplyID, so stepping it back makes the resend reuse the
                    // same ID. Example: a chunk sent as ID 7 leaves ReplyID at 8, the failure
                    // brings it back to 7, and the resend carries 7 again.
                    if (reTries > 0)
                        ReplyID--;
                }

                // Only five failed tries leave reTries at -1. A success breaks out with it at 0 or
                // more.
                if (reTries < 0)
                    break;

                offset += SendLen;
                BufLen -= SendLen;
            }

            return (BufLen == 0);
        }

        /// <summary>
        /// Hashes the payload, sends it with ZEMBPRO_SENDDATA, then asks with command 119 for the
        /// hash the other side computed. It sends the caller's command only if the hashes match or
        /// 119 is answered with 65535. It returns the session value from the last SendCmd, or 0 on
        /// a hash mismatch or a failed transfer.
        /// </summary>
        public int ZEMBPRO_SENDCMDDATA(ref ushort Cmd, byte[] Buf, int BufLen, byte[] CmdBuf, int SendLen, int TimeOutMS)
        {
            bool blnRet;
            uint Checksum;
            int status;
            byte[] CmdBuffer;

            Checksum = hashpjw(Buf, BufLen);

            blnRet = ZEMBPRO_SENDDATA(Buf, BufLen, TimeOutMS);

            if (blnRet == true)
            {
                ushort checkCmd = 119;
                CmdBuffer = new byte[4];
                uint checkHash = 0;
                // The 4-byte reply payload lands in CmdBuffer and is read as a host-order hash.
                status = SendCmd(ref checkCmd, CmdBuffer, 4, 0, TimeOutMS);
                checkHash = (uint)BitConverter.ToInt32(CmdBuffer, 0);
                if ((checkCmd == 2000 && checkHash == Checksum) || checkCmd == 65535)
                {
                    // BufLen 0 means any reply payload to the caller's command is discarded, and
                    // the timeout passed is four times TimeOutMS.
                    status = SendCmd(ref Cmd, CmdBuf, 0, SendLen, 4 * TimeOutMS);
                    if (Cmd == 2000 || Cmd == 2004)
                    {
                        // 1502 is sent after the command, and sent once more with no buffer if the
                        // first reply is not 2000. The caller then sees 2000 either way.
                        Cmd = 1502;
                        CmdBuffer = new byte[0];
                        status = SendCmd(ref Cmd, CmdBuffer, 0, 0, 1000);
                        if (Cmd != 2000)
                        {
                            Cmd = 1502;
                            status = SendCmd(ref Cmd, null, 0, 0, 1000);
                        }
                        Cmd = 2000;
                    }
                }
                else
                {
                    status = 0;
                }
                return status;
            }
            // The data transfer failed, so the caller's command is never sent.
            Cmd = 65534;
            return 0;
        }

        /// <summary>
        /// strIPAddress is appended to a fixed prefix from StringTable to form the port name, and
        /// Port is used as the baud rate. It returns 0 once command 1000 is answered with 2000, and
        /// -1 otherwise.
        /// </summary>
        public int Init(string strIPAddress, int Port, ReadCallBack CallBack, int CommKey, int ConnectionTimeOutMS)
        {
            int ret;

            try
            {
                _serialPort = new SerialPort();
                _serialPort.PortName = StringTable.Get0() + strIPAddress;
                _serialPort.BaudRate = Port;
                _serialPort.ReadTimeout = 30000;
                _serialPort.WriteTimeout = 30000;
                _serialPort.ReadBufferSize = 262144;
                _serialPort.Open();
            }
            catch (Exception ex)
            {
                // An open failure is only logged, and setup goes on with a port that is not open.
                Console.WriteLine(StringTable.Get1() + ex.ToString());
            }

            // Buffer and the events are created before the reader starts, because it uses all of
            // them at once.
            Buffer = new byte[MAX_BUFFER_LEN];
            WaitDataEvent = new ManualResetEvent(false);
            WaitKillEvent = new ManualResetEvent(false);
            WaitReadFinishEvent = new ManualResetEvent(false);
            WaitResumeEvent = new ManualResetEvent(false);
            WaitThreadEndEvent = new ManualResetEvent(false);
            WaitReadBigDateFinish = new ManualResetEvent(false);

            cmdHeader = new TCmdHeader();
            CmdHeaderSize = Marshal.SizeOf(cmdHeader);
            this.ReadCallBackFunc = CallBack;
            SessionID = 0;
            ReplyID = 1;
            // Overrides the marshalled size, so all header offsets in this class assume 8 bytes.
            CmdHeaderSize = 8;

            ReadThread = new Thread(new ThreadStart(this.ReadThreadFunc));
            ReadThread.Start();
            ushort Cmd = 1000;

            // This first command goes out with SessionID 0, and the session field of the reply
            // becomes SessionID for later packets.
            ret = SendCmd(ref Cmd, null, 0, 0, ConnectionTimeOutMS);

            if (Cmd == 2000)
            {
                SessionID = (ushort)ret;
                return 0;
            }
            else
                return -1;
        }

        /// <summary>
        /// Stops the reader and closes the port. Because _serialPort is nulled, a second call
        /// returns 0 at once.
        /// </summary>
        public int Close()
        {
            if (_serialPort != null)
            {
                WaitKillEvent.Set();
                // Waits up to 6 seconds for the reader to leave its loop. The port is closed and
                // the thread aborted whether or not it does.
                if (WaitThreadEndEvent.WaitOne(6000, false))
                {
                    _serialPort.Close();
                    ReadThread.Abort();
                }
                else
                {
                    _serialPort.Close();
                    ReadThread.Abort();
                }
                _serialPort = null;
                return 0;
            }
            return 0;
        }

        /// <summary>
        /// Sends Cmd with the reader parked. The first 4 bytes of the reply, which land in SendBuf,
        /// give the total length, and the data is then fetched in 200-byte pieces through
        /// ReadBlock_LargeTmp. It returns the byte count with Cmd 2000, or -1 with Cmd 65531.
        /// </summary>
        public int READDATA_PICE_BY_PICE(ref ushort Cmd, byte[] SendBuf, int SendLen, byte[] Buf, int BufLen, bool CheckData, int TimeOutMS, ref int RecLen)
        {
            int retValue;
            byte[] pieceBuf;
            int failed;
            int totalLen;
            int offset;
            int blockLen;
            int Size;
            int received;
            int noRep;

            pieceBuf = new byte[409600];
            failed = 0;
            totalLen = 0;
            offset = 0;
            blockLen = 0;
            Size = 0;
            received = 0;
            retValue = 0;
            noRep = 0;

            sendcmd(ref Cmd, SendBuf, MAX_BUFFER_LEN, 0, TimeOutMS, true, ref noRep);

            if (Cmd == 2000)
            {
                totalLen = BitConverter.ToInt32(SendBuf, 0);

                while (offset < totalLen)
                {
                    // Example: a total of 450 bytes is fetched as 200, 200 and 50.
                    if ((totalLen - offset) > 200)
                    {
                        blockLen = 200;
                    }
                    else
                    {
                        blockLen = totalLen - offset;
                    }

                    // Each piece gets up to 3 tries. A piece that fails all three stops the whole
                    // read.
                    for (int retry = 0; retry < 3; retry++)
                    {
                        Size = ReadBlock_LargeTmp(pieceBuf, offset, blockLen, 100000);

                        if (Size > 0)
                        {
                            Array.Copy(pieceBuf, 0, Buf, received, Size);
                            received = received + Size;
                            failed = 0;
                            offset = offset + blockLen;
                            break;
                        }
                        failed = 1;
                    }

                    if (failed > 0)
                        break;
                }

                // 2019 is sent after the pieces whether or not they all arrived.
                Cmd = 2019;
                sendcmd(ref Cmd, SendBuf, MAX_BUFFER_LEN, 0, TimeOutMS, true, ref noRep);
            }

            if (failed > 0)
            {
                retValue = -1;
                Cmd = 65531;
            }
            else
            {
                Cmd = 2000;
                retValue = received;
            }
            // Reopens reader polling, which stayed closed because every send here used Wait true.
            WaitResumeEvent.Set();
            return retValue;
        }

        /// <summary>
        /// Requests size bytes at offset with command 2018. After a 1500 reply it reads 1501
        /// packets directly from the port until a 2000 ends them, checking each packet's checksum.
        /// It returns the byte count only when both the total length and the 16-bit checksum match
        /// the values in the 1500 reply, and -1 otherwise.
        /// </summary>
        private int ReadBlock_LargeTmp(byte[] buf, int offset, int size, int timeout)
        {
            int ret;
            byte[] array;
            int length;
            int expected;
            int received;
            int failed;
            ushort cmd;
            ushort checkSum;
            int noRep;

            ret = 0;
            cmd = 0;
            expected = 0;
            length = 0;
            received = 0;
            checkSum = 0;
            failed = 0;
            array = new byte[MAX_BUFFER_LEN_TCP];

            cmdHeader = (TCmdHeader)RawDeserialize(array, typeof(TCmdHeader));

            // Offset and size go in the first 8 bytes of buf in host byte order. The reply and the
            // data then overwrite buf from index 0.
            Array.Copy(BitConverter.GetBytes(offset), buf, 4);
            Array.Copy(BitConverter.GetBytes(size), 0, buf, 4, 4);

            cmd = 2018;
            noRep = 0;
            ret = sendcmd(ref cmd, buf, MAX_BUFFER_LEN, 8, timeout, true, ref noRep);
            if (cmd == 1500)
            {
                // The 1500 reply's payload holds the expected length at bytes 0-3 and the checksum
                // of the whole piece at bytes 4-5.
                expected = BitConverter.ToInt32(buf, 0);
                checkSum = BitConverter.ToUInt16(buf, 4);

                while (true)
                {
                    // Single-reply mode strips the serial frame header, so length covers the
                    // command header plus its payload.
                    length = EMBUDP_READ(array, MAX_BUFFER_LEN, timeout);

                    if (length <= 0)
                    {
                        failed = 1;
                        break;
                    }

                    cmdHeader = (TCmdHeader)RawDeserialize(array, typeof(TCmdHeader));
                    cmd = cmdHeader.Command;
                    // Each 1501 packet is checked with its checksum field zeroed, and its payload
                    // is appended after the bytes already received.
                    if (cmd == 1501)
                    {
                        ushort recvCheckSum = cmdHeader.CheckSum;
                        cmdHeader.CheckSum = 0;
                        Array.Copy(RawSerialize(cmdHeader), 0, array, 0, CmdHeaderSize);
                        if (recvCheckSum != in_chksum(array, length))
                        {
                            failed = 1;
                            break;
                        }
                        Array.Copy(array, Marshal.SizeOf(cmdHeader), buf, received, (length - Marshal.SizeOf(cmdHeader)));
                        received = received + (length - Marshal.SizeOf(cmdHeader));
                        continue;
                    }

                    // A 2000 packet ends the stream normally. Any other command marks failure.
                    if (cmd != 2000) { failed = 1; }
                    break;
                }
                // Releases the reader from its wait after the 1500 reply.
                WaitReadBigDateFinish.Set();
            }

            // The checksum covers only the bytes received. A piece is accepted only if it matches
            // and the received count equals the expected one.
            if (checkSum == in_chksum(buf, received))
                ret = received;
            else
                failed = 1;

            if ((failed > 0) || (expected != received))
                ret = -1;

            return ret;
        }

        /// <summary>
        /// Creates the serial frame header that sendcmd fills for every outgoing frame.
        /// </summary>
        public commproCom()
        {
            rscmdHeader = new TRSHeader();
        }
    }
}
