/*
 * Reads device settings, status counters, the attendance log and user records over the device
 * command interface. Settings are fetched by sending a key with command 11 and reading the value
 * that follows the key in the reply. ReadLog and Z_ReadUserInfo fill 6 MiB buffers that are
 * allocated once and reused, and set a size and a cursor. Z_GetUserInfo then walks the user buffer
 * one record per call, while Z_QueryUserInfo searches it; both load it on demand. Outcomes go to
 * m_LastError: 1 success, 0 no data, -1 not connected, -2 command failure, and 4 for a bad status
 * item or an empty firmware image.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;

namespace TalleVik
{
	////////////////////////////////////////////////////////////////
	//class name:CZKEUEMNetClass
	//function:Communicate with EU U8.0 based FingerPrint Attendance device

	public partial class CZKEUEMNetClass
	{
		//function:Query the specified parameter
		public string ReadOption(string Option)
		{
			string val;
			ushort retPkEm;
			ushort cmd = 11;
			byte[] pSendData = new byte[200];
			Encoding thisencoding = Encoding.Default;
			byte[] bytes = thisencoding.GetBytes(Option);
			Array.Copy(bytes, pSendData, Option.Length);
			// Up to five attempts are made. The empty string is returned only after all five
			// replies differ from 2000.
			for (int k = 0; k < 5; k++)
			{
				// SendCmd overwrites the command variable with the reply code, so it is reset to
				// 11 before each attempt.
				retPkEm = cmd;
				// Sending Option.Length + 1 bytes includes one zero byte from the zeroed buffer
				// after the key.
				myInterface.SendCmd(ref retPkEm, pSendData, 200, Option.Length + 1, WaitTimeForACommand);
				if (retPkEm == 2000)
				{
					// The value starts one byte past the key. For "IPAddress" (9 characters) it is
					// read from byte 10, which matches GetIPAddress, and 32 bytes are decoded and
					// trimmed.
					val = Encoding.Default.GetString(pSendData, Option.Length + 1, 32);
					return val.Trim();

				}
			}
			return "";
		}
		public string ReadOption2(string Option)
		{
			string val;
			ushort retPkEm;
			ushort cmd = 11;
			byte[] pSendData = new byte[200];
			byte[] bytes = System.Text.Encoding.Default.GetBytes(Option);
			Array.Copy(bytes, pSendData, Option.Length);
			for (int k = 0; k < 5; k++)
			{
				retPkEm = cmd;

				// This is the same request as ReadOption, but with a fixed 8000 ms wait instead of
				// WaitTimeForACommand.
				myInterface.SendCmd(ref retPkEm, pSendData, 200, Option.Length + 1, 8000);

				if (retPkEm == 2000)
				{
					val = System.Text.Encoding.Default.GetString(pSendData, Option.Length + 1, 32);
					return val.Trim();

				}
			}
			return "";
		}
		private int getIntOption(string key, int defaultval)
		{
			string val;
			val = ReadOption(key);
			// An empty reply, including one after five failed attempts, gives the default. A
			// non-numeric value makes Convert.ToInt32 throw.
			if (val == "")
			{
				return defaultval;
			}
			else
			{
				return Convert.ToInt32(val);
			}
		}
		//if need connecting ,you must call this function
		public bool ReadLog(int NewLog)
		{
			int readSize = 0;
			ushort retPkEm = 13;

			if (Connected == false)
			{
				m_LastError = -1;
				return false;
			}

			// The log buffer is allocated once at 6 MiB and kept for later reads.
			if (BufferLen == 0 || Buffer == null)
			{
				BufferLen = 1024 * 1024 * 6;
				Buffer = new byte[BufferLen];
			}

			// The parameter count is 0 here, so no request byte is sent, unlike the user read.
			readSize = myInterface.ZEMBPRO_READDATA2(ref retPkEm, Buffer, BufferLen, 0, BlockSize, WaitTimeFor1KData);
			if (retPkEm == 2000 && readSize > 0)
			{
				// A new log read resets the cursors and sizes of the other buffers. The attendance
				// log cursor starts at offset 4, past the size prefix read from the first four
				// bytes.
				TmpSize = 0;
				TmpBuffer = 0;
				cTmpBuffer = 0;
				UDataSize = 0;
				UDataBuffer = 0;
				cUDataBuffer = 0;
				cOLogBuffer = 0;
				OLogBuffer = 0;
				OLogSize = 0;
				ALogSize = BitConverter.ToInt32 (Buffer, 0);
				ALogBuffer = 4;
				cALogBuffer = ALogBuffer;
				m_LastError = 1;
				return true;
			}
			else
			{
				// The code treats reply 2001 as "no records", reported as 0 rather than as a
				// command failure.
				if (retPkEm == 2001)
				{
					m_LastError = 0;
					return false;
				}
				else
				{
					m_LastError = -2;
					return false;
				}
			}
		}

		//if need connecting ,you must call this function
		public bool UpdateFirmware(string FirmwareFile)//Upgrade firmware
		{
			ushort retPkEm = 110;
			int tmpsize = 0;
		 byte[] pTransBuffer= new byte[ 8];
		 byte[] bytes= new byte[32];

			if (Connected == false)
			{
				m_LastError = -1;
				return false;
			}

		// LoadFirmware sets tmpsize to the number of bytes to send, and an empty array is reported
		// as error 4.
		byte[]		lpData=LoadFirmware(FirmwareFile, bytes, ref tmpsize);
			if (lpData.Length > 0) 
			{
				// The eight-byte parameter block holds two little-endian ints, 2 at offset 0 and
				// 0xA0000000 at offset 4.
				Array.Copy (BitConverter.GetBytes (2), pTransBuffer, 4);
				Array.Copy (BitConverter.GetBytes (0xA0000000), 0, pTransBuffer, 4, 4);
				// The wait is four times the normal command wait.
				myInterface.ZEMBPRO_SENDCMDDATA(ref retPkEm, lpData, tmpsize, pTransBuffer, pTransBuffer.Length, 4 * WaitTimeForACommand);

				if (retPkEm != 2000)
				{
					m_LastError=-2;
					return false;
				}
				else
				{
					m_LastError=1 ;
					return true;
				}
			}
			else 
			{
				m_LastError=4;
				return false;
			}

		}

		public bool RegEvent ( int dwMachineNumber,  int EventMask) //Register event
		{
			if(Connected==false)
			{
				m_LastError=-1;
				return false ;
			}
		ushort retPkEm=500;
			// The mask is sent as its four little-endian bytes.
			myInterface.SendCmd(ref retPkEm,  BitConverter.GetBytes(EventMask), 4, 4, WaitTimeForACommand);
			if (retPkEm == 2000)
			{
				m_LastError=1 ;
			}
			else
			{
				m_LastError=-2;
			}

			// The result is read back from m_LastError, so it is true only for reply 2000.
			return (m_LastError==1);
		}
		// The int index in the reply to 50 of each status item, from item 1 on.
		static readonly int[] statusItemIndexes = new int[]{12, 4, 6, 13, 10, 8, 14, 15, 16, 17, 18, 
										   19, 0, 1, 2, 3, 5, 7, 9, 11};
		public bool GetDeviceStatus(int dwMachineNumber, int StatusItem, ref int Value)
		{
			byte[] ResponseData=new byte[200]; 
			ushort retGetDeviceStatus=50;
			int ret =0;
			// Status items are numbered from 1, so only values 1 to 20 pass the range check.
			StatusItem=StatusItem-1;
			if(StatusItem<0 || StatusItem>19) 
			{
				m_LastError=4;
				return false;
			}
			if(Connected==false)
			{
				m_LastError=-1;
				return false;
			}
			// Nothing is sent. The 200-byte buffer only receives the reply of 20 ints.
			ret=myInterface.SendCmd(ref retGetDeviceStatus, ResponseData,ResponseData.Length, 0, WaitTimeForACommand);
			if (retGetDeviceStatus == 2000)
			{
				// For example, item 1 becomes index 0, statusItemIndexes[0] is 12, and the int is
				// read at byte offset 48.
				Value = BitConverter.ToInt32 (ResponseData, statusItemIndexes[StatusItem] * 4);
				m_LastError=1 ;
				return true;
			}
			Console.WriteLine("get dev status pkEm:" + ret.ToString());
			m_LastError=-2;
			return false;
		}
		//publicReadAllUserID
		//function: read all attendance device user information to memory
		public bool ReadAllUserID(int dwMachineNumber)
		{

			return Z_ReadUserInfo();
		}
		public bool Z_ReadUserInfo()
		{
			int readSize;
			ushort retPkEm;

			readSize = 0;

			if ((Connected==false))
			{
				m_LastError=-1;
				return false;
			}

			// The user buffer is allocated once and kept, like the log buffer.
			if (UserBufferLen==0)
			{
				UserBufferLen=1024*1024*6;
				UserBuffer=new byte[UserBufferLen];
			}

			retPkEm=9;
			// Byte 0 is sent as the single request parameter and is then overwritten by the reply.
			UserBuffer[0]=0x5;
			readSize=myInterface.ZEMBPRO_READDATA2(ref retPkEm, UserBuffer, UserBufferLen, 1, BlockSize * 8 * 8, WaitTimeFor1KData);
			if (retPkEm==2000 && readSize>0)
			{
				UserSize=BitConverter.ToInt32(UserBuffer,0);
				cUserBuffer=4;
				m_LastError=1 ;
				return true;
			}
			// An empty user list counts as a successful read with UserSize 0 and m_LastError 0.
			// Later lookups then find no records.
			if (retPkEm==2001 && readSize==0)
			{
				UserSize=0;
				m_LastError=0;
				return true;
			}

			// The fallback retries with command 7, normal block size and a 1000 ms wait.
			retPkEm=7;
			readSize=myInterface.ZEMBPRO_READDATA2(ref retPkEm, UserBuffer, UserBufferLen, 1, BlockSize, 1000);
			if (readSize>0)
			{
				// The records come without the 4-byte size the lookups skip, so they move behind it.
				Array.Copy(UserBuffer, 0, UserBuffer, 4, readSize);
				UserSize=readSize;
				cUserBuffer=4;
				m_LastError=1 ;
				return true;
			}
			else 
			{
				if (readSize==0)
				{
					m_LastError=0;
					return false;
				}
				else
				{
					m_LastError=-2;
					return false;
				}
			}
		}

		//'******************************
		public bool GetAllUserID(int dwMachineNumber, 	ref int dwEnrollNumber, 
									ref int dwEMachineNumber, 
		                        	ref int dwBackupNumber, 
									ref int dwMachinePrivilege, 
		                         	ref int dwEnable)
		{
			int tmppriv = 0, pin = 0, tmppin2 = 0, tmpgroup = 0;
			int tmpenable = 0;
			int[] TZs = new int[5];
			byte[] name=new byte[8];
			byte[] password=new byte[5];
			byte[] card=new byte[10] ;
			if ((Z_GetUserInfo(ref pin, name, ref tmppriv, ref tmpenable, password, card, ref tmppin2, ref tmpgroup, TZs))==false)
					return false;

			dwEMachineNumber=dwMachineNumber;
			// With PIN widths above five digits, a nonzero PIN2 is reported as the enroll number
			// instead of PIN.
			if (m_PINWidth>5)
			{
				if (tmppin2 != 0)
					pin = tmppin2;
			}
			
			dwEnrollNumber=pin;
			dwBackupNumber=0;

			dwMachinePrivilege=tmppriv;
			dwEnable=tmpenable;
			m_LastEnrollNumber=pin;

			// Only the first four card bytes are kept in m_CardNumber for later card queries.
			Array.Copy (card,0,m_CardNumber,0, 4);
			m_ValueSet=false ;
			
			return true;
		}

		public int Z_QueryUserInfo(int PIN, byte[] Name, ref int Privillege, ref int Valid, byte[] Password, byte[] Card, ref int PIN2, 
		                           ref int Group, int[] TZs)
		{
			bool ret;

			if (Connected == false)
			{
				m_LastError = -1;
				return 0;
			}

			// The list is loaded on demand. The int result 1 or 0 stands in for true or false.
			if (UserSize==0||UserBuffer==null)
			{
					ret=Z_ReadUserInfo ();
					if (ret==false)
							return 0;
			}

			 TUser tUser;
			// A PIN of 0 means the lookup is by PIN2, which GetUserInfo uses for wide PINs.
			if (PIN==0)	//Special treatment
				tUser=SearchPIN2(UserBuffer, UserSize,  PIN2);

			else
				tUser=SearchUID(UserBuffer, UserSize, PIN);
				
            if (tUser == null)
                return 0;

			Array.Copy (tUser.Name, Name, 8);
			
			// Bits 1 to 3 of the raw privilege are mapped to levels, so 7 gives 3, 5 gives 4, 3
			// gives 2, 1 gives 1 and 0 gives 0. A raw 16 also gives 4, and other values leave
			// Privillege unchanged. For example, raw 0x0F gives level 3 and, since bit 0 is set,
			// Valid 0.
			if (((int) tUser.Privillege>>1)==7)
				Privillege = 3;
			
			if ((int) (tUser.Privillege>>1)==5 ||(int) tUser.Privillege==16)
				Privillege =4;
			
			if ((int) tUser.Privillege>>1==3)
				Privillege = 2;

			if ((int) tUser.Privillege>>1==1)
				Privillege = 1;
			
			if ((int) tUser.Privillege>>1==0)
				Privillege =0;
		 
			if ((tUser.Privillege & 1) !=0)
				Valid = 0 ;
			else
				Valid =1 ;

			Array.Copy (tUser.Password, Password,tUser.Password.Length );
			Array.Copy (tUser.Card,  Card, tUser.Card.Length);
			PIN2=(int) tUser.PIN2 ;
			// Only the low four bits of the group are kept.
			Group= tUser.Group & 0xf ;
			if (TZs != null)
				GetUserTZValue(tUser,TZs) ;
			return 1;
		}		

		//public functions: GetUserInfo
		//Used to obtain the specified user information
		public bool GetUserInfo(int dwMachineNumber, 	int dwEnrollNumber, 
		                        	ref string Name, 
		                        	ref string Password, 
		                        	ref int Privilege, 
		                        	ref bool Enabled)
		{
			int Privillege = 0, Enabled1 = 0;
			byte[] cName = new byte[20];
			byte[] cPassword = new byte[20];
			if (m_PINWidth > 5)
			{
				// For wide PINs the number is looked up as PIN2 by passing PIN 0.
				m_PIN2 = dwEnrollNumber;
				dwEnrollNumber = 0;
			}

			m_ValueSet = false;
			// The 1 or 0 from the query becomes m_LastError, so a user that is not found leaves 0.
			m_LastError = Z_QueryUserInfo(dwEnrollNumber, cName, ref Privillege, ref Enabled1, cPassword, m_CardNumber,
								ref m_PIN2, ref m_Group, m_TZs);

			if (1 != m_LastError) return false;

			// The name is cut at the first NUL. The password is decoded whole.
			Name = Encoding.Default.GetString(cName);
			if(Name.IndexOf('\0')!=-1)
			{
                Name = Name.Remove(Name.IndexOf('\0'));
			}
			Password = Encoding.Default.GetString(cPassword);
			Privilege = Privillege;
			Enabled = ((Enabled1 == 1));
			return true;
		}

		public bool Z_GetUserInfo(ref int PIN, byte[] Name, ref int Privillege, ref int Valid, 
		                          byte[] Password, byte[] Card, ref int PIN2, ref int Group, int[] TZs)
		{
			int localBuffer;
			bool ret;
			if (Connected == false)
			{
				m_LastError = -1;
				return false;
			}
                // The list is read on demand. A failed read is reported as -2, and a successful
                // read that yields no records is caught next and reported as 0.
                if (UserSize==0||UserBuffer==null)
                {
					ret=ReadAllUserID(1);
					if(ret==false)
					{
						m_LastError=-2;
						return false;
					}
                }

			if ((UserSize==0||UserBuffer==null))
			{
				m_LastError=0;
				return false;
			}
			// Each call takes the record at the cursor and advances it by the marshalled TUser
			// size. Repeated calls therefore enumerate users until the cursor reaches UserSize.
			if ((cUserBuffer<UserSize))
			{
					TUser tUser = new TUser();
                	localBuffer=cUserBuffer;

					tUser=(TUser)RawDeserialize(UserBuffer,localBuffer,typeof(TUser));
					cUserBuffer+=Marshal.SizeOf (tUser);

					PIN=tUser.PIN;
					Array.Copy (tUser.Name,Name, tUser.Name.Length);
					
					// This mapping matches Z_QueryUserInfo except that raw 16 is not mapped to 4.
					if (((int) tUser.Privillege>>1)==7)
						Privillege = 3;
					
					if ((int) tUser.Privillege>>1==5)
						Privillege = 4;
					
					if ((int) tUser.Privillege>>1==3)
						Privillege = 2;
					
					if ((int) tUser.Privillege>>1==1)
						Privillege = 1;
					
					if ((int) tUser.Privillege>>1==0)
						Privillege = 0;
					
					if ((tUser.Privillege  & 1)!=0)
					Valid  = 0;
					else
						Valid  = 1;
					
					Array.Copy (tUser.Password, Password, 5);
					Array.Copy(tUser.Card, Card, tUser.Card.Length);
					PIN2=(int) tUser.PIN2 ;
					Group=tUser.Group & 0xf ;
					GetUserTZValue(tUser,TZs);
					m_LastError=1;
					return true;
            }

			m_LastError=0;
			return false;
		}

		public bool GetUserInfoEx(int dwMachineNumber, int dwEnrollNumber, 
		                          ref int VerifyStyle, ref byte Reserved)
		{
			// Depending on the PIN width, the number is passed either as PIN or as PIN2, with the
			// other set to 0.
			return Z_GetUserInfoEx((m_PINWidth > 5 ? 0 : dwEnrollNumber), (m_PINWidth > 5 ? dwEnrollNumber : 0), ref VerifyStyle, ref Reserved);
		}

		public bool Z_GetUserInfoEx(int PIN, int PIN2, ref int VerifyStyle, ref byte Reserved)
		{

			int retPIN, lPin;
			ushort retPkEm;

			if (Connected == false)
			{
				m_LastError = -1;
				return false;
			}

			TExtUser ExtUser = new TExtUser();
			byte[] sendData = new byte[Marshal.SizeOf(ExtUser) + 2];

			byte[] pinText = new byte[30];
			retPkEm = 80;

			if (Is_TFTMachine != 0)
			{
				// TFT devices resolve the PIN from its decimal text through SSR_GetPIN1, where -1
				// means not found.
				lPin = (PIN > 0 ? PIN : PIN2);
				Array.Copy(Encoding.Default.GetBytes(lPin.ToString()), 0, pinText, 0, lPin.ToString().Length);
				retPIN = SSR_GetPIN1(pinText);
				if (retPIN == -1)
				{
					m_LastError = 0;
					return false;
				}
			}
			else
			{
				if (PIN != 0)
				{
					retPIN=PIN ;
				}
				else
				{
					// Other devices map PIN2 to PIN from the user records, where 0 means not
					// found.
					retPIN = Z_QueryUserByPIN2(PIN2); //retPIN is PIN
					if (retPIN == 0)
					{
						m_LastError = 0;
						return false;
					}
				}
			}

			Array.Copy(BitConverter.GetBytes(retPIN), 0, sendData, 0, 4);
			// The PIN is sent in the first four bytes, and the reply overwrites sendData and is
			// read as a TExtUser. Only VerifyStyle is returned, and Reserved is not written.
			myInterface.SendCmd(ref retPkEm, sendData, Marshal.SizeOf(ExtUser) + 0x2 + 2, 2, WaitTimeForACommand);
			if (retPkEm == 2000)
			{
				ExtUser = (TExtUser)RawDeserialize(sendData, 0, typeof(TExtUser));
				VerifyStyle = ExtUser.VerifyStyle;
				m_LastError = 1;
				return true;
			}
			else
			{
				m_LastError = -2;
				return false;
			}
		}

		//function: read the machine IP address
		public bool GetIPAddress(int dwMachineNumber, ref string IPAddress)
		{
			ushort retGetIPAddress = 11;
			byte[] bytKey = new byte[100];
			byte[] bytes = Encoding.Default.GetBytes("IPAddress");

			if (!this.Connected)
			{
				this.m_LastError = -1;
				return false;
			}
			Array.Copy(bytes, 0, bytKey, 0, "IPAddress".Length);
			// Unlike ReadOption, only the nine key bytes are sent, with no extra zero byte.
			myInterface.SendCmd(ref retGetIPAddress, bytKey, 100, "IPAddress".Length, WaitTimeForACommand);
			if (retGetIPAddress == 2000)
			{
				// The value follows "IPAddress=" and is padded with zeros, which are dropped.
				IPAddress = Encoding.Default.GetString(bytKey, 10,20).Replace("\0", "");
				m_LastError = 1;
				return true;
			}
			m_LastError = -2;
			return false;
		}

		public bool ReadGeneralLogData(int dwMachineNumber)
		{
			// The general log is the attendance log that ReadLog loads.
			return ReadLog(0);
		}
	} // end class


} // end namespace
