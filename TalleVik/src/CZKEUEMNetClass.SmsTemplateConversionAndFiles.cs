/*
 * Sends device commands for per-user short message links, clearing messages and user links,
 * reading the operation log, converting fingerprint templates, querying the access-control
 * function, and moving files between host and terminal. Most public methods hand off to a private
 * or Z_ counterpart. That counterpart checks Connected, builds a byte buffer, sends it through
 * myInterface and reads the device's reply code back from nCommand, where 2000 means success.
 * Results are reported through the shared m_LastError: 1 for success, -1 when not connected, -2
 * for a failed command, 0 for no data or no such user, and 4 for bad input. Z_GetOpLog walks a
 * shared log buffer with a cursor, so repeated calls return consecutive records.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using System.IO;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// Links a user to message SmsID through command 73. The user is given either as PIN, or as
        /// PIN2 when PIN is 0; both values end up cut to 16 bits in the TUData record.
        /// </summary>
        public bool Z_SetUData(int PIN,int PIN2,int SmsID)
        {
            if (Connected==false)
            {
                m_LastError = -1;
                return false;
            }

		    TUData aUData=new TUData();

		    // A PIN of 0 means the user is looked up by PIN2. If that lookup yields 0, the call
		    // stops with m_LastError 0 before anything is sent.
		    if (PIN != 0)
			    aUData.PIN = (UInt16)PIN;
		    else
		    {
			    int nPIN = Z_QueryUserByPIN2(PIN2);
			    if (nPIN == 0)
			    {
				    m_LastError = 0;
				    return false;
			    }
			    aUData.PIN = (UInt16)nPIN;
		    }
		    aUData.SMSID=(UInt16)SmsID;
		    Byte[] lpBuff = new Byte[Marshal.SizeOf(aUData)];

            lpBuff=RawSerialize(aUData);
		    UInt16 nCommand = 73;
		    // The serialized record's size is passed as both length arguments. Only the reply code
		    // in nCommand decides success.
		    myInterface.SendCmd(ref nCommand, lpBuff, Marshal.SizeOf(aUData), Marshal.SizeOf(aUData), WaitTimeForACommand);
		    if (nCommand != 2000)
		    {
			    m_LastError = -2;
			    return false;
		    }

		    m_LastError = 1;
		    return true;
        }

        /// <summary>
        /// An enroll number goes into PIN2 when m_PINWidth is above 5, otherwise into PIN. Any
        /// failure of Z_DeleteUData, including not connected or unknown user, is reported here as
        /// -2.
        /// </summary>
        public bool DeleteUserSMS(int dwMachineNumber, int dwEnrollNumber, int SMSID)
        {
            int PIN = 0;
            int PIN2 = 0;
            if (m_PINWidth > 5)
            {
                PIN2 = dwEnrollNumber;
            }
            else
            {
                PIN = dwEnrollNumber;
            }

            if (Z_DeleteUData(PIN, PIN2, SMSID))
            {
                m_LastError = 1;
                return true;
            }
            m_LastError = -2;
            return false;
        }

        /// <summary>
        /// Removes a user-to-message link through command 74, resolving the user the same way
        /// Z_SetUData does.
        /// </summary>
        public bool Z_DeleteUData(int PIN, int PIN2, int SmsID)
        {
            if (Connected==false)
            {
                m_LastError = -1;
                return false;
            }

		    TUData aUData=new TUData();

		    if (PIN != 0)
			    aUData.PIN = (UInt16)PIN;
		    else
		    {
			    int nPIN = Z_QueryUserByPIN2(PIN2);
			    if (nPIN == 0)
			    {
				    m_LastError = 0;
				    return false;
			    }
			    aUData.PIN = (UInt16)nPIN;
		    }
		    aUData.SMSID=(UInt16)SmsID;
		    Byte[] lpBuff = new Byte[Marshal.SizeOf(aUData)];
            lpBuff=RawSerialize(aUData);
		    UInt16 nCommand = 74;
		    int result = myInterface.SendCmd(ref nCommand, lpBuff, 0, Marshal.SizeOf(aUData), WaitTimeForACommand);
		    // A 2001 reply together with a SendCmd result of 2 is reported as m_LastError 0
		    // instead of -2. Any other reply except 2000 gives -2.
		    if (nCommand == 2001)
		    {
			    if (result == 2)
			    {
				    m_LastError = 0;
				    return false;
			    }
		    }

		    if (nCommand != 2000)
		    {
			    m_LastError = -2;
			    return false;
		    }

		    m_LastError = 1;
		    return true;
        }

        public bool ClearSMS(int dwMachineNumber)
        {
            if (!Z_ClearSMS())
            {
                m_LastError = -2;
                return false;
            }
            m_LastError = 1;
            return true;
        }

        /// <summary>
        /// Command 14 is sent with a one-byte argument. BitConverter.GetBytes(6) yields four bytes,
        /// and only the first goes out, which is 6 on little-endian platforms. Z_ClearUData differs
        /// only in using 7.
        /// </summary>
        public bool Z_ClearSMS()
        {
		    UInt16 nCommand = 14;
		    Byte[] lpBuff=new Byte[1];

            if (Connected== false)
            {
                m_LastError = -1;
                return false;
            }

            lpBuff = BitConverter.GetBytes(6);

            myInterface.SendCmd(ref nCommand, lpBuff, 1, 1, WaitTimeForACommand);

		    if (nCommand != 2000)
		    {
			    m_LastError = -2;
                return false;
		    }

		    m_LastError = 1;
		    return true;
        }

        /// <summary>
        /// Wraps Z_ClearUData and turns every failure into -2.
        /// </summary>
        public bool ClearUserSMS(int dwMachineNumber)
        {
            if (!Z_ClearUData())
            {
                m_LastError = -2;
                return false;
            }
            m_LastError = 1;
            return true;
        }

        public bool Z_ClearUData()
        {
            if (Connected==false)
            {
                m_LastError = -1;
                return false;
            }

		    UInt16 nCommand = 14;
		    Byte[] lpBuff = BitConverter.GetBytes(7);
		    myInterface.SendCmd(ref nCommand, lpBuff, 1, 1, WaitTimeForACommand);
		    if (nCommand != 2000)
		    {
			    m_LastError = -2;
			    return false;
		    }
		    m_LastError = 1;
		    return true;
        }

        /// <summary>
        /// Returns the next operation-log record at each call. On the first call, or after the
        /// buffer was dropped, it loads the log with Z_ReadOpLog(1). It returns false with
        /// m_LastError 0 once the records run out.
        /// </summary>
        private bool Z_GetOpLog(ref int Manipulation, ref int ManipulationOP, int[] Params, ref int Year, ref int Month, ref int Day, ref int Hour, ref int Minute, ref int Second)
        {
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }

            // The firmware version string is compared lexically with "8.". For example, "7.x"
            // sorts before it and the call ends with m_LastError 0.
            if (String.Compare(this.version, "8.") < 0)
            {
                m_LastError = 0;
                return false;
            }

            if ((OLogSize == 0) || (Buffer == null))
            {
                if (!Z_ReadOpLog(1))
                {
                    m_LastError = -2;
                    return false;
                }
            }

            if (OLogSize == 0)
            {
                m_LastError = 0;
                return false;
            }

            // cOLogBuffer is the read cursor. Once it reaches OLogBuffer plus OLogSize, no records
            // remain.
            if (cOLogBuffer >= OLogBuffer + OLogSize)
            {
                m_LastError = 0;
                return false;
            }

            POPLog opLog = new POPLog();
            opLog = (POPLog)RawDeserialize(Buffer, cOLogBuffer, typeof(POPLog));

            // The cursor moves past the record before the record is checked. An end marker (Admin
            // 0xffff) or a record running past BufferLen is therefore consumed and ends the walk.
            cOLogBuffer += Marshal.SizeOf(opLog);
            if ((opLog.Admin == 0xffff) || (cOLogBuffer > BufferLen))
            {
                m_LastError = 0;
                return false;
            }

            // With PIN width 5 or less, the raw admin number is returned. Wider PINs are mapped
            // through GetPIN2.
            if (m_PINWidth <= 5)
            {
                Manipulation = opLog.Admin;
            }
            else
            {
                Manipulation = GetPIN2(opLog.Admin);
            }
            ManipulationOP = opLog.OP;

            // Params, when given, needs at least four elements.
            if (Params != null)
            {
                if (m_PINWidth <= 5)
                {
                    Params[0] = opLog.Users[0];
                }
                else
                {
                    // Users[0] is mapped through GetPIN2 only when it is non-zero and OP is 6, 7,
                    // 8, 9, 10, 11, 12 or 30. For other operations the raw value is kept, and
                    // Users[1..3] are always copied unchanged.
                    if (((opLog.Users[0] != 0) && ((((opLog.OP == 30) || (opLog.OP == 11) || (opLog.OP == 6)) || (opLog.OP == 7)) || (((opLog.OP == 8) || (opLog.OP == 9)) || ((opLog.OP == 10) || (opLog.OP == 12))))))
                    {
                        Params[0] = GetPIN2(opLog.Users[0]);
                    }
                    else
                    {
                        Params[0] = opLog.Users[0];
                    }
                }
                Params[1] = opLog.Users[1];
                Params[2] = opLog.Users[2];
                Params[3] = opLog.Users[3];
            }

            DateTime time = new DateTime();
            // The record stores its time as one packed value, and DecodeTime turns it into the six
            // calendar fields.
            time = DecodeTime(opLog.time_second, time);
            Year = time.Year;
            Month = time.Month;
            Day = time.Day;
            Hour = time.Hour;
            Minute = time.Minute;
            Second = time.Second;
            m_LastError = 1;
            return true;
        }

        /// <summary>
        /// Re-labels one Z_GetOpLog record. Params[0] becomes the G enroll number, [1] the G
        /// machine, [2] the backup number and [3] the S machine, and the T machine echoes
        /// dwMachineNumber. On failure the ref arguments are left as they were.
        /// </summary>
        public bool GetSuperLogData(int dwMachineNumber, ref int dwTMachineNumber, ref int dwSEnrollNumber, ref int dwSMachineNumber, ref int dwGEnrollNumber, ref int dwGMachineNumber, ref int dwManipulation, ref int dwBackupNumber, ref int dwYear, ref int dwMonth, ref int dwDay, ref int dwHour, ref int dwMinute, ref int dwSecond)
        {
            int Manipulation = 0;
            int ManipulationOP = 0;
            int[] numArray = new int[4];
            int pYear = 0;
            int pMonth = 0;
            int pDay = 0;
            int pHour = 0;
            int pMinute = 0;
            int pSecond = 0;
            if (this.Z_GetOpLog(ref Manipulation, ref ManipulationOP, numArray, ref pYear, ref pMonth, ref pDay, ref pHour, ref pMinute, ref pSecond))
            {
                dwTMachineNumber = dwMachineNumber;
                dwSEnrollNumber = Manipulation;
                dwManipulation = ManipulationOP;
                dwBackupNumber = numArray[2];
                dwGEnrollNumber = numArray[0];
                dwGMachineNumber = numArray[1];
                dwSMachineNumber = numArray[3];
                dwYear = pYear;
                dwMonth = pMonth;
                dwDay = pDay;
                dwHour = pHour;
                dwMinute = pMinute;
                dwSecond = pSecond;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Only stores the key in m_CommKey, without contacting the device, and always returns
        /// true.
        /// </summary>
        public bool SetCommPassword(int CommKey)
        {
            m_CommKey = CommKey;
            return true;
        }

        public bool FPTempConvert(byte[] TmpData1, byte[] TmpData2, ref int Size)
        {
            m_LastError = Z_FPTempConvert(TmpData1, TmpData2, ref Size);
		    if(1!=m_LastError)
			    return false;
            return true;
        }

        /// <summary>
        /// TestTemplate_ returns the converted template's length, and only a result above 50 counts
        /// as success. For example, 600 sets len to 600 and returns 1, while 40 returns 4 and
        /// leaves len unchanged.
        /// </summary>
        private int Z_FPTempConvert(byte[] old_template, byte[] new_template, ref int len)
        {
		    int ret;
		    ret = TestTemplate_(old_template, new_template);
		    if (ret > 50)
		    {
			    len = ret;
			    return 1;
		    }
		    else
		    {
			    return 4;
		    }
        }

        /// <summary>
        /// The template text is decoded into a fixed 2048-byte buffer, and a DecodeStr result of 0
        /// is treated as bad input (4). After conversion, Size is replaced by the length of the
        /// encoded text, not the byte count.
        /// </summary>
        public bool FPTempConvertStr(string TmpData1,ref string TmpData2,ref int Size)
        {
            Byte[]  Tmp1Data=new byte[2048];
            Byte[]  Tmp2Data=new byte[2048];

            if(DecodeStr(TmpData1,Tmp1Data)==0)
            {
                m_LastError=4;
                return false;
            }
            m_LastError=Z_FPTempConvert(Tmp1Data,Tmp2Data,ref Size);
            if(1==m_LastError)
            {
                Char[] chars=new Char[2048];

                Size=EncodeStr(chars,Tmp2Data,Size);
                TmpData2=new String(chars,0,Size);
                return true;
            }
            return false;
        }

        public bool FPTempConvertNew(byte[] TmpData1, byte[] TmpData2, ref int Size)
        {
            m_LastError=Z_FPTempConvertNew(TmpData1,TmpData2,ref Size);
            if(1==m_LastError)
			    return true;
            return false;
        }

        /// <summary>
        /// The caller's len acts as an optional size limit. If it lies between 101 and 2047 and is
        /// smaller than the converted length, the template is cut to it with SetBiokeyTemplateLen_.
        /// For example, res 1200 and len 800 give the shortened length, while len 0 or 3000 simply
        /// gives 1200.
        /// </summary>
        private int Z_FPTempConvertNew(byte[] old_template, byte[] new_template, ref int len)
        {
            int res=TestTemplate41_(old_template, new_template);
            if (res <= 50)
            {
                return 4;
            }

            if (len > 100)
            {
                if (len < 2048)
                {
                    if (len < res)
                    {
                        res = SetBiokeyTemplateLen_(new_template, len);
                    }
                }
            }
            len = res;
            return 1;
        }

        /// <summary>
        /// Here Tmp2Data receives the decoded input and Tmp1Data the converted output. Size goes in
        /// as the limit for Z_FPTempConvertNew and comes back as the encoded text length.
        /// </summary>
        public bool FPTempConvertNewStr(string TmpData1, ref string TmpData2, ref int Size)
        {
            Byte[] Tmp1Data = new byte[2048];
            
            int nLen=2048;
            Byte[] Tmp2Data = new byte[nLen];
            if (DecodeStr(TmpData1, Tmp2Data) == 0)
            {
                m_LastError = 4;
                return false;
            }
            m_LastError=Z_FPTempConvertNew(Tmp2Data,Tmp1Data,ref Size);
            if(1==m_LastError)
            {
                Char[] chars=new char[2048];
                Size = EncodeStr(chars, Tmp1Data, Size);
                TmpData2=new String(chars,0,Size);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Sends command 11 with the CMD.CHECKFINGERVERIFY name. The reply in lpBuff is read as up
        /// to 32 characters of decimal text, starting one byte past the echoed name, and then
        /// converted to an integer.
        /// </summary>
        private bool Z_GetACFun(ref int ACFun)
        {
            if (Connected==false)
            {
                m_LastError = -1;
                return false;
            }

            UInt16 nCommand = 11;
            Byte[] lpBuff = new Byte[100];
            String CmdStr = CMD.CHECKFINGERVERIFY;
            String str = "";

            System.Array.Copy(System.Text.Encoding.Default.GetBytes(CmdStr), lpBuff, CmdStr.Length);
            myInterface.SendCmd(ref nCommand, lpBuff, 100, CmdStr.Length, WaitTimeForACommand);

            if (nCommand != 2000)
            {
                m_LastError = -2;
                return false;
            }

            str = System.Text.Encoding.Default.GetString(lpBuff,CmdStr.Length+1,32);
            ACFun = Convert.ToInt32(str);

            m_LastError = 1;
            return true;
        }

        public bool GetACFun(ref int ACFun)
        {
            if (Z_GetACFun(ref ACFun))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// FilePath is joined to FileName by plain concatenation, so it needs its own trailing
        /// separator. For example, "C:\\out\\" and "a.dat" give "C:\\out\\a.dat".
        /// </summary>
        public bool ReadFile(int dwMachineNumber, string FileName, string FilePath)
        {
            String  sfName=FileName;
            if(Z_ReadFile(sfName,FilePath))
                return true;
            return false;
        }

        /// <summary>
        /// lpBuff first holds the name as the request, with a zero byte counted after it, and then
        /// receives the file data. ZEMBPRO_READDATA returns the number of bytes received. The wait
        /// is 2000 plus WaitTimeFor1KData. A reply other than 2000 returns false without setting
        /// m_LastError.
        /// </summary>
        private bool Z_ReadFile(string FileName,string FilePath)
        {
            UInt16    nCommand;
            int     nLen;
            int     nWellen;
            int     nTimeOut=2000+WaitTimeFor1KData;
            Byte[]  lpBuff;
            int     nBlockSize=BlockSize;

            nCommand=1702;
            nWellen =0;

            nLen=MAXSIZE;

            if (Connected == false)
            {
                this.m_LastError = -1;
                return false;
            }
            lpBuff=new Byte[nLen];

            System.Array.Copy(System.Text.Encoding.Default.GetBytes(FileName),lpBuff,FileName.Length);
            nWellen = myInterface.ZEMBPRO_READDATA(ref nCommand, lpBuff, nLen, FileName.Length+1, nBlockSize, nTimeOut);

            if (nCommand == 2000)
            {
                string destFileName = FilePath + FileName;
                // FileMode.Create replaces any existing file at the destination.
                FileStream fileStream=new FileStream(destFileName,FileMode.Create);
                fileStream.Write(lpBuff, 0, nWellen);
                fileStream.Close();
                return true;
            }
            return false;
        }

        public bool SendFile(int dwMachineNumber, string FileName)
        {
            if (Z_SendFile(FileName) == false)
                return false;
            return true;
        }

        /// <summary>
        /// Uploads a host file with command 110. A 40-byte header carries the 1700 selector in its
        /// first four bytes, followed by the file's base name, while the file body goes as the data
        /// part.
        /// </summary>
        private bool Z_SendFile(string FileName)
        {
            UInt16      nCommand;
            Byte[]      buf;
            Byte[]      p;

            nCommand = 110;
            buf = new Byte[40];

            if (FileName == "")
            {
                m_LastError = 4;
                return false;
            }
            if (Connected==false)
            {
                m_LastError = -1;
                return false;
            }
            p = BitConverter.GetBytes(1700);
            System.Array.Copy(p, 0, buf, 0, 4);
            string tmpFileName=FileName;
            // LastIndexOfAny returns -1 when the name has no separator, and nIndex + 1 then takes
            // the whole name. For example, "C:\\a\\logo.jpg" gives nIndex 4, base name "logo.jpg"
            // and a header length of 8 + 4 + 1 = 13.
            int nIndex = FileName.LastIndexOfAny(new[] { '\\', Path.DirectorySeparatorChar });
            // Only the part after the last separator is sent, at offset 4 after the 1700 selector
            // and followed by a 0 byte; a name that does not fit the 40 bytes is refused.
            if (tmpFileName.Length - nIndex - 1 > 35)
            {
                m_LastError = 4;
                return false;
            }
            System.Array.Copy(System.Text.Encoding.Default.GetBytes(tmpFileName.Substring(nIndex + 1)),0,buf,4,tmpFileName.Length-nIndex-1);

            try
            {
                // The body is read into a CUSTFILESIZE buffer, and fs.Length bytes are requested.
                Byte[] fileData = new Byte[CUSTFILESIZE];
                FileStream fs = new FileStream(FileName,FileMode.Open,FileAccess.Read);

                fs.Read(fileData,0,(int)fs.Length);

                // The terminal is disabled during the transfer and re-enabled afterwards, also
                // when the transfer throws.
                Z_DisableDevice(3);
                try
                {
                    myInterface.ZEMBPRO_SENDCMDDATA(ref nCommand, fileData,
                        (int)fs.Length, buf, tmpFileName.Length - nIndex - 1 + 4 + 1, WaitTimeForACommand);
                }
                finally
                {
                    Z_EnableDevice();
                }

                fs.Close();
            }
            catch
            {
                m_LastError = -2;
                return false;
            }

            if(nCommand!= 2000)
            {                
                m_LastError = -2;
                return false;
            }
            m_LastError = 1;
            return true;
        }

		/// <summary>
		/// Delegates to Z_SSR_SendFile and returns its outcome.
		/// </summary>
		public bool SSR_SendFile(int FileOption,string FileName)
		{
			if(Z_SSR_SendFile(FileOption,FileName)==false)
				return false;
			return true;
		}
    }
}
