/*
 * Sends single commands to a connected device through myInterface to unlock the door, write and
 * read unlock-group text, read and write group time-zone records, read the operation log, and
 * read, set, delete and clear work codes. Most private Z_ methods check Connected, build a small
 * payload, call SendCmd with a command number and treat a reply of 2000 as success. The outcome is
 * kept in m_LastError: 1 for success, -1 when not connected, -2 for a failed reply, and 0, 4 or
 * -100 for rejected or empty cases. The public methods call these helpers and turn m_LastError or
 * the returned code into a bool. Z_ReadOpLog fills the shared Buffer and resets the log size and
 * offset fields, so the operation log starts at byte 4 of that buffer.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace TalleVik
{
   public partial class CZKEUEMNetClass
   {
        /// <summary>
        /// Writes the first count values into buffer as decimal text joined by ':' (byte 58), a zero
        /// value as an empty field, working in a 200-byte scratch copy; returns 0 when count is
        /// zero or negative. The caller's buffer must hold 200 bytes, because the whole scratch
        /// array is copied back.
        /// </summary>
        private int SaveIntList(byte[] buffer, int[] values, int count)
        {
            byte[] text = new byte[200];
            Array.Copy(buffer, text, buffer.Length);
            text[0] = (byte) 0;
            string item = "";
            // When count is zero or less, the method returns before the copy-back at the end, so
            // buffer keeps its old bytes.
            if (count <= 0)
                return 0;
            item = values[0] != 0 ? values[0].ToString() : "";
            // Example: for values {1, 0, 12} with count 3, "1" goes to byte 0. Then position 1
            // gets ':' and position 2 gets an empty field. Position 2 then gets ':' and "12" is
            // written from byte 3, giving the text "1::12".
            Array.Copy(Encoding.Default.GetBytes(item), text, item.Length);
            int position = 0;
            for (int i = 1; i < count; i++)
            {
                // Each position advances by the decimal length of the previous value.
                position += item.Length;
                text[position] = (byte) 58;
                // The 0 written after each ':' keeps the text terminated when the next value is
                // zero and writes no digits.
                text[++position] = (byte) 0;
                // A zero value leaves only the terminating 0 byte at its slot.
                item = values[i] != 0 ? values[i].ToString() : "";
                Array.Copy(Encoding.Default.GetBytes(item), 0, text, position, item.Length);
            }
            // All 200 scratch bytes are copied back, not only the text, so the rest of buffer is
            // overwritten with what the scratch array held.
            Array.Copy(text, buffer, text.Length);
            Array.Copy(text, position, text, 0, text.Length - position);
            item = Encoding.Default.GetString(text);
            return position + item.Length;
        }

        /// <summary>
        /// Command 31 carries Delay as 4 bytes in machine byte order. The result is both returned
        /// and kept in m_LastError: -1 when not connected, -2 for any reply other than 2000, 1 for
        /// success.
        /// </summary>
        private bool Z_Unlock(int Delay)
        {
            ushort Command = 31;
            if (!this.Connected)
            {
                this.m_LastError = -1;
                return false;
            }
            this.myInterface.SendCmd(ref Command, BitConverter.GetBytes(Delay), 0, 4, this.WaitTimeForACommand);
            if (Command != 2000)
            {
                this.m_LastError = -2;
                return false;
            }
            this.m_LastError = 1;
            return true;
        }

     //远程开锁
        public bool ACUnlock(
      int dwMachineNumber,
      int Delay)
        {
            // The bool returned by Z_Unlock is ignored and the result is read back from
            // m_LastError. dwMachineNumber is not used.
            this.Z_Unlock(Delay);
            if (this.m_LastError == 1)
                return true;
            return false;
        }

        //组开锁功能
        private bool Z_SetUnlockGroups(
          byte[] Grps)
        {
            ushort Command = 30;
            if (this.Connected)
            {
                // A null Grps sends command 30 with a length of 0.
                int Length = Grps == null ? 0 : Grps.Length;
                this.myInterface.SendCmd(ref Command, Grps, Length, Length, this.WaitTimeForACommand);
                if (Command != 2000)
                    this.m_LastError = -2;
                else
                {
                    this.m_LastError = 1;
                    return true;
                }
            }
            else
                this.m_LastError = -1;
            return false;
        }

        //设置组开锁功能
        public bool SetUnlockGroups(
          int dwMachineNumber,
          string Grps)
        {
            // The payload is 100 bytes, zero-padded after the group text; a null string sends a
            // null buffer, so the command goes without a payload.
            byte[] numArray = new byte[100];
            if (Grps != null)
            {
                byte[] bytes = Encoding.Default.GetBytes(Grps);
                Array.Copy(bytes, numArray, Grps.Length);
            }
            else
                numArray = null;
            // The outcome comes only from m_LastError, which Z_SetUnlockGroups sets on every path.
            this.Z_SetUnlockGroups(numArray);
            if (1 == this.m_LastError)
                return true;
            return false;
        }

        //获取组开锁设置
        public bool Z_GetUnlockGroups(
          byte[] Grps)
        {
            ushort Command = 29;
            if (this.Connected)
            {
                // Grps must be non-null, because byte 0 is zeroed before command 29 is sent with
                // 200 as its size argument.
                Grps[0] = (byte) 0;
                this.myInterface.SendCmd(ref Command, Grps, 200, 0, this.WaitTimeForACommand);
                if (Command != 2000)
                {
                    this.m_LastError = -2;
                    return false;
                }
                this.m_LastError = 1;
                return true;
            }
            this.m_LastError = -1;
            return false;
        }

        //获取组开锁设置功能
        public bool GetUnlockGroups(
          int dwMachineNumber,
          ref string Grps)
        {
            byte[] numArray = new byte[100];
            this.Z_GetUnlockGroups(numArray);
            if (1 != this.m_LastError)
                return false;
            // All 100 bytes are decoded, so the returned string holds the group text followed by
            // NUL characters.
            Grps = Encoding.Default.GetString(numArray);
            return true;
        }

        public bool ReadAllGLogData(int dwMachineNumber)
        {
            // Passes dwMachineNumber straight on, so the result is whatever ReadGeneralLogData
            // returns.
            return this.ReadGeneralLogData(dwMachineNumber);
        }

        //读取考勤机中允许开锁时间段
        public bool GetGroupTZStr(
          int dwMachineNumber,
          int GroupIndex,
          ref string TZs)
        {
            byte[] numArray = new byte[200];
            int[] by = new int[10];
            // The code returned by Z_GetGroupTZs becomes m_LastError directly, and only 1 counts
            // as success.
            this.m_LastError = this.Z_GetGroupTZs(GroupIndex, by);
            if (1 != this.m_LastError)
                return false;
            // Only the first three of the ten entries are written. For example, {1, 2, 0} becomes
            // "1:2:" because a zero gives an empty field. The length that SaveIntList returns is
            // ignored.
            this.SaveIntList(numArray, by, 3);
            // The whole 200-byte array is decoded, so NUL characters follow the text.
            TZs = Encoding.Default.GetString(numArray);
            return true;
        }

        //读取获取组内某个时段值功能
        public bool SSR_GetGroupTZ(
          int dwMachineNumber,
          int GroupNo,
          ref int Tz1,
          ref int Tz2,
          ref int Tz3,
          ref int VaildHoliday,
          ref int VerifyStyle)
        {
            int Tz1_1 = 0;
            int Tz2_1 = 0;
            int Tz3_1 = 0;
            int VaildHoliday_1 = 0;
            int VerifyStyle_1 = 0;
            // The results land in locals first, so the caller's ref arguments stay untouched when
            // the read fails.
            this.m_LastError = this.Z_GetGroupTZ(GroupNo, ref Tz1_1, ref Tz2_1, ref Tz3_1, ref VaildHoliday_1, ref VerifyStyle_1);
            if (1 != this.m_LastError)
                return false;
            Tz1 = Tz1_1;
            Tz2 = Tz2_1;
            Tz3 = Tz3_1;
            VaildHoliday = VaildHoliday_1;
            VerifyStyle = VerifyStyle_1;
            return true;
        }

        private int Z_GetGroupTZ(
          int GroupNo,
          ref int Tz1,
          ref int Tz2,
          ref int Tz3,
          ref int ValidHoliday,
          ref int VerifyStyle)
        {
            ushort Command = 25;
            byte[] numArray = new byte[10];
            int holiday = 0;
            TGroup group = (TGroup) RawDeserialize(numArray, 0, typeof(TGroup));
            if (!this.Connected)
                return -1;
            // GroupNo may range from 0 to MAXGROUPNO inclusive, and anything outside returns 4.
            // Z_SetGroupTZ, by contrast, rejects group 0.
            if (GroupNo < 0 || GroupNo > this.MAXGROUPNO)
                return 4;
            group.ID = (byte) GroupNo;
            // The number of bytes copied equals the count of decimal digits in GroupNo. GroupNo 5
            // copies only the low byte 0x05, and GroupNo 12 copies the two bytes 0x0C, 0x00.
            Array.Copy(BitConverter.GetBytes((short) group.ID), numArray, GroupNo.ToString().Length);
            // The same 10-byte array carries the request and receives the reply that is
            // deserialized below.
            this.myInterface.SendCmd(ref Command, numArray, Marshal.SizeOf((object) group), Marshal.SizeOf((object) group), this.WaitTimeForACommand);
            if (Command != 2000)
            {
                // A 2001 reply is kept apart from other failures as -100.
                if (Command == 2001)
                    return -100;
                return -2;
            }
            group = (TGroup) RawDeserialize(numArray, 0, typeof(TGroup));
            Tz1 = group.TZID[0];
            Tz2 = group.TZID[1];
            Tz3 = group.TZID[2];
            // Bit 7 of the stored style is the holiday flag and bits 0 to 6 are the verify style.
            // For example, a byte of 131 gives ValidHoliday 1 and VerifyStyle 3.
            VerifyStyle = group.VerifyStyle & 128;
            if (VerifyStyle != 0)
                holiday = 1;
            ValidHoliday = holiday;
            VerifyStyle = group.VerifyStyle & 127;
            return 1;
        }

        //设置组时间段
        public bool SSR_SetGroupTZ(
          int dwMachineNumber,
          int GroupNo,
          int Tz1,
          int Tz2,
          int Tz3,
          int ValidHoliday,
          int VerifyStyle)
        {
            // The helper's code is stored as-is, so callers see 4 for out-of-range input and -1
            // when not connected.
            int groupTz = this.Z_SetGroupTZ(GroupNo, Tz1, Tz2, Tz3, ValidHoliday, VerifyStyle);
            this.m_LastError = groupTz;
            if (1 == groupTz)
                return true;
            return false;
        }

        private int Z_SetGroupTZ(
          int GroupNo,
          int Tz1,
          int Tz2,
          int Tz3,
          int ValidHoliday,
          int VerifyStyle)
        {
            ushort Command = 26;
            byte[] numArray = new byte[10];
            int style = 0;
            TGroup group = new TGroup();
            if (!this.Connected)
                return -1;
            // GroupNo must be from 1 to MAXGROUPNO, and each time zone must be no greater than
            // MAXTZNO. No lower bound is checked on the time zones before the ushort cast.
            if ((GroupNo > this.MAXGROUPNO || Tz1 > this.MAXTZNO || Tz2 > this.MAXTZNO || Tz3 > this.MAXTZNO) || GroupNo < 1)
                return 4;
            style = VerifyStyle;
            // This is the reverse of the read side. VerifyStyle 3 with a nonzero ValidHoliday
            // becomes 3 | 128 = 131.
            if (ValidHoliday != 0)
                style |= 128;
            group.ID = (byte) GroupNo;
            group.TZID[0] = (ushort) Tz1;
            group.TZID[1] = (ushort) Tz2;
            group.TZID[2] = (ushort) Tz3;
            // Only the low byte survives. A VerifyStyle above 127 sets bit 7 on its own, even when
            // ValidHoliday is 0.
            style &= 255;
            group.VerifyStyle = (byte) style;
            // The serialized TGroup must fit in the 10-byte buffer, because both size arguments
            // use Marshal.SizeOf of the group.
            Array.Copy(RawSerialize((object) group), 0, numArray, 0, Marshal.SizeOf((object) group));
            this.myInterface.SendCmd(ref Command, numArray, Marshal.SizeOf((object) group), Marshal.SizeOf((object) group), this.WaitTimeForACommand);
            if (Command != 2000)
                return -2;
            return 1;
        }

            //读操作记录
      private bool Z_ReadOpLog(
          int ReadMark)
        {
            int num = 0;
            ushort Command = 34;
            if (!this.Connected)
            {
                this.m_LastError = -1;
                return false;
            }
            // Firmware whose version string sorts below StringTable.Get9() is refused with error 0 before any
            // transfer.
            if (string.Compare(this.version, StringTable.Get9()) < 0)
            {
                this.m_LastError = 0;
                return false;
            }
            // The 6 MiB buffer (6291456 bytes) is allocated only once and is reused by later reads
            // until BufferLen or Buffer is reset.
            if (this.BufferLen == 0 || this.Buffer == null)
            {
                this.BufferLen = 6291456;
                this.Buffer = new byte[this.BufferLen];
            }
            // The incremental read (command 120 with a 4 in byte 0) is used only when the firmware
            // version is not below StringTable.Get25() and ReadMark is nonzero; otherwise the whole log is read
            // with command 34.
            if (string.Compare(this.version, StringTable.Get25()) < 0 || ReadMark == 0)
            {
                num = this.myInterface.ZEMBPRO_READDATA2(ref Command, this.Buffer, this.BufferLen, 0, this.BlockSize, this.WaitTimeFor1KData);
            }
            else
            {
                Command = 120;
                // Byte 0 carries the selector 4 for the incremental read command 120.
                this.Buffer[0] = (byte) 4;
                num = this.myInterface.ZEMBPRO_READDATA2(ref Command, this.Buffer, this.BufferLen, 1, this.BlockSize, this.WaitTimeFor1KData);
                if (Command == (ushort) 2000)
                {
                    byte[] numArray = new byte[16];
                    Command = 121;
                    numArray[0] = (byte) 4;
                    // Command 121 is sent only after a successful 120 read. Command is overwritten
                    // by this reply, so the check below tests the reply to 121.
                    this.myInterface.SendCmd(ref Command, numArray, 16, 1, this.WaitTimeForACommand);
                }
            }
            if (Command == (ushort) 2000 && num > 0)
            {
                int received = Math.Min(num, this.BufferLen);
                // The first 4 bytes give the log size, and that size must fit in what was received
                // after the prefix. For example, with num 1004, a size of 1000 passes but 1001 is
                // treated as a failed reply (-2).
                int logSize = received >= 4 ? BitConverter.ToInt32(this.Buffer, 0) : -1;
                if (logSize < 0 || logSize > received - 4)
                {
                    this.m_LastError = -2;
                    return false;
                }
                // The template, user and attendance-log sizes and offsets are cleared, so only the
                // operation-log fields describe what Buffer now holds.
                this.TmpSize = 0;
                this.TmpBuffer = 0;
                this.cTmpBuffer = 0;
                this.UDataSize = 0;
                this.UDataBuffer = 0;
                this.cUDataBuffer = 0;
                this.cALogBuffer = 0;
                this.ALogBuffer = 0;
                this.ALogSize = 0;
                this.OLogSize = logSize;
                // The log data starts just past the 4-byte size prefix, and the cursor cOLogBuffer
                // starts there too.
                this.OLogBuffer = 4;
                this.cOLogBuffer = this.OLogBuffer;
                this.m_LastError = 1;
                return true;
            }
            // A 2001 reply with no data gives error 0 rather than -2.
            if (Command == (ushort) 2001 && num == 0)
            {
                this.m_LastError = 0;
                return false;
            }
            this.m_LastError = -2;
            return false;
        }


      //读取超级记录
        public bool ReadSuperLogData(
          int dwMachineNumber)
        {
            // m_ReadMark picks between the full read and the incremental read. dwMachineNumber is
            // not used.
            if (!this.Z_ReadOpLog(this.m_ReadMark))
                return false;
           return true;
        }
        public bool ReadAllSLogData(int dwMachineNumber)
        {
            // Passes dwMachineNumber to ReadSuperLogData.
            return this.ReadSuperLogData(dwMachineNumber);
        }

       private bool Z_GetWorkCode(
          int WorkCodeID,
          ref int AWorkCode)
        {
            TWORKCODE workcode = new TWORKCODE();
            ushort id = 0;
            id = (ushort) WorkCodeID;
            // The work-code ID goes in the first two bytes, and the rest of the buffer leaves room
            // for the TWORKCODE reply.
            byte[] numArray = new byte[Marshal.SizeOf(workcode) + 2];
            ushort Command = 83;
            if (!this.Connected)
            {
                this.m_LastError = -1;
                return false;
            }
            Array.Copy(BitConverter.GetBytes(id), 0, numArray, 0, 2);
            // The reply is read back from offset 0 of the same buffer that carried the ID.
            this.myInterface.SendCmd(ref Command, numArray, numArray.Length + 2, 2, this.WaitTimeForACommand);
            if (Command != 2000)
            {
                this.m_LastError = -2;
                return false;
            }
            TWORKCODE strucInBuffer = (TWORKCODE)RawDeserialize(numArray, 0, typeof(TWORKCODE));
            // The unsigned WORKCODE field is cast to int, so values above int.MaxValue come out
            // negative.
            AWorkCode = (int)strucInBuffer.WORKCODE;
            this.m_LastError = 1;
            return true;
        }
        public bool GetWorkCode(int WorkCodeID, ref int AWorkCode)
        {
          // A failed read returns false with AWorkCode set to 0; m_LastError keeps the real
          // result.
          if (!this.Z_GetWorkCode(WorkCodeID, ref AWorkCode))
                AWorkCode = 0;
            return this.m_LastError == 1;
        }

        public bool Z_SetWorkCode(int WorkCodeID, int AWorkCode)
        {
            ushort Command = 82;
            TWORKCODE twordcode = new TWORKCODE();
            byte[] numArray = new byte[Marshal.SizeOf(twordcode) + 2];
            if (!this.Connected)
            {
                this.m_LastError = -1;
                return false;
            }
            twordcode.WORKID = (ushort) WorkCodeID;
            twordcode.WORKCODE = (uint) AWorkCode;
            // The two Reserver bytes are set to 0 and 1 before the struct is serialized.
            twordcode.Reserver[0] = (byte) 0;
            twordcode.Reserver[1] = (byte) 1;
            // The buffer allocated above is replaced by the serialized struct, and Marshal.SizeOf
            // of the struct sets the payload length.
            numArray = RawSerialize((object) twordcode);
            this.myInterface.SendCmd(ref Command, numArray, Marshal.SizeOf(twordcode), Marshal.SizeOf(twordcode), this.WaitTimeForACommand);
            if (Command != 2000)
            {
                this.m_LastError = -2;
                return false;
            }
            this.m_LastError = 1;
            return true;
        }
        public bool SetWorkCode(int WorkCodeID, int AWorkCode)
        {
            // IDs of 65535 and above and a work code of 0 are rejected with error 0, before any
            // contact with the device.
            if (WorkCodeID >= (int) ushort.MaxValue || AWorkCode == 0)
            {
                this.m_LastError = 0;
                return false;
            }
            if (!this.Z_SetWorkCode(WorkCodeID, AWorkCode))
                return false;
            return true;
        }

       public bool Z_DeleteWorkCode(int WorkCodeID)
        {
            ushort Command = 84;
            ushort id = 0;
            byte[] numArray = new byte[8];
            int result = 0;
            if (!this.Connected)
            {
                this.m_LastError = -1;
                return false;
            }
            id = (ushort)WorkCodeID;
            numArray = BitConverter.GetBytes(id);
            // The ID travels as 2 bytes, and the wait is 4000 longer than for an ordinary command.
            result = this.myInterface.SendCmd(ref Command, numArray, 0, 2, 4000 + this.WaitTimeForACommand);
            // A 2001 reply with a return value of 2 gives error 0. Every other reply except 2000
            // gives -2.
            if (Command == 2001 && result == 2)
            {
                this.m_LastError = 0;
                return false;
            }
            if (Command != 2000)
            {
                this.m_LastError = -2;
                return false;
            }
            this.m_LastError = 1;
            return true;
        }
        public bool DeleteWorkCode(int WorkCodeID)
        {
            // The same upper bound as SetWorkCode applies: IDs of 65535 and above give error 0
            // without sending command 84.
            if (WorkCodeID >= (int) ushort.MaxValue)
            {
                this.m_LastError = 0;
                return false;
            }
            if (!this.Z_DeleteWorkCode(WorkCodeID))
                return false;
            return true;
        }

        public bool Z_ClearWorkCode()
        {
            ushort Command = 14;
            byte[] numArray = new byte[1];
            if (!this.Connected)
            {
                this.m_LastError = -1;
                return false;
            }
            // Command 14 carries the value 9, and only the first of the two bytes made by
            // BitConverter is sent.
            ushort table = 9;
            numArray = BitConverter.GetBytes(table);
            // The wait is 3000 longer than for an ordinary command.
            this.myInterface.SendCmd(ref Command, numArray, 1, 1, 3000 + this.WaitTimeForACommand);
            if (Command != 2000)
            {
                this.m_LastError = -2;
                return false;
            }
            this.m_LastError = 1;
            return true;
        }
        public bool ClearWorkCode()
        {
           // The result also stays in m_LastError for callers that need the error code.
           if (this.Z_ClearWorkCode())
              return true;
            return false;
        }
      }
}
