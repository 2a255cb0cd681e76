/*
 * Adds bar-code layout, Wiegand format, door state, unlock combination and vendor calls to the
 * terminal client. Each public method forwards to a private Z_ method, stores its int result in
 * m_LastError, and returns true only when that result is 1. Most Z_ methods follow one pattern:
 * return -1 when not Connected, then fill a byte buffer, often by RawSerialize of a layout struct.
 * They pass it with a command number to myInterface.SendCmd, treat reply code 2000 as success and
 * most others as -2, and decode the buffer on success. Rejected arguments give 0 or 4 instead.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace TalleVik
{
    /// <summary>
    /// Export class for .net
    /// </summary>
	public partial class CZKEUEMNetClass
	{
        #region rewrite IClock
        //Supported Ex for OSClock and TFT10.1
        //For EM_SSSR_GetBarCode ex for OSClock and TFT10.1
        private int Z_SSR_GetBarCode(int CodeLength, byte[] CodeName, ref string FunPos1, ref string FunPos2, ref string FunPos3, ref string FunPos4, ref string FunPos5)
        {
            // Reads the bar-code layout for one code length and returns up to five positions as
            // six-digit strings: two digits of field number, two of start and two of length.
            TBarCodeData pdata = new TBarCodeData();
            // CodeLength is written at byte offset 1. The same buffer receives the reply, so it is
            // sized for a whole TBarCodeData plus two bytes.
            byte[] buffer = new byte[Marshal.SizeOf(pdata) + 2];
            int i = 0;
            int k = 0;
            int[] info = new int[25];
            ushort CMDINDEX = 3006; //暂定3006
            if (Connected == false)
            {
                return -1;
            }

            System.Array.Copy(BitConverter.GetBytes(CodeLength), 0, buffer, 1, Marshal.SizeOf(CodeLength));
            // SendCmd takes the command number by ref and writes the reply code back into it. The
            // outcome is judged by that code.
            int ret = myInterface.SendCmd(ref CMDINDEX, buffer, Marshal.SizeOf(pdata) + 2, 10, WaitTimeForACommand);
            if (CMDINDEX != 2000)
                return -2;
            pdata = (TBarCodeData)RawDeserialize(buffer, 0, typeof(TBarCodeData));
            // Copies MAX_BARCODE_NAME_LEN name bytes and writes a zero after them, so the caller's
            // CodeName must hold at least MAX_BARCODE_NAME_LEN + 1 bytes.
            System.Array.Copy(pdata.CodeName, CodeName, MAX_BARCODE_NAME_LEN);
            CodeName[MAX_BARCODE_NAME_LEN] = 0;
            int fun = pdata.CodeFun;
            // CodeFun is a bit mask over 16 field slots. Each set bit i yields (i+1)*10000 +
            // start*100 + length, in ascending slot order, and only the first five set bits reach
            // the caller.
            for (i = 0; i < 16; i++)
            {
                if ((fun & (1 << i)) != 0)
                {
                    info[k] = (i + 1) * 10000 + pdata.FunStart[i]*100 + pdata.FunLen[i];
                    k++;
                }
            }
            // Example: slot 0 with start 3 and length 5 packs to 10305, which the padding below
            // turns into 010305. Slots 9 and up already have six digits.
            FunPos1 = info[0].ToString();
            FunPos2 = info[1].ToString();
            FunPos3 = info[2].ToString();
            FunPos4 = info[3].ToString();
            FunPos5 = info[4].ToString();
            // Pad the positions to six digits
            if (FunPos1.Length == 5)
            {
                FunPos1 = "0" + FunPos1;
            }
            if (FunPos2.Length == 5)
            {
                FunPos2 = "0" + FunPos2;
            }
            if (FunPos3.Length == 5)
            {
                FunPos3 = "0" + FunPos3;
            }
            if (FunPos4.Length == 5)
            {
                FunPos4 = "0" + FunPos4;
            }
            if (FunPos5.Length == 5)
            {
                FunPos5 = "0" + FunPos5;
            }
            if (FunPos1.Length > 2)
            {
                // A slot whose bit is set but whose start and length are both zero reads 0 after
                // the first two digits and is returned empty. Unused entries hold 0, stay one
                // character long and are emptied by the else branch.
                if (Int32.Parse(FunPos1.Substring(2)) == 0)
                {
                    FunPos1 = "";
                }
            }
            else
            {
                FunPos1 = "";
            }
            if (FunPos2.Length > 2)
            {
                if (Int32.Parse(FunPos2.Substring(2)) == 0)
                {
                    FunPos2 = "";
                }
            }
            else
            {
                FunPos2 = "";
            }
            if (FunPos3.Length > 2)
            {
                if (Int32.Parse(FunPos3.Substring(2)) == 0)
                {
                    FunPos3 = "";
                }
            }
            else
            {
                FunPos3 = "";
            }
            if (FunPos4.Length > 2)
            {
                if (Int32.Parse(FunPos4.Substring(2)) == 0)
                {
                    FunPos4 = "";
                }
            }
            else
            {
                FunPos4 = "";
            }
            if (FunPos5.Length > 2)
            {
                if (Int32.Parse(FunPos5.Substring(2)) == 0)
                {
                    FunPos5 = "";
                }
            }
            else
            {
                FunPos5 = "";
            }
            return 1;
        }
        /// <summary>
        /// Code lengths outside 5 to 50 are rejected before any device call, with m_LastError 0.
        /// Otherwise a field-length rejection, which is 4, also returns false, since only 1 counts
        /// as success.
        /// </summary>
        public bool SSR_SetBarCode(int Length, string Name, string Part1, string Part2, string Part3, string Part4, string Part5)
        {
            if ((Length < 5) || (Length > 50))
            {
                m_LastError = 0;
                return false;
            }
            m_LastError = Z_SSR_SetBarCode(Length, Name, Part1, Part2, Part3, Part4, Part5);
            if (m_LastError == 1)
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        //For EM_SSSR_SetBarCode ex for OSClock and TFT10.1
        private int Z_SSR_SetBarCode(int CodeLength, string Name, string Part1, string Part2, string Part3, string Part4, string Part5)
        {
            // Reverse of Z_SSR_GetBarCode. Each non-empty part is parsed as a six-digit position
            // and unpacked into slot field-1 of FunStart and FunLen, and that slot's bit is set in
            // CodeFun.
            ushort CMDINDEX = 3005; //暂定3005
            TBarCodeData pdata = new TBarCodeData();
            int i = 0;
            int k = 0;
            int data1 = 0;
            int data2 = 0;
            int data3 = 0;
            int data4 = 0;
            int data5 = 0;

            if (!Connected)
            {
                return -1;
            }
            pdata.CodeID = 0; //保留的
            pdata.CodeLength = (byte)CodeLength;
            System.Array.Copy(Encoding.Default.GetBytes(Name), pdata.CodeName, Name.Length);

            // An empty part leaves its value at 0, which has no field number and is skipped below.
            // Text that is not a number throws from Int32.Parse.
            if (Part1 != "")
            {
                data1 = Int32.Parse(Part1);
            }
            if (Part2 != "")
            {
                data2 = Int32.Parse(Part2);
            }
            if (Part3 != "")
            {
                data3 = Int32.Parse(Part3);
            }
            if (Part4 != "")
            {
                data4 = Int32.Parse(Part4);
            }
            if (Part5 != "")
            {
                data5 = Int32.Parse(Part5);
            }
            // Example: "010305" parses to 10305, so i = 0, FunStart[0] = 3 and FunLen[0] = 5, and
            // bit 0 is set in k. Slot 0 may not exceed m_PINWidth, slot 1 may not exceed 24 and
            // slot 2 may not exceed 10. Breaking one returns 4 before anything is sent.
            if ((data1 / 10000) != 0)
            {
                i = (data1 / 10000) - 1;
                k = k | (1 << i);
                pdata.FunStart[i] = (byte)(data1 / 100 % 100);
                pdata.FunLen[i] = (byte)(data1 % 100);
                //是否符合PINWidth
                if (((i == 0) && (pdata.FunLen[i] > m_PINWidth))
                    || ((i == 1) && (pdata.FunLen[i] > 24))
                    || ((i == 2) && (pdata.FunLen[i] > 10))
                    )
                {
                    return 4;
                }
            }
            if ((data2 / 10000) != 0)
            {
                i = (data2 / 10000) - 1;
                k = k | (1 << i);
                pdata.FunStart[i] = (byte)(data2 / 100 % 100);
                pdata.FunLen[i] = (byte)(data2 % 100);
                //是否符合PINWidth
                if (((i == 0) && (pdata.FunLen[i] > m_PINWidth))
                    || ((i == 1) && (pdata.FunLen[i] > 24))
                    || ((i == 2) && (pdata.FunLen[i] > 10))
                    )
                {
                    return 4;
                }
            }
            if ((data3 / 10000) != 0)
            {
                i = (data3 / 10000) - 1;
                k = k | (1 << i);
                pdata.FunStart[i] = (byte)(data3 / 100 % 100);
                pdata.FunLen[i] = (byte)(data3 % 100);
                //是否符合PINWidth
                if (((i == 0) && (pdata.FunLen[i] > m_PINWidth))
                    || ((i == 1) && (pdata.FunLen[i] > 24))
                    || ((i == 2) && (pdata.FunLen[i] > 10))
                    )
                {
                    return 4;
                }
            }
            if ((data4 / 10000) != 0)
            {
                i = (data4 / 10000) - 1;
                k = k | (1 << i);
                pdata.FunStart[i] = (byte)(data4 / 100 % 100);
                pdata.FunLen[i] = (byte)(data4 % 100);
                //是否符合PINWidth
                if (((i == 0) && (pdata.FunLen[i] > m_PINWidth))
                    || ((i == 1) && (pdata.FunLen[i] > 24))
                    || ((i == 2) && (pdata.FunLen[i] > 10))
                    )
                {
                    return 4;
                }
            }
            if ((data5 / 10000) != 0)
            {
                i = (data5 / 10000) - 1;
                k = k | (1 << i);
                pdata.FunStart[i] = (byte)(data5 / 100 % 100);
                pdata.FunLen[i] = (byte)(data5 % 100);
                //是否符合PINWidth
                if (((i == 0) && (pdata.FunLen[i] > m_PINWidth))
                    || ((i == 1) && (pdata.FunLen[i] > 24))
                    || ((i == 2) && (pdata.FunLen[i] > 10))
                    )
                {
                    return 4;
                }
            }
            // k holds one bit per supplied field. A later part naming the same slot overwrites the
            // earlier start and length.
            pdata.CodeFun = (ushort)k;
            byte[] buffer = new byte[Marshal.SizeOf(pdata) + 2];
            System.Array.Copy(RawSerialize(pdata), buffer, Marshal.SizeOf(pdata));
            myInterface.SendCmd(ref CMDINDEX, buffer, Marshal.SizeOf(pdata), Marshal.SizeOf(pdata), WaitTimeForACommand);
            if (CMDINDEX != 2000)
                return -2;
            return 1;       
        }
        /// <summary>
        /// Same 5 to 50 length rule as SSR_SetBarCode; a length outside it leaves m_LastError at 0.
        /// </summary>
        public bool SSR_DeleteBarCode(int Length)
        {
            if ((Length >= 5) && (Length <= 50))
            {
                m_LastError = Z_SSR_DeleteBarCode(Length);
                if (m_LastError == 1)
                    return true;
                else
                    return false;
            }
            m_LastError = 0;
            return false;
        }
        //For EM_SSSR_DeleteBarCode ex for OSClock and TFT10.1
        private int Z_SSR_DeleteBarCode(int CodeLength)
        {
            ushort CMDINDEX = 3007;
            int ret;
            if (Connected == false)
            {
                return -1;
            }
            // The delete waits 4000 ms longer than a normal command.
            ret = myInterface.SendCmd(ref CMDINDEX, BitConverter.GetBytes(CodeLength), 0, Marshal.SizeOf(CodeLength), 4000 + WaitTimeForACommand);
            // A 2001 reply with SendCmd returning 2 becomes 0 rather than -2. The public method
            // sees a distinct code for that case, though it still returns false.
            if ((CMDINDEX == 2001) && (ret == 2))
                return 0;
            if (CMDINDEX != 2000)
            {
                return -2;
            }
            return 1;
        }
        public bool SSR_ClearBarCode()
        {
            // Stores the result in m_LastError; the double negative amounts to returning true only
            // when it equals 1.
            if (!((m_LastError = Z_SSR_ClearBarCode()) != 1))
            {
                return true;
            }
            return false;
        }
        //For EM_SSR_ClearBarCode OSClock and TFT10.1
        private int Z_SSR_ClearBarCode()
        {
            ushort CMDINDEX = 14;
            int ret;
            if (Connected == false)
            {
                return -1;
            }
            // This call waits 3000 ms longer than a normal command.
            ret = myInterface.SendCmd(ref CMDINDEX, BitConverter.GetBytes((UInt32)51), 1, 1, 3000 + WaitTimeForACommand);

            if (CMDINDEX != 2000)
                return -2;
            return 1;
        }
        /// <summary>
        /// For EM_SSR_GetWiegandFmt/EM_SSR_SetWiegandFmt
        /// </summary>
        public bool GetWiegandFmt(int dwMachineNumber, ref string sWiegandFmt)
        {
            // After a successful read, the text is cut at its first NUL and several fixed
            // character sequences are removed. A 2001 reply yields an empty format that still
            // counts as success.
            m_LastError = Z_GetWiegandFmt(ref sWiegandFmt);
            if (m_LastError != 1)
                return false;
            if (sWiegandFmt.IndexOf("\0") != -1)
                sWiegandFmt = sWiegandFmt.Remove(sWiegandFmt.IndexOf("\0"));
            sWiegandFmt = sWiegandFmt.Replace("\0", "");
            sWiegandFmt = sWiegandFmt.Replace("ÿÿÿE¥çv", "");
            sWiegandFmt = sWiegandFmt.Replace("u\u000C\u0090É\u0004\u00A0Ø‡", "");
            sWiegandFmt = sWiegandFmt.Replace("¥", "");
            sWiegandFmt = sWiegandFmt.Replace("*v,", "");
            return true;
        }
        private int Z_GetWiegandFmt(ref string sWiegandFmt)
        {
            ushort CMDINDEX = 11;
            if (Connected == false)
            {
                return -1;
            }
            // One 100-byte buffer carries the query text from ApiText.GetWiegandQuery out and the
            // reply back. The send length is the query length plus one, covering the zero byte
            // that follows it in the fresh buffer.
            byte[] _sWiegandFmt = new byte[100];
            sWiegandFmt = ApiText.GetWiegandQuery();
            byte[] _cb = Encoding.Default.GetBytes(sWiegandFmt);
            System.Array.Copy(_cb, _sWiegandFmt, sWiegandFmt.Length);
            int ret = myInterface.SendCmd(ref CMDINDEX, _sWiegandFmt, _sWiegandFmt.Length, sWiegandFmt.Length + 1, WaitTimeForACommand);
            if (CMDINDEX == 2001)
            {
                sWiegandFmt = "";
                return 1;
            }
            else if (CMDINDEX != 2000)
            {
                return -2;
            }
            else
            {
                // The whole buffer is decoded as ASCII and its first 11 characters are dropped.
                // Trailing zeros remain for GetWiegandFmt to cut off.
                sWiegandFmt = Encoding.ASCII.GetString(_sWiegandFmt).Substring(11);
                return 1;
            }
        }
        public bool SetWiegandFmt(int dwMachineNumber, string sWiegandFmt)
        {
            int ret = Z_SetWiegandFmt(sWiegandFmt);
            m_LastError = ret;
            if (m_LastError == 1)
            {
                return true;
            }
            return false;
        }
        private int Z_SetWiegandFmt(string sWiegandFmt)
        {
            ushort CMDINDEX = 12;
            byte[] _sWiegandFmt = new byte[100];
            if (Connected == false)
            {
                return -1;
            }
            // The prefixed text is copied by its character count into a 100-byte buffer, so text
            // longer than 100 characters makes Array.Copy throw.
            sWiegandFmt = ApiText.GetWiegandPrefix() + sWiegandFmt;
            byte[] _cb = Encoding.Default.GetBytes(sWiegandFmt);
            System.Array.Copy(_cb, _sWiegandFmt, sWiegandFmt.Length);
            int ret = myInterface.SendCmd(ref CMDINDEX, _sWiegandFmt, _sWiegandFmt.Length, sWiegandFmt.Length+1, WaitTimeForACommand);
            if (CMDINDEX == 2000)
            {
                return 1;
            }
            else
            {
                return -2;
            }
        }
        /// <summary>
        /// Checks Connected itself before calling Z_GetDoorState, which checks it again. State
        /// changes only on success.
        /// </summary>
        public bool GetDoorState(int MachineNumber, ref int State)
        {
            if (!Connected)
                m_LastError = -1;
            else
                m_LastError = Z_GetDoorState(ref State);
            if (m_LastError == 1)
                return true;
            return false;
        }

        private int Z_GetDoorState(ref int state)
        {
            ushort CMDINDEX = 75;
            int count = 1;
            // The single byte sent is overwritten in place by the reply and read back as the
            // state.
            byte[] buffer = new byte[count];
            if (!Connected)
                return -1;
            myInterface.SendCmd(ref CMDINDEX, buffer, count, 0, WaitTimeForACommand);
            if (CMDINDEX != 2000)
                return -2;
            state = buffer[0];
            return 1;
        }        
        //For EM_SSR_GetUnlockGroup_C
        public bool SSR_GetUnLockGroup(int dwMachineNumber, int CombNo, ref int Group1, ref int Group2, ref int Group3, ref int Group4, ref int Group5)
        {
            // Groups are read into locals first, so the caller's ref values stay untouched when
            // the read fails.
            int g1 = 0;
            int g2 = 0;
            int g3 = 0;
            int g4 = 0;
            int g5 = 0;
            m_LastError = Z_GetlockComb(CombNo,ref g1,ref g2,ref g3,ref g4,ref g5);
            if (m_LastError == 1)
            {
                Group1 = g1;
                Group2 = g2;
                Group3 = g3;
                Group4 = g4;
                Group5 = g5;
                return true;
            }
            return false;
        }
        // For EM_SSR_GetUnlockGroup
        private int Z_GetlockComb(int id, ref int g1, ref int g2, ref int g3, ref int g4, ref int g5)
        {
            ushort CMDINDEX = 29;
            byte[] buffer = new byte[10];
            TUnlockComb lockcomb = new TUnlockComb();
            if (!Connected)
            {
                return -1;
            }
            // Combination numbers outside 0 to MAXCOMBNO return 4 without a device call.
            if ((id < 0) || (id > MAXCOMBNO))
            {
                return 4;
            }
            lockcomb.ID = (byte)id;
            // Only the ID is set in the request. The reply fills the same 10-byte buffer, which is
            // then deserialized to get the five group IDs.
            System.Array.Copy(RawSerialize(lockcomb), buffer, RawSerialize(lockcomb).Length);
            int ret = myInterface.SendCmd(ref CMDINDEX, buffer, Marshal.SizeOf(lockcomb), Marshal.SizeOf(lockcomb), WaitTimeForACommand);
            if (CMDINDEX != 2000)
            {
                // A 2001 reply becomes -100, kept apart from other failed replies, which give -2.
                if (CMDINDEX == 2001)
                    return -100;
                return -2;
            }
            lockcomb = (TUnlockComb)RawDeserialize(buffer, 0, typeof(TUnlockComb));
            g1 = lockcomb.GroupID[0];
            g2 = lockcomb.GroupID[1];
            g3 = lockcomb.GroupID[2];
            g4 = lockcomb.GroupID[3];
            g5 = lockcomb.GroupID[4];
            return 1;
        }
        //For EM_SSR_SetUnlockGroup_C
        public bool SSR_SetUnLockGroup(int dwMachineNumber, int CombNo, int Group1, int Group2, int Group3, int Group4, int Group5)
        {
            m_LastError = Z_SetlockComb(CombNo, Group1, Group2, Group3, Group4, Group5);
            if (m_LastError == 1)
            {
                return true;
            }
            return false;
        }
        private int Z_SetlockComb(int id, int g1, int g2, int g3, int g4, int g5)
        {
            ushort CMDINDEX = 30;
            byte[] buffer = new byte[10];
            int MemberCount = 0;

            if (!Connected)
            {
                return -1;
            }
            // Returns 4 before anything is sent when the combination or any group exceeds its MAX
            // constant, or when the combination or groups 2 to 5 are negative.
            if (((id > MAXCOMBNO) || (g1 > MAXGROUPNO) || (g2 > MAXGROUPNO) || (g3 > MAXGROUPNO) || (g4 > MAXGROUPNO) || (g5 > MAXGROUPNO))
                || (id < 0 || g2 < 0 || g3 < 0 || g4 < 0 || g5 < 0))
            {
                return 4;
            }

            // MemberCount counts the groups above zero, so 0 marks an unused slot; groups 3, 0, 7,
            // 0, 0 give a count of 2.
            if (g1 > 0)
                MemberCount++;
            if (g2 > 0)
                MemberCount++;
            if (g3 > 0)
                MemberCount++;
            if (g4 > 0)
                MemberCount++;
            if (g5 > 0)
                MemberCount++;
            TUnlockComb lockcomb = new TUnlockComb();
            lockcomb.ID = (byte)id;
            lockcomb.GroupID[0] = (byte)g1;
            lockcomb.GroupID[1] = (byte)g2;
            lockcomb.GroupID[2] = (byte)g3;
            lockcomb.GroupID[3] = (byte)g4;
            lockcomb.GroupID[4] = (byte)g5;
            lockcomb.MemberCount = (byte)MemberCount;
            System.Array.Copy(RawSerialize(lockcomb), buffer, RawSerialize(lockcomb).Length);
            myInterface.SendCmd(ref CMDINDEX, buffer, 0, Marshal.SizeOf(lockcomb), WaitTimeForACommand);

            if (CMDINDEX != 2000)
                return -2;
            return 1;
        }
        /// <summary>
        /// Applies the same clean-up as GetWiegandFmt to the vendor text: cut at the first NUL,
        /// then the fixed sequences are removed.
        /// </summary>
        public  bool GetVendor(ref string strVendor)
        {
            m_LastError = Z_GetVendor(ref strVendor);
            if (m_LastError != 1)
                return false;
            int iLen = strVendor.IndexOf("\0");
            if (iLen != -1)
                strVendor = strVendor.Remove(iLen);
            strVendor = strVendor.Replace("\0", "");
            strVendor = strVendor.Replace("ÿÿÿE¥çv", "");
            strVendor = strVendor.Replace("u\u000C\u0090É\u0004\u00A0Ø‡", "");
            strVendor = strVendor.Replace("¥", "");
            strVendor = strVendor.Replace("*v,", "");
            return true;
        }

        #endregion
	}
}
