/*
 * Sends device commands for pen-drive export settings, clearing stored data, cancelling an
 * operation, starting enrollment or identification, and reading device text info. Each public
 * method checks its arguments, calls a private Z_ helper, stores that helper's code in m_LastError
 * and returns true only when the code is 1. The helpers build a byte payload, send it through
 * myInterface.SendCmd and treat a reply command of 0x7d0 as success. They return -1 when not
 * connected and 4 for a bad argument; otherwise they return -2 or the raw send result when the
 * reply differs. StartEnroll and StartEnrollEx set m_NeedRefresh only when they succeed.
 */
namespace TalleVik
{
    using System;
    using System.Runtime.InteropServices;
    using System.Text;

    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// Accepts types 1 to 5 only and returns 4 for anything else. The reply is not checked, so
        /// once the command is sent it returns 1 and resets the cached buffer, template size and
        /// user ID list.
        /// </summary>
        private int Z_ClearDataEx(int type)
        {
            if (!this.Connected)
            {
                return -1;
            }
            ushort commandType = 0x0e;
            if ((type < 1) || (type > 5))
            {
                return 4;
            }
            byte[] data1 = new byte[] { (byte) type };
            // The single type byte is sent with a wait 0xbb8 longer than the usual command wait.
            this.myInterface.SendCmd(ref commandType, data1, 1, 1, 0xbb8 + this.WaitTimeForACommand);
            if (this.Buffer != null)
            {
                this.Buffer = null;
            }
            if (this.UserBuffer != null)
            {
                this.UserSize = 0;
            }
            this.TmpSize = 0;
            this.UserIDs = null;
            return 1;
        }

        public bool SSR_GetPenDriveSetting(ref int FileMode, ref string FileFix, ref int DelAtt, ref int Seplit, ref int SeplitValue, ref string Field, ref string FieldFix)
        {
            int temp = 0;
            int deleteAtt = 0;
            int separatorChar = 0;
            int separatorInterval = 0;
            string fileNameExt = "";
            string separator = "";
            string separatorField = "";
            // The helper fills locals first, so the caller's ref arguments stay unchanged when it
            // fails.
            this.m_LastError = this.Z_SSR_GetPendrive(ref temp, ref fileNameExt, ref deleteAtt, ref separatorChar, ref separatorInterval, ref separator, ref separatorField);
            if (this.m_LastError != 1)
            {
                return false;
            }
            FileMode = temp;
            // The fixed-size field is decoded at full length, so five specific characters are
            // stripped and the text is cut at the first null padding byte.
            FileFix = fileNameExt.Replace(Convert.ToChar(0x9f).ToString(), "").Replace(((char) 0xeb).ToString(), "").Replace(((char) 0xe0).ToString(), "").Replace(((char) 0x11).ToString(), "").Replace(((char) 0xd).ToString(), "");
            if (FileFix.IndexOf("\0") != -1)
            {
                FileFix = FileFix.Remove(FileFix.IndexOf("\0"));
            }
            DelAtt = deleteAtt;
            Seplit = separatorChar;
            SeplitValue = separatorInterval;
            Field = separator;
            if (Field.IndexOf("\0") != -1)
            {
                Field = Field.Remove(Field.IndexOf("\0"));
            }
            FieldFix = separatorField.Replace(Convert.ToChar(0x9f).ToString(), "").Replace(((char) 0xeb).ToString(), "").Replace(((char) 0xe0).ToString(), "").Replace(((char) 0x11).ToString(), "").Replace(((char) 0xd).ToString(), "");
            if (FieldFix.IndexOf("\0") != -1)
            {
                FieldFix = FieldFix.Remove(FieldFix.IndexOf("\0"));
            }
            return true;
        }

        private int Z_SSR_GetPendrive(ref int filemode, ref string file_fixed_name, ref int deleteatt, ref int seplit_type, ref int seplit_value, ref string field, ref string field_fixed)
        {
            ushort commandType = 0xbcd;
            TUSBSet backRecord = new TUSBSet();
            // The buffer holds the reply record plus two spare bytes. Byte 0 set to 1 is the only
            // request content, and 10 bytes are sent.
            byte[] data1 = new byte[Marshal.SizeOf(backRecord) + 2];
            if (!this.Connected)
            {
                return -1;
            }
            data1[0] = 1;
            this.myInterface.SendCmd(ref commandType, data1, Marshal.SizeOf(backRecord) + 2, 10, this.WaitTimeForACommand);
            if (commandType != 0x7d0)
            {
                return -2;
            }
            // The reply record is decoded from the same buffer that carried the request, starting
            // at offset 0.
            backRecord = (TUSBSet) RawDeserialize(data1, 0, typeof(TUSBSet));
            filemode = backRecord.filemode;
            // Only field drops its last byte; the other text fields are decoded at full length,
            // and SSR_GetPenDriveSetting trims their trailing nulls.
            field = Encoding.ASCII.GetString(backRecord.@field, 0, backRecord.@field.Length - 1);
            file_fixed_name = Encoding.ASCII.GetString(backRecord.file_fixed_name, 0, backRecord.file_fixed_name.Length);
            deleteatt = backRecord.deleteatt;
            seplit_type = backRecord.seplit_type;
            seplit_value = backRecord.seplit_value;
            field_fixed = Encoding.ASCII.GetString(backRecord.field_fixed, 0, backRecord.field_fixed.Length);
            return 1;
        }

        public bool SSR_SetPenDriveSetting(int FileMode, string FileFix, int DelAtt, int Seplit, int SeplitValue, string Field, string FieldFix)
        {
            // SeplitValue must lie between 0 and 255, so 256 fails with error 4 before anything is
            // sent.
            if ((SeplitValue < 0) || (SeplitValue > 0xff))
            {
                this.m_LastError = 4;
                return false;
            }
            // Each string is copied one byte per character, so the copy assumes a single-byte
            // Encoding.Default.
            byte[] file_fixed_name = new byte[FileFix.Length];
            byte[] field = new byte[Field.Length];
            byte[] field_fixed = new byte[FieldFix.Length];
            Array.Copy(Encoding.Default.GetBytes(FileFix), file_fixed_name, FileFix.Length);
            Array.Copy(Encoding.Default.GetBytes(Field), field, Field.Length);
            Array.Copy(Encoding.Default.GetBytes(FieldFix), field_fixed, FieldFix.Length);
            this.m_LastError = this.Z_SSR_SetPendrive(FileMode, file_fixed_name, DelAtt, Seplit, SeplitValue, field, field_fixed);
            return (1 == this.m_LastError);
        }

        private int Z_SSR_SetPendrive(int filemode, byte[] file_fixed_name, int deleteatt, int seplit_type, int seplit_value, byte[] field, byte[] field_fixed)
        {
            ushort commandType = 0xbce;
            TUSBSet usbSet = new TUSBSet();
            if (!this.Connected)
            {
                return -1;
            }
            usbSet.deleteatt = deleteatt;
            // Each source array must fit the matching fixed-size field in TUSBSet, or Array.Copy
            // throws.
            Array.Copy(field, usbSet.@field, field.Length);
            Array.Copy(field_fixed, usbSet.field_fixed, field_fixed.Length);
            Array.Copy(file_fixed_name, usbSet.file_fixed_name, file_fixed_name.Length);
            usbSet.filemode = filemode;
            usbSet.seplit_type = seplit_type;
            usbSet.seplit_value = seplit_value;
            int length = Marshal.SizeOf(usbSet);
            byte[] buffer = new byte[length];
            Array.Copy(RawSerialize(usbSet), buffer, length);
            // The whole serialized record is used both as the send length and as the reply
            // capacity.
            this.myInterface.SendCmd(ref commandType, buffer, Marshal.SizeOf(usbSet), Marshal.SizeOf(usbSet), this.WaitTimeForACommand);
            if (commandType != 0x7d0)
            {
                return -2;
            }
            return 1;
        }

        public bool SSR_ClearPenDriveSetting()
        {
            this.m_LastError = this.Z_SSR_ClearPendrive();
            return (1 == this.m_LastError);
        }

        private int Z_SSR_ClearPendrive()
        {
            ushort commandType = 0xbc7;
            int retValue = 0;
            if (!this.Connected)
            {
                return -1;
            }
            // Clearing waits 0xfa0 longer than the usual command wait.
            retValue = this.myInterface.SendCmd(ref commandType, null, 0, 0, 0xfa0 + this.WaitTimeForACommand);
            // A reply of 0x7d1 together with a send result of 2 maps to 0, which keeps it apart
            // from the -2 returned for other replies.
            if ((commandType == 0x7d1) && (retValue == 2))
            {
                return 0;
            }
            if (commandType != 0x7d0)
            {
                return -2;
            }
            return 1;
        }

        public bool DisableDeviceWithTimeOut(int dwMachineNumber, int TimeOutSec)
        {
            // dwMachineNumber is ignored; only the timeout is passed on to Z_DisableDevice.
            return (this.Z_DisableDevice(TimeOutSec) ? true : false);
        }

        public bool CancelOperation()
        {
            if (!this.Connected)
            {
                this.m_LastError = -1;
            }
            else
            {
                this.m_LastError = this.Z_CancelOperation();
            }
            return (1 == this.m_LastError);
        }

        private int Z_CancelOperation()
        {
            ushort commandType = 0x3e;
            if (!this.Connected)
            {
                this.m_LastError = -1;
            }
            // Any reply other than 0x7d0 returns the raw send result rather than -2.
            int result = this.myInterface.SendCmd(ref commandType, null, 0, 0, this.WaitTimeForACommand);
            if (commandType == 0x7d0)
            {
                return 1;
            }
            return result;
        }

        public bool StartEnroll(int UserID, int FingerID)
        {
            if (!this.Connected)
            {
                this.m_LastError = -1;
            }
            else
            {
                this.m_LastError = this.Z_StartEnroll(UserID, FingerID);
            }
            if (this.m_LastError == 1)
            {
                // m_NeedRefresh is set only when the enroll command succeeded.
                this.m_NeedRefresh = true;
                return true;
            }
            return false;
        }

        private int Z_StartEnroll(int UserID, int FingerID)
        {
            if (!this.Connected)
            {
                this.m_LastError = -1;
            }
            ushort commandType = 0x3d;
            byte[] data1 = new byte[30];
            int length = 0;
            // With a PIN width of 5 or less, the ID keeps only bytes 0 and 1, the finger index
            // overwrites byte 2, and 3 bytes are sent. On a little-endian machine, ID 0x01020304
            // sends 04 03 followed by the finger byte. Wider IDs keep all 4 bytes, with the finger
            // at byte 4, and 5 bytes are sent.
            if (this.m_PINWidth <= 5)
            {
                Array.Copy(BitConverter.GetBytes(UserID), data1, 4);
                Array.Copy(BitConverter.GetBytes(FingerID), 0, data1, 2, FingerID.ToString().Length);
                length = 3;
            }
            else
            {
                Array.Copy(BitConverter.GetBytes(UserID), data1, 4);
                Array.Copy(BitConverter.GetBytes(FingerID), 0, data1, 4, FingerID.ToString().Length);
                length = 5;
                // gIsEnroll is set only on the wide-ID path.
                this.gIsEnroll = 1;
            }
            // The reply capacity is 10 bytes, while only the first length bytes are sent.
            int result = this.myInterface.SendCmd(ref commandType, data1, 10, length, this.WaitTimeForACommand);
            if (commandType != 0x7d0)
            {
                return result;
            }
            return 1;
        }

        public bool StartEnrollEx(string UserID, int FingerID, int Flag)
        {
            // Finger indexes 0 to 10 are accepted. A blank or whitespace-only ID fails with 4
            // before the connection is checked.
            if (((UserID.Trim() == "") || (FingerID > 10)) || (FingerID < 0))
            {
                this.m_LastError = 4;
                return false;
            }
            if (!this.Connected)
            {
                this.m_LastError = -1;
            }
            else
            {
                this.m_LastError = this.Z_StartEnrollEx(UserID, FingerID, Flag);
            }
            if (this.m_LastError == 1)
            {
                this.m_NeedRefresh = true;
                return true;
            }
            return false;
        }

        private int Z_StartEnrollEx(string UserID, int FingerID, int Flag)
        {
            int result;
            if (!this.Connected)
            {
                return -1;
            }
            ushort commandType = 0x3d;
            byte[] data = new byte[30];
            int length = 0;
            // On a machine whose Is_TFTMachine is 1, the ID is sent as text in bytes 0 to 23, the
            // finger at byte 24 and the flag at byte 25, 26 bytes in all. Other machines need a
            // numeric ID and get 4 otherwise.
            if (this.Is_TFTMachine == 1)
            {
                Array.Copy(Encoding.Default.GetBytes(UserID), data, UserID.Length);
                Array.Copy(BitConverter.GetBytes(FingerID), 0, data, 0x18, FingerID.ToString().Length);
                Array.Copy(BitConverter.GetBytes(Flag), 0, data, 0x19, Flag.ToString().Length);
                length = (0x18 + 1) + 1;
            }
            else if (!int.TryParse(UserID, out int id))
            {
                return 4;
            }
            else if (this.m_PINWidth > 5)
            {
                // This uses the same layouts as Z_StartEnroll with the flag byte appended: wide
                // IDs send 6 bytes and narrow IDs send 4.
                Array.Copy(BitConverter.GetBytes(id), data, 4);
                Array.Copy(BitConverter.GetBytes(FingerID), 0, data, 4, FingerID.ToString().Length);
                Array.Copy(BitConverter.GetBytes(Flag), 0, data, 5, Flag.ToString().Length);
                length = 6;
                this.gIsEnroll = 1;
            }
            else
            {
                Array.Copy(BitConverter.GetBytes(id), data, 4);
                Array.Copy(BitConverter.GetBytes(FingerID), 0, data, 2, FingerID.ToString().Length);
                Array.Copy(BitConverter.GetBytes(Flag), 0, data, 3, Flag.ToString().Length);
                length = 4;
            }
            result = this.myInterface.SendCmd(ref commandType, data, 30, length, this.WaitTimeForACommand);
            if (commandType != 0x7d0)
            {
                return result;
            }
            return 1;
        }

        public bool StartIdentify()
        {
            if (!this.Connected)
            {
                this.m_LastError = -1;
            }
            else
            {
                this.m_LastError = this.Z_StartIdentify();
            }
            if (1 == this.m_LastError)
            {
                return true;
            }
            return false;
        }

        private int Z_StartIdentify()
        {
            ushort commandType = 60;
            if (!this.Connected)
            {
                return -1;
            }
            int result = this.myInterface.SendCmd(ref commandType, null, 0, 0, this.WaitTimeForACommand);
            if (commandType != 0x7d0)
            {
                return result;
            }
            return 1;
        }

        public bool GetUserTmpEx(int dwMachineNumber, string dwEnrollNumber, int dwFingerIndex, ref int Flag, ref byte[] TmpData, ref int TmpLength)
        {
            // The template length starts at TMP_BUF_LEN and is copied back to the caller only on
            // success.
            int tmpLength = TMP_BUF_LEN;
            byte[] bytes = new byte[0x18];
            // The enroll number must fit in 24 bytes. Padding nulls are removed before int.Parse,
            // which throws on non-numeric text.
            Array.Copy(Encoding.Default.GetBytes(dwEnrollNumber), bytes, dwEnrollNumber.ToString().Length);
            string s = Encoding.ASCII.GetString(bytes, 0, 0x18).Replace("\0", "");
            this.m_LastError = this.Z_QueryUserTempEx(int.Parse(s), dwFingerIndex, ref Flag, ref TmpData, ref tmpLength);
            if (1 == this.m_LastError)
            {
                TmpLength = tmpLength;
                return true;
            }
            return false;
        }

        public bool GetDeviceStrInfo(int dwMachineNumber, int dwInfo, ref string Value)
        {
            byte[] sourceArray = new byte[100];
            if ((this.m_LastError = this.Z_GetDeviceStrInfo(dwInfo, ref sourceArray)) == 1)
            {
                // Only 0x57 of the 100 bytes are filled, so the text always holds a null and
                // IndexOf never returns -1 here.
                Value = Encoding.Default.GetString(sourceArray);
                Value = Value.Remove(Value.IndexOf("\0"));
                return true;
            }
            return false;
        }

        private int Z_GetDeviceStrInfo(int tag, ref byte[] Value)
        {
            ushort commandType = 0x0b;
            byte[] buffer = new byte[100];
            if (!this.Connected)
            {
                return -1;
            }
            // The request is the 13-byte text followed by the 4-byte tag, 17 bytes in all. The
            // answer starts at byte 13 of the reply, and 0x57 bytes of it are copied out.
            Array.Copy(Encoding.Default.GetBytes("GetDeviceInfo"), buffer, 13);
            Array.Copy(BitConverter.GetBytes(tag), 0, buffer, 13, 4);
            this.myInterface.SendCmd(ref commandType, buffer, 100, 17, this.WaitTimeForACommand);
            if (commandType != 0x7d0)
            {
                return -2;
            }
            Array.Copy(buffer, 13, Value, 0, 0x57);
            return 1;
        }

        public bool GetHIDEventCardNumAsStr(ref string strHIDEventCardNum)
        {
            if (this.HIDEvent == 1)
            {
                // The card number is the first 4 bytes of the event buffer read as an unsigned
                // 32-bit value in machine byte order. It is reported only when HIDEvent is 1.
                strHIDEventCardNum = BitConverter.ToUInt32(this.ENVENT_CardNumver, 0).ToString();
                return true;
            }
            return false;
        }

        public bool UseGroupTimeZone()
        {
            if (1 == this.m_UseGroup)
            {
                return true;
            }
            return false;
        }
    }
}
