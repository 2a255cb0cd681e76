/*
 * Sends numbered commands to a device through myInterface.SendCmd and turns the replies into
 * results for public methods. Each Z_ helper checks Connected, sends a command code with a buffer
 * and timeout, then maps the reply code into m_LastError: 1 for reply 2000, -1 when not connected,
 * -2 for other replies. The public methods call these helpers, check the bool or m_LastError, and
 * only then copy values into ref parameters or turn byte buffers into strings. m_PINWidth decides
 * whether an enroll number is used as PIN or as PIN2, and templates move between bytes and text
 * through EncodeStr and DecodeStr.
 */
using System;
using System.Text;

namespace TalleVik
{
	public partial class CZKEUEMNetClass
	{
		/// <summary>
		/// Reads the device clock from a 4-byte reply, which is converted with BitConverter and
		/// DecodeTime and then split into fields; the ref outputs are left untouched on any
		/// failure.
		/// </summary>
		private bool Z_GetTime(ref int dwYear, ref int dwMonth, ref int dwDay, ref int dwHour, ref int dwMinute, ref int dwSecond)
		{
			ushort command = 201;
			byte[] buffer = new byte[4];
			DateTime dateTime = default(DateTime);
			if (!this.Connected)
			{
				this.m_LastError = -1;
				return false;
			}
			// SendCmd takes the command by ref and replaces it with the device's reply code, so
			// the checks below test the reply, not the request.
			this.myInterface.SendCmd(ref command, buffer, 4, 4, this.WaitTimeForACommand);
			if (command == 2000)
			{
				uint encodedTime = BitConverter.ToUInt32(buffer, 0);
				dateTime = DecodeTime(encodedTime, dateTime);
				dwHour = dateTime.Hour;
				dwDay = dateTime.Day;
				dwMinute = dateTime.Minute;
				dwMonth = dateTime.Month;
				dwSecond = dateTime.Second;
				dwYear = dateTime.Year;
				this.m_LastError = 1;
				return true;
			}
			this.m_LastError = -2;
			return false;
		}

		public bool GetDeviceTime(int dwMachineNumber, ref int dwYear, ref int dwMonth, ref int dwDay, ref int dwHour, ref int dwMinute, ref int dwSecond)
		{
			int year = 0;
			int month = 0;
			int day = 0;
			int hour = 0;
			int minute = 0;
			int second = 0;
			// Values go into locals first, so the caller's ref arguments keep their old values
			// when the query fails.
			if (!this.Z_GetTime(ref year, ref month, ref day, ref hour, ref minute, ref second))
			{
				return false;
			}
			dwYear = year;
			dwMonth = month;
			dwDay = day;
			dwHour = hour;
			dwMinute = minute;
			dwSecond = second;
			return true;
		}

		public bool GetUserTmpStr(int dwMachineNumber, int dwEnrollNumber, int dwFingerIndex, ref string TmpData, ref int TmpLength)
		{
			byte[] template = new byte[1024];
			char[] chars = new char[2048];
			TmpLength = 2048;
			// Success is judged from m_LastError rather than a return value; TmpLength goes in as
			// 2048 and its returned value is the byte count handed to EncodeStr.
			this.Z_GetUserTmp(dwEnrollNumber, dwFingerIndex, template, ref TmpLength);
			if (1 != this.m_LastError)
			{
				return false;
			}
			// EncodeStr fills chars and returns the character count, which cuts the string to the
			// encoded text.
			TmpLength = EncodeStr(chars, template, TmpLength);
			TmpData = new string(chars, 0, TmpLength);
			TmpData.Trim();
			return true;
		}

		public bool GetUserTmpExStr(int dwMachineNumber, string AUserID, int dwFingerIndex, ref int Flag, ref string TmpData, ref int TmpLength)
		{
			// TFT machines get buffers sized by TMP_BUF_LEN, and their user ID first passes
			// through a 24-byte zero-padded field.
			if (this.Is_TFTMachine == 1)
			{
				byte[] template = new byte[this.TMP_BUF_LEN];
				char[] chars = new char[this.TMP_BUF_LEN * 2];
				TmpLength = this.TMP_BUF_LEN;
				byte[] userId = new byte[24];
				// The copy length is the ID's character count, so the ID must fit in 24 bytes; for
				// "1234", four bytes are copied and twenty zeros follow.
				Array.Copy(Encoding.Default.GetBytes(AUserID), userId, AUserID.ToString().Length);
				// Stripping the NUL padding leaves "1234", which int.Parse turns into 1234; a
				// non-numeric ID makes int.Parse throw FormatException.
				string digits = Encoding.ASCII.GetString(userId, 0, 24).Replace("\0", "");
				this.Z_QueryUserTempEx(int.Parse(digits), dwFingerIndex, ref Flag, ref template, ref TmpLength);
				if (1 != this.m_LastError)
				{
					return false;
				}
				TmpLength = EncodeStr(chars, template, TmpLength);
				TmpData = new string(chars, 0, TmpLength);
				TmpData.Trim();
				return true;
			}
			else
			{
				byte[] template = new byte[2048];
				char[] chars = new char[2048];
				TmpLength = 2048;
				this.Z_QueryUserTempEx(int.Parse(AUserID), dwFingerIndex, ref Flag, ref template, ref TmpLength);
				if (1 != this.m_LastError)
				{
					return false;
				}
				TmpLength = EncodeStr(chars, template, TmpLength);
				TmpData = new string(chars, 0, TmpLength);
				TmpData.Trim();
				return true;
			}
		}

		public bool SetUserTmpStr(int dwMachineNumber, int dwEnrollNumber, int dwFingerIndex, string TmpData)
		{
			byte[] template = new byte[2048];
			// DecodeStr returns the decoded byte count; zero sets m_LastError to 4 and returns
			// without sending anything to the device.
			int length = DecodeStr(TmpData, template);
			if (length == 0)
			{
				this.m_LastError = 4;
				return false;
			}
			this.Z_SetUserTmp(dwEnrollNumber, dwFingerIndex, template, length);
			if (1 != this.m_LastError)
			{
				return false;
			}
			// m_NeedRefresh is set only after the device accepts the template.
			this.m_NeedRefresh = true;
			return true;
		}

		public bool Z_DeleteUserInfoEx(int PIN, int PIN2)
		{
			ushort command = 81;
			ushort pin = 0;
			byte[] buffer = new byte[2];
			int result = 0;
			if (!this.Connected)
			{
				this.m_LastError = -1;
				return false;
			}
			// A nonzero PIN is cast to 16 bits as is; for example, 70000 becomes 4464.
			if (PIN != 0)
			{
				pin = (ushort)PIN;
			}
			else
			{
				// With PIN zero, the user is found through PIN2, and a zero result means no match,
				// reported as m_LastError 0.
				pin = (ushort)this.Z_QueryUserByPIN2(PIN2);
				if (pin == 0)
				{
					this.m_LastError = 0;
					return false;
				}
			}
			Array.Copy(BitConverter.GetBytes(pin), buffer, 2);
			// Deleting gets 4000 more than the normal wait, and a 2001 reply with result 2 gives
			// 0, which is kept apart from the -2 of other failures.
			result = this.myInterface.SendCmd(ref command, buffer, 0, 2, 4000 + this.WaitTimeForACommand);
			if (command == 2001 && result == 2)
			{
				this.m_LastError = 0;
			}
			else if (command == 2000)
			{
				this.m_LastError = 1;
			}
			else
			{
				this.m_LastError = -2;
			}
			return this.m_LastError == 1;
		}

		public bool DeleteUserInfoEx(int dwMachineNumber, int dwEnrollNumber)
		{
			int pin = 0;
			int pin2 = 0;
			// With a PIN width up to 5 the number is the PIN itself; a wider width such as 9 sends
			// 123456789 as PIN2 with PIN 0, so Z_DeleteUserInfoEx looks it up.
			if (this.m_PINWidth <= 5)
			{
				pin = dwEnrollNumber;
			}
			else
			{
				pin = 0;
				pin2 = dwEnrollNumber;
			}
			this.Z_DeleteUserInfoEx(pin, pin2);
			return this.m_LastError == 1;
		}

		public bool Z_RefreshData()
		{
			ushort command = 1013;
			if (!this.Connected)
			{
				this.m_LastError = -1;
				return false;
			}
			// Refresh sends no payload and waits 1000 longer than normal.
			this.myInterface.SendCmd(ref command, null, 0, 0, 1000 + this.WaitTimeForACommand);
			if (command == 2000)
			{
				this.m_LastError = 1;
			}
			else
			{
				this.m_LastError = -2;
			}
			return this.m_LastError == 1;
		}

		public bool RefreshData(int dwMachineNumber)
		{
			this.Z_RefreshData();
			if (1 != this.m_LastError)
			{
				return false;
			}
			return true;
		}

		public bool GetGeneralExtLogData(int dwMachineNumber, ref int dwEnrollNumber, ref int dwVerifyMode, ref int dwInOutMode, ref int dwYear, ref int dwMonth, ref int dwDay, ref int dwHour, ref int dwMinute, ref int dwSecond, ref int dwWorkCode, ref int dwReserved)
		{
			int enrollNumber = 0;
			byte verifyMode = 0;
			byte inOutMode = 0;
			int year = 0;
			int month = 0;
			int day = 0;
			int hour = 0;
			int minute = 0;
			int second = 0;
			int workCode = 0;
			int reserved = 0;
			// Verify and in/out modes come back as bytes and are widened to int when copied out
			// below.
			this.Z_GetLog(ref enrollNumber, ref verifyMode, ref inOutMode, ref year, ref month, ref day, ref hour, ref minute, ref second, ref workCode, ref reserved);
			if (this.m_LastError != 1)
			{
				return false;
			}
			dwEnrollNumber = enrollNumber;
			dwVerifyMode = verifyMode;
			dwInOutMode = inOutMode;
			dwYear = year;
			dwMonth = month;
			dwDay = day;
			dwHour = hour;
			dwMinute = minute;
			dwSecond = second;
			dwWorkCode = workCode;
			dwReserved = reserved;
			return true;
		}

		public bool EnableUser(int dwMachineNumber, int dwEnrollNumber, int dwEMachineNumber, int dwBackupNumber, bool bFlag)
		{
			int pin = 0;
			int privilege = 0;
			int enabled = 0;
			int pin2 = 0;
			int group = 0;
			int[] timeZones = new int[5];
			byte[] password = new byte[10];
			byte[] name = new byte[10];
			byte[] card = new byte[10];
			// The same PIN/PIN2 choice as in DeleteUserInfoEx picks the key for the lookup.
			if (this.m_PINWidth > 5)
			{
				pin = 0;
				pin2 = dwEnrollNumber;
			}
			else
			{
				pin = dwEnrollNumber;
			}
			if (bFlag)
			{
				enabled = 1;
			}
			else
			{
				enabled = 0;
			}
			// The query's return value becomes m_LastError and overwrites the enabled value set
			// above; when it isn't 1, nothing is written back.
			this.m_LastError = this.Z_QueryUserInfo(pin, name, ref privilege, ref enabled, password, card, ref pin2, ref group, timeZones);
			if (this.m_LastError == 1)
			{
				// The flag is written only when it differs from the stored one.
				if ((enabled ^ (bFlag ? 1 : 0)) == 0)
				{
					this.m_LastError = 1;
				}
				else
				{
					// When the first stored password byte is 45, the whole password field is
					// zeroed before the record is written back.
					if (password[0] == 45)
					{
						Array.Clear(password, 0, password.Length);
					}
					// The record is written back with every other field as read, and only the
					// enabled flag changed.
					this.Z_SetUserInfo(pin, name, privilege, bFlag ? 1 : 0, password, card, pin2, group, timeZones);
				}
			}
			return this.m_LastError == 1;
		}

		private bool Z_GetFirmwareVersion(byte[] strVersion)
		{
			ushort command = 1100;
			if (!this.Connected)
			{
				this.m_LastError = -1;
				return false;
			}
			// The reply is written straight into the caller's buffer.
			this.myInterface.SendCmd(ref command, strVersion, 50, 0, this.WaitTimeForACommand);
			if (command != 2000)
			{
				this.m_LastError = -2;
				return false;
			}
			this.m_LastError = 1;
			return true;
		}

		public bool GetFirmwareVersion(int dwMachineNumber, ref string strVersion)
		{
			// The zero-filled 100-byte buffer lets the NUL padding after the version text be
			// stripped.
			byte[] buffer = new byte[100];
			if (!this.Z_GetFirmwareVersion(buffer))
			{
				return false;
			}
			strVersion = Encoding.Default.GetString(buffer);
			strVersion = strVersion.Replace("\0", "");
			return true;
		}

		private bool Z_GetSerialNumber(byte[] SerialNumber)
		{
			ushort command = 11;
			byte[] buffer = new byte[100];
			if (!this.Connected)
			{
				this.m_LastError = -1;
				return false;
			}
			// The query text and the reply share one 100-byte buffer.
			string text = "~SerialNumber";
			Array.Copy(Encoding.Default.GetBytes(text), buffer, text.Length);
			this.myInterface.SendCmd(ref command, buffer, 100, buffer.Length, this.WaitTimeForACommand);
			// A 2001 reply writes one NUL into SerialNumber and sets m_LastError to 1, but returns
			// false, so GetSerialNumber returns false with m_LastError 1.
			if (command == 2001)
			{
				text = "\0";
				Array.Copy(Encoding.Default.GetBytes(text), SerialNumber, text.Length);
				this.m_LastError = 1;
				return false;
			}
			if (command != 2000)
			{
				this.m_LastError = -2;
				return false;
			}
			// All 100 bytes are copied, so the caller's array needs room for at least 100;
			// GetSerialNumber passes 200.
			Array.Copy(buffer, 0, SerialNumber, 0, buffer.Length);
			this.m_LastError = 1;
			return true;
		}

		public bool GetSerialNumber(int dwMachineNumber, ref string dwSerialNumber)
		{
			byte[] buffer = new byte[200];
			if (!this.Z_GetSerialNumber(buffer))
			{
				return false;
			}
			dwSerialNumber = Encoding.Default.GetString(buffer);
			// The reply has the StringTable.Get21() text removed and is then cut at the first NUL.
			dwSerialNumber = dwSerialNumber.Replace(StringTable.Get21(), "");
			if (dwSerialNumber.IndexOf("\0") != -1)
			{
				dwSerialNumber = dwSerialNumber.Remove(dwSerialNumber.IndexOf("\0"));
			}
			return true;
		}

		/// <summary>
		/// Returns a status code instead of setting m_LastError; GetSensorSN stores that code.
		/// </summary>
		private int Z_GetSensorSN(ref byte[] sn)
		{
			ushort command = 11;
			byte[] buffer = new byte[100];
			if (!this.Connected)
			{
				return -1;
			}
			Array.Copy(Encoding.Default.GetBytes(StringTable.Get22()), buffer, 4);
			this.myInterface.SendCmd(ref command, buffer, 100, buffer.Length, this.WaitTimeForACommand);
			if (command == 2001)
			{
				// A 2001 reply counts as success but leaves sn zero-filled, so GetSensorSN yields
				// an empty string after stripping NULs.
				return 1;
			}
			if (command != 2000)
			{
				return -2;
			}
			// The first 5 reply bytes are skipped and the remaining 95 are copied into sn.
			Array.Copy(buffer, 5, sn, 0, buffer.Length - 5);
			return 1;
		}

		public bool GetSensorSN(int dwMachineNumber, ref string SensorSN)
		{
			byte[] buffer = new byte[100];
			this.m_LastError = this.Z_GetSensorSN(ref buffer);
			if (this.m_LastError != 1)
			{
				return false;
			}
			SensorSN = Encoding.Default.GetString(buffer);
			SensorSN = SensorSN.Replace("\0", "");
			return true;
		}

		private bool Z_RebootDevice()
		{
			ushort command = 1004;
			if (!this.Connected)
			{
				this.m_LastError = -1;
				return false;
			}
			this.myInterface.SendCmd(ref command, null, 0, 0, this.WaitTimeForACommand);
			if (command != 2000)
			{
				this.m_LastError = -2;
				return false;
			}
			// The interface is closed only after the device accepts the reboot.
			this.myInterface.Close();
			this.m_LastError = 1;
			return true;
		}

		public bool RestartDevice(int dwMachineNumber)
		{
			if (!this.Z_RebootDevice())
			{
				return false;
			}
			// With Connected false, later calls fail with -1 until a new connection is made.
			this.Connected = false;
			return true;
		}

		private uint GetUS()
		{
			DateTime now = DateTime.Now;
			return (uint)(now.Ticks * 1000L);
		}

		/// <summary>
		/// Writes two uppercase hex digits per byte; for example, {0x0A, 0xFF} gives "0AFF".
		/// </summary>
		private string ToHexString(byte[] bytes)
		{
			StringBuilder stringBuilder = new StringBuilder(bytes.Length * 2);
			foreach (byte b in bytes)
			{
				stringBuilder.Append(b.ToString("X2"));
			}
			return stringBuilder.ToString();
		}
	}
}
