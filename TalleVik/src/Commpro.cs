/*
 * Implements a request/reply protocol over UDP, with a serial variant of the reader, in which
 * every packet is an 8-byte header (command, checksum, session ID, reply ID) followed by a
 * payload. A background reader thread, gated by WaitResumeEvent, receives datagrams into the
 * shared Buffer and verifies their checksum. It passes command-500 packets to the callback and
 * acknowledges them with 2000, and it hands other replies to sendcmd through ReplyLen and
 * WaitDataEvent. sendcmd frames, checksums and retries each request and reports the outcome
 * through the ref command code. Bulk reads pass Wait=true to keep the thread paused and then read
 * block datagrams straight from the socket; uploads split data into 1024-byte packets. Init must
 * run first, because it creates the socket, buffer and events, starts the thread and connects;
 * Close stops the thread and the socket.
 */
namespace TalleVik
{
  using System;
  using System.Runtime.InteropServices;
  using System.Net;
  using System.Net.Sockets;
  using System.Threading;
  using System.IO.Ports;

   /// <summary>
   /// Sequential layout with four 16-bit fields makes the serialized header exactly 8 bytes,
   /// matching CmdHeaderSize; RawSerialize writes the fields in declaration order and in the
   /// machine's byte order, so this order is the wire order.
   /// </summary>
   [StructLayout(LayoutKind.Sequential)]
      public struct TCmdHeader
   {

         public ushort Command; 
         /// <summary>
         /// Senders put 0 here while computing the checksum over header plus payload, then store
         /// the result; receivers zero it again before recomputing.
         /// </summary>
         public ushort CheckSum; 
         /// <summary>
         /// Carries the session in requests and acknowledgements, the assigned session in the
         /// connect reply, and the block index in the block data packets that READDATA reads.
         /// </summary>
         public ushort SessionID; 
         /// <summary>
         /// Requests carry the current ReplyID; replies and block packets echo it, and the reader
         /// uses it to match replies and to skip repeated 500 events.
         /// </summary>
         public ushort ReplyID; 
      public TCmdHeader(ushort Cmd, ushort CS, ushort Sid, ushort RID)
      {
          this.Command = Cmd;
          this.CheckSum = CS;
          this.SessionID = Sid;
          this.ReplyID = RID;
      }
   }

   internal sealed partial class Commpro : IMyInterface
    {
        public const int MAX_BUFFER_LEN = 1024 + 8;  //8 for TCmdHeader
        /// <summary>
        /// Size of the staging buffer in sendcmd and of the receive buffer in ReadBlock_LargeTmp; a
        /// request whose header plus payload exceeds it is refused with 65533.
        /// </summary>
        public const int MAX_BUFFER_LEN_TCP = 65536;

        /// <summary>
        /// Margin added to block lengths in ReadBlock, size of the request buffers in
        /// ZEMBPRO_READDATA1, and the floor that ZEMBPRO_READMEMORY shrinks the block size down to.
        /// </summary>
        const int MinBlockSize = 1024;

        public const int FCT_EMPTY = 255;
        public const int FCT_ATTLOG = 1;
        public const int FCT_WORKCODE = 8;  //Pin Functions 
        public const int FCT_PIN2 = 9;  //Alias Functions
        public const int FCT_FINGERTMP = 2;
        public const int FCT_OPLOG = 4;
        public const int FCT_USER = 5;
        public const int FCT_SMS = 6;
        public const int FCT_UDATA = 7;
        public const int FCT_SYSOPTIONS = 10;
        public const int FCT_SYSTEM = 11;
        public const int FCT_SYSTEM_NONE = 240;
        public const int FCT_WEBPAGES = 12;
        public const int FCT_ALL = -1;

        const int REPCMD = 2;

        /// <summary>
        /// Modulus for hashpjw, so every hash lies between 0 and 0x00FEFFFF.
        /// </summary>
        const int PRIME_TBLSIZ = 0x00ff0000;

        const int CMD_RS = 129;

        /// <summary>
        /// Set by the reader thread once a reply for the pending request is stored in Buffer;
        /// sendcmd resets it before each send and then waits on it.
        /// </summary>
        ManualResetEvent WaitDataEvent; 
        /// <summary>
        /// Gate for the reader thread. While it is reset the thread only polls for a kill request,
        /// so code that leaves it reset (sendcmd with Wait true) can read the socket itself without
        /// the thread taking the datagrams.
        /// </summary>
        ManualResetEvent WaitResumeEvent; 
        /// <summary>
        /// Reset while the reader thread is inside a read and set again once the read returns.
        /// </summary>
        ManualResetEvent WaitReadFinishEvent; 
        /// <summary>
        /// Set by Close; the read loops and the reader thread check it to stop.
        /// </summary>
        ManualResetEvent WaitKillEvent; 
        /// <summary>
        /// Set by the reader thread just before it returns; Close waits on it.
        /// </summary>
        ManualResetEvent WaitThreadEndEvent; 
        
        /// <summary>
        /// Zero until the connect reply in Init supplies the session; placed in every request and
        /// acknowledgement.
        /// </summary>
        UInt16 SessionID; 
        /// <summary>
        /// ReplyID for the next request. sendcmd advances it by one after sending, and
        /// ZEMBPRO_SENDDATA steps it back so a chunk is resent under the same ID.
        /// </summary>
        UInt16 ReplyID; 
        /// <summary>
        /// Payload length of the last matched reply, written by the reader thread; sendcmd sets it
        /// to -1 before each send, so a negative value means no reply has arrived.
        /// </summary>
        int ReplyLen; 
        /// <summary>
        /// Per-packet timeout for uploads; the first ZEMBPRO_SENDDATA call sets it from its own
        /// timeout, and later calls keep that value while it is nonzero.
        /// </summary>
        int DataDelay; 
        /// <summary>
        /// Header size in bytes, set to 8 by Init; must equal Marshal.SizeOf(TCmdHeader).
        /// </summary>
        int CmdHeaderSize;

        /// <summary>
        /// Shared receive buffer of MAX_BUFFER_LEN bytes. The reader thread writes each datagram
        /// here, header first, and sendcmd and ZEMBPRO_READDATA2 read the reply from it after
        /// WaitDataEvent is set.
        /// </summary>
        byte[] Buffer;
        /// <summary>
        /// Header reused by sendcmd, READDATA, ReadBlock_LargeTmp and the serial reader thread;
        /// each of them overwrites it before using it.
        /// </summary>
        TCmdHeader cmdHeader;

        Thread ReadThread; 
        ReadCallBack ReadCallBackFunc;

        public Socket sock; //conn to slave
        IPEndPoint ipeSrc;  // LocalIP
        EndPoint endPointDst;  //RemoteIP

        private SerialPort _serialPort;

      /// <summary>
      /// Marshals a struct to unmanaged memory and copies those bytes out; for TCmdHeader this
      /// yields the 8 header bytes in field order.
      /// </summary>
      public static byte[] RawSerialize(object anything)
      {
         int rawsize = Marshal.SizeOf(anything);
         IntPtr buffer = Marshal.AllocHGlobal(rawsize);
         Marshal.StructureToPtr(anything, buffer,
             false);
         byte[] rawdatas = new byte[rawsize];
         Marshal.Copy(buffer, rawdatas, 0, rawsize);
         Marshal.FreeHGlobal(buffer);
         return rawdatas;
      }
      /// <summary>
      /// Reads the first Marshal.SizeOf(anytype) bytes of rawdatas back into a boxed struct, so a
      /// whole datagram can be passed and only its header is decoded; returns null when the array
      /// is shorter than the type.
      /// </summary>
      public static object RawDeserialize(byte[] rawdatas, Type anytype)
      {
         int rawsize = Marshal.SizeOf(anytype);
         if (rawsize > rawdatas.Length)
            return null;
         IntPtr buffer = Marshal.AllocHGlobal(rawsize);
      Marshal.Copy(rawdatas, 0, buffer, rawsize);
      object retobj = Marshal.PtrToStructure(buffer, anytype);
      Marshal.FreeHGlobal(buffer);
      return retobj;
      }

      /// <summary>
      /// Hashes the first BufLen bytes. Each byte is added after a left shift by 4, and any bits
      /// that reach the top nibble are folded back in at bit 4 and then cleared. For bytes {1, 2}:
      /// 1, then (1&lt;&lt;4)+2 = 18, no top bits, so the result is 18 % 0x00FF0000 = 18.
      /// ZEMBPRO_READDATA2 compares the result with the device's checksum, and ZEMBPRO_SENDCMDDATA
      /// with the reply to command 119.
      /// </summary>
      private UInt32 hashpjw(byte[] SourceString, int BufLen)
        {
            UInt32 hash_value=0,temp;
            int counter = BufLen;
            
            while (counter-- > 0)
            {
                
                // Index BufLen - (counter + 1) walks the bytes from first to last while counter
                // counts down.
                hash_value = (hash_value << 4) + (SourceString[(BufLen - (counter + 1))]);
                temp = hash_value & 0xF0000000;  //最高四位

                if (temp != 0)
                {
                    // Folds the high nibble into bits 4 to 7, then clears it from the top.
                    hash_value ^= temp >> 24;
                    hash_value ^= temp;
                }
                
            }

            return (hash_value % PRIME_TBLSIZ);

        }

       /// <summary>
       /// Computes a 16-bit ones'-complement checksum over Len bytes. Words are read with
       /// Marshal.ReadInt16, so in the machine's byte order; an odd last byte is added as a
       /// low-order value, carries are folded back into 16 bits, and the sum is inverted. For bytes
       /// 01 00 02 on a little-endian machine: word 0x0001, leftover 0x02, sum 3, result 0xFFFC.
       /// Senders and receivers both call it with the header's checksum field zeroed.
       /// </summary>
       private UInt16 in_chksum(byte[] BufPtr, int Len)
        {
            UInt16 CheckSum;
            UInt32 summ;
            summ = 0;
            
            IntPtr data;
            
            // Copies the bytes to unmanaged memory so ReadInt16 can read 16-bit words at each even
            // offset.
            data = Marshal.AllocHGlobal(Len);
            int offset = 0;
            Marshal.Copy(BufPtr, 0, data, Len);
           while (Len > 1)
            {
                CheckSum = (UInt16)Marshal.ReadInt16(data,offset);
                summ +=CheckSum;
                offset += 2;
          // Folding whenever bit 31 is set keeps the 32-bit accumulator from overflowing on long
          // buffers.
          if ((summ & 0x80000000)!= 0)   /* if high order bit set, fold */
          {
                   summ = (summ & 0xffff) + (summ >> 16);
                   
          }

                 Len -= 2;
            
            }

     /* Add the left-over byte, if any */
    if (Len != 0)
             summ += Marshal.ReadByte(data, offset);
 
     /* Fold to get the ones-complement result */
    while ((summ >> 16) != 0)
             summ = (summ & 0xffff) + (summ >> 16);

    Marshal.FreeHGlobal(data);

    return (UInt16)~summ;

        }

        // Auth value sent with 1102: the comm key mixed with the session id the device gave.
        internal static int MakeKey(int CommKey, UInt16 SessionID)
        {
            // Bitwise XOR: a key of 5 with session 3 gives 6, so the same key yields a different
            // value for each session.
            return CommKey ^ SessionID;
        }

        /// <summary>
        /// Tells whether all num blocks are covered, with per-block flags from the current attempt
        /// in addr and flags kept from earlier attempts in sendda. With no earlier flags it defers
        /// to commproCom.CheckFullData, and with an empty addr it returns 1. Otherwise it returns 0
        /// as soon as some index is zero in both arrays. Both arrays need at least num entries.
        /// </summary>
        internal static int CheckFullData2(byte[] addr, byte[] sendda, UInt32 num)
        {
            if (sendda.Length == 0)
            {
                return commproCom.CheckFullData(addr, num);
            }
            if (addr.Length <= 0)
            {
                return 1;
            }
            // num is tested and then decremented, so for num 3 the indexes checked are 2, 1 and 0.
            while (num-- > 0)
            {
                if (addr[num] == 0 && sendda[num] == 0)
                {
                    return 0;
                }
            }
            return 1;
        }

        /// <summary>
        /// Waits for one datagram and returns its length, or 0 when the deadline passes or Close
        /// has set the kill event. Each pass waits 1 ms on the kill event and polls the socket for
        /// 10 microseconds; receive errors are written to the console and the loop goes on. Used
        /// both by the reader thread and, while that thread is paused, to read block data directly.
        /// </summary>
        public int EMBUDP_READ(byte[] buf, int len, int timeout)
        {
            int ret;
            long uS_starttime;
            long uS_timeout;
            EndPoint endRdPoint = endPointDst;
            ret = 0;
            uS_starttime = DateTime.Now.Ticks;
            // The deadline is compared against DateTime ticks of 100 ns, so a timeout of 200 gives
            // a window of 200,000 ticks.
            uS_timeout = timeout * (long)1000;
            

            do
            {
                try
                {
                    if (WaitKillEvent.WaitOne(1, false))
                    {
                        break;
                    }
                    if (sock != null && sock.Poll(10, SelectMode.SelectRead))
                    {
                        // Receives at most len bytes from a single datagram; the socket is not
                        // connected, so datagrams from any sender are accepted.
                        ret = sock.ReceiveFrom(buf, len, SocketFlags.None, ref endRdPoint);
                        break;
                    }
                }

                catch (Exception ex)
                {
                    Console.WriteLine(StringTable.Get2() + ex.ToString() + StringTable.Get3() + endRdPoint.ToString());
                }


            } while (DateTime.Now.Ticks - uS_starttime <= uS_timeout);


            return ret;
        }

        /// <summary>
        /// Serial counterpart of EMBUDP_READ. As soon as the port is open it sleeps 10 ms, reads
        /// whatever bytes are waiting (up to len) and stops, so it returns 0 when nothing was
        /// waiting. It keeps looping only while the port is null or closed, until the deadline or
        /// the kill event.
        /// </summary>
        public int EMBUDP_READ_COM(byte[] buf, int len, int timeout)
        {
            int ret;
            long uS_starttime;
            long uS_timeout;
            ret = 0;
            uS_starttime = DateTime.Now.Ticks;
            uS_timeout = timeout * (long)1000;

            do
            {
                try
                {
                    if (WaitKillEvent.WaitOne(1,false))
                    {
                        break;
                    }
                    if (_serialPort != null && _serialPort.IsOpen)
                    {
                        Thread.Sleep(10);
                        if ( _serialPort.BytesToRead > 0)
                        { 
                            ret = _serialPort.Read(buf, 0, len);
                        }
                        break;
                    }
                }

                catch (Exception ex)
                {
                    Console.WriteLine(StringTable.Get2() + ex.ToString());
                }

            } while (DateTime.Now.Ticks - uS_starttime <= uS_timeout);

            return ret;
        }

        /// <summary>
        /// Body of the reader thread that Init starts. It runs until the kill event and reads only
        /// while WaitResumeEvent is set. It verifies each datagram's checksum, passes command-500
        /// packets to the callback and acknowledges them, and hands any other packet with a recent
        /// enough ReplyID to sendcmd through ReplyLen and WaitDataEvent.
        /// </summary>
        void ReadThreadFunc()
        {
            // Local variable used by thread routine
            int len;
            UInt16 chksum;
            int LastReplyID;
            TCmdHeader cmdHeader;

            // -1 never equals a 16-bit ReplyID, so the first 500 packet always reaches the
            // callback.
            LastReplyID = -1;
            len = 0;
            WaitThreadEndEvent.Reset();
            while (true)
            {
                //check if thread has to be killed
                if (WaitKillEvent.WaitOne(0, false))
                {
                    WaitThreadEndEvent.Set();
                    return;
                }

                // Wait for user request to read from device
                if (!WaitResumeEvent.WaitOne(8, false))
                {
                    continue;
                }
                WaitReadFinishEvent.Reset();
                // Read datagram from socket
                len = EMBUDP_READ(Buffer, MAX_BUFFER_LEN, 200);
                WaitReadFinishEvent.Set();
                // Check if thread has to be killed
                if (WaitKillEvent.WaitOne(0, false))
                   {
                    WaitThreadEndEvent.Set();
                    return;
                   }
                // Deserialize packet
                if (len > 0)
                {
                    // The sender computed the checksum with this field set to zero, so the field
                    // is cleared in Buffer before recomputing over the whole datagram of len
                    // bytes.
                    cmdHeader = (TCmdHeader)RawDeserialize(Buffer, typeof(TCmdHeader));
                    chksum = cmdHeader.CheckSum;
                    cmdHeader.CheckSum = 0;
                    byte[] bpCmdHeaderSerial;
                    bpCmdHeaderSerial = RawSerialize(cmdHeader);
                    Array.Copy(bpCmdHeaderSerial, 0, Buffer, 0, CmdHeaderSize);

                    // Checksum calculate
                    if (chksum != in_chksum(Buffer, len))
                    {
                        // A packet with a bad checksum is dropped and the thread keeps reading; a
                        // waiting sendcmd then times out and retries.
                        Console.WriteLine(StringTable.Get4());
                    }

                    else if (cmdHeader.Command == 500)
                    {
                        // If the callback function exists → call it
                        if (ReadCallBackFunc != null &&
                              (LastReplyID != cmdHeader.ReplyID || LastReplyID == 0))
                        {
                          // The callback gets the header's SessionID field, the payload length
                          // after the 8-byte header, and the whole Buffer including the header. A
                          // repeated ReplyID is skipped, except when the ID is 0.
                          ReadCallBackFunc(cmdHeader.SessionID, len - CmdHeaderSize, Buffer);
                            LastReplyID = cmdHeader.ReplyID;
                        }
                        // acknowledge
                        cmdHeader.Command = 2000;
                        // The acknowledgement is a bare header: command 2000, the event's ReplyID,
                        // our SessionID and a checksum over those 8 bytes. It is sent even when
                        // the callback was skipped as a duplicate.
                        cmdHeader.SessionID = SessionID;
                        cmdHeader.CheckSum = 0;
                        byte[] bpCmdHeaderSerial1;
                        bpCmdHeaderSerial1 = RawSerialize(cmdHeader);
                        cmdHeader.CheckSum = in_chksum(bpCmdHeaderSerial1, CmdHeaderSize);
                        byte[] bpCmdHeaderSerial2;
                        bpCmdHeaderSerial2 = RawSerialize(cmdHeader);
                        sock.SendTo(bpCmdHeaderSerial2, CmdHeaderSize, SocketFlags.None, endPointDst);

                    }
                    else
                    {
                        // If reply id matches → signal automatic waiting
                        if (cmdHeader.ReplyID >= ReplyID - 1)
                        {
                            // sendcmd advances ReplyID before releasing the thread, so a reply
                            // that echoes the sent ID satisfies ReplyID >= ReplyID - 1. Resetting
                            // WaitResumeEvent stops further reads, so Buffer stays unchanged until
                            // sendcmd has copied the reply.
                            ReplyLen = len - CmdHeaderSize;
                            WaitResumeEvent.Reset();
                            WaitDataEvent.Set();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Serial variant of ReadThreadFunc with the same gating, checksum test, event callback and
        /// reply hand-off. Data comes from _serialPort into a 2048-byte buffer, and the first 8
        /// bytes of each read are skipped before the header, so every length drops by 8. It writes
        /// the shared cmdHeader field rather than a local, and acknowledgements go out through
        /// sock.
        /// </summary>
        void ReadThreadFuncCom()
        {
            // Local variable used by thread routine
            int len;
            byte[] recvBuf;
            UInt16 chksum;
            int LastReplyID;


            LastReplyID = -1;
            len = 0;
            WaitThreadEndEvent.Reset();
            recvBuf = new byte[2048];
            while (true)
            {
                //check if thread has to be killed
                if (WaitKillEvent.WaitOne(0, false))
                {
                    WaitThreadEndEvent.Set();
                    return;
                }

                // Wait for user request to read from device
                if (!WaitResumeEvent.WaitOne(8, false))
                {
                    continue;
                }
               
                WaitReadFinishEvent.Reset();
        

                Console.WriteLine(StringTable.Get5());
                // Read data from serial port
                len = EMBUDP_READ_COM(recvBuf, MAX_BUFFER_LEN, 200);

                if (len > 0)
                {
                    Console.WriteLine(StringTable.Get6(), len);
                }
                WaitReadFinishEvent.Set();
                // Check if thread has to be killed
                if (WaitKillEvent.WaitOne(0, false))
                {
                    WaitThreadEndEvent.Set();
                    return;
                }
                // Deserialize packet
                if (len - 8 > 0)
                {
                 
                    // Only reads longer than the 8-byte prefix are parsed; the rest is moved into
                    // Buffer so the header sits at offset 0, as in the UDP path.
                    Array.Copy(recvBuf, 8, Buffer, 0, len - 8);
                  
                    
                    cmdHeader = (TCmdHeader)RawDeserialize(Buffer, typeof(TCmdHeader));

                    chksum = cmdHeader.CheckSum;
                    cmdHeader.CheckSum = 0;
                    byte[] bpCmdHeaderSerial;
                    bpCmdHeaderSerial = RawSerialize(cmdHeader);
                    Array.Copy(bpCmdHeaderSerial, 0, Buffer, 0, CmdHeaderSize);

                    // Checksum calculate
                    if (chksum != in_chksum(Buffer, len - 8))
                    {
                        Console.WriteLine(StringTable.Get4());
                    }

                    else if (cmdHeader.Command == 500)
                    {
                        // If the callback function exists → call it
                        if (ReadCallBackFunc != null)
                        {
                            if (LastReplyID != cmdHeader.ReplyID || LastReplyID == 0)
                            {
                                ReadCallBackFunc(cmdHeader.SessionID, len - CmdHeaderSize - 8, Buffer);
                                LastReplyID = cmdHeader.ReplyID;
                            }
                        }
                        // acknowledge
                        cmdHeader.Command = 2000;
                        cmdHeader.SessionID = SessionID;
                        cmdHeader.CheckSum = 0; /* checksum calculated later */
                        cmdHeader.CheckSum = in_chksum(RawSerialize(cmdHeader), CmdHeaderSize);
                        sock.SendTo(RawSerialize(cmdHeader), CmdHeaderSize, SocketFlags.None, endPointDst);
                    }
                    else
                    {
                        // If reply id matches → signal automatic waiting
                        if (cmdHeader.ReplyID >= ReplyID - 1)
                        {
                            // The payload length excludes both the 8-byte prefix and the 8-byte
                            // header; for example, 40 bytes read give a ReplyLen of 24.
                            ReplyLen = len - CmdHeaderSize - 8;
                            WaitResumeEvent.Reset();
                            WaitDataEvent.Set();
                        }
                    }
                }
            }

        }

    
        /// <summary>
        /// Sends one request, waits for its reply, then lets the reader thread resume; Buf is both
        /// the payload and the place the reply payload is copied to.
        /// </summary>
        public int SendCmd(ref UInt16 Cmd, byte[] Buf, int BufLen, int SendLen,
          int TimeOutMS)
        {
            bool Wait = false;
            int noRep = 0;

            return sendcmd(ref Cmd, Buf, BufLen, SendLen, TimeOutMS, Wait, ref noRep);
        }

        /// <summary>
        /// Core request/reply step. It frames Cmd and SendLen bytes of Buf behind a checksummed
        /// header, sends it, and waits up to TimeOutMS per try for the reader thread to deliver a
        /// reply. On success Cmd becomes the reply's command, up to BufLen payload bytes are copied
        /// into Buf, and the reply's SessionID field is returned. Failures give 65533 with 0 (too
        /// large), 65533 with -1 (send returned 0), or 65534 with -2 after every try timed out.
        /// </summary>
        public int sendcmd(ref UInt16 Cmd, byte[] Buf, int BufLen, int SendLen,
          int TimeOutMS, bool Wait, ref int noRep)
        {
            byte[] sndBuf;
            int SndLen, ret, copyLen;
            UInt16 rply;
            int noTimeout, maxRetry;

            sndBuf = new byte[MAX_BUFFER_LEN_TCP];
            // Convert to TCP data size
            SndLen = SendLen + Marshal.SizeOf(cmdHeader);
            ret = 0;

            if (MAX_BUFFER_LEN_TCP < SndLen)
            {
                Cmd = 65533;
                return 0;
            }

            // Prepare header
            cmdHeader.CheckSum = 0;
            cmdHeader.Command = Cmd;
            cmdHeader.ReplyID = ReplyID;
            // The request carries the current ReplyID, and the next value is applied only after
            // sending, so retries resend the same packet with the same ID.
            rply = (UInt16)(ReplyID + 1);
            cmdHeader.SessionID = SessionID;
            byte[] bpCmdHeaderSerial;
            bpCmdHeaderSerial = RawSerialize(cmdHeader);
            Array.Copy(bpCmdHeaderSerial, 0, sndBuf, 0, CmdHeaderSize);

            // Append data to header
            if (SendLen > 0)
            {
                Array.Copy(Buf, 0, sndBuf, Marshal.SizeOf(cmdHeader), SendLen);
            }
            // Calculate enhanced checksum
            cmdHeader.CheckSum = in_chksum(sndBuf, SndLen);
            // Copy enhanced checksum to header
            byte[] bpCmdHeaderSerial2;
            bpCmdHeaderSerial2 = RawSerialize(cmdHeader);
            Array.Copy(bpCmdHeaderSerial2, 0, sndBuf, 0, CmdHeaderSize);

            noTimeout = 0;
            // Tries: 2 by default, 4 when a reply buffer is given, 2 for command 1000, and 1 for
            // command 1001 or when TimeOutMS is 0. For example, command 1503 with a BufLen of 1048
            // gets 4 tries.
            maxRetry = 2;
            // Additional tries when a reply buffer is expected
            if (BufLen > 0)
            {
                maxRetry += 2;
            }
            if (Cmd == 1000)
            {
                maxRetry = 2;
            }
            else if (Cmd == 1001)
            {
                maxRetry = 1;
            }

            if (TimeOutMS == 0)
            {
                maxRetry = 1;
            }

            // Retry loop
            while (noTimeout++ < maxRetry)
            {
                // Reset data receive and resume thread events
                WaitDataEvent.Reset();
                // Both events are reset before sending, so a signal left from an earlier reply
                // cannot end the wait and the reader thread does not read until the request is
                // out.
                WaitResumeEvent.Reset();
                // Check if user canceled
                if (WaitKillEvent.WaitOne(1, false))
                {
                    break;
                }
                Thread.Sleep(10);
                // -1 marks that no reply has arrived yet; only the reader thread sets it to a
                // length.
                ReplyLen = -1;
                // Send datagram
                try
                {
                    if (sock.SendTo(sndBuf, SndLen, SocketFlags.None, endPointDst) == 0)
                    {
                        Cmd = 65533;
                        ret = -1;
                        break;
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.ToString());
                }
                // Increase reply ID
                ReplyID = rply;

                // Let thread read response
                WaitResumeEvent.Set(); 

                // Check if user canceled
                if (WaitKillEvent.WaitOne(1, false))
                {
                    break;
                }

                // The wait result is ignored; ReplyLen alone decides whether a reply came.
                WaitDataEvent.WaitOne(TimeOutMS, false);

                if (ReplyLen < 0)
                {
                    continue; // Retry
                }

                copyLen = ReplyLen;
                // The reply header is decoded from Buffer, which the reader thread stops
                // overwriting once it has matched a reply.
                cmdHeader = (TCmdHeader)(RawDeserialize(Buffer,typeof(TCmdHeader)));
                // Check buffer length
                if (copyLen > BufLen)
                    copyLen = BufLen;

                if (copyLen > 0) 
                { Array.Copy(Buffer, CmdHeaderSize, Buf, 0, copyLen); }

                // Write back return values
                if (cmdHeader.Command == 2004) 
                { Cmd = 2004; } 
                else if (cmdHeader.Command == 2003)
                {
                    // A 2003 reply starts another try with the same packet; if it comes on the
                    // last try, the result is reported as a timeout.
                    continue; // Retry
                }
                else
                {
                    Cmd = cmdHeader.Command;
                }

               // For the connect command this is the session ID assigned by the device, which Init
               // stores.
               ret = cmdHeader.SessionID;
                break; // End loop
            }

            // No reply from device within timeout
            if (noTimeout > maxRetry)
            {
                // Write back return values
                Cmd = 65534;
                // noTimeout is incremented on the failing loop test too, so it exceeds maxRetry
                // only when every try ran without a break; a break on the kill event leaves Cmd
                // unchanged and returns 0.
                ret = -2;
            }

            // Disable automatic waiting
            if (!Wait)
            {
                // With Wait false the reader thread resumes listening; with Wait true it stays
                // paused until the caller sets WaitResumeEvent.
                WaitResumeEvent.Set();
            }
            return ret;
        }

        /// <summary>
        /// Reads a data set that the device sends as a stream of blocks after the request. The
        /// request goes out with the reader thread left paused, and the reply payload overwrites
        /// SendBuf. A 1500 reply announces the total size and block size; blocks are then read from
        /// the socket and placed at index × block size in Buf. RecLen and RecAddr carry the size
        /// and per-block flags between calls, so ZEMBPRO_READDATA1 can retry while keeping earlier
        /// blocks. Returns the data size with 2000, or a negative value with 65531.
        /// </summary>
        public int READDATA(ref UInt16 Cmd, byte[] SendBuf, int SendLen, byte[] Buf,
          int BufLen, bool CheckData, int TimeOutMS, ref int RecLen, byte[] RecAddr)
        {
            byte[] rcvBuf;
            byte[] retAddr;
            int ret, pktLen, len, dataSize, dataLen, addrIndex, rplyId, blocksReceived;
            int noRep;
            uint numOfBlocks;
            bool noFirstRep;

            dataSize = 0;
            ret = 0;
            noRep = 0;
            numOfBlocks = 0;
            noFirstRep = false;
            rcvBuf = new byte[MAX_BUFFER_LEN];
            retAddr = new byte[0];

            // Request initial blocks
            sendcmd(ref Cmd, SendBuf, MAX_BUFFER_LEN, SendLen, TimeOutMS, true, ref noRep);

            if (Cmd == 1500)
            {
                // Keeps the reader thread paused while the blocks are read here.
                WaitResumeEvent.Reset();
                dataSize = BitConverter.ToInt32(SendBuf, 0); //size
                pktLen = BitConverter.ToInt32(SendBuf, 4);  //chunk_size

                // Rejects a zero or negative block size and a negative total before dividing.
                if (pktLen <= 0 || dataSize < 0)
                {
                    Cmd = 65531;
                    ret = -4;
                    return ret;
                }

                // Calculate number of blocks needed
                numOfBlocks = (uint)(((long)dataSize + pktLen - 1) / pktLen);

                // Check buffer length
                if (RecLen > 0 && dataSize != RecLen)
                {
                    RecLen = 0; // Reset to get data length
                }

                // Validate sufficient buffer space
                if (BufLen < dataSize)
                {
                    Cmd = 65531;
                    return 0;
                }

                // RecAddr needs a flag per block; with the 2048 flags from ZEMBPRO_READDATA1, one
                // read is limited to 2048 blocks.
                if (CheckData && RecAddr.Length > 0 && numOfBlocks > RecAddr.Length)
                {
                    Cmd = 65531;
                    ret = -4;
                    return ret;
                }

                // Prepare receive address buffer
                if (CheckData)
                {
                    // One flag per block, set to 1 when that block's checksum passes. For example,
                    // 2500 bytes in 1024-byte blocks give (2500 + 1023) / 1024 = 3 blocks.
                    retAddr = new byte[numOfBlocks];
                }

                // Each block read waits a third of the caller's timeout.
                TimeOutMS = TimeOutMS / 3;

                blocksReceived = 0;
                // sendcmd has moved ReplyID one past the request's ID, and block packets echo the
                // request's ID.
                rplyId = ReplyID - 1;

                // Receive data blocks
                while (blocksReceived < numOfBlocks)
                {
                    len = EMBUDP_READ(rcvBuf, rcvBuf.Length, TimeOutMS);

                    if (len <= 0)
                    {
                        // A timeout ends the stream; CheckFullData2 decides from the flags whether
                        // it still counts as complete, and the checks after the loop can override
                        // this.
                        if (CheckFullData2(retAddr, RecAddr, numOfBlocks) != 0)
                        {
                            ret = dataSize;
                            Cmd = 2000;
                        }
                        else
                        {
                            Cmd = 65531;
                            ret = -4;
                        }
                        break;
                    }

                    // Deserialize data header
                    cmdHeader = (TCmdHeader)RawDeserialize(rcvBuf, typeof(TCmdHeader));

                    // Accept only current reply
                    if (cmdHeader.ReplyID != rplyId)
                    {
                        continue;
                    }

                    // In data packets the SessionID field holds the block index; an unchecked read
                    // succeeds only if block 0 was seen.
                    if (cmdHeader.SessionID == 0)
                    {
                        noFirstRep = true;
                    }

                    // Copy data to destination
                    addrIndex = cmdHeader.SessionID * pktLen;
                    dataLen = len - Marshal.SizeOf(cmdHeader);

                    // Ends the read when a block would land outside dataSize or its index is past
                    // the last block. For example, with 1024-byte blocks and 2500 bytes, block 2
                    // may carry at most 452 bytes.
                    if (dataLen < 0 || cmdHeader.SessionID >= numOfBlocks || addrIndex + dataLen > dataSize)
                    {
                        Cmd = 65531;
                        ret = -3;
                        break;
                    }
                    Array.Copy(rcvBuf, Marshal.SizeOf(cmdHeader), Buf, addrIndex, dataLen);

                    if (CheckData)
                    {
                        ushort chksum = cmdHeader.CheckSum;
                        cmdHeader.CheckSum = 0;
                        // The checksum is verified after the copy, over the full datagram with the
                        // header's checksum field zeroed in rcvBuf.
                        Array.Copy(RawSerialize(cmdHeader), 0, rcvBuf, 0, CmdHeaderSize);

                        if ((dataLen <= BufLen) && (chksum == in_chksum(rcvBuf, len)))
                        {
                            retAddr[cmdHeader.SessionID] = 0x01;
                            blocksReceived++;
                        }
                        else
                        {
                            Cmd = 65531;
                            ret = -2;
                            break;
                        }
                    }
                    else
                    {
                        // Unchecked reads count every accepted packet toward numOfBlocks.
                        blocksReceived++;
                    }
                    // Check if all requested packages have been sent by device
                    if (cmdHeader.SessionID + 1 == numOfBlocks)
                    {
                        // Check packages (if user requests it)
                        if (!CheckData || CheckFullData2(retAddr, RecAddr, numOfBlocks) != 0)
                        {
                            // The loop also ends early when the last block arrives and, for
                            // checked reads, all flags are set.
                            break;
                        }
                    }
                }

                // An unchecked read succeeds if any block arrived and block 0 was among them; a
                // checked read succeeds if the timeout path already reported success or all blocks
                // are flagged.
                if (!CheckData && blocksReceived > 0 && noFirstRep)
                {
                    Cmd = 2000;
                    ret = dataSize;
                }
                else if (CheckData && (ret == dataSize || CheckFullData2(retAddr, RecAddr, numOfBlocks) != 0))
                {
                    // In ZEM500 Case: it need receive a msg as terminal's ack for EMB_CMD_DATA. If it is not received, then the terminal 
                    // will not work well. It is not for EMB_CMD_DATAWRRQ case
                    len = EMBUDP_READ(rcvBuf, MAX_BUFFER_LEN, 100);
                    Cmd = 2000;
                    ret = dataSize;
                }
                else
                {
                    Cmd = 65531;
                    if (ret >= 0)
                    {
                        ret = -5;
                    }
                }
            }
            else if (Cmd == 1501)
            {
                if (BufLen - MinBlockSize == ReplyLen)
                {
                    // Data small enough to come inline. ReadBlock passes BufLen as the block
                    // length plus MinBlockSize, so a reply payload of exactly that length, already
                    // copied into SendBuf by sendcmd, is the whole block. For example, requesting
                    // 1024 gives a BufLen of 2048 and a matching ReplyLen of 1024. Block 0 is then
                    // flagged in RecAddr.
                    RecAddr[0] = 1;
                    dataSize = ReplyLen;
                    Array.Copy(SendBuf, 0, Buf, 0, dataSize);
                    ret = dataSize;
                    Cmd = 2000;
                }
                else
                {
                    // Otherwise any packets still queued are read and discarded.
                    while (EMBUDP_READ(rcvBuf, MAX_BUFFER_LEN, 100) > 0)
                    {
                    }
                }
            }
            else if (Cmd != 2001)
            {
                // 2001 passes through unchanged; any other reply becomes 65534.
                Cmd = 65534;
            }

            // Merge received blocks with the ones of earlier attempts
            if (retAddr.Length > 0 && (dataSize == RecLen || RecLen == 0) && RecAddr.Length > 0 && ret != dataSize)
            {
                // Blocks verified in this attempt are added to RecAddr. If the flags now cover the
                // data, the read counts as complete; otherwise RecLen records the size for the
                // next attempt.
                for (int i = 0; i < numOfBlocks; i++)
                {
                    if (retAddr[i] != 0)
                    {
                        RecAddr[i] = 1;
                    }
                }
                if (commproCom.CheckFullData(RecAddr, numOfBlocks) != 0)
                {
                    Cmd = 2000;
                    ret = dataSize;
                }
                else
                {
                    RecLen = dataSize;
                }
            }

            // Discard remaining packets
            if (ret != dataSize)
            {
                // Leftover block datagrams are drained so that the next request does not read them
                // as its own.
                while (EMBUDP_READ(rcvBuf, MAX_BUFFER_LEN, 100) > 0)
                {
                }
            }

            // Releases the reader thread that sendcmd left paused.
            WaitResumeEvent.Set();
            return ret;
        }

        /// <summary>
        /// Retries READDATA 6 times when CheckData is set and once otherwise. A 2048-entry flag
        /// array and recLen are shared across attempts, so blocks received earlier need not arrive
        /// again. sbuf is refilled from rbuf before each try because sendcmd overwrites the request
        /// with the reply payload. Stops on 2001, or on 2000 with a non-negative result.
        /// </summary>
        int ZEMBPRO_READDATA1(ref UInt16 Cmd, byte[] Buf, int BufLen, int Length,
          bool CheckData, int TimeOutMS)
        {
            int ret;
            int noTry, recLen;
            UInt16 temp;
            byte[] rbuf, sbuf;
            byte[] recAddr;

            ret = 0;
            noTry = 1;

            temp = Cmd;
            sbuf = new byte[MinBlockSize];
            rbuf = new byte[MinBlockSize];
            recAddr = new byte[2048];
            recLen = 0;

            if (Length > 0)
            {
                Array.Copy(Buf, 0, sbuf, 0, Length);
                Array.Copy(Buf, 0, rbuf, 0, Length);
            }

            if (CheckData)
            {
                noTry = 6;
            }

            while (noTry > 0)
            {
                temp = Cmd;
                if (Length > 0)
                {
                    Array.Copy(rbuf, sbuf, Length);
                }

                ret = READDATA(ref temp, sbuf, Length, Buf, BufLen, CheckData, TimeOutMS, ref recLen, recAddr);

                if ((temp == 2001) || (ret >= 0 && temp == 2000))
                {
                    break;
                }
                noTry--;
            }

            if (noTry <= 0 && temp == 2000 && CheckData)
            {
                // A final attempt that ended with 2000 but a negative result is reported as 65534.
                Cmd = 65534;
            }
            else
            {
                Cmd = temp;
            }
            return ret;

        }

        /// <summary>
        /// Reads Length bytes starting at device address Addr in chunks of BlkSize through
        /// ReadBlock, appends them to Buf, and returns the total read. A chunk that fails with a
        /// retryable code is retried with the block size divided by 8. Below 1024 the size is reset
        /// to 1024, which is allowed 10 times before returning -3; a non-retryable failure returns
        /// -2 at once. Example: 8192 fails and becomes 1024; 1024 fails, 128 is reset to 1024 and
        /// one reset is used.
        /// </summary>
        int ZEMBPRO_READMEMORY(UInt16 Cmd, UInt32 Addr, UInt32 Length,
          UInt32 BlkSize, int Retries, byte[] Buf)
        {
            uint retry = 10;
            UInt32 readLen = 0;
            uint curLength;
            int ret;
            byte[] blkBuf;

            blkBuf = new byte[BlkSize];

            while (Length > 0)
            {
                curLength = BlkSize;
                if (curLength > Length)
                {
                    curLength = Length;
                }

                ret = ReadBlock(Cmd, Addr, curLength, Retries, blkBuf);
                if (ret == 0)
                {
                    Length -= curLength;
                    Addr += curLength;
                    Array.Copy(blkBuf, 0, Buf, readLen, curLength);
                    readLen += curLength;
                }
                else if (ret == -2)
                {
                    return -2;
                }
                else
                {
                    // Try again with smaller blocks
                    BlkSize /= 8;
                    if (BlkSize < 1024)
                    {
                        if (retry-- == 0)
                        {
                            return -3;
                        }
                        BlkSize = 1024;
                    }
                }
            }

            return (int)readLen;
        }

        /// <summary>
        /// Requests len bytes at Addr by writing the address and length into the first 8 bytes of
        /// Buf, in machine byte order, and calling ZEMBPRO_READDATA1 with checking on and a
        /// 32-second timeout. Returns 0 on 2000, -2 on any code other than 65531, 1501 or 65533,
        /// and -1 after Retries attempts that ended only in those codes. The address is rewritten
        /// on each pass because the read overwrites Buf.
        /// </summary>
        int ReadBlock(UInt16 Cmd, uint Addr, uint len,
          int Retries, byte[] Buf)
        {
            UInt16 cmd;

            while (Retries-- != 0)
            {
                byte[] addrCopy = BitConverter.GetBytes(Addr);
               
                Array.Copy(addrCopy, Buf, 4);
                byte[] lengthCopy = BitConverter.GetBytes(len);

                Array.Copy(lengthCopy, 0, Buf, 4, 4);
                cmd = Cmd;
                ZEMBPRO_READDATA1(ref cmd, Buf, (int)len + MinBlockSize, 8, true, 32000);

                if (cmd == 2000)
                {
                    return 0;
                }
                if ((cmd != 65531) && (cmd != 1501) && (cmd != 65533))
                {
                    return -2;
                }
            }

            return -1;

        }
        /// <summary>
        /// Buffered read: sends 1503 wrapping Cmd and up to 8 parameter bytes. On 1501 it takes the
        /// data straight from the reply; on 2000 it reads a prepared buffer with command 1504
        /// through ZEMBPRO_READMEMORY and checks it with hashpjw, up to 5 times, then sends 1502.
        /// Returns the size the device reported, 0 for an empty result, a 2001 reply or a hash that
        /// never matched, -1 for other replies, -100 when BufLen is too small, or the read error.
        /// </summary>
        public int ZEMBPRO_READDATA2(ref UInt16 Cmd, byte[] Buf, int BufLen, int SendLen,
          int blockSize, int TimeOutMS)
        {
            int Ret, tries, dataSize;
            byte flag;
            UInt32 realSize, CheckSum32;
            byte[] data;

            byte[] sndBuf;

            tries = 5;
            sndBuf = new byte[1048];
            // Request layout: byte 0 is 0, bytes 1 and 2 hold Cmd, and bytes 3 to 10 hold the
            // parameters, 11 bytes in all.
            sndBuf[0] = 0;
            Array.Copy(BitConverter.GetBytes(Cmd), 0, sndBuf, 1, 2);

            if (SendLen > 0)
            {
                if (SendLen > 8)
                {
                    SendLen = 8;
                }
                Array.Copy(Buf, 0, sndBuf, 3, SendLen);
            }

            Cmd = 1503;
            // sndBuf doubles as the reply buffer: up to 1048 payload bytes of the reply are copied
            // back into it.
            Ret = SendCmd(ref Cmd, sndBuf, 1048, 11, 4 + TimeOutMS);

            if (Cmd == 1501)
            {
                // Data came with the reply
                Cmd = 2000;
                Ret = ReplyLen;
                // The payload follows the 8-byte header in the shared Buffer.
                Array.Copy(Buffer, 8, Buf, 0, Ret);
                return Ret;
            }
            if (Cmd != 2000)
            {
                return Cmd == 2001 ? 0 : -1;
            }

            // Layout of the 2000 reply: byte 0 is a flag, bytes 1 to 4 the size to read, 5 to 8
            // the size to return, and 9 to 12 the hashpjw value of the data.
            flag = sndBuf[0];
            dataSize = BitConverter.ToInt32(sndBuf, 1);
            realSize = (UInt32)BitConverter.ToInt32(sndBuf, 5);
            CheckSum32 = (UInt32)BitConverter.ToInt32(sndBuf, 9);

            if (realSize == 0 || dataSize <= 0)
            {
                return 0;
            }

            if (BufLen < realSize || BufLen < dataSize)
            {
                // The device is still sent 1502 before -100 is reported.
                Cmd = 1502;
                Ret = SendCmd(ref Cmd, sndBuf, MinBlockSize, 0, TimeOutMS);
                return -100;
            }

            // A nonzero flag reads into a separate array of dataSize bytes, which is copied into
            // Buf only after the hash matches.
            if (flag != 0)
            {
                data = new byte[dataSize];
            }
            else
            {
                data = Buf;
            }

            while (tries-- > 0)
            {
                // Reading starts at address 0 of the prepared buffer, with 5 retries per block.
                Ret = ZEMBPRO_READMEMORY(1504, 0, (UInt32)dataSize, (UInt32)blockSize, 5, data);
                if (Ret <= 0)
                {
                    break;
                }

                if (hashpjw(data, dataSize) == CheckSum32)
                {
                    break;
                }
                // A hash mismatch zeroes Ret, so running out of tries returns 0.
                Ret = 0;
            }

            Cmd = 1502;
            SendCmd(ref Cmd, sndBuf, MinBlockSize, 0, TimeOutMS);


            if (Ret <= 0)
            {
                return Ret;
            }
            if (flag != 0)
            {
                Array.Copy(data, Buf, dataSize);
            }
            return (int)realSize;
        }
      
        /// <summary>
        /// Requests data set DBFlag with command 7 through the buffered path, with a 1000 ms
        /// timeout. The parameter Buffer hides the field of the same name, so the flag byte and the
        /// result both go through the caller's array.
        /// </summary>
        public int ZEMBPRO_READDB(byte DBFlag, int BlockSize, byte[] Buffer, int BufferSize)
        {
            int ret;

            UInt16 cmd;
            cmd = 7;
            Buffer[0] = DBFlag;
            ret = ZEMBPRO_READDATA2(ref cmd, Buffer, BufferSize, 1, BlockSize, 1000);

            return ret;
        }

        /// <summary>
        /// Commands 7, 111, 13, 34, 9, 120 and 11 try the buffered path first, with a block size of
        /// 8192 when BlockSize is under 496. A 65535 answer falls back to the block-stream read
        /// with the original command, and 2001 gives 0. Every other command goes straight to the
        /// block-stream read with checking on.
        /// </summary>
        public int ZEMBPRO_READDATA(ref UInt16 Cmd, byte[] Buf, int BufLen,
          int SendLen, int BlockSize, int TimeOutMS)
        {

            UInt16 cmd;
            int blksize, retVal;

            cmd = Cmd;
            switch (Cmd)
            {
                case 7:
                case 111:
                case 13:
                case 34:
                case 9:
                case 120:
                case 11:

                    blksize = BlockSize;
                    if (BlockSize < 496)
                    {
                        blksize = 8192; //default
                    }

                    retVal = ZEMBPRO_READDATA2(ref Cmd, Buf, BufLen, SendLen, blksize, TimeOutMS);

                    if (Cmd == 65535)
                    {
                        Cmd = cmd;
                        retVal = ZEMBPRO_READDATA1(ref Cmd, Buf, BufLen, SendLen, true, TimeOutMS);
                    }
                    else if (Cmd == 2001)
                    {
                        return 0;
                    }
                    return retVal;

                default:
                    return ZEMBPRO_READDATA1(ref Cmd, Buf, BufLen, SendLen, true, TimeOutMS);


            }


        }

        /// <summary>
        /// Uploads BufLen bytes. Command 1500 announces the total length; on 2000 the data goes out
        /// as 1501 packets of at most 1024 bytes, each tried up to 5 times and accepted on 2002,
        /// 2000 or 2004. For example, 2500 bytes go as 1024, 1024 and 452. Returns true only when
        /// every byte was accepted.
        /// </summary>
        public bool ZEMBPRO_SENDDATA(byte[] Buf, int BufLen, int TimeOutMS)
        {


            ushort Cmd;
            int Length;
            int Offset;
            int retry;

            byte[] sndBuf;
            byte[] dataBuf;

            Cmd = 1500;
            Length = BufLen;
            Offset = 0;

            sndBuf = new byte[16];
            dataBuf = new byte[MAX_BUFFER_LEN];

            byte[] ll = BitConverter.GetBytes(Length);
            Array.Copy(ll, sndBuf, 4);

            if (DataDelay == 0)
            {
                DataDelay = TimeOutMS;
            }
            SendCmd(ref Cmd, sndBuf, 16, 4, TimeOutMS);

            if (Cmd == 2000)
            {
                for (; BufLen > 0; BufLen -= Length, Offset += Length)
                {
                    // MAX_BUFFER_LEN minus the header leaves 1024 payload bytes per packet.
                    Length = MAX_BUFFER_LEN - CmdHeaderSize;
                    if (Length > BufLen)
                    {
                        Length = BufLen;
                    }

                    retry = 5;
                    while (retry-- > 0)
                    {
                        Cmd = 1501;
                        Array.Copy(Buf, Offset, dataBuf, 0, Length);
                        SendCmd(ref Cmd, dataBuf, 0, Length, DataDelay);
                        if (Cmd == 2002 ||
                           Cmd == 2000 ||
                           Cmd == 2004)
                        {
                            Cmd = 2000;
                            break;
                        }

                        if (retry > 0)
                        {
                            // sendcmd advanced ReplyID after the failed send; stepping it back
                            // makes the resend use the same ID.
                            ReplyID -= 1;
                        }
                    } // End loop

                    // retry ends at -1 only when all 5 tries failed, which stops the upload with
                    // BufLen still positive.
                    if (retry < 0)
                    {
                        break;
                    }
                }
            }


            return (BufLen == 0);
        }

        /// <summary>
        /// Uploads Buf with ZEMBPRO_SENDDATA, asks the device with command 119 for a checksum, and
        /// compares it with hashpjw of Buf; a 65535 reply skips the comparison. It then sends Cmd
        /// with CmdBuf using four times the timeout, and finally sends 1502, repeated once if the
        /// first is not answered with 2000. Returns 0 after a failed upload (Cmd 65534) or a
        /// mismatch, and otherwise the result of the last request sent.
        /// </summary>
        public int ZEMBPRO_SENDCMDDATA(ref UInt16 Cmd, byte[] Buf, int BufLen,
            byte[] CmdBuf, int SendLen, int TimeOutMS)
        {

            int ret;
            UInt32 chksum;
            UInt16 cmd;
            byte[] tmpBuf;

            chksum = hashpjw(Buf, BufLen);
            if (!ZEMBPRO_SENDDATA(Buf, BufLen, TimeOutMS))
            {
                Cmd = 65534;
                return 0;
            }

            cmd = 119;
            tmpBuf = new byte[4];
            var rchksum = (UInt32)0;

            ret = SendCmd(ref cmd, tmpBuf, 4, 0, TimeOutMS);
            // The 4-byte reply payload of command 119 lands in tmpBuf.
            rchksum = BitConverter.ToUInt32(tmpBuf, 0);

            if ((cmd != 2000 || rchksum != chksum) && cmd != 65535)
            {
                return 0;
            }

            ret = SendCmd(ref Cmd, CmdBuf, 0, SendLen, TimeOutMS * 4);
            if (Cmd != 2000 && Cmd != 2004)
            {
                return ret;
            }

            Cmd = 1502;
            ret = SendCmd(ref Cmd, new byte[0], 0, 0, 1000);
            if (Cmd != 2000)
            {
                Cmd = 1502;
                ret = SendCmd(ref Cmd, null, 0, 0, 1000);
            }
            Cmd = 2000;
            return ret;
      
        }

        /// <summary>
        /// Multiplies the tick count by 1000 and keeps the low 32 bits of the product.
        /// </summary>
        private UInt32 GetUS()
        {
            return (UInt32)(DateTime.Now.Ticks * 1000);
        }


        // The following functions are publicly available

       
        public int Init(string strIPAddress,int Port, ReadCallBack CallBack,
          int CommKey, int ConnectionTimeOutMS)
        {
            // Start UDP socket
            IPHostEntry ipHostInfo = null;
            // Resolves the host name or address, trying Dns.GetHostEntry when Dns.Resolve throws;
            // the first address returned is used.
            try
            {
                ipHostInfo = Dns.Resolve(strIPAddress);
            }
            catch
            {
                ipHostInfo = Dns.GetHostEntry(strIPAddress);
            }
          
            IPAddress[] addr = ipHostInfo.AddressList;
            IPAddress ipaddr = IPAddress.Parse(addr[0].ToString());

  
            // Binds to any local address on an ephemeral port; all requests are sent to
            // endPointDst.
            ipeSrc = new IPEndPoint(IPAddress.Any, 0);
            endPointDst = new IPEndPoint(ipaddr, Port);
            sock = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
            // A 256 KiB receive buffer lets the socket hold block datagrams that arrive while
            // nothing is reading.
            sock.ReceiveBufferSize = 262144;
            try
            {
                sock.Bind(ipeSrc);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                sock.Bind(ipeSrc);
            }


            // Buffer and the events must exist before the reader thread starts, since the thread
            // uses them at once.
            Buffer = new byte[MAX_BUFFER_LEN];


            // Create events
            WaitDataEvent = new ManualResetEvent(false);
            // All events start reset, so the new thread stays idle until sendcmd sets
            // WaitResumeEvent.
            WaitKillEvent = new ManualResetEvent(false);
            WaitReadFinishEvent = new ManualResetEvent(false);
            WaitResumeEvent = new ManualResetEvent(false);
            WaitThreadEndEvent = new ManualResetEvent(false);

            ReadCallBackFunc = new ReadCallBack(CallBack);

            // The connect request goes out with session 0 and ReplyID 1.
            SessionID = 0;
            ReplyID = 1; 
            CmdHeaderSize = 8;


            // Start reading thread
            ReadThread = new Thread(ReadThreadFunc);
            ReadThread.Start();

            // Communication key types 
            UInt16 Cmd;
            byte[] sndBuf;
            int ret;

            Cmd = 1000;
            // A 2000 reply to the connect command gives the session ID directly. On 2005 the
            // session is stored too, and 1102 is sent with the key from MakeKey; success then
            // depends on that reply being 2000.
            ret = SendCmd(ref Cmd, null, 0, 0, ConnectionTimeOutMS);
            if (Cmd == 2000)
            {
                SessionID = (ushort)ret;
            }
            else if (Cmd == 2005)
            {
                sndBuf = new byte[4];
                SessionID = (ushort)ret;
                Cmd = 1102;
                CommKey = MakeKey(CommKey, SessionID);
                Array.Copy(BitConverter.GetBytes(CommKey), sndBuf, 4);
                ret = SendCmd(ref Cmd, sndBuf, 4, 4, ConnectionTimeOutMS);

            }

            // Check received value
            if (Cmd == 2000)
            {
                return 0;
            }
            return -1;
        }


        /// <summary>
        /// Sets the kill event, waits up to 6 seconds for the reader thread to report its end,
        /// closes the socket and then aborts the thread. sock is set to null so that a second call
        /// returns 0 at once.
        /// </summary>
        public int Close()
        {
            if (sock == null)
            {
                return 0;
            }

            WaitKillEvent.Set();
            WaitThreadEndEvent.WaitOne(6000, false);

            sock.Close(); //destroy sock

            ReadThread.Abort(); // Kill thread

            sock = null;
            return 0;
        }

        /// <summary>
        /// Reads data in 200-byte pieces. The 2000 reply to the request gives the total length in
        /// the first 4 bytes of SendBuf; each piece is then fetched with ReadBlock_LargeTmp, 3
        /// tries each, and appended to Buf, and 2019 is sent at the end. Returns the bytes read
        /// with 2000, or -1 with 65531 when a piece fails 3 times. For example, 450 bytes are read
        /// as 200, 200 and 50.
        /// </summary>
        public int READDATA_PICE_BY_PICE(ref UInt16 Cmd, byte[] SendBuf, int SendLen,
          byte[] Buf, int BufLen, bool CheckData, int TimeOutMS, ref int RecLen)
        {
            byte[] pieceBuf;
            int len, ret, noRep;
            int tries, failed, totalLen, offset, blockLen, recvOffset;

            pieceBuf = new byte[409600];
            failed = 0;
            totalLen = 0;
            offset = 0;
            blockLen = 0;
            len = 0;
            recvOffset = 0;
            ret = 0;
            noRep = 0;

            // sendcmd with Wait true keeps the reader thread paused until the final
            // WaitResumeEvent.Set.
            sendcmd(ref Cmd, SendBuf, MAX_BUFFER_LEN, 0, TimeOutMS, true, ref noRep);
            if (Cmd == 2000)
            {
                totalLen = BitConverter.ToInt32(SendBuf, 0);

                while (offset < totalLen)
                {
                    if (totalLen - offset > 200)
                    {
                        blockLen = 200;
                    }
                    else
                    {
                        blockLen = totalLen - offset;
                    }

                    for (tries = 0; tries < 3; tries++)
                    {
                        // Each piece may wait up to 100000 ms per read.
                        len = ReadBlock_LargeTmp(pieceBuf, offset, blockLen, 100000);
                        if (len > 0)
                        {
                            Array.Copy(pieceBuf, 0, Buf, recvOffset, len);
                            recvOffset += len;
                            failed = 0;
                            offset += blockLen;
                            break;
                        }
                        failed = 1;
                    }

                    if (failed > 0)
                    {
                        break;
                    }
                }

                // Sent after the pieces, even when one failed.
                Cmd = 2019;
                sendcmd(ref Cmd, SendBuf, MAX_BUFFER_LEN, 0, TimeOutMS, true, ref noRep);
            }

            if (failed > 0)
            {
                ret = -1;
                Cmd = 65531;
            }
            else
            {
                Cmd = 2000;
                ret = recvOffset;
            }

            WaitResumeEvent.Set();
            return ret;

        }



        /// <summary>
        /// Fetches len bytes at addr with command 2018. A 1500 reply gives the expected length at
        /// offset 0 and a 16-bit checksum at offset 4. Then 1501 datagrams are read from the
        /// socket, each checked with in_chksum and appended to Buf from offset 0, until another
        /// command arrives; only 2000 is a normal end. Returns the byte count when both the length
        /// and the in_chksum of the joined data match, otherwise -1.
        /// </summary>
        int ReadBlock_LargeTmp(byte[] Buf, int addr, int len, int TimeOutMS)
        {
            int ret, blen, checkLen, recvLen, failed, noRep;
            ushort cmd;
            ushort checkSum, chkSum;
            byte[] data;

            ret = 0;
            cmd = 0;
            checkLen = 0;
            blen = 0;
            recvLen = 0;
            checkSum = 0;
            failed = 0;
            data = new byte[MAX_BUFFER_LEN_TCP];

            // Decoding a zeroed array clears the shared cmdHeader before use.
            cmdHeader = (TCmdHeader)RawDeserialize(data, typeof(TCmdHeader));

            Array.Copy(BitConverter.GetBytes(addr), Buf, 4);
            Array.Copy(BitConverter.GetBytes(len), 0, Buf, 4, 4);
            cmd = 2018;
            noRep = 0;
            ret = sendcmd(ref cmd, Buf, MAX_BUFFER_LEN, 8, TimeOutMS, true, ref noRep);

            if (cmd == 1500)
            {
                checkLen = BitConverter.ToInt32(Buf, 0);
                checkSum = BitConverter.ToUInt16(Buf, 4);

                while (true)
                {
                    // Receive response
                    blen = EMBUDP_READ(data, data.Length, TimeOutMS);
                    if (blen <= 0)
                    {
                        failed = 1;
                        break;
                    }

                    cmdHeader = (TCmdHeader)RawDeserialize(data, typeof(TCmdHeader));
                    cmd = cmdHeader.Command;
                    if (cmd == 1501)
                    {
                        chkSum = cmdHeader.CheckSum;
                        cmdHeader.CheckSum = 0;
                        Array.Copy(RawSerialize(cmdHeader), 0, data, 0, CmdHeaderSize);
                        if (chkSum != in_chksum(data, blen))
                        {
                            failed = 1;
                            break;
                        }
                        Array.Copy(data, Marshal.SizeOf(cmdHeader), Buf, recvLen, blen - Marshal.SizeOf(cmdHeader));

                        recvLen += (blen - Marshal.SizeOf(cmdHeader));
                        continue;
                    }

                    if (cmd != 2000)
                    {
                        failed = 1;
                    }
                    break;
                }
            }

            // The checksum from the 1500 reply covers all the joined bytes, computed with
            // in_chksum over recvLen bytes.
            if (checkSum == in_chksum(Buf, recvLen))
            {
                ret = recvLen;
            }
            else
            {
                failed = 1;
            }
            if (failed > 0 || checkLen != recvLen)
            {
                ret = -1;
            }

            return ret;
        }
    }

}
