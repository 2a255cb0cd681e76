/*
 * Talks to a device over a TCP socket using an 8-byte command header that carries a command code,
 * a ones'-complement checksum, a session ID and a reply ID, followed by the payload. Init
 * connects, creates the events, starts a background reader thread and then runs the connect and,
 * if asked, the authentication exchange; Init must run before anything else. The reader thread
 * acknowledges device-initiated command 500 messages and passes them to a callback. It hands every
 * other reply to sendcmd through the shared Buffer, ReplyLen and a set of manual-reset events.
 * Higher-level routines build on sendcmd: READDATA pauses the reader and reads multi-packet block
 * transfers straight from the socket, ZEMBPRO_READDATA2 runs the buffered 1503/1504/1502 sequence
 * with a hash check, and ZEMBPRO_SENDDATA uploads data in chunks. Close stops the thread and
 * releases the socket.
 */
using System;
using System.Net.Sockets;
using System.Net;
using System.Runtime.InteropServices;
using System.Threading; 

namespace TalleVik
{
    /// <summary>
    /// Obtine date de la un dispozitiv pe TCP/IP.
    /// </summary>
    internal sealed partial class commproTcp: IMyInterface
    {
        #region Constante.

        /// <summary>
        /// Largest packet handled by the reader: 1024 bytes of payload plus the 8-byte header,
        /// which is why upload chunks are MAX_BUFFER_LEN - CmdHeaderSize = 1024 bytes.
        /// </summary>
        public const int MAX_BUFFER_LEN = 1024 + 8;
        /// <summary>
        /// Upper bound for one outgoing packet in sendcmd (header plus payload). It is also the
        /// size of the scratch receive buffer in ReadBlock_LargeTmp.
        /// </summary>
        public const int MAX_BUFFER_LEN_TCP = 65536;


        public const int FCT_EMPTY = 0xff;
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
        public const int FCT_SYSTEM_NONE = 0xf0;
        public const int FCT_WEBPAGES = 12;
        public const int FCT_ALL = -1;

        /// <summary>
        /// Floor for the block size in ZEMBPRO_READMEMORY. It is also the extra room added to
        /// BufLen in ReadBlock and the size of the request buffers.
        /// </summary>
        private const int MinBlockSize = 1024;

        /// <summary>
        /// Modulus applied to the result of hashpjw, so hashes lie in 0 to 0xfeffff.
        /// </summary>
        const int PRIME_TBLSIZ = 0xff0000;

        const int REPCMD = 2;
        const int CMD_RS = 0x81;
        #endregion

        #region Variabile comunicare cu thread.
        /// <summary>
        /// Set by the reader thread once a reply for the pending command is in Buffer; sendcmd
        /// resets it before each send and waits on it.
        /// </summary>
        private ManualResetEvent WaitDataEvent;
        /// <summary>
        /// Gates the reader thread: while it is reset, the reader does not touch the socket, so
        /// READDATA and ReadBlock_LargeTmp can read follow-up packets themselves. sendcmd sets it,
        /// and the reader resets it when it delivers a reply.
        /// </summary>
        private ManualResetEvent WaitResumeEvent;
        /// <summary>
        /// Reset while the reader thread is inside a socket read and set again right after.
        /// </summary>
        private ManualResetEvent WaitReadFinishEvent;
        /// <summary>
        /// Shutdown signal checked by the reader loop, both receive helpers and sendcmd; Close sets
        /// it.
        /// </summary>
        private ManualResetEvent WaitKillEvent;
        /// <summary>
        /// Reset when a reader loop starts and set when it exits; Close waits on it for up to 6000
        /// ms.
        /// </summary>
        private ManualResetEvent WaitThreadEndEvent;
        #endregion

        private ushort SessionID;
        /// <summary>
        /// Reply ID placed in the next outgoing header; sendcmd advances it by one per command, and
        /// the reader accepts replies whose ID is at least ReplyID - 1.
        /// </summary>
        private ushort ReplyID;

        private int DeviceID;
        /// <summary>
        /// Payload length of the last accepted reply (packet length minus header); sendcmd sets it
        /// to -1 before sending, so -1 afterwards means no reply arrived.
        /// </summary>
        private int ReplyLen;
        /// <summary>
        /// Timeout for each upload chunk; ZEMBPRO_SENDDATA fills it from its first TimeOutMS and
        /// keeps that value for later calls.
        /// </summary>
        private int DataDelay;
        private uint BlockSize;

        private int CmdHeaderSize;

        /// <summary>
        /// Shared receive buffer of MAX_BUFFER_LEN bytes: the reader thread writes a whole packet
        /// here, header included, and sendcmd and ZEMBPRO_READDATA2 read the payload from offset 8.
        /// </summary>
        private byte[] Buffer;

        /// <summary>
        /// Header reused for building requests and parsing replies by sendcmd, READDATA,
        /// ReadBlock_LargeTmp and the serial reader; calls that share it must not overlap.
        /// </summary>
        private TCmdHeader cmdHeader;

        private Thread ReadThread;

        ReadCallBack ReadCallBackFunc;

        public Socket sock;

        private IPEndPoint ipeSrc;
        private EndPoint endPointDst;

        private System.IO.Ports.SerialPort _serialPort;

        public ReadCallBack readcallback;

        private TRSHeader rscmdHeader;

        #region Marshaling functions

        /// <summary>
        /// Serializare alocand spatiu temporar in memorie.
        /// </summary>
        public static byte[] RawSerialize(object anything)
        {
            // use IntPtr instead of unsafe code
            int rawsize = Marshal.SizeOf(anything);
            // Marshals the structure into a temporary unmanaged block of exactly Marshal.SizeOf
            // bytes, copies that block into a managed array and frees it.
            IntPtr ptrBuf = Marshal.AllocHGlobal(rawsize);
            Marshal.StructureToPtr(anything, ptrBuf, false);
            byte[] rawdata = new byte[rawsize];
            Marshal.Copy(ptrBuf, rawdata, 0, rawsize);
            Marshal.FreeHGlobal(ptrBuf);
            return rawdata;
        }

        /// <summary>
        /// Deserilalizare alocand spatiu temporar in memorie.
        /// </summary>
        public static Object RawDeserialize(byte[] rawdata, System.Type type)
        {
            // Returns null when rawdata is shorter than the marshaled size of the type; otherwise
            // only the first rawsize bytes are used and any payload after them is ignored.
            int rawsize = Marshal.SizeOf(type);
            if (rawsize > rawdata.Length)
                return null;
            IntPtr buffer = Marshal.AllocHGlobal(rawsize);
            Marshal.Copy(rawdata, 0, buffer, rawsize);
            object retobj = Marshal.PtrToStructure(buffer, type);
            Marshal.FreeHGlobal(buffer);
            return retobj;
        }
        #endregion

        #region Check functions

        /// <summary>
        /// Folds the buffer into a hash that ZEMBPRO_READDATA2 compares with the device's hash and
        /// ZEMBPRO_SENDCMDDATA compares with the upload check reply. Each byte is added after a
        /// 4-bit left shift. Example for bytes {1, 2}: h = 1, then h = 0x10 + 2 = 0x12, and 0x12 %
        /// 0xff0000 = 18.
        /// </summary>
        private uint hashpjw(byte[] buff, int nbytes)
        {
            uint h = 0;
            for (int j = 0; nbytes-- > 0; j++)
            {
                h = (h << 4) + buff[j];
                // Picks out the top nibble (bits 28-31). When it is set, it is XORed back into
                // bits 4-7 and then cleared, so h keeps at most 28 significant bits after each
                // step.
                int g = (int)h & (0xf << 28);
                if (0 != g)
                {
                    h ^= (uint)g >> 24;
                    h ^= (uint)g;
                }
            }
            return h % PRIME_TBLSIZ;
        }

        /// <summary>
        /// Functie ce calculeaza checksum pentru cod original.
        /// </summary>
        private ushort in_chksum(byte[] nbuf, int nbytes)
        {
            // Sums the data as 16-bit words, folds the carries and returns the ones' complement of
            // the sum. The same function both builds and checks the header checksum: the CheckSum
            // field is zeroed before the computation.
            uint sum, oddbyte;
            IntPtr in_buff = Marshal.AllocHGlobal(nbytes);
            
            int pi=0;//pozitia IntPtr
            Marshal.Copy(nbuf, 0, in_buff, nbytes);

            sum = 0;
            while (nbytes > 1)
            {
                // Words are read from unmanaged memory in the machine's byte order. On a
                // little-endian host the bytes {0x01, 0x00, 0x02} give word 1 plus an odd byte of
                // 2, so the sum is 3 and the result is ~3 = 0xFFFC.
                short temp = Marshal.ReadInt16(in_buff, pi);
                sum = sum + (ushort)temp;
                pi += 2;
                // Folds early once bit 31 is set, so adding further words cannot overflow the
                // 32-bit sum.
                if ((sum & 0x80000000) != 0)
                {
                    sum = (sum & 0xFFFF) + (sum >> 16);
                }

                nbytes -= 2;
            }
            if (nbytes == 1)
            {
                oddbyte = Marshal.ReadByte(in_buff, pi);
                sum = sum + oddbyte;
            }
            // Final folding until the sum fits in 16 bits. For nbytes == 0 the sum stays 0 and the
            // result is 0xFFFF.
            while ((sum >> 16) != 0)
            {
                sum = (sum & 0xFFFF) + (sum >> 16);
            }
            Marshal.FreeHGlobal(in_buff);

            return (ushort)~sum;
        }
        #endregion

        #region Functions UDP

        /// <summary>
        /// Primire date de pe socket.
        /// </summary>
        public int EMBUDP_READ(byte[] buff, int Maxbuffer, int TimeOutS)
        {
            int retlen = 0;
            // The timeout is compared against DateTime ticks (100 ns each), not milliseconds.
            // TimeOutS = 200 gives 200 * 1000 = 200000 ticks, so this method waits for 20 ms.
            long ticks1 = DateTime.Now.Ticks;
            EndPoint endPoint = endPointDst;
            long timeout = TimeOutS * 1000;

            do
            {
                try
                {
                    // Checks for shutdown for up to 1 ms on each pass. A kill breaks out with
                    // retlen still 0, so callers see the same result as a timeout.
                    if (this.WaitKillEvent.WaitOne(1, false))
                        break;

                    // Poll waits 10 microseconds for readable data; a single receive then returns
                    // whatever is available, up to Maxbuffer bytes.
                    if (sock != null && sock.Poll(10, SelectMode.SelectRead))
                    {
                        retlen = sock.ReceiveFrom(buff, Maxbuffer, SocketFlags.None, ref endPoint);
                        break;
                    }
                }
                catch (Exception e)
                {
                    // Exceptions are only logged, and the loop keeps polling until the timeout
                    // runs out.
                    Console.WriteLine(ConstantsNetZKEUEM.MES_ERROR + e.ToString() + ConstantsNetZKEUEM.MES_ENDPOINT + endPoint.ToString());
                }
            }
            while ((DateTime.Now.Ticks - ticks1) <= timeout);
            return retlen;
        }

        /// <summary>
        /// Primire date de pe portul serial.
        /// </summary>
        public int EMBUDP_READ_COM(byte[] buff, int Maxbuffer, int TimeOutS)
        {
            int retlen = 0;
            long ticks1 = DateTime.Now.Ticks;
            // Same tick-based timeout as EMBUDP_READ.
            long timeout = TimeOutS * 1000;

            do
            {
                try
                {
                    if (WaitKillEvent.WaitOne(1, false))
                        break;

                    // When the port is open, this pass sleeps 10 ms, reads whatever bytes are
                    // pending and leaves the loop even if none arrived, so it returns 0 without
                    // waiting out the timeout. A closed or missing port keeps the loop spinning
                    // until the timeout.
                    if (_serialPort != null && _serialPort.IsOpen == true)
                    {
                        System.Threading.Thread.Sleep(10);
                        if (_serialPort.BytesToRead > 0)
                            retlen = _serialPort.Read(buff, 0, Maxbuffer);
                        break;
                    }
                }
                catch (Exception e)
                {
                    Console.WriteLine(ConstantsNetZKEUEM.MES_ERROR + e.ToString());
                }
            }
            while ((DateTime.Now.Ticks - ticks1) <= timeout);
            return retlen;
        }
        #endregion

        #region Thread functions

        /// <summary>
        /// Thread-ul care citeste datele primite.
        /// </summary>
        private void ReadThreadFunc()
        {
            int retlen;
            int cs;
            // Last reply ID passed to the callback, so a repeated command 500 packet is
            // acknowledged again but not delivered twice. -1 means nothing has been delivered yet.
            int lastReplyID = -1;
            TCmdHeader cmdHeader;

            this.WaitThreadEndEvent.Reset();

            while (1 != 0)
            {
                if (this.WaitKillEvent.WaitOne(0, false))
                    break;

                // Waits up to 8 ms for permission to read. While sendcmd or READDATA keep this
                // event reset, the socket is left to them.
                if (!this.WaitResumeEvent.WaitOne(8, false))
                    continue;

                this.WaitReadFinishEvent.Reset();
                // Reads one packet into the shared Buffer; 200 means a 20 ms wait with the
                // tick-based timeout in EMBUDP_READ.
                retlen = EMBUDP_READ(this.Buffer, MAX_BUFFER_LEN, 200);

                this.WaitReadFinishEvent.Set();

                // Checks again after the read, because Close may have fired while the read was
                // waiting.
                if (this.WaitKillEvent.WaitOne(0, false))
                    break;

                if (retlen <= 0)
                    continue;

                // Checks the packet by saving the received checksum, writing the header back with
                // CheckSum = 0 and recomputing over the whole packet (header plus payload). Buffer
                // therefore keeps a zero checksum field for sendcmd to read.
                cmdHeader = (TCmdHeader)RawDeserialize(this.Buffer, typeof(TCmdHeader));

                cs = cmdHeader.CheckSum;
                cmdHeader.CheckSum = 0;
                Array.Copy(RawSerialize(cmdHeader), 0, this.Buffer, 0, this.CmdHeaderSize);

                if (cs != this.in_chksum(this.Buffer, retlen))
                {
                    Console.WriteLine(ConstantsNetZKEUEM.MES_BAD_CS);
                    continue;
                }

                // Command 500 is pushed by the device on its own. It is passed to the callback
                // with the header's SessionID field, the payload length and Buffer. It is then
                // answered with CMD_ACK_OK, carrying this connection's SessionID and a fresh
                // checksum.
                if (cmdHeader.Command == 500)
                {
                    // A packet whose ReplyID equals the last delivered one is skipped, except when
                    // that ID is 0, which is always delivered.
                    if ((this.ReadCallBackFunc != null) && (lastReplyID != cmdHeader.ReplyID || lastReplyID == 0))
                    {
                        this.ReadCallBackFunc(cmdHeader.SessionID, (retlen - CmdHeaderSize), this.Buffer);
                        lastReplyID = cmdHeader.ReplyID;
                    }

                    cmdHeader.Command = ConstantsNetZKEUEM.CMD_ACK_OK;
                    cmdHeader.SessionID = this.SessionID;
                    cmdHeader.CheckSum = 0;
                    cmdHeader.CheckSum = this.in_chksum(RawSerialize(cmdHeader), this.CmdHeaderSize);

                    this.sock.SendTo(RawSerialize(cmdHeader), this.CmdHeaderSize, SocketFlags.None, this.endPointDst);
                }
                else if (cmdHeader.ReplyID >= this.ReplyID - 1)
                {
                    this.ReplyLen = retlen - this.CmdHeaderSize;
                    // Pauses the reader before signalling, so the next packet cannot overwrite
                    // Buffer before sendcmd has copied the reply out.
                    this.WaitResumeEvent.Reset();
                    this.WaitDataEvent.Set();
                }
            }

            this.WaitThreadEndEvent.Set();
        }

        /// <summary>
        /// Thread-ul care citeste datele primite pe portul serial.
        /// </summary>
        private void ReadThreadFuncCom()
        {
            int retlen;
            int cs;
            int lastReplyID = -1;

            this.WaitThreadEndEvent.Reset();
            // The serial frames carry 8 leading bytes ahead of the command header, so data is
            // received into this buffer and copied into Buffer without them.
            Byte[] recvBuf = new byte[(1024 * 2)];

            while (1 != 0)
            {
                if (this.WaitKillEvent.WaitOne(0, false))
                    break;

                if (!this.WaitResumeEvent.WaitOne(8, false))
                    continue;

                this.WaitReadFinishEvent.Reset();
                Console.WriteLine(ConstantsNetZKEUEM.MES_READ_START);

                retlen = this.EMBUDP_READ_COM(recvBuf, MAX_BUFFER_LEN, 200);

                if (retlen > 0)
                {
                    Console.WriteLine(ConstantsNetZKEUEM.MES_LEN_READ, retlen);
                }

                this.WaitReadFinishEvent.Set();

                if (this.WaitKillEvent.WaitOne(0, false))
                    break;

                // A frame of 8 bytes or fewer holds no header and is skipped. For longer frames
                // every length below is taken minus those 8 leading bytes.
                if ((retlen - 8) <= 0)
                    continue;

                Array.Copy(recvBuf, 8, this.Buffer, 0, (retlen - 8));
                this.cmdHeader = (TCmdHeader)RawDeserialize(this.Buffer, typeof(TCmdHeader));
                cs = this.cmdHeader.CheckSum;
                this.cmdHeader.CheckSum = 0;

                Array.Copy(RawSerialize(this.cmdHeader), 0, this.Buffer, 0, this.CmdHeaderSize);
                if (cs != this.in_chksum(this.Buffer, retlen - 8))
                {
                    Console.WriteLine(ConstantsNetZKEUEM.MES_BAD_CS);
                    continue;
                }

                if (this.cmdHeader.Command == 500)
                {
                    if (this.ReadCallBackFunc != null)
                    {
                        if ((lastReplyID != this.cmdHeader.ReplyID) || (lastReplyID == 0))
                        {
                            // The payload length excludes both the 8 leading bytes and the command
                            // header.
                            this.ReadCallBackFunc(this.cmdHeader.SessionID, (retlen - this.CmdHeaderSize - 8), this.Buffer);
                            lastReplyID = this.cmdHeader.ReplyID;
                        }
                    }

                    this.cmdHeader.Command = ConstantsNetZKEUEM.CMD_ACK_OK;
                    this.cmdHeader.SessionID = this.SessionID;
                    this.cmdHeader.CheckSum = 0;
                    this.cmdHeader.CheckSum = this.in_chksum(RawSerialize(this.cmdHeader), this.CmdHeaderSize);

                    this.sock.SendTo(RawSerialize(this.cmdHeader), this.CmdHeaderSize, SocketFlags.None, this.endPointDst);
                }
                else if (this.cmdHeader.ReplyID >= this.ReplyID - 1)
                {
                    // Same reply hand-off as the socket reader, with the 8 leading bytes
                    // subtracted.
                    this.ReplyLen = retlen - this.CmdHeaderSize - 8;
                    this.WaitResumeEvent.Reset();
                    this.WaitDataEvent.Set();
                }
            }

            this.WaitThreadEndEvent.Set();
        }

        /// <summary>
        /// Trimite comanda , iar dupa un timeout in milisecunde se anuleaza.
        /// </summary>
        public int SendCmd(ref ushort Cmd, byte[] Buf, int BufLen, int SendLen, int TimeOutMS)
        {
            // Sends with Wait = false, so the reader thread is resumed afterwards and keeps
            // listening; the return value is the session ID from sendcmd.
            int noRep = 0;
            return this.sendcmd(ref Cmd, Buf, BufLen, SendLen, TimeOutMS, false, ref noRep);
        }

        /// <summary>
        /// Trimite comanda , iar dupa un timeout in milisecunde se anuleaza.
        /// </summary>
        public int sendcmd(ref ushort Cmd, byte[] Buf, int BufLen, int SendLen, int TimeOutMS, bool Wait, ref int noRep)
        {
            // Sends one command and waits for its reply. Returns the reply header's SessionID, -1
            // when the socket accepts no bytes, or -2 when every try timed out. Cmd comes back
            // holding the reply command or an error code (65533 oversize/send failure, 65534 no
            // reply). Up to BufLen bytes of reply payload are copied into Buf.
            int len, sessid = 0;
            int rtry, rtimes;
            byte[] vector = new byte[MAX_BUFFER_LEN_TCP];
            ushort repid;
            int buflen = SendLen + Marshal.SizeOf(this.cmdHeader);

            // Header plus payload must fit in 65536 bytes; larger requests are refused with Cmd =
            // 65533 before anything is sent.
            if (MAX_BUFFER_LEN_TCP < buflen)
            {
                Cmd = 65533;
                return 0;
            }

            // The checksum is computed with the field zeroed and then written into the header,
            // which is serialized a second time over the first 8 bytes of the packet.
            this.cmdHeader.CheckSum = 0;
            this.cmdHeader.Command = Cmd;
            this.cmdHeader.ReplyID = this.ReplyID;
            // The request carries the current ReplyID, and ReplyID is advanced to repid only after
            // sending. Example: ReplyID 10 goes out in the header, ReplyID becomes 11, and the
            // reader then accepts replies with ID >= 10.
            repid = (ushort)(this.ReplyID + 1);
            this.cmdHeader.SessionID = this.SessionID;
            Array.Copy(RawSerialize(this.cmdHeader), 0, vector, 0, this.CmdHeaderSize);
            if (SendLen > 0)
                Array.Copy(Buf, 0, vector, Marshal.SizeOf(this.cmdHeader), SendLen);
            this.cmdHeader.CheckSum = this.in_chksum(vector, buflen);
            Array.Copy(RawSerialize(this.cmdHeader), 0, vector, 0, this.CmdHeaderSize);

            // Number of tries: 2 by default, 4 when a reply payload is expected (BufLen > 0), 2
            // for CMD_CONNECT, 1 for command 1001, and 1 whenever TimeOutMS is 0.
            rtry = 0;
            rtimes = 2;
            if (BufLen > 0)
                rtimes += 2;
            if (Cmd == ConstantsNetZKEUEM.CMD_CONNECT)
                rtimes = 2;
            else if (Cmd == 1001)
                rtimes = 1;
            if (TimeOutMS == 0)
                rtimes = 1;

            while (rtry++ < rtimes)
            {
                // Both events are reset before sending, so a reply left over from an earlier try
                // cannot satisfy this wait.
                this.WaitDataEvent.Reset();
                this.WaitResumeEvent.Reset();

                if (this.WaitKillEvent.WaitOne(1, false))
                    break;

                Thread.Sleep(10);
                // -1 marks "no reply yet"; the reader overwrites it only when it accepts a reply.
                this.ReplyLen = -1;

                try
                {
                    if (sock.SendTo(vector, buflen, SocketFlags.None, endPointDst) == 0)
                    {
                        Cmd = 65533;
                        sessid = -1;
                        break;
                    }
                }
                catch (Exception e)
                {
                    Console.WriteLine(e.ToString());
                }

                this.ReplyID = repid;
                // Lets the reader thread receive the reply.
                this.WaitResumeEvent.Set();
                if (this.WaitKillEvent.WaitOne(1, false))
                    break;

                // The wait result is not used; ReplyLen tells whether a reply arrived within
                // TimeOutMS.
                this.WaitDataEvent.WaitOne(TimeOutMS, false);
                if (this.ReplyLen < 0)
                    continue;

                len = this.ReplyLen;
                // The reply header is parsed from Buffer, where the reader left it with its
                // checksum field zeroed.
                this.cmdHeader = (TCmdHeader)RawDeserialize(this.Buffer, typeof(TCmdHeader));
                if (len > BufLen)
                    len = BufLen;

                if (len > 0)
                    Array.Copy(this.Buffer, this.CmdHeaderSize, Buf, 0, len);

                if (this.cmdHeader.Command == 2004)
                {
                    Cmd = 2004;
                }
                else
                {
                    // A 2003 reply is not accepted as an answer; the loop tries again and the try
                    // counts against rtimes.
                    if (this.cmdHeader.Command == 2003)
                        continue;

                    Cmd = this.cmdHeader.Command;
                }
                sessid = this.cmdHeader.SessionID;
                break;
            }
            // rtry exceeds rtimes only when the loop condition failed, meaning every try ran
            // without an accepted reply. Example with rtimes = 2: tries 1 and 2 run, the third
            // check leaves rtry = 3 > 2. A break on try 2 leaves rtry = 2, and a kill break never
            // reaches this branch.
            if (rtry > rtimes)
            {
                Cmd = 65534;
                Console.WriteLine(ConstantsNetZKEUEM.MES_NO_REPLY + this.endPointDst.ToString() + ConstantsNetZKEUEM.MES_FROM + this.sock.LocalEndPoint.ToString());
                sessid = -2;
            }

            // With Wait = true the reader stays paused after a reply (or stays running after a
            // timeout). Callers such as READDATA then read follow-up packets from the socket
            // themselves and must set WaitResumeEvent when done.
            if (!Wait)
                this.WaitResumeEvent.Set();

            return sessid;
        }

        /// <summary>
        /// Citeste un raspuns de la dispozitiv, pe blocuri.
        /// </summary>
        public int READDATA(ref ushort Cmd, byte[] SendBuf, int SendLen, byte[] Buf, int BufLen,
            bool CheckData, int TimeOutMS, ref int RecLen, byte[] Marks)
        {
            // Sends the request with the reader paused and collects the answer. A 1500 reply
            // announces a multi-packet transfer; a 1501 reply carries the data inline. Returns the
            // byte total or a negative code: -2 checksum, -3 bad block, -4 bad size or timeout, -5
            // incomplete. Marks and RecLen persist between calls, so a repeated attempt can finish
            // blocks that earlier attempts already received.
            int total = 0;
            int result = 0;
            int noRep = 0;
            uint count = 0;
            bool firstBlock = false;
            byte[] mybuff = new byte[MAX_BUFFER_LEN];
            byte[] MYtag = new byte[0];

            // The request goes out with Wait = true, so the reader thread stays paused and the
            // data packets that follow are read here directly. The reply payload overwrites
            // SendBuf.
            sendcmd(ref Cmd, SendBuf, MAX_BUFFER_LEN, SendLen, TimeOutMS, true, ref noRep);

            if (Cmd == 1500)
            {
                this.WaitResumeEvent.Reset();

                // A 1500 reply carries the total byte count at offset 0 and the block size at
                // offset 4. Example: total 2500 and blockSize 1024 give count = (2500 + 1023) /
                // 1024 = 3 blocks.
                total = BitConverter.ToInt32(SendBuf, 0);
                int blockSize = BitConverter.ToInt32(SendBuf, 4);

                if (blockSize <= 0 || total < 0)
                {
                    Cmd = 65531;
                    result = -4;
                    return result;
                }

                count = (uint)(((long)total + blockSize - 1) / blockSize);

                // When a previous attempt recorded a different total, its Marks no longer apply,
                // so RecLen is cleared.
                if (RecLen > 0 && total != RecLen)
                    RecLen = 0;

                if (CheckData)
                    MYtag = new byte[count];

                if (BufLen < total)
                {
                    Cmd = 65531;
                    return 0;
                }

                // Each packet wait uses a third of the command timeout.
                TimeOutMS /= 3;

                int received = 0;
                // Data packets echo the reply ID the request went out with, which is ReplyID - 1
                // after sendcmd advanced it; packets with any other ID are skipped.
                int expectedReply = this.ReplyID - 1;

                while (received < count)
                {
                    int len = EMBUDP_READ(mybuff, mybuff.Length, TimeOutMS);
                    // On a read timeout the transfer still succeeds if Commpro.CheckFullData2
                    // reports nonzero for the per-call tags and the caller's Marks.
                    if (len <= 0)
                    {
                        if (Commpro.CheckFullData2(MYtag, Marks, count) != 0)
                        {
                            result = total;
                            Cmd = ConstantsNetZKEUEM.CMD_ACK_OK;
                        }
                        else
                        {
                            Cmd = 65531;
                            result = -4;
                        }
                        break;
                    }

                    this.cmdHeader = (TCmdHeader)RawDeserialize(mybuff, typeof(TCmdHeader));
                    if (this.cmdHeader.ReplyID != expectedReply)
                        continue;

                    // In data packets the SessionID field carries the block index, so it must lie
                    // below count. Its payload is placed at index * blockSize.
                    if (this.cmdHeader.SessionID >= count)
                    {
                        Cmd = 65531;
                        result = -3;
                        break;
                    }

                    if (this.cmdHeader.SessionID == 0)
                        firstBlock = true;

                    int offset = this.cmdHeader.SessionID * blockSize;
                    int dataLen = len - Marshal.SizeOf(this.cmdHeader);
                    // Rejects a packet whose payload would run past total, before anything is
                    // copied into Buf.
                    if (dataLen < 0 || (long)offset + dataLen > total)
                    {
                        Cmd = 65531;
                        result = -3;
                        break;
                    }

                    Array.Copy(mybuff, Marshal.SizeOf(this.cmdHeader), Buf, offset, dataLen);

                    if (CheckData)
                    {
                        // The per-packet checksum is checked the same way as in the reader: zero
                        // the field, rewrite the header and recompute over the whole packet.
                        // Passing blocks are tagged in MYtag.
                        ushort cs = this.cmdHeader.CheckSum;
                        this.cmdHeader.CheckSum = 0;
                        Array.Copy(RawSerialize(this.cmdHeader), 0, mybuff, 0, this.CmdHeaderSize);
                        if (dataLen > BufLen || cs != this.in_chksum(mybuff, len))
                        {
                            Cmd = 65531;
                            result = -2;
                            break;
                        }
                        MYtag[this.cmdHeader.SessionID] = 1;
                    }

                    received++;

                    // Reaching the last block index ends the loop without CheckData. With
                    // CheckData it ends the loop only when the completeness check also passes;
                    // otherwise reading continues until a timeout.
                    if (this.cmdHeader.SessionID + 1 == count)
                    {
                        if (!CheckData || Commpro.CheckFullData2(MYtag, Marks, count) != 0)
                            break;
                    }
                }

                // Without CheckData, success needs at least one received block and block 0 among
                // them; the last-block test alone does not prove every block arrived.
                if (!CheckData && received > 0 && firstBlock)
                {
                    Cmd = ConstantsNetZKEUEM.CMD_ACK_OK;
                    result = total;
                }
                else if (CheckData && (result == total || Commpro.CheckFullData2(MYtag, Marks, count) != 0))
                {
                    // After a verified transfer, one more packet is read and discarded (20 ms
                    // timeout).
                    EMBUDP_READ(mybuff, MAX_BUFFER_LEN, 100);
                    Cmd = ConstantsNetZKEUEM.CMD_ACK_OK;
                    result = total;
                }
                else
                {
                    Cmd = 65531;
                    if (result >= 0)
                        result = -5;
                }
            }
            else if (Cmd == 1501)
            {
                // An inline 1501 reply is accepted only when its length is exactly BufLen -
                // MinBlockSize. ReadBlock passes BufLen = Size + 1024, so the reply must match the
                // requested Size. The data sits in SendBuf, where sendcmd copied it.
                if (BufLen - MinBlockSize == this.ReplyLen)
                {
                    Marks[0] = 1;
                    total = this.ReplyLen;
                    Array.Copy(SendBuf, 0, Buf, 0, total);
                    result = total;
                    Cmd = ConstantsNetZKEUEM.CMD_ACK_OK;
                }
                else
                {
                    // Otherwise leftover packets are drained until a read returns nothing.
                    do { } while (EMBUDP_READ(mybuff, MAX_BUFFER_LEN, 100) > 0);
                }
            }
            else if (Cmd != 2001)
            {
                // 2001 is passed through unchanged (callers treat it as no data); every other
                // reply becomes 65534.
                Cmd = 65534;
            }

            if (MYtag.Length > 0)
            {
                // Merges this call's tags into Marks when the total matches the recorded one (or
                // none is recorded). commproCom.CheckFullData then decides over the combined
                // marks. When that fails, RecLen = total records which transfer the marks belong
                // to, for the next attempt.
                if (total == RecLen || RecLen == 0)
                {
                    if (Marks.Length > 0 && result != total)
                    {
                        for (int i = 0; i < count; i++)
                        {
                            if (MYtag[i] != 0)
                                Marks[i] = 1;
                        }

                        if (commproCom.CheckFullData(Marks, count) != 0)
                        {
                            Cmd = ConstantsNetZKEUEM.CMD_ACK_OK;
                            result = total;
                        }
                        else
                        {
                            RecLen = total;
                        }
                    }
                }
            }

            // On any failure, leftover packets are drained so they are not taken for the next
            // reply.
            if (result != total)
            {
                do { } while (EMBUDP_READ(mybuff, MAX_BUFFER_LEN, 100) > 0);
            }

            // Every return after a successful sendcmd path that reaches here resumes the reader
            // thread.
            this.WaitResumeEvent.Set();
            return result;
        }

        /// <summary>
        /// Calls READDATA once, or up to 6 times when CheckData is set. It stops at 2001 or at
        /// CMD_ACK_OK with a non-negative result. The marks array and recLen are shared across
        /// tries so partial block sets can add up; 2048 bytes of marks allow that many blocks.
        /// </summary>
        private int ZEMBPRO_READDATA1(ref ushort Cmd, byte[] Buf, int BufLen, int SendLen, bool CheckData, int TimeOutMS)
        {
            int result = 0;
            int retry = 1;
            ushort cmd = Cmd;
            byte[] sendBuf = new byte[MinBlockSize];
            byte[] saveBuf = new byte[MinBlockSize];
            byte[] marks = new byte[2048];
            int recLen = 0;

            if (SendLen > 0)
            {
                Array.Copy(Buf, 0, sendBuf, 0, SendLen);
                Array.Copy(Buf, 0, saveBuf, 0, SendLen);
            }

            if (CheckData)
                retry = 6;

            while (retry > 0)
            {
                cmd = Cmd;
                // READDATA overwrites the request buffer with the reply, so the original request
                // bytes are restored from saveBuf before each try.
                if (SendLen > 0)
                    Array.Copy(saveBuf, sendBuf, SendLen);

                result = READDATA(ref cmd, sendBuf, SendLen, Buf, BufLen, CheckData, TimeOutMS, ref recLen, marks);
                if (cmd == 2001 || (result >= 0 && cmd == ConstantsNetZKEUEM.CMD_ACK_OK))
                    break;

                retry--;
            }

            // An ACK_OK left after all tries ran out came with a negative result, so it is
            // reported as 65534 instead of success.
            if (retry <= 0 && cmd == ConstantsNetZKEUEM.CMD_ACK_OK && CheckData)
                Cmd = 65534;
            else
                Cmd = cmd;

            return result;
        }

        /// <summary>
        /// Reads Size bytes starting at Start in chunks of at most BlockSize and appends them to
        /// Buf. Returns the byte count, -2 on a non-retryable reply, or -3 after repeated failures
        /// at the minimum block size.
        /// </summary>
        private int ZEMBPRO_READMEMORY(ushort Cmd, uint Start, uint Size, uint BlockSize, int Retry, byte[] Buf)
        {
            uint len;
            uint retry = 10;
            uint total = 0;
            byte[] block = new byte[BlockSize];
            int res;

            while (Size > 0)
            {
                len = BlockSize;
                if (len > Size)
                    len = Size;

                res = ReadBlock(Cmd, Start, len, Retry, block);
                if (res == 0)
                {
                    Size -= len;
                    Start += len;
                    Array.Copy(block, 0L, Buf, (long)total, (long)len);
                    retry = 10;
                    total += len;
                }
                else
                {
                    if (res == -2)
                        return -2;

                    // A failed chunk shrinks the block size by a factor of 8. Example: 65536
                    // becomes 8192, then 1024; the next failure gives 128, which is raised back to
                    // 1024 and uses up one of the 10 retries.
                    BlockSize /= 8;
                    if (BlockSize < MinBlockSize)
                    {
                        if (retry-- == 0)
                            return -3;
                        BlockSize = MinBlockSize;
                    }
                }
            }
            return (int)total;
        }

        /// <summary>
        /// The request is the start offset and length as two 4-byte values at the front of Buf. Up
        /// to Retry attempts are made. Returns 0 on ACK_OK, -2 at once for any reply other than
        /// 65531, 1501 or 65533, and -1 when attempts run out.
        /// </summary>
        private int ReadBlock(ushort Cmd, uint Start, uint Size, int Retry, byte[] Buf)
        {
            while (Retry-- != 0)
            {
                Array.Copy(BitConverter.GetBytes(Start), Buf, 4);
                Array.Copy(BitConverter.GetBytes(Size), 0, Buf, 4, 4);

                ushort cmd = Cmd;
                // BufLen is Size + MinBlockSize; READDATA's inline 1501 path relies on that to
                // check the reply length.
                ZEMBPRO_READDATA1(ref cmd, Buf, (int)Size + MinBlockSize, 8, true, 32000);
                if (cmd == ConstantsNetZKEUEM.CMD_ACK_OK)
                    return 0;

                if (cmd != 65531 && cmd != 1501 && cmd != 65533)
                    return -2;
            }
            return -1;
        }

        /// <summary>
        /// Runs the buffered read: a 1503 request wraps the original command, then 1504 block reads
        /// are checked against a hash, then 1502 ends the transfer. Returns the byte total, 0 for
        /// no data, -1 for other failures, or -100 when the caller's buffer is too small.
        /// </summary>
        public int ZEMBPRO_READDATA2(ref ushort Cmd, byte[] Buf, int BufLen, int SendLen, int blockSize, int TimeOutMS)
        {
            int retLen;
            int retry = 5;
            int blockFlag;
            byte[] cmdBuf = new byte[1048];
            int size;
            uint total, hash;
            byte[] readBuf;

            // Request layout: byte 0 = 0, bytes 1-2 = the original command, bytes 3-10 = up to 8
            // bytes of caller parameters, 11 bytes in all.
            cmdBuf[0] = 0;
            Array.Copy(BitConverter.GetBytes(Cmd), 0, cmdBuf, 1, 2);
            if (SendLen > 0)
            {
                if (SendLen > 8)
                    SendLen = 8;
                Array.Copy(Buf, 0, cmdBuf, 3, SendLen);
            }

            Cmd = 1503;
            retLen = SendCmd(ref Cmd, cmdBuf, 1048, 11, 4 + TimeOutMS);

            // A 1501 reply means the device sent the result inline. The payload is copied from
            // Buffer after the 8-byte header, after checking its length against every buffer
            // involved.
            if (1501 == Cmd)
            {
                retLen = ReplyLen;
                if (retLen < 0 || retLen > BufLen || retLen > Buf.Length || retLen > this.Buffer.Length - 8)
                    return -100;
                Cmd = ConstantsNetZKEUEM.CMD_ACK_OK;
                Array.Copy(this.Buffer, 8, Buf, 0, retLen);
                return retLen;
            }

            if (ConstantsNetZKEUEM.CMD_ACK_OK != Cmd)
                return Cmd == 2001 ? 0 : -1;

            // An ACK_OK reply carries a flag byte, then the data size at offset 1, the total at
            // offset 5 and the expected hash at offset 9.
            blockFlag = cmdBuf[0];
            size = BitConverter.ToInt32(cmdBuf, 1);
            total = (uint)BitConverter.ToInt32(cmdBuf, 5);
            hash = (uint)BitConverter.ToInt32(cmdBuf, 9);

            // total is unsigned, so only 0 ends the read here; a zero or negative size does too.
            if (total <= 0u || size <= 0)
                return 0;

            if (BufLen < total)
            {
                // Sends 1502 to end the transfer before reporting that Buf cannot hold total
                // bytes.
                Cmd = 1502;
                retLen = SendCmd(ref Cmd, cmdBuf, MinBlockSize, 0, TimeOutMS);
                return -100;
            }

            // A nonzero flag means the data is read into a separate buffer of exactly size bytes
            // and copied into Buf afterwards.
            if (blockFlag != 0)
                readBuf = new byte[size];
            else
                readBuf = Buf;

            // Up to 5 full reads with command 1504; a read that fails stops the loop, and a read
            // whose hash does not match is repeated.
            while (retry-- > 0)
            {
                retLen = ZEMBPRO_READMEMORY(1504, 0u, (uint)size, (uint)blockSize, 5, readBuf);
                if (retLen <= 0)
                    break;

                if (hashpjw(readBuf, size) == hash)
                    break;

                retLen = 0;
            }

            // 1502 is sent whether the read succeeded or not, to end the transfer on the device.
            Cmd = 1502;
            SendCmd(ref Cmd, cmdBuf, MinBlockSize, 0, TimeOutMS);

            if (retLen <= 0)
                return retLen;

            if (blockFlag != 0)
                Array.Copy(readBuf, Buf, Math.Min(size, Buf.Length));
            // Returns total from the device's reply, which can differ from the number of bytes
            // read (size).
            return (int)total;
        }

        public int ZEMBPRO_READDB(byte DBFlag, int BlockSize, byte[] Buffer, int BufferSize)
        {
            ushort Cmd = 7;
            // The flag is written as a 2-byte value, but SendLen = 1 passes only its first byte
            // into the request.
            Array.Copy(BitConverter.GetBytes((short)DBFlag), Buffer, Math.Min(2, BufferSize));
            return ZEMBPRO_READDATA2(ref Cmd, Buffer, BufferSize, 1, BlockSize, 1000);
        }

        public int ZEMBPRO_READDATA(ref ushort Cmd, byte[] Buf, int BufLen, int SendLen, int BlockSize, int TimeOutMS)
        {
            ushort cmd = Cmd;
            int retLen;

            // These command codes use the buffered READDATA2 path with a block size of at least
            // 8192 when the caller's is below 496; all others go straight to READDATA1 with
            // checking on.
            switch (cmd)
            {
                case 7:
                case 9:
                case 13:
                case 34:
                case 111:
                case 120:
                case 11:
                    break;
                default:
                    return ZEMBPRO_READDATA1(ref Cmd, Buf, BufLen, SendLen, true, TimeOutMS);
            }

            retLen = ZEMBPRO_READDATA2(ref Cmd, Buf, BufLen, SendLen, BlockSize < 496 ? 8192 : BlockSize, TimeOutMS);
            // When the buffered path ends with 65535, the command is retried through READDATA1
            // using the original code.
            if (Cmd == 65535)
            {
                Cmd = cmd;
                retLen = ZEMBPRO_READDATA1(ref Cmd, Buf, BufLen, SendLen, true, TimeOutMS);
                return retLen;
            }

            if (Cmd == 2001)
                return 0;

            return retLen;
        }

        public bool ZEMBPRO_SENDDATA(byte[] Buf, int BufLen, int TimeOutMS)
        {
            // Uploads Buf: a 1500 request announces the length, then the data goes out in 1501
            // chunks. Returns true only when every byte was accepted; a zero-length Buf returns
            // true whatever the reply.
            ushort Cmd = 1500;
            int len = BufLen;
            int start = 0;
            int retry;
            byte[] sizeBuf = new byte[16];
            byte[] sendBuf = new byte[MAX_BUFFER_LEN];

            Array.Copy(BitConverter.GetBytes(len), sizeBuf, 4);
            if (DataDelay == 0)
                DataDelay = TimeOutMS;

            SendCmd(ref Cmd, sizeBuf, 16, 4, TimeOutMS);
            if (Cmd == ConstantsNetZKEUEM.CMD_ACK_OK)
            {
                while (BufLen > 0)
                {
                    // Chunks are MAX_BUFFER_LEN - CmdHeaderSize = 1024 bytes, the last one
                    // shorter.
                    len = MAX_BUFFER_LEN - CmdHeaderSize;
                    if (len > BufLen)
                        len = BufLen;

                    retry = 5;
                    while (retry-- > 0)
                    {
                        Cmd = 1501;
                        Array.Copy(Buf, start, sendBuf, 0, len);
                        SendCmd(ref Cmd, sendBuf, 0, len, DataDelay);
                        // 2002, ACK_OK and 2004 all count as the chunk being accepted.
                        if (Cmd == 2002 || Cmd == ConstantsNetZKEUEM.CMD_ACK_OK || Cmd == 2004)
                            break;

                        // Steps ReplyID back so the resent chunk goes out with the same reply ID
                        // as the failed one. Example: sent with 10, ReplyID becomes 11, and the
                        // step back makes the retry go out with 10 again.
                        if (retry > 0)
                            ReplyID--;
                    }

                    // retry ends at -1 only when all 5 attempts failed, so the upload stops there
                    // and the method returns false.
                    if (retry < 0)
                        break;

                    start += len;
                    BufLen -= len;
                }
            }
            return BufLen == 0;
        }

        public int ZEMBPRO_SENDCMDDATA(ref ushort Cmd, byte[] Buf, int BufLen, byte[] CmdBuf, int SendLen, int TimeOutMS)
        {
            int retLen;
            // The hash of the data is computed before uploading, so it can be compared with the
            // hash returned by the 119 query.
            uint hash = hashpjw(Buf, BufLen);

            if (!ZEMBPRO_SENDDATA(Buf, BufLen, TimeOutMS))
            {
                Cmd = 65534;
                return 0;
            }

            ushort checkCmd = 119;
            byte[] checkBuf = new byte[4];
            uint checkHash;
            retLen = SendCmd(ref checkCmd, checkBuf, 4, 0, TimeOutMS);
            checkHash = (uint)BitConverter.ToInt32(checkBuf, 0);
            // A mismatch or a non-ACK reply stops here with 0. A 65535 reply skips the check and
            // the method continues.
            if ((checkCmd != ConstantsNetZKEUEM.CMD_ACK_OK || checkHash != hash) && checkCmd != 65535)
            {
                retLen = 0;
                return retLen;
            }

            // The actual command runs with four times the timeout, after the data is on the
            // device.
            retLen = SendCmd(ref Cmd, CmdBuf, 0, SendLen, TimeOutMS * 4);
            if (Cmd != ConstantsNetZKEUEM.CMD_ACK_OK && Cmd != 2004)
                return retLen;

            // 1502 ends the transfer and is tried a second time if the first does not get ACK_OK.
            // Cmd is set to ACK_OK whatever that outcome is.
            Cmd = 1502;
            retLen = SendCmd(ref Cmd, new byte[0], 0, 0, 1000);
            if (Cmd != ConstantsNetZKEUEM.CMD_ACK_OK)
            {
                Cmd = 1502;
                retLen = SendCmd(ref Cmd, null, 0, 0, 1000);
            }
            Cmd = ConstantsNetZKEUEM.CMD_ACK_OK;
            return retLen;
        }

        /// <summary>
        /// The first reply gives a total in its first 4 bytes. Pieces of at most 200 units are then
        /// fetched by ReadBlock_LargeTmp, with 3 attempts per piece, and the bytes are appended to
        /// Buf. 2019 ends the transfer. Example: total 450 gives pieces of 200, 200 and 50.
        /// </summary>
        public int READDATA_PICE_BY_PICE(ref ushort Cmd, byte[] SendBuf, int SendLen, byte[] Buf, int BufLen, bool CheckData, int TimeOutMS, ref int RecLen)
        {
            byte[] pieceBuf = new byte[409600];
            int error = 0;
            int total = 0;
            int start = 0;
            int count;
            int retLen;
            int len = 0;
            int result;
            int noRep = 0;

            sendcmd(ref Cmd, SendBuf, MAX_BUFFER_LEN, 0, TimeOutMS, true, ref noRep);

            // When the first reply is not ACK_OK, no piece is read and error stays 0, so the
            // method returns length 0 with Cmd = ACK_OK.
            if (Cmd == ConstantsNetZKEUEM.CMD_ACK_OK)
            {
                total = BitConverter.ToInt32(SendBuf, 0);

                while (start < total)
                {
                    if ((total - start) <= 200)
                        count = total - start;
                    else
                        count = 200;

                    for (int i = 0; i < 3; i++)
                    {
                        retLen = ReadBlock_LargeTmp(pieceBuf, start, count, 100000);

                        if (retLen > 0)
                        {
                            Array.Copy(pieceBuf, 0, Buf, len, retLen);
                            len += retLen;
                            error = 0;
                            start += count;
                            break;
                        }
                        error = 1;
                    }
                    if (error > 0)
                        break;
                }

                Cmd = 2019;
                sendcmd(ref Cmd, SendBuf, MAX_BUFFER_LEN, 0, TimeOutMS, true, ref noRep);
            }

            if (error > 0)
            {
                result = -1;
                Cmd = 65531;
            }
            else
            {
                Cmd = ConstantsNetZKEUEM.CMD_ACK_OK;
                result = len;
            }

            this.WaitResumeEvent.Set();
            return result;
        }

        /// <summary>
        /// Requests one piece with 2018 (start and size as two 4-byte values). A 1500 reply gives
        /// the byte size and a 16-bit checksum of the whole piece. The method then reads 1501 data
        /// packets straight from the socket until another command arrives. Returns the received
        /// byte count or -1.
        /// </summary>
        private int ReadBlock_LargeTmp(byte[] Buf, int Start, int Size, int TimeOut)
        {
            int ret = 0;
            ushort cmd = 0;
            int size = 0;
            int len;
            int received = 0;
            ushort checkSum = 0;
            int error = 0;
            byte[] mybuff = new byte[MAX_BUFFER_LEN_TCP];
            int noRep = 0;

            // Deserializing the zeroed scratch buffer resets the shared header to all-zero fields
            // before sendcmd fills it.
            this.cmdHeader = (TCmdHeader)RawDeserialize(mybuff, typeof(TCmdHeader));
            Array.Copy(BitConverter.GetBytes(Start), Buf, 4);
            Array.Copy(BitConverter.GetBytes(Size), 0, Buf, 4, 4);

            cmd = 2018;
            ret = sendcmd(ref cmd, Buf, MAX_BUFFER_LEN, 8, TimeOut, true, ref noRep);

            if (cmd == 1500)
            {
                size = BitConverter.ToInt32(Buf, 0);
                checkSum = BitConverter.ToUInt16(Buf, 4);

                while (1 != 0)
                {
                    len = EMBUDP_READ(mybuff, mybuff.Length, TimeOut);
                    if (len <= 0)
                    {
                        error = 1;
                        break;
                    }

                    this.cmdHeader = (TCmdHeader)RawDeserialize(mybuff, typeof(TCmdHeader));
                    cmd = this.cmdHeader.Command;
                    if (cmd == 1501)
                    {
                        ushort cs = this.cmdHeader.CheckSum;
                        this.cmdHeader.CheckSum = 0;
                        Array.Copy(RawSerialize(this.cmdHeader), 0, mybuff, 0, this.CmdHeaderSize);
                        // Each data packet's header checksum is checked over the whole packet
                        // before its payload is appended.
                        if (cs != this.in_chksum(mybuff, len))
                        {
                            error = 1;
                            break;
                        }

                        Array.Copy(mybuff, Marshal.SizeOf(this.cmdHeader), Buf, received, len - Marshal.SizeOf(this.cmdHeader));
                        received += len - Marshal.SizeOf(this.cmdHeader);
                        continue;
                    }

                    // Any command other than 1501 ends the piece; only ACK_OK ends it without
                    // error.
                    if (cmd != ConstantsNetZKEUEM.CMD_ACK_OK)
                        error = 1;
                    break;
                }
            }

            // The whole piece must also match the checksum from the 1500 reply. When no 1500 reply
            // came, zero bytes give 0xFFFF against a checkSum of 0, so the piece fails.
            if (checkSum == this.in_chksum(Buf, received))
                ret = received;
            else
                error = 1;

            if (error > 0 || size != received)
                ret = -1;

            return ret;
        }

        #endregion

        #region Check Sum
        /// <summary>
        /// Multiplies the current ticks by 1000; the cast keeps only the low 32 bits.
        /// </summary>
        private uint GetUS()
        {
            return (uint)((DateTime.Now.Ticks * 1000));
        }

        #endregion

        #region Interface functions methods.

        /// <summary>
        /// Initializare dispozitiv.
        /// </summary>
        public int Init(string strIPAddress, int Port, ReadCallBack CallBack, int CommKey, int ConnectionTimeOutMS)
        {
            int iPort = Port;
            IPHostEntry hostEntry = null;
            IPAddress[] IpAddresses;
            IPAddress newip;

            try
            {
                // Resolves the host name and connects to the first address returned; the local end
                // point is any address on an OS-chosen port.
                hostEntry = Dns.Resolve(strIPAddress);
            }
            catch
            {
                hostEntry = Dns.GetHostEntry(strIPAddress);
            }
            IpAddresses = hostEntry.AddressList;
            newip = IPAddress.Parse(IpAddresses[0].ToString());

            this.ipeSrc = new IPEndPoint(IPAddress.Any, 0);
            this.endPointDst = new IPEndPoint(newip, iPort);

            this.sock = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            this.sock.ReceiveBufferSize = 262144;
            // A failed bind/connect is logged and tried once more; a second failure throws out of
            // Init.
            try
            {
                this.sock.Bind(this.ipeSrc);
                this.sock.Connect(this.endPointDst);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                this.sock.Bind(this.ipeSrc);
                this.sock.Connect(this.endPointDst);
            }

            this.Buffer = new byte[MAX_BUFFER_LEN];
            this.WaitDataEvent = new ManualResetEvent(false);
            this.WaitKillEvent = new ManualResetEvent(false);
            this.WaitReadFinishEvent = new ManualResetEvent(false);
            this.WaitResumeEvent = new ManualResetEvent(false);
            this.WaitThreadEndEvent = new ManualResetEvent(false);
            this.CmdHeaderSize = Marshal.SizeOf(this.cmdHeader);
            this.ReadCallBackFunc = CallBack;
            this.SessionID = 0;

            this.ReplyID = 1;
            // The header size is fixed at 8 bytes; payload offsets, checksums and chunk sizes all
            // assume it.
            this.CmdHeaderSize = 8;

            // Start thread for reading data from device
            this.ReadThread = new Thread(new ThreadStart(this.ReadThreadFunc));
            this.ReadThread.Start();

            ushort Cmd = ConstantsNetZKEUEM.CMD_CONNECT;
            byte[] RecBuf = null;
            int retlen = this.SendCmd(ref Cmd, RecBuf, 0, 0, ConnectionTimeOutMS);

            // On ACK_OK the connection's session ID is the SessionID field of the reply header
            // (sendcmd's return value).
            if (Cmd == ConstantsNetZKEUEM.CMD_ACK_OK)
            {
                this.SessionID = (ushort)retlen;
            }
            else if (Cmd == ConstantsNetZKEUEM.CMD_ACK_UNAUTH)
            {
                byte[] keyBuf = new byte[4];
                this.SessionID = (ushort)retlen;
                Cmd = ConstantsNetZKEUEM.CMD_AUTH;
                CommKey = Commpro.MakeKey(CommKey, this.SessionID);
                Array.Copy(BitConverter.GetBytes(CommKey), keyBuf, 4);
                retlen = this.SendCmd(ref Cmd, keyBuf, 4, 4, ConnectionTimeOutMS);
            }

            if (Cmd == ConstantsNetZKEUEM.CMD_ACK_OK)
                return 0;
            return -1;
        }

        /// <summary>
        /// Inchidere conexiune si oprire thread.
        /// </summary>
        public int Close()
        {
            // A null socket means Init never ran or Close already ran, so a second call does
            // nothing.
            if (this.sock == null)
                return 0;

            // Signals the reader loop to stop and waits up to 6 s for it to report its exit before
            // closing the socket.
            this.WaitKillEvent.Set();
            this.WaitThreadEndEvent.WaitOne(6000, false);
            this.sock.Close();
            this.ReadThread.Abort();

            this.sock = null;
            return 0;
        }

        #endregion
    }
}
