/*
 * Sends commands over myInterface to a connected device and reads the replies: it uploads a file,
 * runs a one-byte MCU command, reads and clears two traffic counters, sets and reads
 * daylight-saving options, clears a log and looks up a user in a cached user table. The low-level
 * senders check Connected first and put a value in wRetLen before the call. They treat the command
 * as done only when wRetLen comes back as 2000. m_LastError is shared state: it is set to -1 when
 * not connected, -2 on a failed command, 4 on bad arguments and 1 on success. Daylight settings
 * travel as three text options, each holding a packed month/day/hour/minute integer.
 */
namespace TalleVik
{
	using System;
	using System.IO;
	using System.Text;

	public partial class CZKEUEMNetClass
	{
		/// <summary>
		/// Sends a 40-byte header followed by the file contents in one call. Returns true only when
		/// the read, the send and the reply check all succeed.
		/// </summary>
		private bool Z_SSR_SendFile(int iFileType, string iFilePath)
		{
			ushort wRetLen=110;
			byte[] FileData;
			byte[] SendData;
			int i;
			FileStream fs;

			SendData = new byte[40];

			if(iFileType < 0)
			{
				m_LastError = 4;
				return false;
			}

			if(iFilePath == "")
			{
				m_LastError = 4;
				return false;
			}

			if(!Connected)
			{
				m_LastError = -1;
				return false;
			}

			// The type is cut to one byte, so type 256 is sent as 0. Bytes 0 to 3 are filled next
			// with the int 1700 in machine byte order.
			SendData[4] = (byte)iFileType;

			Array.Copy(BitConverter.GetBytes(1700), SendData , 4);

			i = iFilePath.LastIndexOfAny(new[] { '\\', Path.DirectorySeparatorChar });
			
			// Only the part after the last separator is copied. With no separator, LastIndexOfAny
			// gives -1 and the whole path is used. A name that does not fit in the 35 bytes after
			// offset 5 is refused.
			if(iFilePath.Substring(i+1).Length > 35)
			{
				m_LastError = 4;
				return false;
			}
			Array.Copy(System.Text.Encoding.Default.GetBytes( iFilePath.Substring(i+1)), 0, SendData , 5, iFilePath.Substring(i+1).Length);

			// A file longer than CUSTFILESIZE makes Read throw. The catch below turns that into
			// error -2.
			FileData = new byte[CUSTFILESIZE];

			try 
			{
				fs = new FileStream(iFilePath, FileMode.Open , FileAccess.Read);
				fs.Read(FileData , 0 , (int)fs.Length);
				// The device is disabled around the transfer and enabled again after it, also when
				// the send throws.
				Z_DisableDevice(3);
				try
				{
					// The header length is the name length plus 4 for the int plus 1 for the type.
					// For "a.bin", that is 5 + 4 + 1 = 10 bytes.
					myInterface.ZEMBPRO_SENDCMDDATA(ref wRetLen, FileData, (int)fs.Length,SendData , iFilePath.Substring(i+1).Length+4+1, WaitTimeForACommand);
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


			if(wRetLen != 2000)
			{
				m_LastError = -2;
				return false;
			}

			m_LastError = 1;
			return true;
		}
		/// <summary>
		/// Builds a 4-byte prefix of command, length and two zero bytes, then appends CommandLen
		/// payload bytes. The 100-byte buffer is passed, but only 4 + CommandLen bytes are sent.
		/// </summary>
		private bool MCUCommand(byte byCommand, ref byte CommandData, int CommandLen)
		{
			ushort wRetLen;
			byte[] TempBuffer;
			TempBuffer = new byte[100];
			wRetLen = 1020;
			if ( !Connected )
			{
				m_LastError = -1;
				return false;
			}
			TempBuffer[0] = byCommand;
			TempBuffer[1] = (byte)CommandLen;
			TempBuffer[2] = 0;
			TempBuffer[3] = 0;

			// CommandData is widened to a two-byte short. A CommandLen above 2 therefore makes
			// Array.Copy throw instead of sending.
			Array.Copy( BitConverter.GetBytes((short)CommandData), 0, TempBuffer, 4, CommandLen);

		    myInterface.SendCmd(ref wRetLen, TempBuffer, 100, 4+CommandLen, WaitTimeForACommand);
			if(wRetLen != 2000)
			{
				m_LastError = -2;
				return false;
			}
		    m_LastError = 1;
		    return true;
		}

		public bool Beep( int DelayMS)
		{
			byte bCommandData;
			int dwlen=1;

			// The delay is sent in steps of 20 ms. For example, 500 ms gives 25, and anything
			// under 20 gives 0. From 5120 ms up, the byte cast wraps: 5120 / 20 = 256 becomes 0.
			bCommandData = (byte)(DelayMS/20);

			if(MCUCommand(3, ref bCommandData, dwlen))
				return true;
			else
				return false;
		}

		private bool Z_ReadRxAndTx(ref int pnRx, ref int pnTx)
		{
			ushort wRetLen = 1510;
			byte[] byBuf;

			byBuf = new byte[16]; 

			if(!Connected)
			{
				m_LastError = -1;
				return false;
			}

		    // The reply fills byBuf: the first int is the receive count and the second is the
		    // transmit count.
		    myInterface.SendCmd(ref wRetLen, byBuf, 16, 0, WaitTimeForACommand);
			
			// Both ref values are written before wRetLen is checked. On a failed command, they
			// still change to whatever byBuf holds.
			pnRx = BitConverter.ToInt32(byBuf, 0);
			pnTx = BitConverter.ToInt32(byBuf, 4);

			if(wRetLen != 2000) 
			{
				m_LastError = -2;
				return false;
			}
				
		    m_LastError = 1;
		    return true;
		}

		/// <summary>
		/// Builds a text size as "whole.remainder" plus a unit. The remainder is the raw byte
		/// count, not a decimal fraction; for example, 1536 gives "1.512kB". The first branch can
		/// never match, because an int is always below 2^40, so the MB branch covers everything
		/// from 1048576 upward. Negative counts fall into the "B" branch.
		/// </summary>
		public bool GetByteType(int bytes, ref string strRxTxTmp)
		{
			if( bytes>=1099511627776.0 && bytes<4398046511104.0 )
			{
				strRxTxTmp = ""+(bytes/1048576)+".";
				int temp= bytes%1048576;
				strRxTxTmp = strRxTxTmp+temp+"GB";
				return true;
			}
			else if(bytes<1024)
			{
				strRxTxTmp = ""+bytes+"B";
				return true;
			}
			else if( bytes>=1024 && bytes<1048576)
			{
				strRxTxTmp = ""+bytes/1024+".";
				int temp = (bytes)%1024;
				strRxTxTmp = strRxTxTmp+temp+"kB";
				return true;
			}
			else if(bytes>=1048576 && bytes<1099511627776.0)
			{
				strRxTxTmp = ""+bytes/1048576+".";
				int temp = bytes%1048576;
				strRxTxTmp = strRxTxTmp+temp+"MB";
				return true;
			}
			else
				return false;
		}
		/// <summary>
		/// Every int lands in one of the B, kB or MB branches of GetByteType. So in practice only a
		/// failed Z_ReadRxAndTx reaches the clearing path, which leaves both strings empty.
		/// </summary>
		public bool ReadRxAndTx( ref string Rx, ref string Tx)
		{
			int nRx = 0, nTx = 0;
			if(!Z_ReadRxAndTx(ref nRx, ref nTx))
			{
				Rx = "";
				Tx = "";
				return false;
			}

			if(GetByteType(nRx, ref Rx))
			{
				if(GetByteType(nTx, ref Tx))
				{
					return true;
				}
			}
			Rx = "";
			Tx = "";
			return false;

		}

		public bool Z_ClearRxAndTx()
		{
			ushort wRetLen = 1511;
			if ( !Connected )
			{
				m_LastError = -1;
				return false;
			}
            myInterface.SendCmd(ref wRetLen, null, 0, 0, 0+WaitTimeForACommand);
			if(wRetLen != 2000) 
			{
				m_LastError = -2;
				return false;
			}
				
			return true;
		}

		/// <summary>
		/// dwMachineNumber is not used. The clear goes to the connected device.
		/// </summary>
		public bool ClearRxAndTx(int dwMachineNumber)
		{
			if (!this.Z_ClearRxAndTx())
			{
				return false;
			}
			return true;
		}
		/// <summary>
		/// Each time is packed as month&lt;&lt;24 | day&lt;&lt;16 | hour&lt;&lt;8 | minute. For
		/// example, 31 March 02:00 packs to 0x031F0200 = 52363776. With Support 0, both times are
		/// sent as 0 and DaylightSavingTimeOn is written as "0". No range checks are made.
		/// </summary>
		public bool SetDaylight(int dwMachineNumber,int Support, DateTime BeginTime, DateTime EndTime)
		{
			int begintime, endtime;
			begintime = endtime = 0;
			int month=0;
			int day=0;
			int hour=0;
			int minute=0;
			if (Support != 0)
			{
				month = BeginTime.Month;
				day =BeginTime.Day;
				hour = BeginTime.Hour;
				minute = BeginTime.Minute;
				begintime = ((month & 0xFF) << 24) | ((day & 0xFF) << 16)
					| ((hour & 0xFF) << 8) | (minute & 0xFF);

				month = EndTime.Month;
				day = EndTime.Day;
				hour = EndTime.Hour;
				minute = EndTime.Minute;
				endtime = ((month & 0xFF) << 24) | ((day & 0xFF) << 16) 
					| ((hour & 0xFF) << 8) | (minute & 0xFF);
				

			}
		
			string sValue;
			string optionName;
			byte[] buffer,optionbuf;
			
			// The three options are written in a fixed order: switch, begin, end. The method stops
			// at the first failed write, so options written before it stay changed on the device.
			sValue = Support != 0 ? "1" : "0";
			buffer = new byte[sValue.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(sValue), buffer, sValue.Length);

			optionName = "DaylightSavingTimeOn";
			optionbuf = new byte[optionName.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(optionName), optionbuf, optionName.Length);

			if(!Z_SetSysOption(optionbuf, buffer))
			{
				return false;
			}

			sValue = begintime.ToString();
			buffer = new byte[sValue.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(sValue), buffer, sValue.Length);

			optionName = "DaylightSavingTime";
			optionbuf = new byte[optionName.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(optionName), optionbuf, optionName.Length);

			if(!Z_SetSysOption(optionbuf, buffer))
			{
				return false;
			}
			sValue = endtime.ToString();
			buffer = new byte[sValue.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(sValue), buffer, sValue.Length);

			optionName = "StandardTime";
			optionbuf = new byte[optionName.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(optionName), optionbuf, optionName.Length);

			if(!Z_SetSysOption(optionbuf, buffer))
			{
				return false;
			}
			return true;

		}

		/// <summary>
		/// Validation runs only when DSTEnabled is true. It checks plain ranges, plus February days
		/// above 29. A day such as 31 April passes.
		/// </summary>
		public bool SetDaylightEx(int dwMachineNumber ,bool DSTEnabled, int BeginTimeMonth,
			int BeginTimeDay, int BeginTimeHour, int BeginTimeMin, int EndTimeMonth,
			int EndTimeDay, int EndTimeHour, int EndTimeMin)
		{
			if (DSTEnabled == true)
			{
				if (BeginTimeMonth <= 0 || BeginTimeDay <= 0 	||
					BeginTimeHour < 0 || BeginTimeMin < 0 		|| 
					EndTimeMonth <= 0 || EndTimeDay <= 0 		||
					EndTimeHour < 0 || EndTimeMin < 0 			||
					BeginTimeMonth > 12|| BeginTimeDay > 31 	||
					BeginTimeHour > 23 || BeginTimeMin > 59 	||
					EndTimeMonth > 12 || EndTimeDay > 31 		||
					EndTimeHour > 23 || EndTimeMin > 59)
				{
					return false;
				}
				else if(DSTEnabled == true)
				{
					if ((BeginTimeMonth == 2 && BeginTimeDay > 29)||  (EndTimeMonth == 2 && EndTimeDay > 29))
					{
						return false;
					}
				}			
			}
			int begintime=0;
			int endtime=0;
			string sValue="";
			string optionName="";
			byte[] buffer,optionbuf;

			if (DSTEnabled == true)
			{
				// The fields are masked to 8 bits and don't overlap, so + gives the same result as
				// |. For example, 25 March 02:00 gives 0x03190200, which is 51970560. When DST is
				// disabled, both values stay 0.
				begintime = ((BeginTimeMonth & 0xFF) << 24) + ((BeginTimeDay & 0xFF) << 16)
					+ ((BeginTimeHour & 0xFF) << 8) + (BeginTimeMin & 0xFF);
				endtime = ((EndTimeMonth & 0xFF) << 24) + ((EndTimeDay & 0xFF) << 16)
					+ ((EndTimeHour & 0xFF) << 8) + (EndTimeMin & 0xFF);

				sValue = "1";
			}
			else
			{
				sValue ="0";
			}
			buffer = new byte[sValue.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(sValue), buffer, sValue.Length);

			optionName = "DaylightSavingTimeOn";
			optionbuf = new byte[optionName.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(optionName), optionbuf, optionName.Length);

			if(!Z_SetSysOption(optionbuf, buffer))
			{
				return false;
			}

			sValue = begintime.ToString();
			buffer = new byte[sValue.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(sValue), buffer, sValue.Length);

			optionName = "DaylightSavingTime";
			optionbuf = new byte[optionName.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(optionName), optionbuf, optionName.Length);

			if(!Z_SetSysOption(optionbuf, buffer))
			{
				return false;
			}
			sValue = endtime.ToString();
			buffer = new byte[sValue.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(sValue), buffer, sValue.Length);

			optionName = "StandardTime";
			optionbuf = new byte[optionName.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(optionName), optionbuf, optionName.Length);

			if(!Z_SetSysOption(optionbuf, buffer))
			{
				return false;
			}

			// Z_RefreshData runs only after all three option writes succeed. An early return skips
			// it.
			Z_RefreshData();
			return true;
		}

		/// <summary>
		/// Support is written before the times are checked. If the begin or end value has month 0,
		/// such as the zeros the setters write when DST is off, the method returns false with
		/// Support already set. Non-numeric option text makes Convert.ToInt32 throw.
		/// </summary>
		public bool GetDaylight(int dwMachineNumber, ref int Support, ref string BeginTime, ref string EndTime)
		{
			int begintime, endtime;
			begintime = endtime = 0;
			int month, day, hour, minute;
			month= day= hour= minute = 0;
			
			string retStr="";
			string retStr1="";
			string retStr2="";

			string optionName;
			
			optionName = "DaylightSavingTimeOn";
			byte[] optionbuf = new byte[optionName.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(optionName), optionbuf, optionName.Length);

			if(!Z_GetSysOption(optionbuf, ref retStr2))
			{
				return false;
			}


			Support  = Convert.ToInt32(retStr2);
			optionName = "DaylightSavingTime";
			optionbuf = new byte[optionName.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(optionName), optionbuf, optionName.Length);
			if(!Z_GetSysOption(optionbuf, ref retStr))
			{
				return false;
			}
			begintime = Convert.ToInt32(retStr);

			minute = begintime & 0xFF;
			hour = (begintime >> 8) & 0xFF;
			day = (begintime >> 16) & 0xFF;
			month = (begintime >> 24) & 0xFF;

			if (month == 0)
			{
				return false;
			}

			// The year is fixed at 2000 and the seconds at 00. For example, 52363776 (0x031F0200)
			// gives "2000-03-31 02:00:00".
			BeginTime = "2000-" + month.ToString("D2") + "-" + day.ToString("D2") + " " + hour.ToString("D2") + ":" + minute.ToString("D2") + ":" + "00";

			optionName = "StandardTime";
			optionbuf = new byte[optionName.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(optionName), optionbuf, optionName.Length);
			if(!Z_GetSysOption(optionbuf, ref retStr1))
			{
				return false;
			}
			endtime = Convert.ToInt32(retStr1);

			minute = endtime & 0xFF;
			hour = (endtime >> 8) & 0xFF;
			day = (endtime >> 16) & 0xFF;
			month = (endtime >> 24) & 0xFF;

			if (month == 0)
			{
				return false;
			}

			EndTime = "2000-" + month.ToString("D2") + "-" + day.ToString("D2") + " " + hour.ToString("D2") + ":" + minute.ToString("D2") + ":" + "00";

			return true;
		}


		/// <summary>
		/// Unlike GetDaylight, this method has no month-zero check. A stored 0 comes back as
		/// all-zero fields with a true result. Any non-zero switch value counts as enabled.
		/// </summary>
		public bool GetDaylightEx(int dwMachineNumber, ref bool EnableDST, ref int BeginTimeMonth, 
			ref int BeginTimeDay, ref int BeginTimeHour, ref int BeginTimeMin, ref int EndTimeMonth, 
			ref int EndTimeDay, ref int EndTimeHour, ref int EndTimeMin)
		{
			int begintime, endtime, isDst;
			begintime = endtime = isDst = 0;

			string retStr="";
			string retStr1="";
			string retStr2="";


			string optionName;
			
			optionName = "DaylightSavingTimeOn";
			byte[] optionbuf = new byte[optionName.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(optionName), optionbuf, optionName.Length);

			if(!Z_GetSysOption(optionbuf, ref retStr2))
			{
				return false;
			}

			isDst = Convert.ToInt32(retStr2);
			if (isDst == 0)
			{
				EnableDST = false;
			}
			else
			{
				EnableDST = true;
			}

			optionName = "DaylightSavingTime";
			optionbuf = new byte[optionName.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(optionName), optionbuf, optionName.Length);
			if(!Z_GetSysOption(optionbuf, ref retStr))
			{
				return false;
			}

			begintime = Convert.ToInt32(retStr);
			BeginTimeMin = begintime & 0xFF;
			BeginTimeHour = (begintime >> 8) & 0xFF;
			BeginTimeDay = (begintime >> 16) & 0xFF;
			BeginTimeMonth = (begintime >> 24) & 0xFF;

			optionName = "StandardTime";
			optionbuf = new byte[optionName.Length];
			Array.Copy(System.Text.Encoding.Default.GetBytes(optionName), optionbuf, optionName.Length);

			if(!Z_GetSysOption(optionbuf, ref retStr1))
			{
				return false;
			}

			endtime = Convert.ToInt32(retStr1);
			EndTimeMin = endtime & 0xFF;
			EndTimeHour = (endtime >> 8) & 0xFF;
			EndTimeDay = (endtime >> 16) & 0xFF;
			EndTimeMonth = (endtime >> 24) & 0xFF;

			return true;
		}
		
		private bool Z_ClearOpLogData()
		{
			if(!Connected)
			{
				m_LastError = -1;
				return false;
			}
			ushort wRetLen = 33;
            // The wait passed here is 2000 more than WaitTimeForACommand.
            myInterface.SendCmd(ref wRetLen, null, 0, 0, 2000 + WaitTimeForACommand);
			if(wRetLen != 2000) 
			{
				m_LastError = -2;
				return false;
			}
		    m_LastError = 1;
		    return true;
		}
		
		/// <summary>
		/// dwMachineNumber is not used.
		/// </summary>
		public bool ClearSLog(long dwMachineNumber)
		{
			if (this.Z_ClearOpLogData())
			{
				return true;
			}
			return false;
		}
		
		/// <summary>
		/// Returns -1 when not connected, -2 when the user table can't be loaded, 0 when szPIN2 is
		/// not found and 1 when a user is copied out.
		/// </summary>
		private int SSR_Z_QueryUserInfo(byte[] szPIN2, byte[] lpName, ref int Privilege, ref int Enabled, 
										byte[] Password, byte[] CardNo, ref int Group, int[] TimeZone, ref int Pin)
		{
			
			if(!Connected)
			{
				return -1;
			}
			// The user table is read from the device only when nothing is cached. Later lookups
			// search UserBuffer without a new read.
			if (UserSize == 0 || UserBuffer == null) {
				if (!Z_ReadUserInfo()) {
					return -2;
				}
			}

			SSR_TUser userVar = this.SSR_SearchPIN2(UserBuffer, UserSize, szPIN2);
			if (userVar == null) {
				return 0;
			}

		  if (lpName != null) {
			  // lpName must hold at least 24 bytes. Byte 23 is forced to zero, so the name is
			  // always terminated.
			  Array.Copy(userVar.Name, lpName, 24); //MaxLength = 24
			  lpName[23] = 0x00;
		  }

		  Pin = userVar.PIN;
	      // The bits above the lowest map as 7 to 3, 3 to 2, 1 to 1 and 0 to 0. Any other value
	      // leaves Privilege as the caller passed it. For example, 0x0E shifts to 7 and gives
	      // Privilege 3.
	      if ((userVar.Privillege >> 1) == 7) {
			  Privilege = 3;
		  }
		  if ((userVar.Privillege >> 1) == 3) {
			  Privilege = 2;
		  }
		  if ((userVar.Privillege >> 1) == 1) {
			  Privilege = 1;
	      }
	      if ((userVar.Privillege >> 1) == 0) {
			  Privilege = 0;
		  }
	      // A clear lowest bit means enabled. For example, 0x0E gives Enabled 1 and 0x0F gives 0.
	      Enabled = ((userVar.Privillege & 1) == 0 ? 1 : 0);

		  // Password must be non-null with room for 8 bytes, and CardNo must hold
		  // userVar.Card.Length bytes. lpName and TimeZone are the only outputs that may be null.
		  Array.Copy(userVar.Password , Password , 8);//MaxLength=8
		  Array.Copy(userVar.Card , CardNo , userVar.Card.Length);
		  Group = userVar.Group;

	      // Only the first four time zones are copied, so TimeZone needs at least four slots.
	      if (TimeZone != null) {
			  TimeZone[0] = userVar.TimeZones[0];
			  TimeZone[1] = userVar.TimeZones[1];
			  TimeZone[2] = userVar.TimeZones[2];
			  TimeZone[3] = userVar.TimeZones[3];
		  }
		  return 1;
		}

	}
}
