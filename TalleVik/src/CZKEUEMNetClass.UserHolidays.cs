/*
 * Stores and reads per-user pairs of packed start/finish date-time values on a connected device,
 * and also sends a one-shot lock command. The setters check fixed-width date strings and pack each
 * one into a 32-bit value: two-digit year from bit 25, month from bit 21, day from bit 16, hour
 * from bit 11, minute from bit 5 and seconds in the low bits. They pass both values to
 * Z_SetUserHoliday, which sends command 1720 with a 0-based slot. The getters go through
 * Z_GetUserHoliday, which sends command 1721 and receives 24 start and 24 finish values, but
 * returns only the pair at the shared HolidayIndex counter before advancing it. A full read is
 * ReadUserHoliday_Spa, which sets the counter to 0, followed by getter calls until one returns
 * false. Results go to m_LastError: 1 success, 4 bad argument, -1 not connected, -2 reply flag
 * other than 2000, 0 where a wrapper replaces a lower-level failure; the Ex getters use named SDK
 * constants instead.
 */
using System;
using System.Text;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        #region OpenLock
        /// <summary>
        /// Sends command 1710 with no payload. Returns -1 when not connected, 1 when the device
        /// answers with flag 2000, and -2 for any other reply flag.
        /// </summary>
        private int Z_OpenLock()
        {
            ushort Flag;

            int ret;

            Flag = 1710;
            if (!Connected)
                return -1;
            // SendCmd writes the device's reply code back into Flag, so the check below reads the
            // answer and not the 1710 that was sent. This command waits 1000 longer than the usual
            // WaitTimeForACommand.
            ret = myInterface.SendCmd(ref Flag, null, 0, 0, WaitTimeForACommand + 1000);
            if (2000 != Flag)
                return -2;
            else
                return 1;
        }
        //-------------------------------------------------------------------------
        public bool OpenLock()
        {
            // The raw result code is kept in m_LastError, so after a false return the caller can
            // tell -1 (not connected) from -2 (device refused).
            m_LastError = Z_OpenLock();
            if (1 == m_LastError)
                return true;
            else
                return false;
        }
        #endregion

        #region SetUserHoliday_Spa
        /// <summary>
        /// Takes dates shaped like "yyyy-MM-dd" and stores them with a zero time in slot 1, the
        /// device's slot 0. It reads digits at fixed offsets and does not check that they are
        /// digits or in range, so a string of the right length with other characters still gets
        /// packed.
        /// </summary>
        public bool SetUserHoliday_Spa(int dwMachineNumber, int UserNo, string StartDate, string FinishDate)
        {
            uint Start;
            uint Finish;
            uint Year;
            uint Month;
            uint Day;

            // Any length other than 10 or a negative user number fails with code 4 before anything
            // is sent. A null string would throw here instead.
            if ((10 != StartDate.Length) || (10 != FinishDate.Length) || UserNo < 0)
            {
                m_LastError = 4;
                return false;
            }

            // Only bytes 0 to 9 are read. The 24-byte buffers keep those fixed-offset reads in
            // range whatever GetBytes returns for the ten characters.
            byte[] StartDateStr = new byte[24];
            byte[] FinishDateStr = new byte[24];
            Array.Copy(Encoding.Default.GetBytes(StartDate), StartDateStr, StartDate.Length);
            Array.Copy(System.Text.Encoding.Default.GetBytes(FinishDate), FinishDateStr, FinishDate.Length);

            // "2015-08-18" gives Year 2015, Month 8 and Day 18, packed as the getters decode them
            // (year - 2000 from bit 25, month from bit 21, day from bit 16, time 0).
            Year = (uint)((StartDateStr[0] - '0') * 1000 + (StartDateStr[1] - '0') * 100 + (StartDateStr[2] - '0') * 10 + (StartDateStr[3] - '0'));
            Month = (uint)(((StartDateStr[5] - '0') * 10) + (StartDateStr[6] - '0'));
            Day = (uint)(((StartDateStr[8] - '0') * 10) + (StartDateStr[9] - '0'));
            // Traced for the date in the comment above: 15<<25 is 503316480, 8<<21 is 16777216 and
            // 18<<16 is 1179648, so Start is 521273344. Only the last two year digits survive, so
            // 2015 and 2115 pack the same way.
            Start = ((Year % 100) << 25) | ((Month & 0x0F) << 21) | ((Day & 31) << 16);

            Year = (uint)((FinishDateStr[0] - '0') * 1000 + (FinishDateStr[1] - '0') * 100 + (FinishDateStr[2] - '0') * 10 + (FinishDateStr[3] - '0'));
            Month = (uint)(((FinishDateStr[5] - '0') * 10) + (FinishDateStr[6] - '0'));
            Day = (uint)(((FinishDateStr[8] - '0') * 10) + (FinishDateStr[9] - '0'));
            Finish = ((Year % 100) << 25) | ((Month & 0x0F) << 21) | ((Day & 31) << 16);

            // On failure m_LastError keeps the -1 or -2 that Z_SetUserHoliday set, because nothing
            // here overwrites it.
            if (Z_SetUserHoliday(UserNo, (int)Start, (int)Finish, 1))
            {
                m_LastError = 1;
                return true;
            }

            return false;
        }
        /// <summary>
        /// Same checks and packing as SetUserHoliday_Spa, done in int arithmetic, and also written
        /// to slot 1.
        /// </summary>
        public bool SSR_SetUserHoliday_Spa(int dwMachineNumber, int UserNo, string StartDate, string FinishDate)
        {
            int iStart;
            int iFinish;
            int iYear;
            int iMon;
            int iDay;

            if ((10 != StartDate.Length) || (10 != FinishDate.Length) || UserNo < 0)
            {
                m_LastError = 4;
                return false;
            }

            byte[] StartDateStr = new byte[24];
            byte[] FinishDateStr = new byte[24];
            Array.Copy(Encoding.Default.GetBytes(StartDate), StartDateStr, StartDate.Length);
            Array.Copy(System.Text.Encoding.Default.GetBytes(FinishDate), FinishDateStr, FinishDate.Length);

            iYear = (StartDateStr[0] - '0') * 1000 + (StartDateStr[1] - '0') * 100 + (StartDateStr[2] - '0') * 10 + (StartDateStr[3] - '0');
            iMon = ((StartDateStr[5] - '0') * 10) + (StartDateStr[6] - '0');
            iDay = ((StartDateStr[8] - '0') * 10) + (StartDateStr[9] - '0');
            iStart = ((iYear % 100) << 25) | ((iMon & 0x0F) << 21) | ((iDay & 0x1F) << 16);

            iYear = (FinishDateStr[0] - '0') * 1000 + (FinishDateStr[1] - '0') * 100 + (FinishDateStr[2] - '0') * 10 + (FinishDateStr[3] - '0');
            iMon = ((FinishDateStr[5] - '0') * 10) + (FinishDateStr[6] - '0');
            iDay = ((FinishDateStr[8] - '0') * 10) + (FinishDateStr[9] - '0');
            iFinish = ((iYear % 100) << 25) | ((iMon & 0x0F) << 21) | ((iDay & 0x1F) << 16);

            // Slot 1 here becomes device slot 0 inside Z_SetUserHoliday.
            if (Z_SetUserHoliday(UserNo, iStart, iFinish, 1))
            {
                m_LastError = 1;
                return true;
            }

            return false;
        }
        #endregion

        #region SetUserHolidayEx_Spa
        // 20150818 ADD SetUserHolidayEx_Spa
        public bool SetUserHolidayEx_Spa(int dwMachineNumber, int UserNo, string StartDate, string FinishDate, int HolidayIndex)
        {
            int Start;
            int Finish;

            int Year;
            int Month;
            int Day;
            int Hour;
            int Minute;
            int Second;
            Start = 0;
            Finish = 0;
            Year = 0;
            Month = 0;
            Day = 0;
            Hour = 0;
            Minute = 0;
            Second = 0;
            // Expects "yyyy-MM-dd HH:mm:ss", which is the same 19-character shape the getters
            // produce, so a string read back can be passed in again. HolidayIndex must be 1 to 24,
            // or the call fails with code 4.
            if ((19 != StartDate.Length) || (19 != FinishDate.Length) || UserNo < 0 || (HolidayIndex > 24 || HolidayIndex<1))
            {
                m_LastError = 4;
                return false;
            }

            byte[] StartDateStr = new byte[24];
            byte[] FinishDateStr = new byte[24];
            Array.Copy(Encoding.Default.GetBytes(StartDate), StartDateStr, StartDate.Length);
            Array.Copy(Encoding.Default.GetBytes(FinishDate), FinishDateStr, FinishDate.Length);

            // Only year digits 2 and 3 are used: "2015" gives 15, and the getters add 2000 back.
            // Example: "2015-08-18 09:30:00" packs to 503316480 + 16777216 + 1179648 + (9<<11 =
            // 18432) + (30<<5 = 960) = 521292736.
            Year = (StartDateStr[2] - '0') * 10 + (StartDateStr[3] - '0');
            Month = ((StartDateStr[5] - '0') * 10) + (StartDateStr[6] - '0');
            Day = ((StartDateStr[8] - '0') * 10) + (StartDateStr[9] - '0');
            Hour = (StartDateStr[11] - '0') * 10 + (StartDateStr[12] - '0');
            Minute = (StartDateStr[14] - '0') * 10 + (StartDateStr[15] - '0');
            Second = (StartDateStr[17] - '0') * 10 + (StartDateStr[18] - '0');
            // The field widths are year 8 bits, month 4, day 5, hour 5 and minute 6. Month 12 fits
            // in 4 bits and minute 59 fits in 6. Day and hour sit at bits 16 and
            // 11, so any decode must use the same shifts.
            Start = ((Year & 0xFF) << 25) | ((Month & 0x0F) << 21) | ((Day & 31) << 16) | ((Hour & 31) << 11) | ((Minute & 63) << 5) | (Second & 31);

            Year = (FinishDateStr[2] - '0') * 10 + (FinishDateStr[3] - '0');
            Month = ((FinishDateStr[5] - '0') * 10) + (FinishDateStr[6] - '0');
            Day = ((FinishDateStr[8] - '0') * 10) + (FinishDateStr[9] - '0');
            Hour = (FinishDateStr[11] - '0') * 10 + (FinishDateStr[12] - '0');
            Minute = (FinishDateStr[14] - '0') * 10 + (FinishDateStr[15] - '0');
            Second = (FinishDateStr[17] - '0') * 10 + (FinishDateStr[18] - '0');
            Finish = ((Year & 0xFF) << 25) | ((Month & 0x0F) << 21) | ((Day & 31) << 16) | ((Hour & 31) << 11) | ((Minute & 63) << 5) | (Second & 31);
            
            // The caller's 1-based index is passed unchanged; Z_SetUserHoliday converts it to
            // 0-based.
            if (Z_SetUserHoliday(UserNo, Start, Finish, HolidayIndex))
            {
                m_LastError = 1;
                return true;
            }
            return false;
        }
        /// <summary>
        /// Same as SetUserHolidayEx_Spa: the same length and index checks, the same two-digit year
        /// and the same bit layout.
        /// </summary>
        public bool SSR_SetUserHolidayEx_Spa(int dwMachineNumber, int UserNo, string StartDate, string FinishDate, int HolidayIndex)
        {
            int Start;
            int Finish;
            int iYear;
            int iMon;
            int iDay;
            int iHour;
            int iMin;
            int iSec;
            if ((19 != StartDate.Length) || (19 != FinishDate.Length) || UserNo < 0 || (HolidayIndex > 24 || HolidayIndex < 1))
            {
                m_LastError = 4;
                return false;
            }
            byte[] StartDateStr = new byte[24];
            byte[] FinishDateStr = new byte[24];
            Array.Copy(System.Text.Encoding.Default.GetBytes(StartDate), StartDateStr, StartDate.Length);
            Array.Copy(Encoding.Default.GetBytes(FinishDate), FinishDateStr, FinishDate.Length);

            iYear = (StartDateStr[2] - '0') * 10 + (StartDateStr[3] - '0');
            iMon = (StartDateStr[5] - '0') * 10 + (StartDateStr[6] - '0');
            iDay = (StartDateStr[8] - '0') * 10 + (StartDateStr[9] - '0');
            iHour = (StartDateStr[11] - '0') * 10 + (StartDateStr[12] - '0');
            iMin = (StartDateStr[14] - '0') * 10 + (StartDateStr[15] - '0');
            iSec = (StartDateStr[17] - '0') * 10 + (StartDateStr[18] - '0');
            Start = ((iYear & 0xFF) << 25) | ((iMon & 0x0F) << 21) | ((iDay & 0x1F) << 16) | ((iHour & 31) << 11) | ((iMin & 63) << 5) | (iSec & 31);

            iYear = (FinishDateStr[2] - '0') * 10 + (FinishDateStr[3] - '0');
            iMon = (FinishDateStr[5] - '0') * 10 + (FinishDateStr[6] - '0');
            iDay = (FinishDateStr[8] - '0') * 10 + (FinishDateStr[9] - '0');
            iHour = (FinishDateStr[11] - '0') * 10 + (FinishDateStr[12] - '0');
            iMin = (FinishDateStr[14] - '0') * 10 + (FinishDateStr[15] - '0');
            iSec = (FinishDateStr[17] - '0') * 10 + (FinishDateStr[18] - '0');
            Finish = ((iYear & 0xFF) << 25) | ((iMon & 0x0F) << 21) |  ((iDay & 0x1F) << 16) |((iHour & 31) << 11) | ((iMin & 63) << 5) | (iSec & 31);

            if (Z_SetUserHoliday(UserNo, Start, Finish, HolidayIndex))
            {
                m_LastError = 1;
                return true;
            }
    
            return false;
        }
        #endregion

        #region Z_SetUserHoliday
        /// <summary>
        /// Packs one user's start/finish pair into a TUserHoliday, serializes it and sends it with
        /// command 1720. Returns true only when the reply flag is 2000; sets m_LastError to 1, -2
        /// or -1 (not connected) to match.
        /// </summary>
        private bool Z_SetUserHoliday(int UserNo, int Start, int Finish, int Index)
        {

            TUserHoliday UserHoliday = new TUserHoliday();
            UserHoliday.PIN = UserNo;
            UserHoliday.Start = Start;
            UserHoliday.Finish = Finish;

          
            // Callers pass 1 to 24, so the device gets 0 to 23.
            UserHoliday.Index = (Index - 1);

            int size;
            // The marshalled size of the struct sets both the buffer length and the byte counts
            // passed to SendCmd, so the buffer and the struct layout always agree.
            size = System.Runtime.InteropServices.Marshal.SizeOf(UserHoliday);

            byte[] buff = new byte[size];
            Array.Copy(RawSerialize(UserHoliday), buff, System.Runtime.InteropServices.Marshal.SizeOf(UserHoliday));

            ushort Flag;

            Flag = 1720;

            if (Connected)
            {
                // The same struct size is given as send length and reply length. Only the returned
                // Flag is checked; nothing in buff is read after the call.
                myInterface.SendCmd(ref Flag, buff, System.Runtime.InteropServices.Marshal.SizeOf(UserHoliday), System.Runtime.InteropServices.Marshal.SizeOf(UserHoliday), WaitTimeForACommand);
                if (Flag != 2000)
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
            else
            {
                m_LastError = -1;
                return false;
            }
        }
        #endregion
        #region GetUserHoliday_Spa
        /// <summary>
        /// Returns the pair at the current HolidayIndex as "yyyy-MM-dd HH:mm:ss" strings, and each
        /// successful call moves on to the next slot. It still returns true for a slot whose values
        /// are not both positive, but sets both strings to "".
        /// </summary>
        public bool GetUserHoliday_Spa(int dwMachineNumber, int UserNo, ref string StartDate, ref string FinishDate)
        {
            int Start;
            int Finish;
            int Year, Month, Day, Hour, Minute, Second;
            Start = 0;
            Finish = 0;
            if (UserNo < 0)
            {
                m_LastError = 4;
                return false;
            }
            // Each call sends a full 1721 request and receives all 24 pairs again, yet keeps only
            // one slot.
            if (Z_GetUserHoliday(UserNo, ref Start, ref Finish))
            {
                // A zero value is taken as an unset slot. A negative value, which has bit 31 set,
                // is also shown as empty.
                if ((Start > 0) && (Finish > 0))
                {
                    //Start
                    Year = ((Start >> 25) & 0xFFFF) + 2000;
                    // Decoding 521292736: >>25 gives 15, so the year is 2015. Then (>>21)&15 is 8,
                    // (>>16)&31 is 18, (>>11)&31 is 9, (>>5)&63 is 30 and &31 is 0, which formats
                    // as "2015-08-18 09:30:00".
                    Month = (Start >> 21) & 0x0F;
                    Day = (Start >> 16) & 31;
                    Hour = (Start >> 11) & 31;
                    Minute = (Start >> 5) & 63;
                    Second = Start & 31;

                    StartDate = string.Format("{0:D4}-{1:D2}-{2:D2} {3:D2}:{4:D2}:{5:D2}", Year, Month, Day, Hour, Minute, Second);

                    //Finish
                    Year = ((Finish >> 25) & 0xFFFF) + 2000;
                    Month = ((Finish >> 21) & 0x0F);
                    Day = (Finish >> 16) & 31;
                    Hour = ((Finish >> 11) & 31);
                    Minute = (Finish >> 5) & 63;
                    Second = Finish & 31;

                    FinishDate = string.Format("{0:D4}-{1:D2}-{2:D2} {3:D2}:{4:D2}:{5:D2}", Year, Month, Day, Hour, Minute, Second);
                }
                else
                {
                    // Empty strings still count as success, so an enumerating caller has to skip
                    // them itself.
                    StartDate = "";
                    FinishDate = "";
                }
                m_LastError = 1;
                return true;
            }
            else
            {
                // This replaces the -1, -2 or 0 that Z_GetUserHoliday set, so the caller cannot
                // tell a finished enumeration from a failed request.
                m_LastError = 0;
                return false;
            }
        
        }
        #endregion
        #region SSR_GetUserHoliday_Spa
        /// <summary>
        /// Same slot-by-slot read and decoding as GetUserHoliday_Spa, with the same empty-string
        /// result for unset slots.
        /// </summary>
        public bool SSR_GetUserHoliday_Spa(int dwMachineNumber, int UserNo, ref string StartDate, ref string FinishDate)
        {
            int iStart;
            int iFinish;
            int iYear, iMon, iDay, iHour, iMin, iSec;
            iStart = 0;
            iFinish = 0;
            if (UserNo < 0)
            {
                m_LastError = 4;
                return false;
            }
            if (Z_GetUserHoliday(UserNo, ref iStart, ref iFinish))
            {
                if ((iStart > 0) && (iFinish > 0))
                {
                    iYear = ((iStart >> 25) & 0xFFFF) + 2000;
                    iMon = (iStart >> 21) & 0x0F;
                    iDay = (iStart >> 16) & 0x1F;
                    iHour = (iStart >> 11) & 31;
                    iMin = (iStart >> 5) & 63;
                    iSec = iStart & 31;

                    StartDate = string.Format("{0:D4}-{1:D2}-{2:D2} {3:D2}:{4:D2}:{5:D2}", iYear, iMon, iDay, iHour, iMin, iSec);

                    iYear = ((iFinish >> 25) & 0xFFFF) + 2000;
                    iMon = (iFinish >> 21) & 0x0F;
                    iDay = (iFinish >> 16) & 31;
                    iHour = (iFinish >> 11) & 31;
                    iMin = (iFinish >> 5) & 63;
                    iSec = iFinish & 31;

                    FinishDate = string.Format("{0:D4}-{1:D2}-{2:D2} {3:D2}:{4:D2}:{5:D2}", iYear, iMon, iDay, iHour, iMin, iSec);
                }
                else
                {
                    StartDate = "";
                    FinishDate = "";
                }
                m_LastError = 1;
                return true;
            }
            else
            {
                m_LastError = 0;
                return false;
            }
        }
        #endregion
        #region GetUserHolidayEx_Spa
        //20150826 ADD GetUserHolidayEx_Spa
        public bool GetUserHolidayEx_Spa(int dwMachineNumber, int UserNo, ref string StartDate, ref string FinishDate, ref int HolidayIndex)
        {
            // Like GetUserHoliday_Spa, but it also reports which 1-based slot was read and sets
            // m_LastError from the SDK's named constants instead of 1 and 0.
            int Start = 0;
            int Finish = 0;
            int Year, Month, Day, Hour, Minute, Second;
            if ((UserNo < 0))
            {
                m_LastError = (int)CZKEMClass.ZK_ERRORE_CodeFromSDK.ERROR_COMMAND_ACK;
                return false;
            }
            if (Z_GetUserHoliday(UserNo, ref Start, ref Finish))
            {
                // Start's year is masked with 0xFF and Finish's with 0xFFFF. For a positive int,
                // >>25 leaves at most 6 bits, so both masks give the same year.
                if ((Start > 0) && (Finish > 0))
                {
                    //Start
                    Year = ((Start >> 25) & 0xFF)+2000;
                    Month = (Start >> 21) & 0x0F;
                    Day = (Start >> 16) & 31;
                    Hour = (Start >> 11) & 31;
                    Minute = (Start >> 5) & 63;
                    Second = Start & 31;

                    StartDate = string.Format("{0:D4}-{1:D2}-{2:D2} {3:D2}:{4:D2}:{5:D2}", Year, Month, Day, Hour, Minute, Second);

                    //Finish
                    Year = ((Finish >> 25) & 0xFFFF) + 2000;
                    Month = ((Finish >> 21) & 0x0F);
                    Day = (Finish >> 16) & 31;
                    Hour = ((Finish >> 11) & 31);
                    Minute = (Finish >> 5) & 63;
                    Second = Finish & 31;

                    FinishDate = string.Format("{0:D4}-{1:D2}-{2:D2} {3:D2}:{4:D2}:{5:D2}", Year, Month, Day, Hour, Minute, Second);
                    // The caller receives the 1-based number of the slot just read; Z_GetUserHoliday
                    // has already advanced the counter to the next slot.
                    HolidayIndex=this.HolidayIndex;
                }
                // When either value is not positive, StartDate, FinishDate and HolidayIndex keep
                // whatever the caller passed in. GetUserHoliday_Spa clears the strings in that
                // case.
                m_LastError = (int)CZKEMClass.ZK_ERRORE_CodeFromSDK.RUNNING_OK;
                return true;
            }
            else
            {
                m_LastError = (int)CZKEMClass.ZK_ERRORE_CodeFromSDK.ERROR_COMMAND_ACK;
                return false;
            }
        }
        /// <summary>
        /// Same behaviour as GetUserHolidayEx_Spa, including leaving the ref arguments untouched
        /// for an unset slot.
        /// </summary>
        public bool SSR_GetUserHolidayEx_Spa(int dwMachineNumber, int UserNo, ref string StartDate, ref string FinishDate, ref int HolidayIndex)
        {
            int iStart = 0;
            int iFinish = 0;
            int iYear, iMon, iDay, iHour, iMin, iSec;
            if ((UserNo < 0))
            {
                m_LastError = (int)CZKEMClass.ZK_ERRORE_CodeFromSDK.ERROR_COMMAND_ACK;
                return false;
            }
            if (Z_GetUserHoliday(UserNo, ref iStart, ref iFinish))
            {
                if ((iStart > 0) && (iFinish > 0))
                {
                    iYear = ((iStart >> 25) & 0xFF) + 2000;
                    iMon = (iStart >> 21) & 0x0F;
                    iDay = (iStart >> 16) & 31;
                    iHour = (iStart >> 11) & 31;
                    iMin = (iStart >> 5) & 63;
                    iSec = iStart & 31;

                    StartDate = string.Format("{0:D4}-{1:D2}-{2:D2} {3:D2}:{4:D2}:{5:D2}", iYear, iMon, iDay, iHour, iMin, iSec);

                    iYear = ((iFinish >> 25) & 0xFFFF) + 2000;
                    iMon = ((iFinish >> 21) & 0x0F);
                    iDay = (iFinish >> 16) & 31;
                    iHour = ((iFinish >> 11) & 31);
                    iMin = (iFinish >> 5) & 63;
                    iSec = iFinish & 31;

                    FinishDate = string.Format("{0:D4}-{1:D2}-{2:D2} {3:D2}:{4:D2}:{5:D2}", iYear, iMon, iDay, iHour, iMin, iSec);
                    // The 1-based number of the slot just read; the counter is already advanced.
                    HolidayIndex = this.HolidayIndex;
                }
                m_LastError = (int)CZKEMClass.ZK_ERRORE_CodeFromSDK.RUNNING_OK;
                return true;
            }
            else
            {
                m_LastError = (int)CZKEMClass.ZK_ERRORE_CodeFromSDK.ERROR_COMMAND_ACK;
                return false;
            }
        }
        #endregion

        #region Z_GetUserHoliday
        /// <summary>
        /// Fetches the whole record for UserNo and returns through Start and Finish only the pair
        /// at this.HolidayIndex (0 to 23), then increments that index. The counter is shared by all
        /// users, so ReadUserHoliday_Spa should come first for a new user. A reply flag other than
        /// 2000 leaves the counter as it was, so the next call asks for the same slot again.
        /// </summary>
        private bool Z_GetUserHoliday(int UserNo, ref int Start, ref int Finish)
        {
            TUserHolidayEx HolidayEx = new TUserHolidayEx();
            TUserHolidayEx_Aux HolidayTemp = new TUserHolidayEx_Aux();

            // The buffer is the marshalled size of TUserHolidayEx plus 2, plus 190 more below.
            // That is enough for the reads below, which reach byte 195.
            int size = System.Runtime.InteropServices.Marshal.SizeOf(HolidayEx) + 2;

            ushort Flag;

            Flag = 1721;

            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }

            // Reads happen only while the slot counter is at most 23. Past that, the
            // counter goes back to 0 and false is returned with m_LastError 0, which ends an
            // enumeration started by Z_ReadUserHoliday.
            if (this.HolidayIndex <= 23)
            {
                // A fresh buffer is made for each request. Its first 4 bytes carry UserNo as the
                // command payload.
                HolidayBuf = new byte[size + 190];
                System.Array.Copy(BitConverter.GetBytes(UserNo), HolidayBuf, 4);

                // HolidayBuf is both the request and the reply buffer, so after this call it holds
                // the device's data and no longer the user number.
                myInterface.SendCmd(ref Flag, HolidayBuf, size + 190, size + 190, WaitTimeForACommand);
                if (Flag != 2000)
                {
                    m_LastError = -2;
                    return false;
                }

                int size_;
                size_ = size + 190;
                byte[] buff = new byte[size_];
      
                int i;
                int n = 0;
                // Only the low byte of the reply's first word is copied into PIN.
                HolidayEx.PIN = HolidayBuf[0];
                buff[0] = HolidayBuf[0];
                // Bytes 4 to 99 hold 24 start values, 4 bytes each. Each one is placed at offsets
                // 4 to 7 of buff and read back through TUserHolidayEx_Aux's Start field.
                for (i = 4; i < 100; i += 4)
                {
                    buff[4] = HolidayBuf[i];
                    buff[5] = HolidayBuf[i + 1];
                    buff[6] = HolidayBuf[i + 2];
                    buff[7] = HolidayBuf[i + 3];
                    HolidayTemp = (TUserHolidayEx_Aux)RawDeserialize(buff, 0, typeof(TUserHolidayEx_Aux));
                    HolidayEx.Start[n] = HolidayTemp.Start;
                    // This runs on every pass, but only the value from the last pass is kept, and
                    // by then all 24 entries are filled. The result is the entry at HolidayIndex.
                    Start = HolidayEx.Start[HolidayIndex];
                    n++;
                }
                n = 0;
                // Bytes 100 to 195 hold the 24 finish values. They go through offsets 8 to 11 of
                // buff and the Finish field, in the same slot order as the starts.
                for (i = 100; i < 196; i += 4)
                {
                    buff[8] = HolidayBuf[i];
                    buff[9] = HolidayBuf[i + 1];
                    buff[10] = HolidayBuf[i + 2];
                    buff[11] = HolidayBuf[i + 3];
                    HolidayTemp = (TUserHolidayEx_Aux)RawDeserialize(buff, 0, typeof(TUserHolidayEx_Aux));
                    HolidayEx.Finish[n] = HolidayTemp.Finish;
                    Finish = HolidayEx.Finish[HolidayIndex];
                    n++;
                }

                // The counter moves on only after a successful reply, so slot 0 is reported by the
                // Ex getters as index 1.
                HolidayIndex++;
                m_LastError = 1;
                return true;
            }
            else
            {
                m_LastError = 0;
                // The reset means the next getter call starts at slot 0 again, even without a new
                // ReadUserHoliday_Spa.
                this.HolidayIndex = 0;
                return false;
            }
        }
        #endregion

        #region //ReadUserHoliday_Spa
        /// <summary>
        /// Sends the 1721 request for UserNo and, on success, resets the slot counter so that later
        /// getter calls begin at slot 0. Any failure becomes m_LastError 0.
        /// </summary>
        public bool ReadUserHoliday_Spa(int dwMachineNumber, int UserNo)
        {
            if (UserNo < 0)
            {
                m_LastError = 4;
                return false;
            }

            if (Z_ReadUserHoliday(UserNo))
            {
                m_LastError = 1;
            }
            else
            {
                // The -1 or -2 set by Z_ReadUserHoliday is replaced with 0 here.
                m_LastError = 0;
                return false;
            }
            return true;
        }
        /// <summary>
        /// Same as ReadUserHoliday_Spa: it starts an enumeration and reports failure as m_LastError
        /// 0.
        /// </summary>
        public bool SSR_ReadUserHoliday_Spa(int dwMachineNumber, int UserNo)
        {
            if (UserNo < 0)
            {
                m_LastError = 4;
                return false;
            }

            if (Z_ReadUserHoliday(UserNo))
            {
                m_LastError = 1;
                return true;
            }
            else
            {
                m_LastError = 0;
            }
                return false;
        }
        #endregion
        #region Z_ReadUserHoliday

        /// <summary>
        /// Sends command 1721 with just the 4-byte user number, for both sending and receiving, and
        /// ignores any returned data. Its effect is to check the device answers with 2000 and to
        /// reset HolidayIndex.
        /// </summary>
        private bool Z_ReadUserHoliday(int UserNo)
        {
            ushort Flag;

            Flag = 1721;

            if (Connected)
            {
                // HolidayBuf is replaced by a 4-byte array here. Z_GetUserHoliday allocates its
                // own larger buffer for each read, so it does not depend on this one.
                HolidayBuf = BitConverter.GetBytes(UserNo);
                myInterface.SendCmd(ref Flag, HolidayBuf, 4, 4, WaitTimeForACommand);

                if (Flag != 2000)
                {
                    m_LastError = -2;
                    return false;
                }
                else
                {
                    // Only a successful reply resets the counter; a failed one leaves an
                    // enumeration in progress where it was.
                    HolidayIndex = 0;
                    m_LastError = 1;
                    return true;
                }
            }
            else
            {
                m_LastError = -1;
                return false;
            }

        }
        #endregion


        #region DeleteUserHoliday_Spa
        /// <summary>
        /// Rejects a negative user number with code 4. Otherwise it reports Z_DelUserHoliday's
        /// result as m_LastError 1 or 0.
        /// </summary>
        public bool DeleteUserHoliday_Spa(int dwMachineNumber, int UserNo)
        {
            if (UserNo < 0)
            {
                m_LastError = 4;
                return false;
            }
            // The second argument is passed as 0.
            if (Z_DelUserHoliday(UserNo, 0))
            {
                m_LastError = 1;
                return true;
            }
            else
            {
                m_LastError = 0;
                return false;
            }
        }
        #endregion
    }
}
