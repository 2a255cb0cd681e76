/*
 * Builds command frames for a connected attendance device, sends them through myInterface, and
 * turns the replies into results. It covers template upload and download, reading attendance logs,
 * clearing logs, and enabling or disabling the device. Each method that sends a command checks
 * Connected first and treats a reply code of 2000 as success. The outcome is stored in
 * m_LastError, which wrappers such as SetEnrollData and GetGeneralLogData read back after calling
 * the inner Z_ methods. Log reading moves a byte cursor, cALogBuffer, through a shared Buffer
 * filled by ReadLog, so each Z_GetLog call returns the next record.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// Sends a template zero-padded into a 2048-byte buffer and passes the same buffer for the
        /// reply. On a 2000 reply it reads a 32-bit PIN from the first four bytes. PIN is written
        /// only on that success path.
        /// </summary>
        private bool Z_TestUserTmp(ref int PIN, byte[] TmpData, int Size)
        {
            ushort cmd = 1011;
            byte[] dataBuf = new byte[2048];
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            // Size must fit both the caller's array and the 2048-byte buffer. For example, Size
            // 3000 is rejected with error 4 before anything is sent.
            if (Size < 0 || Size > TmpData.Length || Size > dataBuf.Length)
            {
                m_LastError = 4;
                return false;
            }
            System.Array.Clear(dataBuf, 0, dataBuf.Length);
            System.Array.Copy(TmpData, dataBuf, Size);
            myInterface.SendCmd(ref cmd, dataBuf, 1024, Size, WaitTimeForACommand);
            if (cmd != 2000)
            {
                m_LastError = -2;
                return false;
            }
            if (dataBuf != null)
            {
                // For PIN widths of five or fewer the reply value is used as is. Wider PINs are
                // mapped through GetPIN2.
                if (m_PINWidth <= 5)
                {
                    PIN = BitConverter.ToInt32(dataBuf, 0);
                }
                else
                {
                    int tmpPIN = BitConverter.ToInt32(dataBuf, 0);
                    PIN = GetPIN2(tmpPIN);
                }
                m_LastError = 1;
                return true;
            }
            m_LastError = 0;
            return false;
        }

        /// <summary>
        /// Queries a status block into a 200-byte buffer and returns one 32-bit item from it.
        /// Status is 1-based and goes through statusItemIndexes, whose entry times four is the byte
        /// offset.
        /// </summary>
        private bool Z_GetDeviceStatus(int Status, ref int Value)
        {
            byte[] buf = new byte[200];
            ushort cmd = 50;

            // Status must be between 1 and 20 inclusive. It is checked before the
            // connection.
            if (Status <= 0 || Status > 20)
            {
                m_LastError = 4;
                return false;
            }
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }

            myInterface.SendCmd(ref cmd, buf, buf.Length, 0, WaitTimeForACommand);

            if (cmd != 2000)
            {
                m_LastError = -2;
                return false;
            }
            // These cached counters are single bytes at offsets 4, 6 and 8. They are refreshed on
            // every successful query, whatever Status was asked for.
            dcInit = 1;
            dcLog = buf[8];
            dcTmp = buf[6];
            dcUser = buf[4];
            // Worked example: Status 3 uses statusItemIndexes[2]. If that entry were 7, Value
            // would come from bytes 28 to 31 of the reply.
            Value = BitConverter.ToInt32(buf, statusItemIndexes[Status - 1] * 4);
            m_LastError = 1;
            return (m_LastError == 1);
        }

        /// <summary>
        /// Uploads a template for PIN without a finger index, sending header and template in one
        /// command. On any reply other than 2000, the SendCmd return value chooses the error code.
        /// </summary>
        public bool Z_AppendUserTmp(int PIN, byte[] TmpData, int dwTmpSize)
        {
            ushort cmd = 17;
            byte[] TmpBuf = new byte[2048];
            int dwRet = 0;
            int TmpBufLen = 0;
            if(!Connected)
            {
                m_LastError = -1;
                return false;
            }
            // The template must fit in the 2048-byte buffer after the 13-byte header.
            if (dwTmpSize < 0 || dwTmpSize > TmpData.Length || dwTmpSize > TmpBuf.Length - 13)
            {
                m_LastError = 4;
                return false;
            }
            // The template is copied first so that bytes 0 to 12 stay free for the header written
            // below. Bytes 3 to 10 remain zero from the new array.
            System.Array.Copy(TmpData, 0, TmpBuf, 13, dwTmpSize);
            TmpBufLen = dwTmpSize;

            // The frame holds the low 16 bits of the PIN in bytes 0 and 1, with 0xff in byte 2 in
            // place of a finger index. The length goes at offset 11 and the template at 13,
            // and the send covers the template plus that header.
            System.Array.Copy(BitConverter.GetBytes((ushort)GetPIN1(PIN)), TmpBuf, 2);
            TmpBuf[2] = 0xff;

            // The length takes two bytes. A 600-byte template writes 0x58 then 0x02 at offsets 11
            // and 12 on a little-endian machine.
            System.Array.Copy(BitConverter.GetBytes((ushort)TmpBufLen), 0, TmpBuf, 11, 2);

            dwRet = myInterface.SendCmd(ref cmd, TmpBuf, 0,
                TmpBufLen + 13, WaitTimeForACommand);
            if (cmd != 2000)
            {
                // dwRet is read only when the reply is not 2000. Return values 2, 1 and 4 map to
                // errors 0, -4 and -5, and anything else gives -2.
                switch (dwRet)
                {
                    case 2:
                    m_LastError = 0;
                    break;
                    case 1:
                    m_LastError = -4;
                    break;
                    case 4:
                    m_LastError = -5;
                    break;
                    default:
                    m_LastError = -2;
                    break;
                }
                return false;
            }
            else
            {
                m_LastError = 1;
                return true;
            }
        }

        /// <summary>
        /// Backup numbers below 10 store a template through Z_AppendUserTmp. Number 10 rewrites the
        /// user's record with a new password and privilege, and anything above 10 sets error 4.
        /// Every path returns true, so the real outcome must be read from m_LastError.
        /// dwMachineNumber and dwEMachineNumber are not used.
        /// </summary>
        public bool SetEnrollData(int dwMachineNumber, int dwEnrollNumber,
                                   int dwEMachineNumber, int dwBackupNumber,
                                   int dwMachinePrivilege, byte[] dwEnrollData,
                                   int dwPassWord, int Size)
        {
            if (dwBackupNumber < 10)
            {
                int dwTmpCountBefore = 0, dwTmpCountAfter = 0;
                // Status item 3 is read before the append so that a change in it can be checked
                // afterward.
                Z_GetDeviceStatus(3, ref dwTmpCountBefore);
                // If this first query fails, the method stops with that query's error left in
                // m_LastError.
                if (1 != m_LastError)
                    return true;
                Z_AppendUserTmp(dwEnrollNumber, dwEnrollData, Size);
                if (m_LastError != 1)
                {
                    int appendError = m_LastError;
                    // When the append reports an error but item 3 has grown, for example from 5 to
                    // 6, the upload counts as done. m_LastError becomes 1 and m_NeedRefresh is set
                    // instead of refreshing now. Otherwise the append's own error is restored,
                    // because this second query overwrote m_LastError.
                    Z_GetDeviceStatus(3, ref dwTmpCountAfter);
                    if (m_LastError == 1 && dwTmpCountAfter > dwTmpCountBefore)
                    {
                        m_LastError = 1;
                        m_NeedRefresh = true;
                    }
                    else
                        m_LastError = appendError;
                    return true;
                }
                // After a clean append the data is refreshed right away.
                Z_RefreshData();
                return true;
            }

            int QueriedPrivilege = 0;
            int Valid = 0;
            int eNumber = 0;
            int Group = 0;
            int[] TZs = new int[5];
            byte[] UserData = new byte[20];
            byte[] PassWord = new byte[20];
            byte[] CardData = new byte[10];

            UserData[0] = 0;
            if (dwBackupNumber == 10)
            {
                // The password goes in as four bytes at the start of a 20-byte buffer. A negative
                // value leaves an empty password with its first byte zero.
                if (dwPassWord >= 0)
                    System.Array.Copy(System.BitConverter.GetBytes(dwPassWord), PassWord, 4);
                else
                    PassWord[0] = 0;

                // With PINs wider than five digits, the enroll number moves into eNumber and the
                // PIN argument passed to the query and set becomes 0.
                if (m_PINWidth > 5)
                {
                    eNumber = dwEnrollNumber;
                    dwEnrollNumber = 0;
                }
                // The query fills UserData, Valid, CardData, eNumber, Group and TZs, so
                // Z_SetUserInfo writes those fields back along with the new privilege and
                // password. The user's old password is received into a throwaway array and not
                // reused.
                m_LastError = Z_QueryUserInfo(dwEnrollNumber, UserData,
                    ref QueriedPrivilege, ref Valid,
                    new byte[20], CardData,
                    ref eNumber, ref Group, TZs);
                if (1 == m_LastError || m_LastError == 0)
                {
                    Z_SetUserInfo(dwEnrollNumber, UserData,
                        dwMachinePrivilege, Valid,
                        PassWord,
                        CardData, eNumber,
                        Group,
                        TZs);
                }
                if (1 == m_LastError)
                    m_ValueSet = false;
                m_ValueSet = false;
                // The cached card number is cleared after the password path, whatever the outcome.
                System.Array.Clear(m_CardNumber, 0, m_CardNumber.Length);
            }
            else
                m_LastError = 4;
            return true;
        }

        //     将字符串型的指纹模板格式数据转换为内存格式并保存到指定的人员和指纹指标内
        // 参数:
        //   dwMachineNumber:
        //     机器序号
        //
        //   dwEnrollNumber:
        //     登记号码
        //
        //   dwEMachineNumber:
        //     新的机器号码
        //
        //   dwBackupNumber:
        //     0～9标识登记号码中的指纹模板；为10时，标识密码
        //
        //   dwMachinePrivilege:
        //     登记的新权限
        //
        //   dwEnrollData:
        //     指纹模板字符窜
        //
        //   dwPassWord:
        //     访问密码
        //
        // 返回结果:
        //     转换成功返回真，失败返回假
        public bool SetEnrollDataStr(int dwMachineNumber, int dwEnrollNumber,
                                   int dwEMachineNumber,
                                   int dwBackupNumber,
                                   int dwMachinePrivilege, string dwEnrollData,
                                   int dwPassWord)
        {
            byte[] EnrollData = new byte[2048];
            int Size = 0;
            // DecodeStr converts the template text into bytes and returns their count. A count of
            // 0 is reported as error 4, and SetEnrollData is not called.
            Size = DecodeStr(dwEnrollData, EnrollData);
            if (Size == 0)
            {
                m_LastError = 4;
                return false;
            }

            // This returns the nested call's result, which is true once decoding has succeeded, so
            // callers still need m_LastError.
            return SetEnrollData(dwMachineNumber, dwEnrollNumber,
                dwEMachineNumber, dwBackupNumber,
                dwMachinePrivilege, EnrollData,
                dwPassWord, Size);
        }

        //
        // 摘要:
        //     返回是否有考勤记录
        //
        // 参数:
        //   PIN:
        //     考勤记录的PIN号
        //
        //   VerifyMode:
        //     确认考勤的验证模式
        //
        //   State:
        //     考勤状态
        //
        //   Year:
        //     考勤的年份记录
        //
        //   Month:
        //     考勤的月份记录
        //
        //   Day:
        //     考勤的日
        //
        //   Hour:
        //     考勤的小时记录
        //
        //   Minute:
        //     考勤的分钟记录
        //
        //   Second:
        //     考勤的秒记录
        //
        // 返回结果:
        //     如果存在返回True否则返回False
        public bool Z_GetLog(ref int PIN, ref Byte VerifyMode, ref Byte State,
                                   ref int Year, ref int Month, ref int Day,
                                   ref int Hour, ref int Minute, ref int Second,
                                   ref int WorkCode, ref int Reserved)
        {
            // Each call returns the next record from Buffer starting at cALogBuffer and then
            // advances the cursor by that record's size. Records are loaded with ReadLog(1) only
            // while ALogSize is 0 or Buffer is null. Running out of records sets m_LastError to 0
            // and returns false, which is how callers stop looping.
            TAttLog log = new TAttLog();
            TExtendAttLog ExtLog = new TExtendAttLog();
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            if (ALogSize == 0 || Buffer == null)
            {
                if (!ReadLog(1))
                {
                    m_LastError = -2;
                    return false;
                }
            }
            // Even after loading, an ALogSize or ALogBuffer of 0 ends the read with no record.
            if (ALogSize == 0 || ALogBuffer == 0)
            {
                m_LastError = 0;
                return false;
            }
            // cALogBuffer is a byte offset, so once it reaches ALogSize every record has been
            // returned.
            if (cALogBuffer >= ALogSize)
            {
                m_LastError = 0;
                return false;
            }
            // In extended format each record has the fixed size of the TExtendAttLog layout. Its
            // time is decoded directly, without LastTime, and it also yields a work code and
            // reserved bytes.
            if (m_ExtendFmt)
            {
                int extSize = Marshal.SizeOf(ExtLog);
                ExtLog = (TExtendAttLog)RawDeserialize(Buffer, cALogBuffer, typeof(TExtendAttLog));
                cALogBuffer += extSize;
                PIN = (int)ExtLog.PIN;
                VerifyMode = ExtLog.verified;
                State = ExtLog.status;
                System.DateTime extTime;
                extTime = default(System.DateTime);
                extTime = DecodeTime(ExtLog.time_second, extTime);
                Year = extTime.Year;
                Month = extTime.Month;
                Day = extTime.Day;
                Hour = extTime.Hour;
                Minute = extTime.Minute;
                Second = extTime.Second;
                WorkCode = (int)ExtLog.workcode;
                // Reserved is the first two reserved bytes read as a signed 16-bit value.
                Reserved = BitConverter.ToInt16(ExtLog.reserved, 0);
                m_LastError = 1;
                return true;
            }
            // In compact format, UnpackAttLog decodes one record and returns how many bytes it
            // used, which can differ from record to record.
            int size = UnpackAttLog(Buffer, cALogBuffer, log);
            if (log.time_second < 0u)
            {
                log.time_second += 147527411u;
            }
            // The cursor moves before the end checks. A record with PIN 65535, or one that runs
            // past BufferLen, is therefore consumed and also ends the read.
            cALogBuffer += size;
            if (log.PIN == 65535 || cALogBuffer > BufferLen)
            {
                m_LastError = 0;
                return false;
            }
            if (m_PINWidth > 5)
            {
                PIN = GetPIN2(log.PIN);
            }
            else
            {
                PIN = log.PIN;
            }
            VerifyMode = log.verified;
            State = log.status;
            // A 4-byte record holds its time as an offset from the last full record: with LastTime
            // 1000 and an offset of 30, the time becomes 1030. Longer records carry a full time
            // that becomes the new LastTime, so records must be read in order from the start.
            if (size == 4)
            {
                log.time_second += LastTime;
            }
            else
            {
                LastTime = log.time_second;
            }
            System.DateTime dtTime;
            dtTime = default(System.DateTime);
            dtTime = DecodeTime(log.time_second, dtTime);
            Year = dtTime.Year;
            Month = dtTime.Month;
            Day = dtTime.Day;
            Hour = dtTime.Hour;
            Minute = dtTime.Minute;
            Second = dtTime.Second;
            m_LastError = 1;
            return true;
        }

        //     检查读取数据缓冲区中是否还有考勤记录，如果记录为空返回False，不为空时读取记录并返回True
        //
        // 参数:
        //   dwMachineNumber:
        //     机器序号
        //
        //   dwTMachineNumber:
        //     输出考勤机序号
        //
        //   dwEnrollNumber:
        //     输出记录的PIN号
        //
        //   dwEMachineNumber:
        //     输出机器序号
        //
        //   dwVerifyMode:
        //     输出确认考勤的验证模式
        //
        //   dwInOutMode:
        //     输出确认考勤的进出状态
        //
        //   dwYear:
        //     输出考勤时间中的年份
        //
        //   dwMonth:
        //     输出考勤时间中的月份
        //
        //   dwDay:
        //     输出考勤时间中的具体一天
        //
        //   dwHour:
        //     输出考勤时间中的小时
        //
        //   dwMinute:
        //     输出考勤时间中的分钟
        public bool GetGeneralLogData(int dwMachineNumber, ref int dwTMachineNumber, ref int dwEnrollNumber,
                                   ref int dwEMachineNumber, ref int dwVerifyMode, ref int dwInOutMode,
                                   ref int dwYear, ref int dwMonth, ref int dwDay, ref int dwHour, ref int dwMinute)
        {
            // Reads the next record through Z_GetLog and copies out its fields. Seconds, work code
            // and reserved are dropped, and both machine-number outputs are set to
            // dwMachineNumber. End of log and errors both return false, which is told apart only
            // by m_LastError.
            int Number = 0;
            byte vMode = 0, inout = 0;
            int iYear = 0, iMonth = 0, iDay = 0, iHour = 0, iMinute = 0, iSecond = 0, iWorkCode = 0, iReserved = 0;
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            Z_GetLog(ref Number, ref vMode, ref inout, ref iYear,
                ref iMonth, ref iDay, ref iHour, ref iMinute,
                ref iSecond, ref iWorkCode, ref iReserved);
            if (m_LastError != 1)
            {
                return false;
            }
            dwTMachineNumber = dwMachineNumber;
            dwEnrollNumber = Number;
            dwEMachineNumber = dwMachineNumber;
            dwVerifyMode = vMode;
            dwInOutMode = inout;
            dwYear = iYear;
            dwMonth = iMonth;
            dwDay = iDay;
            dwHour = iHour;
            dwMinute = iMinute;
            return true;
        }

        //
        // 摘要:
        //     清除考勤机的考勤记录
        public bool ClearLogData(int dwMachineNumbe)
        {
            // Sends the clear command with no data and a timeout 2000 longer than usual. This
            // method leaves Buffer and cALogBuffer as they are.
            ushort cmd = 15;
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            myInterface.SendCmd(ref cmd, null, 0, 0, 2000 + WaitTimeForACommand);
            if (cmd != 2000)
            {
                m_LastError = -2;
                return false;
            }
            m_LastError = 1;
            return true;
        }

        //
        // 摘要:
        //   恢复考勤机设备正常操作模式
        public bool Z_EnableDevice()
        {
            // Sends the enable command with no data and succeeds only on a 2000 reply.
            ushort cmd = 1002;
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            myInterface.SendCmd(ref cmd, null, 0, 0, WaitTimeForACommand);
            if (cmd != 2000)
            {
                m_LastError = -2;
                return false;
            }
            m_LastError = 1;
            return true;
        }
        
        //
        // 摘要:
        //     禁止考勤机设备
        //
        // 参数:
        //   TimeOutSec:
        //     时间限制
        public bool Z_DisableDevice(int TimeOutSec)
        {
            ushort cmd;
            byte[] dataBuf;
            cmd = 1003;
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            // TimeOutSec is sent as four bytes, and EnableDevice passes 0 here.
            dataBuf = System.BitConverter.GetBytes(TimeOutSec);

            myInterface.SendCmd(ref cmd, dataBuf, 4, 4, WaitTimeForACommand);
            if (cmd != 2000)
            {
                m_LastError = -2;
                return false;
            }
            else
                m_LastError = 1;
            return true;
        }

        //
        // 摘要:
        //     启用或禁用考勤机
        //
        // 参数:
        //   dwMachineNumber:
        //     机器号
        //
        //   bFlag:
        //     真为启动机器，为假时禁用机器
        public bool EnableDevice(int dwMachineNumber, bool bFlag)
        {
            // dwMachineNumber is not used. The flag alone picks Z_EnableDevice or
            // Z_DisableDevice(0).
            if (bFlag)
            {
                return Z_EnableDevice();
            }
            return Z_DisableDevice(0);
        }

        //
        // 摘要:
        //     设置指定人员的指定指纹的模板数据
        //
        // 参数:
        //   PIN:
        //     人员的组合分配编号
        //
        //   FingerIndex:
        //     指纹标识（0～9）
        //
        //   TmpData:
        //     指纹模板数据
        //
        //   dwTmpSize:
        //     指纹模板长度
        //
        // 返回结果:
        //     指纹模板设置成功返回真，否则返回假以最近的函数返回值确认错误原因
        public bool Z_SetUserTmp(int PIN, int FingerIndex, byte[] TmpData, int dwTmpSize)
        {
            // Builds a 5-byte header followed by the template: PIN low 16 bits at bytes 0 to 1,
            // finger index at byte 2 and length at bytes 3 to 4. In batch mode nothing is sent,
            // and the upload is queued into TmpOpBuf and TmpsBuf instead.
            ushort cmd = 10;
            byte[] TmpBuf = new byte[2048];
            int ret = 0;
            int Size = 0;
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            // The template must fit after the 5-byte header, so at most 2043 bytes.
            if (dwTmpSize < 0 || dwTmpSize > TmpData.Length || dwTmpSize > TmpBuf.Length - 5)
            {
                m_LastError = 4;
                return false;
            }
            System.Array.Clear(TmpBuf, 0, 2048);
            System.Array.Copy(TmpData, 0, TmpBuf, 5, dwTmpSize);
            Size = dwTmpSize;
            System.Array.Copy(BitConverter.GetBytes((ushort)GetPIN1(PIN)), TmpBuf, 2);
            TmpBuf[2] = (byte)FingerIndex;
            System.Array.Copy(BitConverter.GetBytes((ushort)Size), 0, TmpBuf, 3, 2);

            if (IsBatchUpdate)
            {
                if (IsForceUpdate == 1)
                {
                    // The entry's first byte is 2 when IsForceUpdate is 1 and 1 otherwise. Only
                    // the low byte of the four from GetBytes is copied.
                    System.Array.Copy(BitConverter.GetBytes(2), 0, TmpOpBuf, TmpOpBufLen, 1);
                }
                else
                {
                    System.Array.Copy(BitConverter.GetBytes(1), 0, TmpOpBuf, TmpOpBufLen, 1);
                }
                // Each 8-byte entry holds the flag, two PIN bytes taken from the header, the
                // finger index, and four bytes giving the template's offset in TmpsBuf. Example:
                // with TmpsBufLen 100 and a 500-byte template, the entry records 100. TmpsBuf then
                // gets length 500 at 100 to 101 and the data at 102 to 601, and TmpsBufLen becomes
                // 602.
                System.Array.Copy(TmpBuf, 0, TmpOpBuf, TmpOpBufLen + 1, 2);
                System.Array.Copy(BitConverter.GetBytes(FingerIndex), 0, TmpOpBuf, TmpOpBufLen + 3, 1);
                System.Array.Copy(BitConverter.GetBytes(TmpsBufLen), 0, TmpOpBuf, TmpOpBufLen + 4, 4);
                TmpOpBufLen += 8;
                System.Array.Copy(BitConverter.GetBytes((ushort)Size), 0, TmpsBuf, TmpsBufLen, 2);
                System.Array.Copy(TmpBuf, 5, TmpsBuf, TmpsBufLen + 2, Size);
                TmpsBufLen += Size + 2;

                m_LastError = 1;
                return true;
            }

            // Sending uses a timeout 1000 longer than usual, and failures map to error codes as in
            // Z_AppendUserTmp.
            ret = myInterface.SendCmd(ref cmd, TmpBuf, 0, Size + 5, 1000 + WaitTimeForACommand);
            if (cmd != 2000)
            {
                switch (ret)
                {
                    case 2:
                    m_LastError = 0;
                    break;
                    case 1:
                    m_LastError = -4;
                    break;
                    case 4:
                    m_LastError = -5;
                    break;
                    default:
                    m_LastError = -2;
                    break;
                }
                return false;
            }
            else
            {
                m_LastError = 1;
                return true;
            }
        }

        //
        // 摘要:
        //     获取指定人员的指定指纹的模板数据
        //
        // 参数:
        //   PIN:
        //     人员的PIN号
        //
        //   FingerIndex:
        //     指纹标识（0～9）
        //
        //   TmpData:
        //     指纹模板数据
        //
        //   Size:
        //     指纹模板长度
        //
        // 返回结果:
        //     获取成功返回真，否则返回假以最近的函数返回值确认错误原因
        public bool Z_GetUserTmp(int PIN, int FingerIndex, byte[] TmpData, ref int Size)
        {
            // The request is written into TmpData itself, which is also passed for the reply. Size
            // goes in with the call and is replaced by SendCmd's return value. A 2001 reply gives
            // error 0, and any other non-2000 reply gives -2.
            ushort cmd;
            cmd = 9;
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            // Only the low two bytes of GetPIN1's 32-bit result are copied, followed by the finger
            // index at byte 2, making a 3-byte request.
            System.Array.Copy(System.BitConverter.GetBytes(GetPIN1(PIN)), TmpData, 2);
            TmpData[2] = (byte)FingerIndex;
            Size = myInterface.SendCmd(ref cmd,
            TmpData, Size, 3, WaitTimeFor1KData);
            if (cmd == 2001)
            {
                m_LastError = 0;
                return false;
            }
            if (cmd != 2000)
            {
                m_LastError = -2;
                return false;
            }
            m_LastError = 1;
            return true;
        }

        //
        // 摘要:
        //     获取指定人员指定指纹的模板数据和质量
        //
        // 参数:
        //   PIN:
        //     人员的PIN号
        //
        //   FingerIndex:
        //     指纹标识（0～9）
        //
        //   Flag:
        //     指纹模板质量
        //
        //   TmpData:
        //     指纹模板数据
        //
        //   Size:
        //     指纹模板长度
        //
        // 返回结果:
        //     获取成功返回真，否则返回假以最近的函数返回值确认错误原因
        public bool Z_GetUserTmpEx(int PIN, int FingerIndex, ref int Flag, byte[] TmpData, ref int Size)
        {
            // Works like Z_GetUserTmp but resolves the internal number differently on TFT devices
            // and also returns Flag. The number comes from GetPIN1 on other devices.
            ushort cmd;
            int i;
            cmd = 88;
            byte[] PinBuf = new byte[30];
            int tmpPIN = PIN;
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            if (Is_TFTMachine != 0)
            {
                // TFT devices look up the internal number from the PIN's decimal text. If that
                // fails, the user list is reloaded and the lookup is retried once.
                System.Array.Copy(System.Text.Encoding.Default.GetBytes(tmpPIN.ToString()), PinBuf, tmpPIN.ToString().Length);
                i = SSR_GetPIN1(PinBuf);
            }
            else
            {
                i = GetPIN1(PIN);
            }
            // A positive number goes into bytes 0 to 1. Zero, or a negative other than the TFT -1
            // case, ends with m_LastError 0.
            if (i > 0)
            {
                System.Array.Copy(System.BitConverter.GetBytes(i), TmpData, 2);
            }
            else if (i == -1 && Is_TFTMachine != 0)
            {
                // UserBuffer is cleared before Z_ReadUserInfo so that the retried lookup sees
                // freshly read user data.
                System.Array.Clear(UserBuffer, 0, UserBufferLen);
                Z_ReadUserInfo();
                System.Array.Copy(System.Text.Encoding.Default.GetBytes(tmpPIN.ToString()), PinBuf, tmpPIN.ToString().Length);
                i = SSR_GetPIN1(PinBuf);
                if (-1 == i)
                {
                    m_LastError = 0;
                    return false;
                }
                System.Array.Copy(System.BitConverter.GetBytes(i), TmpData, 2);
            }
            else
            {
                m_LastError = 0;
                return false;
            }
            TmpData[2] = (byte)FingerIndex;

            string Val = "";
            // When the ~ZKFPVersion option starts with "10", the template is read with
            // ZEMBPRO_READDATA, passing BlockSize. Other versions use a plain SendCmd.
            GetSysOption(1, "~ZKFPVersion", ref Val);
            if (Val != "" && Val[0] == '1' && Val[1] == '0')
            {
                Size = myInterface.ZEMBPRO_READDATA(ref cmd,
                    TmpData, Size, 3, BlockSize,
                    WaitTimeFor1KData);
            }
            else
            {
                Size = myInterface.SendCmd(ref cmd,
                    TmpData, Size, 3, WaitTimeFor1KData);
            }

            if (cmd == 2000
                && Is_TFTMachine != 0
                && Size >= 1 && Size + 1 <= TmpData.Length)
            {
                // Flag is read from reply byte Size-1 together with the byte after it. Size is
                // then cut by one, so the last reply byte counts as the flag rather than template
                // data. Example: a 601-byte reply reads Flag from bytes 600 to 601 and gives Size
                // 600.
                Flag = System.BitConverter.ToInt16
                (TmpData, Size - 1);
            }
            Size--;
            if (cmd == 2001)
            {
                m_LastError = 0;
                return false;
            }
            if (cmd != 2000)
            {
                m_LastError = -2;
                return false;
            }
            m_LastError = 1;
            return true;

        }
    }
}
