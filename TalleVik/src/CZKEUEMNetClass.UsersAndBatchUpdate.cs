/*
 * Reads, changes and deletes user records and fingerprint templates on a connected device, and
 * queues user changes for a batch upload. Each public method checks Connected first and reports
 * its outcome in m_LastError, and most treat a reply code of 2000 as success. Template lookups
 * scan the Buffer that Z_ReadTemplateData fills, using the TmpBuffer and TmpSize offsets. When
 * IsBatchUpdate is set, Z_SetUserInfo queues user records into buffers that Z_BeginBatchUpdate
 * allocates, and Z_BatchUpdate sends them as one block and frees them. DeleteEnrollData combines
 * finger, password and user deletion, and deletes the whole user once no templates or password
 * remain.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;



namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        //Set/Read user's template data
        private Int32 Z_QueryUserTempEx(Int32 PIN, Int32 FingerIndex, ref Int32 Valid, ref Byte[] TmpData, ref Int32 TmpLength)
        {
            // HeaderLength is 6, the size of the header that each stored template record
            // carries before its fingerprint bytes.
            Int32 index, HeaderLength = 6;
            // Holds the PIN as text for SSR_GetPIN1, padded with zero bytes; PIN 123 fills the
            // first three bytes with "123".
            Byte[] tb = new Byte[30];
            TTemplate Template = new TTemplate();
            if (!Connected)
                return -1;
            // With no cached template table, the device is asked directly, and its bool result
            // becomes 1 or 0.
            if ((TmpSize == 0) || (TmpBuffer == 0))
            {
                if (Z_GetUserTmpEx(PIN, FingerIndex, ref Valid, TmpData, ref TmpLength))
                    return 1;
                else
                    return 0;
            }
            // The scan walks Buffer from the table offset held in TmpBuffer and stops once it
            // reaches TmpBuffer + TmpSize.
            Int32 pos = TmpBuffer;
            if (Is_TFTMachine != 0)
            {
                Array.Copy(Encoding.Default.GetBytes(PIN.ToString()), tb, PIN.ToString().Length);
                index = SSR_GetPIN1(tb);
            }
            else
                index = GetPIN1(PIN);
            // A PIN that cannot be mapped to an internal index counts as not found, so the method
            // returns 0 rather than -1.
            if (-1 == index)
                return 0;
            while (pos < TmpBuffer + TmpSize)
            {
                // Reads the fixed header of the record at pos, which gives the owner index, the
                // finger, the validity flag and the total record size.
                Template = (TTemplate)RawDeserialize(Buffer, pos, typeof(TTemplate));
                if ((Template.PIN == index) && (Template.FingerID == FingerIndex))
                {
                    // The payload is the record size less the 6-byte header; a Size of 506 copies
                    // 500 bytes starting at pos + 6 into TmpData.
                    TmpLength = Template.Size - 6;
                    // An empty record still counts as found, but Valid and TmpData are left
                    // unchanged.
                    if (TmpLength == 0)
                    {
                        return 1;
                    }
                    else
                    {
                        Valid = Template.Valid;
                        Array.Copy(Buffer, pos + HeaderLength, TmpData, 0, TmpLength);
                        return 1;
                    }
                }
                // Each record is Template.Size bytes long, so the next record starts Size bytes
                // further on.
                pos += Template.Size;
            }
            // Returns 1 on a match, 0 when the table runs out without one, and -1 only when
            // disconnected.
            return 0;

        }
        public bool Z_DelUserTmp(int PIN, int FingerIndex)
        {
            UInt16 Cmd = 19;
            byte[] Buffer = new byte[6];
            Int32 RetLength = 0;
            if (Connected == false)
            {
                m_LastError = -1;
                return false;
            }
            Array.Copy(BitConverter.GetBytes((UInt16)GetPIN1(PIN)), Buffer, 2);
            Array.Copy(BitConverter.GetBytes((UInt16)GetPIN1(PIN)), Buffer, 2);
            // The finger index is cast to one byte, so the request is three bytes: two for the
            // mapped PIN and one for the finger.
            Buffer[2] = (Byte)FingerIndex;
            RetLength = myInterface.SendCmd(ref Cmd, Buffer, 0, 3, 4000 + WaitTimeForACommand);
            // A 2001 reply with two bytes sets m_LastError to 0 rather than -2, and
            // DeleteEnrollData depends on that to tell "nothing to delete" apart from a real
            // failure.
            if ((Cmd == 2001) && (RetLength == 2))
            {
                m_LastError = 0;
                return false;
            }
            if (Cmd == 2000)
            {
                m_LastError = 1;
                return true;
            }
            else
            {
                m_LastError = -2;
                return false;
            }

        }

        public bool Z_DelUser(int PIN)
        {
            UInt16 Cmd = 18;
            Int32 RetLength = 0;
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            // The caller's number is mapped through GetPIN1 and sent as two bytes, with a longer
            // 16000 ms base timeout than a single-finger delete.
            PIN = GetPIN1(PIN);
            Byte[] Buffer = new Byte[2];
            Array.Copy(BitConverter.GetBytes((UInt16)PIN), Buffer, 2);
            RetLength = myInterface.SendCmd(ref Cmd, Buffer, 0, 2, 16000 + WaitTimeForACommand);
            if ((Cmd == 2001) && (RetLength == 2))
            {
                m_LastError = 0;
                return false;
            }
            if (Cmd != 2000)
            {
                m_LastError = -2;
                return false;
            }
            m_LastError = 1;
            return true;

        }


        public bool Z_SetUserInfo(Int32 PIN,
            Byte[] Name, Int32 Privillege, Int32 Valid, Byte[] Password,
            Byte[] Card, Int32 PIN2, Int32 Group, Int32[] TZs)
        {
            UInt16 Cmd = 8;
            TUser User1 = new TUser();
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            // PIN is stored in a UInt16 field, so values from 65535 up are refused with
            // Z_ERROR_LENOVER.
            if (PIN >= 65535)
            {
                m_LastError = Z_ERROR_LENOVER;
                return false;
            }

            // Loads the user table if it is not cached, so that the PIN2 and UID searches below
            // have data to search.
            if ((UserBuffer == null) || (UserBufferLen == 0))
            {
                Z_ReadUserInfo();
            }

            TUser SearchedUser = null;
            // PIN 0 means the user is named by PIN2. The cached table is searched first, then any
            // records queued in this batch, and if neither has it a free ID is taken from
            // QueryFreeUserID.
            if (PIN == 0)
            {
                SearchedUser = SearchPIN2(UserBuffer, UserSize, PIN2);
                if ((null == SearchedUser) && (IsBatchUpdate))
                    SearchedUser = SearchPIN2(BatchTmpUserInfo, BatchTmpSize, PIN2);
                if (null == SearchedUser)
                    PIN = QueryFreeUserID(PIN2);
                else
                    PIN = SearchedUser.PIN;
            }
            else if ((PIN2 == 0))
            {
                // When only PIN is given, the existing record is found so that its PIN2 can be
                // kept further down.
                SearchedUser = SearchUID(UserBuffer, UserSize, PIN);
            }
            User1.PIN = (UInt16)PIN;
            // Name and Password must be at least as long as the struct fields, or Array.Copy
            // throws.
            Array.Copy(Name, User1.Name, User1.Name.Length);
            Array.Copy(Password, User1.Password, User1.Password.Length);
            // Maps the caller's privilege level to the device value: 1 becomes 2, 2 becomes 6, 3
            // becomes 14, 4 becomes 16, and any other value passes through.
            if (Privillege == 2)
                Privillege = 6;
            else if (Privillege == 1)
                Privillege = 2;
            else if (Privillege == 3)
                Privillege = 14;
            else if (Privillege == 4)
                Privillege = 16;
            // A Valid of 0 sets the low bit; privilege 2 with Valid 0 gives 6 | 1 = 7.
            User1.Privillege = (byte)(Privillege | (byte)((Valid == 0) ? 1 : 0));
            User1.PIN2 = (UInt32)PIN2;
            // Keeps the PIN2 already stored for this user, and if that is 0, uses the PIN itself.
            if ((PIN2 == 0) && (null != SearchedUser))
            {
                User1.PIN2 = SearchedUser.PIN2;
                if (0 == User1.PIN2)
                    User1.PIN2 = (UInt32)PIN;
            }
            if (Card != null)
            {
                Array.Copy(Card, User1.Card, User1.Card.Length);
            }
            // Only the low four bits are kept, so a group of 17 is stored as 1.
            User1.Group = (Byte)(Group & 15);
            SetUserTZValue(User1, TZs);

            // New users are also appended to BatchTmpUserInfo, 4 bytes past BatchTmpSize, so that
            // a later PIN2 search in the same batch finds them. Every call adds one record to
            // UserInfoOpBuf: a one-byte tag taken from the Int32 2, followed by the serialized
            // user.
            if (IsBatchUpdate)
            {
                if (null == SearchedUser)
                {
                    Array.Copy(RawSerialize(User1), 0, BatchTmpUserInfo, BatchTmpSize + 4, Marshal.SizeOf(User1));
                    BatchTmpSize += Marshal.SizeOf(User1);
                }
                Array.Copy(BitConverter.GetBytes(2), 0, UserInfoOpBuf, UserInfoOpBufLen, 1);
                Array.Copy(RawSerialize(User1), 0, UserInfoOpBuf, UserInfoOpBufLen + 1, Marshal.SizeOf(User1));
                UserInfoOpBufLen = UserInfoOpBufLen + Marshal.SizeOf(User1) + 1;
                m_LastError = 1;
                return true;
            }

            // Outside batch mode the serialized record is sent at once, and success depends only
            // on the 2000 reply.
            Byte[] Buffer = new Byte[Marshal.SizeOf(User1)];
            Array.Copy(RawSerialize(User1), Buffer, Marshal.SizeOf(User1));
            myInterface.SendCmd(ref Cmd, Buffer, Marshal.SizeOf(User1)
                , Marshal.SizeOf(User1), 2000 + WaitTimeForACommand);

            if (Cmd == 2000)
            {
                m_LastError = 1;
                return true;
            }
            else
            {
                m_LastError = -2;
                return false;
            }
        }

        public bool Z_BeginBatchUpdate(Int32 UpdateFlag)
        {
            if (Connected == false)
            {
                m_LastError = -1;
                return false;
            }
            // The device version text is compared with IMPL_ALLOW_VERSION by String.Compare; a
            // lower value disables batching and sets -100.
            if (String.Compare(version, IMPL_ALLOW_VERSION) < 0)
            {
                IsBatchUpdate = false;
                m_LastError = -100;
                return false;
            }
            IsBatchUpdate = true;
            // Only an UpdateFlag of 1 sets IsForceUpdate; any other value leaves it as it was.
            if (UpdateFlag == 1)
                IsForceUpdate = 1;
            IsBatchUpdate = true;
            // Each length field first gives the capacity to allocate and is then reset to 0 to
            // serve as the fill count: 2 MiB for template ops, 4 MiB for user ops, 8 MiB for
            // templates and 4 MiB for the pending-user copy.
            TmpOpBufLen = 2097152;
            TmpOpBuf = new Byte[TmpOpBufLen];
            TmpOpBufLen = 0;
            UserInfoOpBufLen = 4194304;
            UserInfoOpBuf = new Byte[UserInfoOpBufLen];
            UserInfoOpBufLen = 0;
            TmpsBufLen = 8388608;
            TmpsBuf = new Byte[TmpsBufLen];
            TmpsBufLen = 0;
            BatchTmpSize = 4194304;
            BatchTmpUserInfo = new Byte[BatchTmpSize];
            BatchTmpSize = 0;
            m_LastError = 1;
            return true;
        }

        public bool Z_BatchUpdate()
        {
            int Ret;
            Byte[] Buffer=null;
            Int32 BufferLen=0;
            UInt16 Cmd;
            Ret = -100;
            if (Connected == false)
            {
                m_LastError = -1;
                return false;
            }
            if (!IsBatchUpdate)
            {
                m_LastError = -100;
                return false;
            }
            Buffer = new Byte[MAXSIZE];
            BufferLen = MAXSIZE;
            // The block starts with a 12-byte header of three Int32 lengths, followed by the three
            // buffers back to back; 101 bytes of user ops and two empty buffers give a BufferLen
            // of 113.
            Array.Copy(BitConverter.GetBytes(UserInfoOpBufLen), 0, Buffer, 0, 4);
            Array.Copy(BitConverter.GetBytes(TmpOpBufLen), 0, Buffer, 4, 4);
            Array.Copy(BitConverter.GetBytes(TmpsBufLen), 0, Buffer, 8, 4);
            Array.Copy(UserInfoOpBuf, 0, Buffer, 12, UserInfoOpBufLen);
            Array.Copy(TmpOpBuf, 0, Buffer, 12 + UserInfoOpBufLen, TmpOpBufLen);
            Array.Copy(TmpsBuf, 0, Buffer, 12 + UserInfoOpBufLen + TmpOpBufLen, TmpsBufLen);
            BufferLen = 12 + UserInfoOpBufLen + TmpOpBufLen + TmpsBufLen;
            if (BufferLen <= 0)
                Ret = 4;
            else
            {
                // Sends the exchange in order: command 1003, then the data block, then command 110
                // with an 8-byte parameter, then command 1013 once 110 succeeds. A failure at any
                // step leaves Ret below 1.
                Cmd = 1003;
                Ret = -2;
                myInterface.SendCmd(ref Cmd, null, 0, 0, 1000);
                if (Cmd != 2000)
                    Ret = 0;
                else if (myInterface.ZEMBPRO_SENDDATA(Buffer, BufferLen, 2500))
                {
                    Array.Copy(BitConverter.GetBytes(12), 0, Buffer, 0, 4);
                    Array.Copy(BitConverter.GetBytes(1024 * 512), 0, Buffer, 4, 4);
                    Cmd = 110;
                    myInterface.SendCmd(ref Cmd, Buffer, MAXSIZE, 8, 30000);
                    if (Cmd == 2000)
                    {
                        Ret = 1;
                        Cmd = 1013;
                        myInterface.SendCmd(ref Cmd, null, 0, 0, 1000);
                    }
                }
            }
            // Whatever the outcome, the batch buffers and the cached user table are released and
            // batch mode ends, so the next Z_SetUserInfo reloads users from the device.
            TmpOpBuf = null;
            TmpOpBufLen = 0;
            UserInfoOpBuf = null;
            UserInfoOpBufLen = 0;
            TmpsBuf = null;
            TmpsBufLen = 0;
            IsBatchUpdate = false;
            if (UserBuffer != null)
            {
                UserBuffer = null;
                UserBufferLen = 0;
            }
            if (BatchTmpUserInfo != null)
            {
                BatchTmpUserInfo = null;
                BatchTmpSize = 0;
            }

            // Only a completed sequence returns true; this method does not set m_LastError.
            if (Ret == 1)
                return true;
            else
                return false;
        }

        public bool Z_CancelBatchUpdate()
        {
            if (Connected == false)
            {
                m_LastError = -1;
                return false;
            }

            // Only the flag is cleared; the queued buffers stay allocated until Z_BeginBatchUpdate
            // replaces them or Z_BatchUpdate frees them.
            IsBatchUpdate = false;
            m_LastError = 1;
            return true;

        }
        public bool Z_ReadTemplateData()
        {
            UInt16 Cmd = 7;
            Int32 MoreDataLen = 0;
            if (Connected == false)
            {
                m_LastError = -1;
                return false;
            }

            // The 6 MiB Buffer is allocated on first use and reused after that.
            if ((BufferLen == 0) || (Buffer == null))
            {
                BufferLen = 6144 * 1024;
                Buffer = new Byte[BufferLen];
            }
            // The first byte, 2, is the one-byte request parameter that is sent with the read.
            Array.Copy(BitConverter.GetBytes(2), 0, Buffer, 0, 1);
            MoreDataLen = myInterface.ZEMBPRO_READDATA(ref Cmd, Buffer, BufferLen, 1, BlockSize, WaitTimeFor1KData * 300);
            // On a direct 2000 reply, the first four bytes give the template table size. The log
            // and user-data offsets are reset to 0 so that no stale log or user data is read from
            // the refilled Buffer.
            if (Cmd == 2000)
            {
                OLogSize = 0;
                OLogBuffer = 0;
                cOLogBuffer = 0;
                cALogBuffer = 0;
                ALogBuffer = 0;
                ALogSize = 0;
                UDataSize = 0;
                UDataBuffer = 0;
                cUDataBuffer = 0;
                TmpSize = BitConverter.ToInt32(Buffer, 0);
                ALogBuffer = 4;
                cALogBuffer = ALogBuffer;
                m_LastError = 1;
                return true;
            }
            else if ((Cmd == 2001) && (MoreDataLen == 0))
            {
                m_LastError = 0;
                return false;
            }
            // Falls back to a block read. A positive count becomes TmpSize, 0 means no data
            // (m_LastError 0) and a negative count is an error (-2).
            MoreDataLen = myInterface.ZEMBPRO_READDB(2, BlockSize, Buffer, BufferLen);
            if (MoreDataLen > 0)
            {
                OLogSize = 0;
                OLogBuffer = 0;
                cOLogBuffer = 0;
                cALogBuffer = 0;
                ALogBuffer = 0;
                ALogSize = 0;
                UDataSize = 0;
                UDataBuffer = 0;
                cUDataBuffer = 0;
                TmpSize = MoreDataLen;
                cTmpBuffer = TmpBuffer;
                m_LastError = 1;
                return true;
            }
            else if (MoreDataLen == 0)
            {
                m_LastError = 0;
                return false;
            }
            else
            {
                m_LastError = -2;
                return false;
            }
        }
        /// <summary>
        /// dwBackupNumber selects the action. 11 deletes all 10 fingers, 12 deletes the
        /// user, 10 deletes the password and 0–9 delete one finger.
        /// </summary>
        public bool DeleteEnrollData(Int32 dwMachineNumber, Int32 dwEnrollNumber, Int32 dwEMachineNumber, Int32 dwBackupNumber)
        {
            Int32 Tmpindex;

            if (dwBackupNumber == 11)
            {
                bool Deleted = false;
                // dwBackupNumber is reused as the finger counter. The loop stops at the first
                // error other than 0 ("no template"), and m_NeedRefresh is set as soon as any
                // finger is removed.
                for (dwBackupNumber = 0; dwBackupNumber < 10; dwBackupNumber++)
                {
                    Z_DelUserTmp(dwEnrollNumber, dwBackupNumber);
                    if ((m_LastError != 1) && (m_LastError != 0))
                        break;
                    if (m_LastError == 1)
                        m_NeedRefresh = Deleted = true;
                }
                // Success when any finger was deleted, even if the last one had no template.
                if (Deleted && (m_LastError == 0))
                    m_LastError = 1;
                // If finger 3 is deleted and fingers 4 to 9 return 0, m_LastError ends as 0, is
                // raised to 1 above, and the method returns true.
                return (m_LastError == 1);
            }
            if (dwBackupNumber == 12)
            {
                return Z_DelUser(dwEnrollNumber);
            }
            // Clearing a password means reading the record, writing it back with a zeroed
            // password, and then deleting the user if no template remains.
            if (dwBackupNumber == 10)
            {
                Int32 PIN = 0;
                Int32 Privillege = 0;
                Int32 Valid = 0;
                Int32 Group = 0;
                Int32 PIN2 = 0;
                Int32[] TZs = new Int32[5];
                Byte[] Password = new Byte[10];
                Byte[] Name = new Byte[10];
                Byte[] Card = new Byte[10];
                PIN = GetPIN1(dwEnrollNumber);
                m_LastError = Z_QueryUserInfo(PIN, Name, ref Privillege, ref Valid, Password, Card, ref PIN2, ref Group, TZs);
                if (m_LastError != 1)
                    return false;
                // A user with no password already counts as done.
                if (Password[0] == 0)
                {
                    m_LastError = 1;
                    return true;
                }
                Array.Clear(Password, 0, Password.Length);
                Z_SetUserInfo(PIN, Name, Privillege, Valid, Password, Card, PIN2, Group, TZs);
                if (m_LastError != 1)
                    return false;
                Int32 FingerTmpLength = 0;
                bool HasFingerTmp = false;
                Byte[] FingerTmpData = new Byte[2048];
                for (Tmpindex = 0; Tmpindex < 10; Tmpindex++)
                {
                    if (Z_GetUserTmp(dwEnrollNumber, Tmpindex, FingerTmpData, ref FingerTmpLength))
                    {
                        HasFingerTmp = true;
                        break;
                    }
                }
                if (!HasFingerTmp)
                    Z_DelUser(dwEnrollNumber);
                return (m_LastError == 1);
            }
            // Any other value outside 0 to 9 is rejected with error 4.
            if ((dwBackupNumber < 0) || (dwBackupNumber >= 10))
            {
                m_LastError = 4;
                return false;
            }
            Z_DelUserTmp(dwEnrollNumber, dwBackupNumber);
            // A result of 0 (no template for that finger) is accepted, so the check for remaining
            // credentials still runs.
            if ((m_LastError != 1) && (m_LastError != 0))
                return false;
            Int32 TmpCount;
            Int32 TmpLength = 0;
            bool Found = false;
            Byte[] TmpData = new Byte[2048];
            Found = false;
            // The deleted finger is skipped, and the search stops at the first other finger that
            // still has a template.
            for (TmpCount = 0; TmpCount < 10; TmpCount++)
            {
                if (TmpCount == dwBackupNumber)
                    continue;
                if (Z_GetUserTmp(dwEnrollNumber, TmpCount, TmpData, ref TmpLength))
                {
                    Found = true;
                    break;
                }
            }
            if (Found)
                return (m_LastError == 1);
            Int32 PIN2_2 = 0, Privillege_ = 0, Group_ = 0;
            Int32[] Timezones = new Int32[5];
            Int32 Valid2 = 0;
            Byte[] Password2 = new Byte[10];
            Byte[] Name2 = new Byte[10];
            Byte[] Card2 = new Byte[10];
            Int32 OrigEnrollNumber = dwEnrollNumber;
            // With PINs wider than five digits, the user is looked up by PIN2, with 0 passed as
            // the PIN.
            if (m_PINWidth > 5)
            {
                PIN2_2 = dwEnrollNumber;
                dwEnrollNumber = 0;
            }
            // A user who is found and has no password and no remaining templates is removed by the
            // caller's original number.
            if ((0 != Z_QueryUserInfo(dwEnrollNumber, Name2, ref Privillege_, ref Valid2, Password2, Card2, ref PIN2_2, ref Group_, Timezones))
                && (Password2[0] == 0))
            {
                Z_DelUser(OrigEnrollNumber);
            }
            return (m_LastError == 1);
        }

        public bool Z_ClearLogData()
        {
            if (Connected == false)
            {
                m_LastError = -1;
                return false;
            }
            UInt16 Cmd = 15;
            myInterface.SendCmd(ref Cmd, null, 0, 0, 2000 + WaitTimeForACommand);
            if (Cmd != 2000)
                m_LastError = -2;
            else
                m_LastError = 1;
            return (m_LastError == 1);
        }

        /// <summary>
        /// The machine number is ignored.
        /// </summary>
        public bool ClearGLog(int dwMachineNumberl)
        {
            return Z_ClearLogData();
        }
        public bool GetEnrollData(int dwMachineNumber, int AUserID, int dwEMachineNumber, int dwBackupNumber, ref int dwMachinePrivilege, Byte[] dwEnrollData, ref int dwPassWord, ref int dwTempSize)
        {
            byte[] Name=new byte[24];
            // AUserID is written as text into a 24-byte buffer and parsed back after the NULs are
            // stripped; 42 gives "42" followed by 22 zeros, which parses to 42.
            Array.Copy(Encoding.Default.GetBytes(AUserID.ToString()), Name, AUserID.ToString().Length);
            int dwBufferSize = 32768;
            // Mismatched machine numbers are rejected with error 4.
            if (dwEMachineNumber != dwMachineNumber)
            {
                m_LastError = 4;
                return false;
            }
            // Backup numbers of 10 and above skip the template read and go straight to the
            // user-info query.
            if (dwBackupNumber >= 10)
                m_LastError = 1;
            else
            {
                Int32 Valid = 0;
                // dwBufferSize starts at 32768 and is replaced by the template's payload length,
                // and dwEnrollData must be large enough to hold that payload.
                m_LastError = Z_QueryUserTempEx(int.Parse(Encoding.ASCII.GetString(Name,0,24).Replace("\0","")),
                    dwBackupNumber, ref Valid, ref dwEnrollData, ref dwBufferSize);
            }
            if (m_LastError == 1)
            {
                Int32 Privillege = 0; ;
                Int32 PIN = 0;
                Int32 Group = 0;
                dwTempSize = dwBufferSize;
                Byte[] Password = new Byte[10];
                Byte[] UserName = new Byte[10];
                int UserPIN = AUserID;
                // With wide PINs, a PIN found by the PIN2 lookup is used instead of AUserID.
                if (m_PINWidth > 5)
                {
                    PIN = Z_QueryUserByPIN2(AUserID);
                    if (PIN != 0)
                        UserPIN = PIN;
                }
                // The user's Valid value is written into PIN, and the card number and PIN2 are
                // stored in the class fields m_CardNumber and m_PIN2.
                m_LastError = Z_QueryUserInfo(UserPIN, UserName, ref Privillege, ref PIN, Password, m_CardNumber, ref m_PIN2, ref Group, null);
                if (m_LastError == 1)
                {
                    dwMachinePrivilege = Privillege;
                    dwPassWord = -1;
                    // dwPassWord stays -1 when no password is set. Otherwise byte 5 is zeroed and
                    // the first four password bytes are read as an Int32.
                    if (Password[0] != 0)
                    {
                        Password[5] = 0;
                        dwPassWord = BitConverter.ToInt32(Password, 0);
                    }
                }
                // Returns true once the template step succeeds, even if the user-info query fails;
                // m_LastError holds that query's result.
                return true;
            }
            return false;
        }
    }
}
