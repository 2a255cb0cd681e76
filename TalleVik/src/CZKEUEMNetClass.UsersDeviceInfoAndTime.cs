/*
 * Wraps device commands for user records, fingerprint templates, batch updates, device options,
 * the IP address and the clock; most public methods taking dwMachineNumber ignore it and forward
 * to a Z_ method. Each device command goes through myInterface.SendCmd, which takes the command
 * code by ref and leaves the reply code in it; 2000 is treated as success. Results come back as a
 * bool plus m_LastError: 1 for success, -1 when not connected, -2 when the reply is not 2000.
 * GetAllUserInfo stores the card number it reads in m_CardNumber, and SetUserInfo sends
 * m_CardNumber and then zeroes it. Options are exchanged as "name=value" text, with names from
 * OptionStrs, and the getter and setter apply inverse value mappings.
 */
using System;
using System.Collections.Generic;
using System.Text;


namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// Reads raw enrollment data into a 4096-byte buffer, of which retCount bytes are valid,
        /// then has EncodeStr turn those bytes into characters. This is the only wrapper here that
        /// passes dwMachineNumber on. If GetEnrollData fails, it returns false and leaves
        /// dwEnrollData untouched.
        /// </summary>
        public bool GetEnrollDataStr(int dwMachineNumber, int dwEnrollNumber, int dwEMachineNumber, int dwBackupNumber, ref int dwMachinePrivilege, ref string dwEnrollData, ref int dwPassWord)
        {
            int retCount = 0;
            byte[] enrollData = new byte[4096];
            if (!GetEnrollData(dwMachineNumber, dwEnrollNumber, dwEMachineNumber, dwBackupNumber, ref dwMachinePrivilege, enrollData, ref dwPassWord, ref retCount))
            {
                return false;
            }
            char[] pAnsi = new char[4096];
            EncodeStr(pAnsi, enrollData, retCount);

            // The string is built from the whole 4096-char array, so it is always 4096 characters
            // long, and any characters EncodeStr did not write stay '\0'.
            dwEnrollData = new string(pAnsi);
            return true;
        }
        /// <summary>
        /// Forwards to Z_SetUserTmp and drops the machine number.
        /// </summary>
        public bool SetUserTmp(int dwMachineNumber, int dwEnrollNumber, int dwFingerIndex, byte[] TmpData, int dwTmpSize)
        {
            return Z_SetUserTmp(dwEnrollNumber, dwFingerIndex, TmpData, dwTmpSize);
        }
        /// <summary>
        /// Writes one user record. Whether the stored group and time zones are used depends on
        /// m_ValueSet, and where the enroll number goes depends on m_PINWidth. The stored card
        /// number is always sent, and the per-user state is reset afterwards.
        /// </summary>
        public bool SetUserInfo(int dwMachineNumber, int dwEnrollNumber, string Name, string Password, int Privilege, bool Enabled)
        {
            int[] tzs;
            byte[] tmpName, pwd;

            // These fixed sizes are the field widths handed to Z_SetUserInfo: 40 bytes for the
            // name and 20 for the password, zero-padded.
            tmpName = new byte[40];
            pwd = new byte[20];

            // The name is copied by its encoded byte count, cut to the 40 bytes of tmpName.
            System.Array.Copy(System.Text.Encoding.Default.GetBytes(Name), tmpName, Math.Min(System.Text.Encoding.Default.GetByteCount(Name), tmpName.Length));
            System.Array.Copy(System.Text.Encoding.Default.GetBytes(Password), pwd, Password.Length);
            // A password that starts with '-' is sent as all zero bytes.
            if (pwd[0] == '-') 
                System.Array.Clear(pwd, 0, pwd.Length);

            // When the first three time-zone entries are all zero, null is passed instead of the
            // array.
            if (m_TZs[0] == 0 && m_TZs[1] == 0 && m_TZs[2] == 0)
            {
                tzs = null;
            }
            else
            {
                tzs = m_TZs;
            }
            // When m_ValueSet is false and the PIN width is over 5, group 1 and no time zones are
            // sent in place of m_Group and m_TZs. In the narrow-PIN case, both branches send the
            // same arguments.
            if (m_ValueSet)
            {
                // A PIN width over 5 sends 0 as the first argument and the enroll number as the
                // seventh. Otherwise the enroll number goes first and must be below 65535. For
                // example, 70000 with width 5 sets Z_ERROR_LENOVER, and nothing is sent.
                if (m_PINWidth > 5)
                {
                    Z_SetUserInfo(0, tmpName, Privilege, Enabled ? 1 : 0, pwd, m_CardNumber, dwEnrollNumber, m_Group, tzs);
                }
                else
                {
                    if (dwEnrollNumber >= 65535)
                    {
                        m_LastError = Z_ERROR_LENOVER;
                    }
                    else
                    {
                        Z_SetUserInfo(dwEnrollNumber, tmpName, Privilege, Enabled ? 1 : 0, pwd, m_CardNumber, 0, m_Group, tzs);
                    }
                }
            }
            else
            {
                if (m_PINWidth > 5)
                {
                    Z_SetUserInfo(0, tmpName, Privilege, Enabled ? 1 : 0, pwd, m_CardNumber, dwEnrollNumber, 1, null);
                }
                else
                {
                    if (dwEnrollNumber >= 65535)
                    {
                        m_LastError = Z_ERROR_LENOVER;
                    }
                    else
                    {
                        Z_SetUserInfo(dwEnrollNumber, tmpName, Privilege, Enabled ? 1 : 0, pwd, m_CardNumber, 0, m_Group, tzs);
                    }
                }
            }
            // Runs on every path, so a card number picked up earlier is sent at most once. The
            // array is cleared in place, which also zeroes the array GetAllUserInfo handed over.
            m_ValueSet = false;
            System.Array.Clear(m_CardNumber, 0, m_CardNumber.Length);

            // The return value of Z_SetUserInfo is not used. The result is whatever m_LastError
            // holds after the path taken: the value set by Z_SetUserInfo, or Z_ERROR_LENOVER.
            return m_LastError == 1;
        }

        /// <summary>
        /// Forwards the update flag to Z_BeginBatchUpdate. BatchUpdate and CancelBatchUpdate below
        /// forward in the same way, without the machine number.
        /// </summary>
        public bool BeginBatchUpdate(int dwMachineNumber, int UpdateFlag)
        {
            return Z_BeginBatchUpdate(UpdateFlag);
        }
        public bool BatchUpdate(int dwMachineNumber)
        {
            return Z_BatchUpdate();
        }
        public bool CancelBatchUpdate(int dwMachineNumber)
        {
            return Z_CancelBatchUpdate();
        }
        /// <summary>
        /// Forwards to Z_ReadTemplateData and drops the machine number.
        /// </summary>
        public bool ReadAllTemplate(int dwMachineNumber)
        {
            return Z_ReadTemplateData();
        }
        /// <summary>
        /// Reads a user record through Z_GetUserInfo into fixed buffers: a 24-byte name, a 20-byte
        /// password, an 8-byte card number and five time zones. Privilege is written directly
        /// through its ref parameter. The group and time zones that are read are discarded.
        /// </summary>
        public bool GetAllUserInfo(int dwMachineNumber, ref int dwEnrollNumber, ref string Name, ref string Password, ref int Privilege, ref bool Enabled)
        {
            int EM;
            int tmpEnabled;
            int GId;
            byte[] tmpName, pwd, CardNumber;
            int[] TZs;
            bool retVal;

            EM = 0;
            tmpEnabled = 0;
            GId = 0;

            tmpName = new byte[24];
            pwd = new byte[20];
            TZs = new int[5];
            CardNumber = new byte[8];
            System.Array.Clear(CardNumber, 0, 8);
            retVal = Z_GetUserInfo(ref dwEnrollNumber, tmpName, ref Privilege, ref tmpEnabled, pwd, CardNumber, ref EM, ref GId, TZs);
            if (retVal)
            {
                // On wide-PIN devices, a nonzero extended number replaces the enroll number
                // reported to the caller, mirroring where SetUserInfo puts it.
                if (m_PINWidth > 5 && EM != 0)
                {
                    dwEnrollNumber = EM;
                }
                
                m_ValueSet = false;

                // The fixed buffers are decoded with Encoding.Default and cut at the first NUL, so
                // "Ann" followed by zero padding becomes "Ann".
                Name = System.Text.Encoding.Default.GetString(tmpName);
                if (Name.IndexOf('\0') != -1) Name = Name.Remove(Name.IndexOf('\0'));
                Password = System.Text.Encoding.Default.GetString(pwd);
                if (Password.IndexOf('\0') != -1) Password = Password.Remove(Password.IndexOf('\0'));
                // Only a raw value of exactly 1 counts as enabled; any other value gives false.
                if (tmpEnabled == 1)
                {
                    Enabled = true;
                }
                else
                {
                    Enabled = false;
                }
                m_ValueSet = false;
                // The card number just read is kept for a following SetUserInfo. Because
                // m_ValueSet is false, that call will not reuse m_Group or m_TZs.
                m_CardNumber = CardNumber;
                return true;
            }
            return false;
        }
        /// <summary>
        /// Forwards to Z_DelUserTmp and drops the machine number.
        /// </summary>
        public bool DelUserTmp(int dwMachineNumber, int dwEnrollNumber, int dwFingerIndex)
        {
            return Z_DelUserTmp(dwEnrollNumber, dwFingerIndex);
        }


        /// <summary>
        /// Sends command 20 with no payload. The wait is 2000 ms on top of WaitTimeForACommand.
        /// </summary>
        public bool Z_ClearAdministrators()
        {
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }

            ushort Command = 20;
            int dwRet;

            dwRet = myInterface.SendCmd(ref Command, null, 0, 0, 2000 + WaitTimeForACommand);
            // dwRet is not consulted; success is judged only by the reply code SendCmd leaves in
            // Command.
            if (Command == 2000)
            {
                // After the device accepts, the locally held user data is discarded along with its
                // length and size counters.
                if (UserBuffer != null)
                {
                    UserBuffer = null;
                    UserBufferLen = 0;
                    UserSize = 0;
                }
                m_LastError = 1;
                return true;
            }
            m_LastError = -2;
            return false;
        }
        /// <summary>
        /// Forwards to Z_ClearAdministrators and drops the machine number.
        /// </summary>
        public bool ClearAdministrators(int dwMachineNumber)
        {
            return Z_ClearAdministrators();
        }

        /// <summary>
        /// Sends command 14 with no payload and a wait of 3000 ms plus WaitTimeForACommand.
        /// </summary>
        public bool ClearKeeperData(int dwMachineNumber)
        {
            int dwRet;
            byte[] rData = null;
            int rSize = 0;
            int Rlen = 0;
            ushort Command;

            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }

            Command = 14;

            dwRet = myInterface.SendCmd(ref Command, rData, rSize, Rlen, 3000 + WaitTimeForACommand);

            if (Command == 2000)
            {
                // On success, Buffer is dropped. UserBuffer is kept, but UserSize is set to 0.
                if (Buffer != null)
                {
                    Buffer = null;
                }

                if (UserBuffer != null)
                {
                    UserSize = 0;
                }

                m_LastError = 1;
                return true;
            }

            m_LastError = -2;
            return false;
        }

        /// <summary>
        /// Reads one device option. Items 1, 10, 11 and 12 are answered with fixed values and no
        /// device traffic. Item 8999 is a raw four-byte exchange. The other items in range send the
        /// option name and parse the decimal text that follows it in the reply.
        /// </summary>
        public bool Z_GetDeviceInfo(int InfoItem, ref int Value)
        {
            ushort Command;
            byte[] RetBuf;
            uint tmpValue;
            string tmpValueStr;
            int nIndex;

            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }

            Command = 11;
            // RetBuf carries the request and also receives the reply in place.
            RetBuf = new byte[100];
            nIndex = InfoItem;

            switch (nIndex)
            {
                // These fixed values are the only ones Z_SetDeviceInfo accepts for the same items:
                // 10 and 11 must be 0, and 12 must be 1.
                case 1:
                    Value = 500;
                    m_LastError = 1;
                    return true;
                case 10:
                    Value = 0;
                    this.m_LastError = 1;
                    return true;
                case 11:
                    Value = 0;
                    m_LastError = 1;
                    return true;
                case 12:
                    Value = 1;
                    m_LastError = 1;
                    return true;
                // Item 8999 sends the incoming Value as four bytes and reads the four-byte option
                // block of the reply back into Value.
                case 8999:
                    {
                        System.Array.Copy(System.BitConverter.GetBytes(Value), RetBuf, 4);
                        myInterface.SendCmd(ref Command, RetBuf, 100, 5, WaitTimeForACommand);
                        if (Command != 2000)
                        {
                            m_LastError = -2;
                        }
                        else
                        {
                            m_LastError = 1;
                            Value = System.BitConverter.ToInt32(RetBuf, 0);
                        }

                        if (m_LastError == 1)
                            return true;
                        else
                            return false;
                    }
                default:
                    // An index below 1, or past OptionCount + 1 (the last item OptionStrs
                    // names), is refused before the OptionStrs lookup below.
                    if (nIndex < 1 || nIndex > OptionCount + 1)
                    {
                        m_LastError = 4;
                        return false;
                    }
                    break;
            }

            // Item 65 still goes on to the query, so the 4 set here is replaced by -2 or 1 below.
            if (nIndex == 65)
            {
                this.m_LastError = 4;
            }
            // OptionStrs is indexed from InfoItem minus two, so item 2 maps to entry 0. The reply
            // value is read starting one byte after the option name, past the '=' separator, and
            // is at most six characters long (115200, the longest the setter writes).
            System.Array.Copy(System.Text.Encoding.Default.GetBytes(OptionStrs[nIndex - 2]), RetBuf, OptionStrs[nIndex - 2].Length);
            // The request holds only the option name, with no '=' and no terminator.
            myInterface.SendCmd(ref Command, RetBuf, 100, OptionStrs[nIndex - 2].Length, WaitTimeForACommand);
            if (Command != 2000)
            {
                this.m_LastError = -2;
                return false;
            }
            tmpValueStr = System.Text.Encoding.Default.GetString(RetBuf, OptionStrs[nIndex - 2].Length + 1, 6);


            // An empty reply, or one whose first character is NUL, is read as 0.
            if (tmpValueStr.Length != 0 && tmpValueStr[0] != 0)
            {
                tmpValue = (uint)(System.Convert.ToInt32(tmpValueStr));
            }
            else
            {
                tmpValue = 0;
            }
            // Item 3 maps raw device codes to the caller's values: 69 gives 0, 84 gives 2, 76
            // gives 3, and anything else gives 1. The setter writes these codes back, sending 83
            // for any other value.
            if (InfoItem == 3)
            {
                Value = (int)tmpValue;
                if (Value == 69)
                {
                    Value = 0;
                }
                else if (Value == 84)
                {
                    Value = 2;
                }
                else if (Value == 76)
                {
                    Value = 3;
                }
                else
                    Value = 1;
            }
            else if (InfoItem == 9)
            {
                // Item 9 maps a rate to an index, for example 9600 to 3. Any rate not listed,
                // including 115200, gives 7, which matches what the setter sends for 7.
                switch (Convert.ToInt32(tmpValue))
                {
                    case 1200:
                        Value = 0;
                        break;
                    case 2400:
                        Value = 1;
                        break;
                    case 4800:
                        Value = 2;
                        break;
                    case 9600:
                        Value = 3;
                        break;
                    case 19200:
                        Value = 4;
                        break;
                    case 38400:
                        Value = 5;
                        break;
                    case 57600:
                        Value = 6;
                        break;
                    default:
                        Value = 7;
                        break;
                }
            }
            else if (InfoItem >= I_MThreshold && InfoItem <= I_VThreshold)
            {
                // On versions that sort below "6.60" as an ordinal-culture string compare,
                // thresholds are stored offset by 20. Newer versions go through
                // CalcNewThreshold instead. The setter applies the matching inverse.
                if (string.Compare(version, "6.60") < 0)
                {
                    // For example, a stored 55 is reported as 35.
                    Value = (int)tmpValue - 20;
                }
                else
                {
                    Value = CalcNewThreshold((int)tmpValue);
                }
            }
            else
            {
                Value = (int)tmpValue;
            }

            m_LastError = 1;
            return true;
        }

        /// <summary>
        /// Writes one device option as "name=value" text with command 12. Items 1, 10, 11 and 12
        /// are checked locally, and item 8999 sends the raw four bytes of Value.
        /// </summary>
        public bool Z_SetDeviceInfo(int InfoItem, int Value)
        {
            int i;
            ushort Command;
            byte[] RetBuf;
            byte[] bValueBytes;
            int cmdLen;
            bool IsOrgCmd;
            string valueStr;
            int nIndex;

            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }

            Command = 12;
            RetBuf = new byte[100];
            bValueBytes = new byte[4];
            System.Array.Copy(System.BitConverter.GetBytes(Value), bValueBytes, 4);
            cmdLen = 0;
            IsOrgCmd = false;

            // IsOrgCmd is true only when InfoItem is 10000 or more.
            IsOrgCmd = (InfoItem < 10000) == (1 == 0);
            // Numbers of 10000 and above are reduced to their option number, so 10003 is handled
            // as item 3.
            InfoItem = InfoItem % 10000;
            nIndex = InfoItem;

            // For the local items, only the value the getter reports succeeds; any other value
            // sets -100 and nothing is sent.
            switch (nIndex)
            {
                case 1:
                    m_LastError = 1;
                    return true;
                case 10:
                    if (Value == 0)
                    {
                        m_LastError = 1;
                        return true;
                    }
                    else
                    {
                        m_LastError = -100;
                        return false;
                    }
                case 11:
                    if (Value == 0)
                    {
                        m_LastError = 1;
                        return true;
                    }
                    else
                    {
                        m_LastError = -100;
                        return false;
                    }
                case 12:
                    if (Value == 1)
                    {
                        m_LastError = 1;
                        return true;
                    }
                    else
                    {
                        m_LastError = -100;
                        return false;
                    }
                case 8999:
                    // The four bytes of Value are sent as the whole payload under command 12.
                    myInterface.SendCmd(ref Command, bValueBytes, 0, bValueBytes.Length, WaitTimeForACommand);
                    if (Command != 2000)
                    {
                        m_LastError = -2;
                        return false;
                    }
                    m_LastError = 1;
                    return (m_LastError == 1);
                default:
                    if (nIndex < 1 || nIndex > OptionCount + 1)
                    {
                        m_LastError = 4;
                        return false;
                    }
                    break;
            }

            valueStr = "";
            cmdLen = 0;
            valueStr = System.Convert.ToString(Value);
            // The buffer becomes the name, '=' (0x3D), then the decimal value. For a 5-character
            // name and the value 9600, cmdLen is 5 + 1 + 4 = 10.
            System.Array.Copy(System.Text.Encoding.Default.GetBytes(OptionStrs[InfoItem - 2]), 0, RetBuf, 0, OptionStrs[InfoItem - 2].Length);
            RetBuf[OptionStrs[InfoItem - 2].Length] = 0x3D;
            System.Array.Copy(System.Text.Encoding.Default.GetBytes(valueStr), 0, RetBuf,
                + OptionStrs[InfoItem - 2].Length + 1, valueStr.Length);
            cmdLen = OptionStrs[InfoItem - 2].Length + 1
                + valueStr.Length;
            // Item 3 overwrites the digits at the same offset with the device code, for example 2
            // becoming "84". cmdLen is recomputed, so any longer old digits past the new end are
            // not sent.
            if (InfoItem == 3)
            {
                switch (Value)
                {
                    case 2:
                        i = 84;
                        break;
                    case 0:
                        i = 69;
                        break;
                    case 3:
                        i = 76;
                        break;
                    default:
                        i = 83;
                        break;
                }

                valueStr = System.Convert.ToString(i);
                System.Array.Copy(System.Text.Encoding.Default.GetBytes(valueStr), 0, RetBuf,
                    + OptionStrs[InfoItem - 2].Length + 1, valueStr.Length);
                cmdLen = OptionStrs[InfoItem - 2].Length + 1
                    + valueStr.Length;
            }
            else if (InfoItem == 9)
            {
                // Item 9 turns an index into a rate, for example 3 into "9600". Any value outside
                // 0 to 6 sends 115200.
                switch (Value)
                {
                    case 0:
                        i = 1200;
                        break;
                    case 1:
                        i = 2400;
                        break;
                    case 2:
                        i = 4800;
                        break;
                    case 3:
                        i = 9600;
                        break;
                    case 4:
                        i = 19200;
                        break;
                    case 5:
                        i = 38400;
                        break;
                    case 6:
                        i = 57600;
                        break;
                    default:
                        i = 115200;
                        break;
                }
                valueStr = System.Convert.ToString(i);
                System.Array.Copy(System.Text.Encoding.Default.GetBytes(valueStr), 0, RetBuf,
                    + OptionStrs[InfoItem - 2].Length + 1, valueStr.Length);
                cmdLen = OptionStrs[InfoItem - 2].Length + 1
                    + valueStr.Length;
            }
            else if (InfoItem >= I_MThreshold && InfoItem <= I_VThreshold)
            {
                // This is the inverse of the getter: on old versions, 35 is sent as 55; on newer
                // versions, CalcThreshold is applied.
                if (string.Compare(version, "6.60") < 0)
                {
                    Value += 20;
                }
                else
                {
                    Value = CalcThreshold(Value);
                }
                valueStr = System.Convert.ToString(Value);
                System.Array.Copy(System.Text.Encoding.Default.GetBytes(valueStr), 0, RetBuf,
                    + OptionStrs[InfoItem - 2].Length + 1, valueStr.Length);

                cmdLen = OptionStrs[InfoItem - 2].Length + 1
                    + valueStr.Length;
            }
            // Unlike Z_SetIPAddress, the length stops at the last digit, so no terminator is sent.
            myInterface.SendCmd(ref Command, RetBuf, 0, cmdLen, WaitTimeForACommand);
            if (Command != 2000)
            {
                m_LastError = -2;
                return false;
            }
            m_LastError = 1;
            return true;
            
        }
        /// <summary>
        /// Forwards to Z_SetDeviceInfo and drops the machine number.
        /// </summary>
        public bool SetDeviceInfo(int dwMachineNumber, int dwInfo, int dwValue)
        {
            return Z_SetDeviceInfo(dwInfo, dwValue);
        }
        /// <summary>
        /// Forwards to Z_GetDeviceInfo and drops the machine number.
        /// </summary>
        public bool GetDeviceInfo(int dwMachineNumber, int dwInfo, ref int dwValue)
        {
            return Z_GetDeviceInfo(dwInfo, ref dwValue);

        }

        /// <summary>
        /// Sets the device IP address with the same option-setting command 12 that Z_SetDeviceInfo
        /// uses. The address string is sent as given, with no parsing.
        /// </summary>
        public bool Z_SetIPAddress(string IPAddress)
        {
            ushort Command;
            bool ret = false;

            Command = 12;
            if (!Connected)
            {
                m_LastError = -1;
                return ret;
            }

            byte[] RetBuf = new byte[100];
            string cmdText = string.Format("IPAddress={0}", IPAddress);
            // The command text "IPAddress=<addr>", the option GetIPAddress reads, is sent with one
            // extra length byte so that the zero terminator from RetBuf is included.
            System.Array.Copy(System.Text.Encoding.Default.GetBytes(cmdText), RetBuf, cmdText.Length);
            myInterface.SendCmd(ref Command, RetBuf, 100, cmdText.Length + 1, WaitTimeForACommand);
            if (Command != 2000)
            {
                m_LastError = -2;
            }
            else
            {
                m_LastError = 1;
            }
            return (m_LastError == 1);
        }

        /// <summary>
        /// Forwards to Z_SetIPAddress and drops the machine number.
        /// </summary>
        public bool SetDeviceIP(int dwMachineNumber, string IPAddr)
        {
            return Z_SetIPAddress(IPAddr);
        }

        /// <summary>
        /// Packs a time into the device's seconds count, in which every month has 31 days and the
        /// year is taken modulo 100. For 2024-03-15 10:20:30, nDate is ((24*12 + 2)*31 + 14) = 9004
        /// and nTime is 37230, giving 9004*86400 + 37230 = 777982830. Years 100 apart encode the
        /// same.
        /// </summary>
        private uint EncodeTime(System.DateTime t)
        {
            uint nDate;
            uint nTime;

            nDate = (uint)(((t.Year % 100) * 12 + t.Month - 1) * 31 + t.Day - 1);
            nTime = (uint)(t.Hour * 60 * 60 + t.Minute * 60 + t.Second);
            return (nDate * 24 * 60 * 60 + nTime);
        }

        /// <summary>
        /// Reverses EncodeTime, with the year taken as 2000 plus the quotient. For example,
        /// 777982830 decodes back to 2024-03-15 10:20:30. The incoming dt is always replaced.
        /// </summary>
        private System.DateTime DecodeTime(uint time, System.DateTime dt)
        {
            int year, month, day, hour, minute, second;
            second = (int)(time % 60);
            int t = (int)(time / 60);
            minute = t % 60;
            t = t / 60;
            hour = t % 24;
            t = t / 24;

            day = t % 31 + 1;
            t = t / 31;
            month = t % 12 + 1;
            t = t / 12;
            year = t + 2000;
            // A count naming a day the month lacks, such as February 31, makes the constructor
            // throw. The result then falls back to 1970-01-01 01:01:01.
            try
            {
                dt = new System.DateTime(year, month, day, hour, minute, second);
            }
            catch (Exception)
            {
                dt = new System.DateTime(1970, 1, 1, 1, 1, 1);
            }
            return dt;
        }
        /// <summary>
        /// Sets the device clock with command 202 and a four-byte payload holding the encoded time.
        /// </summary>
        public bool Z_SetTime(int Year, int Month, int Day, int Hour, int Minute, int Second)
        {
            uint T;
            ushort Command;
            byte[] RetBuf;
            int dwRet;

            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }

            Command = 202;
            System.DateTime BaseTime = new System.DateTime(1970, 1, 1, 0, 0, 0, 0);
            System.TimeSpan TmpSpan = System.DateTime.Now - BaseTime;
            System.Convert.ToUInt32(System.Math.Abs(TmpSpan.TotalSeconds));


            // Components that do not form a valid date make the DateTime constructor throw before
            // anything is sent.
            T = EncodeTime(new System.DateTime(Year, Month, Day, Hour, Minute, Second));

            RetBuf = new byte[4];
            // The encoded value is sent in the byte order BitConverter produces on this machine.
            System.Array.Copy(System.BitConverter.GetBytes(T), RetBuf, 4);

            dwRet = myInterface.SendCmd(ref Command, RetBuf, 4, 4, WaitTimeForACommand);
            if (Command != 2000)
            {
                m_LastError = -2;
            }
            else
            {
                m_LastError = 1;
            }
            return (m_LastError == 1);
        }

        /// <summary>
        /// Copies the local clock's current components into Z_SetTime, so the device gets local
        /// time with seconds precision.
        /// </summary>
        public bool SetDeviceTime(int dwMachineNumber)
        {
            System.DateTime sysTime;

            sysTime = System.DateTime.Now;

            int nYear = sysTime.Year;
            int nMonth = sysTime.Month;
            int nDay = sysTime.Day;
            int nHour = sysTime.Hour;
            int nMinute = sysTime.Minute;
            int nSecond = sysTime.Second;
            if (Z_SetTime(nYear, nMonth, nDay, nHour, nMinute, nSecond))
                return true;
            return false;
        }

        /// <summary>
        /// Forwards the given components to Z_SetTime and drops the machine number.
        /// </summary>
        public bool SetDeviceTime2(int dwMachineNumber, int dwYear, int dwMonth, int dwDay, int dwHour, int dwMinute, int dwSecond)
        {
            return Z_SetTime(dwYear, dwMonth, dwDay, dwHour, dwMinute, dwSecond);
        }
    }
}
