/*
 * Exposes a terminal's card number, connection timeout, user work codes and short messages, and
 * turns each operation into a command sent through myInterface. The Z_ methods build a request and
 * send it with SendCmd, or with ZEMBPRO_READDATA for the bulk read. Most of them count reply code
 * 2000 as success, and all of them record the outcome in m_LastError, with 1 for success. The
 * unprefixed methods forward to them. Work codes are read once into a cached buffer, then walked
 * one record per call, with UserWorkCodeSize as the shared read offset. The clear and end-of-walk
 * paths drop the cache so the next walk reloads it.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// The getter also overwrites CardID as a side effect. Only the first four bytes of
        /// m_CardNumber are read, in the machine's byte order, so m_CardNumber must hold at least
        /// four bytes.
        /// </summary>
        public int CardNumber
        {
            get
            {
                byte[] bytes = new byte[8];
                Array.Copy(this.m_CardNumber, 0, bytes, 0, 4);
                this.CardID = BitConverter.ToInt32(bytes, 0);
                return this.CardID;
            }
            set
            {
                this.CardID = value;
                // The setter writes only the first four bytes of m_CardNumber and leaves any later
                // bytes as they were.
                Array.Copy(BitConverter.GetBytes(this.CardID), 0, this.m_CardNumber, 0, 4);
            }
        }
        public int ConnectionTimeOutMS
        {
            get
            {
                return this.ConnTimeOutMS;
            }
            // Stored values are clamped to the range 100 to 20000: 50 becomes 100, 25000 becomes
            // 20000, and 5000 is kept.
            set
            {
                this.ConnTimeOutMS = value;
                if (this.ConnTimeOutMS <= 100)
                {
                    this.ConnTimeOutMS = 100;
                }
                if (this.ConnTimeOutMS >= 20000)
                {
                    this.ConnTimeOutMS = 20000;
                }
            }
        }
        /// <summary>
        /// Sends command 14 with no payload. Unlike the other methods here, being disconnected sets
        /// m_LastError to 0 rather than -1.
        /// </summary>
        public bool Z_ClearData()
        {
            if (!this.Connected)
            {
                this.m_LastError = 0;
                return false;
            }
            ushort command = 14;
            // The wait is 3000 ms longer than for ordinary commands: with WaitTimeForACommand at
            // 2000, the call waits up to 5000 ms.
            this.myInterface.SendCmd(ref command, null, 0, 0, 3000 + this.WaitTimeForACommand);
            if (command != 2000)
            {
                this.m_LastError = -2;
                return false;
            }
            this.m_LastError = 1;
            return true;
        }
        public bool ClearKeeperData()
        {
            if (!this.Z_ClearData())
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Downloads the whole work-code table into UserWCBuffer, then splits it into a length
        /// field and the record bytes that Z_GetAllUserWorkCode walks.
        /// </summary>
        public bool Z_ReadAllUserWorkCode()
        {
            int received = 0;
            ushort command = 88;
            if (!this.Connected)
            {
                this.m_LastError = -1;
                return false;
            }
            // A buffer is allocated only when none is cached: 6 * 1024 * 1024 = 6291456 bytes. An
            // existing buffer is reused with its current UserWCLen.
            if (this.UserWCLen == 0 || this.UserWCBuffer == null)
            {
                this.UserWCLen = 6 * 1024 * 1024;
                this.UserWCBuffer = new byte[this.UserWCLen];
            }
            // The data arrives in blocks of BlockSize, and the wait is scaled by
            // WaitTimeFor1KData. The returned byte count is used only to tell an empty table apart
            // from a failure.
            received = this.myInterface.ZEMBPRO_READDATA(ref command, this.UserWCBuffer, this.UserWCLen, 0, this.BlockSize, this.WaitTimeFor1KData);
            if (command != 2000)
            {
                // Reply 2001 with zero bytes received is an empty table, so m_LastError is set to
                // 0 rather than the -2 used for other failed replies.
                if (command == 2001 && received == 0)
                {
                    this.m_LastError = 0;
                    return false;
                }
                this.m_LastError = -2;
                return false;
            }
            // The first four bytes give UserRWCLen, the end offset for the walk. The copy that
            // follows takes the rest of the allocated buffer, not just the received bytes, so
            // record offsets in UserRWCBuffer start at 0.
            this.UserRWCLen = BitConverter.ToInt32(this.UserWCBuffer, 0);
            this.UserRWCBuffer = new byte[this.UserWCLen - 4];
            Array.Copy(this.UserWCBuffer, 4, this.UserRWCBuffer, 0, this.UserWCLen - 4);
            this.m_LastError = 1;
            return true;
        }
        /// <summary>
        /// Returns one record per call and advances UserWorkCodeSize. It returns false with
        /// m_LastError 0 once the table is exhausted, so callers loop until false.
        /// </summary>
        public bool Z_GetAllUserWorkCode(ref int UserNo, ref int WorkCode)
        {
            if (!this.Connected)
            {
                this.m_LastError = -1;
                return false;
            }
            bool loaded = false;
            // The table is downloaded only on the first call of a walk. If the download fails, the
            // cached buffers and lengths are reset so that a later call tries again.
            if (this.UserWCLen == 0 || this.UserWCBuffer == null)
            {
                loaded = this.Z_ReadAllUserWorkCode();
                if (!loaded)
                {
                    this.UserWCBuffer = null;
                    this.UserRWCBuffer = null;
                    this.UserRWCLen = 0;
                    this.UserWCLen = 0;
                    return loaded;
                }
            }
            BitConverter.ToInt32(this.UserRWCBuffer, 0);
            BitConverter.ToInt32(this.UserWCBuffer, 0);
            // Reaching UserRWCLen ends the walk. Clearing the cache and the offset makes the next
            // call start a fresh download. For example, if records are 8 bytes and UserRWCLen is
            // 24, calls return the records at offsets 0, 8 and 16, and the fourth call returns
            // false.
            if (this.UserWorkCodeSize >= this.UserRWCLen)
            {
                this.UserWCBuffer = null;
                this.UserRWCBuffer = null;
                this.UserRWCLen = 0;
                this.UserWCLen = 0;
                this.UserWorkCodeSize = 0;
                this.m_LastError = 0;
                return false;
            }
            TUserWorkCode tUserWorkCode = new TUserWorkCode();
            // The record is deserialized at the current offset, and the offset then moves forward
            // by the marshalled size of TUserWorkCode.
            tUserWorkCode = (TUserWorkCode)RawDeserialize(this.UserRWCBuffer, this.UserWorkCodeSize, typeof(TUserWorkCode));
            this.UserWorkCodeSize += Marshal.SizeOf(tUserWorkCode);
            // Pin and WorkCode are unsigned in the record and are cast to int for the caller.
            UserNo = (int)tUserWorkCode.Pin;
            WorkCode = (int)tUserWorkCode.WorkCode;
            this.m_LastError = 1;
            return true;
        }
        public bool GetAllUserWorkCode(ref int UserNo, ref int WorkCode)
        {
            if (!this.Z_GetAllUserWorkCode(ref UserNo, ref WorkCode))
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Sends command 85 with one serialized TUserWorkCode record. The cached table is not
        /// touched, so a walk already in progress keeps returning the earlier snapshot.
        /// </summary>
        public bool Z_SetUserWorkCode(int Pin, int WorkCode)
        {
            if (!this.Connected)
            {
                this.m_LastError = 0;
                return false;
            }
            ushort command = 85;
            TUserWorkCode tUserWorkCode = new TUserWorkCode();
            tUserWorkCode.Pin = (uint)Pin;
            tUserWorkCode.WorkCode = (uint)WorkCode;
            // The serialized bytes are copied into an array of exactly the marshalled size, which
            // is also passed twice as the sizes to SendCmd.
            byte[] array = new byte[Marshal.SizeOf(tUserWorkCode)];
            Array.Copy(RawSerialize(tUserWorkCode), array, Marshal.SizeOf(tUserWorkCode));
            this.myInterface.SendCmd(ref command, array, Marshal.SizeOf(tUserWorkCode), Marshal.SizeOf(tUserWorkCode), this.WaitTimeForACommand);
            if (command != 2000)
            {
                this.m_LastError = -2;
                return false;
            }
            this.m_LastError = 1;
            return true;
        }
        public bool SetUserWorkCode(int UserID, int WorkCode)
        {
            if (!this.Z_SetUserWorkCode(UserID, WorkCode))
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Sends command 86 with the same record layout as Z_SetUserWorkCode. As with setting, any
        /// cached table stays as it was.
        /// </summary>
        public bool Z_DeleteUserWorkCode(int Pin, int WorkCode)
        {
            if (!this.Connected)
            {
                this.m_LastError = -1;
                return false;
            }
            ushort command = 86;
            TUserWorkCode tUserWorkCode = new TUserWorkCode();
            tUserWorkCode.Pin = (uint)Pin;
            tUserWorkCode.WorkCode = (uint)WorkCode;
            byte[] array = new byte[Marshal.SizeOf(tUserWorkCode)];
            Array.Copy(RawSerialize(tUserWorkCode), array, Marshal.SizeOf(tUserWorkCode));
            this.myInterface.SendCmd(ref command, array, Marshal.SizeOf(tUserWorkCode), Marshal.SizeOf(tUserWorkCode), this.WaitTimeForACommand);
            if (command != 2000)
            {
                this.m_LastError = -2;
                return false;
            }
            this.m_LastError = 1;
            return true;
        }
        public bool DeleteUserWorkCode(int UserID, int WorkCode)
        {
            if (!this.Z_DeleteUserWorkCode(UserID, WorkCode))
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Uses the same command 14 as Z_ClearData, but adds a one-byte payload.
        /// </summary>
        public bool Z_ClearUserWorkCode()
        {
            if (!this.Connected)
            {
                this.m_LastError = -1;
                return false;
            }
            ushort command = 14;
            byte[] bytes = BitConverter.GetBytes(FCT_USERWORKCODE);
            // Only the first byte of FCT_USERWORKCODE's machine-order bytes is sent, which is its
            // low-order byte on a little-endian machine.
            this.myInterface.SendCmd(ref command, bytes, 1, 1, 3000 + this.WaitTimeForACommand);
            if (command != 2000)
            {
                this.m_LastError = -2;
                return false;
            }
            // The cached table no longer matches the terminal after a clear, so it is dropped
            // here, and the next walk starts at its first record.
            this.UserWCBuffer = null;
            this.UserRWCBuffer = null;
            this.UserRWCLen = 0;
            this.UserWCLen = 0;
            this.UserWorkCodeSize = 0;
            this.m_LastError = 1;
            return true;
        }
        public bool ClearUserWorkCode()
        {
            if (this.Z_ClearUserWorkCode())
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Wraps Z_GetSMS and turns its numeric time parts and raw content into strings for the
        /// caller.
        /// </summary>
        public bool GetSMS(int dwMachineNumber, int ID, ref int Tag, ref int ValidMinutes, ref string StartTime, ref string Content)
        {
            int tag = 0;
            int validMinutes = 0;
            int year = 0;
            int month = 0;
            int day = 0;
            int hour = 0;
            int minute = 0;
            int second = 0;
            // The buffer is sized for the newer format. The older format copies
            // MAX_SMS_CONTENT_SIZE bytes into it, so that constant must not exceed
            // MAX_SMSNEW_CONTENT_SIZE.
            byte[] content = new byte[MAX_SMSNEW_CONTENT_SIZE];
            if (!this.Connected)
            {
                this.m_LastError = -1;
                return false;
            }
            if (this.Z_GetSMS(ID, ref tag, ref validMinutes, ref year, ref month, ref day, ref hour, ref minute, ref second, content))
            {
                Tag = tag;
                ValidMinutes = validMinutes;
                // Each part is zero-padded, to four digits for the year and two for the rest. For
                // example, month 3 and minute 7 appear as "03" and "07".
                StartTime = year.ToString("D4") + "-" + month.ToString("D2") + "-" + day.ToString("D2") + " " + hour.ToString("D2") + ":" + minute.ToString("D2") + ":" + second.ToString("D2");
                // The whole buffer is decoded with the system's default code page, so any unused
                // zero bytes at its end appear in Content as NUL characters.
                Content = Encoding.Default.GetString(content);
                this.m_LastError = 1;
                return true;
            }
            // Any failure becomes -2 here, replacing the -1 that Z_GetSMS may have set.
            this.m_LastError = -2;
            return false;
        }
        /// <summary>
        /// NewSmsFormat selects between the TSmsNew and TSms layouts. Both branches follow the same
        /// steps: send the 2-byte ID, read the reply into the same array, and unpack it.
        /// </summary>
        public bool Z_GetSMS(int ID, ref int Tag, ref int ValidMinutes, ref int Year, ref int Month, ref int Day, ref int Hour, ref int Minute, ref int Second, byte[] Content)
        {
            ushort command = CMD_SMS_RRQ;
            ushort id = 0;
            if (this.NewSmsFormat != 0)
            {
                id = (ushort)ID;
                TSmsNew tSmsNew = new TSmsNew();
                // The array holds the record plus two bytes. Its first two bytes carry the ID out,
                // and the deserialization from offset 0 below reads the reply from this same
                // array.
                byte[] array = new byte[Marshal.SizeOf(tSmsNew) + 2];
                if (!this.Connected)
                {
                    this.m_LastError = -1;
                    return false;
                }
                Array.Copy(BitConverter.GetBytes(id), 0, array, 0, 2);
                this.myInterface.SendCmd(ref command, array, Marshal.SizeOf(tSmsNew) + 2, 2, this.WaitTimeForACommand);
                if (command != 2000)
                {
                    this.m_LastError = -2;
                    return false;
                }
                tSmsNew = (TSmsNew)RawDeserialize(array, 0, typeof(TSmsNew));
                Tag = tSmsNew.Tag;
                ValidMinutes = tSmsNew.ValidMinutes;
                DateTime dateTime = default(DateTime);
                // DecodeTime unpacks the record's StartTime into a DateTime, which is then split
                // into the six ref outputs.
                dateTime = this.DecodeTime(tSmsNew.StartTime, dateTime);
                Year = dateTime.Year;
                Month = dateTime.Month;
                Day = dateTime.Day;
                Hour = dateTime.Hour;
                Minute = dateTime.Minute;
                Second = dateTime.Second;
                // Content must hold at least MAX_SMSNEW_CONTENT_SIZE bytes, or Array.Copy throws.
                Array.Copy(tSmsNew.Content, Content, MAX_SMSNEW_CONTENT_SIZE);
            }
            else
            {
                id = (ushort)ID;
                TSms tSms = new TSms();
                byte[] array = new byte[Marshal.SizeOf(tSms) + 2];
                if (!this.Connected)
                {
                    this.m_LastError = -1;
                    return false;
                }
                Array.Copy(BitConverter.GetBytes(id), 0, array, 0, 2);
                this.myInterface.SendCmd(ref command, array, Marshal.SizeOf(tSms) + 2, 2, this.WaitTimeForACommand);
                if (command != 2000)
                {
                    // In the older format, a failed reply sets m_LastError to -1, not -2.
                    this.m_LastError = -1;
                    return false;
                }
                tSms = (TSms)RawDeserialize(array, 0, typeof(TSms));
                Tag = tSms.Tag;
                ValidMinutes = tSms.ValidMinutes;
                DateTime dateTime = default(DateTime);
                dateTime = this.DecodeTime(tSms.StartTime, dateTime);
                Year = dateTime.Year;
                Month = dateTime.Month;
                Day = dateTime.Day;
                Hour = dateTime.Hour;
                Minute = dateTime.Minute;
                Second = dateTime.Second;
                Array.Copy(tSms.Content, Content, MAX_SMS_CONTENT_SIZE);
            }
            this.m_LastError = 1;
            return true;
        }
        /// <summary>
        /// Convert.ToDateTime parses StartTime using the current culture and throws a
        /// FormatException when it cannot parse it. The machine number is only stored.
        /// </summary>
        public bool SetSMS(int dwMachineNumber, int ID, int Tag, int ValidMinutes, string StartTime, string Content)
        {
            this.m_MachineNumber = dwMachineNumber;
            DateTime dateTime = Convert.ToDateTime(StartTime);
            if (!this.Z_SetSMS(ID, Tag, ValidMinutes, dateTime.Year, dateTime.Month, dateTime.Day, dateTime.Hour, dateTime.Minute, dateTime.Second, Content))
            {
                return false;
            }
            this.m_LastError = 1;
            return true;
        }
        /// <summary>
        /// Success is judged by SendCmd returning a positive value, not by reply code 2000 as in
        /// the other commands.
        /// </summary>
        public bool Z_SetSMS(int ID, int Tag, int ValidMinutes, int Year, int Month, int Day, int Hour, int Minute, int Second, string Content)
        {
            ushort command = CMD_SMS_WRQ;
            if (!this.Connected)
            {
                this.m_LastError = -1;
                return false;
            }
            int sent;
            if (this.NewSmsFormat != 0)
            {
                TSmsNew tSmsNew = new TSmsNew();
                // The casts drop high bits. Tag keeps its low 8 bits, and ValidMinutes 70000
                // becomes 70000 − 65536 = 4464.
                tSmsNew.ID = (ushort)ID;
                tSmsNew.Tag = (byte)Tag;
                tSmsNew.ValidMinutes = (ushort)ValidMinutes;
                // Invalid components, such as month 13, make the DateTime constructor throw
                // ArgumentOutOfRangeException before anything is sent.
                DateTime dateTime = new DateTime(Year, Month, Day, Hour, Minute, Second);
                tSmsNew.StartTime = this.EncodeTime(dateTime);
                byte[] bytes = Encoding.Default.GetBytes(Content);
                byte[] content = tSmsNew.Content;
                // The encoded text is cut to the length of the record's Content array. Longer
                // messages are silently truncated, and a multi-byte character can be split at the
                // boundary.
                Array.Copy(bytes, content, Math.Min(bytes.Length, content.Length));
                byte[] array = new byte[Marshal.SizeOf(tSmsNew)];
                Array.Copy(RawSerialize(tSmsNew), array, Marshal.SizeOf(tSmsNew));
                sent = this.myInterface.SendCmd(ref command, array, Marshal.SizeOf(tSmsNew), Marshal.SizeOf(tSmsNew), this.WaitTimeForACommand);
            }
            else
            {
                TSms tSms = new TSms();
                tSms.ID = (ushort)ID;
                tSms.Tag = (byte)Tag;
                tSms.ValidMinutes = (ushort)ValidMinutes;
                DateTime dateTime = new DateTime(Year, Month, Day, Hour, Minute, Second);
                tSms.StartTime = this.EncodeTime(dateTime);
                byte[] bytes = Encoding.Default.GetBytes(Content);
                Array.Copy(bytes, tSms.Content, Math.Min(bytes.Length, tSms.Content.Length));
                byte[] array = new byte[Marshal.SizeOf(tSms)];
                Array.Copy(RawSerialize(tSms), array, Marshal.SizeOf(tSms));
                sent = this.myInterface.SendCmd(ref command, array, Marshal.SizeOf(tSms), Marshal.SizeOf(tSms), this.WaitTimeForACommand);
            }
            if (sent > 0)
            {
                this.m_LastError = 1;
                return true;
            }
            this.m_LastError = -2;
            return false;
        }
        /// <summary>
        /// Every failure is reported as -2, including the not-found case where Z_DeleteSMS set 0.
        /// </summary>
        public bool DeleteSMS(int dwMachineNumber, int ID)
        {
            this.m_MachineNumber = dwMachineNumber;
            if (!this.Z_DeleteSMS(ID))
            {
                this.m_LastError = -2;
                return false;
            }
            this.m_LastError = 1;
            return true;
        }
        public bool Z_DeleteSMS(int ID)
        {
            ushort command = CMD_DELETE_SMS;
            ushort id = 0;
            byte[] array = new byte[8];
            if (!this.Connected)
            {
                this.m_LastError = -1;
                return false;
            }
            id = (ushort)ID;
            array = BitConverter.GetBytes(id);
            // Only the two bytes of the ID are sent. The earlier 8-byte array is replaced by
            // BitConverter's 2-byte result.
            int result = this.myInterface.SendCmd(ref command, array, 0, 2, this.WaitTimeForACommand);
            // Reply 2001, or SendCmd returning 2, is handled apart from other failures and leaves
            // m_LastError at 0.
            if (command == 2001 || result == 2)
            {
                this.m_LastError = 0;
                return false;
            }
            if (command != 2000)
            {
                this.m_LastError = -2;
                return false;
            }
            this.m_LastError = 1;
            return true;
        }
        /// <summary>
        /// The enroll number goes into the first argument of Z_SetUData when m_PINWidth is 5 or
        /// less, and into the second otherwise, with the other argument left at 0. On failure,
        /// m_LastError is set to 0 regardless of the cause.
        /// </summary>
        public bool SetUserSMS(int dwMachineNumber, int dwEnrollNumber, int SMSID)
        {
            int pin = 0;
            int pin2 = 0;
            if (this.m_PINWidth <= 5)
            {
                pin = dwEnrollNumber;
            }
            else
            {
                pin2 = dwEnrollNumber;
            }
            if (!this.Z_SetUData(pin, pin2, SMSID))
            {
                this.m_LastError = 0;
                return false;
            }
            this.m_LastError = 1;
            return true;
        }
    }
}
