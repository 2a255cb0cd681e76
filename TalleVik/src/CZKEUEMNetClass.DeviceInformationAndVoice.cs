/*
 * Reads identity and status values from a connected terminal, plays its voice prompts, downloads a
 * data file and assigns a message to a user. Each public method stores the code returned by its
 * private Z_ counterpart in m_LastError and returns true only when that code is 1. The Z_ methods
 * return -1 when Connected is false. They return -2 when the command variable, which
 * myInterface.SendCmd rewrites, does not come back as 2000. Text queries write a request into a
 * 100-byte buffer, send it, and then decode the same buffer, skipping a fixed-length leading part.
 * Public string getters cut that text at the first NUL and strip a fixed set of character
 * sequences before returning it.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace TalleVik
{
	public partial class CZKEUEMNetClass
	{
		/// <summary>
		/// The request is the text from StringTable.Get35. A 2001 reply still counts as success,
		/// but sMsg becomes StringTable.Get34 instead of reply text. On 2000 the whole 100-byte
		/// buffer is decoded and its first 11 characters dropped, so trailing NULs remain for the
		/// caller to cut.
		/// </summary>
		private int Z_GetVendor(ref string sMsg)
		{
			ushort command = 11;
			byte[] buffer = new byte[100];
			if (!this.Connected)
			{
				return -1;
			}
			sMsg = StringTable.Get35();
			byte[] bytes = Encoding.Default.GetBytes(sMsg);
			Array.Copy(bytes, buffer, sMsg.Length);
			// The sent length is one more than the request text, so the zero byte that follows it
			// in the freshly allocated buffer is sent too.
			this.myInterface.SendCmd(ref command, buffer, 100, sMsg.Length + 1, this.WaitTimeForACommand);
			if (command == 2001)
			{
				sMsg = StringTable.Get34();
				return 1;
			}
			if (command != 2000)
			{
				return -2;
			}
			sMsg = Encoding.ASCII.GetString(buffer).Substring(11);
			return 1;
		}

		/// <summary>
		/// For a reply like "ABC\0\0…", the cut at the first NUL leaves "ABC", and the Replace
		/// chain then removes the listed sequences wherever they occur in what remains.
		/// </summary>
		public bool GetProductCode(int dwMachineNumber, ref string lpszProductCode)
		{
			this.m_LastError = Z_GetProductName(ref lpszProductCode);
			if (this.m_LastError != 1)
			{
				return false;
			}
			if (lpszProductCode.IndexOf("\0") != -1)
			{
				lpszProductCode = lpszProductCode.Remove(lpszProductCode.IndexOf("\0"));
			}
			lpszProductCode = lpszProductCode.Replace("\0", "").Replace("ÿÿÿE¥çv", "").Replace("u\u000C\u0090É\u0004\u00A0Ø‡", "").Replace("¥", "").Replace("*v,", "");
			return true;
		}

		/// <summary>
		/// Works like Z_GetVendor, with request StringTable.Get37, fallback StringTable.Get36 on
		/// 2001, and a 12-character prefix skipped.
		/// </summary>
		private int Z_GetProductName(ref string sMsg)
		{
			ushort command = 11;
			byte[] buffer = new byte[100];
			if (!this.Connected)
			{
				return -1;
			}
			sMsg = StringTable.Get37();
			byte[] bytes = Encoding.Default.GetBytes(sMsg);
			Array.Copy(bytes, buffer, sMsg.Length);
			this.myInterface.SendCmd(ref command, buffer, 100, sMsg.Length + 1, this.WaitTimeForACommand);
			if (command == 2001)
			{
				sMsg = StringTable.Get36();
				return 1;
			}
			if (command != 2000)
			{
				return -2;
			}
			sMsg = Encoding.ASCII.GetString(buffer).Substring(12);
			return 1;
		}

		/// <summary>
		/// "~Platform" has 9 characters, so Z_GetSysOption returns the reply text from index 10
		/// onward.
		/// </summary>
		public bool GetPlatform(int dwMachineNumber, ref string Platform)
		{
			string sMsg = "~Platform";
			this.m_LastError = Z_GetSysOption(ref sMsg, ref Platform);
			if (this.m_LastError != 1)
			{
				return false;
			}
			if (Platform.IndexOf("\0") != -1)
			{
				Platform = Platform.Remove(Platform.IndexOf("\0"));
			}
			Platform = Platform.Replace("\0", "").Replace("ÿÿÿE¥çv", "").Replace("u\u000C\u0090É\u0004\u00A0Ø‡", "").Replace("¥", "").Replace("*v,", "");
			return true;
		}

		/// <summary>
		/// There is no 2001 branch here. Any reply other than 2000 returns -2 and leaves value
		/// unassigned.
		/// </summary>
		private int Z_GetSysOption(ref string sMsg, ref string value)
		{
			ushort command = 11;
			byte[] buffer = new byte[100];
			if (!this.Connected)
			{
				return -1;
			}
			byte[] bytes = Encoding.Default.GetBytes(sMsg);
			Array.Copy(bytes, buffer, sMsg.Length);
			this.myInterface.SendCmd(ref command, buffer, 100, sMsg.Length + 1, this.WaitTimeForACommand);
			if (command != 2000)
			{
				return -2;
			}
			value = Encoding.ASCII.GetString(buffer).Substring(sMsg.Length + 1);
			return 1;
		}

		public bool GetCardFun(int dwMachineNumber, ref int CardFun)
		{
			if (this.Connected)
			{
				this.m_LastError = Z_GetCardFun(ref CardFun);
			}
			else
			{
				this.m_LastError = -1;
			}
			if (this.m_LastError != 1)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Makes up to two queries. m_matchCard ends as 1 when the first reply parses to 1, as 2
		/// when the second reply parses to 1, and as 0 otherwise. A first reply other than 2000
		/// does not fail here; it falls through to the second query.
		/// </summary>
		private int Z_GetCardFun(ref int m_matchCard)
		{
			ushort command = 11;
			byte[] buffer = new byte[100];
			if (!this.Connected)
			{
				return -1;
			}
			this.myInterface.SendCmd(ref command, buffer, 100, buffer.Length, this.WaitTimeForACommand);
			if (command == 2000)
			{
				// The first reply is read from index 17, cut at the first NUL and trimmed. An
				// empty result counts as 0.
				string speed = Encoding.ASCII.GetString(buffer).Substring(17);
				if (speed.IndexOf("\0") != -1)
				{
					speed = speed.Remove(speed.IndexOf("\0")).Trim();
				}
				if (speed != "")
				{
					m_matchCard = int.Parse(speed);
				}
				else
				{
					m_matchCard = 0;
				}
				if (m_matchCard == 1)
				{
					return 1;
				}
			}
			// The command variable was overwritten by the first reply, so it has to be set again
			// before reuse.
			command = 11;
			Array.Copy(Encoding.Default.GetBytes(StringTable.Get38()), buffer, 9);
			this.myInterface.SendCmd(ref command, buffer, 100, buffer.Length, this.WaitTimeForACommand);
			if (command != 2000)
			{
				return -2;
			}
			m_matchCard = int.Parse(Encoding.ASCII.GetString(buffer).Substring(10));
			if (m_matchCard == 1)
			{
				m_matchCard = 2;
			}
			else
			{
				m_matchCard = 0;
			}
			return 1;
		}

		public bool GetDeviceIP(int dwMachineNumber, ref string IPAddr)
		{
			this.m_LastError = Z_GetIPAddress(ref IPAddr);
			if (this.m_LastError != 1)
			{
				return false;
			}
			if (IPAddr.IndexOf("\0") != -1)
			{
				IPAddr = IPAddr.Remove(IPAddr.IndexOf("\0"));
			}
			IPAddr = IPAddr.Replace("\0", "").Replace("ÿÿÿE¥çv", "").Replace("u\u000C\u0090É\u0004\u00A0Ø‡", "").Replace("¥", "").Replace("*v,", "");
			return true;
		}

		/// <summary>
		/// Only the first 9 bytes of StringTable.Get18 are copied in, but the full 100-byte buffer
		/// is sent. The reply text starts at index 10.
		/// </summary>
		private int Z_GetIPAddress(ref string sMsg)
		{
			ushort command = 11;
			byte[] buffer = new byte[100];
			if (!this.Connected)
			{
				return -1;
			}
			Array.Copy(Encoding.Default.GetBytes(StringTable.Get18()), buffer, 9);
			this.myInterface.SendCmd(ref command, buffer, 100, buffer.Length, this.WaitTimeForACommand);
			if (command != 2000)
			{
				return -2;
			}
			sMsg = Encoding.ASCII.GetString(buffer).Substring(10);
			return 1;
		}

		public bool GetSDKVersion(ref string strVersion)
		{
			this.m_LastError = Z_GetSDKVersion(ref strVersion);
			if (this.m_LastError != 1)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// The text comes from StringTable without contacting the device, so GetSDKVersion succeeds
		/// even when not connected.
		/// </summary>
		private int Z_GetSDKVersion(ref string sMsg)
		{
			sMsg = StringTable.Get39();
			return 1;
		}

		public bool QueryState(ref int State)
		{
			if (this.Connected)
			{
				this.m_LastError = Z_QueryState(ref State);
			}
			else
			{
				this.m_LastError = -1;
			}
			if (this.m_LastError == 1)
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Sends command 64 with no payload. State takes SendCmd's return value, not anything
		/// decoded from the buffer.
		/// </summary>
		private int Z_QueryState(ref int State)
		{
			ushort num = 64;
			byte[] buffer = new byte[100];
			if (!this.Connected)
			{
				return -1;
			}
			int result = this.myInterface.SendCmd(ref num, buffer, 100, 0, this.WaitTimeForACommand);
			if (num != 2000)
			{
				return -2;
			}
			State = result;
			return 1;
		}

		public bool PlayVoice(int Position, int Length)
		{
			if (this.Connected)
			{
				this.m_LastError = Z_PlayVoice(Position, Length);
			}
			else
			{
				this.m_LastError = -1;
			}
			if (this.m_LastError == 1)
			{
				return true;
			}
			return false;
		}

		private int Z_PlayVoice(int Position, int Length)
		{
			ushort num = 1017;
			byte[] buffer = new byte[2];
			if (!this.Connected)
			{
				return -1;
			}
			// The casts keep only the low byte; for example, Position 300 is sent as 44.
			buffer[0] = (byte)Position;
			buffer[1] = (byte)Length;
			this.myInterface.SendCmd(ref num, buffer, 2, 2, this.WaitTimeForACommand);
			if (num != 2000)
			{
				return -2;
			}
			return 1;
		}

		public bool PlayVoiceByIndex(int Index)
		{
			if (this.Connected)
			{
				this.m_LastError = Z_PlayVoiceByIndex(Index);
			}
			else
			{
				this.m_LastError = -1;
			}
			if (this.m_LastError == 1)
			{
				return true;
			}
			return false;
		}

		private int Z_PlayVoiceByIndex(int Index)
		{
			ushort num = 1017;
			byte[] buffer = new byte[2];
			if (!this.Connected)
			{
				return -1;
			}
			buffer[0] = (byte)Index;
			// Only the first byte is sent (length 1), so the zeroed second byte goes out unused.
			this.myInterface.SendCmd(ref num, buffer, 2, 1, this.WaitTimeForACommand);
			if (num == 2000)
			{
				return 1;
			}
			return -2;
		}

		public bool GetDataFile(int dwMachineNumber, int DataFlag, string FileName)
		{
			this.m_LastError = Z_GetData(DataFlag, FileName.ToString());
			if (this.m_LastError == 1)
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Reads the requested data through ZEMBPRO_READDATA into array2 and writes the read length
		/// minus 4 bytes, starting at offset 4, to FileName. For example, a read result of 1004
		/// writes 1000 bytes. It returns 0 when nothing was read, 4 when the write throws, and 1 on
		/// success.
		/// </summary>
		private int Z_GetData(int DataFlag, string FileName)
		{
			byte[] array = new byte[MAXSIZE];
			byte[] array2 = new byte[MAXSIZE];
			int num = -100;
			int num3 = 0;
			if (!this.Connected)
			{
				return -1;
			}
			ushort num4 = 7;
			num = -2;
			// Copies as many bytes of DataFlag's binary form as its decimal text has digits; for
			// example, 5 copies 1 byte and 1234 copies 4.
			Array.Copy(BitConverter.GetBytes(DataFlag), array2, DataFlag.ToString().Length);
			int num6 = this.myInterface.ZEMBPRO_READDATA(ref num4, array2, MAXSIZE, 1, this.BlockSize, 2000);
			if (num4 == 2000)
			{
				num3 = num6 - 4;
				// Waiting on the current thread's own handle cannot be signaled while the thread
				// runs, so this acts as a one-second pause.
				WaitForSingleObject(GetCurrentThread(), 1000);
			}
			// This check comes before the reply-code check, so an empty read returns 0 even when
			// the reply was not 2000.
			if (num6 <= 0)
			{
				return 0;
			}
			if (num4 != 2000)
			{
				return -2;
			}
			// FileMode.Create overwrites any existing file of that name.
			FileStream stream = new FileStream(FileName, FileMode.Create);
			num = 4;
			try
			{
				stream.Write(array2, 4, num3);
				num = 1;
			}
			catch
			{
				num = 4;
			}
			stream.Close();
			return num;
		}

		/// <summary>
		/// A blank or whitespace-only enroll number returns false without changing m_LastError.
		/// </summary>
		public bool SSR_SetUserSMS(int dwMachineNumber, string dwEnrollNumber, int SMSID)
		{
			if (dwEnrollNumber.Trim() == "")
			{
				return false;
			}
			this.m_LastError = Z_SetSsrUData(dwEnrollNumber, SMSID);
			if (this.m_LastError != 1)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Loads the user list through Z_ReadUserInfo when it is empty. It then finds the user by a
		/// 24-byte, zero-padded PIN2 and sends that user's PIN with SMSID as a serialized TUData.
		/// An unknown user returns 0.
		/// </summary>
		private int Z_SetSsrUData(string dwEnrollNumber, int SMSID)
		{
			ushort num = 73;
			TUData tUData = default(TUData);
			if (!this.Connected)
			{
				return -1;
			}
			if (this.UserBuffer == null || this.UserBufferLen == 0)
			{
				Z_ReadUserInfo();
			}
			byte[] array = new byte[24];
			Array.Copy(Encoding.Default.GetBytes(dwEnrollNumber), array, dwEnrollNumber.Length);
			SSR_TUser sSR_TUser = SSR_SearchPIN2(this.UserBuffer, this.UserSize, array);
			if (sSR_TUser == null)
			{
				return 0;
			}
			tUData.PIN = sSR_TUser.PIN;
			// The cast keeps the low 16 bits; for example, 70000 becomes 4464.
			tUData.SMSID = (ushort)SMSID;
			byte[] buffer = new byte[Marshal.SizeOf((object)tUData)];
			byte[] raw = RawSerialize(tUData);
			Array.Copy(raw, buffer, Marshal.SizeOf((object)tUData));
			this.myInterface.SendCmd(ref num, buffer, Marshal.SizeOf((object)tUData), Marshal.SizeOf((object)tUData), this.WaitTimeForACommand);
			if (num == 2000)
			{
				return 1;
			}
			return -2;
		}

		/// <summary>
		/// Follows the same blank-number check and result handling as SSR_SetUserSMS, delegating to
		/// Z_DelSsrUData.
		/// </summary>
		public bool SSR_DeleteUserSMS(int dwMachineNumber, string dwEnrollNumber, int SMSID)
		{
			if (dwEnrollNumber.Trim() == "")
			{
				return false;
			}
			this.m_LastError = Z_DelSsrUData(dwEnrollNumber, SMSID);
			if (this.m_LastError != 1)
			{
				return false;
			}
			return true;
		}
	}
}
