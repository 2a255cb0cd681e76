/*
 * Manages job-costing data on a connected device: job numbers, tasks and project-to-job-number
 * relations. Tasks and relations are bulk-read into class-held buffers (TaskBuffer,
 * RelProjJobNumbBuffer), each with a size and a read cursor, and getters then step that cursor one
 * record at a time. Single-task get, set and delete put the task code's decimal digits into a
 * small command buffer and send it through myInterface.SendCmd. After each send, the reply code
 * left in the ref Command variable is mapped to an ER_ constant. Public methods report through
 * m_LastError and a bool, while most private Z_SSR_ helpers return the code instead.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {

        /// <summary>
        /// to delete job number
        /// </summary>
        /// <param name="jn"></param>
        /// <returns></returns>
        private int Z_SSR_DeleteJobNumber(Int64 jn)
        {
            // The job number goes out as its decimal digits in the default encoding, zero-padded
            // to 12 bytes: for example, 1234 becomes '1','2','3','4' followed by eight zero bytes.
            // A value whose text is longer than 12 characters makes BlockCopy throw.
            UInt16 Command = 98;
            Byte[] CommandBuffer = new Byte[12];
            int RetLen = 0;

            if (!Connected)
            {
                return ER_NOT_CONNECTED;
            }

            {
                Byte[] Aux = Encoding.Default.GetBytes(jn.ToString());
                System.Buffer.BlockCopy(Aux, 0, CommandBuffer, 0, jn.ToString().Length);
                // SendCmd updates Command in place with the device's reply code, and RetLen holds
                // the reply length; both are checked below.
                RetLen = myInterface.SendCmd(ref Command, CommandBuffer, 12, 12, WaitTimeForACommand);
            }

            // An ACK_ERROR with a 2-byte reply means the job number was not found. Any other reply
            // that is not ACK_OK becomes ER_COMMAND.
            if (Command == SD.ACK_ERROR && RetLen == 2)
            {
                return ER_NO_DATA_FOUND;
            }
            if (Command == SD.ACK_OK)
            {
                return ER_OK;
            }
            return ER_COMMAND;	// normal
        }
        #region SDK

        /// <summary>
        /// for delete all the job numbers
        /// </summary>
        /// <returns></returns>
        public Boolean SSR_ClearAllJobNumbers_JC()
        {
            // Only forwards the result; m_LastError is already set by Z_ClearAllJobNumbers.
            if (!Z_ClearAllJobNumbers())
            {
                return false;
            }
            return true;

        }

        #region  delete

        /// <summary>
        /// Clears the whole job-number table in a single command, and only the reply code decides
        /// success.
        /// </summary>
        public Boolean Z_ClearAllJobNumbers()
        {
            UInt16 Command2;
            {
                Command2 = 14;	// delete all items
                Byte[] CommandBuffer = new Byte[1];

                if (!Connected)
                {
                    m_LastError = ER_NOT_CONNECTED;
                    return false;
                }
                // BitConverter turns the table id into two bytes in machine byte order and
                // replaces the 1-byte array. Only the first byte is sent, so the table id has to
                // fit in one byte.
                UInt16 table = FCT_JOBNUMBER;
                CommandBuffer = BitConverter.GetBytes(table);
                // The wait is 3000 longer than for an ordinary command. The returned length is
                // ignored.
                myInterface.SendCmd(ref Command2, CommandBuffer, 1, 1, 3000 + WaitTimeForACommand);
            }

            if (Command2 == SD.ACK_OK)
            {
                m_LastError = ER_OK;
                return true;
            }
            m_LastError = ER_COMMAND;	// normal
            return false;
        }



        #endregion


        /// <summary>
        /// reads all the task id from the reader and stores the task in a buffer
        /// </summary>
        /// <returns></returns>
        public Boolean ReadAllTaskID_JC()
        {
            // Reloading replaces the buffer contents and resets the cursor, so
            // SSR_GetAllTaskInfo_JC starts again from the first task.
            return Z_ReadTaskInfo();
        }


        /// <summary>
        /// wrapper for the ZEMBPRO_READDATA2
        /// for reading the task bufer from the reader
        /// </summary>
        /// <returns></returns>
        public Boolean Z_ReadTaskInfo()
        {
            int ret = 0;
            if (!Connected)
            {
                m_LastError = ER_NOT_CONNECTED;
                return false;
            }
            // The buffer is allocated once, at 6,291,456 bytes, on the first read. After that
            // TaskBufferLen is nonzero, so later reads reuse and overwrite the same array.
            if (TaskBufferLen == 0)
            {
                TaskBufferLen = 6291456;

                TaskBuffer = new byte[TaskBufferLen];
            }
            UInt16 Command;

            // set cmd for task info request
            Command = 42;	// for request task info
            // Byte 0 carries the request payload that selects the task table. The reply then
            // overwrites the buffer from the start.
            TaskBuffer[0] = FCT_TASK;	// for request task info

            ret = myInterface.ZEMBPRO_READDATA2(ref Command, TaskBuffer, TaskBufferLen, 1, BlockSize, WaitTimeFor1KData);

            // A successful reply begins with a 4-byte Int32 size in machine byte order. Records
            // follow it, so the cursor starts at offset 4.
            if (Command == SD.ACK_OK && ret > 0)
            {
                TaskSize = System.BitConverter.ToInt32(TaskBuffer, 0);
                cTaskBuffer = 4;
                m_LastError = ER_OK;
                return true;
            }
            // An ACK_ERROR with nothing read means the device has no tasks. Any other failure
            // drops through to the command-7 retry.
            if (Command == SD.ACK_ERROR && ret == 0)
            {
                m_LastError = ER_NO_DATA_FOUND;
                return false;
            }

            // The retry reads again with command 7 and a fixed 1000 ms wait: records start at
            // offset 0, with no size prefix.
            Command = 7;
            ret = myInterface.ZEMBPRO_READDATA2(ref Command, TaskBuffer, TaskBufferLen, 1, BlockSize, 1000);

            if (ret > 0)
            {
                // In this path the byte count read serves as the size, and the cursor starts at 0
                // because there is no prefix.
                TaskSize = ret;

                cTaskBuffer = 0;

                m_LastError = ER_OK;
                return true;
            }
            if (ret == 0)
            {
                m_LastError = ER_NO_DATA_FOUND;
                return false;
            }
            // A negative count from the retry is the only case that reaches this line.
            m_LastError = ER_COMMAND;
            return false;
        }



        /// <summary>
        /// get the information about tasks
        /// </summary>
        /// <param name="TaskCode"></param>
        /// <param name="TaskName"></param>
        /// <param name="StdTime"></param>
        /// <returns></returns>
        public Boolean SSR_GetAllTaskInfo_JC(ref int TaskCode, ref string TaskName, ref string StdTime)
        {
            // Each array is one byte larger than its field so a terminator fits: 5 code bytes plus
            // one zero, the name plus one zero, and 6 time bytes laid out as HHMMSS.
            Byte[] TaskCode2 = new Byte[6];
            Byte[] TaskName2 = new Byte[31];
            Byte[] StdTime2 = new Byte[6];
            if (SSR_Z_GetTaskInfo(TaskCode2, TaskName2, StdTime2))
            {
                try
                {
                    // The code is parsed from all six decoded characters.
                    TaskCode = int.Parse(System.Text.Encoding.Default.GetString(TaskCode2));
                }
                catch
                {
                    // If the full parse fails, only the first character is parsed; when that is
                    // not a digit either, the exception reaches the caller.
                    TaskCode = int.Parse(System.Text.Encoding.Default.GetString(TaskCode2, 0, 1));
                }
            }
            else
            {
                return false;
            }
            // The name is cut at its first NUL, so padding after a short name is dropped.
            TaskName = System.Text.Encoding.Default.GetString(TaskName2);
            if (TaskName.IndexOf("\x00") != -1)
            {
                TaskName = TaskName.Remove(TaskName.IndexOf("\x00"));
            }


            // A fixed byte sequence is removed wherever it occurs. After that, the name is cut at
            // the first \xFF character and again at the first three-character marker.
            TaskName = TaskName.Replace("¡\u0010S¡þÿÿÿE¥ÔuE¥ÔuÿŠ\u0001\u0010 â", "");
            int i = TaskName.IndexOf("\xFF");
            if (i != -1)
            {
                TaskName = TaskName.Remove(i);
            }
            if ((i = TaskName.IndexOf(":\x75\xBF")) != -1)
            {
                TaskName = TaskName.Remove(i);
            }

            // All NUL characters are removed, so unset time slots simply disappear from the
            // string.
            StdTime = System.Text.Encoding.Default.GetString(StdTime2);
            StdTime = StdTime.Replace("\x00", "");

            return true;
        }
        /// <summary>
        /// take the task from the buffer, and increase the position counter 
        /// </summary>
        /// <param name="TaskCodeBuf"></param>
        /// <param name="TaskNameBuf"></param>
        /// <param name="TimeBuf"></param>
        /// <returns></returns>
        private Boolean SSR_Z_GetTaskInfo(Byte[] TaskCodeBuf, Byte[] TaskNameBuf, Byte[] TimeBuf)
        {
            TTASK aux;
            if (!Connected)
            {
                m_LastError = ER_NOT_CONNECTED;
                return false;
            }
            // When nothing has been loaded yet, the whole table is read on demand. A failed read
            // always reports ER_COMMAND, even when the read itself found no data.
            if (TaskSize == 0 || TaskBuffer == null)
            {
                if (!Z_ReadTaskInfo())
                {
                    m_LastError = ER_COMMAND;
                    return false;
                }
            }
            if (TaskSize == 0 || TaskBuffer == null)
            {

                m_LastError = ER_NO_DATA_FOUND;
                return false;
            }

            // Reaching the end of the loaded data returns ER_NO_DATA_FOUND, which is the signal
            // for a caller's loop to stop. The cursor is not reset here.
            if (cTaskBuffer >= TaskSize)
            {

                m_LastError = ER_NO_DATA_FOUND;
                return false;
            }

            // One TTASK is unmarshaled at the cursor, and the cursor then moves on by its
            // marshaled size. With a prefix and a struct size S, records are read at offsets 4,
            // 4+S, 4+2S and so on.
            aux = (TTASK)RawDeserialize(TaskBuffer, cTaskBuffer, typeof(TTASK));
            cTaskBuffer = cTaskBuffer + Marshal.SizeOf(aux);


            // The code field is limited to 5 bytes and then terminated, and the name is terminated
            // at MAX_TASK_NAME_LEN.
            System.Buffer.BlockCopy(aux.Code, 0, TaskCodeBuf, 0, 5);
            TaskCodeBuf[5] = 0;
            System.Buffer.BlockCopy(aux.Name, 0, TaskNameBuf, 0, MAX_TASK_NAME_LEN);
            TaskNameBuf[MAX_TASK_NAME_LEN] = 0;
            // Hours, minutes and seconds, two bytes each, are joined into one 6-byte HHMMSS
            // buffer.
            System.Buffer.BlockCopy(aux.Hour, 0, TimeBuf, 0, 2);
            System.Buffer.BlockCopy(aux.Minutes, 0, TimeBuf, 2, 2);
            System.Buffer.BlockCopy(aux.Seconds, 0, TimeBuf, 4, 2);

            m_LastError = ER_OK;
            return true;

        }
        /// <summary>
        /// get a task by task code
        /// </summary>
        /// <param name="TaskCode"></param>
        /// <param name="TaskName"></param>
        /// <param name="StdTime"></param>
        /// <returns></returns>
        public Boolean SSR_GetTask_JC(int TaskCode, ref string TaskName, ref string StdTime)
        {
            Byte[] TaskName2 = new Byte[31];
            Byte[] StdTime2 = new Byte[6];

            // Codes longer than five characters are rejected. A minus sign counts as a character,
            // so -1234 passes but 123456 does not.
            if (TaskCode.ToString().Length > 5)
            {
                m_LastError = ER_BAD_PARAM;
                return false;
            }

            m_LastError = Z_SSR_GetTask(TaskCode, TaskName2, StdTime2);
            if (ER_OK == m_LastError)
            {
                // The name is trimmed exactly as in SSR_GetAllTaskInfo_JC.
                TaskName = System.Text.Encoding.Default.GetString(TaskName2);
                if (TaskName.IndexOf("\x00") != -1)
                {
                    TaskName = TaskName.Remove(TaskName.IndexOf("\x00"));
                }


                TaskName = TaskName.Replace("¡\u0010S¡þÿÿÿE¥ÔuE¥ÔuÿŠ\u0001\u0010 â", "");
                int Pos = TaskName.IndexOf("\xFF");
                if (Pos != -1)
                {
                    TaskName = TaskName.Remove(Pos);
                }
                if ((Pos = TaskName.IndexOf(":\x75\xBF")) != -1)
                {
                    TaskName = TaskName.Remove(Pos);
                }

                // Unlike the list getter, this path does not strip NUL characters from the time,
                // so all six bytes come back.
                StdTime = System.Text.Encoding.Default.GetString(StdTime2);

                return true;
            }
            return false;
        }
        /// <summary>
        /// requests from the reader the task with the given task code
        /// </summary>
        /// <param name="TaskCode"></param>
        /// <param name="TaskName"></param>
        /// <param name="Time"></param>
        /// <returns></returns>
        private int Z_SSR_GetTask(int TaskCode, Byte[] TaskName, Byte[] Time)
        {
            UInt16 Command2 = 93;	// for request task info
            TTASK aux2 = new TTASK();
            // The same buffer holds the request and then the reply. It is two bytes larger than a
            // TTASK.
            Byte[] CommandBuffer2 = new Byte[Marshal.SizeOf(aux2) + 2];

            if (!Connected)
            {
                return ER_NOT_CONNECTED;
            }


            // The digits are written into a zeroed 10-byte array and read back as an Int64 from
            // its first 8 bytes. The first 6 bytes are then placed at offset 1, leaving byte 0 as
            // zero. For example, code 42 sends 0,'4','2',0,0,0,0.
            String tc = TaskCode.ToString();
            Byte[] tcb = new Byte[10];
            System.Buffer.BlockCopy(System.Text.Encoding.Default.GetBytes(tc), 0, tcb, 0, tc.Length);
            Int64 tcb2 = BitConverter.ToInt64(tcb, 0);
            System.Buffer.BlockCopy(BitConverter.GetBytes(tcb2), 0, CommandBuffer2, 1, 6);


            // Only ACK_OK is treated as success. Every other reply, including a missing task, ends
            // in ER_COMMAND.
            myInterface.SendCmd(ref Command2, CommandBuffer2, Marshal.SizeOf(aux2) + 2, 6, this.WaitTimeForACommand);
            if (Command2 == SD.ACK_OK)
            {
                // The reply overwrites CommandBuffer2 and is unmarshaled from offset 0.
                aux2 = (TTASK)RawDeserialize(CommandBuffer2, 0, typeof(TTASK));



                // Only the name and time are copied out; the code field of the reply is not used.
                System.Buffer.BlockCopy(aux2.Name, 0, TaskName, 0, MAX_TASK_NAME_LEN);

                TaskName[MAX_TASK_NAME_LEN] = 0;
                System.Buffer.BlockCopy(aux2.Hour, 0, Time, 0, 2);
                System.Buffer.BlockCopy(aux2.Minutes, 0, Time, 2, 2);
                System.Buffer.BlockCopy(aux2.Seconds, 0, Time, 4, 2);
                return ER_OK;
            }


            return ER_COMMAND;	// NORMAL
        }



        /// <summary>
        /// to write a task to the reader 
        /// </summary>
        /// <param name="TaskCode"></param>
        /// <param name="TaskName"></param>
        /// <param name="StdTime"></param>
        /// <returns></returns>
        public Boolean SSR_SetTask_JC(int TaskCode, String TaskName, String StdTime)
        {
            Byte[] TaskName2 = new Byte[31];
            Byte[] StdTime2 = new Byte[7];


            // A code of 0, a code longer than five characters, or a blank name is rejected.
            if ((TaskCode == 0 || TaskCode.ToString().Length > 5) || TaskName.Trim() == "")
            {
                m_LastError = ER_BAD_PARAM;
                return false;
            }
            // A time that is not blank must be exactly six characters after trimming, in HHMMSS
            // form.
            if (StdTime.Trim() != "")
            {

                if (StdTime.Trim().Length != 6)
                {
                    m_LastError = ER_BAD_PARAM;
                    return false;
                }
                int h, m, s;
                try
                {
                    // Non-numeric text makes int.Parse throw, and the catch turns that into
                    // ER_BAD_PARAM.
                    h = int.Parse(StdTime.Substring(0, 2));
                    m = int.Parse(StdTime.Substring(2, 2));
                    s = int.Parse(StdTime.Substring(4, 2));
                }
                catch
                {
                    m_LastError = ER_BAD_PARAM;
                    return false;
                }
                // Hours may go up to 99, while minutes and seconds are capped at 59. For example,
                // "013000" (1 h 30 m 0 s) passes, but "016000" fails because 60 minutes is out of
                // range.
                if (h < 0 || h > 99 || m < 0 || m > 59 || s < 0 || s > 59)
                {
                    m_LastError = ER_BAD_PARAM;
                    return false;
                }
            }
            else
            {
                // A blank time is stored on the device as zero hours, minutes and seconds.
                StdTime = "000000";
            }

            // The copy length is the character count, and it has to fit the 31-byte array,
            // otherwise BlockCopy throws. The six time digits fill bytes 0 to 5 of the 7-byte
            // array.
            System.Buffer.BlockCopy(System.Text.Encoding.Default.GetBytes(TaskName), 0, TaskName2, 0, TaskName.Length);
            System.Buffer.BlockCopy(System.Text.Encoding.Default.GetBytes(StdTime), 0, StdTime2, 0, StdTime.Length);

            m_LastError = Z_SSR_SetTask(TaskCode, TaskName2, StdTime2);
            if (ER_OK == m_LastError)
            {
                return true;
            }
            return false;
        }
        private int Z_SSR_SetTask(int TaskCode, Byte[] TaskName, Byte[] Time)
        {
            UInt16 Command2;
            Byte[] CommandBuffer2 = new Byte[7];

            TTASK aux2 = new TTASK();
            if (!Connected)
            {
                return ER_NOT_CONNECTED;
            }
            // The record sent to the device always carries PIN 0.
            aux2.PIN = 0;

            string s2 = TaskCode.ToString();
            Byte[] bs2 = System.Text.Encoding.Default.GetBytes(s2);
            System.Buffer.BlockCopy(bs2, 0, CommandBuffer2, 0, s2.Length);
            // aux2.Code is replaced by the 7-byte array holding the code's digits, which are
            // followed by zeros.
            aux2.Code = CommandBuffer2;
            // The caller's name buffer must be at least as long as the struct's Name field,
            // because that field's length sets the copy size.
            System.Buffer.BlockCopy(TaskName, 0, aux2.Name, 0, aux2.Name.Length);
            // The HHMMSS buffer is split into the three 2-byte time fields of the struct.
            System.Buffer.BlockCopy(Time, 0, aux2.Hour, 0, 2);
            System.Buffer.BlockCopy(Time, 2, aux2.Minutes, 0, 2);
            System.Buffer.BlockCopy(Time, 4, aux2.Seconds, 0, 2);

            // set cmd for task info writing
            Command2 = 94;	// for write task info
            Byte[] Data2 = new Byte[Marshal.SizeOf(aux2)];
            System.Buffer.BlockCopy(RawSerialize(aux2), 0, Data2, 0, Marshal.SizeOf(aux2));
            // The whole marshaled TTASK is the payload. Only an ACK_OK reply counts as written.
            myInterface.SendCmd(ref Command2, Data2, Marshal.SizeOf(aux2), Marshal.SizeOf(aux2), WaitTimeForACommand);


            if (Command2 != SD.ACK_OK)
            {
                return ER_COMMAND;	// normal
            }
            return ER_OK;
        }

        /// <summary>
        /// to delete a task from reader
        /// </summary>
        /// <param name="TaskCode"></param>
        /// <returns></returns>
        public Boolean SSR_DeleteTask_JC(int TaskCode)
        {
            // These are the same code checks used when a task is written.
            if ((TaskCode == 0 || TaskCode.ToString().Length > 5))
            {
                m_LastError = ER_BAD_PARAM;
                return false;
            }

            m_LastError = Z_SSR_DeleteTask(TaskCode);
            if (ER_OK == m_LastError)
            {
                return true;
            }
            return false;
        }
        private int Z_SSR_DeleteTask(int TaskCode)
        {
            UInt16 Command2 = 95;

            Byte[] CommandBuffer2 = new Byte[6];


            int RetLen2 = 0;

            if (!Connected)
            {
                return ER_NOT_CONNECTED;
            }


            // The digits go through the same Int64 round trip as in Z_SSR_GetTask, but here they
            // land at offset 0. For example, code 42 sends '4','2',0,0,0,0.
            String s2 = TaskCode.ToString();
            Byte[] bs2 = new Byte[10];
            System.Buffer.BlockCopy(System.Text.Encoding.Default.GetBytes(s2), 0, bs2, 0, s2.Length);
            Int64 a2 = BitConverter.ToInt64(bs2, 0);
            System.Buffer.BlockCopy(BitConverter.GetBytes(a2), 0, CommandBuffer2, 0, 6);

            RetLen2 = myInterface.SendCmd(ref Command2, CommandBuffer2, Marshal.SizeOf(a2) + 2, 6, WaitTimeForACommand);

            // The reply is mapped as in Z_SSR_DeleteJobNumber: ACK_ERROR with a 2-byte reply means
            // the task was not found.
            if (Command2 == SD.ACK_ERROR && RetLen2 == 2)
            {

                return ER_NO_DATA_FOUND;
            }
            if (Command2 == SD.ACK_OK)
            {

                return ER_OK;
            }
            return ER_COMMAND;	// normal
        }


        /// <summary>
        /// to clear all the tasks saved into the reader
        /// </summary>
        /// <returns></returns>
        public Boolean SSR_ClearAllTasks_JC()
        {
            if (!Z_ClearAllTasks())
            {
                return false;
            }
            return true;
        }
        public Boolean Z_ClearAllTasks()
        {
            UInt16 Command2;
            Command2 = 14;	// delete all items
            Byte[] CommandBuffer2 = new Byte[1];
            if (!Connected)
            {
                m_LastError = ER_NOT_CONNECTED;
                return false;
            }
            // The command is the same as for job numbers, but aimed at the task table. The cached
            // TaskBuffer and TaskSize are left as they are, so getters can still return old tasks
            // until ReadAllTaskID_JC runs again.
            UInt16 table = FCT_TASK;
            CommandBuffer2 = BitConverter.GetBytes(table);
            myInterface.SendCmd(ref Command2, CommandBuffer2, 1, 1, 3000 + WaitTimeForACommand);

            if (Command2 == SD.ACK_OK)
            {
                m_LastError = ER_OK;
                return true;
            }
            m_LastError = ER_COMMAND;	// normal
            return false;
        }

        /// <summary>
        /// read all the relations between jobs and projects
        /// </summary>
        /// <returns></returns>
        public Boolean ReadAllRelProjectJobNumberID_JC()
        {
            // Reloads RelProjJobNumbBuffer and resets its cursor, following the same pattern as
            // the task read.
            return Z_ReadRelProjectJobNumberInfo();

        }
        public Boolean Z_ReadRelProjectJobNumberInfo()
        {
            if (!Connected)
            {
                m_LastError = ER_NOT_CONNECTED;
                return false;
            }
            // This buffer, with its size and cursor, is separate from the task buffer, so both
            // tables can be loaded at once. It is allocated once at 6,291,456 bytes.
            if (RelProjJobNumbBufferLen == 0)
            {

                RelProjJobNumbBufferLen = 6291456;
                RelProjJobNumbBuffer = new byte[RelProjJobNumbBufferLen];
            }
            // set cmd for task info request
            UInt16 Command = 43;
            RelProjJobNumbBuffer[0] = FCT_RELPROJECTJOBNUMBERS;
            int controlSize = myInterface.ZEMBPRO_READDATA2(ref Command, RelProjJobNumbBuffer, RelProjJobNumbBufferLen, 1, BlockSize, WaitTimeFor1KData);
            if (Command == SD.ACK_OK && controlSize > 0)
            {

                // A successful reply has a 4-byte size prefix, so the cursor starts at 4.
                RelProjJobNumbSize = System.BitConverter.ToInt32(RelProjJobNumbBuffer, 0);
                cRelProjJobNumbBuffer = 4;
                m_LastError = ER_OK;
                return true;
            }
            // An ACK_ERROR with nothing read means there are no relations. Any other failure drops
            // through to the retry below.
            if (Command == SD.ACK_ERROR && controlSize == 0)
            {
                m_LastError = ER_NO_DATA_FOUND;
                return false;
            }

            // The fallback here mirrors Z_ReadTaskInfo: command 7 is retried with a 1000 ms wait,
            // and its records start at offset 0.
            Command = 7;
            controlSize = myInterface.ZEMBPRO_READDATA2(ref Command, RelProjJobNumbBuffer, RelProjJobNumbBufferLen, 1, BlockSize, 1000);

            int ret = controlSize;

            if (ret > 0)
            {
                RelProjJobNumbSize = ret;

                cRelProjJobNumbBuffer = 0;

                m_LastError = ER_OK;
                return true;
            }
            if (ret == 0)
            {

                m_LastError = ER_NO_DATA_FOUND;
                return false;
            }

            // A negative count from the retry is reported as ER_COMMAND.
            m_LastError = ER_COMMAND;
            return false;
        }



        /// <summary>
        /// read relations between jobs and projects
        /// </summary>
        /// <param name="ProjectCode"></param>
        /// <param name="JobNumberCode"></param>
        /// <returns></returns>
        public Boolean SSR_GetAllRelProjectJobNumberInfo_JC(ref String ProjectCode, ref String JobNumberCode)
        {
            // The project code has 9 bytes and the job number code has 13, so each can end in a
            // terminator.
            Byte[] PrjCode = new Byte[9];
            Byte[] JobCode = new Byte[13];

            // Each code is decoded and cut at its first NUL. When the call fails, both ref strings
            // are left unchanged and false is returned.
            if (SSR_Z_GetRelProjectJobNumberInfo(PrjCode, JobCode))
            {
                ProjectCode = System.Text.Encoding.Default.GetString(PrjCode);
                if (ProjectCode.IndexOf("\x00") != -1)
                {
                    ProjectCode = ProjectCode.Remove(ProjectCode.IndexOf("\x00"));
                }
                JobNumberCode = System.Text.Encoding.Default.GetString(JobCode);
                if (JobNumberCode.IndexOf("\x00") != -1)
                {
                    JobNumberCode = JobNumberCode.Remove(JobNumberCode.IndexOf("\x00"));
                }


                return true;
            }
            return false;
        }
        #endregion
    }
}
