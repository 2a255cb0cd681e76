/*
 * Reads and writes device settings over myInterface: system options, the device MAC, a user's
 * verify style, time-zone tables and a user's time-zone assignments. Most public methods turn
 * their arguments into a byte buffer and call a Z_ helper, which checks Connected, sends one
 * command code through SendCmd and treats a reply code of 2000 as success. The helpers record the
 * outcome in the shared m_LastError (1 success, -1 not connected, -2 rejected reply, 4 bad
 * argument, 0 user not found). The public wrappers read that field back rather than the helper's
 * return value. On TFT machines, user numbers are turned into internal PINs through SSR_GetPIN1,
 * which can load UserBuffer first through Z_ReadUserInfo.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        #region Private member function declaration
        /// <summary>
        /// Builds the text "name=value" in a zero-filled 140-byte buffer and sends it with command
        /// 12. The name length plus one plus the value length must fit in 140 bytes, or Array.Copy
        /// throws.
        /// </summary>
        private bool Z_SetSysOption(byte[] pOptionName, byte[] pOptionValue)
        {
            if (false == Connected)
            {
                m_LastError = -1;
                return false;
            }

            if (pOptionName.Length == 0)
            {
                m_LastError = 4;
                return false;
            }

            byte[] cmdBuffer = new byte[140];
            // The command code goes in by reference and comes back as the device's reply code,
            // which is compared with 2000 below.
            ushort cmdRcv = 12;

            System.Array.Copy(pOptionName, cmdBuffer, pOptionName.Length);
            DeviceType = 1;
            if (0 == DeviceType && 126 == cmdBuffer[0])
            {
                byte[] readBuffer = new byte[60];
                byte[] buff1 = new byte[130];
                byte[] buff2 = new byte[50];
                byte[] buffChar = new byte[1];
                byte[] buffChar1 = new byte[2];
                int k;
                int length = 0;

                System.Array.Copy(pOptionValue, buff2, pOptionValue.Length);
                length = pOptionValue.Length;
                readBuffer[0] = (byte)(GetUS() & 0xFF);

                for (k = 0; k < length; k++)
                {
                    readBuffer[k + 1] = (byte)(readBuffer[k] ^ buff2[k]);
                }

                for (k = 0; k < length + 1; k++)
                {
                    System.Array.Copy(readBuffer, k, buffChar, 0, 1);
                    string str = ToHexString(buffChar);
                    System.Array.Copy(System.Text.Encoding.Default.GetBytes(str), buffChar1, 2);
                    buff1[k * 2] = buffChar1[0];
                    buff1[k * 2 + 1] = buffChar1[1];
                }

                string tmpStr = @"=";
                byte[] buffTmpStr = System.Text.Encoding.Default.GetBytes(tmpStr);
                System.Array.Copy(buffTmpStr, 0, cmdBuffer, pOptionName.Length, tmpStr.Length);
                System.Array.Copy(buff1, 0, cmdBuffer, pOptionName.Length + 1, k * 2);
            }
            else
            {
                System.Array.Copy(pOptionName, cmdBuffer, pOptionName.Length);
                // For example, name "A" and value "5" give the bytes 'A', '=', '5', and every
                // later byte stays zero.
                cmdBuffer[pOptionName.Length] = 0x3D;//"="
                System.Array.Copy(pOptionValue, 0, cmdBuffer, pOptionName.Length + 1, pOptionValue.Length);
            }

            myInterface.SendCmd(ref cmdRcv, cmdBuffer, 0, cmdBuffer.Length, WaitTimeForACommand);

            if (2000 != cmdRcv)
            {
                m_LastError = -2;
            }
            else
            {
                m_LastError = 1;
            }

            return m_LastError == 1;
        }

        /// <summary>
        /// Option and Value are read before the empty check, so a null argument throws instead of
        /// setting error 4.
        /// </summary>
        public bool SetSysOption(int dwMachineNumber, string Option, string Value)
        {
            byte[] sOption = new byte[Option.Length];
            byte[] sValue = new byte[Value.Length];
            if (Option.Length == 0 || Value.Length == 0)
            {
                m_LastError = 4;
                return false;
            }

            // Only as many encoded bytes as the string has characters are copied, so text that
            // encodes to more bytes than characters loses its tail.
            System.Array.Copy(Encoding.Default.GetBytes(Option), sOption, Option.Length);

            System.Array.Copy(Encoding.Default.GetBytes(Value), sValue, Value.Length);

            // The helper's return value is ignored; success is read from m_LastError, which the
            // helper sets on every path.
            Z_SetSysOption(sOption, sValue);
            if (m_LastError == 1)
                return true;
            return false;
        }

        /// <summary>
        /// Sends the option name with command 11. The reply overwrites normalBuffer as the name,
        /// '=', and then the value, which is cut out after the name and the separator.
        /// </summary>
        public bool Z_GetSysOption(byte[] Option, ref string Value)
        {
            ushort cmdRcv = 11;
            byte[] normalBuffer = new byte[100];

            if (false == Connected)
            {
                m_LastError = -1;
                return false;
            }

            System.Array.Copy(Option, normalBuffer, Option.Length);

            myInterface.SendCmd(ref cmdRcv, normalBuffer, 100, Option.Length, WaitTimeForACommand);

            if (2000 != cmdRcv)
            {
                m_LastError = -2;
                return false;
            }
            else
            {
                m_LastError = 1;
            }

            // For example, for option "X" the value is read from index 2 to the end of the
            // 100-byte buffer.
            Value = System.Text.Encoding.Default.GetString(normalBuffer, Option.Length + 1, normalBuffer.Length - Option.Length - 1);
            // Removing every NUL strips the zero padding that follows the value.
            Value = Value.Replace("\0", "");

            return m_LastError == 1;
        }

        /// <summary>
        /// Unlike SetSysOption, this method does not reject an empty option name; it passes it on
        /// as it is.
        /// </summary>
        public bool GetSysOption(int dwMachineNumber, string Option, ref string Value)
        {
            byte[] sOption = new byte[Option.Length];

            System.Array.Copy(System.Text.Encoding.Default.GetBytes(Option), sOption, Option.Length);

            Z_GetSysOption(sOption, ref Value);

            if (m_LastError == 1)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// The caller fills Value with the request, and the same array receives the reply, so the
        /// reply is read from Value afterwards.
        /// </summary>
        public bool Z_GetDeviceMAC(ref byte[] Value)
        {
            if (false == Connected)
            {
                m_LastError = -1;
                return false;
            }

            ushort cmdRcv = 11;

            myInterface.SendCmd(ref cmdRcv, Value, 100, 5, WaitTimeForACommand);

            if (2000 != cmdRcv)
            {
                m_LastError = -2;
                return false;
            }
            else
            {
                m_LastError = 1;
            }

            return true;
        }


        public bool GetDeviceMAC(int dwMachineNumber, ref string sMAC)
        {
            // The option name from the string table is copied into a 100-byte buffer, which serves
            // as both the request and the reply space.
            byte[] sOption = new byte[100];
            string option = StringTable.Get23();
            System.Array.Copy(Encoding.Default.GetBytes(option), sOption, option.Length);

            Z_GetDeviceMAC(ref sOption);
            if (m_LastError == 1)
            {
                byte[] buff = new byte[100];
                // The reply is the option name, '=', then the address and zero padding.
                System.Array.Copy(sOption, 0, buff, 0, sOption.Length);
                // The address starts after the option name and its '=', so option.Length + 1 bytes
                // are skipped.
                sMAC = Encoding.Default.GetString(buff, option.Length + 1, buff.Length - option.Length - 1).Replace("\0", "");
                return true;
            }
            return false;
        }

        /// <summary>
        /// Sends nothing to the device. It only reports whether the last operation recorded in
        /// m_LastError succeeded.
        /// </summary>
        public bool GetBackupNumber(int dwMachineNumber)
        {
            if (1 == m_LastError)
            {
                return true;
            }

            return false;
        }

        
        /// <summary>
        /// Does a linear scan of a user table: a 4-byte header, then back-to-back records of
        /// Marshal.SizeOf(SSR_TUser) bytes. For each record, the 24-byte text at offset 48 is
        /// compared with the first 24 bytes of PIN2, NULs removed from both. With record size L,
        /// record i starts at 4 + i*L. The integer division drops any partial record at the end,
        /// and PIN2 must be at least 24 bytes long.
        /// </summary>
        private SSR_TUser SSR_SearchPIN2(byte[] ReadBuff, int Size, byte[] PIN2)
        {
            int i;
            SSR_TUser tmpUser = new SSR_TUser();

            int LenOfOneUser = Marshal.SizeOf(tmpUser);
            
                int offset = 4; // first 4 bytes are header

                string s1 = System.Text.Encoding.Default.GetString(PIN2, 0, 24).Replace("\0", "");
                string s2;
                
                try
                {
                // The loop walks the records within Size; should one run past the buffer, GetString
                // throws, and the catch turns that into "not found" (null).
                for (i = 0; i < Size / LenOfOneUser; i++)
                {
                       s2 = System.Text.Encoding.Default.GetString(ReadBuff, offset + 48, 24).Replace("\0", "");    
                       
                       // String.Compare with no options is case-sensitive, so the IDs must match
                       // exactly.
                       if (String.Compare(s1, s2) == 0)
                       {
                        // found
                         tmpUser = (SSR_TUser)RawDeserialize(ReadBuff, offset, typeof(SSR_TUser));
                            return tmpUser;
                        }
                    offset += Marshal.SizeOf(tmpUser);
                }
                }
                catch
                {
                    return null;
                }
                return null;
            }

        /// <summary>
        /// Turns a user-ID text into the internal PIN. The user table is loaded first when there is
        /// no buffer or it is empty. The method returns the matched record's PIN, else InnerID when
        /// it is nonzero, else -1.
        /// </summary>
        private int SSR_GetPIN1(byte[] PIN2)
        {
            SSR_TUser u = new SSR_TUser();
            if( UserBuffer == null || UserBufferLen == 0 
                || (UserSize == 0 && 0 == u.PIN))
            {
                Z_ReadUserInfo();
            }
            u= SSR_SearchPIN2(UserBuffer, UserSize, PIN2);

            if (null != u)
            {
                return u.PIN;
            }
            else
            {
                if (0 != InnerID)
                {
                    return InnerID;
                }
                return -1;
            }
        }

        /// <summary>
        /// Resolves the internal PIN for the user, then sends a serialized TExtUser carrying that
        /// PIN and VerifyStyle with command 79.
        /// </summary>
        private bool Z_SetUserInfoEx(int PIN, int UserID, int VerifyStyle,ref string Reserved)
        {
            TExtUser extUser = new TExtUser();
            byte[] normalBuff = new byte[Marshal.SizeOf(extUser)];
            byte[] TmpUserID = new byte[30];

            ushort cmdRcv = 79;
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            if (Is_TFTMachine != 0)
            {
                // A positive PIN takes priority and UserID is the fallback. The number goes into
                // the lookup key as its decimal text.
                int tmpPIN = PIN > 0 ? PIN : UserID;

                // TmpUserID is 30 bytes and starts zeroed, so the decimal text (at most 11
                // characters) is NUL-terminated within the 24 bytes that SSR_SearchPIN2 reads.
                System.Array.Copy(System.Text.Encoding.Default.GetBytes(tmpPIN.ToString()), TmpUserID, tmpPIN.ToString().Length);
                int tempPIN2 = SSR_GetPIN1(TmpUserID);
                if (-1 == tempPIN2)
                {
                    // Error 0 marks an unknown user. Nothing is sent to the device.
                    m_LastError = 0;
                    return false;
                }
                else
                {
                    // The cast keeps only the low 16 bits, so 70000 would become 4464.
                    extUser.PIN = (ushort)tempPIN2;
                }

            }
            else
            {
                if (0 != PIN)
                {
                    extUser.PIN = (ushort)PIN;
                }
                else
                {
                    // When no PIN is given, the user ID is looked up instead, and a result of 0
                    // counts as not found.
                    int tempPIN2 = Z_QueryUserByPIN2(UserID);
                    if (0 == tempPIN2)
                    {
                        m_LastError = 0;
                        return false;
                    }
                    extUser.PIN = (ushort)tempPIN2;
                }
            }

            extUser.VerifyStyle = (byte)VerifyStyle;

            normalBuff = RawSerialize(extUser);

            myInterface.SendCmd(ref cmdRcv, normalBuff, Marshal.SizeOf(typeof(TExtUser)), Marshal.SizeOf(typeof(TExtUser)), WaitTimeForACommand);

            if (2000 != cmdRcv)
            {
                m_LastError = -2;
                return false;
            }
            m_LastError = 1;
            return true;
        }

        /// <summary>
        /// With m_PINWidth above 5, the enroll number is treated as a user ID and the PIN is left
        /// at 0, so the helper looks it up. Otherwise the enroll number is used as the PIN
        /// directly. For example, width 9 and number 123456 give PIN 0 and UserID 123456.
        /// </summary>
        public bool SetUserInfoEx(int dwMachineNumber, int dwEnrollNumber, int VerifyStyle,ref string Reserved)
        {
            int user_pin = 0;
            int user_userId = 0;
            if (m_PINWidth > 5)
            {
                user_pin = 0;
                user_userId = dwEnrollNumber;
                
            }
            else
            {
                user_pin = dwEnrollNumber;
            }
            
            Z_SetUserInfoEx(user_pin, user_userId , VerifyStyle, ref Reserved);

            if (m_LastError == 1)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Writes the zone index into the first 4 bytes of the buffer, in the machine's byte order,
        /// and sends command 27. The reply comes back in the same buffer, which must be at least 4
        /// bytes long.
        /// </summary>
        private bool Z_GetTZInfo(int no, byte[] bytes)
        {
            ushort cmdRcv = 27;

            if (Connected)
            {
                System.Array.Copy(System.BitConverter.GetBytes(no), bytes, 4);

                myInterface.SendCmd(ref cmdRcv, bytes, 100, 4, WaitTimeForACommand);

                if (2000 != cmdRcv)
                {
                    m_LastError = -2;
                    return false;
                }
                m_LastError = 1;
                return true;
            }

            m_LastError = -1;

            return false;
        }

        /// <summary>
        /// TZ is set only when the fetch succeeded; otherwise it is left unchanged and false is
        /// returned.
        /// </summary>
        public bool GetTZInfo(int dwMachineNumber, int TZIndex, ref string TZ)
        {
            byte[] bytes;
                bytes = new byte[100];
                Z_GetTZInfo(TZIndex, bytes);

            System.Text.StringBuilder builder = new System.Text.StringBuilder(1024);
        
            
                int j;
            // The first two reply bytes are left out of the text. Each later byte up to
            // offset 30 is formatted in turn.
            for (j = 2; j < 30; j++)
                {
                    // The 28 bytes at offsets 2 through 29 each go through the same format string
                    // from the string table, in order.
                    builder.AppendFormat(StringTable.Get24(), bytes[j]);
                }

            if (1 == m_LastError)
            {
                    TZ = builder.ToString();
                    return true;
                }
                return false;
        }

        /// <summary>
        /// Lays out a 4-byte zone index followed by Value in a 104-byte buffer, checks the time
        /// fields and sends command 28. A Value of up to 100 bytes fits.
        /// </summary>
        private bool Z_SetTZInfo(int no, byte[] Value)
        {
            if (false == Connected)
            {
                m_LastError = -1;
                return false;
            }

        byte[] cmdBuffer = new byte[104];
            System.Array.Copy(System.BitConverter.GetBytes(no), cmdBuffer, 4);
            System.Array.Copy(Value, 0, cmdBuffer, 4, Value.Length);

            // Each 4-byte group holds hour, minute, hour, minute. The loop checks the groups that
            // start at offsets 4 through 24 and stops before the one at 28. For example, 8, 30,
            // 17, 45 passes, while 24 in an hour slot or 60 in a minute slot gives error 4.
            for (int j = 4; j < 4 + 7 * 4; j += 4)
            {
                if (j != 4 && (j % 4) != 0)
                {
                    continue;
                }
                if (j > 24)
                {
                    break;
                }

                if (cmdBuffer[j] < 0 || cmdBuffer[j] >= 24)
                {
                    m_LastError = 4;
                    return false;
                }

                if (cmdBuffer[j + 1] < 0 || cmdBuffer[j + 1] >= 60)
                {
                    m_LastError = 4;
                    return false;
                }

                if (cmdBuffer[j + 2] < 0 || cmdBuffer[j + 2] >= 24)
                {
                    m_LastError = 4;
                    return false;
                }

                if (cmdBuffer[j + 3] < 0 || cmdBuffer[j + 3] >= 60)
                {
                    m_LastError = 4;
                    return false;
                }
            }

            ushort cmdRcv = 28;
            // 32 equals the 4-byte index plus 7 groups of 4 bytes.
            myInterface.SendCmd(ref cmdRcv, cmdBuffer, 0, 32, WaitTimeForACommand);

            if (2000 != cmdRcv)
            {
                m_LastError = -2;
                return false;
            }
            else
            {
                m_LastError = 1;
                return true;
            }
        }

        /// <summary>
        /// TZ must hold at least 56 decimal digits, read as 28 two-digit numbers. For example,
        /// "0830" gives the bytes 8 and 30.
        /// </summary>
        public bool SetTZInfo(int dwMachineNumber, int TZIndex, string TZ)
        {
            byte[] ts;
            byte[] bytes;
            int j;

            // TZ.Length is read here, before the null check below, so a null TZ throws at this
            // point.
            ts = new byte[TZ.Length];
            bytes = new byte[100];

            j = 0;

            if (null == TZ)
            {
                ts = null;
            }
            else
            {
                System.Array.Copy(Encoding.Default.GetBytes(TZ), ts, TZ.Length);

                for (j = 0; j < 7 * 4; j++)
                {
                    // Each character's value minus 0x30 is its digit. A non-digit character
                    // produces a number that the range checks in Z_SetTZInfo may reject.
                    bytes[j] = (byte)((ts[j * 2] - 0x30) * 10 + (ts[j * 2 + 1] - 0x30));
                }
            }

            Z_SetTZInfo(TZIndex, bytes);

            if (1 == m_LastError)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Packs the PIN at offset 0, a count field at 4 and three time-zone numbers at 8, 12 and
        /// 16, and sends 20 bytes. With no TZs array, only the 4-byte PIN is sent. The method
        /// returns 1, -2 or -1 and does not set m_LastError.
        /// </summary>
        private int SetTZs(ref ushort cmdRcv, int PIN, int[] TZs)
        {
            byte[] cmdBuffer = new byte[100];

            if (false == Connected)
            {
                return -1;
            }

            System.Array.Copy(System.BitConverter.GetBytes(PIN), 0, cmdBuffer, 0, 4);

            if (TZs != null)
            {
            // The count field defaults to 3. On TFT machines it is taken from TZs[3], so the array
            // needs four entries there.
            System.Array.Copy(System.BitConverter.GetBytes(3), 0, cmdBuffer, 4, 4);
                if (Is_TFTMachine != 0)
                { 
                    System.Array.Copy(System.BitConverter.GetBytes(TZs[3]), 0, cmdBuffer, 4, 4);
                }
                else
                {
                    // Otherwise the first zero entry lowers the count: {5,0,7} gives 1, {5,6,0}
                    // gives 2, and {5,6,7} keeps 3.
                    if (TZs[0] == 0)
                    {
                        System.Array.Copy(System.BitConverter.GetBytes(1), 0, cmdBuffer, 4, 4);
                    }
                    else if (TZs[1] == 0)
            {
                System.Array.Copy(System.BitConverter.GetBytes(1), 0, cmdBuffer, 4, 4);
                    }
                    else if (TZs[2] == 0)
            {
                        System.Array.Copy(System.BitConverter.GetBytes(2), 0, cmdBuffer, 4, 4);
                    }
                }
                
                System.Array.Copy(System.BitConverter.GetBytes(TZs[0]), 0, cmdBuffer, 8, 4);
                System.Array.Copy(System.BitConverter.GetBytes(TZs[1]), 0, cmdBuffer, 12, 4);
                System.Array.Copy(System.BitConverter.GetBytes(TZs[2]), 0, cmdBuffer, 16, 4);
                myInterface.SendCmd(ref cmdRcv, cmdBuffer, 100, 20, WaitTimeForACommand);
            }
            else
            {
                myInterface.SendCmd(ref cmdRcv, cmdBuffer, 100, 4, WaitTimeForACommand);
            }

            if (2000 != cmdRcv)
            {
                return -2;
            }

            return 1;
        }

        /// <summary>
        /// Sends the user's time zones with command 24 after turning id into the internal PIN. TFT
        /// machines look the PIN up from the decimal text of id through SSR_GetPIN1; other machines
        /// use GetPIN1.
        /// </summary>
        private int Z_SetUserTZs(int id, int[] tz)
        {
                ushort cmdRcv = 24;
                byte[] tempBuffer = new byte[30];
                if (Is_TFTMachine != 0)
                {
                    System.Array.Copy(System.Text.Encoding.Default.GetBytes(id.ToString()), tempBuffer, id.ToString().Length);
                    int pin = SSR_GetPIN1(tempBuffer);

                    return SetTZs(ref cmdRcv, pin, tz);
                }
                else
                {
                    int pin = GetPIN1(id);

                    return SetTZs(ref cmdRcv, pin, tz);
                }
        }

#endregion

    }
}
