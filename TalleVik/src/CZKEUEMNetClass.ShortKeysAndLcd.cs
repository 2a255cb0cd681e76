/*
 * Sends settings to an attendance device and reads records back from it: the RS485 MAC address,
 * the communication password, function-key (short key) records, log entries, a user's fingerprint
 * template and text on the device LCD. Each public method checks its input and hands the work to a
 * Z_ helper, which returns an OpResult code that is kept in m_LastError and turned into a bool.
 * Device traffic goes through myInterface, where the ushort command passed by reference comes back
 * holding the device's status. Most calls first need Connected, and short-key reads and writes
 * pick their record layout from the firmware version string.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        #region RS485 MAC Address

        /// <summary>Set RS485 MAC Address
        /// 
        /// </summary>
        /// <param name="dwMachineNumber">Machine Numer</param>
        /// <param name="sMAC">new MAC string</param>
        /// <returns>If success return true,otherwise return false</returns>
        public bool SetDeviceMAC(int dwMachineNumber, string sMAC)
        {
            // The payload is the text "MAC=" followed by sMAC, and its length counts characters,
            // so sMAC should encode to one byte per character under Encoding.Default.
            byte[] buffer = new byte[100];
            System.Array.Copy(Encoding.Default.GetBytes("MAC=" + sMAC), buffer, 4 + sMAC.Length);

            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            // SendCmd takes the command by reference and overwrites it with the device's reply
            // code, so comparing it to RUN_SUCCESS afterwards tests the outcome.
            ushort command = (int)CmdHandle.CMD_WRITE_NETPARAM1;

            myInterface.SendCmd(ref command, buffer, 0, 4 + sMAC.Length, WaitTimeForACommand);
            return (command == (int)CmdReturnValues.RUN_SUCCESS);
        }

        #endregion

        #region SetDeviceCommpwd

        /// <summary>
        /// Unlike most methods here, success is tested against OpResult.OR_OK rather than the
        /// literal 1, and dwMachineNumber plays no part in the command.
        /// </summary>
        public bool SetDeviceCommPwd(int dwMachineNumber, int CommKey)
        {
            m_LastError = Z_SetDeviceCommPwd(CommKey);
            if (m_LastError == (int)OpResult.OR_OK)
            {
                return true;
            }
            return false;
        }

        private int Z_SetDeviceCommPwd(int key)
        {
            ushort command = (int)CmdHandle.CMD_SET_COMMPWD;

            byte[] inData = new byte[100];
            if (!Connected)
                return (int)OpResult.OR_NOT_OPENED;//-1
            // "KEY=" and the digits are copied; the 7 + digits bytes sent end in zero padding.
            System.Array.Copy(Encoding.Default.GetBytes("KEY=" + key.ToString()), inData, 4 + key.ToString().Length);
            // For key 1234 the text "KEY=1234" fills 8 bytes and 11 bytes are sent.
            myInterface.SendCmd(ref command, inData, 100, 7 + key.ToString().Length, WaitTimeForACommand);

            if (command != (int)CmdReturnValues.RUN_SUCCESS)
                return (int)OpResult.OR_ERROR_EXEC;//-2
            return (int)OpResult.OR_OK;
        }

        #endregion

        #region Shortkey functions

        /// <summary>
        /// IDs 0 to 15 pass this check, and any out-of-range ID leaves both output strings
        /// unchanged.
        /// </summary>
        public bool SSR_GetShortkey(int ShortKeyID, ref int ShortKeyFun, ref int StateCode, ref string StateName, ref int AutoChange, ref string AutoChangeTime)
        {
            // The name buffer leaves room for the longest name copy made by either record layout,
            // and the time buffer holds the 42-character string of seven "HH:MM;" parts with room
            // to spare.
            byte[] StateNamearr = new byte[STATE_NAME_LEN + 2 + 2 + 10];
            byte[] AutoChangeTimearr = new byte[26 + 26 + 10];

            if ((ShortKeyID < 0) || (ShortKeyID > 15))
            {
                m_LastError = (int)OpResult.OR_PARAM_ERR;
                return false;
            }

            m_LastError = Z_SSR_GetShortKey(ShortKeyID, ref ShortKeyFun, ref StateCode, StateNamearr, ref AutoChange, AutoChangeTimearr);
            if (1 == m_LastError)
            {
                // Both strings are built from fixed-size byte arrays, so everything from the first
                // NUL onward is cut off to leave only the text the device filled in.
                StateName = System.Text.Encoding.Default.GetString(StateNamearr);
                if (StateName.IndexOf("\0") != -1)
                {
                    StateName = StateName.Remove(StateName.IndexOf("\0"));
                }
                AutoChangeTime = System.Text.Encoding.Default.GetString(AutoChangeTimearr);
                int nulIndex = 0;
                while ((nulIndex = AutoChangeTime.IndexOf("\0")) != -1)
                {
                    AutoChangeTime = AutoChangeTime.Remove(nulIndex);
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// The whole short-key data block, up to 5 KB, is read in one request, and the single
        /// record for ShortKeyID is then taken out of it. A read failure gives OR_ERROR_NODATA.
        /// </summary>
        private int Z_SSR_GetShortKey(int ShortKeyID, ref int ShortKeyFun, ref int StateCode, byte[] StateName, ref int AutoChange, byte[] AutoChangeTime)
        {
            if (!Connected) return (int)OpResult.OR_NOT_OPENED;
            ushort Command = (int)CmdHandle.CMD_READ_SSR_DATA;
            TShortKey ShortKey = new TShortKey();
            byte[] buffer = new byte[1024 * 5];
            if (buffer == null) return (int)OpResult.OR_ALLOCATE_MEMORY_ERR;
            // Versions are compared as strings, so the ordering is lexical rather than numeric.
            // Firmware below VER660 uses the older, shorter record layout.
            if (String.Compare(version, VER660) < 0)                   //如果版本低于Ver6.60
                return Z_SSR_GetOldShortKey(ShortKeyID, ref ShortKeyFun, ref StateCode, StateName, ref AutoChange, AutoChangeTime);
            myInterface.ZEMBPRO_READDATA(ref Command, buffer, 1024 * 5, 0, BlockSize, 1000 + WaitTimeFor1KData);
            if (Command != (int)CmdReturnValues.RUN_SUCCESS)
            {
                buffer = null;
                return (int)OpResult.OR_ERROR_NODATA;
            }
            // Records follow a 4-byte header, one after another. For ID 3 with a record size of S,
            // the record is read at offset 4 + 2S.
            ShortKey = (TShortKey)RawDeserialize(buffer, 4 + (Marshal.SizeOf(ShortKey)) * (ShortKeyID - 1), typeof(TShortKey));
            // When the stored keyID differs from the one requested, no output is set but the
            // result is still OR_OK.
            if (ShortKey.keyID == ShortKeyID)
            {
                ShortKeyFun = ShortKey.keyFun;
                if (ShortKey.keyFun == 1)
                {
                    StateCode = ShortKey.stateCode;
                    System.Array.Copy(ShortKey.stateName, StateName, STATE_NAME_LEN + 2 + 10);
                    AutoChange = ShortKey.autochange;
                    // Each time is stored as hour * 100 + minute, so a stored value of 830 turns
                    // into "08:30;", and the seven values together make a 42-character string.
                    string t = (ShortKey.Time1 / 100).ToString("D2") + ":" + (ShortKey.Time1 % 100).ToString("D2") + ";" + (ShortKey.Time2 / 100).ToString("D2") + ":" + (ShortKey.Time2 % 100).ToString("D2") + ";" + (ShortKey.Time3 / 100).ToString("D2") + ":" + (ShortKey.Time3 % 100).ToString("D2") + ";"
                    + (ShortKey.Time4 / 100).ToString("D2") + ":" + (ShortKey.Time4 % 100).ToString("D2") + ";" + (ShortKey.Time5 / 100).ToString("D2") + ":" + (ShortKey.Time5 % 100).ToString("D2") + ";" + (ShortKey.Time6 / 100).ToString("D2") + ":" + (ShortKey.Time6 % 100).ToString("D2") + ";"
                    + (ShortKey.Time7 / 100).ToString("D2") + ":" + (ShortKey.Time7 % 100).ToString("D2") + ";";
                    System.Array.Copy(System.Text.Encoding.Default.GetBytes(t), AutoChangeTime, t.Length);
                }
                else
                {
                    StateCode = 0;
                    StateName = null;
                    AutoChange = 0;
                    AutoChangeTime = null;
                }
            }
            buffer = null;
            return (int)OpResult.OR_OK;
        }

        /// <summary>
        /// The layout matches the new path, but the struct is TOldShortKey and the name copied is
        /// STATE_NAME_LEN + 2 bytes long instead of STATE_NAME_LEN + 12.
        /// </summary>
        private int Z_SSR_GetOldShortKey(int ShortKeyID, ref int ShortKeyFun, ref int StateCode, byte[] StateName, ref int AutoChange, byte[] AutoChangeTime)
        {
            if (!Connected) return (int)OpResult.OR_NOT_OPENED;
            ushort Command = (int)CmdHandle.CMD_READ_SSR_DATA;
            TOldShortKey OldShortKey = new TOldShortKey();
            byte[] buffer = new byte[1024 * 5];
            if (buffer == null) return (int)OpResult.OR_ALLOCATE_MEMORY_ERR;
            myInterface.ZEMBPRO_READDATA(ref Command, buffer, 1024 * 5, 0, BlockSize, 1000 + WaitTimeFor1KData);

            if (Command != (int)CmdReturnValues.RUN_SUCCESS)
            {
                buffer = null;
                return (int)OpResult.OR_ERROR_NODATA;
            }
            OldShortKey =
                (TOldShortKey)RawDeserialize(buffer, 4 + (Marshal.SizeOf(OldShortKey)) * (ShortKeyID - 1), typeof(TOldShortKey));
            if (OldShortKey.keyID == ShortKeyID)
            {
                ShortKeyFun = OldShortKey.keyFun;
                if (OldShortKey.keyFun == 1)
                {
                    StateCode = OldShortKey.stateCode;
                    System.Array.Copy(OldShortKey.stateName, StateName, STATE_NAME_LEN + 2);
                    AutoChange = OldShortKey.autochange;
                    string t = (OldShortKey.Time1 / 100).ToString("D2") + ":" + (OldShortKey.Time1 % 100).ToString("D2") + ";" + (OldShortKey.Time2 / 100).ToString("D2") + ":" + (OldShortKey.Time2 % 100).ToString("D2") + ";" + (OldShortKey.Time3 / 100).ToString("D2") + ":" + (OldShortKey.Time3 % 100).ToString("D2") + ";"
                    + (OldShortKey.Time4 / 100).ToString("D2") + ":" + (OldShortKey.Time4 % 100).ToString("D2") + ";" + (OldShortKey.Time5 / 100).ToString("D2") + ":" + (OldShortKey.Time5 % 100).ToString("D2") + ";" + (OldShortKey.Time6 / 100).ToString("D2") + ":" + (OldShortKey.Time6 % 100).ToString("D2") + ";"
                    + (OldShortKey.Time7 / 100).ToString("D2") + ":" + (OldShortKey.Time7 % 100).ToString("D2") + ";";
                    System.Array.Copy(System.Text.Encoding.Default.GetBytes(t), AutoChangeTime, t.Length);
                }
                else
                {
                    StateCode = 0;
                    StateName = null;
                    AutoChange = 0;
                    AutoChangeTime = null;
                }
            }
            buffer = null;
            return (int)OpResult.OR_OK;
        }

        public bool SSR_SetShortkey(int ShortKeyID, int ShortKeyFun, int StateCode, string StateName, int StateAutoChange, string StateAutoChangeTime)
        {
            // Setting needs an ID from 1 to 15 and a function code from 0 to 3; state code
            // and name are checked only when the function is 1.
            if ((ShortKeyID < 1) || (ShortKeyID > 15) || (ShortKeyFun < 0) || (ShortKeyFun > 3))
            {
                m_LastError = (int)OpResult.OR_PARAM_ERR;
                return false;
            }
            if (ShortKeyFun == 1)	//If Normal Fun key
            {
                if ((StateCode < 0) || (StateCode > 255))
                {
                    m_LastError = (int)OpResult.OR_PARAM_ERR;
                    return false;
                }
                // The name limit is counted in characters, and its encoded bytes are later copied
                // into the fixed-size stateName array of the record.
                if (StateName.Length > (STATE_NAME_LEN + 2))
                {
                    m_LastError = (int)OpResult.OR_PARAM_ERR;
                    return false;
                }
            }
            m_LastError = Z_SSR_SetShortKeyStd(ShortKeyID, ShortKeyFun, StateCode, StateName, StateAutoChange, StateAutoChangeTime);
            if (1 == m_LastError)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Validated fields are packed into one TShortKey and written with a single command. Writes
        /// switch to the old layout below VER620, while reads switch below VER660.
        /// </summary>
        private int Z_SSR_SetShortKeyStd(int ShortKeyID, int ShortKeyFun, int StateCode, string StateName, int AutoChange, string AutoChangeTime)
        {
            int Ckhour1;
            int Ckminute1;
            int Ckhour2;
            int Ckminute2;
            int Ckhour3;
            int Ckminute3;
            int Ckhour4;
            int Ckminute4;
            int Ckhour5;
            int Ckminute5;
            int Ckhour6;
            int Ckminute6;
            int Ckhour7;
            int Ckminute7;

            TShortKey ShortKey = new TShortKey();
            if (!Connected)
                return (int)OpResult.OR_NOT_OPENED;

            if (String.Compare(version, VER620) < 0) // Ver 6.20
                return Z_SSR_SetOldShortKey(ShortKeyID, ShortKeyFun, StateCode, StateName, AutoChange, AutoChangeTime);

            if (ShortKeyFun == (int)ShortKeyFunction.FUN_STATE)    //If Shortkey is for attstates, set up more parameters 
            {
                // A string such as "08:30;12:00;…" splits on both ':' and ';', so seven pairs give
                // 14 numbers at indexes 0 to 13 plus a trailing empty entry. Fewer pairs throw
                // IndexOutOfRangeException, and text that is not a number throws FormatException.
                string[] CkMultiTime = AutoChangeTime.Split(':', ';');
                Ckhour1 = int.Parse(CkMultiTime[0]);
                Ckminute1 = int.Parse(CkMultiTime[1]);
                Ckhour2 = int.Parse(CkMultiTime[2]);
                Ckminute2 = int.Parse(CkMultiTime[3]);
                Ckhour3 = int.Parse(CkMultiTime[4]);
                Ckminute3 = int.Parse(CkMultiTime[5]);
                Ckhour4 = int.Parse(CkMultiTime[6]);
                Ckminute4 = int.Parse(CkMultiTime[7]);
                Ckhour5 = int.Parse(CkMultiTime[8]);
                Ckminute5 = int.Parse(CkMultiTime[9]);
                Ckhour6 = int.Parse(CkMultiTime[10]);
                Ckminute6 = int.Parse(CkMultiTime[11]);
                Ckhour7 = int.Parse(CkMultiTime[12]);
                Ckminute7 = int.Parse(CkMultiTime[13]);


                // All seven times must be valid clock values. If any is out of range, OR_PARAM_ERR
                // is returned and nothing is sent.
                if ((Ckhour1 >= 0) && (Ckhour1 <= 23) && (Ckminute1 >= 0) && (Ckminute1 <= 59) &&
                    (Ckhour2 >= 0) && (Ckhour2 <= 23) && (Ckminute2 >= 0) && (Ckminute2 <= 59) &&
                    (Ckhour3 >= 0) && (Ckhour3 <= 23) && (Ckminute3 >= 0) && (Ckminute3 <= 59) &&
                    (Ckhour4 >= 0) && (Ckhour4 <= 23) && (Ckminute4 >= 0) && (Ckminute4 <= 59) &&
                    (Ckhour5 >= 0) && (Ckhour5 <= 23) && (Ckminute5 >= 0) && (Ckminute5 <= 59) &&
                    (Ckhour6 >= 0) && (Ckhour6 <= 23) && (Ckminute6 >= 0) && (Ckminute6 <= 59) &&
                    (Ckhour7 >= 0) && (Ckhour7 <= 23) && (Ckminute7 >= 0) && (Ckminute7 <= 59))
                {
                    ShortKey.keyID = (byte)ShortKeyID;
                    ShortKey.keyFun = (byte)ShortKeyFun;
                    ShortKey.stateCode = (byte)StateCode;
                    System.Array.Copy(System.Text.Encoding.Default.GetBytes(StateName), ShortKey.stateName, StateName.Length);
                    ShortKey.autochange = (byte)AutoChange;
                    // For example, 08:30 is packed as 8 * 100 + 30 = 830, the same encoding the
                    // read path takes apart.
                    ShortKey.Time1 = (ushort)(Ckhour1 * 100 + Ckminute1);
                    ShortKey.Time2 = (ushort)(Ckhour2 * 100 + Ckminute2);
                    ShortKey.Time3 = (ushort)(Ckhour3 * 100 + Ckminute3);
                    ShortKey.Time4 = (ushort)(Ckhour4 * 100 + Ckminute4);
                    ShortKey.Time5 = (ushort)(Ckhour5 * 100 + Ckminute5);
                    ShortKey.Time6 = (ushort)(Ckhour6 * 100 + Ckminute6);
                    ShortKey.Time7 = (ushort)(Ckhour7 * 100 + Ckminute7);
                }
                else
                {
                    return (int)OpResult.OR_PARAM_ERR;
                }
            }
            else
            {
                ShortKey.keyID = (byte)ShortKeyID;
                ShortKey.keyFun = (byte)ShortKeyFun;
                // For keys that do not set a state, only the ID and function are filled in, and
                // stateCode becomes the first byte of the encoded text "-1", which is the minus
                // sign's byte.
                ShortKey.stateCode = (System.Text.Encoding.Default.GetBytes((-1).ToString()))[0];
            }

            ushort Command = (int)CmdHandle.CMD_WRITE_SSR_DATA;
            byte[] buffer = new byte[Marshal.SizeOf(ShortKey)];
            // The whole TShortKey record is sent as the command payload, so its marshalled size
            // must match what the device expects.
            System.Array.Copy(RawSerialize(ShortKey), buffer, Marshal.SizeOf(ShortKey));

            // The payload size and the send length are both the marshalled record size.
            myInterface.SendCmd(ref Command, buffer, Marshal.SizeOf(ShortKey), Marshal.SizeOf(ShortKey), WaitTimeForACommand);
            if (Command != (int)CmdReturnValues.RUN_SUCCESS)
            {
                return (int)OpResult.OR_ERROR_EXEC;
            }
            return (int)OpResult.OR_OK;
        }

        #endregion 

        #region Get Special Log Function

        /// <summary>Get attstate with string format from device Buffer. 
        /// </summary>
        /// <param name="dwMachineNumber">Machine numer</param>
        /// <param name="dwEnrollNumber">User enroll No.</param>
        /// <param name="dwVerifyMode">Verifymode</param>
        /// <param name="dwInOutMode">Attstate</param> 
        /// <param name="TimeStr">date + time</param> 
        /// <returns>if sucess return true,otherwise false</returns>
        public bool GetGeneralLogDataStr(long dwMachineNumber, ref int dwEnrollNumber, ref int dwVerifyMode, ref int dwInOutMode, ref string TimeStr)
        {
            int enrollNumber = 0;
            byte verifyMode = 0, inOutMode = 0;
            int year = 0, month = 0, day = 0, hour = 0, minute = 0, sec = 0, extra1 = 0, extra2 = 0;

            // Success is judged by m_LastError as it stands after Z_GetLog, not by a return value.
            // extra1 and extra2 are read but discarded.
            Z_GetLog(ref enrollNumber, ref verifyMode, ref inOutMode, ref year, ref month, ref day, ref hour, ref minute, ref sec, ref extra1, ref extra2);

            if (m_LastError == (int)OpResult.OR_OK)
            {
                dwEnrollNumber = enrollNumber;
                dwVerifyMode = verifyMode;
                dwInOutMode = inOutMode;
                // The year is written unpadded and the other parts are padded to two digits, so
                // month 3 and day 7 become "-03-07".
                TimeStr = year + "-" + month.ToString("D2") + "-" + day.ToString("D2") + " " + hour.ToString("D2") + ":" + minute.ToString("D2") + ":" + sec.ToString("D2");
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>Get next supper record.
        /// 
        /// </summary>
        /// <param name="dwMachineNumber">Machine Number</param>
        /// <param name="dwTMachineNumber">Manipulation standby Machine Number</param>
        /// <param name="dwSEnrollNumber">Manipulation standby User ID number</param>
        /// <param name="Params4">Manipulation parameters</param>
        /// <param name="Params1">Manipulation parameters. If manipulation is to change user privilege, the parameter is the new privilege; if manipulation is to change communication password, the parameter is new password; otherwise, it is an invalid parameter.</param>
        /// <param name="Params2">Manipulation parameters</param>
        /// <param name="dwManipulation">Manipulation type</param>
        /// <param name="Params3">Manipulation parameters</param>
        /// <param name="dwYear">Date:year</param>
        /// <param name="dwMonth">Date:month</param>
        /// <param name="dwDay">Date:day</param>
        /// <param name="dwHour">Date:Hour</param>
        /// <param name="dwMinute">Date:Minute</param>
        /// <param name="dwSecs">Date:second</param> 
        /// <returns>If success return true,otherwise return false</returns>
        public bool GetSuperLogData2(int dwMachineNumber, ref int dwTMachineNumber, ref int dwSEnrollNumber, ref int Params4,
            ref int Params1, ref int Params2, ref int dwManipulation, ref int Params3, ref int dwYear, ref int dwMonth, ref int dwDay,
            ref int dwHour, ref int dwMinute, ref int dwSecs)
        {
            int OpPara1 = 0, OpPara2 = 0;
            int year = 0, month = 0, day = 0, hour = 0, minute = 0, sec = 0;
            int[] OpPara = new int[4];
            // The array starts as six zeros, and its elements are passed by reference so that
            // Z_GetOpLog can fill them in place.
            int[] opTime = { year, month, day, hour, minute, sec };

            if (Z_GetOpLog(ref OpPara1, ref OpPara2, OpPara, ref opTime[0], ref opTime[1], ref opTime[2], ref opTime[3], ref opTime[4], ref opTime[5]))
            {
                // The target machine number echoes the caller's dwMachineNumber. m_LastError is
                // left untouched here, so only the bool from Z_GetOpLog decides the result.
                dwTMachineNumber = dwMachineNumber;
                dwSEnrollNumber = OpPara1;
                dwManipulation = OpPara2;
                // The four operation parameters map in order: index 0 goes to Params1, 1 to
                // Params2, 2 to Params3 and 3 to Params4.
                Params3 = OpPara[2];
                Params1 = OpPara[0];
                Params2 = OpPara[1];
                Params4 = OpPara[3];
                dwYear = opTime[0];
                dwMonth = opTime[1];
                dwDay = opTime[2];
                dwHour = opTime[3];
                dwMinute = opTime[4];
                dwSecs = opTime[5];
                return true;
            }
            return false;
        }

        #endregion

        #region GetUserTmp

        public bool GetUserTmp(int dwMachineNumber, string dwEnrollNumber, int dwFingerIndex, ref byte[] TmpData, ref int TmpLength)
        {
            // TmpLength starts at 2048 and is replaced with the length found. int.Parse throws on
            // an enrolment number that is not numeric.
            TmpLength = 1024 * 2;
            m_LastError = Z_QueryUserTemp(int.Parse(dwEnrollNumber), dwFingerIndex, ref TmpData, ref TmpLength);
            return (1 == m_LastError);
        }

        private int Z_QueryUserTemp(int PIN, int FingerID, ref byte[] TmpData, ref int TmpLength)
        {
            if (!Connected)
                return (int)OpResult.OR_NOT_OPENED;

            TTemplate tempval = new TTemplate();
            // When no templates are held in Buffer, as shown by a zero size or a zero offset, the
            // template is fetched through Z_GetUserTmp instead, and a failure there is reported as
            // OR_ERROR_NO_MEMORY.
            if (TmpSize == 0 || (TmpBuffer == 0))
            {
                if (Z_GetUserTmp(PIN, FingerID, TmpData, ref TmpLength)) return (int)OpResult.OR_OK;

                return (int)OpResult.OR_ERROR_NO_MEMORY;
            }

            // The walk reads the records in Buffer from the offset held in TmpBuffer.
            int pos = TmpBuffer;
            // The PIN is converted with GetPIN1 before the search, because the stored records are
            // compared against the converted value.
            PIN = GetPIN1(PIN);

            // The loop walks while the position stays below TmpBuffer + TmpSize; a record with no
            // matching PIN and FingerID keeps it going until that end is passed.
            while (pos < TmpBuffer + TmpSize)
            {
                tempval = (TTemplate)RawDeserialize(Buffer, pos, typeof(TTemplate));
                if ((tempval.PIN == PIN) && (tempval.FingerID == FingerID))
                {
                    // Each record has a 6-byte header in front of its template data, and Size
                    // counts both. A record with Size 506 yields 500 bytes copied from pos + 6.
                    TmpLength = tempval.Size - (6);
                    if (TmpLength != 0)
                    {
                        System.Array.Copy(Buffer, pos + 6, TmpData, 0, TmpLength);
                    }
                    return (int)OpResult.OR_OK;
                }
                else
                {
                    // Records sit back to back, so adding a record's Size moves to the next
                    // record's header.
                    pos += tempval.Size;
                }
            }
            return (int)OpResult.OR_ERROR_NOT_FOUND;
        }
        #endregion

        #region SSR_InTheWay

        public bool WriteLCD(int Row, int Col, string Text)
        {
            byte[] inBuf = new byte[100];

            // Text that is empty or only whitespace is refused without a device call and without
            // changing m_LastError.
            if (Text.Trim() == "")
            {
                return false;
            }

            Byte[] perBuf = System.Text.Encoding.Default.GetBytes(Text);
            // The copy length is the encoded byte count, capped at the 100-byte buffer.
            System.Array.Copy(perBuf, inBuf, Math.Min(perBuf.Length, inBuf.Length));

            // Without a connection the error is set to -1 directly. Otherwise Z_WriteLCD sends the
            // text for Row and Col, and a result of 1 counts as success.
            if (Connected)
            {
                m_LastError = Z_WriteLCD(Row, Col, ref inBuf);
            }
            else
            {
                m_LastError = -1;
            }

            if (m_LastError == 1)
                return true;
            else
                return false;
        }

        #endregion

    }
}
