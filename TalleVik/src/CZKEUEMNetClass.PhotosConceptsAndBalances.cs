/*
 * Sends device commands to clear or count photos, to read and write the list of concepts, to read,
 * write and delete a user's balance record, and to read template data into a shared buffer. Each
 * public method checks and encodes its arguments, then calls a private Z_ helper. The helper
 * returns -1 when not Connected, sends a numeric command through myInterface.SendCmd and returns 1
 * when the reply code comes back as 2000, otherwise -2. Public methods store that result in
 * m_LastError and return true only for 1, while failed argument checks set m_LastError to 4
 * without sending anything.
 */
using System;
using System.Runtime.InteropServices;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        public bool ClearPhotoByTime(int dwMachineNumber, int iFlag,string sTime,string eTime)
        {
            byte[] sBeginTime = new byte[sTime.Length];
            byte[] eEndTime = new byte[eTime.Length];
            Array.Copy(System.Text.Encoding.Default.GetBytes(sTime), sBeginTime, sTime.Length);
            Array.Copy(System.Text.Encoding.Default.GetBytes(eTime), eEndTime, eTime.Length);
            // Convert.ToDateTime parses each string once per field, so a malformed time throws
            // FormatException here before any connection check or command is sent.
            int syear = Convert.ToDateTime(sTime).Year;
            int sMonth = Convert.ToDateTime(sTime).Month;
            int sDay = Convert.ToDateTime(sTime).Day;
            int sHour = Convert.ToDateTime(sTime).Hour;
            int sMinute = Convert.ToDateTime(sTime).Minute;
            int sSecond = Convert.ToDateTime(sTime).Second;
            int eyear = Convert.ToDateTime(eTime).Year;
            int eMonth = Convert.ToDateTime(eTime).Month;
            int eDay = Convert.ToDateTime(eTime).Day;
            int eHour = Convert.ToDateTime(eTime).Hour;
            int eMinute = Convert.ToDateTime(eTime).Minute;
            int eSecond = Convert.ToDateTime(eTime).Second;
            // The helper rebuilds a DateTime from these separate parts, so an impossible
            // combination throws inside it rather than returning an error code.
            m_LastError = Z_ClearPhotoByTime(syear, sMonth, sDay, sHour, sMinute, sSecond, eyear, eMonth, eDay, eHour, eMinute, eSecond, iFlag);
            if (m_LastError == 1)
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// Builds a 12-byte request with the flag at bytes 0-3, the encoded start at bytes 4-7 and
        /// the encoded end at bytes 8-11, in BitConverter byte order. The DateTime constructors run
        /// before the Connected check, so invalid parts throw even when disconnected. The wait is
        /// 3000 longer than the usual WaitTimeForACommand.
        /// </summary>
        private int Z_ClearPhotoByTime(int syear, int sMonth, int sDay, int sHour, int sMinute, int sSecond, int eyear,
            int eMonth, int eDay, int eHour, int eMinute, int eSecond, int iFlag)
        {
            byte[] temp = new byte[12];
            DateTime sTime = new DateTime(syear, sMonth, sDay, sHour, sMinute, sSecond);
            DateTime eTime = new DateTime(eyear, eMonth, eDay, eHour, eMinute, eSecond);
            if (!Connected) return -1;
            Array.Copy(BitConverter.GetBytes(iFlag), 0, temp, 0, 4);
            UInt32 stimes = EncodeTime(sTime);
            Array.Copy(BitConverter.GetBytes(stimes), 0, temp, 4, 4);
            UInt32 etimes = EncodeTime(eTime);
            Array.Copy(BitConverter.GetBytes(etimes), 0, temp, 8, 4);
            ushort bRecieveCommand = 2015;
            myInterface.SendCmd(ref bRecieveCommand, temp, 12, 12, WaitTimeForACommand + 3000);
            if (bRecieveCommand == 2000)
            {
                return 1;
            }
            else
            {
                return -2;
            }
        }
        /// <summary>
        /// Count is assigned only on success; on failure the caller's value is left as it was. The
        /// count is read from the first four bytes of the 10-byte buffer after the call.
        /// </summary>
        public bool GetPhotoCount(int dwMachineNumber,ref int Count,int iFlag)
        {
            byte[] tmp = new byte[10];
            m_LastError = Z_GetPhotoCount(iFlag, ref tmp);

            if (1 == m_LastError)
            {
                Count = BitConverter.ToInt32(tmp, 0);
                return true;
            }
            else
                return false;
        }
        private int Z_GetPhotoCount(int Flag, ref byte[] bBuffer)
        {
            ushort bRecieveCommand = 2013;
            // The flag is written into the caller's buffer before the Connected check, so the
            // buffer must hold at least 4 bytes. GetPhotoCount later reads the reply count from
            // this same buffer.
            Array.Copy(BitConverter.GetBytes(Flag), bBuffer, 4);
            if (!Connected) return -1;
            myInterface.SendCmd(ref bRecieveCommand, bBuffer, 10, 4, WaitTimeForACommand + 3000);

            if (bRecieveCommand == 2000)
            {
                return 1;
            }
            else
            {
                return -2;
            }
        }
        /// <summary>
        /// Returns the whole 2048-byte reply decoded, trailing NUL characters included, and leaves
        /// Concepts unchanged when the command fails.
        /// </summary>
        public bool SSR_GetConceptInfo(ref string Concepts)
        {
            byte[] Concept = new byte[2048];
            m_LastError = Z_SSR_GetConceptInfo(Concept);
            if (1 != m_LastError)
            {
                return false;
            }
            if (Concept != null) Concepts = System.Text.Encoding.Default.GetString(Concept);
            return true;
        }
        public bool SSR_GetConceptInfo(ref string[] Concepts)
        {
            byte[] Concept = new byte[2048];
            m_LastError = Z_SSR_GetConceptInfo(Concept);
            if (1 == m_LastError)
            {
                if (Concept != null)
                {
                    // The reply is cut at its first NUL and split on '#', so a reply of "A#B"
                    // followed by zero bytes yields {"A","B"}, and an empty reply yields one empty
                    // string.
                    string temp = System.Text.Encoding.Default.GetString(Concept);
                    if (temp.IndexOf("\0") != -1)
                    {
                        temp = temp.Remove(temp.IndexOf("\0"));
                    }
                    Concepts = temp.Split('#');
                }
                return true;
            }
            else
            {
                return false;
            }
        }
        private int Z_SSR_GetConceptInfo(byte[] Concept)
        {
            ushort bRecieveCommand = 3036;
            if (!Connected) return -1;
            // Unlike the photo commands, this one uses WaitTimeForACommand with no extra time, and
            // the reply fills the 2048-byte buffer passed in.
            myInterface.SendCmd(ref bRecieveCommand, Concept, 2048, 10, WaitTimeForACommand);
            if (bRecieveCommand == 2000)
            {
                return 1;
            }
            else
            {
                return -2;
            }
        }
        public bool SSR_SetConceptInfo(string AllConcepts)
        {
            // An empty input splits into one empty concept, which passes both checks below.
            string[] Concepts = AllConcepts.Split(new char[] { '#' });
            if (Concepts != null)
            {
                // More than 20 concepts, or any concept longer than 50 characters,
                // is rejected with error 4 before sending.
                if (Concepts.Length > 20)
                {
                    m_LastError = 4;
                    return false;
                }
            }
            else
            {
                m_LastError = 4;
                return false;
            }
            for (int i = 0; i < Concepts.Length; i++)
            {
                // The 50 limit counts characters, not encoded bytes.
                if (Concepts[i].Length > 50)
                {
                    m_LastError = 4;
                    return false;
                }
            }
            m_LastError = Z_SSR_SetConceptInfo(Concepts);
            if (1 == m_LastError)
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// Applies the same limits as the string overload, and a null array is rejected with error
        /// 4.
        /// </summary>
        public bool SSR_SetConceptInfo(string[] Concepts)
        {
            if (Concepts != null)
            {
                if (Concepts.Length > 20)
                {
                    m_LastError = 4;
                    return false;
                }
            }
            else
            {
                m_LastError = 4;
                return false;
            }
            for (int i = 0; i < Concepts.Length; i++)
            {
                if (Concepts[i].Length > 50)
                {
                    m_LastError = 4;
                    return false;
                }
            }
            m_LastError = Z_SSR_SetConceptInfo(Concepts);
            if (1 == m_LastError)
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        private int Z_SSR_SetConceptInfo(String[] Concepts)
        {
            ushort bRecieveCommand = 3022;
            if (!Connected) return -1;
            string temps = "";
            for (int i = 0; i < Concepts.Length; i++)
            {
                // Any '#' inside a concept is removed so that '#' stays a separator only; for
                // example {"A#1","B"} becomes "A1#B" once the trailing '#' is removed below.
                temps = temps + Concepts[i].Replace("#", "") + "#";
            }
            temps = temps.Remove(temps.Length - 1, 1);
            // The buffer length is the encoded byte count, so multibyte concepts are sent whole.
            byte[] temp = new byte[System.Text.Encoding.Default.GetByteCount(temps)];
            Array.Copy(System.Text.Encoding.Default.GetBytes(temps), temp, temp.Length);
            myInterface.SendCmd(ref bRecieveCommand, temp, temp.Length, temp.Length, WaitTimeForACommand);
            if (bRecieveCommand == 2000)
            {
                return 1;
            }
            else
            {
                return -2;
            }
        }
        public bool SSR_GetUserBalance(string UserID, ref string Date, ref string UserBalance)
        {
            byte[] UserBalances = null;
             byte[] Dates = null;
            byte[] UserIDBuf = new byte[UserID.Length];
             // An ID that is empty or only whitespace is rejected with error 4 before any command
             // is sent.
             if (UserID.Trim() == string.Empty)
            {
                m_LastError = 4;
                return false;
            }
            Array.Copy(System.Text.Encoding.Default.GetBytes(UserID), UserIDBuf, UserID.Length);
            m_LastError = Z_SSR_GetUserBalance(UserIDBuf, ref Dates, ref UserBalances);
            // Date and UserBalance are filled only when the helper stored reply data, which it
            // does only on success.
            if (Dates != null)
            {
                Date = System.Text.Encoding.Default.GetString(Dates);
                if (Date.IndexOf("\0") != -1)
                {
                    Date = Date.Remove(Date.IndexOf("\0"));
                }
            }

            if (UserBalances != null)
            {
                byte[] temp = new byte[6];
                int index = 0;
                // Each work-code slot takes 10 bytes: a 4-byte value, then 6 bytes of which only
                // the first 4 are read as an integer. For 20 slots the output has
                // the form "value:count,value:count", and the trailing comma is dropped at the
                // end.
                for (int i = 0; i < 20; i++)
                {
                    // New text is appended to whatever UserBalance held on entry, so callers
                    // should pass an empty or null string to get only the device values. For
                    // example, a first slot holding 5 and 3 starts the text "5:3,".
                    Array.Copy(UserBalances, index, temp, 0, 4);
                    UserBalance = UserBalance + BitConverter.ToInt32(temp, 0).ToString() + ":";
                     index = index + 4;
                    Array.Copy(UserBalances, index, temp, 0, 6);
                    UserBalance = UserBalance + BitConverter.ToInt32(temp, 0).ToString() + ",";
                     index = index + 6;
                }
                if (UserBalance.IndexOf("\0") != -1)
                {
                    UserBalance = UserBalance.Remove(UserBalance.IndexOf("\0"));
                }
                // Drops the comma left after the last of the 20 pairs.
                UserBalance = UserBalance.Remove(UserBalance.Length - 1);
            }
            if (1 == m_LastError)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// The user ID goes at the start of a 1024-byte buffer that also receives the reply. On
        /// success the Date field comes from the USERBALANCE header, and bytes 44-1023 (980 bytes)
        /// are copied out as the slot data. The caller reads 200 of them: 20 slots of 10 bytes.
        /// </summary>
        private int Z_SSR_GetUserBalance(byte[] UserID, ref byte[] Date, ref byte[] UserBalance)
        {
            if (!Connected) return -1;
            ushort bRecieveCommand = 3034;
            USERBALANCE userbalance;
             byte[] temp = new byte[1024];
             Array.Copy(UserID, temp, UserID.Length);
            myInterface.SendCmd(ref bRecieveCommand, temp, 1024, 10, WaitTimeForACommand);
             if (bRecieveCommand == 2000)
            {
                userbalance = (USERBALANCE)RawDeserialize(temp, 0,
                    typeof(USERBALANCE));
                Date = userbalance.Date;
                UserBalance = new byte[1024];
                Array.Copy(temp, 44, UserBalance, 0, 980);
                return 1;
            }
            else
            {
                return -2;
            }
        }

        /// <summary>
        /// An ID that is empty or only whitespace is rejected with error 4; the date string is
        /// copied as bytes without being checked.
        /// </summary>
        public bool SSR_SetUserBalance(string UserID, string Date, string UserBalance)
        {
            byte[] UserIDBuf = new byte[UserID.Length];
            byte[] DateBuf = new byte[Date.Length];
            if (UserID.Trim() == string.Empty)
            {
                m_LastError = 4;
                return false;
            }
            Array.Copy(System.Text.Encoding.Default.GetBytes(UserID),
                UserIDBuf, UserID.Length);
            Array.Copy(System.Text.Encoding.Default.GetBytes(Date),
                DateBuf, Date.Length);
            m_LastError = Z_SSR_SetUserBalance(UserIDBuf, DateBuf, UserBalance);
            if (1 == m_LastError)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// UserID and Date are copied into the struct's PIN2 and Date arrays, so each must fit in
        /// those arrays or Array.Copy throws. The serialized header fills the start of a 240-byte
        /// buffer, and slots are written from offset 44. An empty UserBalance sends the header with
        /// all slots left at zero.
        /// </summary>
        private int Z_SSR_SetUserBalance(byte[] UserID, byte[] Date, string UserBalance)
        {
            if (!Connected) return -1;
            string[] UserBalances;
            ushort bRecieveCommand = 3033;
            USERBALANCE userbalance = new USERBALANCE();
            Array.Copy(UserID, userbalance.PIN2, UserID.Length);
            Array.Copy(Date, userbalance.Date, Date.Length);
             byte[] temp = RawSerialize(userbalance);
            byte[] Buffer = new byte[240];
            Array.Copy(temp, Buffer, Marshal.SizeOf(userbalance));
            int index = 44;
            if (UserBalance.Length != 0)
            {
                UserBalances = UserBalance.Split(',');
                // This loop always reads 20 entries, so a non-empty UserBalance
                // needs at least that many comma-separated "a:b" pairs. Fewer pairs throw
                // IndexOutOfRangeException, and non-numeric parts throw FormatException.
                for (int i = 0; i < 20; i++)
                {
                    // Only the first 4 bytes of the parsed long are written, then 2 bytes of the
                    // count, and index moves 6 so that 4 bytes stay zero. The last slot starts at
                    // 44+19*10=234 and its count ends at byte 239, filling the 240-byte buffer
                    // exactly.
                    long DTime = long.Parse(UserBalances[i].Split(':')[0]);
                    Array.Copy(BitConverter.GetBytes(DTime), 0, Buffer, index, 4);
                    index = index + 4;
                    int NWinCount = int.Parse(UserBalances[i].Split(':')[1]);
                    Array.Copy(BitConverter.GetBytes(NWinCount), 0, Buffer, index, 2);
                    index = index + 6;
                }
            }
            // Sends the 240 filled bytes, and like the other helpers treats only a 2000 reply as
            // success.
            myInterface.SendCmd(ref bRecieveCommand, Buffer, 1024, 240, WaitTimeForACommand);
            if (bRecieveCommand == 2000)
            {
                return 1;
            }
            else
            {
                return -2;
            }
        }
        /// <summary>
        /// An ID that is empty or only whitespace is rejected with error 4 before the delete
        /// command is sent.
        /// </summary>
        public bool SSR_DeleteUserBalance(string UserID)
        {
            byte[] UserIDBuf = new byte[UserID.Length];
            if (UserID.Trim() == string.Empty)
            {
                m_LastError = 4;
                return false;
            }
            Array.Copy(System.Text.Encoding.Default.GetBytes(UserID), UserIDBuf, UserID.Length);
            m_LastError = Z_SSR_DeleteUserBalance(UserIDBuf);
            if (1 == m_LastError)
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        private int Z_SSR_DeleteUserBalance(byte[] UserID)
        {
            if (!Connected) return -1;
            ushort bRecieveCommand = 3035;
            // Only the ID bytes are sent, with no header around them.
            myInterface.SendCmd(ref bRecieveCommand, UserID, 1024, UserID.Length, WaitTimeForACommand);
            if (bRecieveCommand == 2000)
            {
                return 1;
            }
            else
            {
                return -2;
            }
        }
        /// <summary>
        /// Allocates the shared Buffer at MAXSIZE when it is missing or has zero length, and reads
        /// the reply into it in pieces under command 2017. On failure the shared sizes and offsets
        /// are left untouched.
        /// </summary>
        private int Z_ReadLargeTmp()
        {
            ushort bRecieveCommand = 2017;
            int tmpSize = 0;
            int readCount = 0;
            if (!Connected) return -1;
            if (BufferLen == 0 || Buffer == null)
            {
                BufferLen = MAXSIZE;
                Buffer = new byte[BufferLen];
            }
            tmpSize = myInterface.READDATA_PICE_BY_PICE(ref bRecieveCommand, Buffer, 0, Buffer, BufferLen, true, 50000000, ref readCount);
            if (bRecieveCommand != 2000)
            {
                return -2;
            }
            // Zeroes the attendance-log, operation-log and user-data sizes and offsets so that
            // only template data counts as loaded. The size returned by the read becomes TmpSize,
            // and the template cursor is reset to TmpBuffer.
            OLogSize = 0;
            UDataBuffer = 0;
            cUDataBuffer = 0;
            OLogBuffer = 0;
            cOLogBuffer = 0;
            cALogBuffer = 0;
            ALogBuffer = 0;
            ALogSize = 0;
            UDataSize = 0;
            TmpSize = tmpSize;
            cTmpBuffer = TmpBuffer;
            return 1;
        }
    }
}
