/*
 * Sets up a device client and sends requests to a terminal. The constructor fills in buffers,
 * limits, lookup tables and option names; some of those names come from StringTable, which
 * XOR-decodes slices of one byte array on first use and caches the results. InitQuickUserTempEx
 * walks the template records that sit in Buffer and records, for each finger number, where the
 * last matching record lies. CustomWriteTFT copies text into a 100-byte block, and Z_WriteTFT
 * sends it as command 3000 through myInterface; it succeeds only when the reply code is 2000. The
 * delegates and small event classes set the shapes of the values that events carry.
 */
using System;
using System.Text;
using System.IO.Ports;
using System.Net.Sockets;
using System.Runtime.InteropServices;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// Sets defaults only and opens no connection: serial port 1 at 115200 baud, machine number
        /// 1 and a connect timeout of 8000 ms. The first construction also runs StringTable's
        /// static constructor, because OptionStrs calls its getters.
        /// </summary>
        public CZKEUEMNetClass()
        {
            m_BASE64 = 1;
            m_TZs = new int[5];
            m_CardNumber = new byte[8];
            m_CommPort = 1;
            m_MachineNumber = 1;
            m_BaudRate = 115200;
            m_comport = "";
            ENVENT_CardNumver = new byte[8];
            MAXHOLIDAYNO = 24;
            HTZ_END = 1;
            HTZ_DAY = 1;
            HTZID = 103;
            MAXCOMBNO = 10;
            MAXGROUPNO = 99;
            MAXTZNO = 50;
            FACE_BUF_LEN = 131072;
            RTLOGSIZE = 14;
            TFTRTLOGSIZE = 36;
            DataBuffer = new byte[8192];
            ZKFPV10_FINGER_INDEX = 15;
            TMP_BUF_LEN = 32768;
            MAX_BARCODE_NAME_LEN = 24;
            STATE_NAME_LEN = 14;
            tuser = new TUser();
            tssr_user = new SSR_TUser();
            // HEXCHAR is indexed by a 4-bit value (0–15), so a byte b becomes HEXCHAR[b >> 4]
            // followed by HEXCHAR[b & 0xF].
            HEXCHAR = new char[]{'0', '1', '2', '3', '4', '5', '6', '7', '8', '9', 'A', 'B', 'C', 'D', 'E', 'F'};
            // A character's position in this string is its 6-bit Base64 value, so 'A' is 0 and '/'
            // is 63.
            Base64Alphabet = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/";
            // Entry n has the low n bits set, for n from 0 to 8. For example, Base64Mask[6] is
            // 0x3f, which keeps six bits.
            Base64Mask = new int[] { 0x00, 0x01, 0x03, 0x07, 0x0f, 0x1f, 0x3f, 0x7f, 0xff };
            // Positions 3 to 9 come from StringTable.Get48 through Get54 and position 10 is an
            // empty string. Code that looks up options by index depends on this order, so
            // inserting or removing a name shifts every name after it.
            OptionStrs = (new String[]{"DeviceID","NewLng","IdleMinute",StringTable.Get48(),StringTable.Get49(),StringTable.Get50(),StringTable.Get51(),StringTable.Get52(),StringTable.Get53(),StringTable.Get54(),"",
                "NetworkOn","RS232On","RS485On","VoiceOn","MSpeed","IdlePower","AutoPowerOff","AutoPowerOn",
                "AutoPowerSuspend","AutoAlarm1","MThreshold","EThreshold","VThreshold","ShowScore",
                "UnlockPerson","OnlyPINCard","HiSpeedNet","MustEnroll","TOState","TOPin","TOMenu",
                "DtFmt","Must1To1","AutoAlarm2","AutoAlarm3","AutoAlarm4","AutoAlarm5","AutoAlarm6","AS1","AS2","AS3",
                "AS4","AS5","AS6","AS7","AS8","AS9","AS10","AS11","AS12","AS13","AS14","AS15","AS16","WGFailedID",
                "WGDuressID","WGSiteCode","WGPulseWidth","WGPulseInterval","~RFSStart","~RFSLen","~RFFPC",
                "CardKey","~ShowState","ControlOn","ControlStartTime","ControlMinute"});
            ConnTimeOutMS = 8000;
            // TUData holds two UInt16 fields, so Marshal.SizeOf returns 4 and userBufferPos starts
            // at 4.
            userBufferPos = (Marshal.SizeOf(new TUData()));
        }

        /// <summary>
        /// Returns -1 when not connected and otherwise always 1, whatever it finds. Its real output
        /// is a new fingerquicksearch object, which replaces the old one on every call, so fields
        /// left over from an earlier scan never remain.
        /// </summary>
        public int InitQuickUserTempEx()
        {
            Int32 ret = 0;
            TTemplate tempuser = new TTemplate();
            if (!Connected) return -1;
            fingerquicksearch = new TFPindex();
            ret = 0;

            // The scan stops for one of two reasons: TmpSize is reached, or a record's PIN ends
            // it.
            for (; ; )
            {
                // Ends the scan at the end of the templates that ReadAllTemplate left in Buffer,
                // after its 4-byte length.
                if (ret >= this.TmpSize)
                    break;
                tempuser = (TTemplate)RawDeserialize(Buffer, 4 + ret, typeof(TTemplate));
                // A record whose PIN is above 50000 stops the scan, so no record after it is
                // indexed, even if it lies within TmpSize.
                if (tempuser.PIN > 50000) break;
                // For FingerID 0–9, the stored position is the record's offset plus 6. A later
                // record with the same FingerID overwrites the earlier one, so each field ends up
                // holding the last match. Any other FingerID leaves every field unchanged. For
                // example, records at offsets 0 and 40 that both have FingerID 3 leave index3 =
                // 46.
                switch (tempuser.FingerID)
                {
                    case 3:
                        fingerquicksearch.index3 = (ret + 6);
                        break;
                    case 4:
                        fingerquicksearch.index4 = (ret + 6);
                        break;
                    case 5:
                        fingerquicksearch.index5 = (ret + 6);
                        break;
                    case 6:
                        fingerquicksearch.index6 = (ret + 6);
                        break;
                    case 7:
                        fingerquicksearch.index7 = (ret + 6);
                        break;
                    case 8:
                        fingerquicksearch.index8 = (ret + 6);
                        break;
                    case 9:
                        fingerquicksearch.index9 = (ret + 6);
                        break;
                    case 0:
                        fingerquicksearch.index0 = (ret + 6);
                        break;
                    case 1:
                        fingerquicksearch.index1 = (ret + 6);
                        break;
                    case 2:
                        fingerquicksearch.index2 = (ret + 6);
                        break;
                }
                // The scan advances by each record's own Size, so records can differ in length.
                // The next record is read exactly where this one ends.
                ret += tempuser.Size;
            }
            return 1;

        }

        /// <summary>
        /// Text that is empty or only whitespace returns false at once and leaves m_LastError
        /// unchanged. A null content throws from Trim.
        /// </summary>
        public bool CustomWriteTFT(String content)
        {
            byte[] hWndbuf = new byte[100];
            if (content.Trim() == "") return false;
            // The text is encoded with the platform's default code page, not UTF-8. Z_WriteTFT
            // decodes it with that same encoding to measure its length.
            System.Text.Encoding encoding = System.Text.Encoding.Default;
            byte[] buffer = encoding.GetBytes(content);
            // The copy length is the encoded byte count of content, capped at the 100-byte buffer.
            // Longer text is cut off at 100.
            System.Array.Copy(buffer, hWndbuf, Math.Min(buffer.Length, hWndbuf.Length));
            // Returns true only when m_LastError ends as 1. A missing connection sets it to -1,
            // and any other code from Z_WriteTFT also gives false.
            if (!Connected)
            {
                m_LastError = -1;
            }
            else
            {
                m_LastError = Z_WriteTFT(ref hWndbuf);
            }
            if (m_LastError == 1)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Builds the packet as a 4-byte length followed by the text bytes. It returns -1 when not
        /// connected, -2 when the reply code is not 2000, and 1 otherwise. hWndbuf is read but not
        /// changed.
        /// </summary>
        private int Z_WriteTFT(ref byte[] hWndbuf)
        {
            int len = 0;
            ushort cmd = 0;
            byte[] Buf = new byte[100];
            if (!Connected) return -1;
            // The buffer is zero-filled, so removing the NULs leaves the text, whose encoded byte
            // count is the length sent.
            len = System.Text.Encoding.Default.GetByteCount(System.Text.Encoding.Default.GetString(hWndbuf).Replace("\0", ""));
            // The text is capped at 96 bytes so that the 4-byte header plus the text fits the
            // 100-byte Buf. For "Hello": len is 5, Buf holds 5 in bytes 0–3 and the text in bytes
            // 4–8, and 9 bytes are sent.
            if ((len) > 100 - 4)
            {
                len = 100 - 4;
            }
            // BitConverter writes len in the machine's byte order; on little-endian machines the
            // low byte comes first.
            System.Array.Copy(BitConverter.GetBytes(len), Buf, 4);
            System.Array.Copy(hWndbuf, 0, Buf, 4, len);
            len = len + 4;
            // cmd carries the command code 3000 into SendCmd. Through ref, it then carries
            // back the terminal's reply code.
            cmd = 3000;
            // The whole 100-byte buffer is passed as the capacity, while len limits how much is
            // sent.
            myInterface.SendCmd(ref cmd, Buf, 100, len, WaitTimeForACommand);

            // The return value of SendCmd is ignored. Only the reply code left in cmd decides
            // success.
            if (cmd != 2000)
            {
                return -2; //Failed to communicate with device
            }
            return 1;
        }

        /// <summary>
        /// These delegates give the handler signatures for terminal events. Some pass a single
        /// wrapper object such as _IZKEMEvents_OnKeyPressEvent, and others pass the values as
        /// separate arguments.
        /// </summary>
        public delegate void OnAlarmEvent(object sender, _IZKEMEvents_OnAlarmEvent e);
        public delegate void OnAttTransactionEvent(object sender, UInt32 enrollNumber, int isValid, int attState, int vertification,
            int year, int month, int day, int hour, int minute, int second);
        public delegate void OnAttTransactionExEvent(object sender, UInt32 enrollNumber, int isValid, int attState, int vertification,
            int year, int month, int day, int hour, int minute, int second, int workCode);
        public delegate void OnConnectedEvent(object sender);
        public delegate void OnDeleteTemplateEvent(object sender, UInt32 enrollNumber, int fingerIndex);
        public delegate void OnDisConnectedEvent(object sender);
        public delegate void OnDoorEvent(object sender, _IZKEMEvents_OnDoorEvent e);
        public delegate void OnEmptyCardEvent(object sender, _IZKEMEvents_OnEmptyCardEvent e);
        public delegate void OnEnrollFingerEvent(object sender, uint EnrollNumber, int FingerIndex, int ActionResult, int TemplateLength, byte[] pTemplateBuffer);
        public delegate void OnEnterMenuEvent(object sender, System.String id);
        public delegate void OnEventNumEvent(object sender, int ansSize);
        public delegate void OnFingerEvent(object sender);
        public delegate void OnFingerFeatureEvent(object sender, _IZKEMEvents_OnFingerFeatureEvent e);
        public delegate void OnHIDNumEvent(object sender, _IZKEMEvents_OnHIDNumEvent e);
        public delegate void OnIsInvalidUserEvent(object sender, UInt32 EnrollNumber, byte[] pState);
        public delegate void OnJobCostingTransactionExEvent(object sender, UInt32 enrollNumber, int state, int vertification,
            int workcode, int year, int month, int day, int hour, int minute, int second, String cardsn,
            String cardupgradedsn, int intMachineID, int tnaState, int tnaOvertime);
        public delegate void OnKeyPressEvent(object sender, _IZKEMEvents_OnKeyPressEvent e);
        public delegate void OnNewUserEvent(object sender, UInt32 EnrollNumber, byte[] pochCardNo, byte[] pPsw, byte[] bPriority);
        public delegate void OnVerifyEvent(object sender, int UserID, int UserAttState);
        public delegate void OnWriteCardEvent(object sender, _IZKEMEvents_OnWriteCardEvent e);

        /// <summary>
        /// Six 32-bit unsigned fields in declared order, which take 24 bytes in the default
        /// sequential layout.
        /// </summary>
        struct TTime
        {
            UInt32 Year;
            UInt32 Month;
            UInt32 Day;
            UInt32 Hour;
            UInt32 Minute;
            UInt32 Second;
        }
    }
}
/// <summary>
/// Each getter decodes its own slice of Data only once and then returns the cached string. All 55
/// slices lie end to end, each offset being the previous offset plus its length, and each key is
/// the slice index plus 3.
/// </summary>
static class StringTable
{
    /// <summary>
    /// XOR is applied to Data in place, so after a slice is decoded its bytes no longer hold the
    /// encoded form.
    /// </summary>
    static byte[] Data;
    /// <summary>
    /// Has one slot per getter (55). A null slot means that slice has not been decoded yet.
    /// </summary>
    static string[] Cache;

    /// <summary>
    /// Clamps the slice to Data, XORs each byte with key, reads the result as UTF-8 and caches it.
    /// When offset lies past the end, offset becomes Data.Length and length becomes 0, so an empty
    /// string is stored.
    /// </summary>
    private static string Decode(int index, int offset, int length, int key)
    {
        // Data holds 633 bytes, 11 fewer than the last two slices reach (635+9); without this
        // the constructor's call of Get53 and Get54 throws. Those two come out short.
        offset = Math.Min(offset, Data.Length);
        length = Math.Min(length, Data.Length - offset);
        // Because the bytes change in place, decoding the same slice a second time would XOR them
        // back to their encoded form. Only the null check in the getters prevents that.
        for (int position = offset; position < offset + length; position++)
        {
            Data[position] = (byte)(Data[position] ^ key);
        }
        string text = System.Text.Encoding.UTF8.GetString(Data, offset, length);
        // Any string returned is cached, including an empty one. Because the slot is then no
        // longer null, the slice is never XORed again.
        Cache[index] = text;
        return text;
    }

    /// <summary>
    /// Every getter follows this pattern: return the cached slot if set, otherwise decode. The
    /// arguments are fixed per getter, so changing an offset or length in one of them shifts
    /// nothing else but can overlap a neighbouring slice.
    /// </summary>
    public static string Get0() { return Cache[0] ?? Decode(0, 0, 3, 3); }
    public static string Get1() { return Cache[1] ?? Decode(1, 3, 9, 4); }
    public static string Get2() { return Cache[2] ?? Decode(2, 12, 15, 5); }
    public static string Get3() { return Cache[3] ?? Decode(3, 27, 5, 6); }
    public static string Get4() { return Cache[4] ?? Decode(4, 32, 22, 7); }
    public static string Get5() { return Cache[5] ?? Decode(5, 54, 24, 8); }
    public static string Get6() { return Cache[6] ?? Decode(6, 78, 19, 9); }
    public static string Get7() { return Cache[7] ?? Decode(7, 97, 16, 10); }
    public static string Get8() { return Cache[8] ?? Decode(8, 113, 4, 11); }
    public static string Get9() { return Cache[9] ?? Decode(9, 117, 8, 12); }
    public static string Get10() { return Cache[10] ?? Decode(10, 125, 10, 13); }
    public static string Get11() { return Cache[11] ?? Decode(11, 135, 10, 14); }
    public static string Get12() { return Cache[12] ?? Decode(12, 145, 8, 15); }
    public static string Get13() { return Cache[13] ?? Decode(13, 153, 8, 16); }
    public static string Get14() { return Cache[14] ?? Decode(14, 161, 9, 17); }
    public static string Get15() { return Cache[15] ?? Decode(15, 170, 3, 18); }
    public static string Get16() { return Cache[16] ?? Decode(16, 173, 17, 19); }
    public static string Get17() { return Cache[17] ?? Decode(17, 190, 16, 20); }
    public static string Get18() { return Cache[18] ?? Decode(18, 206, 9, 21); }
    public static string Get19() { return Cache[19] ?? Decode(19, 215, 8, 22); }
    public static string Get20() { return Cache[20] ?? Decode(20, 223, 13, 23); }
    public static string Get21() { return Cache[21] ?? Decode(21, 236, 14, 24); }
    public static string Get22() { return Cache[22] ?? Decode(22, 250, 4, 25); }
    public static string Get23() { return Cache[23] ?? Decode(23, 254, 3, 26); }
    public static string Get24() { return Cache[24] ?? Decode(24, 257, 6, 27); }
    public static string Get25() { return Cache[25] ?? Decode(25, 263, 8, 28); }
    public static string Get26() { return Cache[26] ?? Decode(26, 271, 10, 29); }
    public static string Get27() { return Cache[27] ?? Decode(27, 281, 18, 30); }
    public static string Get28() { return Cache[28] ?? Decode(28, 299, 12, 31); }
    public static string Get29() { return Cache[29] ?? Decode(29, 311, 5, 32); }
    public static string Get30() { return Cache[30] ?? Decode(30, 316, 41, 33); }
    public static string Get31() { return Cache[31] ?? Decode(31, 357, 24, 34); }
    public static string Get32() { return Cache[32] ?? Decode(32, 381, 10, 35); }
    public static string Get33() { return Cache[33] ?? Decode(33, 391, 11, 36); }
    public static string Get34() { return Cache[34] ?? Decode(34, 402, 9, 37); }
    public static string Get35() { return Cache[35] ?? Decode(35, 411, 10, 38); }
    public static string Get36() { return Cache[36] ?? Decode(36, 421, 10, 39); }
    public static string Get37() { return Cache[37] ?? Decode(37, 431, 11, 40); }
    public static string Get38() { return Cache[38] ?? Decode(38, 442, 9, 41); }
    public static string Get39() { return Cache[39] ?? Decode(39, 451, 29, 42); }
    public static string Get40() { return Cache[40] ?? Decode(40, 480, 9, 43); }
    public static string Get41() { return Cache[41] ?? Decode(41, 489, 3, 44); }
    public static string Get42() { return Cache[42] ?? Decode(42, 492, 42, 45); }
    public static string Get43() { return Cache[43] ?? Decode(43, 534, 8, 46); }
    public static string Get44() { return Cache[44] ?? Decode(44, 542, 12, 47); }
    public static string Get45() { return Cache[45] ?? Decode(45, 554, 12, 48); }
    public static string Get46() { return Cache[46] ?? Decode(46, 566, 4, 49); }
    public static string Get47() { return Cache[47] ?? Decode(47, 570, 7, 50); }
    public static string Get48() { return Cache[48] ?? Decode(48, 577, 6, 51); }
    public static string Get49() { return Cache[49] ?? Decode(49, 583, 11, 52); }
    public static string Get50() { return Cache[50] ?? Decode(50, 594, 10, 53); }
    public static string Get51() { return Cache[51] ?? Decode(51, 604, 10, 54); }
    public static string Get52() { return Cache[52] ?? Decode(52, 614, 13, 55); }
    public static string Get53() { return Cache[53] ?? Decode(53, 627, 8, 56); }
    public static string Get54() { return Cache[54] ?? Decode(54, 635, 9, 57); }

    /// <summary>
    /// Runs before the first getter call. It creates the empty cache and the encoded byte array, so
    /// all slots begin as null.
    /// </summary>
    static StringTable()
    {
        Cache = new string[55];
        Data = (new byte[]{
(byte)0x40,(byte)0x4c,(byte)0x4e,(byte)0x29,(byte)0x29,(byte)0x29,(byte)0x29,(byte)0x29,(byte)0x29,(byte)0x29,(
byte)0x29,(byte)0x29,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2a,(
byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2b,(byte)0x2b,(byte)0x2b,(
byte)0x2b,(byte)0x2b,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x2a,(byte)0x39,(
byte)0x39,(byte)0x39,(byte)0x45,(byte)0x66,(byte)0x63,(byte)0x27,(byte)0x64,(byte)0x6f,(byte)0x62,(byte)0x64,
(byte)0x6c,(byte)0x74,(byte)0x72,(byte)0x6a,(byte)0x7b,(byte)0x7c,(byte)0x69,(byte)0x7a,(byte)0x7c,(byte)0x28,
(byte)0x7a,(byte)0x6d,(byte)0x69,(byte)0x6c,(byte)0x61,(byte)0x66,(byte)0x6f,(byte)0x57,(byte)0x57,(byte)0x57,
(byte)0x57,(byte)0x57,(byte)0x57,(byte)0x57,(byte)0x57,(byte)0x57,(byte)0x57,(byte)0x57,(byte)0x7b,(byte)0x6c,
(byte)0x68,(byte)0x6d,(byte)0x29,(byte)0x6d,(byte)0x68,(byte)0x7d,(byte)0x68,(byte)0x29,(byte)0x7a,(byte)0x60,
(byte)0x73,(byte)0x6c,(byte)0x29,(byte)0x33,(byte)0x72,(byte)0x39,(byte)0x74,(byte)0x56,(byte)0x56,(byte)0x56,
(byte)0x56,(byte)0x6f,(byte)0x64,(byte)0x6e,(byte)0x5a,(byte)0x65,(byte)0x63,(byte)0x64,(byte)0x7e,(byte)0x4e,
(byte)0x79,(byte)0x7e,(byte)0x30,(byte)0x78,(byte)0x79,(byte)0x68,(byte)0x31,(byte)0x5a,(byte)0x69,(byte)0x7e,
(byte)0x2c,(byte)0x39,(byte)0x22,(byte)0x3c,(byte)0x38,(byte)0x73,(byte)0x5d,(byte)0x44,(byte)0x43,(byte)0x3f,
(byte)0x5a,(byte)0x64,(byte)0x69,(byte)0x79,(byte)0x65,(byte)0x70,(byte)0x4b,(byte)0x76,(byte)0x7a,(byte)0x6b,
(byte)0x60,(byte)0x6a,(byte)0x48,(byte)0x63,(byte)0x7a,(byte)0x4b,(byte)0x6a,(byte)0x79,(byte)0x66,(byte)0x6c,
(byte)0x6a,(byte)0x46,(byte)0x4b,(byte)0x47,(byte)0x7f,(byte)0x62,(byte)0x7b,(byte)0x53,(byte)0x7f,(byte)0x74,
(byte)0x75,(byte)0x6f,(byte)0x41,(byte)0x7d,(byte)0x70,(byte)0x65,(byte)0x77,(byte)0x7e,(byte)0x63,(byte)0x7c,
(byte)0x46,(byte)0x54,(byte)0x46,(byte)0x3c,(byte)0x3c,(byte)0x3c,(byte)0x3c,(byte)0x3c,(byte)0x3c,(byte)0x3c,
(byte)0x56,(byte)0x6b,(byte)0x70,(byte)0x76,(byte)0x63,(byte)0x67,(byte)0x7a,(byte)0x7c,(byte)0x7d,(byte)0x29,
(byte)0x67,(byte)0x71,(byte)0x7a,(byte)0x70,(byte)0x77,(byte)0x79,(byte)0x70,(byte)0x34,(byte)0x72,(byte)0x75,
(byte)0x7d,(byte)0x78,(byte)0x71,(byte)0x70,(byte)0x34,(byte)0x2e,(byte)0x5c,(byte)0x45,(byte)0x54,(byte)0x71,
(byte)0x71,(byte)0x67,(byte)0x70,(byte)0x66,(byte)0x66,(byte)0x40,(byte)0x73,(byte)0x64,(byte)0x36,(byte)0x23,
(byte)0x38,(byte)0x27,(byte)0x27,(byte)0x5e,(byte)0x47,(byte)0x56,(byte)0x73,(byte)0x73,(byte)0x65,(byte)0x72,
(byte)0x64,(byte)0x64,(byte)0x2a,(byte)0x6c,(byte)0x27,(byte)0x6a,(byte)0x66,(byte)0x4b,(byte)0x7d,(byte)0x6a,
(byte)0x71,(byte)0x79,(byte)0x74,(byte)0x56,(byte)0x6d,(byte)0x75,(byte)0x7a,(byte)0x7d,(byte)0x6a,(byte)0x25,
(byte)0x5e,(byte)0x4c,(byte)0x50,(byte)0x5d,(byte)0x57,(byte)0x5b,(byte)0x59,(byte)0x60,(byte)0x2b,(byte)0x21,
(byte)0x5f,(byte)0x29,(byte)0x66,(byte)0x4a,(byte)0x79,(byte)0x6e,(byte)0x3c,(byte)0x2a,(byte)0x32,(byte)0x2c,
(byte)0x2d,(byte)0x63,(byte)0x51,(byte)0x72,(byte)0x7e,(byte)0x76,(byte)0x5b,(byte)0x68,(byte)0x73,(byte)0x52,
(byte)0x73,(byte)0x5a,(byte)0x7f,(byte)0x67,(byte)0x72,(byte)0x77,(byte)0x79,(byte)0x76,(byte)0x6a,(byte)0x4d,
(byte)0x7f,(byte)0x68,(byte)0x77,(byte)0x70,(byte)0x79,(byte)0x4a,(byte)0x77,(byte)0x73,(byte)0x7b,(byte)0x4c,
(byte)0x6b,(byte)0x7e,(byte)0x71,(byte)0x7b,(byte)0x7e,(byte)0x6d,(byte)0x7b,(byte)0x4b,(byte)0x76,(byte)0x72,
(byte)0x7a,(byte)0x12,(byte)0x10,(byte)0x10,(byte)0x10,(byte)0xd,(byte)0x5a,(byte)0x11,(byte)0x1b,(byte)0x65,
(byte)0x15,(byte)0x5c,(byte)0xc,(byte)0x5a,(byte)0x10,(byte)0x1b,(byte)0x65,(byte)0x13,(byte)0x5c,(byte)0xc,(
byte)0x5a,(byte)0x13,(byte)0x1b,(byte)0x65,(byte)0x13,(byte)0x5c,(byte)0x1,(byte)0x5a,(byte)0x12,(byte)0x1b,
(byte)0x65,(byte)0x13,(byte)0x5c,(byte)0x1b,(byte)0x5a,(byte)0x15,(byte)0x1b,(byte)0x65,(byte)0x13,(byte)0x5c,
(byte)0x1b,(byte)0x5a,(byte)0x14,(byte)0x1b,(byte)0x65,(byte)0x13,(byte)0x5c,(byte)0x59,(byte)0x12,(byte)0x18,
(byte)0x66,(byte)0x10,(byte)0x5f,(byte)0x59,(byte)0x13,(byte)0x18,(byte)0x66,(byte)0x10,(byte)0x5f,(byte)0x59,
(byte)0x10,(byte)0x18,(byte)0x66,(byte)0x10,(byte)0x5f,(byte)0x59,(byte)0x11,(byte)0x18,(byte)0x66,(byte)0x10,
(byte)0x5f,(byte)0x74,(byte)0x4a,(byte)0x46,(byte)0x44,(byte)0x42,(byte)0x4d,(byte)0x47,(byte)0x65,(byte)0x4e,
(byte)0x57,(byte)0x73,(byte)0x4d,(byte)0x41,(byte)0x43,(byte)0x45,(byte)0x4a,(byte)0x40,(byte)0x62,(byte)0x49,
(byte)0x50,(byte)0x19,(byte)0x7f,(byte)0x6e,(byte)0x71,(byte)0x40,(byte)0x46,(byte)0x4a,(byte)0x5,(byte)0x60,
(byte)0x70,(byte)0x58,(byte)0x69,(byte)0x63,(byte)0x6b,(byte)0x70,(byte)0x43,(byte)0x48,(byte)0x42,(byte)0x49,
(byte)0x54,(byte)0x65,(byte)0x4e,(byte)0x48,(byte)0x64,(byte)0x4b,(byte)0x48,(byte)0x44,(byte)0x4c,(byte)0x7,
(byte)0x6e,(byte)0x56,(byte)0x6c,(byte)0x4d,(byte)0x5e,(byte)0x41,(byte)0x4b,(byte)0x4d,(byte)0x66,(byte)0x49,
(byte)0x45,(byte)0x4d,(byte)0x57,(byte)0x7b,(byte)0x6f,(byte)0x6a,(byte)0x48,(byte)0x5b,(byte)0x4d,(byte)0x66,
(byte)0x47,(byte)0x18,(byte)0x4,(byte)0x1a,(byte)0x4,(byte)0x1a,(byte)0x4,(byte)0x1a,(byte)0x6f,(byte)0x7f,
(byte)0xa,(byte)0x64,(byte)0x6f,(byte)0x7e,(byte)0xa,(byte)0x2,(byte)0x79,(byte)0x4f,(byte)0x5a,(byte)0x4,
(byte)0xa,(byte)0x18,(byte)0x1c,(byte)0x6,(byte)0xa,(byte)0x18,(byte)0x1a,(byte)0x1b,(byte)0x1c,(byte)0x3,
(byte)0x67,(byte)0x6a,(byte)0x65,(byte)0x6c,(byte)0x7e,(byte)0x6a,(byte)0x6c,(byte)0x6e,(byte)0x5,(byte)0x6f,
(byte)0x16,(byte)0x70,(byte)0x1d,(byte)0x1d,(byte)0x17,(byte)0x1d,(byte)0x1d,(byte)0x16,(byte)0x1d,(byte)0x1d,
(byte)0x17,(byte)0x1d,(byte)0x1d,(byte)0x16,(byte)0x1d,(byte)0x1d,(byte)0x17,(byte)0x1d,(byte)0x1d,(byte)0x16,
(byte)0x1d,(byte)0x1d,(byte)0x17,(byte)0x1d,(byte)0x1d,(byte)0x16,(byte)0x1d,(byte)0x1d,(byte)0x17,(byte)0x1d,
(byte)0x1d,(byte)0x16,(byte)0x1d,(byte)0x1d,(byte)0x17,(byte)0x1d,(byte)0x1d,(byte)0x16,(byte)0x78,(byte)0x4b,
(byte)0x5c,(byte)0xe,(byte)0x18,(byte)0x0,(byte)0x18,(byte)0x1e,(byte)0xec,(byte)0x90,(byte)0xec,(byte)0x90,
(byte)0xec,(byte)0x90,(byte)0x6a,(byte)0xed,(byte)0x8a,(byte)0xec,(byte)0x88,(byte)0x59,(byte)0x4e,(byte)0x60,
(byte)0x42,(byte)0x5f,(byte)0x54,(byte)0x45,(byte)0x53,(byte)0x44,(byte)0x64,(byte)0x59,(byte)0x5d,(byte)0x55,
(byte)0x7c,(byte)0x70,(byte)0x72,(byte)0xc,(byte)0x71,(byte)0x7d,(byte)0x7f,(byte)0x79,(byte)0x57,(byte)0x4b,
(byte)0xf,(byte)0x7f,(byte)0x5c,(byte)0x50,(byte)0x58,(byte)0x7c,(byte)0x5d,(byte)0x75,(byte)0x58,(byte)0x55,
(byte)0x46,(byte)0x59,(byte)0x75,(byte)0x40,(byte)0x40,(byte)0x78,(byte)0x5b,(byte)0x53,(byte)0x74,(byte)0x59,
(byte)0x54,(byte)0x47,(byte)0x58,(byte)0x7a,(byte)0x45,(byte)0x79,(byte)0x5a,(byte)0x52,(byte)0x77,(byte)0x5a,
(byte)0x57,(byte)0x44,(byte)0x5b,(byte)0x64,(byte)0x53,(byte)0x64,(byte)0x53,(byte)0x55,(byte)0x65,(byte)0x64,
(byte)0x5,(byte)0x4,(byte)0x5,(byte)0x75,(byte)0x56,(byte)0x42,(byte)0x53,(byte)0x65,(byte)0x56,(byte)0x43,
(byte)0x52,(byte)0x6a,(byte)0x6b,(byte)0xa,(byte)0xb,(byte)0xa,(byte)0x7b,(byte)0x6a,(byte)0x7b,(byte)0x6b,
(byte)0x6a,(byte)0xb,(byte)0xa,(byte)0xb,(byte)0x6a,(byte)0x4d,(byte)0x56,(byte)0x49});
    }
}
namespace TalleVik
{
    /// <summary>
    /// Two 16-bit fields with no padding, so the marshalled size is 4 bytes. The constructor relies
    /// on this for userBufferPos.
    /// </summary>
    internal struct TUData
{
	public UInt16  PIN;
	public UInt16 SMSID;
}

    /// <summary>
    /// There is one field per FingerID from 0 to 9. InitQuickUserTempEx sets each one to the offset
    /// of the last record with that FingerID plus 6. A field stays 0 when no such record was found.
    /// </summary>
    internal class TFPindex
    {
        public Int32 index0;
        public Int32 index1;
        public Int32 index2;
        public Int32 index3;
        public Int32 index4;
        public Int32 index5;
        public Int32 index6;
        public Int32 index7;
        public Int32 index8;
        public Int32 index9;
    }

    /// <summary>
    /// Its arguments are a data type, a size and the bytes received.
    /// </summary>
    public delegate int ReadCallBack(Int32 DataType, Int32 DataSize, byte[] DataBuffer);
    /// <summary>
    /// The transport seen by the client class. Cmd is passed by ref in several members, because it
    /// goes in as the command code and comes back holding the terminal's reply code, as Z_WriteTFT
    /// relies on.
    /// </summary>
    public interface IMyInterface
    {
        /// <summary>
        /// BufLen is Buf's capacity and SendLen is how many leading bytes of it are sent.
        /// </summary>
        int SendCmd(ref UInt16 Cmd, byte[] Buf, Int32 BufLen, Int32 SendLen, Int32 TimeOutMS);
        bool ZEMBPRO_SENDDATA(byte[] Buf, Int32 BufLen, Int32 TimeOutMS);
        int ZEMBPRO_READDB(byte DBFlag, Int32 BlockSize, byte[] Buffer, Int32 BufferSize);
        Int32 Init(String strIPAddress, Int32 Port,
        ReadCallBack CallBack, Int32 CommKey, Int32 ConnectionTimeOutMS);
        Int32 Close();
        int ZEMBPRO_READDATA2(ref UInt16 Cmd, byte[] Buf, Int32 BufLen, Int32 SendLen, Int32 blockSize, Int32 TimeOutMS);
        Int32 ZEMBPRO_SENDCMDDATA(ref UInt16 Cmd, byte[] Buf, Int32 BufLen, byte[] CmdBuf, Int32 SendLen, Int32 TimeOutMS);
        int ZEMBPRO_READDATA(ref UInt16 Cmd, byte[] Buf, Int32 BufLen, Int32 SendLen, Int32 BlockSize, Int32 TimeOutMS);
        Int32 READDATA_PICE_BY_PICE(ref UInt16 Cmd, byte[] SendBuf, Int32 SendLen, byte[] Buf, Int32 BufLen, bool CheckData, Int32 TimeOutMS, ref Int32 RecLen);
    }

    /// <summary>
    /// These classes each wrap one value for their event, set only through the constructor.
    /// </summary>
    public class _IZKEMEvents_OnKeyPressEvent
    {
        public Int32 key;
        public _IZKEMEvents_OnKeyPressEvent(Int32 key) { this.key = key; }
    }

    public class _IZKEMEvents_OnEmptyCardEvent
    {
        public Int32 actionResult;
        public _IZKEMEvents_OnEmptyCardEvent(Int32 actionResult) { this.actionResult = actionResult; }
    }

    public class _IZKEMEvents_OnFingerFeatureEvent
    {
        public Int32 score;
        public _IZKEMEvents_OnFingerFeatureEvent(Int32 score) { this.score = score; }
    }


}
