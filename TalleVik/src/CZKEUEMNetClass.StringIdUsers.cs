/*
 * Reads, writes, enables and deletes users that are identified by string enroll numbers, reads
 * attendance log records, and reads or deletes per-finger templates over a device connection.
 * Public methods encode each string with Encoding.Default into a fixed 24-byte buffer, call a
 * private Z-prefixed worker, and decode results back into strings cut at the first NUL. The
 * workers share cached state: UserBuffer and UserSize with the cursor cUserBuffer for users, and
 * Buffer and ALogSize with cALogBuffer for logs. m_LastError holds each worker's code: 1 for
 * success, 0 for no record, -1 when not connected and -2 for a failed read or reply. m_ValueSet,
 * m_CardNumber, m_Group and m_TZs carry card, group and time-zone values between a read and a
 * later write.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// Looks up a single user by enroll number rather than walking the table. On success it
        /// also leaves the card, group and time zones in m_CardNumber, m_Group and m_TZs, and the
        /// internal PIN in m_SSRPin.
        /// </summary>
        public bool SSR_GetUserInfo(int dwMachineNumber, string dwEnrollNumber, ref string Name, ref string Password, ref int Privilege, ref bool Enabled)
        {
            int iPin = 0;
            int iEnabled = 0;
            byte[] sName = new byte[24];
            byte[] sPasswd = new byte[20];
            byte[] cEnrollNumber = new byte[24];

            // The enroll number must fit in the 24-byte buffer, or Array.Copy throws. The bytes
            // after it stay zero, which ends the string for the device.
            Array.Copy(Encoding.Default.GetBytes(dwEnrollNumber), cEnrollNumber, dwEnrollNumber.Length);
            m_ValueSet = false;
            m_LastError = SSR_Z_QueryUserInfo(cEnrollNumber, sName, ref Privilege, ref iEnabled, sPasswd, m_CardNumber, ref m_Group, m_TZs, ref iPin);
            if (1 == m_LastError)
            {
                // The 24-byte name buffer is decoded whole, so everything from the first NUL
                // onward is dropped.
                Name = Encoding.Default.GetString(sName);
                if (Name.IndexOf('\0') != -1)
                {
                    Name = Name.Remove(Name.IndexOf('\0'));
                }
                Password = Encoding.Default.GetString(sPasswd);
                if (Password.IndexOf('\0') != -1)
                {
                    Password = Password.Remove(Password.IndexOf('\0'));
                }
                // Only the value 1 counts as enabled. Any other value the query returns reads as
                // disabled.
                Enabled = iEnabled == 1 ? true : false;
                m_SSRPin = iPin;
                // In this document m_ValueSet is only ever cleared, so reading a user does not arm
                // the card, group and time-zone values for the next SSR_SetUserInfo.
                m_ValueSet = false;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Acts as an iterator over the cached user table. Each call deserializes the record at
        /// cUserBuffer, moves the cursor past it, and returns false with m_LastError 0 once the
        /// cursor reaches UserSize. A table that is empty or not loaded is read first through
        /// Z_ReadUserInfo.
        /// </summary>
        private bool SSR_Z_GetUserInfo(ref int dwPIN, byte[] sEnrollNumber, byte[] sName, ref int iPrivilege, ref int dwEnabled, byte[] sPwd, byte[] sCard, ref int iGroup, int[] iAuthorize)
        {
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }

            if (UserSize == 0 || UserBuffer == null)
            {
                if (!Z_ReadUserInfo())
                {
                    m_LastError = -2;
                    return false;
                }
            }
            // A read that succeeds but yields no users ends the iteration with code 0 rather than
            // -2.
            if (UserSize == 0 || UserBuffer == null)
            {
                m_LastError = 0;
                return false;
            }

            if (cUserBuffer < UserSize)
            {
                SSR_TUser tssr_user = new SSR_TUser();

                tssr_user = (SSR_TUser)RawDeserialize(UserBuffer, cUserBuffer, typeof(SSR_TUser));
                // The cursor moves by the marshalled record size, so the next call starts at the
                // following record.
                cUserBuffer += Marshal.SizeOf(tssr_user);

                dwPIN = tssr_user.PIN;
                if (sEnrollNumber != null)
                {
                    // At most m_PINWidth bytes of the stored number are copied, and byte 23 is
                    // then forced to 0 so the result always ends within the buffer.
                    Array.Copy(tssr_user.PIN2, sEnrollNumber, PinCopyLength(tssr_user.PIN2, sEnrollNumber));
                    sEnrollNumber[23] = 0;
                }

                if (sName != null)
                {
                    Array.Copy(tssr_user.Name, sName, 24);
                    sName[23] = 0;
                }

				// The stored privilege byte keeps the role in bits 1 and up and the disabled flag
				// in bit 0. For example, 14 shifts to 7 and maps to 3, 6 maps to 2, 2 maps to 1
				// and 0 maps to 0. Any other role value leaves iPrivilege as the caller passed it.
				if (tssr_user.Privillege >> 1 == 7)
					iPrivilege = 3;
				else if (tssr_user.Privillege >> 1 == 3)
					iPrivilege = 2;
				else if (tssr_user.Privillege >> 1 == 1)
					iPrivilege = 1;
				else if (tssr_user.Privillege >> 1 == 0)
					iPrivilege = 0;

                // The stored bit is a disabled flag, so it is inverted here: bit 0 clear gives
                // dwEnabled 1.
                dwEnabled = (tssr_user.Privillege & 1) == 0 ? 1 : 0;
                if (sPwd != null)
                {
                    // Only the first 8 password bytes are kept, so the caller's buffer needs at
                    // least 9 bytes to hold the terminator that follows.
                    Array.Copy(tssr_user.Password, sPwd, 8);
                }
                sPwd[8] = 0;

                if (sCard != null)
                {
                    Array.Copy(tssr_user.Card, sCard, tssr_user.Card.Length);
                }
                // The four stored time-zone numbers go into iAuthorize, so the array needs at
                // least four slots.
                iGroup = tssr_user.Group;
                iAuthorize[0] = tssr_user.TimeZones[0];
                iAuthorize[1] = tssr_user.TimeZones[1];
                iAuthorize[2] = tssr_user.TimeZones[2];
                iAuthorize[3] = tssr_user.TimeZones[3];

                m_LastError = 1;
                return true;
            }
            m_LastError = 0;
            return false;
        }

        /// <summary>
        /// Each successful call returns the next user in the cached table. Calling it repeatedly
        /// until it returns false lists every user.
        /// </summary>
        public bool SSR_GetAllUserInfo(int dwMachineNumber, ref string dwEnrollNumber, ref string Name, ref string Password, ref int Privilege, ref bool Enabled)
        {

            int iEnabled = 0;
            int iPin = 0;
            byte[] sName = new byte[24];
            byte[] sPasswd = new byte[20];
            byte[] cEnrollNumber = new byte[24];

            // The card, group and time zones for this user land in m_CardNumber, m_Group and
            // m_TZs.
            if (!SSR_Z_GetUserInfo(ref iPin, cEnrollNumber, sName, ref Privilege, ref iEnabled, sPasswd, m_CardNumber, ref m_Group, m_TZs))
            {
                return false;
            }

            m_ValueSet = false;

            dwEnrollNumber = Encoding.Default.GetString(cEnrollNumber);
            if (dwEnrollNumber.IndexOf('\0') != -1)
            {
                dwEnrollNumber = dwEnrollNumber.Remove(dwEnrollNumber.IndexOf('\0'));
            }
            // After cutting at the first NUL, the literal sequence shown is also removed from the
            // text if it appears.
            dwEnrollNumber = dwEnrollNumber.Replace("\0", "").Replace("ÿÿÿE¥Pw", "");

            Name = Encoding.Default.GetString(sName);
            if (Name.IndexOf('\0') != -1)
            {
                Name = Name.Remove(Name.IndexOf('\0'));
            }
            Name = Name.Replace("\0", "").Replace("ÿÿÿE¥çv", "");

            Password = Encoding.Default.GetString(sPasswd);
            if (Password.IndexOf('\0') != -1)
            {
                Password = Password.Remove(Password.IndexOf('\0'));
            }
            Password = Password.Replace("\0", "").Replace("ÿÿÿE¥Pw", "");

            // The internal PIN of the record just read is kept in m_SSRPin.
            Enabled = (iEnabled == 1 ? true : false);
            m_SSRPin = iPin;
            m_ValueSet = false;
            return true;
        }

        /// <summary>
        /// Returns the lowest internal ID from 1 to 65534 not already taken, and marks it so the
        /// next call returns a different one. Without a connection it returns 0 and sets
        /// m_LastError to -1. If the user table cannot be loaded it returns 1.
        /// </summary>
        public int SSR_QueryFreeUserID(byte[] PIN2)
        {
            if (!Connected)
            {
                m_LastError = -1;
                return 0;
            }
            if (UserBuffer == null && !Z_ReadUserInfo())
            {
                return 1;
            }
            // With no users cached, the ID comes from a running counter instead: if InnerID is 5,
            // the call returns 6.
            if (UserSize == 0)
            {
                InnerID = InnerID + 1;
                return InnerID;
            }

            // The 65536-entry table is indexed by the 16-bit ID. It and userBufferPos persist
            // between calls, and scanning starts 4 bytes into UserBuffer, where the records begin.
            if (UserIDs == null)
            {
                UserIDs = new byte[65536];
                userBufferPos = 4;
            }
            int i;
            // The loop reads the first two bytes of each record, its internal PIN, and marks that
            // ID as used. Because userBufferPos is not reset, records scanned on an earlier call
            // are not scanned again.
            for (i = 0; i < UserSize / Marshal.SizeOf(tssr_user); i = i + 1)
            {
                if (userBufferPos < 0 || userBufferPos + sizeof(UInt16) > UserBuffer.Length)
                {
                    break;
                }
                UserIDs[BitConverter.ToUInt16(UserBuffer, userBufferPos)] = 1;

                userBufferPos = userBufferPos + Marshal.SizeOf(tssr_user);
            }
            // If every ID from 1 to 64534 is marked, the loop ends with i at 65535, and that value
            // is returned.
            for (i = 1; i < 65535; i = i + 1)
            {
                if (UserIDs[i] == 0)
                {
                    UserIDs[i] = 1;
                    break;
                }
            }

            InnerID = i;
            return i;
        }

        /// <summary>
        /// Builds one user record and sends it with command 8. Existing users are found by enroll
        /// number and keep their internal PIN; new ones get a fresh ID from SSR_QueryFreeUserID.
        /// Returns -1 without a connection, -2 for any reply other than 2000, and 1 on success.
        /// </summary>
        private int SSR_Z_SetUserInfo(byte[] sEnrollNumber, byte[] sName, int iPrivilege, int dwEnabled, byte[] sPwd, byte[] sCard, int iGroup, int[] iAuthorize)
        {
            UInt16 usCmdCode = 8;
            SSR_TUser tssr_user = new SSR_TUser();

            if (!Connected)
            {
                return -1;
            }
            // Loads the user table when nothing is cached, so the search below can see users
            // already on the device.
            if (UserBuffer == null || UserBufferLen == 0 || (UserSize == 0 && tssr_user.PIN == 0))
            {
                Z_ReadUserInfo();
            }

            // A null result means the number is new. A new internal ID is then taken, which also
            // marks that ID as used in the free-ID table.
            SSR_TUser tTemp = SSR_SearchPIN2(UserBuffer, UserSize, sEnrollNumber);
            if (tTemp == null)
            {
                tssr_user.PIN = ((UInt16)SSR_QueryFreeUserID(sEnrollNumber));
            }

            // The whole sEnrollNumber array is copied, so it must not be longer than the record's
            // PIN2 field.
            Array.Copy(sEnrollNumber, tssr_user.PIN2, sEnrollNumber.Length);
            if (tTemp != null)
            {
                tssr_user.PIN = tTemp.PIN;
            }

            if (sName != null)
            {
                Array.Copy(sName, tssr_user.Name, 24);
            }

            if (sPwd != null)
            {
                Array.Copy(sPwd, tssr_user.Password, 8);
            }

            // Turns the caller's role 0 to 3 into the stored form with bit 0 left free. For
            // example, 1 becomes 2, 2 becomes 6 and 3 becomes 14, the reverse of the mapping in
            // SSR_Z_GetUserInfo. Other values pass through unchanged.
            if (iPrivilege == 2)
            {
                iPrivilege = 6;
            }
            else if (iPrivilege == 1)
            {
                iPrivilege = 2;
            }
            else if (iPrivilege == 3)
            {
                iPrivilege = 14;
            }

            // Bit 0 is set when the user is disabled. For example, role 3 enabled gives 14 | 0 =
            // 14, and role 1 disabled gives 2 | 1 = 3, which reads back as role 1, disabled.
            tssr_user.Privillege = ((byte)(iPrivilege | ((dwEnabled == 0 ? 1 : 0))));
            // Only the low four bits of the group are kept, so 17 is stored as 1.
            tssr_user.Group = ((byte)(iGroup & 15));

            if (iAuthorize != null)
            {
                tssr_user.TimeZones[0] = ((UInt16)iAuthorize[0]);
                tssr_user.TimeZones[1] = ((UInt16)iAuthorize[1]);
                tssr_user.TimeZones[2] = ((UInt16)iAuthorize[2]);
                tssr_user.TimeZones[3] = ((UInt16)iAuthorize[3]);
            }

            if (sCard != null)
            {
                Array.Copy(sCard, tssr_user.Card, tssr_user.Card.Length);
            }

            // The record is serialized to exactly its marshalled size, and that size is passed to
            // SendCmd.
            byte[] DataBuffer = new byte[Marshal.SizeOf(tssr_user)];
            Array.Copy(RawSerialize(tssr_user), DataBuffer, Marshal.SizeOf(tssr_user));
            myInterface.SendCmd(ref usCmdCode, DataBuffer, Marshal.SizeOf(tssr_user), Marshal.SizeOf(tssr_user), 2000 + WaitTimeForACommand);
            // The device answers 2000 on success, and any other reply code maps to -2.
            if (usCmdCode == 2000)
            {
                // A new user joins the cached table, so a second write of the same number
                // updates it instead of taking another internal ID.
                if (tTemp == null && UserBuffer != null)
                {
                    Array.Copy(DataBuffer, 0, UserBuffer, 4 + UserSize, DataBuffer.Length);
                    UserSize += DataBuffer.Length;
                }
                return 1;
            }
            else
                return -2;
        }

        /// <summary>
        /// Writes a user from strings. Card, group and time zones come from the m_ fields only when
        /// m_ValueSet is true. Otherwise no card and no time zones are passed and the group is 1.
        /// </summary>
        public bool SSR_SetUserInfo(int dwMachineNumber, string dwEnrollNumber, string Name, string Password, int Privilege, bool Enabled)
        {
            byte[] byName = new byte[24];
            byte[] bPassword = new byte[20];
            byte[] byEnrollNumber = new byte[24];

            // The name is copied by its encoded byte count, cut to 24 bytes. The other two copies
            // count characters, so they assume one byte per character and throw past 24 and the
            // password's length.
            Array.Copy(Encoding.Default.GetBytes(Name), byName, Math.Min(Encoding.Default.GetByteCount(Name), byName.Length));
            Array.Copy(Encoding.Default.GetBytes(dwEnrollNumber), byEnrollNumber, dwEnrollNumber.Length);
            Array.Copy(Encoding.Default.GetBytes(Password), bPassword, Password.Length);

            // A password whose first byte is 45 is sent as all zeros.
            if (bPassword[0] == 45)
            {
                Array.Clear(bPassword, 0, bPassword.Length);
            }

            if (m_ValueSet)
            {
                m_LastError = SSR_Z_SetUserInfo(byEnrollNumber, byName, Privilege, Enabled ? 1 : 0, bPassword, m_CardNumber, m_Group, m_TZs);
            }
            else
            {
                m_LastError = SSR_Z_SetUserInfo(byEnrollNumber, byName, Privilege, Enabled ? 1 : 0, bPassword, null, 1, null);
            }

            // After a successful write the card buffer is wiped and m_ValueSet is cleared, so
            // stale card data is not reused by the next write.
            if (1 == m_LastError)
            {
                m_ValueSet = false;
                Array.Clear(m_CardNumber, 0, m_CardNumber.Length);
                return true;
            }

            return false;
        }  

        /// <summary>
        /// Iterates over the cached attendance log the same way SSR_Z_GetUserInfo walks the user
        /// table. Each call deserializes one record at cALogBuffer and moves the cursor past it.
        /// The log is loaded through ReadLog(1) only when nothing is cached, and a failed load
        /// gives -2.
        /// </summary>
        private bool Z_SSR_GetLog(byte[] byUserId, ref byte status, ref byte verified, ref int year, ref int month, ref int day, ref int hour, ref int minute, ref int second, ref int workcode)
        {
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }

            if ((ALogSize != 0 && Buffer != null) || ReadLog(1))
            {
                // A log that loads but holds no records ends with code 0 rather than -2.
                if (ALogSize == 0)
                {
                    m_LastError = 0;
                    return false;
                }

                if (cALogBuffer < ALogSize)
                {
                    SSR_TAttLog tSSR_TAttLog = new SSR_TAttLog();
                    int iSize = Marshal.SizeOf(tSSR_TAttLog);
                    tSSR_TAttLog = (SSR_TAttLog)RawDeserialize(Buffer, cALogBuffer, typeof(SSR_TAttLog));
                    cALogBuffer = cALogBuffer + iSize;

                    if (byUserId != null)
                    {
                        Array.Copy(tSSR_TAttLog.PIN2, byUserId, PinCopyLength(tSSR_TAttLog.PIN2, byUserId));
                    }

                    // The record's verified field goes to the status output and its status field
                    // to verified. SSR_GetGeneralLogData passes its verify-mode variable in the
                    // status slot, so verify mode ends up with the record's verified field.
                    status = tSSR_TAttLog.verified;
                    verified = tSSR_TAttLog.status;
                    DateTime tTmp = default(DateTime);
                    // The date parts below all come from the DateTime that DecodeTime returns for
                    // the record's time_second.
                    tTmp = DecodeTime(tSSR_TAttLog.time_second, tTmp);
                    year = tTmp.Year;
                    month = tTmp.Month;
                    day = tTmp.Day;
                    hour = tTmp.Hour;
                    minute = tTmp.Minute;
                    second = tTmp.Second;
                    workcode = (int)(tSSR_TAttLog.workcode);
                    m_LastError = 1;
                    return true;
                }
                else
                {
                    m_LastError = 0;
                    return false;
                }
            }
            else
            {
                m_LastError = -2;
                return false;
            }
        }
  

    /// <summary>
    /// Returns the next attendance record as separate date and time numbers. Repeated calls walk
    /// the cached log until it returns false.
    /// </summary>
    public bool SSR_GetGeneralLogData(int dwMachineNumber, ref string dwEnrollNumber, ref int dwVerifyMode, ref int dwInOutMode, ref int dwYear, ref int dwMonth, ref int dwDay, ref int dwHour, ref int dwMinute, ref int dwSecond, ref int dwWorkcode)
    {
        int iYear = 0;
        int iMonth = 0;
        int iDay = 0;
        int iMinute = 0;
        int iSecond = 0;
        int iWorkCode = 0;
        int iHour = 0;
        byte byInOutMode = 0;
        byte byVerifyMode = 0;
        byte[] byDwEnrollNumber = new byte[24];

        if (!Z_SSR_GetLog(byDwEnrollNumber, ref byVerifyMode, ref byInOutMode, ref iYear, ref iMonth, ref iDay,
			 ref iHour, ref iMinute, ref iSecond, ref iWorkCode))
        {
            return false;
        }

        // Cuts the enroll number to m_PINWidth bytes. For example, a width of 9 zeroes byte 9 and
        // keeps 9 characters. Widths outside 0 to 23 leave the buffer alone.
        if (m_PINWidth >= 0 && m_PINWidth < byDwEnrollNumber.Length)
        {
            byDwEnrollNumber[m_PINWidth] = 0;
        }
        dwEnrollNumber = Encoding.Default.GetString(byDwEnrollNumber);

        if (dwEnrollNumber.IndexOf("\0") != -1)
        {
            dwEnrollNumber = dwEnrollNumber.Remove(dwEnrollNumber.IndexOf("\0"));
        }

        dwVerifyMode = byVerifyMode;
        dwInOutMode = byInOutMode;

        dwYear = iYear;
        dwMonth = iMonth;
        dwDay = iDay;

        dwHour = iHour;
        dwMinute = iMinute;
        dwSecond = iSecond;

        dwWorkcode = iWorkCode;
        return true;
    }
 

        /// <summary>
        /// Sets a user's enabled state by reading the full record and writing it back with the new
        /// flag, so the other fields are kept. A bFlag of 0 disables the user, and any other value
        /// enables it.
        /// </summary>
        public bool SSR_EnableUser(int dwMachineNumber, string dwEnrollNumber, int bFlag)
        {
            int iPrivilege = 0;
            int iPin = 0;
            int iEnabled = 0;
            int iGroup = 0;
            byte[] bPassword = new byte[10];
            byte[] bName = new byte[50];
            byte[] bCard = new byte[10];
            int[] iAuthorize = new int[5];
            byte[] byEnrollNumber = new byte[24];
            // An empty string leaves the enroll-number buffer all zeros.
            if (dwEnrollNumber != "")
            {
                Array.Copy(Encoding.Default.GetBytes(dwEnrollNumber), byEnrollNumber, dwEnrollNumber.Length);
            }

            m_LastError = SSR_Z_QueryUserInfo(byEnrollNumber, bName, ref iPrivilege, ref iEnabled, bPassword, bCard, ref iGroup, iAuthorize, ref iPin);
            if (m_LastError == 1)
            {
                // When the flags already agree, nothing is sent and the call succeeds. For
                // example, iEnabled 1 with bFlag 1 gives 0. A bFlag of 2 still gives a nonzero XOR
                // and forces a write.
                if ((iEnabled ^ bFlag) != 0)
                {
                    if (bPassword[0] == 45)
                    {
                        Array.Clear(bPassword, 0, bPassword.Length);
                    }
                    m_LastError = SSR_Z_SetUserInfo(byEnrollNumber, bName, iPrivilege, bFlag, bPassword, bCard, iGroup, iAuthorize);
                    if (m_LastError == 1)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return true;
                }
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Bytes to copy for an enroll number: the smallest of m_PINWidth and the two array
        /// lengths, never below 0. A width of 9 with two 24-byte arrays gives 9, and a negative
        /// width gives 0.
        /// </summary>
        private int PinCopyLength(byte[] source, byte[] destination)
        {
            return Math.Max(0, Math.Min(m_PINWidth, Math.Min(source.Length, destination.Length)));
        }

        /// <summary>
        /// Sends command 0x85 with the 24-byte enroll number. A 2001 reply with result 2 gives 0,
        /// other replies that are not 2000 give -2, and 2000 gives 1.
        /// </summary>
        private int SSR_Z_DelUserExt(byte[] DwEnrollNumber)
        {
            ushort usCMDCode = 0x85;
            int iResult = 0;

            if (!Connected)
            {
                return -1;
            }

            iResult = myInterface.SendCmd(ref usCMDCode, DwEnrollNumber, 0, 24, 2000 + WaitTimeForACommand);

            if (usCMDCode == 2001 && iResult == 2)
            {
                return 0;
            }
            else if (usCMDCode != 2000)
            {
                return -2;
            }

            return 1;
        }

        /// <summary>
        /// Returns true only for code 1. The 0 returned for a 2001 reply also yields false.
        /// </summary>
        public bool SSR_DelUserTmpExt(int dwMachineNumber, string dwEnrollNumber, int dwFingerIndex)
        {
            byte[] DwEnrollNumber = new byte[24];
            Array.Copy(Encoding.Default.GetBytes(dwEnrollNumber), DwEnrollNumber, dwEnrollNumber.Length);
            m_LastError = SSR_Z_DelUserTmpExt(DwEnrollNumber, dwFingerIndex);
            if (m_LastError == 1)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Sends command 134 with 25 bytes of the 28-byte buffer, the 24 enroll-number bytes
        /// followed by the finger index. Result codes follow SSR_Z_DelUserExt, with a 4000 base
        /// timeout.
        /// </summary>
        private int SSR_Z_DelUserTmpExt(byte[] dwEnrollNumber, int dwFingerIndex)
        {
            ushort usCmdCode = 134;
            byte[] byData = new byte[28];
            int iResult = 0;

            if (!Connected)
            {
                return -1;
            }
            Array.Copy(dwEnrollNumber, byData, 24);
            // The finger index is kept to its low byte.
            byData[24] = (byte)dwFingerIndex;
            iResult = myInterface.SendCmd(ref usCmdCode, byData, 0, 25, 4000 + WaitTimeForACommand);
            if (usCmdCode == 2001 && iResult == 2)
            {
                return 0;
            }

            if (usCmdCode != 2000)
            {
                return -2;
            }
            return 1;
        }

        /// <summary>
        /// Asks the device for one finger template, addressed by internal PIN and finger index. The
        /// 3-byte request is built in sTmpData, which also receives the data, and iSize is replaced
        /// by what the read call returns. Returns 1 for a 2000 reply, 0 for an unknown user or a
        /// 2001 reply, -2 otherwise, and -1 without a connection.
        /// </summary>
        private int SSR_Z_GetUserTmp(byte[] dwEnrollNumber, int dwFingerIndex, byte[] sTmpData, ref int iSize)
        {
            if (!Connected)
            {
                return -1;
            }

            ushort usCmdCode = 9;

            // A positive PIN is written as the first two bytes of its BitConverter form, its low
            // 16 bits on a little-endian machine.
            int pin3 = SSR_GetPIN1(dwEnrollNumber);
            if (pin3 > 0)
            {
                Array.Copy(BitConverter.GetBytes(pin3), sTmpData, 2);
            }
            else if (-1 == pin3)
            {
                // For a -1 result, the user cache is cleared and reloaded once before the lookup
                // is retried. Users added since the last load can then be found.
                Array.Clear(UserBuffer, 0, UserBufferLen);
                Z_ReadUserInfo();
                pin3 = SSR_GetPIN1(dwEnrollNumber);
                if (-1 == pin3)
                {
                    return 0;
                }
                else
                {
                    Array.Copy(BitConverter.GetBytes(pin3), sTmpData, 2);
                }
            }
            else
            {
                return 0;
            }

            // Bytes 0 and 1 hold the PIN and byte 2 holds the finger index, so only 3 bytes are
            // sent.
            sTmpData[2] = (byte)dwFingerIndex;

            string sZKFPVersion = "";
            GetSysOption(1, "~ZKFPVersion", ref sZKFPVersion);
            // The transfer path depends on the first two characters of ~ZKFPVersion.
            if (sZKFPVersion.StartsWith("10"))
            {
                iSize = myInterface.ZEMBPRO_READDATA(ref usCmdCode, sTmpData, iSize, 3, BlockSize, WaitTimeFor1KData);
            }
            else
            {
                iSize = myInterface.SendCmd(ref usCmdCode, sTmpData, iSize, 3, WaitTimeFor1KData);
            }

            if (usCmdCode == 2001)
            {
                return 0;
            }
            else if (usCmdCode != 2000)
            {
                return -2;
            }

            return 1;
        } 
    }
}
