/*
 * Runs device commands that delete and clear user holidays, read holiday tables, and read, write
 * and delete user face templates. Each public method checks or packs its arguments and calls a
 * private Z_ helper. The helper builds a byte payload, sends it through myInterface and returns a
 * status code, which the public method maps onto m_LastError and a bool. The helpers report -1
 * when Connected is false and 1 when the device answers with reply 2000. Face writes and deletes
 * also set m_NeedRefresh after success.
 */
namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// Deletes holiday index 0 of the user. A negative user number is rejected with code 4
        /// before anything is sent. On success m_LastError is 1; on any helper failure it ends as
        /// 0, replacing the -1 or -2 the helper may have stored.
        /// </summary>
        public bool SSR_DeleteUserHoliday_Spa(int dwMachineNumber, int UserNo)
        {
            if (UserNo < 0)
            {
                m_LastError = 4;
                return false;
            }
            if (Z_DelUserHoliday(UserNo, 0))
            {
                m_LastError = 1;
                return true;
            }
            m_LastError = 0;
            return false;
        }

        /// <summary>
        /// Same flow as SSR_DeleteUserHoliday_Spa, but with a caller-chosen holiday index. Both
        /// numbers must be non-negative, and any helper failure leaves m_LastError at 0.
        /// </summary>
        public bool DeleteUserHolidayEx_Spa(int dwMachineNumber, int UserNo, int HolidayIndex)
        {
            if (UserNo < 0 || HolidayIndex < 0)
            {
                m_LastError = 4;
                return false;
            }
            if (Z_DelUserHoliday(UserNo, HolidayIndex))
            {
                m_LastError = 1;
                return true;
            }
            m_LastError = 0;
            return false;
        }

        /// <summary>
        /// Behaves exactly like DeleteUserHolidayEx_Spa.
        /// </summary>
        public bool SSR_DeleteUserHolidayEx_Spa(int dwMachineNumber, int UserNo, int HolidayIndex)
        {
            if (UserNo < 0 || HolidayIndex < 0)
            {
                m_LastError = 4;
                return false;
            }
            if (Z_DelUserHoliday(UserNo, HolidayIndex))
            {
                m_LastError = 1;
                return true;
            }
            m_LastError = 0;
            return false;
        }

        /// <summary>
        /// Sends command 1722 with an 8-byte payload and a timeout of 4000 ms plus
        /// WaitTimeForACommand. Reply 2001 with send result 2 counts as a device refusal (0). Any
        /// other reply besides 2000 gives -2.
        /// </summary>
        private bool Z_DelUserHoliday(int UserID, int HolidayIndex)
        {
            ushort command = 1722;
            int[] values = new int[2];
            byte[] data = new byte[8];
            int result = 0;
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            // The user number and the low byte of the holiday index each go into a little-endian 4-byte slot.
            values[0] = UserID;
            // Only the low byte of the index survives the cast, so an index of 300 is sent as 44.
            values[1] = (byte)HolidayIndex;
            System.Array.Copy(System.BitConverter.GetBytes(values[0]), 0, data, 0, 4);
            System.Array.Copy(System.BitConverter.GetBytes(values[1]), 0, data, 4, 4);
            result = myInterface.SendCmd(ref command, data, 0, 8, 4000 + WaitTimeForACommand);
            if (command == 2001 && result == 2)
            {
                m_LastError = 0;
                return false;
            }
            if (command != 2000)
            {
                m_LastError = -2;
                return false;
            }
            m_LastError = 1;
            return true;
        }

        /// <summary>
        /// Runs the holiday clear command and, like the delete wrappers, turns any helper failure
        /// into m_LastError 0.
        /// </summary>
        public bool ClearUserHoliday_Spa(int dwMachineNumber)
        {
            if (Z_ClearUserHoliday())
            {
                m_LastError = 1;
                return true;
            }
            m_LastError = 0;
            return false;
        }

        public bool SSR_ClearUserHoliday_Spa(int dwMachineNumber)
        {
            if (Z_ClearUserHoliday())
            {
                m_LastError = 1;
                return true;
            }
            m_LastError = 0;
            return false;
        }

        /// <summary>
        /// Sends command 1723 with no payload and a timeout of 3000 ms plus WaitTimeForACommand.
        /// Only reply 2000 counts as success; the send result itself is not examined.
        /// </summary>
        private bool Z_ClearUserHoliday()
        {
            ushort command = 1723;
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            byte[] data = null;
            int length = 0;
            myInterface.SendCmd(ref command, data, length, 0, 3000 + WaitTimeForACommand);
            if (command == 2000)
            {
                m_LastError = 1;
                return true;
            }
            m_LastError = -2;
            return false;
        }

        /// <summary>
        /// Returns the holiday table as text. The helper writes eight-character fields into data,
        /// and all 210 bytes are decoded with Encoding.Default. Bytes the helper leaves untouched
        /// stay zero and appear as NUL characters in the string. The length the helper reports is
        /// not used here.
        /// </summary>
        public bool GetHoliday(int dwMachineNumber, ref string Holiday)
        {
            byte[] data = new byte[210];
            byte[] text = new byte[210];
            int length = 0;
            m_LastError = Z_GetHoliday(ref data, ref length);
            if (m_LastError != 1)
            {
                return false;
            }
            System.Array.Copy(data, text, text.Length);
            Holiday = System.Text.Encoding.Default.GetString(text);
            return true;
        }

        /// <summary>
        /// Sends the 4-byte HTZID with command 300 and reads the reply back into the local data
        /// buffer, which is then marshalled into THoliday. Text fields are written into the
        /// caller's buff, not into data.
        /// </summary>
        private int Z_GetHoliday(ref byte[] buff, ref int Len)
        {
            ushort command = 300;
            byte[] data = new byte[210];
            int timeZoneId = HTZID;
            int count = 0;
            if (!Connected)
            {
                return -1;
            }
            System.Array.Copy(System.BitConverter.GetBytes(timeZoneId), data, 4);
            myInterface.SendCmd(ref command, data, data.Length, 4, WaitTimeForACommand);
            if (command != 2000)
            {
                return -2;
            }
            count = 0;
            THoliday tHoliday = new THoliday();
            tHoliday = (THoliday)RawDeserialize(data, 0, typeof(THoliday));
            // The holiday table has 24 entries of 8 bytes, each with two intervals of two values.
            for (int index = 0; index < 24; index++)
            {
                // Counts the entries whose four values add up to exactly 1. Len is eight bytes per
                // counted entry, not per entry written.
                if (tHoliday.intervals[index * 8] + tHoliday.intervals[index * 8 + 2] + tHoliday.intervals[index * 8 + 4] + tHoliday.intervals[index * 8 + 6] == 1)
                {
                    count++;
                }
                string format = "{0:D2}{1:D2}{2:D2}{3:D2}";
                object[] values = new object[4];
                values[0] = tHoliday.intervals[index * 8];
                values[1] = tHoliday.intervals[index * 8 + 2];
                values[2] = tHoliday.intervals[index * 8 + 4];
                values[3] = tHoliday.intervals[index * 8 + 6];
                // Each value is padded to at least two digits, so 1, 2, 12 and 31 give "01021231",
                // copied to offset index*8 in buff.
                string text = string.Format(format, values);
                System.Array.Copy(System.Text.Encoding.Default.GetBytes(text), 0, buff, index * 8, text.Length);
            }
            Len = count * 8;
            return 1;
        }

        /// <summary>
        /// The ref arguments are filled only after the helper reports 1, so on failure they keep
        /// the caller's previous values.
        /// </summary>
        public bool SSR_GetHoliday(int dwMachineNumber, int HolidayID, ref int BeginMonth, ref int BeginDay, ref int EndMonth, ref int EndDay, ref int TimeZoneID)
        {
            int beginMonth = 0;
            int beginDay = 0;
            int endMonth = 0;
            int endDay = 0;
            int timeZoneID = 0;
            m_LastError = Z_GetHolidayTZ(HolidayID, ref beginMonth, ref beginDay, ref endMonth, ref endDay, ref timeZoneID);
            if (m_LastError != 1)
            {
                return false;
            }
            BeginMonth = beginMonth;
            BeginDay = beginDay;
            EndMonth = endMonth;
            EndDay = endDay;
            TimeZoneID = timeZoneID;
            return true;
        }

        /// <summary>
        /// Sends command 91 with the holiday ID and reads the answer into buff. Reply 2001 maps to
        /// -100 and any other non-2000 reply to -2.
        /// </summary>
        private int Z_GetHolidayTZ(int HolidayID, ref int BeginMonth, ref int BeginDay, ref int EndMonth, ref int EndDay, ref int TZ)
        {
            ushort command = 91;
            THolidayTz holiday = new THolidayTz();
            byte[] buff = new byte[100];
            if (!Connected)
            {
                return -1;
            }
            // Valid holiday IDs run from 1 to MAXHOLIDAYNO inclusive. Anything outside that range
            // returns 4 (bad argument) before the request is sent.
            if (HolidayID < 1 || HolidayID > MAXHOLIDAYNO)
            {
                return 4;
            }
            holiday.ID = (ushort)HolidayID;
            byte[] value = System.BitConverter.GetBytes(holiday.ID);
            // Copies as many bytes of the 2-byte ID as the decimal ID has digits: ID 7 copies one
            // byte, ID 42 copies both.
            System.Array.Copy(value, buff, HolidayID.ToString().Length);
            myInterface.SendCmd(ref command, buff, System.Runtime.InteropServices.Marshal.SizeOf((object)holiday), System.Runtime.InteropServices.Marshal.SizeOf((object)holiday), WaitTimeForACommand);
            if (command != 2000)
            {
                if (command == 2001)
                {
                    return -100;
                }
                return -2;
            }
            // Only the first 10 bytes of the reply are marshalled. HDate holds begin month, begin
            // day, end month and end day, then the time zone at index 4.
            holiday = (THolidayTz)RawSerializeObjectWithBidimensionalArray(buff, 0, typeof(THolidayTz));
            TZ = holiday.HDate[4];
            BeginMonth = holiday.HDate[0];
            BeginDay = holiday.HDate[1];
            EndMonth = holiday.HDate[2];
            EndDay = holiday.HDate[3];
            return 1;
        }

        /// <summary>
        /// Marshals a fixed 10 bytes, starting at startIndex, into a new instance of anytype
        /// through unmanaged memory that is freed before returning. If the array holds fewer than
        /// 10 bytes, null comes back.
        /// </summary>
        public static object RawSerializeObjectWithBidimensionalArray(byte[] rawdatas, int startIndex, System.Type anytype)
        {
            int size = 10;
            if (size > rawdatas.Length)
            {
                return null;
            }
            System.IntPtr buffer = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            System.Runtime.InteropServices.Marshal.Copy(rawdatas, startIndex, buffer, size);
            object result = System.Runtime.InteropServices.Marshal.PtrToStructure(buffer, anytype);
            System.Runtime.InteropServices.Marshal.FreeHGlobal(buffer);
            return result;
        }

        /// <summary>
        /// Packs the enroll number into a 24-byte zero-padded block and reads the face into
        /// TmpData. TmpLength goes in as the read size and comes back as the value ZEMBPRO_READDATA
        /// returns.
        /// </summary>
        public bool GetUserFace(int dwMachineNumber, string dwEnrollNumber, int dwFaceIndex, ref byte[] TmpData, ref int TmpLength)
        {
            byte[] enrollNumber = new byte[24];
            // An enroll number longer than 24 characters makes Array.Copy throw.
            System.Array.Copy(System.Text.Encoding.Default.GetBytes(dwEnrollNumber), enrollNumber, dwEnrollNumber.Length);
            m_LastError = Z_GetUserFace(enrollNumber, dwFaceIndex, ref TmpData, ref TmpLength);
            if (m_LastError == 1)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Reads into a FACE_BUF_LEN buffer and converts the returned bytes to characters with
        /// EncodeStr, whose result becomes TmpLength. The string is built from the whole char
        /// array, so it is FACE_BUF_LEN characters long and TmpLength marks the used part.
        /// </summary>
        public bool GetUserFaceStr(int dwMachineNumber, string dwEnrollNumber, int dwFaceIndex, ref string TmpData, ref int TmpLength)
        {
            byte[] enrollNumber = new byte[24];
            byte[] buff = new byte[FACE_BUF_LEN];
            TmpLength = FACE_BUF_LEN;
            System.Array.Copy(System.Text.Encoding.Default.GetBytes(dwEnrollNumber), enrollNumber, dwEnrollNumber.Length);
            m_LastError = Z_GetUserFace(enrollNumber, dwFaceIndex, ref buff, ref TmpLength);
            if (m_LastError != 1)
            {
                return false;
            }
            char[] chars = new char[FACE_BUF_LEN];
            TmpLength = EncodeStr(chars, buff, TmpLength);
            TmpData = new string(chars);
            return true;
        }

        private int Z_GetUserFace(byte[] EnrollNumber, int FaceIndex, ref byte[] faceBuf, ref int TmpBufLength)
        {
            ushort command = 150;
            if (!Connected)
            {
                return -1;
            }
            // The first 28 bytes of faceBuf serve as the request header: the 24-byte enroll
            // number, a zero byte at 24, then the face index at 25. The caller's buffer
            // must therefore hold at least 28 bytes, and these bytes are overwritten by the read.
            System.Array.Copy(EnrollNumber, faceBuf, 24);
            faceBuf[24] = 0;
            faceBuf[25] = (byte)FaceIndex;
            // Reply 2001 gives 0 and anything else other than 2000 gives -2. TmpBufLength takes
            // the value returned by the read even when the read fails.
            TmpBufLength = myInterface.ZEMBPRO_READDATA(ref command, faceBuf, TmpBufLength, 28, BlockSize, WaitTimeFor1KData);
            if (command == 2001)
            {
                return 0;
            }
            if (command != 2000)
            {
                return -2;
            }
            return 1;
        }

        /// <summary>
        /// Sends TmpLength bytes of TmpData as the face template and sets m_NeedRefresh on success.
        /// </summary>
        public bool SetUserFace(int dwMachineNumber, string dwEnrollNumber, int dwFaceIndex, byte[] TmpData, int TmpLength)
        {
            byte[] enrollNumber = new byte[24];
            System.Array.Copy(System.Text.Encoding.Default.GetBytes(dwEnrollNumber), enrollNumber, dwEnrollNumber.Length);
            m_LastError = Z_SetUserFace(enrollNumber, dwFaceIndex, TmpData, TmpLength);
            if (m_LastError != 1)
            {
                return false;
            }
            m_NeedRefresh = true;
            return true;
        }

        /// <summary>
        /// Decodes the text template into inBuff with DecodeStr. A result of zero or less is
        /// reported as bad argument 4 without contacting the device.
        /// </summary>
        public bool SetUserFaceStr(int dwMachineNumber, string dwEnrollNumber, int dwFaceIndex, string TmpData, int TmpLength)
        {
            byte[] inBuff = new byte[FACE_BUF_LEN + 1];
            byte[] enrollNumber = new byte[24];
            int length = 0;
            byte[] bytes = System.Text.Encoding.Default.GetBytes(dwEnrollNumber);
            System.Array.Copy(bytes, enrollNumber, dwEnrollNumber.Length);
            length = DecodeStr(TmpData, inBuff);
            if (length <= 0)
            {
                m_LastError = 4;
                return false;
            }
            m_LastError = Z_SetUserFace(enrollNumber, dwFaceIndex, inBuff, length);
            if (m_LastError != 1)
            {
                return false;
            }
            m_NeedRefresh = true;
            return true;
        }

        /// <summary>
        /// Sends command 151 with a 28-byte header followed by the template, using a fixed 16000 ms
        /// timeout. A template longer than FACE_BUF_LEN bytes gives -3 without sending.
        /// </summary>
        private int Z_SetUserFace(byte[] EnrollNumber, int FaceIndex, byte[] faceBuf, int TmpBufLength)
        {
            ushort command = 151;
            byte[] header = new byte[28];
            if (!Connected)
            {
                return -1;
            }
            int length = TmpBufLength;
            if (length > FACE_BUF_LEN)
            {
                return -3;
            }
            System.Array.Copy(EnrollNumber, header, 24);
            header[24] = 0;
            header[25] = (byte)FaceIndex;
            // Bytes 26-27 take the low two bytes of the little-endian length, so 2048 is written
            // as 0x00, 0x08.
            System.Array.Copy(System.BitConverter.GetBytes(length), 0, header, 26, 2);
            int result = myInterface.ZEMBPRO_SENDCMDDATA(ref command, faceBuf, length, header, 28, 16000);
            if (command == 2000)
            {
                return 1;
            }
            // When the reply is not 2000, the send result picks the code: 2 gives 0, 1 gives -4, 4
            // gives -5, and anything else gives -2.
            if (result == 2)
            {
                return 0;
            }
            if (result == 1)
            {
                return -4;
            }
            if (result == 4)
            {
                return -5;
            }
            return -2;
        }

        /// <summary>
        /// Deletes one face by enroll number and index, setting m_NeedRefresh on success.
        /// </summary>
        public bool DelUserFace(int dwMachineNumber, string dwEnrollNumber, int dwFaceIndex)
        {
            byte[] enrollNumber = new byte[24];
            System.Array.Copy(System.Text.Encoding.Default.GetBytes(dwEnrollNumber), enrollNumber, dwEnrollNumber.Length);
            m_LastError = Z_DelUserFace(enrollNumber, dwFaceIndex);
            if (m_LastError != 1)
            {
                return false;
            }
            m_NeedRefresh = true;
            return true;
        }

        private int Z_DelUserFace(byte[] EnrollNumber, int FaceIndex)
        {
            ushort command = 152;
            byte[] data = new byte[28];
            if (!Connected)
            {
                return -1;
            }
            System.Array.Copy(EnrollNumber, data, 24);
            data[24] = 0;
            data[25] = (byte)FaceIndex;
            // Uses the same 28-byte header layout as the face read and write, but bytes 26-27 stay
            // zero. Reply 2001 with result 2 gives 0, reply 2000 gives 1, and anything else gives
            // -2.
            int result = myInterface.SendCmd(ref command, data, 0, 28, 4000 + WaitTimeForACommand);
            if (command == 2001 && result == 2)
            {
                return 0;
            }
            if (command == 2000)
            {
                return 1;
            }
            return -2;
        }
    }
}
