/*
 * Links project codes to job numbers and job numbers to tasks on a connected device, and reads
 * those links back. Most public SSR_..._JC methods check the caller's strings, parse them to long,
 * and pass them to private Z_ helpers. The helpers pack the digits into byte blocks, send them
 * through myInterface.SendCmd and map the reply to a status: 1 success, 0 rejected input or no
 * more data, -1 not connected, -2 command failed. That status is stored in m_LastError, and the
 * public wrappers return true only when it is 1. The record readers share a buffer, a size and a
 * byte cursor: a bulk read fills the buffer and sets the cursor, then each Get call decodes the
 * record at the cursor and advances it, so records come back in buffer order until the cursor
 * reaches the size.
 */
namespace TalleVik
{
	using System;
	using System.Collections.Generic;
	using System.Text;
	using System.Runtime.InteropServices;

	public partial class CZKEUEMNetClass
	{
		//get all project info
		private bool SSR_Z_GetRelProjectJobNumberInfo(byte[] ProjectCode, byte[] JobNumberCode)
		{
			// Returns the next project/job link from the cached list and advances the cursor by
			// one record, so repeated calls walk the list. ProjectCode must hold at least 9 bytes
			// and JobNumberCode at least 13, because each gets a zero written after its 8 or 12
			// copied bytes. Statuses are -1 not connected, -2 reload failed, 0 list empty or
			// exhausted, and 1 record returned.
			while(true)
			{
				//connection status
                if(!this.Connected) 
                {
					this.m_LastError = -1;
                    return false;
				}
				
				//invalid buffer
                if ((this.RelProjJobNumbSize == 0) || (this.RelProjJobNumbBuffer == null)) 
                {
                    // An empty or unallocated buffer makes the method call
                    // Z_ReadRelProjectJobNumberInfo before any record is read, and a false result
                    // from that call is reported as -2.
                    if (!this.Z_ReadRelProjectJobNumberInfo()) 
                    {
                        this.m_LastError = -2;
                        return false;
					}
				}
				
                // This is checked again because a load can succeed and still leave nothing to
                // read; that case is reported as 0 rather than as an error.
                if ((this.RelProjJobNumbSize == 0) || (this.RelProjJobNumbBuffer == null)) 
                {
                    this.m_LastError = 0;
                    return false;
				}

                // The cursor is a byte offset into the buffer. Once it reaches the stored size the
                // list is exhausted, and the method falls through to return false with status 0.
                if ((this.cRelProjJobNumbBuffer < this.RelProjJobNumbSize)) 
                {
					TRELPROJECTJOBNUMBERS RelProjJobNumbs = new TRELPROJECTJOBNUMBERS();
					RelProjJobNumbs = (TRELPROJECTJOBNUMBERS)RawDeserialize(this.RelProjJobNumbBuffer, this.cRelProjJobNumbBuffer, typeof(TRELPROJECTJOBNUMBERS));

					//compute pointer
					this.cRelProjJobNumbBuffer += Marshal.SizeOf(RelProjJobNumbs);
					
					// The fixed-size fields carry no terminator, so a zero is written after each
					// copied field to let callers cut the text at the first zero.
					Array.Copy(RelProjJobNumbs.CodeProject, ProjectCode, 8);
					ProjectCode[8] = 0;
                    
                    Array.Copy(RelProjJobNumbs.CodeJobNumber, JobNumberCode, 12);
                    JobNumberCode[12] = 0;
					this.m_LastError = 1;
					return true;
				}
			
				this.m_LastError = 0;
                return false;
			}
		}
		
		//Get project info
		public bool SSR_GetJobNumberFromProject_JC(string ProjectCode, string JobNumberCode)
		{
			while(true)
			{
				// Codes longer than the device fields (8 and 12 characters) or not a number are
				// rejected before parsing.
				if (ProjectCode.Length > 8 || JobNumberCode.Length > 12 || !long.TryParse(ProjectCode, out _) || !long.TryParse(JobNumberCode, out _))
				{
					this.m_LastError = 0;
					return false;
				}
				
				// long.TryParse accepts surrounding spaces and a sign, and only the parsed value
				// is sent, so leading zeros and spaces vanish: "0012" and " 12" are both sent as
				// the digits "12".
				this.m_LastError = this.Z_SSR_GetJobNumberFromProject(long.Parse(ProjectCode), long.Parse(JobNumberCode));
				
                if (1 != this.m_LastError)
                {
					return false;
				}
				
				return true;
			}
		}
		
		
		//Get project info through API
		private int Z_SSR_GetJobNumberFromProject(long ProjectCode, long JobNumberCode)
		{
			// Builds a request block of the record size plus 21 bytes. The project digits start at
			// offset 1 and the job digits at offset 10, so up to 8 project digits fill bytes 1–8,
			// byte 9 stays zero and up to 12 job digits fill bytes 10–21. For example, 1234 and
			// 5678 give Sec[1..4] = "1234" and Sec[10..13] = "5678". Returns -1 when not
			// connected, -2 for a reply other than 2000, and 1 otherwise.
			ushort cmd;
            byte[] Sec;
			TRELPROJECTJOBNUMBERS projectjobnumber;
			

			cmd = 104;
			
			projectjobnumber = new TRELPROJECTJOBNUMBERS();

            Sec = new byte[Marshal.SizeOf(projectjobnumber) + 21];

			if(!this.Connected) 
			{
				return (-1);
			}
			
			byte[] bytprojectcode = System.Text.Encoding.Default.GetBytes(ProjectCode.ToString());

			Array.Copy(bytprojectcode ,0, Sec, 1, ProjectCode.ToString().Length);
				
			byte[] bytjobnumbcode = System.Text.Encoding.Default.GetBytes(JobNumberCode.ToString());
				
			Array.Copy(bytjobnumbcode , 0, Sec , 10 , JobNumberCode.ToString().Length);
			

				myInterface.SendCmd(ref cmd, Sec, Marshal.SizeOf(projectjobnumber) + 21, 22 , this.WaitTimeForACommand);

			// Only the reply code left in cmd decides the result; the value returned by SendCmd is
			// not looked at here.
			if (cmd != 2000 )
			{
				return (-2);
			}

			projectjobnumber = (TRELPROJECTJOBNUMBERS)RawDeserialize(Sec , 0, typeof(TRELPROJECTJOBNUMBERS));

			return (1);
		}
		
		//modify project and job number
		public bool SSR_SetJobNumberFromProject_JC(string ProjectCode, string JobNumberCode)
		{
			while(true)
			{
				// Empty strings and "0" are refused because they cannot form a link. Field lengths
				// are limited to 8 and 12 characters, and both codes must be numbers.
				if ((ProjectCode != string.Empty)&&(ProjectCode != "0")&&(ProjectCode.Length <= 8) && (JobNumberCode != string.Empty)&&(JobNumberCode != "0")&& (JobNumberCode.Length <= 12) && long.TryParse(ProjectCode, out _) && long.TryParse(JobNumberCode, out _))
				{
					// The parsed values are sent as their ToString digits, so leading zeros in the
					// caller's strings are not kept.
					this.m_LastError = this.Z_SSR_SetJobNumberFromProject(long.Parse(ProjectCode), long.Parse(JobNumberCode));
					
					if(1 == m_LastError)
					    return true;
					
					return false;
				}
				
				this.m_LastError = 0;
				return false;
			}
		}
		
		//Modify project and job number
		private int Z_SSR_SetJobNumberFromProject(long ProjectCode, long JobNumberCode)
		{            
			// Packs both codes into a TRELPROJECTJOBNUMBERS record with PIN 0 and sends the
			// serialized record, giving its size as both lengths. The digits first go into zeroed
			// scratch arrays of 10 and 14 bytes. Exactly CodeProject.Length and
			// CodeJobNumber.Length bytes are then taken from those arrays, so shorter codes end up
			// zero-padded. This requires those two fields to be no longer than the scratch arrays.
			ushort cmd;
			byte[] projectBytes;
			
			cmd = 105;
			projectBytes = new byte[10];
			
			byte[] sJob = new byte[14];

			if(!this.Connected) 
			{
				return(-1);
			}
			
			TRELPROJECTJOBNUMBERS projectjobnumber = new TRELPROJECTJOBNUMBERS();
			
			projectjobnumber.PIN = 0;
			
			Array.Copy(System.Text.Encoding.Default.GetBytes(ProjectCode.ToString()), projectBytes , ProjectCode.ToString().Length);

			Array.Copy( projectBytes, projectjobnumber.CodeProject, projectjobnumber.CodeProject.Length );

			string JobCode = JobNumberCode.ToString();

			Array.Copy(System.Text.Encoding.Default.GetBytes(JobCode) , sJob , JobCode.Length);

			Array.Copy( sJob, projectjobnumber.CodeJobNumber , projectjobnumber.CodeJobNumber.Length );
			
			// Sec is sized from the same struct, so the serialized bytes fill it exactly.
			byte[] Sec = new byte[Marshal.SizeOf(projectjobnumber)];
			
			Array.Copy(RawSerialize(projectjobnumber), Sec, Marshal.SizeOf(projectjobnumber));
			
			
			myInterface.SendCmd(ref cmd , Sec , Marshal.SizeOf(projectjobnumber) , Marshal.SizeOf(projectjobnumber), this.WaitTimeForACommand);

            // Any reply code other than 2000 becomes status -2.
            if (2000 != cmd)
            {
				return (-2);
			}
			
			return (1);
		}
		
		/// <summary>
		/// Removes one project/job link. Returns true only when the helper reports 1; a 2001 reply
		/// whose SendCmd result is 2 leaves status 0 and false.
		/// </summary>
		public bool SSR_DelJobNumberFromProject_JC(string ProjectCode, string JobNumbCode)
		{
            while (true)
            {
                // This uses the same checks as the set call: no empty string or "0", at most 8
                // and 12 characters, and numbers.
                if ((JobNumbCode.Length <= 12) && ((ProjectCode != string.Empty)&&(ProjectCode !="0") && (ProjectCode.Length <= 8) && (JobNumbCode != string.Empty) && (JobNumbCode != "0" )) && long.TryParse(ProjectCode, out _) && long.TryParse(JobNumbCode, out _))
                {
					this.m_LastError = this.Z_SSR_DelJobNumberFromProject(long.Parse(ProjectCode), long.Parse(JobNumbCode));

                    if (1 == this.m_LastError)
                    {
                        return  true;
                    }

                    return  false  ;
                }

                this.m_LastError = 0;
                return false;
            }
	    }
		
		/// <summary>
		/// Unlike the get request, the 22-byte delete block starts the project digits at offset 0
		/// and the job digits at offset 9. For example, 1234 and 5678 give sec[0..3] = "1234" and
		/// sec[9..12] = "5678", with all other bytes zero.
		/// </summary>
		private int Z_SSR_DelJobNumberFromProject(long ProjectCode, long JobNumberCode)
		{
			ushort cmd;
			byte[] sec;
			int reply = 0;
			
			cmd = 106;

			if(!this.Connected)
			{
				return -1;
			}

			sec = new byte[22];

			Array.Copy(System.Text.Encoding.Default.GetBytes(ProjectCode.ToString()), sec, ProjectCode.ToString().Length);
				
			Array.Copy( System.Text.Encoding.Default.GetBytes(JobNumberCode.ToString()), 0, sec, 9, JobNumberCode.ToString().Length);

			
			reply = myInterface.SendCmd(ref cmd , sec , 22 , 22 ,this.WaitTimeForACommand );

			// A 2001 reply code is reported as 0 only when SendCmd returned 2. Every other reply
			// code except 2000 falls through to -2.
			if (cmd == 2001)
			{
				if (reply == 2)
				{
					return 0;
				}
			}
						
			if(cmd != 2000 )
			{
				return -2;
			}
            else
            {
                return 1;
            }
			
		}
		
		
		/// <summary>
		/// Returns the result of Z_ClearAllRelProjectJobNumber, which also sets m_LastError.
		/// </summary>
		public bool SSR_ClearAllRelProjectJobNumber_JC()
		{
            while (true)
            {
                if (this.Z_ClearAllRelProjectJobNumber())
                {
                    return true;
                }

                return false;
            }
		}

        /// <summary>
        /// Sends command 14 with the FCT_RELPROJECTJOBNUMBERS value. Reports 1 on a 2000 reply, -1
        /// when not connected and -2 otherwise, storing the status in m_LastError as well as
        /// returning a bool.
        /// </summary>
        public bool Z_ClearAllRelProjectJobNumber()
        {
			ushort cmd;
			ushort FCT; 
			const int slen = 1;
			byte[] command;
            while (true)
            {
				cmd = 14;

                //status error
                if (!this.Connected)
                {
                    this.m_LastError = -1;
                    return false;
				}
			
				command = new byte[slen];
				
				//FCT
				FCT = FCT_RELPROJECTJOBNUMBERS;
				
				// BitConverter.GetBytes on a ushort returns a new two-byte array that replaces the
				// one allocated above, while the send call below passes slen, which is 1, as the
				// length.
				command = BitConverter.GetBytes(FCT);
				
				
				// The timeout is 3000 plus the usual command wait.
				myInterface.SendCmd(ref cmd, command, slen, slen, 3000 + this.WaitTimeForACommand);

                //data cleared
                if (cmd == 2000)
                {
                    this.m_LastError = 1;
                    return true;
                }
						
                this.m_LastError = -2;
                return false;
			}
		}

        
		
		/// <summary>
		/// Loads every job/task link into the shared buffer and sets the cursor;
		/// SSR_GetAllRelJobNumberTaskInfo_JC then reads records from it.
		/// </summary>
		public bool ReadAllRelJobNumberTaskID_JC()
		{
			while(true)
			{
				return this.Z_ReadRelJobNumberTaskInfo();
			}
		}
            
		//restore all data to memory
		public bool Z_ReadRelJobNumberTaskInfo()
		{
			// Fills RelJobNumbTaskBuffer with job/task records and sets RelJobNumbTaskSize and the
			// cursor for SSR_Z_GetRelJobNumberTaskInfo. It tries command 44 first. It falls back
			// to command 7 only when command 44 gave no data and was not an empty 2001 reply.
			int len = 0;
			ushort cmd;

			while(true)
			{
				len = 0;
				
				//status error
                if (!this.Connected)
                {
                    this.m_LastError = -1;
                    return false;
				}
				
                // The buffer is allocated once, with 6 × 1024 × 1024 = 6,291,456 bytes, and later
                // reads reuse it because its length is no longer 0.
                if (this.RelJobNumbTaskBufferLen == 0)
				{
                    this.RelJobNumbTaskBufferLen = 1024 * 1024 * 6;
                    this.RelJobNumbTaskBuffer = new byte[this.RelJobNumbTaskBufferLen];
				}
				
				cmd = 44;
				// Byte 0 is set to FCT_RELJOBNUMBTASKS as request data for the read.
				this.RelJobNumbTaskBuffer[0] = FCT_RELJOBNUMBTASKS;
				
				len = myInterface.ZEMBPRO_READDATA2(ref cmd, this.RelJobNumbTaskBuffer , this.RelJobNumbTaskBufferLen , 1, this.BlockSize, this.WaitTimeFor1KData);
				
                if(cmd == 2000 && len>0)
                {
					// After this read the first four bytes hold the size as an Int32, so records
					// start at offset 4. A stored size of 200, for example, lets the cursor run
					// from 4 until it reaches 200.
					this.RelJobNumbTaskSize = BitConverter.ToInt32(this.RelJobNumbTaskBuffer, 0);
					this.cRelJobNumbTaskBuffer = 4;
					this.m_LastError = 1;
					return true;
				}
				else
				{
					// A 2001 reply with no data ends here with status 0 and skips the fallback
					// read.
					if (cmd == 2001)
					{
						if (len == 0)
						{
							this.m_LastError = 0;
					    	return false;
					    }
					}
				}

				// Command 7 is the fallback read: records start at offset 0, with no size prefix.
				cmd = 7;	
				// The fallback uses a fixed wait of 1000 instead of the per-kilobyte wait used
				// above.
				len = myInterface.ZEMBPRO_READDATA2(ref cmd, RelJobNumbTaskBuffer, RelJobNumbTaskBufferLen, 1, this.BlockSize, 1000);
				
				if (len > 0)
				{
                    // Here the received byte count itself serves as the size the cursor is
                    // compared against.
                    this.RelJobNumbTaskSize = len;
                    this.cRelJobNumbTaskBuffer = 0;
                    this.m_LastError = 1;
                    return true;
				}

                this.m_LastError = -2;
                return false;
			}
		}
		
		//return all info
		public bool SSR_GetAllRelJobNumberTaskInfo_JC(ref string JobNumberCode, ref int TaskCode, ref string TaskName, ref string TaskStdTime)
		{
			// Returns the next job/task record as strings, loading the list on first use through
			// the helper below.
			byte[] JobNumb;  
			byte[] TaskCod;
			byte[] TaskNam;
			byte[] TaskStd;
			int TaskNamlen;
			
			while(true)
			{
                // Each array is one byte longer than the field copied into it (12, 5,
                // MAX_TASK_NAME_LEN and 8 bytes), so the helper can write a zero after the text.
                // The name's 31 bytes therefore need MAX_TASK_NAME_LEN to be at most 30.
                JobNumb = new byte[13];
                TaskCod = new byte[6];
                TaskNam = new byte[31];
                TaskStd = new byte[8];

                if (this.SSR_Z_GetRelJobNumberTaskInfo(JobNumb, TaskCod, TaskNam, TaskStd))
                {
                    // The job number text is cut at its first NUL, so the padding bytes are
                    // dropped.
                    JobNumberCode = Encoding.Default.GetString(JobNumb);

                    if (JobNumberCode.IndexOf("\0") != -1)
                    {
                        JobNumberCode = JobNumberCode.Remove(JobNumberCode.IndexOf("\0"));
                    }

                    TaskCode = int.Parse(Encoding.Default.GetString(TaskCod));
                    TaskName = Encoding.Default.GetString(TaskNam);

                    //Added for the removal of the spare Alpha Characters
                    TaskNamlen = TaskName.IndexOf("\0");

                    if (TaskNamlen != -1)
                    {
                        TaskName = TaskName.Remove(TaskName.IndexOf("\0"));
                    }

                    // After the cut at the first NUL, the name also loses a fixed character
                    // sequence and everything from the first "E¥" onward.
                    TaskName = TaskName.Replace("ÿÿÿE¥²tE¥²tÙ—\u0001\u0010\u00A0ã", "");

                    int FNum = TaskName.IndexOf("E¥");

                    if (FNum != -1)
                    {
                        TaskName = TaskName.Remove(FNum);
                    }

                    // StdTime is returned as 8 characters: 4 for hours, 2 for minutes and 2 for
                    // seconds, with nothing trimmed.
                    TaskStdTime = Encoding.Default.GetString(TaskStd);

                    return true;
                }

                return false;
			}
		}
		
		/// <summary>
		/// Decodes the record at cRelJobNumbTaskBuffer into the caller's arrays and moves the
		/// cursor forward by one record size. Status is -1 when not connected, -2 when a needed
		/// load fails, 0 when the list is empty or the cursor has reached RelJobNumbTaskSize, and 1
		/// when a record is returned.
		/// </summary>
		private bool SSR_Z_GetRelJobNumberTaskInfo(byte[] JobNumberCode, byte[] TaskCode, byte[] TaskName, byte[] StdTime)
		{
			TRELJOBNUMBTASKS RelJobNumbTask;

			while(true)
			{
				//Connection status error
                if(!this.Connected) 
                {
                    this.m_LastError = -1;
                    return false;
				}

				//invalid buffer
                if ((this.RelJobNumbTaskSize == 0) || (this.RelJobNumbTaskBuffer == null))
                {
                    if (!this.Z_ReadRelJobNumberTaskInfo()) 
                    {
                        this.m_LastError = -2;
                        return false;
					}
				}
				
                if ((this.RelJobNumbTaskSize == 0) || (this.RelJobNumbTaskBuffer == null)) 
                {
                    this.m_LastError = 0;
                    return false;
				}

                if (this.cRelJobNumbTaskBuffer >= this.RelJobNumbTaskSize)
                {
                    this.m_LastError = 0;
                    return false;
                }
                
                RelJobNumbTask = new TRELJOBNUMBTASKS();
				RelJobNumbTask = (TRELJOBNUMBTASKS)RawDeserialize(this.RelJobNumbTaskBuffer, this.cRelJobNumbTaskBuffer, typeof(TRELJOBNUMBTASKS));
				this.cRelJobNumbTaskBuffer += Marshal.SizeOf(RelJobNumbTask);
				
				Array.Copy(RelJobNumbTask.CodeJobNumber, JobNumberCode, 12);
		
				JobNumberCode[12] = 0;
				
			
				Array.Copy(RelJobNumbTask.CodeTask, TaskCode, 5);
			
				TaskCode[5] = 0;
			
				Array.Copy(RelJobNumbTask.RelNameTask, TaskName, MAX_TASK_NAME_LEN);
				
				TaskName[MAX_TASK_NAME_LEN] = 0;
				
				// StdTime is assembled as hour bytes 0–3, minute bytes 4–5 and second bytes 6–7.
				// This is the same 4/2/2 layout that SSR_SetTaskFromJobNumber_JC checks on input.
				Array.Copy(RelJobNumbTask.RelHour, StdTime, 4);
				
				Array.Copy(RelJobNumbTask.RelMinutes, 0, StdTime, 4, 2);
				
				Array.Copy(RelJobNumbTask.RelSeconds, 0, StdTime, 6, 2);
				
				this.m_LastError = 1;
				return true;
			} 
		}
		
		/// <summary>
		/// Looks up one task of a job number and returns its name and time, cleaned the same way as
		/// SSR_GetAllRelJobNumberTaskInfo_JC. The length limit on TaskCode counts a minus sign, so
		/// -1234 passes but -12345 does not.
		/// </summary>
		public bool SSR_GetTaskFromJobNumber_JC(string JobNumberCode, int TaskCode, ref string TaskName, ref string StdTime)
		{
			byte[] NameTask;
			byte[] Std;

			while(true)
			{
				NameTask = new byte[31];
				Std = new byte[8];
				
                if ((JobNumberCode.Length > 12) || (TaskCode.ToString().Length > 5) || !long.TryParse(JobNumberCode, out _))
                {
                    this.m_LastError = 0;
                    return false;
				}
				
				this.m_LastError = this.Z_SSR_GetTaskFromJobNumber(long.Parse(JobNumberCode), TaskCode, NameTask, Std);
				
                if (1 != this.m_LastError)
                {
					return false;
				}
				
				TaskName = Encoding.Default.GetString(NameTask);
				
				if (TaskName.IndexOf("\0") != -1)
				{
					TaskName = TaskName.Remove(TaskName.IndexOf("\0"));
				}
				
				TaskName  = TaskName.Replace("ÿÿÿE¥²tE¥²tÙ—\u0001\u0010\u00A0ã", "");
				
				int Fnum = TaskName.IndexOf("E¥");

                if (Fnum != -1)
                {
                    TaskName = TaskName.Remove(Fnum);
                }

                StdTime = Encoding.Default.GetString(Std);
				
				return true;
			}
		}
			
		//Get work hours of a task
		private int Z_SSR_GetTaskFromJobNumber(long JobNumberCode, int TaskCode, byte[] TaskName, byte[] StdTime)
		{
            // Sends a block of the record size plus 2 bytes, with the job digits starting at
            // offset 1 and the task code's digit bytes at offsets 14–19. The reply is decoded from
            // the same block, and only the name and time fields are copied out, in the same layout
            // as the bulk reader.
            ushort cmd;
			TRELJOBNUMBTASKS projectjobtask;
			byte[] TSec;

            while (true)
            {
				cmd = 101;
				projectjobtask = new TRELJOBNUMBTASKS();

				TSec = new byte[Marshal.SizeOf(projectjobtask)+2];
					
				if(!this.Connected) 
				{
					return (-1);
				}
					
				Array.Copy(Encoding.Default.GetBytes(JobNumberCode.ToString()), 0, TSec, 1, JobNumberCode.ToString().Length);

				byte[] sTask = new byte[10];
				
				// The task digits go into a zeroed 10-byte array, and its first 8 bytes are read
				// as an Int64 and written back unchanged. The first 6 of those bytes are copied,
				// so task 42 puts "42" at TSec[14..15] and zeros through byte 19.
				Array.Copy(Encoding.Default.GetBytes(TaskCode.ToString()) , sTask , TaskCode.ToString().Length );
				
				long StaskValue = BitConverter.ToInt64(sTask , 0);
				
                Array.Copy(BitConverter.GetBytes(StaskValue), 0 , TSec , 14 , 6);
				
				this.myInterface.SendCmd(ref cmd , TSec , Marshal.SizeOf(projectjobtask)+2, 19 , this.WaitTimeForACommand );
				
				if(cmd != 2000 )
				{
					return -2;
				}
				
				projectjobtask = (TRELJOBNUMBTASKS)RawDeserialize(TSec , 0 , typeof(TRELJOBNUMBTASKS));
				
				Array.Copy(projectjobtask.RelNameTask, TaskName, MAX_TASK_NAME_LEN);
				
				TaskName[MAX_TASK_NAME_LEN] = 0;

				Array.Copy(projectjobtask.RelHour, StdTime , 4);

				Array.Copy(projectjobtask.RelMinutes , 0 , StdTime , 4 , 2);
				
				Array.Copy(projectjobtask.RelSeconds , 0 , StdTime , 6 , 2);

				return 1;
				
			}
		}
		
		/// <summary>
		/// Checks and encodes a task for a job number. The name must not be blank and must fit in
		/// 31 bytes under Encoding.Default. StdTime may be blank, which is sent as "00000000", or
		/// exactly 8 characters read as HHHHMMSS.
		/// </summary>
		public bool SSR_SetTaskFromJobNumber_JC(string JobNumberCode, int TaskCode, string TaskName, string StdTime)
		{
			while(true)
			{
                byte[] NameTask;
                byte[] Std;
                int h, m, s;

                NameTask = new byte[31];
                Std = new byte[9];

                if ((JobNumberCode == string.Empty) || (JobNumberCode == "0") || (JobNumberCode.Length > 12) || !long.TryParse(JobNumberCode, out _) || (TaskCode == 0) || (TaskCode.ToString().Length > 5) || (TaskName.Trim() == "") || (TaskName.Trim() == "") || (Encoding.Default.GetByteCount(TaskName) > NameTask.Length))
				{
					this.m_LastError = 0;
					return false;
				}

                // For "00123045" the parts are h = 12, m = 30 and s = 45. "00126000" parses but
                // fails the range check because its minutes are 60.
                StdTime = StdTime.Trim();
                if (StdTime != "")
                {
					if(StdTime.Length != 8)
					{
                        this.m_LastError = 0;
                        return false;
					}
				
					// A part that int.Parse cannot read throws and is reported as status 0 instead
					// of escaping to the caller.
					try
					{
						h = int.Parse(StdTime.Substring(0, 4));
						
						m = int.Parse(StdTime.Substring(4, 2));
						
						s = int.Parse(StdTime.Substring(6, 2));
					}
					catch
					{
                        this.m_LastError = 0;
                        return false;
					}
					
                    if (h < 0 || h > 9999 || m < 0 || m > 59 || s < 0 || s > 59)
                    {
						this.m_LastError = 0;
						return false;
                    }
				}
				else
				{
					StdTime = "00000000";
				}

				// The name bytes fill NameTask from the start and leave the rest zero. Std has 9
				// bytes, so the 8 time characters are followed by a zero.
				Array.Copy(Encoding.Default.GetBytes(TaskName), NameTask, Encoding.Default.GetByteCount(TaskName));
				Array.Copy(Encoding.Default.GetBytes(StdTime), Std, StdTime.Length);

                // The job code goes to the helper as a parsed long, so leading zeros are not sent;
                // the method returns true only when the status is 1.
                this.m_LastError = this.Z_SSR_SetTaskFromJobNumber(long.Parse(JobNumberCode), TaskCode, NameTask, Std);

                if (1 == this.m_LastError)
                {	
                    return true;
                }

                return false;
			}
		}
	}
}
