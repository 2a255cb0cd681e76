/*
 * Connection side of the terminal client. Connect_Net and Connect_Net_Tcp create a Commpro or
 * commproTcp transport, while Connect_Com gets a commproCom through ConnectDevice and
 * Z_Connect_COM. Each is given readcallback. After a successful Init, each connect method sets
 * Connected and reads the PIN width, extended-format flag, device ID and work-code option from the
 * device. It then fetches the firmware version into version. readcallback splits incoming device
 * events by code and raises the attached handlers with decoded fields. Disconnect sends a closing
 * command and closes the transport, and the private helpers decode time zones, convert thresholds,
 * unpack compact attendance logs and read a firmware file.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.IO.Ports;
namespace TalleVik 
{
    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// Unpacks up to three time-zone numbers from a user into tzs and returns how many leading
        /// ones are non-zero. With no zones and none of bits 4-7 of Group set, tzs[0] becomes -1
        /// and -1 is returned. tzs must hold four entries, since tzs[3] is written when all three
        /// are set. The loop body always returns on its first pass.
        /// </summary>
        private int GetUserTZValue(TUser user, int[] tzs)
        {
	       while(true)
	       {   
		       if((user.TimeZones == 0)&&((user.Group & 0xf0) == 0))
		       {
			       tzs[0] = -1;
			       return -1;
		       }

		       // TimeZones holds two 6-bit fields in bits 0-5 and 6-11. The third field is bits 12
		       // and up plus 16 times bits 4-5 of Group. Example: TimeZones 194 (2 + 3*64) with
		       // Group 0 gives tzs 2, 3, 0 and a return of 2.
		       tzs[0] = user.TimeZones & ((1<<6) - 1);

		       tzs[1] = (user.TimeZones>>6) & ((1<<6) - 1);

		       tzs[2] = (user.TimeZones>>12) + 16 * ((((byte)(user.Group >> 4)) & 3));

		       if(tzs[0] == 0) 
			       return 0;

		       if(tzs[1] == 0) 
			       return 1;

		       if(tzs[2] == 0) 
			       return 2;
		       
		       if(tzs[2] != 0) 
			       tzs[3] = 0;
		       
		       return 3;
	       }
        }
        /// <summary>
        /// An exception from Init is reported as m_LastError -2. A non-zero Init result is kept as
        /// m_LastError and the transport is closed.
        /// </summary>
        public bool Connect_Net(string strIPAddress, int Port)
        {
	        int iret = 0;
	        string szValue = "";

	        myInterface = new Commpro();
	        try
	        {
		        iret = myInterface.Init(strIPAddress, Port, this.readcallback, m_CommKey, ConnTimeOutMS);
	        }
	        catch
	        {
		        m_LastError = -2;
		        return false;
	        }

	        m_LastError = iret;

	        if(iret != 0)
	        {
		        myInterface.Close();
		        Connected = false;
		        return false;
	        }
	        else
	        {
		        // Network links use 0x4000-byte blocks; the serial path uses 0x1000.
		        BlockSize = 0x4000;
		        try
		        {
			        WaitTimeForACommand = 8000;
			        // Connected becomes true before the device options are read. If any of those
			        // reads throws, the transport is closed and false is returned.
			        Connected = true;
			        m_PINWidth = getIntOption(CFG_users_IDWIDTH,5);
			        m_ExtendFmt = 1 == getIntOption(CFG_att_ExtendFormat,0);
			        MachineNumber = getIntOption(CFG_DeviceID,1);
			        m_SupportWorkCode = getIntOption(CFG_userworkcode, 0);

			        // Only Connect_Net reads CFG_FPVersion. A value containing "10" sets
			        // Is_TFTMachine and NewSmsFormat to 1, and readcallback uses Is_TFTMachine to
			        // pick how attendance events are decoded.
			        szValue = ReadOption(CFG_FPVersion);
			        if(szValue.Contains("10"))
			        {
				        Is_TFTMachine = 1;
				        NewSmsFormat = 1;
			        }
			        else
			        {
				        Is_TFTMachine = 0;
				        NewSmsFormat = 0;
			        }

			        // Fills the version field; a network link then allows 10000 ms per 1 KB of
			        // data.
			        GetFirmwareVersion(1, ref version);
			        WaitTimeFor1KData = 10000;
			        return true;
		        }
		        catch(Exception)
		        {
			        myInterface.Close();
			        return false;
		        }
	        }
        }
        
        /// <summary>
        /// Same sequence as Connect_Net over commproTcp. It does not read CFG_FPVersion, so
        /// Is_TFTMachine and NewSmsFormat keep the values they already had. An exception during
        /// setup is printed to the console.
        /// </summary>
        public bool Connect_Net_Tcp(string strIPAddress, int Port)
        {
	        int iret = 0;

	        myInterface = new commproTcp();
	        try
	        {
		        iret = myInterface.Init(strIPAddress, Port, this.readcallback, m_CommKey,ConnTimeOutMS);
	        }
	        catch
	        {
		        m_LastError = -2;
		        return false;
	        }
	        m_LastError = iret;

	        if(iret != 0)
	        {
		        myInterface.Close();
		        Connected = false;
		        return false;
	        }
	        else
	        {
		        BlockSize = 0x4000;
		        try
		        {
			        WaitTimeForACommand = 8000;
			        Connected = true;
			        m_PINWidth = getIntOption(CFG_users_IDWIDTH,5);
			        m_ExtendFmt = 1 == getIntOption(CFG_att_ExtendFormat,0);
			        MachineNumber = getIntOption(CFG_DeviceID,1);
			        m_SupportWorkCode = getIntOption(CFG_userworkcode, 0);

			        GetFirmwareVersion(1, ref version);
			        WaitTimeFor1KData = 10000;
			        
			        return true;
		        }
		        catch(Exception e)
		        {
			        myInterface.Close();
			        Console.WriteLine("Exception on CZKEM=="+e.ToString());
			        return false;
		        }
	        }
	        
        }

        /// <summary>
        /// connect to the device with COM port
        /// </summary>
        /// <param name="ComPort">Com port number</param>
        /// <param name="MachineNumber">machine number of the device</param>
        /// <param name="BaudRate">baud rate of the COM port</param>
        /// <returns>bool</returns>
        public bool Connect_Com(string ComPort, int MachineNumber, int BaudRate)
        {
            // m_com is set to 0 first, so ConnectDevice never takes its early already-connected
            // return from here and always opens a new commproCom.
            m_com = 0;
            BlockSize = 0x1000;
            if (ConnectDevice(ComPort, MachineNumber, BaudRate))
            {
                try
                {
                    WaitTimeForACommand = 8000;
                    Connected = true;

                    m_PINWidth = getIntOption(CFG_users_IDWIDTH, 5);
                    m_ExtendFmt = 1 == getIntOption(CFG_att_ExtendFormat, 0);
                    this.MachineNumber = getIntOption(CFG_DeviceID, 1);
                    m_SupportWorkCode = getIntOption(CFG_userworkcode, 0);
                    
                    GetFirmwareVersion(1, ref version);
                    
                    // Serial links allow 80000 ms per 1 KB of data. Together with the 8000 ms
                    // command wait above, this replaces the baud-based values from Z_Connect_COM.
                    WaitTimeFor1KData = 80000;
                    return true;
                }
                catch (Exception e)
                {
                    myInterface.Close();
                    Console.WriteLine("Exception on CZKEM==" + e.ToString());
                    return false;
                }
            }
            else
            {
                // Closes the commproCom that ConnectDevice created, which exists even when the
                // machine number was rejected.
                myInterface.Close();
                return false;
            }
        }
        /// <summary>
        /// Drops an existing connection with Disconnect before creating a fresh commproCom. Machine
        /// number 0 is treated as 1, and anything above 255 fails with m_LastError 4. The while
        /// loop body runs once.
        /// </summary>
        public bool ConnectDevice(string comport, int dwMachineNumber, int BaudRate)
        {
            if (m_com != 0 && Connected)
            {
                m_LastError = 1;
                return true;
            }
            if (Connected)
            {
                Disconnect();
            }
            myInterface = new commproCom();
            if (dwMachineNumber == 0)
            {
                dwMachineNumber = 1;
            }
            if (dwMachineNumber > 255)
            {
                m_LastError = 4;
                return false;
            }
            if (m_com != 0 && Connected && m_MachineNumber == dwMachineNumber && BaudRate == m_BaudRate)
            {
                m_LastError = 1;
                return true;
            }
            while (true)
            {
                // The requested machine number and baud rate are stored before the attempt, so
                // they stay recorded even when Z_Connect_COM fails.
                m_MachineNumber = dwMachineNumber;
                m_BaudRate = BaudRate;
                bool ibRet = Z_Connect_COM(comport, dwMachineNumber, BaudRate, m_CommKey);
                if (!ibRet)
                {
                    return false;
                }
                m_NeedRefresh = false;
                m_LastError = 1;
                return true;
            }
        }

        /// <summary>
        /// connect to device with Com port
        /// </summary>
        /// <returns>bool</returns>
        private bool Z_Connect_COM(string strCOMPort, int iPN, int BaudRate, int CommKey)
        {
            int iret;
            iret = 0;
            BlockSize = 0x1000;
            // Wait times scale inversely with the baud rate. At 115200 baud the command wait is
            // 1000 * 8 = 8000 ms and the 1 KB wait 16000 ms; at 9600 baud they are 96000 and
            // 192000. A BaudRate of 0 skips Init, leaves iret at 0 and returns true.
            if(BaudRate != 0)
            {
                iret = myInterface.Init(strCOMPort, BaudRate, this.readcallback, CommKey,ConnTimeOutMS);
                WaitTimeForACommand = (115200000 / BaudRate) * 8;
                WaitTimeFor1KData = (115200000 / BaudRate) * 16;
            }
            if (iret == 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Sends command 1001 with no payload before closing the transport. When not connected, it
        /// only sets m_LastError to -1.
        /// </summary>
        public bool Disconnect()
        {
            ushort cmmd;
            cmmd = 1001;
            
            if(Connected == true)
            {
                myInterface.SendCmd(ref cmmd, null, 0, 0, WaitTimeForACommand);//send disconnect request to device
                
                myInterface.Close();
                Connected = false;
                return true;
            }
            else
            {
                m_LastError = -1;
                return false;
            }
        }
        
        /// <summary>
        /// Maps a value piecewise: negatives give 0, 0-9 give three times the value, 10-50 give the
        /// value plus 20, and anything above 50 gives 70. For example 5 gives 15 and 35 gives 55.
        /// </summary>
        private int CalcThreshold(int i)
        {
	        if(i < 10)
	        {
		        if(i >= 0)
			        return 3 * i;
		        else
			        return 0;
	        }
	        else
	        {
		        if(i <= 50)
			        return 20 + i;
		        else
			        return 70;
	        }
        }
        
        /// <summary>
        /// Undoes CalcThreshold: 30 to 70 lose 20, above 70 become 50, 0 to 29 are divided by three
        /// with truncation, and negatives give 0. So 15 gives 5, 55 gives 35 and 29 gives 9.
        /// </summary>
        private int CalcNewThreshold(int i)
        {
	        if(i >= 30)
	        {
		        if(i > 70)
			        return 50;
		        else
			        return i - 20;
	        }
	        else
	        {
		        if(i >= 0)
			        return i / 3;
		        else
			        return 0;
	        }
        }

        /// <summary>
        /// Decodes one attendance record at index and returns its size in bytes, 4 or 8, so a
        /// caller can step through a packed buffer. Bytes 0-1 are the PIN. Byte 2 holds the status
        /// in bits 5-7, the verify value in bits 3-4 and a short-form flag in bit 2.
        /// </summary>
        private int UnpackAttLog(byte[] b, int index, TAttLog alog)
        {   
	        alog.PIN = BitConverter.ToUInt16(b,index);
	        alog.status = (byte)(b[index+2]>>5 & 7);
	        alog.verified = (byte)(b[index+2]>>3 & 3);
	        // Short form: the time is byte 3 plus the two low bits of byte 2 as bits 8-9. Example:
	        // byte 2 = 0x45 gives status 2, verified 0, and with byte 3 = 10 a time of 266.
	        // Otherwise the time is the 32-bit value at index+4, or 0 when the buffer ends first.
	        if((b[index+2] & 4) != 0) 
	        {
		        alog.time_second = (UInt32)(b[index+3] +((b[index+2]&3)<<8));
		        return 4;
	        }

	        if(b.Length < index + 8) 
		        alog.time_second = 0;
	        else 
		        alog.time_second = (uint)BitConverter.ToInt32(b, index+4);
	        
	        return 8;
        }


        /// <summary>
        /// The transport calls this with an event code in Value and a packet whose payload follows
        /// an 8-byte header; pSize bytes of it are copied into data. A packet that is null, has a
        /// negative size or is shorter than 8 + pSize is ignored. Each case checks that its handler
        /// is attached and data is long enough before raising it. Unknown codes are dropped, and 0
        /// is always returned.
        /// </summary>
        private int readcallback(int Value, int pSize, byte[] pResult)
        {
            int workCode = 0;
            byte[] data;
            if (pResult == null || pSize < 0 || pResult.Length < 8 + pSize)
                return 0;
            data = new byte[pSize];
            Array.Copy(pResult, 8, data, 0, pSize);
	        switch(Value)
	        {
		        case 1:
			        // With 5-digit PINs, the PIN is 16 bits at offset 0. Both events get byte 3's
			        // high and low nibbles and byte 2. The Ex event uses the host's current time,
			        // while the plain event takes year-2000, month, day, hour, minute and second
			        // from bytes 4 to 9.
			        if (m_PINWidth == 5)
			        {
				        if (m_SupportWorkCode > 0 && data.Length >= 14)
					        workCode = BitConverter.ToInt32(data, 10);
				        else
					        workCode = 0;

				        if (onAttTransactionEx != null && data.Length >= 4)
				        {
					        onAttTransactionEx(this, BitConverter.ToUInt16(data, 0), data[3] >> 4, data[3] & 15, data[2],
						        DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day,
						        DateTime.Now.Hour, DateTime.Now.Minute, DateTime.Now.Second, workCode);
				        }
				        if (onAttTransaction != null && data.Length >= 10)
				        {
					        onAttTransaction(this, BitConverter.ToUInt16(data, 0), data[3] >> 4, data[3] & 15, data[2],
						        data[4] + 2000, data[5], data[6], data[7], data[8], data[9]);
				        }
			        }
			        else
			        {
				        // Wider PINs take the work code from offset 32. The non-TFT layout reads a
				        // 32-bit PIN, with byte 4 and byte 5's nibbles in place of bytes 2 and 3.
				        if (m_SupportWorkCode > 0 && data.Length >= 36)
					        workCode = BitConverter.ToInt32(data, 32);
				        else
					        workCode = 0;

				        if (onAttTransactionEx != null && data.Length >= (Is_TFTMachine == 1 ? 36 : 6))
				        {
					        Encoding ascii = Encoding.ASCII;
					        string userPin = "";
					        // TFT devices send the PIN as up to 36 ASCII characters cut at the
					        // first NUL, and text that does not parse gives 0. Byte 25 above 127
					        // sets the second argument to 1, and bytes 26-31 give the time.
					        if (Is_TFTMachine == 1)
					        {
						        userPin = ascii.GetString(data, 0, 36);
						        if (userPin.IndexOf("\0") != -1)
							        userPin = userPin.Remove(userPin.IndexOf("\0"));
					        }
					        if (Is_TFTMachine == 1)
					        {
						        int verified = 0;
						        if (data[25] < 0 || data[25] > 127)
							        verified = 1;
						        uint pin;
						        uint.TryParse(userPin, out pin);
						        onAttTransactionEx(this, pin, verified, data[25], data[24], data[26] + 2000,
							        data[27], data[28], data[29], data[30], data[31], workCode);
					        }
					        else
					        {
						        onAttTransactionEx(this, BitConverter.ToUInt32(data, 0), data[5] >> 4, data[5] & 15, data[4],
							        DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day,
							        DateTime.Now.Hour, DateTime.Now.Minute, DateTime.Now.Second, workCode);
					        }
				        }
				        if (onAttTransaction != null && data.Length >= 12)
				        {
					        onAttTransaction(this, BitConverter.ToUInt32(data, 0), data[5] >> 4, data[5] & 15, data[4],
						        data[6] + 2000, data[7], data[8], data[9], data[10], data[11]);
				        }
				        // A payload of 69 bytes or more also carries job-costing text fields at
				        // offsets 44 (8 chars), 52 (12) and 64 (5). Each is cut at its first NUL,
				        // and an empty field is read as 0; other non-numeric text throws from
				        // long.Parse or int.Parse. Byte 25 below 10 or above 70 sets jobVerified.
				        if (data.Length >= 69 && onJobCostingTransactionEx != null)
				        {
					        Encoding ascii = Encoding.ASCII;
					        uint jobPin = 0;
					        long msgMX = 0, msgLST = 0;
					        int jobWorkCode = 0, reserved = 0, anWorkCode = 0;

					        string text = ascii.GetString(data, 0, 36);
					        if (text.IndexOf("\0") != -1)
						        text = text.Remove(text.IndexOf("\0"));
					        if (text == "")
						        text = "0";
					        uint.TryParse(text, out jobPin);

					        reserved = BitConverter.ToInt32(data, 36);
					        anWorkCode = BitConverter.ToInt32(data, 40);

					        text = ascii.GetString(data, 44, 8);
					        if (text.IndexOf("\0") != -1)
						        text = text.Remove(text.IndexOf("\0"));
					        if (text == "")
						        text = "0";
					        msgMX = long.Parse(text);

					        text = ascii.GetString(data, 52, 12);
					        if (text.IndexOf("\0") != -1)
						        text = text.Remove(text.IndexOf("\0"));
					        if (text == "")
						        text = "0";
					        msgLST = long.Parse(text);

					        text = ascii.GetString(data, 64, 5);
					        if (text.IndexOf("\0") != -1)
						        text = text.Remove(text.IndexOf("\0"));
					        if (text == "")
						        text = "0";
					        jobWorkCode = int.Parse(text);

					        int jobVerified = 0;
					        if (data[25] < 10 || data[25] > 70)
						        jobVerified = 1;

					        onJobCostingTransactionEx(this, jobPin, jobVerified, data[25], data[24], data[26] + 2000, data[27], data[28],
						        data[29], data[30], data[31], msgMX.ToString(), msgLST.ToString(),
						        jobWorkCode, reserved, anWorkCode);
				        }
			        }
		        break;
		        case 2:
			        if (onFinger != null)
			        {
				        onFinger(this);
			        }
		        break;
		        case 4:
			        if (onNewUser != null && data.Length >= 16)
			        {    
                        // The backup number is byte 2, the machine number bytes 3-7 and the enroll
                        // number bytes 8-15. Each goes into its own zero-padded array, and the PIN
                        // is read as 16 or 32 bits depending on m_PINWidth.
                        byte[] eMachineNumber = new byte[10]; 
				        byte[] eEnrollNumber = new byte[9];
				        byte[] eBackupNumber = new byte[1];
				        
				        Array.Copy(data, 2, eBackupNumber, 0, 1);
				        Array.Copy(data, 3, eMachineNumber, 0, 5);
                        Array.Copy(data, 8, eEnrollNumber, 0, 8); 
				        if (m_PINWidth == 5)
					    {
					        onNewUser(this, BitConverter.ToUInt16(data, 0),
                              eEnrollNumber,
						      eMachineNumber,
						      eBackupNumber);
					    }
					    else
					    {
						    onNewUser(this, BitConverter.ToUInt32(data, 0),
                              eEnrollNumber,
						      eMachineNumber,
						      eBackupNumber);
					    }
			        }
		        break;
		        case 8:
			        if (onEnrollFinger != null)
			        {
				        
				        byte[] eTmpData = new byte[1024];
				        int tmpLength = 0;
				        // With PIN widths up to 5, a 2-byte payload raises nothing. Otherwise the
				        // length is the 16-bit value at offset 2 and the PIN the 16-bit value at
				        // offset 4; wider PINs take the length from offset 4.
				        if (m_PINWidth <= 5)
				        {
					        if (pSize != 2 && data.Length >= 7)
					        {
						        tmpLength = BitConverter.ToInt16(data, 2);
						        Array.Copy(BitConverter.GetBytes(tmpLength), 0, eTmpData, 0, Math.Min(tmpLength.ToString().Length, sizeof(int)));
						        onEnrollFinger(this, BitConverter.ToUInt16(data, 4),
							        data[6], 
							        BitConverter.ToUInt16(data, 0),
							        tmpLength,
							        eTmpData);
					        }
				        }
				        else if (data.Length >= 8)
				        {
					        tmpLength = BitConverter.ToInt16(data, 4);
					        Array.Copy(BitConverter.GetBytes(tmpLength), 0, eTmpData, 0, Math.Min(tmpLength.ToString().Length, sizeof(int)));
					        // If reading the PIN at offset 8, or the handler itself, throws, the
					        // event is raised again with the 32-bit PIN from offset 4.
					        try
					        {
						        onEnrollFinger.Invoke(this, BitConverter.ToUInt32(data, 8),
							        data[6], 
							        BitConverter.ToUInt16(data, 0),
							        tmpLength,
							        eTmpData);
					        }
					        catch
					        {
						        onEnrollFinger.Invoke(this, BitConverter.ToUInt32(data, 4),
							        data[6],
							        BitConverter.ToUInt16(data, 0),
							        tmpLength,
							        eTmpData);
					        }
				        }
				        // Set after every enroll-finger event that had a handler; ConnectDevice
				        // clears it on a successful serial connect.
				        m_NeedRefresh = true;
			        }
		        break;
		        case 16: 
			        if (onKeyPress != null && data.Length >= 1)
			        {
				        onKeyPress(this, new _IZKEMEvents_OnKeyPressEvent(data[0]));
			        }
		        break;
		        case 128:
			        if (onVerify != null && data.Length >= 4)
			        {
				        int enrollNumber=0, fpVerifyResult=0;
				        enrollNumber = BitConverter.ToInt32(data, 0);				
				        // Only a positive enroll number is copied into fpVerifyResult, so zero or
				        // a negative number comes with a result of 0.
				        if (enrollNumber > 0)
					        fpVerifyResult = enrollNumber;						
			
				        onVerify(this, enrollNumber, fpVerifyResult);
			        }
		        break;
		        case 256:
			        if (onFingerFeature != null && data.Length >= 1)
			        {
				        onFingerFeature(this, new _IZKEMEvents_OnFingerFeatureEvent(data[0]));
			        }
		        break;
		        case 512:
			
			        // Door and alarm events are dropped unless both onDoor and onAlarm are
			        // attached. A 4-byte payload raises onDoor when byte 0 is 53, otherwise
			        // onAlarm. An 8-byte payload raises onDoor with the 32-bit value at offset 4
			        // when byte 0 is 54, otherwise onAlarm. A 12-byte payload raises onAlarm only
			        // when its first 16 bits are all ones.
			        if (onDoor != null && onAlarm != null)
			        {
				        if (pSize == 4)
				        {
                            if (data[0] == 55)
                            {
                                onAlarm(this, new _IZKEMEvents_OnAlarmEvent(data[0], 0u, 0));
                            }
                            else if (data[0] == 53) {
                                onDoor(this, new _IZKEMEvents_OnDoorEvent(data[0]));
                            }
                            else {
                                onAlarm(this, new _IZKEMEvents_OnAlarmEvent(data[0], 0u, 0));
                            }
				        }
				        else if (pSize == 8)
				        {
					        if (data[0] == 54) {
						        onDoor(this, new _IZKEMEvents_OnDoorEvent(BitConverter.ToInt32(data, 4)));
					        }
					        else {
						        onAlarm(this, new _IZKEMEvents_OnAlarmEvent(data[0], 0u, 0));
					        }
				        }
				        else if (pSize == 12)
				        {
					        if ((ushort)BitConverter.ToInt16(data, 0) == 65535)
                            {
						        onAlarm(this, new _IZKEMEvents_OnAlarmEvent(BitConverter.ToInt16(data, 8), BitConverter.ToUInt32(data, 4) >> 16, BitConverter.ToInt32(data,8)));
					        }
				        }
			        }
			
		        break;
		        case 600:
			        if (onIsInvalidUser != null && data.Length >= 2)
			        {
				        // eRestData is pSize bytes long, but only the pSize - 2 bytes after the
				        // PIN are copied, so its last two bytes stay zero.
				        byte[] eRestData = new byte[pSize];
				        Array.Copy(data, 2, eRestData, 0, pSize - 2);
				        onIsInvalidUser(this, BitConverter.ToUInt16(data, 0), eRestData);
			        }
		        break;
		        case 1024:
			        if (data.Length < 4)
				        break;
			        // The card bytes go into ENVENT_CardNumver and HIDEvent becomes 1 even when no
			        // onHIDNum handler is attached.
			        Array.Copy(data, ENVENT_CardNumver, 4);
			        HIDEvent = 1;
			        if (onHIDNum != null)
			        {
				        onHIDNum(this, new _IZKEMEvents_OnHIDNumEvent(BitConverter.ToUInt32(data, 0)));
			        }
		        break;
		        case 2048: 
                    // PIN widths above 5 read a 32-bit PIN at offset 4 and need 8 bytes; narrower
                    // widths read 16 bits there and need 6.
                    if (onWriteCard != null && data.Length >= (m_PINWidth > 5 ? 8 : 6))
                    {
                        if (m_PINWidth > 5)
                        {
                            onWriteCard(this, new _IZKEMEvents_OnWriteCardEvent(BitConverter.ToUInt32(data, 4),
                                                  BitConverter.ToUInt16(data, 0),
                                                  BitConverter.ToUInt16(data, 2)));
                        }
                        else
                        {
                            onWriteCard(this, new _IZKEMEvents_OnWriteCardEvent(BitConverter.ToUInt16(data, 4),
                                                  BitConverter.ToUInt16(data, 0),
                                                  BitConverter.ToUInt16(data, 2)));
                        }
                    }
		        break;
		        case 4096:
			        if (onEmptyCard != null && data.Length >= 2)
			        {
				        onEmptyCard(this, new _IZKEMEvents_OnEmptyCardEvent(BitConverter.ToUInt16(data, 0)));
			        }
		        break;
		        case 8192: 
			        if (onDeleteTemplate != null && data.Length >= 5)
			        {
				        onDeleteTemplate(this, BitConverter.ToUInt32(data, 0), data[4]);
			        }
		        break;
		        case 16384:
			        if (onEnterMenu != null && data.Length >= 9)
			        {
				        char[] szSign = new char[9];
				        Array.Copy(data, 0, szSign, 0, 9);
				        onEnterMenu(this, new string(szSign));
			        }
		        break;
		        case 32768:
			        if (onEventNum != null && data.Length >= 4)
			        {
				        onEventNum(this, BitConverter.ToInt32(data, 0));
			        }
		        break;
	            default:
		        break;
	        }
	        return 0;
        }
        /// <summary>
        /// Always returns true. The code is whatever the last call that set m_LastError left, such
        /// as an Init result, -1 for not connected, or -2 for a failed reply.
        /// </summary>
        public bool GetLastError(ref int dwErrorCode)
        {
            dwErrorCode = m_LastError;
            return true;
        }

        /// <summary>
        /// Reads the whole file into a new array and sets dwBufSize to its length; a missing file
        /// throws from the FileStream constructor.
        /// </summary>
        private byte[] LoadFirmware(string szFileName, byte[] pBuf, ref int dwBufSize)
        {
	    FileStream pFile;
	    byte[] pbuf;
	    
		pFile = new FileStream(szFileName, FileMode.Open);
		dwBufSize = (int)pFile.Length;
		pbuf = new byte[dwBufSize];
		pFile.Read(pbuf, 0, (int)pFile.Length);
		pFile.Close();
		return pbuf;
        }
    }
}
