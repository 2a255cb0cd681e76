/*
 * Sends device commands for the LCD, for profile and job-cost short keys, and for their state
 * rules. Each public method stores a private Z_ helper's result code in m_LastError and turns that
 * code into a bool. The helpers follow one pattern: return -1 when not connected, pack a request
 * buffer, and send it through myInterface.SendCmd. They return -2 unless the reply code comes back
 * as 2000; otherwise they unpack the buffer that SendCmd filled in place. Short-key IDs go out
 * incremented by one, and short-key and state-name text read back is decoded with the default
 * encoding, stripped of fixed sequences and cut at the first NUL.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        #region LCD Dispaly
        /// <summary>
        /// Packs an LCD write into a 100-byte request: byte 0 holds ID, byte 1 ShowTextLen, byte 2
        /// stays zero, and the text starts at offset 3. The sent length is 3 + ShowText.Length + 1,
        /// capped at 100. For a 10-byte text that is 14, so 10 bytes are copied and byte 13 stays
        /// zero. A 200-byte text is capped to 100, and 97 bytes are copied.
        /// </summary>
        private int Z_WriteLCD(int ID, int ShowTextLen, ref byte[] ShowText)
        {

            if (!Connected)
                return -1;

            ushort nCommand = 66;
            byte[] pInBuf = new byte[100];
            int InBufLen = 3;   //One byte for ID, one byte for text length and one reserved byte

            InBufLen = InBufLen + ShowText.Length + 1;
            if (InBufLen > 100)
                InBufLen = 100;

            pInBuf[0] = (byte)ID;
            pInBuf[1] = (byte)ShowTextLen;
            // Math.Min keeps the copy inside the capped length, so it never runs past the 100-byte
            // buffer.
            Array.Copy(ShowText, 0, pInBuf, 3, Math.Min(ShowText.Length, InBufLen - 3));

            // SendCmd rewrites nCommand with the device's reply code; 2000 is the only code
            // treated as success here.
            myInterface.SendCmd(ref nCommand, pInBuf, 100, InBufLen, (WaitTimeForACommand));
           
            if (nCommand != 2000)
                return -2;

            return 1;
        }
        //To clear the display content of the LCD
        public bool ClearLCD()
        {
            if (!Connected)
                return false;

            // m_LastError keeps the helper's code (1, -1 or -2) so callers can see why false came
            // back.
            m_LastError = Z_ClearLCD();
            if (m_LastError == 1)
                return true;
            else
                return false;
        }

        private int Z_ClearLCD()
        {
            if (!Connected)
                return -1;

            ushort nCommand = 67;
            // The clear command carries no payload, so a null buffer with zero lengths is sent.
            myInterface.SendCmd(ref nCommand, null, 0, 0, (WaitTimeForACommand));
            if (nCommand != 2000)
                return -2;

            return 1;
        }
        #endregion

        #region COST TASK SHORKET KEY
        /// <summary>
        /// Negative IDs are rejected with error 4 before any device call. On success the reply is
        /// decoded with the default encoding, and the DELE_01 character and several fixed sequences
        /// are removed. The text is then cut at its first NUL, so a reply of "ABC" followed by zero
        /// padding yields "ABC".
        /// </summary>
        public bool SSR_GetProfShortkey(int ShortKeyID, ref string ShortKeyFun)
        {
            byte[] buf = new byte[MAX_TASK_NAME_LEN];

            if (ShortKeyID < 0)
            {
                m_LastError = 4;
                return false;
            }
			
			m_LastError = Z_SSR_GetProfShortKey(ShortKeyID, buf);
			if (1 == m_LastError)
			{
				ShortKeyFun = Encoding.Default.GetString(buf).Replace(ZK_Const.DELE_01.ToString(), "");
				ShortKeyFun = ShortKeyFun.Replace("u\u000C\u0090É\u0004\u00A0Ø‡", "");
				ShortKeyFun = ShortKeyFun.Replace("¥", "");
				ShortKeyFun = ShortKeyFun.Replace("*v,", "");
				// The cut runs after the removals, so it drops the zero padding and anything
				// behind it.
				if (ShortKeyFun.IndexOf('\0') != -1) {
					ShortKeyFun = ShortKeyFun.Remove(ShortKeyFun.IndexOf('\0'));
				}
				return true;
			}
			return false;
        }
        private int Z_SSR_GetProfShortKey(int ShortKeyID, byte[] ShortKeyFun)
        {
            ushort CMD;
            byte[] DataPack;

            if (!Connected)
                return -1;

            DataPack = new byte[128];

            //Init the sends command
            int nInt = ShortKeyID + 1;
            // The request carries only the 4-byte ID, ShortKeyID + 1, so ID 0 goes out as 1. The
            // same 128-byte array receives the reply.
            Array.Copy(BitConverter.GetBytes(nInt), DataPack, sizeof(UInt32));

            CMD = 3009;

            // This request's timeout adds 3000 to the usual wait.
            myInterface.SendCmd(ref CMD, DataPack, 128, sizeof(UInt32), (WaitTimeForACommand + 3000));

            if (CMD != 2000)
                return -2;

            // Only the first MAX_TASK_NAME_LEN bytes of the reply are kept for the caller.
            Array.Copy(DataPack, ShortKeyFun, MAX_TASK_NAME_LEN);

            return 1;
        }

        /// <summary>
        /// Returns two strings: the task text, cleaned much like the profile key, and a custom name
        /// that is only cut at its first NUL.
        /// </summary>
        public bool SSR_GetJobCostShortkey(int ShortKeyID, ref string ShortKeyFun, ref string ShortKeyCustomName)
        {
            byte[] Task = new byte[MAX_TASK_NAME_LEN];
            byte[] Name = new byte[MAX_TASK_NAME_LEN];

            if (ShortKeyID < 0)
            {
                m_LastError = 4;
                return false;
            }

            m_LastError = Z_SSR_GetJobCostShortKey(ShortKeyID, Task, Name);
            if (1 == m_LastError)
            {
                // This path strips its own first sequence instead of DELE_01, then the same three
                // as the profile reader.
                ShortKeyFun = Encoding.Default.GetString(Task).Replace("ÿÿÿE¥çv", "");
                ShortKeyFun = ShortKeyFun.Replace("u\u000C\u0090É\u0004\u00A0Ø‡", "");
                ShortKeyFun = ShortKeyFun.Replace("¥", "");
                ShortKeyFun = ShortKeyFun.Replace("*v,", "");
				if (ShortKeyFun.IndexOf('\0') != -1) {
                    ShortKeyFun = ShortKeyFun.Remove(ShortKeyFun.IndexOf('\0'));
				}

                ShortKeyCustomName = Encoding.Default.GetString(Name);
				if (ShortKeyCustomName.IndexOf('\0') != -1) {
					ShortKeyCustomName = ShortKeyCustomName.Remove(ShortKeyCustomName.IndexOf('\0'));
				}
                return true;
            }
            return false;
        }

        private int Z_SSR_GetJobCostShortKey(int ShortKeyID, byte[] ShortKeyFun, byte[] ShortKeyCustomName)
        {
            ushort CMD;
            byte[] DataPack;

            if (!Connected)
                return -1;

            DataPack = new byte[128];
            int SendLen = sizeof(Int32);

            //Init the sends command
            int nInt = ShortKeyID + 1;
            Array.Copy(BitConverter.GetBytes(nInt), DataPack, sizeof(int));

            CMD = 3022;

            myInterface.SendCmd(ref CMD, DataPack, 128, SendLen, (WaitTimeForACommand + 3000));

            if (CMD != 2000)
                return -2;

            // The reply holds the task text in its first MAX_TASK_NAME_LEN bytes and the custom
            // name in the next MAX_TASK_NAME_LEN bytes.
            Array.Copy(DataPack, 0, ShortKeyFun, 0, MAX_TASK_NAME_LEN);
            Array.Copy(DataPack, MAX_TASK_NAME_LEN, ShortKeyCustomName, 0, MAX_TASK_NAME_LEN);

            return 1;
        }
        /// <summary>
        /// Encodes the text with the default encoding and hands the bytes to the helper, which
        /// places them after the 4-byte ID.
        /// </summary>
        public bool SSR_SetProfShortkey(int ShortKeyID, string ShortKeyFun)
        {
            byte[] Work = new byte[Encoding.Default.GetByteCount(ShortKeyFun)];

            Array.Copy(Encoding.Default.GetBytes(ShortKeyFun), Work, Work.Length);

            if (ShortKeyID < 0)
            {
                m_LastError = 4;
                return false;
            }

            m_LastError = Z_SSR_SetProfShortKey(ShortKeyID, Work);

            if (1 == m_LastError)
                return true;
            return false;
        }

        private int Z_SSR_SetProfShortKey(int ShortKeyID, byte[] ShortKeyFun)
        {
            ushort CMD;
            byte[] DataPack;

            if (!Connected)
                return -1;

            //Init the sends command
            int nInt = ShortKeyID + 1;
            DataPack = new byte[128];

            Array.Copy(BitConverter.GetBytes(nInt), DataPack, sizeof(Int32));

            // The text bytes follow the ID at offset 4; the rest of the new 128-byte buffer stays
            // zero and pads shorter text.
            Array.Copy(ShortKeyFun, 0, DataPack, sizeof(Int32), ShortKeyFun.Length);

            CMD = 3010;

            // The sent length is always 4 + MAX_TASK_NAME_LEN, whatever the text length, so the
            // device receives a fixed-size field.
            myInterface.SendCmd(ref CMD, DataPack, 128, sizeof(UInt32) + MAX_TASK_NAME_LEN, (3000 + WaitTimeForACommand));

            if (CMD != 2000)
                return -2;

            return 1;
        }

        /// <summary>
        /// Encodes both strings with the default encoding; the helper places them in two fixed
        /// fields of one request.
        /// </summary>
        public bool SSR_SetJobCostShortkey(int ShortKeyID, string ShortKeyFun, string ShortKeyCustomName)
        {
            byte[] Task = new byte[Encoding.Default.GetByteCount(ShortKeyFun)];
            byte[] Name = new byte[Encoding.Default.GetByteCount(ShortKeyCustomName)];

            Array.Copy(Encoding.Default.GetBytes(ShortKeyFun), Task, Task.Length);
            Array.Copy(Encoding.Default.GetBytes(ShortKeyCustomName), Name, Name.Length);

            if (ShortKeyID < 0)
            {
                m_LastError = 4;
                return false;
            }
            m_LastError = Z_SSR_SetJobCostShortKey(ShortKeyID, Task, Name);

            if (1 == m_LastError)
                return true;
            return false;
        }
        private int Z_SSR_SetJobCostShortKey(int ShortKeyID, byte[] ShortKeyFun, byte[] ShortKeyCustomName)
        {
            ushort CMD;
            byte[] DataPack;

            if (!Connected)
                return -1;

            DataPack = new byte[128];

            //Init the sends command
            int nInt = ShortKeyID + 1;
            
			// Layout: ID at 0, task text at 4, custom name at 4 + MAX_TASK_NAME_LEN. It is sent as
			// 4 + 2 * MAX_TASK_NAME_LEN bytes.
			Array.Copy(BitConverter.GetBytes(nInt), 0, DataPack, 0, 4);

            Array.Copy(ShortKeyFun, 0, DataPack, sizeof(UInt32), ShortKeyFun.Length);
            Array.Copy(ShortKeyCustomName, 0, DataPack, MAX_TASK_NAME_LEN + sizeof(UInt32), ShortKeyCustomName.Length);

            CMD = 3023;

            myInterface.SendCmd(ref CMD, DataPack, 128, sizeof(UInt32) + 2 * MAX_TASK_NAME_LEN, (3000 + WaitTimeForACommand));

            if (CMD != 2000)
                return -2;
            return 1;
        }
        #endregion

        #region Profile StateRule and Day Quantum
        /// <summary>
        /// Reads one state rule of a profile short key. The times, name and rule ID are gathered in
        /// locals and copied to the caller's parameters only when the helper returns 1.
        /// </summary>
        public bool SSR_GetProfStateRule(int ShortKeyID, int FirstRule, ref int StateRuleID, ref int Weekday, ref string StartTime, ref string EndTime, ref int StateCode, ref int WorkCode, ref string StateName, ref int SetDefault, ref int AllowPunch)
        {
            string startText = "";
            string endText = "";
            string nameText = "";

            int ruleID = 0;

            if (ShortKeyID < 0)
            {
                m_LastError = 4;
                return false;
            }

            m_LastError = Z_SSR_GetProfStateRule(ShortKeyID, FirstRule, ref ruleID, ref Weekday, ref startText, ref endText, ref StateCode, ref WorkCode, ref nameText, ref SetDefault, ref AllowPunch);

            if (1 == m_LastError)
            {
                StateRuleID = ruleID;
                // First removes a NUL followed by '?', then the same fixed sequences as the
                // short-key readers, then cuts at the first remaining NUL.
                StateName = nameText.Replace("\0?", "");
                StateName = StateName.Replace("ÿÿÿE¥çv", "");
                StateName = StateName.Replace("u\u000C\u0090É\u0004\u00A0Ø‡", "");
                StateName = StateName.Replace("¥", "");
                StateName = StateName.Replace("*v,", "");

                if (StateName.IndexOf('\0') != -1)
                {
                    StateName = StateName.Remove(StateName.IndexOf('\0'));
                }

                StartTime = startText;
                EndTime = endText;
                return true;
            }
            return false;
        }
        private int Z_SSR_GetProfStateRule(int ShortKeyID, int FirstRule, ref int StateRuleID, ref int Weekday, ref string StartTime, ref string EndTime, ref int StateCode, ref int WorkCode, ref string StateName, ref int SetDefault, ref int AllowPunch)
        {

            int nInt, nID;
            ushort CMD;
            _eu_shortkey Work = new _eu_shortkey();
            byte[] DataPack = new byte[1024];

            if (!Connected)
                return -1;

            nInt = ShortKeyID + 1;

            nID = FirstRule;
            // The 8-byte request is ShortKeyID + 1 at offset 0 and FirstRule at offset 4.
            Array.Copy(BitConverter.GetBytes(nInt), DataPack, sizeof(Int32));
            Array.Copy(BitConverter.GetBytes(nID), 0, DataPack, sizeof(Int32), sizeof(Int32));

            CMD = 3019;

            // A 1024-byte buffer receives the reply, which is read as one _eu_shortkey structure
            // from offset 0.
            myInterface.SendCmd(ref CMD, DataPack, 1024, 2 * sizeof(Int32), (1000 + WaitTimeForACommand));

            if (CMD != 2000)
            {
                return -2;
            }

            Work = (_eu_shortkey)RawDeserialize(DataPack, 0, typeof(_eu_shortkey));
            StateRuleID = Work.id;

            // from_time is minutes since midnight: 510 gives 8 and 30, producing "8:30". Minutes
            // are not zero-padded, so 485 becomes "8:5".
            int from_time_h = Work.from_time / 60;
            int from_time_m = Work.from_time - from_time_h * 60;
            StartTime = from_time_h + ":" + from_time_m;

            int to_time_h = Work.to_time / 60;
            int to_time_m = Work.to_time - to_time_h * 60;
            EndTime = to_time_h + ":" + to_time_m;

            // The whole showtext array is decoded, including any zero padding; the public wrapper
            // trims it.
            StateName = Encoding.Default.GetString(Work.showtext, 0, Work.showtext.Length);

            Weekday = Work.active_weekday;
            StateCode = (int)Work.att_code;
            WorkCode = Work.workcode_code;
            SetDefault = Work.set_default;
            AllowPunch = Work.allow_punch;

            return 1;
        }

		/// <summary>
		/// Accepts the rule only when Weekday is nonzero, StateCode is within 0..255 and StateName
		/// encodes to at most 32 bytes. Otherwise it stores error 4 and makes no device call.
		/// </summary>
		public bool SSR_SetProfStateRule(int ShortKeyID, int StateRuleID, int Weekday, string StartTime, string EndTime, int StateCode, int WorkCode, string StateName, int SetDefault, int AllowPunch)
        {

            if ((Weekday != 0) && (StateCode >= 0) && (StateCode <= 255) && (Encoding.Default.GetByteCount(StateName) <= 32))
            {

                byte[] Work = new byte[Encoding.Default.GetByteCount(StateName)];
                Array.Copy(Encoding.Default.GetBytes(StateName), Work, Work.Length);
                m_LastError = Z_SSR_SetProfStateRule(ShortKeyID, StateRuleID, Weekday, StartTime, EndTime, StateCode, WorkCode, Work, SetDefault, AllowPunch);
                if (1 == m_LastError)
                    return true;
                return false;
            }
            m_LastError = 4;
            return false;
        }
        private int Z_SSR_SetProfStateRule(int ShortKeyID, int StateRuleID, int Weekday, string StartTime, string EndTime, int StateCode, int WorkCode, byte[] StateName, int SetDefault, int AllowPunch)
        {

            int nInt = 0, nID = 0;
            int from_time_h = 0;
            int from_time_m = 0;
            int to_time_h = 0;
            int to_time_m = 0;
            ushort CMD;

            _eu_shortkey Work = new _eu_shortkey();
            byte[] DataPack = new byte[256];
            
			if (!Connected)
				return -1;

			nInt = ShortKeyID + 1;
			// Header: ShortKeyID + 1 at offset 0 and StateRuleID at offset 4; the serialized
			// structure follows at offset 8.
			nID = StateRuleID;

			Array.Copy(BitConverter.GetBytes(nInt), DataPack, sizeof(int));
			Array.Copy(BitConverter.GetBytes(nID), 0, DataPack, sizeof(int), sizeof(int));

			try
			{
				// Times are parsed as "H:M", so "08:30" gives 8 and 30. If parsing throws, the
				// hour and minute keep their zero defaults and the time is sent as 0:00.
				string[] tmpStr = StartTime.Split(':');
				from_time_h = Int32.Parse(tmpStr[0]);
				from_time_m = Int32.Parse(tmpStr[1]);
			}
			catch
			{
			}
			// Hours outside 0..23 or minutes outside 0..59 return 4, which the wrapper stores as
			// the error and reports as false.
			if ((from_time_h < 0) || (from_time_h > 23) || (from_time_m < 0) || (from_time_m > 59))
			{
				return 4;
			}

			try
			{
				string[] tmpStr = EndTime.Split(':');
				to_time_h = int.Parse(tmpStr[0]);
				to_time_m = int.Parse(tmpStr[1]);
			}
			catch
			{
			}
			if ((to_time_h < 0) || (to_time_h > 23) || (to_time_m < 0) || (to_time_m > 59))
			{
				return 4;
			}

			// The structure repeats the index and rule ID that are already in the 8-byte header.
			Work.shortkey_index = nInt;
			Work.id = nID;
			Work.active_weekday = Weekday;

			// Converts back to minutes since midnight: 8 * 60 + 30 = 510, the value the reader
			// divides apart.
			Work.from_time = from_time_h * 60 + from_time_m;
			Work.to_time = to_time_h * 60 + to_time_m;

			Work.att_code = (uint)StateCode;
			Work.workcode_code = WorkCode;

			Array.Copy(StateName, Work.showtext, StateName.Length);

			Work.set_default = SetDefault;
			Work.allow_punch = AllowPunch;

			// The serialized structure is placed after the 8-byte header.
			Array.Copy(RawSerialize(Work), 0, DataPack, 8, Marshal.SizeOf(Work));

			CMD = 3020;

			// Both the buffer size and the sent length are the structure size plus the 8-byte
			// header.
			myInterface.SendCmd(ref CMD, DataPack, Marshal.SizeOf(Work) + 8, Marshal.SizeOf(Work) + 8, WaitTimeForACommand);

			if (CMD != 2000)
				return -2;

            return 1;
        }

        /// <summary>
        /// Negative IDs return false with m_LastError set to 0. Any helper code other than 1 maps
        /// to false.
        /// </summary>
        public bool SSR_DelProfStateRule(int ShortKeyID, int StateRuleID)
        {
            if (ShortKeyID < 0)
            {
                m_LastError = 0;
                return false;
            }

            m_LastError = Z_SSR_DeleteProfStateRule(ShortKeyID, StateRuleID);
            if (1 != m_LastError)
                return false;
            return true;
        }
        #endregion
    }
}
