using System;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// Option names read with command 11 while connecting. DeviceID is the name OptionStrs
        /// holds and ~ZKFPVersion the one the other callers read; the other three are chosen.
        /// </summary>
        private const string CFG_users_IDWIDTH = "PINWidth";
        private const string CFG_att_ExtendFormat = "ExtendFmt";
        private const string CFG_DeviceID = "DeviceID";
        private const string CFG_userworkcode = "WorkCode";
        private const string CFG_FPVersion = "~ZKFPVersion";

        /// <summary>
        /// m_LastError codes of the job-number and task calls, the numbers the same logic in
        /// CZKEUEMNetClass.JobCostingJobNumbers.cs writes: 1 ok, -1 not connected, -2 bad reply,
        /// 0 no data, 4 bad argument.
        /// </summary>
        private const int ER_OK = 1;
        private const int ER_NOT_CONNECTED = -1;
        private const int ER_COMMAND = -2;
        private const int ER_NO_DATA_FOUND = 0;
        private const int ER_BAD_PARAM = 4;

        /// <summary>
        /// Lowest firmware version that takes a batch update; chosen.
        /// </summary>
        private const string IMPL_ALLOW_VERSION = VER660;
    }

    /// <summary>
    /// Results of the work-code and template calls (CZKEUEMNetClass.StringIdWorkCodes.cs), on the
    /// m_LastError scale of the rest of the class. DB_FULL and NO_PEN are chosen.
    /// </summary>
    public enum ZKERROR
    {
        ZKERROR_OK = 1,
        ZKERROR_NODATA = 0,
        ZKERROR_NOT_CONNECT = -1,
        ZKERROR_RESPONSE = -2,
        ZKERROR_BADDATA = -3,
        ZKERROR_INVALIDPARAM = 4,
        ZKERROR_DB_FULL = -4,
        ZKERROR_NO_PEN = -5
    }

    /// <summary>
    /// Values SendCmd returns with a 2001 reply; 2 is "not found" as in Z_DelUser, 1 and 4 are
    /// the codes Z_MFWrite maps to memory and time-out errors.
    /// </summary>
    public enum OPERATOR_STATUS
    {
        OPERATOR_OVERFLOW = 1,
        OPERATOR_ERROR = 2,
        OPERATOR_PEN = 4
    }

    /// <summary>
    /// Results of CZKEUEMNetClass.ShortKeysAndLcd.cs; OK, NOT_OPENED and ERROR_EXEC as its comments
    /// state, PARAM_ERR and ERROR_NODATA as 4 and 0 elsewhere, the other two chosen.
    /// </summary>
    public enum OpResult
    {
        OR_OK = 1,
        OR_NOT_OPENED = -1,
        OR_ERROR_EXEC = -2,
        OR_PARAM_ERR = 4,
        OR_ERROR_NODATA = 0,
        OR_ERROR_NOT_FOUND = 0,
        OR_ALLOCATE_MEMORY_ERR = -3,
        OR_ERROR_NO_MEMORY = -3
    }

    /// <summary>
    /// Results of the short-key, card and clear-data calls. DB_SUCCESS is 1 because ClearData
    /// compares it with the 1 that Z_ClearDataEx returns; MEMORYERROR and TIMEOUT are chosen.
    /// </summary>
    public enum Return
    {
        DB_SUCCESS = 1,
        DB_NOTCONNECT = -1,
        DB_DATAARRAYERROR = -2,
        DB_PARAERROR = 4,
        DB_MEMORYERROR = -3,
        DB_TIMEOUT = -4
    }

    /// <summary>
    /// Short-key functions; 1 is the state key with automatic change times, as ShortKeyFun 1 is
    /// in SSR_SetShortkey. The other two are chosen within the 0..3 range the setters accept.
    /// </summary>
    public enum KEYTYPE
    {
        KEY_AUTOCHANGEATTSTATE = 1,
        KEY_PREFIX = 2,
        KEY_CHANGEATTSTATE = 3
    }

    public enum ShortKeyFunction
    {
        FUN_STATE = 1
    }

    /// <summary>
    /// Reply codes compared with the ushort reply of SendCmd.
    /// </summary>
    public static class SD
    {
        public const ushort ACK_OK = 2000;
        public const ushort ACK_ERROR = 2001;
    }

    /// <summary>
    /// CMD_ACK_OK is the reply code; the three command codes are chosen among those no other
    /// call sends.
    /// </summary>
    public enum IResultCmd
    {
        CMD_ACK_OK = 2000,
        CMD_SSR_DELLOGBYTIME = 160,
        CMD_MF_WRITEFP = 161,
        CMD_MF_EMPTY = 162
    }

    /// <summary>
    /// "MAC=..." and "KEY=..." are option writes (command 12, "name=value"); the short-key table
    /// is read with 86 and one record written with 85, as in CZKEUEMNetClass.ShortKeysAndCards.cs.
    /// </summary>
    public enum CmdHandle
    {
        CMD_WRITE_NETPARAM1 = 12,
        CMD_SET_COMMPWD = 12,
        CMD_READ_SSR_DATA = 86,
        CMD_WRITE_SSR_DATA = 85
    }

    public enum CmdReturnValues
    {
        RUN_SUCCESS = 2000
    }

    public class CZKEMClass
    {
        /// <summary>
        /// m_LastError values of the user-holiday reads: 1 ok, -2 a failed acknowledgement.
        /// </summary>
        public enum ZK_ERRORE_CodeFromSDK
        {
            RUNNING_OK = 1,
            ERROR_COMMAND_ACK = -2
        }
    }

    /// <summary>
    /// Option name of the Wiegand format; the reply is read from character 11, after the
    /// 10-character name and its '='.
    /// </summary>
    public static class ApiText
    {
        public static string GetWiegandQuery() { return "WiegandFmt"; }
        public static string GetWiegandPrefix() { return GetWiegandQuery() + "="; }
    }

    /// <summary>
    /// Control character stripped from profile short-key names; chosen.
    /// </summary>
    public static class ZK_Const
    {
        public const char DELE_01 = '\u0001';
    }

    /// <summary>
    /// Option name read with command 11 for the access-control function; chosen.
    /// </summary>
    public static class CMD
    {
        public const string CHECKFINGERVERIFY = "CheckFingerVerify";
    }

    /// <summary>
    /// Codes and messages of the TCP transport. The codes are those Commpro uses for the same
    /// steps; the messages are those Commpro prints at the same places, and the last two,
    /// which Commpro has no twin for, are chosen.
    /// </summary>
    internal static class ConstantsNetZKEUEM
    {
        public const ushort CMD_CONNECT = 1000;
        public const ushort CMD_AUTH = 1102;
        public const ushort CMD_ACK_OK = 2000;
        public const ushort CMD_ACK_UNAUTH = 2005;
        public static readonly string MES_ERROR = StringTable.Get2();
        public static readonly string MES_ENDPOINT = StringTable.Get3();
        public static readonly string MES_BAD_CS = StringTable.Get4();
        public static readonly string MES_READ_START = StringTable.Get5();
        public static readonly string MES_LEN_READ = StringTable.Get6();
        public const string MES_NO_REPLY = "No reply from ";
        public const string MES_FROM = " to ";
    }
}
