using System;
using System.Runtime.InteropServices;

namespace TalleVik
{
    // Records exchanged with the terminal through RawSerialize/RawDeserialize. They are classes,
    // so that their arrays exist after new and callers may compare them with null, and they are
    // packed to 1 byte. Sizes and orders the code fixes are noted; the rest are chosen: fields in
    // the order the code fills them, numbers as wide as the values assigned, and a text field of
    // a MAX_*_LEN constant holding that many bytes plus a NUL.

    /// <summary>
    /// Header of a stored template: Size counts these 6 bytes and the template after them.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TTemplate
    {
        public UInt16 Size;
        public UInt16 PIN;
        public Byte FingerID;
        public Byte Valid;
    }

    /// <summary>
    /// Unpacked by hand from the 4- or 8-byte log entry (UnpackAttLog), never marshalled.
    /// </summary>
    public class TAttLog
    {
        public UInt16 PIN;
        public Byte status;
        public Byte verified;
        public UInt32 time_second;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TExtendAttLog
    {
        public UInt16 PIN;
        public Byte verified;
        public Byte status;
        public UInt32 time_second;
        public UInt32 workcode;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public Byte[] reserved = new Byte[4];
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class SSR_TAttLog
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 24)]
        public Byte[] PIN2 = new Byte[24];
        public Byte verified;
        public Byte status;
        public UInt32 time_second;
        public UInt32 workcode;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class SSR_TJobCostingLog
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 24)]
        public Byte[] PIN2 = new Byte[24];
        public Byte verified;
        public Byte status;
        public UInt32 time_second;
        public Int32 Units;
        public Int32 OtherUnits;
        public Int64 Project;
        public Int64 JobNumber;
        public Int32 Task;
    }

    /// <summary>
    /// Operation log entry; Admin 0xFFFF ends the log.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class POPLog
    {
        public UInt16 Admin;
        public Byte OP;
        public UInt32 time_second;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public UInt16[] Users = new UInt16[4];
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class POPLogEx
    {
        public UInt16 Admin;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 24)]
        public Byte[] PIN2 = new Byte[24];
        public UInt32 time_second;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public UInt16[] Users = new UInt16[4];
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TExtUser
    {
        public UInt16 PIN;
        public Byte VerifyStyle;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TWORKCODE
    {
        public UInt16 WORKID;
        public UInt32 WORKCODE;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public Byte[] Reserver = new Byte[2];
    }

    /// <summary>
    /// The read request carries the code at offset 1 in 10 bytes, so PIN is one byte and Code
    /// nine (MAX_WORKCODE_LEN).
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TWORKCODE_TFT
    {
        public Byte PIN;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_WORKCODE_LEN)]
        public Byte[] Code = new Byte[CZKEUEMNetClass.MAX_WORKCODE_LEN];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_WORKCODE_NAME_LEN)]
        public Byte[] Name = new Byte[CZKEUEMNetClass.MAX_WORKCODE_NAME_LEN];
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TWORKCODEEX
    {
        public UInt16 WORKID;
        public UInt16 WORKCODE;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public Byte[] Reserver = new Byte[2];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 12)]
        public Byte[] WorkDetail = new Byte[12];
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TSms
    {
        public UInt16 ID;
        public Byte Tag;
        public UInt16 ValidMinutes;
        public UInt32 StartTime;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_SMS_CONTENT_SIZE)]
        public Byte[] Content = new Byte[CZKEUEMNetClass.MAX_SMS_CONTENT_SIZE];
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TSmsNew
    {
        public UInt16 ID;
        public Byte Tag;
        public UInt16 ValidMinutes;
        public UInt32 StartTime;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_SMSNEW_CONTENT_SIZE)]
        public Byte[] Content = new Byte[CZKEUEMNetClass.MAX_SMSNEW_CONTENT_SIZE];
    }

    /// <summary>
    /// HDate is begin month, begin day, end month, end day, time zone. The setter sends all but
    /// the last 4 bytes, so 4 trailing bytes follow the 8 that carry the fields.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 12)]
    public class THolidayTz
    {
        public UInt16 ID;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
        public Byte[] HDate = new Byte[5];
        public Byte TZID;
    }

    /// <summary>
    /// A 4-byte count, then 24 holidays in 8-byte slots: two intervals of two values, each value
    /// in the even byte of a 2-byte step, as SetHoliday writes them.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class THoliday
    {
        public Int32 Count;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 24 * 8)]
        public Byte[] intervals = new Byte[24 * 8];
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TGroup
    {
        public Byte ID;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public UInt16[] TZID = new UInt16[3];
        public Byte VerifyStyle;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TUnlockComb
    {
        public Byte ID;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
        public Byte[] GroupID = new Byte[5];
        public Byte MemberCount;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TUserHoliday
    {
        public Int32 PIN;
        public Int32 Start;
        public Int32 Finish;
        public Int32 Index;
    }

    /// <summary>
    /// One user's 24 holiday slots: PIN, then 24 start and 24 finish times.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TUserHolidayEx
    {
        public Int32 PIN;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 24)]
        public Int32[] Start = new Int32[24];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 24)]
        public Int32[] Finish = new Int32[24];
    }

    /// <summary>
    /// Scratch layout of the holiday reader: PIN at 0, Start at 4, Finish at 8.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TUserHolidayEx_Aux
    {
        public Int32 PIN;
        public Int32 Start;
        public Int32 Finish;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TRelayPrivilege
    {
        public UInt32 UserID;
        public Byte Privilege;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TNightFlag
    {
        public UInt32 UserID;
        public Byte Flag;
    }

    /// <summary>
    /// StartDate and FinishDate hold yyyy &lt;&lt; 16 | MM &lt;&lt; 8 | dd.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TEticketing
    {
        public UInt32 UserID;
        public UInt32 Mode;
        public UInt32 Times;
        public UInt32 StartDate;
        public UInt32 FinishDate;
        public Int32 Minutes;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public Byte[] Reserver = new Byte[8];
    }

    /// <summary>
    /// Real-time log entries; Data is RTLOGSIZE (14) and TFTRTLOGSIZE (36) bytes as the
    /// constructor sets them.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TRTLog
    {
        public Int32 EventType;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 14)]
        public Byte[] Data = new Byte[14];
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TNewRTLog
    {
        public Int32 EventType;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TTFTRTLog
    {
        public Int32 EventType;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 36)]
        public Byte[] Data = new Byte[36];
    }

    /// <summary>
    /// The read request puts the code length at offset 1; CodeName is MAX_BARCODE_NAME_LEN (24)
    /// and FunStart/FunLen have one entry per bit of CodeFun (16).
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TBarCodeData
    {
        public Byte CodeID;
        public Byte CodeLength;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 24)]
        public Byte[] CodeName = new Byte[24];
        public UInt16 CodeFun;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public Byte[] FunStart = new Byte[16];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public Byte[] FunLen = new Byte[16];
    }

    /// <summary>
    /// Short keys; Time1..Time7 are HHMM. The newer records take STATE_NAME_LEN + 2 + 10 (26)
    /// name bytes, the reader's copy; the old one STATE_NAME_LEN + 2 (16).
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TShortKey
    {
        public Byte keyID;
        public Byte keyFun;
        public Byte stateCode;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 26)]
        public Byte[] stateName = new Byte[26];
        public Byte autochange;
        public UInt16 Time1;
        public UInt16 Time2;
        public UInt16 Time3;
        public UInt16 Time4;
        public UInt16 Time5;
        public UInt16 Time6;
        public UInt16 Time7;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TOldShortKey
    {
        public Byte keyID;
        public Byte keyFun;
        public Byte stateCode;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public Byte[] stateName = new Byte[16];
        public Byte autochange;
        public UInt16 Time1;
        public UInt16 Time2;
        public UInt16 Time3;
        public UInt16 Time4;
        public UInt16 Time5;
        public UInt16 Time6;
        public UInt16 Time7;
    }

    /// <summary>
    /// Profile state rule; times are minutes of the day. showtext takes the 32 characters
    /// SSR_SetProfStateRule allows.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class _eu_shortkey
    {
        public Int32 shortkey_index;
        public Int32 id;
        public Int32 active_weekday;
        public Int32 from_time;
        public Int32 to_time;
        public UInt32 att_code;
        public Int32 workcode_code;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public Byte[] showtext = new Byte[32];
        public Int32 set_default;
        public Int32 allow_punch;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TUSBSet
    {
        public Int32 filemode;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public Byte[] file_fixed_name = new Byte[32];
        public Int32 deleteatt;
        public Int32 seplit_type;
        public Int32 seplit_value;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public Byte[] field = new Byte[32];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public Byte[] field_fixed = new Byte[32];
    }

    /// <summary>
    /// Job-costing records: a one-byte PIN, then the codes, which the read requests place at
    /// offset 1. The relation requests (22 and 19 bytes) are the record's PIN and codes without
    /// the last NUL, which fixes the code widths at MAX_*_LEN + 1.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TPROJECT
    {
        public Byte PIN;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_PROJECT_LEN + 1)]
        public Byte[] Code = new Byte[CZKEUEMNetClass.MAX_PROJECT_LEN + 1];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_PROJECT_NAME_LEN + 1)]
        public Byte[] Name = new Byte[CZKEUEMNetClass.MAX_PROJECT_NAME_LEN + 1];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_PROJECT_STARTDATE_LEN + 1)]
        public Byte[] StartDate = new Byte[CZKEUEMNetClass.MAX_PROJECT_STARTDATE_LEN + 1];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_PROJECT_FINISHDATE_LEN + 1)]
        public Byte[] FinishDate = new Byte[CZKEUEMNetClass.MAX_PROJECT_FINISHDATE_LEN + 1];
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TJOBNUMBER
    {
        public Byte PIN;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_JOBNUMBER_LEN + 1)]
        public Byte[] Code = new Byte[CZKEUEMNetClass.MAX_JOBNUMBER_LEN + 1];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_JOBNUMBER_NAME_LEN + 1)]
        public Byte[] Name = new Byte[CZKEUEMNetClass.MAX_JOBNUMBER_NAME_LEN + 1];
        public UInt32 Units;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_JOBNUMBER_STARTDATE_LEN + 1)]
        public Byte[] StartDate = new Byte[CZKEUEMNetClass.MAX_JOBNUMBER_STARTDATE_LEN + 1];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_JOBNUMBER_FINISHDATE_LEN + 1)]
        public Byte[] FinishDate = new Byte[CZKEUEMNetClass.MAX_JOBNUMBER_FINISHDATE_LEN + 1];
    }

    /// <summary>
    /// The read request is PIN and the 5 code digits (6 bytes).
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TTASK
    {
        public Byte PIN;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_TASK_LEN + 1)]
        public Byte[] Code = new Byte[CZKEUEMNetClass.MAX_TASK_LEN + 1];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_TASK_NAME_LEN + 1)]
        public Byte[] Name = new Byte[CZKEUEMNetClass.MAX_TASK_NAME_LEN + 1];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public Byte[] Hour = new Byte[2];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public Byte[] Minutes = new Byte[2];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public Byte[] Seconds = new Byte[2];
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TRELPROJECTJOBNUMBERS
    {
        public Byte PIN;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_PROJECT_LEN + 1)]
        public Byte[] CodeProject = new Byte[CZKEUEMNetClass.MAX_PROJECT_LEN + 1];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_JOBNUMBER_LEN + 1)]
        public Byte[] CodeJobNumber = new Byte[CZKEUEMNetClass.MAX_JOBNUMBER_LEN + 1];
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TRELJOBNUMBTASKS
    {
        public Byte PIN;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_JOBNUMBER_LEN + 1)]
        public Byte[] CodeJobNumber = new Byte[CZKEUEMNetClass.MAX_JOBNUMBER_LEN + 1];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_TASK_LEN + 1)]
        public Byte[] CodeTask = new Byte[CZKEUEMNetClass.MAX_TASK_LEN + 1];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = CZKEUEMNetClass.MAX_TASK_NAME_LEN + 1)]
        public Byte[] RelNameTask = new Byte[CZKEUEMNetClass.MAX_TASK_NAME_LEN + 1];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public Byte[] RelHour = new Byte[4];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public Byte[] RelMinutes = new Byte[2];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public Byte[] RelSeconds = new Byte[2];
    }

    /// <summary>
    /// 44-byte header (PIN2 and Date) before the balance slots that start at byte 44.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class USERBALANCE
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 24)]
        public Byte[] PIN2 = new Byte[24];
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public Byte[] Date = new Byte[20];
    }
}
