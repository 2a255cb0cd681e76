/*
 * Handles job-costing tasks on a connected device (set, delete, clear) and reads back job-costing
 * logs, operation logs and photos, turning device records and packed times into plain values.
 * Public methods check their input where needed and pass the work to a private worker. The worker
 * builds a request buffer, calls myInterface, and maps the reply code into m_LastError: 1 for
 * success, 0 for an empty result or rejected input, -1 when not connected, and -2 for a failed
 * command. The log readers act as cursors: a read fills the shared Buffer and resets the offsets,
 * and each get call deserializes one record at the current offset and then moves past it.
 * ReadSuperLogDataEx must run before GetSuperLogDataEx, because until OLogSizeEx is set the getter
 * reports -2.
 */
namespace TalleVik
{
	using System;

	public partial class CZKEUEMNetClass
	{
		/// <summary>
		/// Sends one serialized TRELJOBNUMBTASKS record with command 102, and both the request and
		/// reply lengths are one record.
		/// </summary>
		private int Z_SSR_SetTaskFromJobNumber(long jobNumber, int taskCode, byte[] taskName, byte[] taskTime)
		{
			int result;
			ushort command = 102;
			if (!Connected)
			{
				result = -1;
			}
			else
			{
				TRELJOBNUMBTASKS record = new TRELJOBNUMBTASKS();
				record.PIN = 0;
				// The job digits first go into a 14-byte scratch array, so the copy into
				// CodeJobNumber can take the field's full length with zero padding after the
				// digits. This needs CodeJobNumber to be 14 bytes or shorter.
				byte[] jobBytes = new byte[14];
				System.Array.Copy(System.Text.Encoding.Default.GetBytes(jobNumber.ToString()), jobBytes, jobNumber.ToString().Length);
				System.Array.Copy(jobBytes, record.CodeJobNumber, record.CodeJobNumber.Length);
				string taskText = taskCode.ToString();
				byte[] bytes = System.Text.Encoding.Default.GetBytes(taskText);
				// The task digits (at most 5, checked by the caller) are padded the same way in a
				// 7-byte array. For example, task 42 fills CodeTask with '4', '2' and then zeros.
				byte[] taskBytes = new byte[7];
				System.Array.Copy(bytes, taskBytes, taskText.Length);
				System.Array.Copy(taskBytes, record.CodeTask, record.CodeTask.Length);
				// taskName must hold at least RelNameTask.Length bytes, or Array.Copy throws.
				System.Array.Copy(taskName, record.RelNameTask, record.RelNameTask.Length);
				// taskTime is the HHHHMMSS digit text from the setter, split into 4 hour bytes, 2
				// minute bytes and 2 second bytes. For example, "00013015" gives "0001", "30" and
				// "15".
				System.Array.Copy(taskTime, 0, record.RelHour, 0, 4);
				System.Array.Copy(taskTime, 4, record.RelMinutes, 0, 2);
				System.Array.Copy(taskTime, 6, record.RelSeconds, 0, 2);
				byte[] data = new byte[System.Runtime.InteropServices.Marshal.SizeOf(record)];
				System.Array.Copy(RawSerialize(record), data, System.Runtime.InteropServices.Marshal.SizeOf(record));
				myInterface.SendCmd(ref command, data, System.Runtime.InteropServices.Marshal.SizeOf(record), System.Runtime.InteropServices.Marshal.SizeOf(record), WaitTimeForACommand);
				if (command != 2000)
				{
					result = -2;
				}
				else
				{
					result = 1;
				}
			}
			return result;
		}

		public bool SSR_DelTaskFromJobNumber_JC(string JobNumbCode, int TaskCode)
		{
			bool result;
			// A job number that is empty, "0", longer than 12 characters or not numeric is refused
			// with 0, and so is a task code of zero or one longer than 5 characters.
			if (JobNumbCode == string.Empty || JobNumbCode == "0" || JobNumbCode.Length > 12 || !long.TryParse(JobNumbCode, out _) || TaskCode == 0 || TaskCode.ToString().Length > 5)
			{
				m_LastError = 0;
				result = false;
			}
			else
			{
				m_LastError = Z_SSR_DelTaskFromJobNumber(long.Parse(JobNumbCode), TaskCode);
				if (1 == m_LastError)
				{
					result = true;
				}
				else
				{
					result = false;
				}
			}
			return result;
		}

		private int Z_SSR_DelTaskFromJobNumber(long jobNumber, int taskCode)
		{
			int result;
			ushort command = 103;
			// The job digits go at offset 0 and the task digits at offset 13, and only the first
			// 19 of the 20 bytes are sent.
			byte[] data = new byte[20];
			int reply = 0;
			if (!Connected)
			{
				result = -1;
			}
			else
			{
				System.Array.Copy(System.Text.Encoding.Default.GetBytes(jobNumber.ToString()), data, jobNumber.ToString().Length);
				string taskText = taskCode.ToString();
				byte[] taskBytes = new byte[10];
				System.Array.Copy(System.Text.Encoding.Default.GetBytes(taskText), taskBytes, taskText.Length);
				// Reading the digit bytes as a long and writing them back reproduces their raw
				// bytes, so five bytes land at offsets 13 to 17. For example, task 12345 gives '1'
				// to '5' there.
				long taskValue = System.BitConverter.ToInt64(taskBytes, 0);
				System.Array.Copy(System.BitConverter.GetBytes(taskValue), 0, data, 13, 5);
				reply = myInterface.SendCmd(ref command, data, 19, 19, WaitTimeForACommand);
				// Reply 2001 with return value 2 becomes 0 instead of -2, so the caller can tell
				// this outcome apart from a failed command.
				if (command == 2001 && reply == 2)
				{
					result = 0;
				}
				else if (command != 2000)
				{
					result = -2;
				}
				else
				{
					result = 1;
				}
			}
			return result;
		}

		public bool SSR_ClearAllRelJobNumberTask_JC()
		{
			bool result;
			if (Z_ClearAllRelJobNumberTask())
			{
				result = true;
			}
			else
			{
				result = false;
			}
			return result;
		}

		/// <summary>
		/// Command 14 with the FCT_RELJOBNUMBTASKS id clears the task table. Only the first byte of
		/// the two-byte id is sent, so the id must fit in one byte.
		/// </summary>
		public bool Z_ClearAllRelJobNumberTask()
		{
			bool result;
			ushort command = 14;
			byte[] data = new byte[1];
			if (!Connected)
			{
				m_LastError = -1;
				result = false;
			}
			else
			{
				ushort function = FCT_RELJOBNUMBTASKS;
				data = System.BitConverter.GetBytes(function);
				myInterface.SendCmd(ref command, data, 1, 1, 3000 + WaitTimeForACommand);
				if (command == 2000)
				{
					m_LastError = 1;
					result = true;
				}
				else
				{
					m_LastError = -2;
					result = false;
				}
			}
			return result;
		}

		/// <summary>
		/// Returns the next job-costing log record on each call. At the end of the list it returns
		/// false with m_LastError 0.
		/// </summary>
		public bool SSR_GetGeneralLogData_JC(ref string dwEnrollNumber, ref int dwVerifyMode, ref int dwInOutMode, ref int dwYear, ref int dwMonth, ref int dwDay, ref int dwHour, ref int dwMinute, ref int dwSecond, ref int dwUnits, ref int dwOtherUnits, ref string dwProject, ref string dwJobNumber, ref int dwTask)
		{
			bool result;
			byte[] pin = new byte[24];
			byte verifyMode = 0;
			byte statusMode = 0;
			int year = 0;
			int month = 0;
			int day = 0;
			int hour = 0;
			int minute = 0;
			int second = 0;
			int units = 0;
			int otherUnits = 0;
			int task = 0;
			long project = 0L;
			long jobNumber = 0L;
			if (Z_SSR_GetLog_JC(pin, ref verifyMode, ref statusMode, ref year, ref month, ref day, ref hour, ref minute, ref second, ref units, ref otherUnits, ref project, ref jobNumber, ref task))
			{
				// pin has 24 bytes, so m_PINWidth must be below 24 for the terminator write to
				// stay in range.
				pin[m_PINWidth] = 0;
				// Fixed filler byte sequences are removed from the decoded PIN text before it is
				// cut at the first zero character.
				dwEnrollNumber = System.Text.Encoding.Default.GetString(pin).Replace(StringTable.Get45(), "").Replace("u\f\u0090\u00c9\u0004\u00a0Ø‡", "")
					.Replace("¥", "")
					.Replace("*v,", "");
				if (dwEnrollNumber.IndexOf("\0") != -1)
				{
					dwEnrollNumber = dwEnrollNumber.Remove(dwEnrollNumber.IndexOf("\0"));
				}
				dwVerifyMode = verifyMode;
				dwInOutMode = statusMode;
				dwYear = year;
				dwMonth = month;
				dwDay = day;
				dwHour = hour;
				dwMinute = minute;
				dwSecond = second;
				dwUnits = units;
				dwOtherUnits = otherUnits;
				// Project and job number are kept as long values and returned as decimal text, so
				// 1234 becomes "1234".
				dwProject = project.ToString();
				dwJobNumber = jobNumber.ToString();
				dwTask = task;
				result = true;
			}
			else
			{
				result = false;
			}
			return result;
		}

		private bool Z_SSR_GetLog_JC(byte[] Pin, ref byte verifyMode, ref byte statusMode, ref int dwYear, ref int dwMonth, ref int dwDay, ref int dwHour, ref int dwMinute, ref int dwSecond, ref int Units, ref int otherUnits, ref long Project, ref long JobNumber, ref int task)
		{
			SSR_TJobCostingLog log = new SSR_TJobCostingLog();
			int size = 0;
			if (!Connected)
			{
				m_LastError = -1;
				return false;
			}
			// The log cache is filled lazily by ReadLog(1), and a failed read is reported as -2.
			if (ALogSize == 0 || Buffer == null)
			{
				if (!ReadLog(1))
				{
					m_LastError = -2;
					return false;
				}
			}
			if (ALogSize == 0 || ALogBuffer == 0)
			{
				m_LastError = 0;
				return false;
			}
			// Once the offset reaches ALogSize, every record has been read and 0 is reported.
			if (cALogBuffer >= ALogSize)
			{
				m_LastError = 0;
				return false;
			}
			size = System.Runtime.InteropServices.Marshal.SizeOf(log);
			// The record is read at cALogBuffer, and the offset then moves by the struct size so
			// the next call lands on the next record.
			log = (SSR_TJobCostingLog)RawDeserialize(Buffer, cALogBuffer, typeof(SSR_TJobCostingLog));
			cALogBuffer = cALogBuffer + size;
			// A null Pin skips the PIN copy; otherwise Pin needs at least m_PINWidth bytes.
			if (Pin != null)
			{
				System.Array.Copy(log.PIN2, Pin, m_PINWidth);
			}
			verifyMode = log.verified;
			statusMode = log.status;
			System.DateTime time = default(System.DateTime);
			// time_second holds a packed device time, which DecodeTime turns into a DateTime.
			time = DecodeTime(log.time_second, time);
			dwYear = time.Year;
			dwMonth = time.Month;
			dwDay = time.Day;
			dwHour = time.Hour;
			dwMinute = time.Minute;
			dwSecond = time.Second;
			Units = log.Units;
			otherUnits = log.OtherUnits;
			Project = log.Project;
			JobNumber = log.JobNumber;
			task = log.Task;
			m_LastError = 1;
			return true;
		}

		public bool ReadSuperLogDataEx(int dwMachineNumber, int dwYear_S, int dwMonth_S, int dwDay_S, int dwHour_S, int dwMinute_S, int dwSecond_S, int dwYear_E, int dwMonth_E, int dwDay_E, int dwHour_E, int dwMinute_E, int dwSecond_E, int dwLogIndex)
		{
			if (!Z_ReadOpLogEx(dwYear_S, dwMonth_S, dwDay_S, dwHour_S, dwMinute_S, dwSecond_S, dwYear_E, dwMonth_E, dwDay_E, dwHour_E, dwMinute_E, dwSecond_E, dwLogIndex))
			{
				return false;
			}
			return true;
		}

		private bool Z_ReadOpLogEx(int startYear, int startMonth, int startDay, int startHour, int startMinute, int startSecond, int endYear, int endMonth, int endDay, int endHour, int endMinute, int endSecond, int logIndex)
		{
			ushort command = 2012;
			// The DateTime constructors throw on an invalid date, such as month 13, before the
			// connection is checked.
			System.DateTime startTime = new System.DateTime(startYear, startMonth, startDay, startHour, startMinute, startSecond);
			System.DateTime endTime = new System.DateTime(endYear, endMonth, endDay, endHour, endMinute, endSecond);
			if (!Connected)
			{
				m_LastError = -1;
				return false;
			}
			// Versions that sort below StringTable.Get9() are refused with 0. This is a string
			// comparison, not a numeric one.
			if (string.Compare(version, StringTable.Get9()) < 0)
			{
				m_LastError = 0;
				return false;
			}
			// The shared Buffer is allocated once at 6,291,456 bytes (6 × 1024 × 1024) and reused
			// on later reads.
			if (BufferLen == 0 || Buffer == null)
			{
				BufferLen = 6291456;
				Buffer = new byte[BufferLen];
			}
			uint start = EncodeTime(startTime);
			uint end = EncodeTime(endTime);
			// The 12-byte request holds the log index, then the encoded start time, then the end
			// time, each as 4 bytes from BitConverter.
			System.Array.Copy(System.BitConverter.GetBytes(logIndex), Buffer, 4);
			System.Array.Copy(System.BitConverter.GetBytes(start), 0, Buffer, 4, 4);
			System.Array.Copy(System.BitConverter.GetBytes(end), 0, Buffer, 8, 4);
			int size = myInterface.ZEMBPRO_READDATA(ref command, Buffer, BufferLen, 12, BlockSize, WaitTimeFor1KData);
			if (command != 2000)
			{
				if (command == 2001 && size == 0)
				{
					m_LastError = 0;
					return false;
				}
				m_LastError = -2;
				return false;
			}
			// Buffer now holds operation log data, so the other cursors are reset. With ALogSize
			// at 0, the next job-costing log read calls ReadLog again.
			TmpSize = 0;
			TmpBuffer = 0;
			cTmpBuffer = 0;
			UDataSize = 0;
			UDataBuffer = 0;
			cUDataBuffer = 0;
			cALogBuffer = 0;
			ALogBuffer = 0;
			ALogSize = 0;
			// The first 4 bytes give the data size, and the records begin at offset 4.
			OLogSizeEx = System.BitConverter.ToInt32(Buffer, 0);
			OLogBufferEx = 4;
			cOLogBufferEx = OLogBufferEx;
			m_LastError = 1;
			return true;
		}

		public bool GetSuperLogDataEx(int dwMachineNumber, ref string EnrollNumber, ref int Params4, ref int Params1, ref int Params2, ref int dwManipulation, ref int Params3, ref int dwYear, ref int dwMonth, ref int dwDay, ref int dwHour, ref int dwMinute, ref int dwSecond)
		{
			bool result;
			int admin = 0;
			int manipulation = 0;
			int year = 0;
			int month = 0;
			int day = 0;
			int hour = 0;
			int minute = 0;
			int second = 0;
			int[] parameters = new int[4];
			byte[] pin = new byte[24];
			if (!Z_GetOpLogEx(ref admin, ref manipulation, ref parameters, ref year, ref month, ref day, ref hour, ref minute, ref second, ref pin))
			{
				result = false;
			}
			else
			{
				EnrollNumber = System.Text.Encoding.Default.GetString(pin);
				if (EnrollNumber.IndexOf("\0") != -1)
				{
					EnrollNumber = EnrollNumber.Remove(EnrollNumber.IndexOf("\0"));
				}
				dwManipulation = manipulation;
				// Params1 to Params4 take Users[0] to Users[3] in order, even though they are
				// assigned in a different order here.
				Params3 = parameters[2];
				Params1 = parameters[0];
				Params2 = parameters[1];
				Params4 = parameters[3];
				dwYear = year;
				dwMonth = month;
				dwDay = day;
				dwHour = hour;
				dwMinute = minute;
				dwSecond = second;
				result = true;
			}
			return result;
		}

		private bool Z_GetOpLogEx(ref int admin, ref int dwManipulation, ref int[] Params, ref int dwYear, ref int dwMonth, ref int dwDay, ref int dwHour, ref int dwMinute, ref int dwSecond, ref byte[] PIN2)
		{
			if (!Connected)
			{
				m_LastError = -1;
				return false;
			}
			if (string.Compare(version, StringTable.Get9()) < 0)
			{
				m_LastError = 0;
				return false;
			}
			if (OLogSizeEx == 0 || Buffer == null)
			{
				m_LastError = -2;
				return false;
			}
			if (OLogBufferEx == 0)
			{
				m_LastError = 0;
				return false;
			}
			// The list ends at OLogBufferEx + OLogSizeEx. For example, with size 100 and records
			// starting at 4, reading stops at offset 104.
			if (cOLogBufferEx >= OLogBufferEx + OLogSizeEx)
			{
				m_LastError = 0;
				return false;
			}
			POPLogEx log = (POPLogEx)RawDeserialize(Buffer, cOLogBufferEx, typeof(POPLogEx));
			int size = System.Runtime.InteropServices.Marshal.SizeOf(log);
			cOLogBufferEx += size;
			// An Admin value of 65535 is treated as an end marker, and so is an offset past
			// BufferLen; both report 0.
			if (log.Admin == 65535 || cOLogBufferEx > BufferLen)
			{
				m_LastError = 0;
				return false;
			}
			PIN2 = log.PIN2;
			admin = log.Admin;
			Params[0] = log.Users[0];
			Params[1] = log.Users[1];
			Params[2] = log.Users[2];
			Params[3] = log.Users[3];
			System.DateTime time = default(System.DateTime);
			time = DecodeTime(log.time_second, time);
			dwYear = time.Year;
			dwMonth = time.Month;
			dwDay = time.Day;
			dwHour = time.Hour;
			dwMinute = time.Minute;
			dwSecond = time.Second;
			m_LastError = 1;
			return true;
		}

		public bool GetPhotoByName(int dwMachineNumber, string PhotoName, ref byte[] PhotoData, ref int PhotoLength)
		{
			bool result;
			byte[] name = new byte[PhotoName.Length];
			// The reply buffer is 103,424 bytes (101 × 1024). The caller must allocate PhotoData
			// large enough for the photo, or -2 is returned.
			int length = 103424;
			System.Array.Copy(System.Text.Encoding.Default.GetBytes(PhotoName), name, PhotoName.Length);
			m_LastError = Z_GetPhotoByName(name, ref PhotoData, ref length);
			if (1 != m_LastError)
			{
				result = false;
			}
			else
			{
				PhotoLength = length;
				result = true;
			}
			return result;
		}

		private int Z_GetPhotoByName(byte[] name, ref byte[] photoData, ref int length)
		{
			int result;
			ushort command = 2014;
			byte[] data = new byte[length];
			System.Array.Copy(name, data, name.Length);
			// The request holds the name plus one zero byte. The reply overwrites data, and its
			// byte count comes back as the return value.
			length = myInterface.ZEMBPRO_READDATA(ref command, data, data.Length, name.Length + 1, BlockSize, WaitTimeFor1KData + 2000);
			if (command == 2000)
			{
				// The reply is copied only if its length fits both data and the caller's
				// photoData; otherwise -2 is returned.
				if (length < 0 || length > data.Length || photoData == null || length > photoData.Length)
				{
					return -2;
				}
				System.Array.Copy(data, photoData, length);
				result = 1;
			}
			else
			{
				result = -2;
			}
			return result;
		}

		public bool GetPhotoNamesByTime(int dwMachineNumber, int iFlag, string sTime, string eTime, ref string AllPhotoName)
		{
			bool result;
			// One 184,320-byte buffer carries both the request and the reply, and the names are
			// the reply text up to its first zero byte.
			byte[] data = new byte[184320];
			byte[] startBytes = new byte[sTime.Length];
			byte[] endBytes = new byte[eTime.Length];
			System.Array.Copy(System.Text.Encoding.Default.GetBytes(sTime), startBytes, sTime.Length);
			System.Array.Copy(System.Text.Encoding.Default.GetBytes(eTime), endBytes, eTime.Length);
			// sTime and eTime must be text that Convert.ToDateTime can parse, or the call throws
			// before anything is sent.
			System.DateTime startTime = System.Convert.ToDateTime(sTime);
			System.DateTime endTime = System.Convert.ToDateTime(eTime);
			m_LastError = Z_GetPhotoNamesByTime(startTime.Year, startTime.Month, startTime.Day, startTime.Hour, startTime.Minute, startTime.Second, endTime.Year, endTime.Month, endTime.Day, endTime.Hour, endTime.Minute, endTime.Second, iFlag, ref data);
			if (m_LastError == 1)
			{
				AllPhotoName = System.Text.Encoding.Default.GetString(data);
				if (AllPhotoName.IndexOf("\0") != -1)
				{
					AllPhotoName = AllPhotoName.Remove(AllPhotoName.IndexOf("\0"));
				}
				result = true;
			}
			else
			{
				result = false;
			}
			return result;
		}

		private int Z_GetPhotoNamesByTime(int startYear, int startMonth, int startDay, int startHour, int startMinute, int startSecond, int endYear, int endMonth, int endDay, int endHour, int endMinute, int endSecond, int flag, ref byte[] data)
		{
			int result;
			ushort command = 2016;
			System.DateTime startTime = new System.DateTime(startYear, startMonth, startDay, startHour, startMinute, startSecond);
			System.DateTime endTime = new System.DateTime(endYear, endMonth, endDay, endHour, endMinute, endSecond);
			if (!Connected)
			{
				result = -1;
			}
			else
			{
				uint start = EncodeTime(startTime);
				uint end = EncodeTime(endTime);
				// The request layout is the same as the operation log read: the flag, the start
				// time and the end time, 4 bytes each.
				System.Array.Copy(System.BitConverter.GetBytes(flag), data, 4);
				System.Array.Copy(System.BitConverter.GetBytes(start), 0, data, 4, 4);
				System.Array.Copy(System.BitConverter.GetBytes(end), 0, data, 8, 4);
				// The returned length is ignored, so only the reply code decides success.
				myInterface.ZEMBPRO_READDATA(ref command, data, 184320, 12, BlockSize, WaitTimeFor1KData + 2000);
				if (command == 2000)
				{
					result = 1;
				}
				else
				{
					result = -2;
				}
			}
			return result;
		}
	}
}
