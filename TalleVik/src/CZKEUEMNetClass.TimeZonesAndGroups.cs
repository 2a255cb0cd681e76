/*
 * Packs and sends terminal commands for fingerprint templates, holidays, per-user time-zone sets
 * and user groups, reading reply code 2000 in the CommandLength argument of myInterface.SendCmd as
 * success. Enrollment numbers are first turned into internal PINs, through SSR_GetPIN1 on the
 * decimal text for TFT or ZEM6 terminals, otherwise through GetPIN1. The private helpers report
 * status in m_LastError, which the public wrappers turn into bool: 1 success, -1 not connected, -2
 * command failed, 4 bad argument. Time-zone text of the form "a:b:c:d" is split and parsed
 * strictly for users, but scanned leniently by ExtractTZs and StrValue for groups.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
namespace TalleVik
{
    //
    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// Reads a decimal number from the start of Str and stores in ByNum the index of the first
        /// byte that ends it, so the caller can skip past the number. For example, "12:3" gives 12
        /// with ByNum = 2. Since spaces are skipped while value is still 0, spaces after a leading
        /// "0" are skipped too.
        /// </summary>
        private int StrValue(byte[] Str, ref int ByNum)
        {
            int i = 0, value = 0;
            for (i = 0; i < 19; i++)
            {
                if ((Str[i] >= '0') && (Str[i] <= '9'))
                {
                    value = value * 10 + (Str[i] - '0');
                    continue;
                }
                //取得数据之前如果遇到空格则跳过
                if (Str[i] == ' ' && value == 0)
                {
                    continue;
                }
                ByNum = i;
                break;
            }
            return value;
        }

        /// <summary>
        /// Scans a zero-terminated "a:b:c" byte string into tzs and returns how many non-zero
        /// numbers were stored. For "1:2\0", 1 is read at pos 0 (len 1), the colon is skipped, and
        /// 2 is read at pos 2, giving count 2 and tzs = {1, 2, 0}. Colons count toward the ten
        /// passes.
        /// </summary>
        private int ExtractTZs(byte[] srcbuf, int[] tzs)
        //若第四个TIME ZONE为空，则数组值为空，说明数组中时间段小于4
        {
            int pos = 0, len = 0, count = 0, tz;
            byte[] tempbyte = new byte[10];
            if (srcbuf != null)
            {
                for (int i = 0; i < 10; i++)
                {
                    // A zero byte ends the scan, which is why SetGroupTZStr appends one.
                    if (srcbuf[pos] == 0)
                    {
                        break;
                    }
                    else if (srcbuf[pos] == ':')
                    {
                        pos++;
                        continue;
                    }
                    // At most tempbyte's 10 bytes are copied; the number ends before them.
                    System.Array.Copy(srcbuf, pos, tempbyte, 0, Math.Min(srcbuf.Length - pos, tempbyte.Length));
                    tz = StrValue(tempbyte, ref len);
                    // Zero values are dropped rather than stored, so "0:5" yields {5, 0, 0} with
                    // count 1.
                    if (tz != 0)
                    {
                        tzs[count++] = tz;
                    }
                    pos += len;
                }
            }
            // Together these three checks zero every slot from count up to index 2, so slots
            // beyond what was parsed never keep stale values.
            if (count < 3)
            {
                tzs[count] = 0;
            }
            if (count < 2)
            {
                tzs[count + 1] = 0;
            }
            if (count < 1)
            {
                tzs[count + 2] = 0;
            }
            return count;

        }
       
        /// <summary>
        /// Chooses the PIN lookup by firmware: a "MainVersion" containing "ZEM6" uses the
        /// text-based SSR_GetPIN1, and anything else uses GetPIN1 on the number.
        /// </summary>
        private UInt16 AllVerGetPIN1(int dwMachineNumber, int enrollNumber)
        {
            String value = "";
            GetSysOption(dwMachineNumber, "MainVersion", ref value);
            if (value.Contains("ZEM6"))
            {
                byte[] data = new byte[24];
                // The digits are copied into a zero-filled 24-byte buffer, so the text stays
                // zero-terminated.
                Array.Copy(Encoding.Default.GetBytes(enrollNumber.ToString()), data, enrollNumber.ToString().Length);
                int pin = SSR_GetPIN1(data);
                // A PIN outside 0..65535 makes Convert.ToUInt16 throw OverflowException.
                return Convert.ToUInt16(pin);
            }
            else
            {
                return Convert.ToUInt16(GetPIN1(enrollNumber));
            }
        }

        /// <summary>
        /// Uploads one fingerprint template, given as Base64, for a user's finger with command 87.
        /// It returns true only on reply 2000, and then sets m_NeedRefresh.
        /// </summary>
        public bool SetUserTmpExStr(int dwMachineNumber, int EnrollNumber, sbyte FingerIndex, string BASE64TmpData, sbyte enrollFlag)
        {
            ushort CommandLength = 87;
            UInt16 PIN2;

            if (!Connected)
            {
                return false;
            }

            PIN2 = AllVerGetPIN1(dwMachineNumber, EnrollNumber);


            byte[] indexdata = new byte[131072];
            byte[] pin2data;
            UInt16 desSize;
            String FpVersion = "";

            // Header layout: bytes 0-1 hold the PIN in machine byte order, byte 2 the finger index
            // and byte 3 the enroll flag. Negative sbyte values make Convert.ToByte throw.
            Array.Copy(BitConverter.GetBytes(PIN2), 0, indexdata, 0, 2);
            indexdata[2] = Convert.ToByte(FingerIndex);
            indexdata[3] = Convert.ToByte(enrollFlag);
            // Invalid Base64 throws FormatException, and a template longer than 65535 bytes makes
            // the next conversion throw.
            pin2data = Convert.FromBase64String(BASE64TmpData);
            desSize = Convert.ToUInt16(pin2data.Length);
            GetSysOption(dwMachineNumber, "~ZKFPVersion", ref FpVersion);
            // The layout depends on the fingerprint algorithm version. "9..." sends header and
            // template in one command; "10..." sends the 6-byte header and the template
            // separately. Any other version, an empty one too, is marked as failed without sending.
            if (FpVersion.StartsWith("9"))
            {
                Array.Copy(BitConverter.GetBytes(desSize), 0, indexdata, 4, 2);
                Array.Copy(pin2data, 0, indexdata, 6, desSize);

                myInterface.SendCmd(ref CommandLength, indexdata, 6 + desSize, 6 + desSize, WaitTimeForACommand);
            }
            else
            {
                if (FpVersion.StartsWith("10"))
                {
                    // On this path bytes 4-5 of the header are left zero, because the template
                    // length is passed as a separate argument.
                    myInterface.ZEMBPRO_SENDCMDDATA(ref CommandLength, pin2data, desSize, indexdata, 6, WaitTimeForACommand);
                }
                else
                {
                    // 2001 is simply a value other than 2000, so the check below returns false.
                    CommandLength = 2001;
                }
            }
            if (CommandLength == 2000)
            {
                m_NeedRefresh = true;
               
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Sends the whole holiday table as one 210-byte command 301, returning true only on reply
        /// 2000.
        /// </summary>
        public bool SetHoliday(int dwMachineNumber, string Holiday)
        {
            if (!Connected)
            {
                return false;
            }

            ushort CommandLength = 301;
            int HolidayCount;

            // The first four bytes carry the HTZID field, not a value taken from the arguments.
            HolidayCount = HTZID;
            byte[] data = new byte[210];
            Array.Copy(BitConverter.GetBytes(HolidayCount), 0, data, 0, 4);

            // Every byte is pre-filled with the character '0' (0x30). The odd bytes inside each
            // entry slot and bytes 196-209 keep that filler.
            for (int i = 4; i < 210; i++)
            {
                data[i] = Convert.ToByte('0');
            }

            // Holiday holds 24 entries of four two-digit values (192 digits); each entry's values
            // are written two bytes apart in an 8-byte slot.
            for (int i = 4, j = 0; j < 24; j++, i = i + 8)
            {
                // Convert.ToByte parses the two digits as decimal, so "07" becomes 7. Holiday must
                // have at least 192 characters, or Substring throws. For j = 1 the values land at
                // bytes 12, 14, 16 and 18.
                data[i] = Convert.ToByte(Holiday.Substring(j * 8, 2));
                data[i + 2] = Convert.ToByte(Holiday.Substring(j * 8 + 2, 2));
                data[i + 4] = Convert.ToByte(Holiday.Substring(j * 8 + 4, 2));
                data[i + 6] = Convert.ToByte(Holiday.Substring(j * 8 + 6, 2));
            }
            myInterface.SendCmd(ref CommandLength, data, 210, 210, WaitTimeForACommand);

            if (CommandLength == 2000)
            {
                return true;
            }
            else
            {
                return false;
            }
        }


        /// <summary>
        /// Sets one holiday range through Z_SetHolidayTZ and keeps its status code in m_LastError.
        /// </summary>
        public bool SSR_SetHoliday(int dwMachineNumber, int HolidayID, int BeginMonth, int BeginDay, int EndMonth, int EndDay, int TimeZoneID)
        {
            if (!Connected)
            {
                return false;
            }

            m_LastError = Z_SetHolidayTZ(HolidayID, BeginMonth, BeginDay, EndMonth, EndDay, TimeZoneID);
            if (m_LastError == 1)
            {
                return true;
            }
            return false;
        }
 

        /// <summary>
        /// Serializes a THolidayTz struct and sends it as command 92. Returns 1 on success, -1 when
        /// not connected, 4 for an out-of-range argument and -2 when the reply is not 2000.
        /// </summary>
        private int Z_SetHolidayTZ(int Num, int Mon, int Day, int EMon, int EDay, int TZValue)
        {

            UInt16 CommandLength = 92;
            THolidayTz holiday_time_zone = new THolidayTz();
            int len = Marshal.SizeOf(holiday_time_zone);
            byte[] buffer = new byte[len - 4];

            if (!Connected)
            {
                return -1;
            }

            // Only the ID has a lower bound; months and days are checked only against 12 and 31.
            if ((Num > MAXHOLIDAYNO) || (Mon > 12) || (EMon > 12) || (Day > 31) || (EDay > 31) || (Num < 1))
            {
                return 4;
            }

            holiday_time_zone.ID = (UInt16)Num;
            // The time-zone value is stored twice, in HDate[4] and in TZID.
            holiday_time_zone.HDate[4] = (byte)TZValue;
            holiday_time_zone.HDate[0] = (byte)Mon;
            holiday_time_zone.HDate[1] = (byte)Day;
            holiday_time_zone.HDate[2] = (byte)EMon;
            holiday_time_zone.HDate[3] = (byte)EDay;
            holiday_time_zone.TZID = (byte)TZValue;

            // The last four bytes of the serialized struct are left out of the buffer and of the
            // send length.
            System.Array.Copy(RawSerialize(holiday_time_zone), buffer, Marshal.SizeOf(holiday_time_zone) - 4);


            myInterface.SendCmd(ref CommandLength, buffer, 0, Marshal.SizeOf(holiday_time_zone) - 4, WaitTimeForACommand);


            if (CommandLength != 2000)
            {
                return -2;
            }
            return 1;
        }

        public bool SetUserTZs(int dwMachineNumber, int UserID, string TZs)
        {
            return SetUserTZStr(dwMachineNumber, UserID, TZs);
        }

        /// <summary>
        /// Parses "a:b:c:d" into four integers and stores them as the user's time zones. Fewer than
        /// four fields throw IndexOutOfRangeException, a non-numeric field throws FormatException,
        /// and extra fields are ignored.
        /// </summary>
        public bool SetUserTZStr(int dwMachineNumber, int UserID, string TZs)
        {
            int[] tz = new int[10];

            // Null or empty text passes a null array instead of parsing.
            if (TZs == null || TZs.Length == 0)
            {
                m_LastError = Z_SetUserTZs(UserID, null);
                if (1 == m_LastError)
                    return true;
                else
                    return false;
            }

            char[] sep = {':'};
            string [] strarr = TZs.Split(sep);
            tz[0] = int.Parse(strarr[0]);
            tz[1] = int.Parse(strarr[1]);
            tz[2] = int.Parse(strarr[2]);
            tz[3] = int.Parse(strarr[3]);

            m_LastError = Z_SetUserTZs(UserID, tz);

            if (1 == m_LastError)
                return true;
            else
                return false;
        }
  

        /// <summary>
        /// Sends the 4-byte id and reads the time-zone reply from the same buffer into TZArray. It
        /// returns 1 on success, -1 when not connected and -2 on any reply but 2000.
        /// </summary>
        private int GetTZs( ref UInt16 CommandLength,  int PIN, int[] TZArray, ref int MoreData)
        {
          int iBytesRet, locPos;

          byte[] buffer = new byte[100];
          if (!Connected)
          {
              return -1;
          }

          System.Array.Copy(BitConverter.GetBytes(PIN), buffer, 4);


          myInterface.SendCmd(ref CommandLength, buffer, 100, 4, WaitTimeForACommand);

          if (CommandLength != 2000)
          {
              return -2;
          }
  
         
          // On TFT terminals each zone is a single reply byte: bytes 2, 4 and 6 fill slots 0-2 and
          // byte 0 fills slot 3. Other slots are not cleared.
          if (Is_TFTMachine != 0)
          {
              TZArray[0] = Convert.ToUInt16(buffer[2]);
              TZArray[1] = Convert.ToUInt16(buffer[4]);
              TZArray[2] = Convert.ToUInt16(buffer[6]);
              TZArray[3] = Convert.ToUInt16(buffer[0]);
              return 1;
          }
          // Otherwise the first int32 is a zone count, and the array is cleared before the zones
          // are copied in.
          iBytesRet = BitConverter.ToInt32(buffer, 0);
          System.Array.Clear(TZArray, 0, TZArray.Length);

          // A negative id uses the count as -1 - value, so a raw -3 means 2. MoreData changes only
          // when it is already non-zero on entry.
          if (PIN < 0)
          {
              iBytesRet = -1 - iBytesRet;
              if (MoreData != 0)
              {
                  MoreData = 1;
              }
          }
          else if (MoreData != 0)
          {
              MoreData = 0;
            }

          // At most three int32 zones are read, from bytes 4, 8 and 12. A count of 2 fills slots 0
          // and 1 and leaves the rest zero.
          if (iBytesRet > 3)
          {
              iBytesRet = 3;
          }

          for (locPos = 0; locPos < iBytesRet; locPos++) 
          {
              TZArray[locPos] = BitConverter.ToInt32(buffer, (4 + locPos * 4));
          }
          return 1;
        }

        /// <summary>
        /// Maps the enrollment number to its internal PIN and fetches the user's zones with command
        /// 23.
        /// </summary>
        private int Z_GetUserTZs(int PIN, int[] tzs, ref int MoreData)
        {
            UInt16 CommandLength = 23;
            int j = 0;
            // tzs[0] is captured before GetTZs overwrites it. A -1 there asks for the
            // rearrangement below when more data is flagged.
            int usrgrp = tzs[0];
            int multird = 0;
            int _userid = PIN;
            byte[] idwPIN2 = new byte[30];
            if (Is_TFTMachine != 0)
            {
                byte[] bytes = Encoding.Default.GetBytes(PIN.ToString());
                
                Array.Copy(bytes, idwPIN2, Encoding.Default.GetBytes(PIN.ToString()).Length);
 
                _userid = SSR_GetPIN1(idwPIN2);
            }
            else
            {
                _userid = GetPIN1(PIN);
            }


            j = GetTZs(ref CommandLength, _userid, tzs, ref multird);
            MoreData = multird;
            if (usrgrp == -1)
            {
                if (multird != 0)
                {
                    tzs[2] = tzs[0];
                    tzs[0] = -1;
                }
            }
            return j; 
        }

        public bool GetUserTZStr(int dwMachineNumber, int UserID, ref string TZs)
        {
            int[] tz = new int[10];
            int _morerd = 0;

            // A failed read returns false and leaves TZs unchanged.
            m_LastError = Z_GetUserTZs(UserID, tz, ref _morerd);
            // m_UseGroup is updated even when the read fails.
            m_UseGroup = _morerd;
            if (1 == m_LastError)
            {
                String[] tzstr = new String[7];
                tzstr[0] = tz[0].ToString();
                tzstr[1] = ":";
                tzstr[2] = tz[1].ToString();
                tzstr[3] = ":";
                tzstr[4] = tz[2].ToString();
                tzstr[5] = ":";
                tzstr[6] = tz[3].ToString();
                // For zones {1, 2, 0, 0} the text is "1:2:0:0".
                TZs = tzstr[0] + tzstr[1] + tzstr[2] + tzstr[3] + tzstr[4] + tzstr[5] + tzstr[6];
            }
            return 1 == m_LastError;
        }


        /// <summary>
        /// Sends command 22 with an 8-byte buffer holding the internal PIN and the group as two
        /// int32 values. It sets m_LastError to 1, -1 or -2 on each path.
        /// </summary>
        private bool Z_SetUserGroup(int dwEnrollNumber, int UsrGrp)
        {
            UInt16 CommandLength = 22;
            int[] idwValue = new int[2];
            byte[] buffer = new byte[8];
            int dwOption = 0;
            byte[] idwPIN2 = new byte[30];

            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }

 
            if (Is_TFTMachine != 0)
            {
                // The enrollment number is looked up in its text form, as in Z_GetUserTZs.
                byte[] bytes = Encoding.Default.GetBytes(dwEnrollNumber.ToString());
                Array.Copy(bytes, idwPIN2, bytes.Length);
                dwOption = SSR_GetPIN1(idwPIN2);
                idwValue[0] = dwOption; idwValue[1] = UsrGrp;
            }
            else
            {
                idwValue[0] = GetPIN1(dwEnrollNumber);

                idwValue[1] = UsrGrp;
            }
          
            System.Array.Copy(BitConverter.GetBytes(idwValue[0]), 0, buffer, 0, 4);
            System.Array.Copy(BitConverter.GetBytes(idwValue[1]), 0, buffer, 4, 4);


            myInterface.SendCmd(ref CommandLength, buffer, 8, 5,WaitTimeForACommand);

            if (CommandLength != 2000)
            {
                m_LastError = -2;
                return false;
            }
 
            m_LastError = 1;
            return true;
        }

        /// <summary>
        /// Every path of Z_SetUserGroup sets m_LastError, so checking it here stands in for the
        /// bool that is discarded.
        /// </summary>
        public bool SetUserGroup(int dwMachineNumber, int dwEnrollNumber, int UserGrp)
        {
            Z_SetUserGroup(dwEnrollNumber, UserGrp);
            if (1 == m_LastError)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Sends the internal PIN with command 21 and reads the user's group from the first reply
        /// byte, so the result is 0..255.
        /// </summary>
        private bool Z_GetUserGroup(int PIN, ref int UsrGrp)
        {
            UInt16 cmdLength = 21;

            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }

            byte[] idwPIN2 = new byte[30];


            if (Is_TFTMachine != 0)
            {
                byte[] bytes = Encoding.Default.GetBytes(PIN.ToString());
                Array.Copy(bytes, idwPIN2, bytes.Length);
                // UsrGrp is used here to carry the PIN into the request; after success it holds
                // the group byte the terminal replied with.
                UsrGrp = SSR_GetPIN1(idwPIN2);
            }
            else
            {
                UsrGrp = GetPIN1(PIN);
            }
            byte[] buffer = new byte[8];
            byte[] result = BitConverter.GetBytes(UsrGrp);
            Array.Copy(result, buffer, 4);
            myInterface.SendCmd(ref cmdLength, buffer, 4, 4, WaitTimeForACommand);

            if (cmdLength != 2000)
            {
                m_LastError = -2;
                return false;
            }
            // If the command fails after the PIN lookup, UsrGrp is left holding the internal PIN
            // rather than its original value.
            UsrGrp = buffer[0];
            m_LastError = 1;
            return true;
        }

        /// <summary>
        /// Relies on m_LastError from Z_GetUserGroup, which is set on each of its paths.
        /// </summary>
        public bool GetUserGroup(int dwMachineNumber, int dwEnrollNumber, ref int UserGrp)
        {
            Z_GetUserGroup(dwEnrollNumber, ref UserGrp);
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
        /// Sends a group's time-zone array through SetTZs with command 26.
        /// </summary>
        private int Z_SetGroupTZs(int tzindex, int[] TzArray)
        {
            UInt16 CommandLength = 26;

            return (SetTZs(ref CommandLength, tzindex, TzArray));
        }

        /// <summary>
        /// Unlike SetUserTZStr, this parsing accepts fewer than four numbers and drops zero fields:
        /// "1:2" sends {1, 2, 0}. Null text makes GetByteCount throw ArgumentNullException.
        /// </summary>
        public bool SetGroupTZStr(int dwMachineNumber, int GroupIndex, string TZs)
        {
            int[] TzArray;
            byte[] TZStr;

            TzArray = new int[10];
            // TZStr holds the encoded text and a terminating 0 byte.
            TZStr = new byte[Encoding.Default.GetByteCount(TZs) + 1];

            System.Array.Copy(Encoding.Default.GetBytes(TZs), TZStr, TZStr.Length - 1);

            ExtractTZs(TZStr, TzArray);

            m_LastError = Z_SetGroupTZs(GroupIndex, TzArray);

            if (1 == m_LastError)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Reads a group's zones with command 25, passing the group index in place of a PIN. Slots
        /// 0-2 are zeroed first, and the more-data flag is discarded.
        /// </summary>
        private int Z_GetGroupTZs(int tzindex, int[] TzArray)
        {
            UInt16 CommandLength = 25;
            TzArray[0] = 0;
            TzArray[1] = 0;
            TzArray[2] = 0;
            int morerd = 0;
            return GetTZs(ref CommandLength, tzindex, TzArray, ref morerd);
        }

    }
}
