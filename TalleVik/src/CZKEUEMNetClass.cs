/*
 * Declares, for a device-communication class, the native fingerprint-template entry points and two
 * Win32 calls, the numeric protocol vocabulary (parameter and status ids, error codes, privilege
 * bits, content-type ids, SMS commands), and the fixed-layout records that map raw device bytes to
 * fields. It also holds the per-instance state: large byte arrays allocated when the object is
 * built, each paired with int fields that start at zero, plus timeouts, flags and the real-time
 * log cursor. The event backing fields and their lock-free add/remove accessors let handlers
 * subscribe from any thread. Nothing here opens a connection or transfers data.
 */
using System;
using System.Threading;
using System.Runtime.InteropServices; //使用Marshal

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        #region 外部函数
        /// <summary>
        /// byte[] is blittable, so the marshaler pins the array and passes its address. Native
        /// writes into AResult therefore land directly in the caller's array. No length goes with
        /// either array, so AResult has to be allocated large enough before the call.
        /// </summary>
        [DllImport("ZKFingerObj.dll")]
        public static extern int TestTemplate_(byte[] ATemplate, byte[] AResult);
        [DllImport("ZKFingerObj.dll")]
        public static extern int TestTemplate41_(byte[] ATemplate, byte[] AResult);

        //匹配指纹时使用，设置用来在算法源码中分配内存使用的内存长度
        [DllImport("ZKFingerObj.dll")]
        public static extern int SetBiokeyTemplateLen_(byte[] ATemplate, int Len);

        /// <summary>
        /// EntryPoint binds this managed name to the native export that ends in an underscore. The
        /// managed method can therefore drop the trailing underscore that the other imports keep.
        /// </summary>
        [DllImport("ZKFingerObj.dll", EntryPoint = "BiokeyTemplateLength_")]
        public static extern int BiokeyTemplateLength(byte[] ATemplate);
        #endregion



        #region 获取参数-可设置项
        /// <summary>
        /// These are parameter ids. The IL_, ILC_, IB_, IC_, IS_ and ID_ constants under some of
        /// them are value codes for the id just above, not ids themselves. The two ranges overlap,
        /// so a bare number only has meaning together with the id it belongs to: IL_Tai and
        /// I_Language are both 3.
        /// </summary>
        public const int I_AdminCount = 1; //管理员个数
        public const int I_DeviceNumber = 2;//机器号
        public const int I_Language = 3;//语言
        /// <summary>
        /// Language codes are written as the value of I_Language (3). For example, IL_TChinese is
        /// the value 2, which by itself would also match I_Language's neighbour I_Language - 1.
        /// </summary>
        public const int IL_English = 0;
        public const int IL_Chinese = 1;
        public const int IL_TChinese = 2;
        public const int IL_Tai = 3;
        public const int I_AutoPowerOff = 4;//自动关机设置（分钟）
        public const int I_LockControl = 5;
        public const int ILC_On = 0;//打开门锁
        public const int ILC_Off = 1;//关闭门锁
        public const int I_AlertGLog = 6;//当超级登记记录达到此数值，则发出声音警报
        public const int I_AlertSLog = 7;//当普通考勤记录达到此数值，则发出声音警报
        public const int I_ReLogInterval = 8;
        public const int I_BaudRate = 9;//通讯串口波特率碼
        /// <summary>
        /// The baud setting is a code from 0 to 7, not the rate itself: 9600 corresponds to code 3
        /// and 115200 to code 7. Up to 38400 each code doubles the rate of the one before.
        /// </summary>
        public const int IB_1200 = 0;//通讯串口波特率-1200
        public const int IB_2400 = 1;//通讯串口波特率-2400
        public const int IB_4800 = 2;//通讯串口波特率-4800
        public const int IB_9600 = 3;//通讯串口波特率-9600
        public const int IB_19200 = 4;//通讯串口波特率-19200
        public const int IB_38400 = 5;//通讯串口波特率-38400
        public const int IB_57600 = 6;//通讯串口波特率-57600
        public const int IB_115200 = 7;//通讯串口波特率-115200
        public const int I_CRC = 10;//通讯CRC校验
        public const int IC_NONE = 0;//通讯CRC校验
        public const int IC_EVE = 1;//通讯CRC校验
        public const int IC_ODD = 2;//通讯CRC校验
        public const int I_STOPBIT = 11;//通讯串口停止位
        public const int IS_1 = 0;//通讯串口停止位-1
        public const int IS_2 = 1;//通讯串口停止位-2
        public const int I_DATESP = 12;
        public const int ID_SLASH = 0;
        public const int ID_MINUS = 1;
        public const int I_FunNet = 13;//第一位：网络考勤有效=1/无效=0
        public const int I_FunRS232 = 14;//第二位：RS232考勤有效=1/无效=0
        public const int I_FunRS485 = 15; //第三位：RS485考勤有效=1/无效=0
        public const int I_FunVoice = 16;  //第四位：声音输出有效=1/无效=0
        /// <summary>
        /// The id numbers jump from 17 to 23, so no constant here covers 18–22. The three threshold
        /// ids are consecutive, 23–25.
        /// </summary>
        public const int I_MatchSpeed = 17;  //1：1比对速度
        public const int I_MThreshold = 23;//门限值调整：1：1比对门限
        public const int I_EThreshold = 24;//门限值调整：1：n登记门限
        public const int I_VThreshold = 25;  //门限值调整：1：n比对门限
        public const int I_Option = 8999; //可以使用此操作来获得/修改机器所有参数设置
        #endregion

        #region 获取机器参数
        /// <summary>
        /// Status ids restart at 1. They reuse the same numbers as the parameter ids above
        /// (S_AdminCount and I_AdminCount are both 1), so the constant name is the only thing that
        /// tells the two groups apart.
        /// </summary>
        public const int S_AdminCount = 1;//管理员个数
        public const int S_UserCount = 2;//用户个数
        public const int S_FPCount = 3;//指纹个数
        public const int S_PwdCount = 4;//密码个数
        public const int S_SLogCount = 5;//普通考勤记录个数
        public const int S_GLogCount = 6;//超级登记记录个数
        #endregion

        #region 断开连接
        /// <summary>
        /// These two values pick which kind of link is being closed: 0 for network, 1 for serial.
        /// </summary>
        public const int S_CLOSE_NET = 0;
        public const int S_CLOSE_COM = 1;
        #endregion

        #region 错误代码
        /// <summary>
        /// Several codes share a value: 0 for NO_DATA and REPEAT_DATA, and -100 for UNSUPPORT and
        /// DATA_NOEXISTED. A returned number alone can't tell these apart, and a C# switch can name
        /// only one of each pair as a case label.
        /// </summary>
        public const int Z_ERROR_LENOVER = -10;
        public const int Z_ERROR_OK = 1;
        public const int Z_ERROR_NO_DATA = 0;
        public const int Z_ERROR_REPEAT_DATA = 0;
        public const int Z_ERROR_UNSUPPORT = -100;
        public const int Z_ERROR_NOT_INIT = -1;
        public const int Z_ERROR_IO = -2;
        public const int Z_ERROR_SIZE = -3;
        public const int Z_ERROR_NO_SPACE = -4;
        public const int Z_ERROR_DATA_EXISTED = -5;
        /// <summary>
        /// Not every failure code is negative: PARAM is 4 and MEMORY is 101, next to OK at 1. A
        /// test such as result &gt; 0 therefore doesn't separate success from these two.
        /// </summary>
        public const int Z_ERROR_PARAM = 4;
        public const int Z_ERROR_DATA_NOEXISTED = -100;
        public const int Z_ERROR_MEMORY = 101;
        #endregion


        //版本控制
        public const string VER504 = "Ver 5.04";
        public const string VER511 = "Ver 5.11";
        public const string VER601 = "Ver 6.01";
        public const string VER660 = "Ver 6.60";
        public const string VER620 = "Ver 6.20";

        #region 用户权限标志
        /// <summary>
        /// These are bit flags inside one privilege byte. Bit 0 (PRI_VALIDBIT) marks a user as
        /// invalid when set, which is why PRI_INVALIDUSER equals the bit and PRI_VALIDUSER is 0.
        /// The other rights are bits 1, 2 and 3.
        /// </summary>
        public const int PRI_VALIDUSER = 0;
        public const int PRI_INVALIDUSER = 1;
        public const int PRI_VALIDBIT = 1;
        public const int PRI_ENROLL = 2;
        public const int PRI_OPTIONS = 4;
        public const int PRI_SUPERVISOR = 8;
        #endregion

        #region 用户权限
        /// <summary>
        /// Each level is the OR of the flag bits above it. 2 is ENROLL; 6 is ENROLL | OPTIONS (2 +
        /// 4); 14 adds SUPERVISOR (2 + 4 + 8). All of them leave bit 0 clear, so every level also
        /// reads as a valid user.
        /// </summary>
        public const int PRIVILLEGE0 = 0;//Normal User
        public const int PRIVILLEGE1 = 2;//Enroll
        public const int PRIVILLEGE2 = 6;//Administrator
        public const int PRIVILLEGE3 = 14; //SupperViser
        #endregion



        #region ZKF3焓板
        /// <summary>
        /// Content-type ids are not contiguous. OPLOG and USER are 4 and 5, USERWORKCODE is 20, and
        /// the job-costing tables use 36–39 and 41.
        /// </summary>
        public const int FCT_OPLOG = 4;// OPLOG
        public const int FCT_USER = 5;//USER
        #endregion

        #region Project

        /// <summary>
        /// The job-costing ids are 36 project, 37 task, 38 job number, 39 job-number/task relation
        /// and 41 project/job-number relation. 40 is not used by any constant here.
        /// </summary>
        public const int FCT_PROJECT = 36;//PROJECT
        #endregion

        #region Jobnumber
        public const int FCT_JOBNUMBER = 38;//Jobnumber
        #endregion

        #region Task
        public const int FCT_TASK = 37; // Task
        #endregion

        #region FCT_RELJOBNUMBTASKS
        public const int FCT_RELJOBNUMBTASKS = 39; // relation of jobnumb & task
        #endregion

        #region FCT_RELPROJECTJOBNUMBERS
        public const int FCT_RELPROJECTJOBNUMBERS = 41;//relation of project & jobnumb
        #endregion

        #region 网络编程
        /// <summary>
        /// The three SMS command codes are consecutive, 70–72: write, read, delete.
        /// </summary>
        public const int CMD_SMS_WRQ = 70;//写入一条短消息
        public const int CMD_SMS_RRQ = 71;//读取一条短消息
        public const int CMD_DELETE_SMS = 72;//删除一条短消息
        /// <summary>
        /// There are two content size limits, 60 and 320. NewSmsFormat is a separate int flag
        /// further down, starting at 0.
        /// </summary>
        public const int MAX_SMS_CONTENT_SIZE = 60;
        public const int MAX_SMSNEW_CONTENT_SIZE = 320;

        //FCT = FileContentType
        public const int FCT_USERWORKCODE = 20;
        /// <summary>
        /// 73400320 is 70 × 1024 × 1024. UserBuffer and BatchTmpUserInfo are allocated with this
        /// same literal rather than with the constant, so changing MAXSIZE alone does not resize
        /// them.
        /// </summary>
        public const int MAXSIZE = 73400320;
        /// <summary>
        /// This one megabyte (1024 × 1024) sizes each of the five job-costing buffers: project, job
        /// number, task and the two relation tables.
        /// </summary>
        public const int CUSTFILESIZE = 1024 * 1024;

        public const int AttLogSize1 = 4;
        public const int AttLogSize2 = 8;

        //用户信息结构体
        [StructLayoutAttribute(LayoutKind.Sequential, Pack = 1)]
        public class TUser
        {
            /// <summary>
            /// 28-byte record (2 + 1 + 5 + 8 + 5 + 1 + 2 + 4): the user number is the 16-bit value
            /// at offset 0 and PIN2 the 32-bit value at offset 24, which SearchUID and SearchPIN2
            /// read straight from the buffer. Card is the 5 bytes left between them.
            /// </summary>
            public ushort PIN;
            public byte Privillege;
            /// <summary>
            /// Every array is created at its SizeConst length. A new TUser therefore already has
            /// the exact 28-byte shape, with zeroed bytes, before any field is set.
            /// </summary>
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 5)]
            public byte[] Password = new byte[5];
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 8)]
            public byte[] Name = new byte[8];
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 5)]
            public byte[] Card = new byte[5];
            public byte Group;
            /// <summary>
            /// Here time zones are a single 16-bit value. SSR_TUser instead carries an array of
            /// four.
            /// </summary>
            public ushort TimeZones;
            public uint PIN2;
        }

        //工作代码结构体
        [StructLayoutAttribute(LayoutKind.Sequential)]
        public struct TUserWorkCode
        {
            /// <summary>
            /// 8-byte record, user number then work code, as Z_GetAllUserWorkCode walks it.
            /// </summary>
            public uint Pin;
            public uint WorkCode;
        }
        public const int MAX_WORKCODE_LEN = 9;
        public const int MAX_WORKCODE_NAME_LEN = 24;
        //项目信息
        [StructLayoutAttribute(LayoutKind.Sequential)]
        public struct TProject
        {
            /// <summary>
            /// SizeConst reads constants declared after the struct, which C# allows for const
            /// fields. The record is 8 + 40 + 10 + 10 = 68 bytes. Being a struct with no array
            /// initializers, a default TProject has null in every field.
            /// </summary>
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_PROJECT_LEN)]
            public byte[] Project;
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_PROJECT_NAME_LEN)]
            public byte[] ProjectName;
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_PROJECT_STARTDATE_LEN)]
            public byte[] StartDate;
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_PROJECT_FINISHDATE_LEN)]
            public byte[] FinishDate;
        }
        /// <summary>
        /// Changing one of these lengths changes the TProject layout and its 68-byte size. For the
        /// project code, it also changes TRelProJNumbs, which reuses MAX_PROJECT_LEN.
        /// </summary>
        public const int MAX_PROJECT_LEN = 8;
        public const int MAX_PROJECT_NAME_LEN = 40;
        public const int MAX_PROJECT_STARTDATE_LEN = 10;
        public const int MAX_PROJECT_FINISHDATE_LEN = 10;

        //JOB号
        [StructLayoutAttribute(LayoutKind.Sequential)]
        public struct TJobNumber
        {
            /// <summary>
            /// The record is 12 + 40 + 7 + 10 + 10 = 79 bytes. The fields are all byte arrays, so
            /// sequential layout adds no padding.
            /// </summary>
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_JOBNUMBER_LEN)]
            public byte[] JobNumber;
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_JOBNUMBER_NAME_LEN)]
            public byte[] JobNumberName;
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_JOBNUMBER_UNITS_LEN)]
            public byte[] Units;
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_JOBNUMBER_STARTDATE_LEN)]
            public byte[] StartDate;
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_JOBNUMBER_FINISHDATE_LEN)]
            public byte[] FinishDate;
        }
        /// <summary>
        /// MAX_JOBNUMBER_LEN also sizes the job-number fields of both relation structs. Changing it
        /// resizes three layouts, not one.
        /// </summary>
        public const int MAX_JOBNUMBER_LEN = 12;
        public const int MAX_JOBNUMBER_NAME_LEN = 40;
        public const int MAX_JOBNUMBER_UNITS_LEN = 7;
        public const int MAX_JOBNUMBER_STARTDATE_LEN = 10;
        public const int MAX_JOBNUMBER_FINISHDATE_LEN = 10;
        //子工序任务
        [StructLayoutAttribute(LayoutKind.Sequential)]
        public struct TTask
        {
            /// <summary>
            /// The record is 5 + 30 = 35 bytes. MAX_TASK_LEN is shared with
            /// TRelJobNumbTask.TaskAssigned.
            /// </summary>
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_TASK_LEN)]
            public byte[] Task;
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_TASK_NAME_LEN)]
            public byte[] TaskName;
        }
        public const int MAX_TASK_LEN = 5;
        public const int MAX_TASK_NAME_LEN = 30;

        //XQ项目号-任务-关系
        [StructLayoutAttribute(LayoutKind.Sequential)]
        public struct TRelJobNumbTask
        {
            /// <summary>
            /// The relation row reuses the same length constants as the records it links, 12 + 5 =
            /// 17 bytes. A job number therefore fits the same width in both places.
            /// </summary>
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_JOBNUMBER_LEN)]
            public byte[] JobNumber;
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_TASK_LEN)]
            public byte[] TaskAssigned;
        }

        //项目-机号-关系
        [StructLayoutAttribute(LayoutKind.Sequential)]
        public struct TRelProJNumbs
        {
            /// <summary>
            /// The record is 8 + 12 = 20 bytes: a project code next to a job number of the same
            /// widths used by TProject and TJobNumber.
            /// </summary>
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_PROJECT_LEN)]
            public byte[] Project;
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = MAX_JOBNUMBER_LEN)]
            public byte[] JobNumbAssigned;
        }


        #endregion

        //**************************************************************************
        //SSR版本
        //**************************************************************************
        [StructLayoutAttribute(LayoutKind.Sequential, Pack = 1)]
        public class SSR_TUser
        {
            /// <summary>
            /// SSR record is 72 bytes (2 + 1 + 8 + 24 + 4 + 1 + 8 + 24): the 24-byte PIN2 text
            /// sits at offset 48, where SSR_SearchPIN2 compares it, which leaves Card 4 bytes.
            /// </summary>
            public ushort PIN;
            public byte Privillege;
            /// <summary>
            /// Password is 8 bytes here against 5 in TUser, and Name is 24 against 8. The two
            /// record types can't be converted field for field.
            /// </summary>
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 8)]
            public byte[] Password = new byte[8];
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 24)]
            public byte[] Name = new byte[24];
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 4)]
            public byte[] Card = new byte[4];
            public byte Group;
            /// <summary>
            /// Four 16-bit entries, so this field takes 8 bytes of the 72-byte record.
            /// </summary>
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 4)]
            public ushort[] TimeZones = new ushort[4];
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 24)]
            public byte[] PIN2 = new byte[24];
        }

        //连接方式
        private Boolean Connected = false;
        /// <summary>
        /// The property only reads and writes the flag. Setting it opens or closes nothing, and
        /// there is no locking around it.
        /// </summary>
        public Boolean IsTCPIPConnected
        {
            get { return Connected; }
            set { Connected = value; }
        }

        //下面用于保存设备数据
        private byte[] Buffer = new byte[1024 * 1024];
        /// <summary>
        /// Every instance allocates its buffers when it is constructed: two of 73400320 bytes (this
        /// one and BatchTmpUserInfo), a 3 MiB one, a 2 MiB one, and many of 1 MiB. Creating several
        /// instances multiplies that memory.
        /// </summary>
        private byte[] UserBuffer = new byte[73400320];
        private byte[] ProjectBuffer = new byte[CUSTFILESIZE];
        private byte[] JobNumberBuffer = new byte[CUSTFILESIZE];
        private byte[] TaskBuffer = new byte[CUSTFILESIZE];
        private byte[] RelProjJobNumbBuffer = new byte[CUSTFILESIZE];
        private byte[] RelJobNumbTaskBuffer = new byte[CUSTFILESIZE];
        /// <summary>
        /// pBuffer starts as IntPtr.Zero until something assigns it.
        /// </summary>
        private IntPtr pBuffer;
        //下面的参数是在执行各种操作前自动修改的
        private int BufferLen = 0;//这个保存通讯时实际传送的数据量（字节）
        #region 内存
        /// <summary>
        /// Each table has a group of int fields: a Size, a BufferLen and a c-prefixed count. All of
        /// them start at zero for a new instance.
        /// </summary>
        private int UserSize = 0;//用户个数
        private int TmpSize = 0;//入侵报警个数，在基本型中不存在此功能
        private int ALogSize = 0;//普通考勤记录个数
        private int OLogSize = 0;//超级登记纪录个数
        private int UserBufferLen = 0;//下载用户信息时发送过来的有效数据长度（字节）
        private int UDataSize = 0;//门禁用户个数
        private int OLogSizeEx = 0;//门禁记录个数
        private int ProjectSize = 0;// 项目数
        private int ProjectBufferLen = 0;
        private int cProjectBuffer = 0;
        private int JobNumberSize = 0;//  子工作号数
        private int JobNumberBufferLen = 0;
        private int cJobNumberBuffer = 0;
        private int TaskSize = 0; // 任务数
        private int TaskBufferLen = 0;
        private int cTaskBuffer = 0;
        private int RelProjJobNumbSize = 0; // 项目 ------> 机号 关系数
        private int RelProjJobNumbBufferLen = 0;
        private int cRelProjJobNumbBuffer = 0;
        private int RelJobNumbTaskSize = 0;// 子工作号 --------> 任务 关系数
        private int RelJobNumbTaskBufferLen = 0;
        private int cRelJobNumbTaskBuffer = 0;
        private int TmpBuffer = 0;//缓存入侵报警登记
        private int ALogBuffer = 0;//缓存考勤记录
        private int OLogBuffer = 0;//缓存超级登记记录
        private int OLogBufferEx = 0;
        private int UDataBuffer = 0;//缓存门禁用户数据

        /// <summary>
        /// The c-prefixed counts are separate from the Size fields above. Both start at zero, and
        /// nothing in their declarations ties one to the other.
        /// </summary>
        private int cUserBuffer = 0;//下载的用户信息中要求发送的用户数量
        private int cTmpBuffer = 0;//需要下载的的入侵报警登记数量
        private int cALogBuffer = 0;//需要下载的考勤记录数
        private int cOLogBuffer = 0;//需要下载超级登记记录数量
        private int cOLogBufferEx = 0;
        private int cUDataBuffer = 0;//需要下载的门禁用户数据数量

        //下面的数组用于保存出入规则，首先发送命令给设备，然后设备将用户的出入规则发回，程序将数据保存到下面的数组中
        private byte[] cAttRuleBuffer = new byte[8];
        /// <summary>
        /// The c-prefixed arrays are fixed at 8 bytes. The a-prefixed data arrays are fixed at 4096
        /// (rules), 40000 (departments) and 4096 (week times).
        /// </summary>
        private byte[] aAttRuleBuffer = new byte[4096];
        private byte[] cDPTBuffer = new byte[8];
        private byte[] aDPTBuffer = new byte[40000];
        //下面的数组用于保存门禁设备的周时间，首先发送命令给设备，然后设备将周时间发回，程序将数据保存到下面的数组中
        private byte[] cTurnBuffer = new byte[8];
        private byte[] aTurnBuffer = new byte[4096];

        //门禁通讯相关
        private int AttRulueLen = 0;//已经下载的出入规则数据长度
        private int DPTBufferLen = 0;//已经门禁部门数据的长度
        private int TrunBufferLen = 0;//迄今为止随机周时间数据的长度
        #endregion

        //日志记录相关
        private int WaitTimeForACommand = 2 * 1000;//等待一个短命令返回数据时的等待时间2s
        private int WaitTimeFor1KData = 30 * 1000;//等待一传送1K大小数据时的等待时间30s
        private int LastCmd = 0; //上一个命令代码
        /// <summary>
        /// LastTime is unsigned 32-bit, unlike the int fields around it.
        /// </summary>
        private UInt32 LastTime = 0; //最后接收数据时间
        private string version = ""; //设备版本
        private int DeviceType = 0;//设备类型
        private bool IsBatchUpdate = false;//批量下载用户信息标志，决定了我怎么做
        private int IsForceUpdate = 1;//批量下载用户信息时强制下载的标志
        //下面的加速批量下载中用到的
        private byte[] TmpOpBuf = new byte[1024 * 1024];//缓存批量下载指纹中的快速操作要达到的操作状态
        private byte[] UserInfoOpBuf = new byte[1024 * 1024];//缓存批量下载用户信息中的快速操作要达到的操作状态
        private byte[] TmpsBuf = new byte[1024 * 1024];//缓存快速批量下载用户半信息中的快速操作要达到的操作状态
        private int TmpOpBufLen = 0;//指纹快速操作中已经缓存操作类型的个数
        private int UserInfoOpBufLen = 0;//需要进行用户信息快速操作的数量
        private int TmpsBufLen = 0;//需要进行快速用户半信息操作的数量
        /// <summary>
        /// This array is the same size as UserBuffer, 73400320 bytes, and is allocated separately
        /// from it.
        /// </summary>
        private byte[] BatchTmpUserInfo = new byte[73400320];//这块空间用来保存用户下载半信息，位块传输操作要求的快速操作只能使用这块空间
        private int BatchTmpSize = 0;//需要下载用户半信息的数量
        //下面的变量影响到了用户信息的格式处理
        private bool m_ExtendFmt = false;//=true,采用新格式，=false，采用旧格式，缺省=false
        //下面的变量用来生成各种缓冲区时间的随机数据

        private int dcTmp = 0;//+=256
        private int dcUser = 0;//+=24
        private int dcLog = 0;//+=8
        private int dcInit = 0;//+=3

        //block size

        private int BlockSize = 32 * 1024;  // 这个已经无效了，不要随便改变此值，否则程序不能正常运行
        /// <summary>
        /// RTLogNum starts at 1024. It is an instance field, not a constant, so each object holds
        /// its own copy.
        /// </summary>
        private int RTLogNum = 1024; //处理的总记录数

        //new SMS Format--2008.7.21
        private int NewSmsFormat = 0;
        //Dialup
        private int Dialup = 0;

        private int IsNewRTStru = 0x80;

        private int Is_TFTMachine = 0;

        //imac管理相关
        private int InnerID = 0;
        /// <summary>
        /// A 1 MiB byte array, allocated whether or not it is ever filled.
        /// </summary>
        private byte[] UserIDs = new byte[1024 * 1024];



        private int m_BASE64;

        private int m_PIN2;
        private int m_Group; //0与1
        /// <summary>
        /// Three slots, one int each, starting at 0.
        /// </summary>
        private int[] m_TZs = new int[3];//长度与权限相同
        /// <summary>
        /// The card-number arrays, this one and ENVENT_CardNumver, are both 50 bytes. That is much
        /// wider than the 5-byte and 4-byte Card fields of the two user records.
        /// </summary>
        private byte[] m_CardNumber = new byte[50];
        public int m_PINWidth;
        private int m_UseGroup;

        private int m_IsTFTMachine;
        private Boolean m_NeedRefresh;
        private Boolean m_ValueSet;
        private int m_SSRPin;
        private int m_ReadMark;
        private int m_CommPort;
        //串口号
        private int m_com = 0;
        //设备端认证密码
        private int m_CommKey;
        //设备机器号
        private int m_MachineNumber;
        //波特率
        private int m_BaudRate;
        private int m_LastEnrollNumber = -1; //最后登记的号码
        //下载人员时是否下载工作代码
        public int m_SupportWorkCode = 0;

        private int m_nInputSize = 0;
        private int m_nBitsRemaining = 0;
        private UInt32 m_lBitStorage = 0;
        private byte[] m_szInput = new byte[100];
        private string m_comport;


        /// <summary>
        /// This public field starts at 1. It is separate from the private m_MachineNumber, which
        /// starts at 0, so setting one does not change the other.
        /// </summary>
        public int MachineNumber = 1;


        #region 自定义变量
        //下面的参数是在执行各种操作前自动修改的
        private int m_LastError = 0;//上次错误信息
        private int UserRWCLen = 0;//临时文件长度


        /// <summary>
        /// Both work-code buffers are 4096 bytes. At the 8 bytes of a TUserWorkCode, that holds 512
        /// records.
        /// </summary>
        private byte[] UserWCBuffer = new byte[4096];
        private byte[] UserRWCBuffer = new byte[4096];

        private int UserWorkCodeSize = 0;//机器上的工作代码数量

        private int nfwcd = 0;//需要下载的工作代码的数量
        private int UserWCLen = 0;//用户缓冲，需要下载的工作代码信息长度

        private int gIsEnroll = 0;
        //以下为门禁卡授权
        private byte HIDEvent;
        private byte[] ENVENT_CardNumver = new byte[50];
        private byte[] HolidayBuf = new byte[2048];
        private int HolidayIndex = 0;
        private int MAXHOLIDAYNO = 4096;
        private int HTZ_START = 4;//值范围0000--2359
        private int HTZ_END = 4;//值范围0000--2359
        private int HTZ_MONTH = 1;//值范围1--12
        private int HTZ_DAY = 1;//值范围1--31
        private int HTZID = 0;//节假日号
        /// <summary>
        /// 65535 is the largest value a ushort holds. 255, used for MAXGROUPNO and MAXTZNO, is the
        /// largest a byte holds, matching the byte-wide Group field of both user records.
        /// </summary>
        private int MAXCOMBNO = 65535;
        private int MAXGROUPNO = 255;
        private int MAXTZNO = 255;
        //人脸使用的变量
        private int FACE_BUF_LEN = 10 * 1024;
        #endregion

        #region 实时日志
        /// <summary>
        /// Two record sizes in bytes: 16, and 32 for the TFT variant.
        /// </summary>
        private int RTLOGSIZE = 16;
        private int TFTRTLOGSIZE = 32;
        /// <summary>
        /// The records ReadRTLog received and the offset of the next one GetRTLog returns.
        /// </summary>
        private byte[] GetRTLogStartAddr;
        /// <summary>
        /// The offset starts at 0, and both arrays start as null until assigned.
        /// </summary>
        private int GetRTLogLoopAddr;
        private byte[] ReadRTLogBuf;
        //实时日志大小（字节）
        private int RTLogSize = 0;
        #endregion

        #region F9
        /// <summary>
        /// DataBuffer is 3 × 1024 × 1024 bytes, the same figure as TMP_BUF_LEN below.
        /// </summary>
        private byte[] DataBuffer = new byte[3 * 1024 * 1024];
        /// <summary>
        /// 12 is the byte total of the header fields listed in the comment: Flag 1 + PIN 7 +
        /// FingerID 1 + Valid 1 + LEN 2.
        /// </summary>
        private int ZKFPV10_FINGER_INDEX = 12;//Flag1位 PIN7 FingerID1 Valid1 LEN2
        #endregion

        #region Zkeco User Format for Thailand
        private int TMP_BUF_LEN = 3 * 1024 * 1024;
        private int MAX_BARCODE_NAME_LEN = 32;
        #endregion

        #region eticket
        /// <summary>
        /// The two eticket arrays are 2 MiB and 65536 bytes, each allocated per instance.
        /// </summary>
        private byte[] EticketDataBuf = new byte[1024 * 1024 * 2];
        private byte[] ReadedEticketData = new byte[65536];
        private byte[] EticketDataAddr = new byte[] { 103, 141, 0, 0, 0x10, 0, 0, 0 };
        private int EticketSize;
        private int RealEticketSize;
        private int STATE_NAME_LEN = 24;
        #endregion

        /// <summary>
        /// Both records start as null. Nothing here creates a TUser or SSR_TUser for them.
        /// </summary>
        private TUser tuser;
        private SSR_TUser tssr_user;


        #region 事件声明
        // Backing fields of the events, raised by readcallback and the real-time log reader (sender is this).
        private OnAttTransactionEvent onAttTransaction;
        private OnAttTransactionExEvent onAttTransactionEx;
        private OnJobCostingTransactionExEvent onJobCostingTransactionEx;
        private OnFingerEvent onFinger;
        private OnKeyPressEvent onKeyPress;
        private OnEnrollFingerEvent onEnrollFinger;
        private OnNewUserEvent onNewUser;
        private OnConnectedEvent onConnected;
        private OnDisConnectedEvent onDisConnected;
        private OnVerifyEvent onVerify;
        private OnFingerFeatureEvent onFingerFeature;
        private OnHIDNumEvent onHIDNum;
        private OnDoorEvent onDoor;
        private OnAlarmEvent onAlarm;
        private OnWriteCardEvent onWriteCard;
        private OnEmptyCardEvent onEmptyCard;
        private OnDeleteTemplateEvent onDeleteTemplate;
        private OnEnterMenuEvent onEnterMenu;
        private OnEventNumEvent onEventNum;
        private OnIsInvalidUserEvent onIsInvalidUser;

        //新增的事件
        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        /* 考勤事件 */
        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        public event OnAttTransactionEvent OnAttTransaction
        {
            // The accessor reads the current delegate, builds the combined one, and stores it only
            // if the field still holds what was read. Otherwise CompareExchange returns the newer
            // value and the loop retries with it. Two threads subscribing at once therefore can't
            // drop each other's handler. Delegate.Combine with a null field simply returns value.
            add { OnAttTransactionEvent now = onAttTransaction, was; do { was = now; now = Interlocked.CompareExchange(ref onAttTransaction, (OnAttTransactionEvent)Delegate.Combine(was, value), was); } while (now != was); }
            // Delegate.Remove returns null once the last handler is removed, so the field goes
            // back to null. It leaves the list unchanged if value was never added. The same retry
            // loop guards against concurrent changes.
            remove { OnAttTransactionEvent now = onAttTransaction, was; do { was = now; now = Interlocked.CompareExchange(ref onAttTransaction, (OnAttTransactionEvent)Delegate.Remove(was, value), was); } while (now != was); }
        }

        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        /* 考勤事件 */
        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        public event OnAttTransactionExEvent OnAttTransactionEx
        {
            add { OnAttTransactionExEvent now = onAttTransactionEx, was; do { was = now; now = Interlocked.CompareExchange(ref onAttTransactionEx, (OnAttTransactionExEvent)Delegate.Combine(was, value), was); } while (now != was); }
            remove { OnAttTransactionExEvent now = onAttTransactionEx, was; do { was = now; now = Interlocked.CompareExchange(ref onAttTransactionEx, (OnAttTransactionExEvent)Delegate.Remove(was, value), was); } while (now != was); }
        }

        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        /* 工时事件 */
        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        public event OnJobCostingTransactionExEvent OnJobCostingTransactionEx
        {
            // The same compare-and-swap loop as OnAttTransaction, applied to this event's own
            // backing field.
            add { OnJobCostingTransactionExEvent now = onJobCostingTransactionEx, was; do { was = now; now = Interlocked.CompareExchange(ref onJobCostingTransactionEx, (OnJobCostingTransactionExEvent)Delegate.Combine(was, value), was); } while (now != was); }
            remove { OnJobCostingTransactionExEvent now = onJobCostingTransactionEx, was; do { was = now; now = Interlocked.CompareExchange(ref onJobCostingTransactionEx, (OnJobCostingTransactionExEvent)Delegate.Remove(was, value), was); } while (now != was); }
        }




        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        /* 按下指纹事件 */
        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        public event OnFingerEvent OnFinger
        {
            add { OnFingerEvent now = onFinger, was; do { was = now; now = Interlocked.CompareExchange(ref onFinger, (OnFingerEvent)Delegate.Combine(was, value), was); } while (now != was); }
            remove { OnFingerEvent now = onFinger, was; do { was = now; now = Interlocked.CompareExchange(ref onFinger, (OnFingerEvent)Delegate.Remove(was, value), was); } while (now != was); }
        }

        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        /* 按下按键事件 */
        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        public event OnKeyPressEvent OnKeyPress
        {
            add { OnKeyPressEvent now = onKeyPress, was; do { was = now; now = Interlocked.CompareExchange(ref onKeyPress, (OnKeyPressEvent)Delegate.Combine(was, value), was); } while (now != was); }
            remove { OnKeyPressEvent now = onKeyPress, was; do { was = now; now = Interlocked.CompareExchange(ref onKeyPress, (OnKeyPressEvent)Delegate.Remove(was, value), was); } while (now != was); }
        }

        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        /* 登记指纹事件 */
        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        public event OnEnrollFingerEvent OnEnrollFinger
        {
            add { OnEnrollFingerEvent now = onEnrollFinger, was; do { was = now; now = Interlocked.CompareExchange(ref onEnrollFinger, (OnEnrollFingerEvent)Delegate.Combine(was, value), was); } while (now != was); }
            remove { OnEnrollFingerEvent now = onEnrollFinger, was; do { was = now; now = Interlocked.CompareExchange(ref onEnrollFinger, (OnEnrollFingerEvent)Delegate.Remove(was, value), was); } while (now != was); }
        }

        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        /* 登记新用户/新指纹事件 */
        /* * * * * * * * * * * * * * * * * * * * * * * * * * * * * */
        public event OnNewUserEvent OnNewUser
        {
            // The pattern is repeated per event because each accessor needs a ref to its own
            // field, and CompareExchange needs the exact delegate type.
            add { OnNewUserEvent now = onNewUser, was; do { was = now; now = Interlocked.CompareExchange(ref onNewUser, (OnNewUserEvent)Delegate.Combine(was, value), was); } while (now != was); }
            remove { OnNewUserEvent now = onNewUser, was; do { was = now; now = Interlocked.CompareExchange(ref onNewUser, (OnNewUserEvent)Delegate.Remove(was, value), was); } while (now != was); }
        }
        #endregion

        #region 指纹库状态

        /// <summary>
        /// Both references start as null. isfingerquick starts at 1.
        /// </summary>
        private IMyInterface myInterface = null;//Method and Callback

        private TFPindex fingerquicksearch = null;
        private int isfingerquick = 1;
        /// <summary>
        /// -1 is outside the 0–65535 range of a ushort PIN, so it can never equal a TUser.PIN.
        /// </summary>
        private int lastpin = -1;

        #endregion

        #region BaseXX 安全集
        /// <summary>
        /// Index n gives the uppercase digit for a 4-bit value. For example, byte 0xAB becomes
        /// HEXCHAR[0xA] = 'A' followed by HEXCHAR[0xB] = 'B'.
        /// </summary>
        private char[] HEXCHAR = {'0', '1', '2', '3', '4', '5', '6', '7',
                        '8', '9', 'A', 'B', 'C', 'D', 'E', 'F'};
        /// <summary>
        /// 64 characters, indexes 0–63. A 6-bit value, such as one masked with Base64Mask[6] = 63,
        /// always selects a valid character.
        /// </summary>
        private string Base64Alphabet = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/";
        /// <summary>
        /// Entry n keeps the low n bits: Base64Mask[6] is 63, and Base64Mask[12] is 0xFFF. Entry 32
        /// is 0xFFFFFFFF cast to int, which is -1 and keeps all bits. The extra entry 33 is also
        /// -1.
        /// </summary>
        private int[] Base64Mask = {
            0,
            1,      3,      7,     15,
            31,     63,    127,    255,
            0x1FF,  0x3FF,  0x7FF,  0xFFF,
            0x1FFF, 0x3FFF, 0x7FFF, 0xFFFF,
            0x1FFFF,0x3FFFF,0x7FFFF,0xFFFFF,
            0x1FFFFF,0x3FFFFF,0x7FFFFF,0xFFFFFF,
            0x1FFFFFF,0x3FFFFFF,0x7FFFFFF,0xFFFFFFF,
            0x1FFFFFFF,0x3FFFFFFF,0x7FFFFFFF,unchecked((int)0xFFFFFFFF),
            -1
        };
        #endregion

        //获取SD卡机/RFID机系统参数的名字
        private string[] OptionStrs ={"ReLaod",
			"IsOnlyRFMachine",
			"FingerFunOn",
			"LockPowerKeepDelay",
			"LockPulseWidth",
			"MaxEnrollNumber",
			"MaxManagerNumber",
			"MaxAttLogNumber",
			"VerifyMode",
			"ESSID",
			"IPAddress",
			"NetMask",
			"GATEIPAddress",
			"NetSpeed",
			"Port",
			"Language",
			"VOLUME",
			"Show_Logo",
			"Show_InitWizard",
			"Show_DateTimer",
			"WavURLGoodCard",
			"WavURLBadCard",
			"WavURLPressKey",
			"WavURLOptions",
			"WavURLSecondTimes",
			"WavURLRegSuccess",
			"WavURLRegDelSuccess",
			"WavURLDuplicate",
			"WavURLDuplicateManager",
			"WavURLFileError",
			"WavURLDataFix",
			"WavURLTimeOut",
			"HttpServer",
			"CanSaveScreen",
			"FingerUpLDCounter",
			"BACKGROUND_COLOR",
			"ManDetectDLL",
			"DetectManMode",
			"InOutMach",
			"RD_15693_ID",
			"RD_15693_PIN",
			"IsMIFARE",
			"MenuLanguage",
			"SAVE_TEMPPHOTO",
			"DEL_NOREG_PHOTOPASS",
			"ALL_SHOWTEMPPHOTO",
			"IsShowScore",
			"Fun1N_123",
			"IsKeyPhoto",
			"ColorVal",
			"SensorTime",
			"MenuType",
			"ShowIPMenu",
			"ShowUDiskMenu",
			"ShowMsgMenu",
			"ShowLogMenu",
			"ShowReClearMenu",
			"ShowBlackMenu",
			"ShowVerifyMenu",
			"ShowSearchLog",
			"CameraSensitivity",
			"ShowADMenu",
			"VF3Code_9",
			"ShowRingPwdMenu",
			"RecordThreshold"};
        //求最大选择项数
        private const int OptionCount = 68;
        private int CardID = 0;
        private int ConnTimeOutMS = 0;
        private int userBufferPos = 0;

        /// <summary>
        /// WaitForSingleObject waits on a handle for up to p1 milliseconds and returns a wait
        /// status. SetLastError = true lets Marshal.GetLastWin32Error read the Win32 error after a
        /// failed call.
        /// </summary>
        [DllImport("kernel32", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        internal static extern int WaitForSingleObject(IntPtr p0, int p1);
        /// <summary>
        /// GetCurrentThread returns a pseudo-handle that always means the calling thread. It needs
        /// no closing and does not identify the thread to other threads.
        /// </summary>
        [System.Runtime.InteropServices.DllImportAttribute("kernel32.dll", EntryPoint = "GetCurrentThread", ExactSpelling = true, CharSet = CharSet.Auto)]
        public static extern IntPtr GetCurrentThread();
    }
}
