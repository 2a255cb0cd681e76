/*
 * Converts string input for projects and job numbers into fixed-size byte records and sends them
 * through myInterface with a numeric command code, treating a reply code of 2000 as success.
 * Public _JC methods validate their arguments and delegate to private Z_ helpers that do the
 * packing and sending. Outcomes are reported through m_LastError: 1 for success, 0 for rejected
 * input or no data, -1 when not Connected, and -2 when the command fails. Listing job numbers is
 * stateful. Z_ReadJobNumberInfo fills the shared JobNumberBuffer and sets JobNumberSize and the
 * cursor cJobNumberBuffer. Each later SSR_GetAllJobNumberInfo_JC call then returns the record at
 * the cursor and advances it.
 */
namespace TalleVik {
    public partial class CZKEUEMNetClass {

        /// <summary>
        /// Packs a TPROJECT with PIN 0 and sends it as command 108, returning 1 when the reply code
        /// is 2000, -2 for any other reply and -1 when not connected.
        /// </summary>
        private int Z_SSR_SetProject(long code, byte[] name, byte[] startDate, byte[] finishDate) {
            ushort CommandCode = 108;
            // Scratch buffer for the code's decimal text. Code 42 becomes the bytes of "42"
            // followed by zeros, so the copy into Project.Code is zero-padded.
            byte[] ProjectCode = new byte[10];
            if (!Connected) {
                return -1;
            }
            TPROJECT Project = new TPROJECT();
            Project.PIN = 0;
            string codeText = code.ToString();
            System.Text.Encoding encoding = System.Text.Encoding.Default;
            System.Array.Copy(encoding.GetBytes(codeText), ProjectCode, codeText.Length);
            System.Array.Copy(ProjectCode, Project.Code, Project.Code.Length);
            // name, startDate and finishDate must each be at least as long as the matching
            // TPROJECT field, because the copy length is taken from the field.
            System.Array.Copy(name, Project.Name, Project.Name.Length);
            System.Array.Copy(startDate, Project.StartDate, Project.StartDate.Length);
            System.Array.Copy(finishDate, Project.FinishDate, Project.FinishDate.Length);
            // The whole marshalled record size is passed as both length arguments to SendCmd.
            int cbData = System.Runtime.InteropServices.Marshal.SizeOf(Project);
            int cbDataSize = System.Runtime.InteropServices.Marshal.SizeOf(Project);
            byte[] pData = new byte[System.Runtime.InteropServices.Marshal.SizeOf(Project)];
            byte[] serialized = RawSerialize(Project);
            System.Array.Copy(serialized, pData, System.Runtime.InteropServices.Marshal.SizeOf(Project));
            myInterface.SendCmd(ref CommandCode, pData, cbData, cbDataSize, WaitTimeForACommand);
            // SendCmd takes CommandCode by ref and replaces it with the reply code, so this checks
            // the peer's answer rather than the request.
            if (CommandCode != 2000) {
                return -2;
            }
            return 1;
        }

        public bool SSR_DeleteProject_JC(string ProjectCode) {
            // Rejects an empty code, "0", codes longer than 8 characters and codes that are not a
            // number with last error 0.
            if (ProjectCode == string.Empty || ProjectCode == "0" || ProjectCode.ToString().Length > 8 || !long.TryParse(ProjectCode, out _)) {
                m_LastError = 0;
                return false;
            }
            // long.Parse cannot fail here, because TryParse already accepted the same string.
            m_LastError = Z_SSR_DeleteProject(long.Parse(ProjectCode));
            // Only status 1 counts as success. Statuses 0, -1 and -2 stay in m_LastError for the
            // caller to inspect.
            if (m_LastError == 1) {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Sends command 109 with the code as decimal text in an 8-byte zero-padded buffer. The
        /// caller's 8-character limit keeps the copy inside that buffer.
        /// </summary>
        private int Z_SSR_DeleteProject(long code) {
            ushort command = 109;
            byte[] pData = new byte[8];
            if (!Connected) {
                return -1;
            }
            byte[] codeBytes = System.Text.Encoding.Default.GetBytes(code.ToString());
            System.Array.Copy(codeBytes, pData, code.ToString().Length);
            int result = myInterface.SendCmd(ref command, pData, 8, 8, WaitTimeForACommand);
            if (command == 2000) {
                return 1;
            }
            // A 2001 reply together with a SendCmd result of 2 is reported as 0, which is distinct
            // from the generic failure -2.
            if (command == 2001 && result == 2) {
                return 0;
            }
            return -2;
        }

        /// <summary>
        /// Returns Z_ClearAllProjects' result unchanged. m_LastError has already been set by that
        /// call.
        /// </summary>
        public bool SSR_ClearAllProjects_JC() {
            if (Z_ClearAllProjects()) {
                return true;
            }
            return false;
        }

        public bool Z_ClearAllProjects() {
            ushort command = 14;
            if (!Connected) {
                m_LastError = -1;
                return false;
            }
            // FCT_PROJECT selects which kind of data command 14 clears. BitConverter yields two
            // bytes in machine byte order, but only one byte is sent, which is the low byte on
            // little-endian machines.
            ushort function = (ushort)FCT_PROJECT;
            byte[] data = System.BitConverter.GetBytes(function);
            // The timeout is 3000 larger than the usual command wait, giving a bulk clear more
            // time.
            myInterface.SendCmd(ref command, data, 1, 1, 3000 + WaitTimeForACommand);
            if (command != 2000) {
                m_LastError = -2;
                return false;
            }
            m_LastError = 1;
            return true;
        }

        /// <summary>
        /// Reloads JobNumberBuffer and resets the cursor, so the next SSR_GetAllJobNumberInfo_JC
        /// call starts again from the first record.
        /// </summary>
        public bool ReadAllJobNumberID_JC() {
            return Z_ReadJobNumberInfo();
        }

        /// <summary>
        /// Fetches all job number records into JobNumberBuffer in one read. It tries command 41
        /// first and falls back to command 7, and on success sets JobNumberSize and the starting
        /// offset cJobNumberBuffer.
        /// </summary>
        public bool Z_ReadJobNumberInfo() {
            int readCount;
            ushort command;
            if (!Connected) {
                m_LastError = -1;
                return false;
            }
            // The buffer is allocated once, at 0x600000 = 6,291,456 bytes, and later calls reuse
            // and overwrite it.
            if (JobNumberBufferLen == 0) {
                JobNumberBufferLen = 0x600000;
                JobNumberBuffer = new byte[JobNumberBufferLen];
            }
            command = 41;
            // The first byte carries the FCT_JOBNUMBER selector for command 41. The reply is
            // written into the same buffer, and its first four bytes are read as JobNumberSize.
            JobNumberBuffer[0] = FCT_JOBNUMBER;
            readCount = myInterface.ZEMBPRO_READDATA2(ref command, JobNumberBuffer, JobNumberBufferLen, 1, BlockSize * 16, WaitTimeFor1KData);
            if (command == 2000 && readCount > 0) {
                JobNumberSize = System.BitConverter.ToInt32(JobNumberBuffer, 0);
                // Records start after the 4-byte size prefix.
                cJobNumberBuffer = 4;
                m_LastError = 1;
                return true;
            }
            // A 2001 reply with nothing read means there are no records. This returns 0 without
            // trying the fallback command.
            if (command == 2001 && readCount == 0) {
                m_LastError = 0;
                return false;
            }
            // Fallback read with command 7, a 1000 timeout and plain BlockSize chunks. Here the
            // byte count read becomes JobNumberSize and there is no prefix, so the cursor starts
            // at 0.
            command = 7;
            readCount = myInterface.ZEMBPRO_READDATA2(ref command, JobNumberBuffer, JobNumberBufferLen, 1, BlockSize, 1000);
            if (readCount > 0) {
                JobNumberSize = readCount;
                cJobNumberBuffer = 0;
                m_LastError = 1;
                return true;
            }
            if (readCount == 0) {
                m_LastError = 0;
                return false;
            }
            m_LastError = -2;
            return false;
        }

        /// <summary>
        /// Returns the next job number from the loaded list as strings. Callers loop until it
        /// returns false, which happens once the cursor reaches JobNumberSize or no data could be
        /// loaded.
        /// </summary>
        public bool SSR_GetAllJobNumberInfo_JC(ref string JobNumberCode, ref string JobNumberName, ref int Units, ref string StartDate, ref string FinishDate) {
            // Each array is one byte longer than the field copied into it, so the code and name
            // always end with a zero byte.
            byte[] codeBytes = new byte[13];
            byte[] nameBytes = new byte[41];
            byte[] startBytes = new byte[11];
            byte[] finishBytes = new byte[11];
            if (!SSR_Z_GetJobNumberInfo(codeBytes, nameBytes, ref Units, startBytes, finishBytes)) {
                return false;
            }
            JobNumberCode = System.Text.Encoding.Default.GetString(codeBytes);
            // The text is cut at the first NUL, because the zero padding decodes into "\0"
            // characters.
            if (JobNumberCode.IndexOf("\0") != -1) {
                JobNumberCode = JobNumberCode.Remove(JobNumberCode.IndexOf("\0"));
            }
            JobNumberName = System.Text.Encoding.Default.GetString(nameBytes);
            if (JobNumberName.IndexOf("\0") != -1) {
                JobNumberName = JobNumberName.Remove(JobNumberName.IndexOf("\0"));
            }
            // A fixed literal is stripped from the name, and the name is then cut at its first
            // "E¥", so nothing from that marker onward reaches the caller.
            JobNumberName = JobNumberName.Replace("e×u\u001F$ ŽþÿÿÿE¥ÔuE¥ÔuÏƒ\u0001\u00100â4\u0006", "");
            int garbageIndex = JobNumberName.IndexOf("E¥");
            if (garbageIndex != -1) {
                JobNumberName = JobNumberName.Remove(garbageIndex);
            }
            StartDate = System.Text.Encoding.Default.GetString(startBytes);
            // Dates have every NUL removed rather than being cut at the first one.
            StartDate = StartDate.Replace("\0", "");
            FinishDate = System.Text.Encoding.Default.GetString(finishBytes);
            FinishDate = FinishDate.Replace("\0", "");
            return true;
        }

        /// <summary>
        /// Copies the record at cJobNumberBuffer into the caller's arrays and advances the cursor.
        /// The caller's arrays must hold at least 13, 41, 11 and 11 bytes.
        /// </summary>
        private bool SSR_Z_GetJobNumberInfo(byte[] code, byte[] name, ref int units, byte[] startDate, byte[] finishDate) {
            if (Connected == false) {
                m_LastError = -1;
                return false;
            }
            // The first call with no loaded data triggers a load. A failed load is reported as -2,
            // replacing whatever status Z_ReadJobNumberInfo set.
            if ((JobNumberSize == 0 || JobNumberBuffer == null) && Z_ReadJobNumberInfo() == false) {
                m_LastError = -2;
                return false;
            }
            // Reached only after a load attempt that ended with no data, so 0 here means the list
            // is empty.
            if (JobNumberSize == 0 || JobNumberBuffer == null) {
                m_LastError = 0;
                return false;
            }
            // Each call consumes one TJOBNUMBER of marshalled size. Once the cursor reaches
            // JobNumberSize every call returns false with status 0, until ReadAllJobNumberID_JC
            // reloads the data.
            if (cJobNumberBuffer < JobNumberSize) {
                TJOBNUMBER tJOBNUMBER = (TJOBNUMBER)RawDeserialize(JobNumberBuffer, cJobNumberBuffer, typeof(TJOBNUMBER));
                cJobNumberBuffer += System.Runtime.InteropServices.Marshal.SizeOf(tJOBNUMBER);
                System.Array.Copy(tJOBNUMBER.Code, code, 12);
                // A terminator is written after the 12 code bytes and the 40 name bytes. The dates
                // get 10 bytes, and their eleventh byte stays as the caller allocated it.
                code[12] = 0;
                System.Array.Copy(tJOBNUMBER.Name, name, 40);
                name[40] = 0;
                units = (int)tJOBNUMBER.Units;
                System.Array.Copy(tJOBNUMBER.StartDate, startDate, 10);
                System.Array.Copy(tJOBNUMBER.FinishDate, finishDate, 10);
                m_LastError = 1;
                return true;
            }
            m_LastError = 0;
            return false;
        }

        /// <summary>
        /// Looks up one job number by its code, which must be at most 12 characters and parse as a
        /// long. It returns the name, units and dates with the same NUL trimming and name cleanup
        /// as the list reader.
        /// </summary>
        public bool SSR_GetJobNumber_JC(string JobNumberCode, ref string JobNumberName, ref int Units, ref string StartDate, ref string FinishDate) {
            byte[] nameBytes = new byte[41];
            int units = 0;
            byte[] startBytes = new byte[11];
            byte[] finishBytes = new byte[11];
            if (JobNumberCode.Length > 12 || !long.TryParse(JobNumberCode, out _)) {
                m_LastError = 0;
                return false;
            }
            m_LastError = Z_SSR_GetJobNumber(long.Parse(JobNumberCode), nameBytes, ref units, startBytes, finishBytes);
            if (m_LastError != 1) {
                return false;
            }
            JobNumberName = System.Text.Encoding.Default.GetString(nameBytes);
            if (JobNumberName.IndexOf("\0") != -1) {
                JobNumberName = JobNumberName.Remove(JobNumberName.IndexOf("\0"));
            }
            JobNumberName = JobNumberName.Replace("e×u\u001F$ ŽþÿÿÿE¥ÔuE¥ÔuÏƒ\u0001\u00100â4\u0006", "");
            int garbageIndex = JobNumberName.IndexOf("E¥");
            if (garbageIndex != -1) {
                JobNumberName = JobNumberName.Remove(garbageIndex);
            }
            // Units is assigned only after a successful lookup, so on failure the caller's value
            // is left unchanged.
            Units = units;
            StartDate = System.Text.Encoding.Default.GetString(startBytes);
            StartDate = StartDate.Replace("\0", "");
            FinishDate = System.Text.Encoding.Default.GetString(finishBytes);
            FinishDate = FinishDate.Replace("\0", "");
            return true;
        }

        /// <summary>
        /// Sends command 96 for one code and decodes the reply as a TJOBNUMBER. It returns 1 on a
        /// 2000 reply, -2 otherwise and -1 when not connected.
        /// </summary>
        private int Z_SSR_GetJobNumber(long code, byte[] name, ref int units, byte[] startDate, byte[] finishDate) {
            ushort command = 96;
            TJOBNUMBER tJOBNUMBER = new TJOBNUMBER();
            int size = System.Runtime.InteropServices.Marshal.SizeOf(tJOBNUMBER);
            // The buffer has 100 spare bytes beyond the record. The request and the reply share
            // it, and 112 is passed as the second size argument.
            byte[] buffer = new byte[size + 100];
            if (!Connected) {
                return -1;
            }
            byte[] codeBytes = System.Text.Encoding.Default.GetBytes(code.ToString());
            // The code text starts at offset 1, leaving byte 0 as zero.
            System.Array.Copy(codeBytes, 0, buffer, 1, code.ToString().Length);
            myInterface.SendCmd(
                ref command,
                buffer,
                System.Runtime.InteropServices.Marshal.SizeOf(tJOBNUMBER) + 100,
                112,
                WaitTimeForACommand);
            if (command != 2000) {
                return -2;
            }
            // The reply is read back from offset 0 of the same buffer that carried the request.
            tJOBNUMBER = (TJOBNUMBER)RawDeserialize(buffer, 0, typeof(TJOBNUMBER));
            System.Array.Copy(tJOBNUMBER.Name, name, 40);
            name[40] = 0;
            units = (int)tJOBNUMBER.Units;
            System.Array.Copy(tJOBNUMBER.StartDate, startDate, 10);
            System.Array.Copy(tJOBNUMBER.FinishDate, finishDate, 10);
            return 1;
        }

        /// <summary>
        /// Validates and normalises the inputs, then stores the job number through
        /// Z_SSR_SetJobNumber. It returns true only when that call yields status 1.
        /// </summary>
        public bool SSR_SetJobNumber_JC(string JobNumberCode, string JobNumberName, string Units, string StartDate, string FinishDate) {
            int units = 0;
            byte[] nameBytes = new byte[41];
            byte[] startBytes = new byte[11];
            byte[] finishBytes = new byte[11];
            // Last error 0 marks rejected input: an empty code, "0", a code over 12 characters or
            // not a number, a blank name or one over 41 bytes, units over 7 characters or not an
            // integer, or a date that fails the checks below.
            if (JobNumberCode == string.Empty
                || JobNumberCode == "0"
                || JobNumberCode.ToString().Length > 12
                || !long.TryParse(JobNumberCode, out _)
                || JobNumberName.Trim() == ""
                || System.Text.Encoding.Default.GetByteCount(JobNumberName) > nameBytes.Length)
            {
                m_LastError = 0;
                return false;
            }
            // The 7-character limit applies to the trimmed text. int.Parse then rejects anything
            // that is not an integer through the catch below.
            if (Units.Trim().Length > 7)
            {
                m_LastError = 0;
                return false;
            }
            try
            {
                units = int.Parse(Units);
            }
            catch
            {
                m_LastError = 0;
                return false;
            }
            // A non-blank date must be 8 to 10 characters after trimming and parse as a DateTime
            // under the current culture. It is rewritten as zero-padded day-month-year, so day 7
            // of month 3 becomes "07-03-" followed by the year.
            if (StartDate.Trim() != "")
            {
                if (StartDate.Trim().Length < 8 || StartDate.Trim().Length > 10)
                {
                    m_LastError = 0;
                    return false;
                }
                try
                {
                    System.DateTime dateTime = System.DateTime.Parse(StartDate);
                    string day;
                    if (dateTime.Day.ToString().Length == 1)
                    {
                        day = "0" + dateTime.Day.ToString();
                    }
                    else
                    {
                        day = dateTime.Day.ToString();
                    }
                    string month;
                    if (dateTime.Month.ToString().Length == 1)
                    {
                        month = "0" + dateTime.Month.ToString();
                    }
                    else
                    {
                        month = dateTime.Month.ToString();
                    }
                    StartDate = string.Concat(new string[]
                    {
                        day,
                        "-",
                        month,
                        "-",
                        dateTime.Year.ToString()
                    });
                }
                catch
                {
                    m_LastError = 0;
                    return false;
                }
            }
            else
            {
                // A blank start date is replaced with today's date in the same dd-MM-yyyy form.
                string[] dayParts;
                if (System.DateTime.Now.Day.ToString().Length == 1)
                {
                    dayParts = new string[]
                    {
                        "0",
                        System.DateTime.Now.Day.ToString().ToString(),
                        "-"
                    };
                }
                else
                {
                    dayParts = new string[]
                    {
                        System.DateTime.Now.Day.ToString(),
                        "-"
                    };
                }
                string dayText = string.Concat(dayParts);
                string monthText;
                if (System.DateTime.Now.Month.ToString().Length == 1)
                {
                    monthText = "0" + System.DateTime.Now.Month.ToString();
                }
                else
                {
                    monthText = System.DateTime.Now.Month.ToString();
                }
                StartDate = string.Concat(new string[]
                {
                    dayText,
                    monthText,
                    "-",
                    System.DateTime.Now.Year.ToString()
                });
            }
            // The finish date follows the same rules as the start date: 8 to 10 characters,
            // culture-based parsing, dd-MM-yyyy output, and today's date when blank.
            if (FinishDate.Trim() != "")
            {
                if (FinishDate.Trim().Length < 8 || FinishDate.Trim().Length > 10)
                {
                    m_LastError = 0;
                    return false;
                }
                try
                {
                    System.DateTime dateTime2 = System.DateTime.Parse(FinishDate);
                    string day;
                    if (dateTime2.Day.ToString().Length == 1)
                    {
                        day = "0" + dateTime2.Day.ToString();
                    }
                    else
                    {
                        day = dateTime2.Day.ToString();
                    }
                    string month;
                    if (dateTime2.Month.ToString().Length == 1)
                    {
                        month = "0" + dateTime2.Month.ToString();
                    }
                    else
                    {
                        month = dateTime2.Month.ToString();
                    }
                    FinishDate = string.Concat(new string[]
                    {
                        day,
                        "-",
                        month,
                        "-",
                        dateTime2.Year.ToString()
                    });
                }
                catch
                {
                    m_LastError = 0;
                    return false;
                }
            }
            else
            {
                // Builds today's date the same way as for a blank start date.
                string[] dayParts;
                if (System.DateTime.Now.Day.ToString().Length == 1)
                {
                    dayParts = new string[]
                    {
                        "0",
                        System.DateTime.Now.Day.ToString().ToString(),
                        "-"
                    };
                }
                else
                {
                    dayParts = new string[]
                    {
                        System.DateTime.Now.Day.ToString(),
                        "-"
                    };
                }
                string dayText = string.Concat(dayParts);
                string monthText;
                if (System.DateTime.Now.Month.ToString().Length == 1)
                {
                    monthText = "0" + System.DateTime.Now.Month.ToString();
                }
                else
                {
                    monthText = System.DateTime.Now.Month.ToString();
                }
                FinishDate = string.Concat(new string[]
                {
                    dayText,
                    monthText,
                    "-",
                    System.DateTime.Now.Year.ToString()
                });
            }
            byte[] nameData = System.Text.Encoding.Default.GetBytes(JobNumberName);
            // The encoded bytes are copied into fixed buffers of 41 and 11 bytes. The zero tail of
            // each buffer terminates the field.
            System.Array.Copy(nameData, nameBytes, nameData.Length);
            byte[] startData = System.Text.Encoding.Default.GetBytes(StartDate);
            // The copy length is the character count, which equals the byte count because the
            // normalised date is only digits and dashes.
            System.Array.Copy(startData, startBytes, StartDate.Length);
            byte[] finishData = System.Text.Encoding.Default.GetBytes(FinishDate);
            System.Array.Copy(finishData, finishBytes, FinishDate.Length);
            // long.Parse is safe here because TryParse accepted the code during validation.
            m_LastError = Z_SSR_SetJobNumber(long.Parse(JobNumberCode), nameBytes, units, startBytes, finishBytes);
            if (m_LastError == 1)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Packs a TJOBNUMBER with PIN 0, the code as zero-padded decimal text and the given
        /// fields, and sends it as command 97. It returns 1 on a 2000 reply.
        /// </summary>
        private int Z_SSR_SetJobNumber(long code, byte[] name, int units, byte[] startDate, byte[] finishDate) {
            ushort command = 97;
            // Scratch buffer for the code text. The caller's 12-character limit keeps the copy
            // inside its 14 bytes.
            byte[] codeBuffer = new byte[14];
            if (Connected == false) {
                return -1;
            }
            TJOBNUMBER tJOBNUMBER = new TJOBNUMBER();
            tJOBNUMBER.PIN = 0;
            string codeText = code.ToString();
            byte[] bytes = System.Text.Encoding.Default.GetBytes(codeText);
            System.Array.Copy(bytes, codeBuffer, codeText.Length);
            System.Array.Copy(codeBuffer, tJOBNUMBER.Code, tJOBNUMBER.Code.Length);
            // name, startDate and finishDate must be at least as long as the matching TJOBNUMBER
            // fields, since those fields set the copy length.
            System.Array.Copy(name, tJOBNUMBER.Name, tJOBNUMBER.Name.Length);
            tJOBNUMBER.Units = (uint)units;
            System.Array.Copy(startDate, tJOBNUMBER.StartDate, tJOBNUMBER.StartDate.Length);
            System.Array.Copy(finishDate, tJOBNUMBER.FinishDate, tJOBNUMBER.FinishDate.Length);
            // The full marshalled record is sent, with its size given as both length arguments.
            int cbData = System.Runtime.InteropServices.Marshal.SizeOf(tJOBNUMBER);
            int cbDataSize = System.Runtime.InteropServices.Marshal.SizeOf(tJOBNUMBER);
            byte[] pData = new byte[System.Runtime.InteropServices.Marshal.SizeOf(tJOBNUMBER)];
            byte[] serialized = RawSerialize(tJOBNUMBER);
            System.Array.Copy(serialized, pData, System.Runtime.InteropServices.Marshal.SizeOf(tJOBNUMBER));
            myInterface.SendCmd(ref command, pData, cbData, cbDataSize, WaitTimeForACommand);
            if (command != 2000) {
                return -2;
            }
            return 1;
        }

        /// <summary>
        /// Applies the same input checks as project deletion but allows up to 12 characters. It
        /// returns true only when status 1 comes back.
        /// </summary>
        public bool SSR_DeleteJobNumber_JC(string JobNumberCode) {
            if (JobNumberCode == string.Empty || JobNumberCode == "0" || JobNumberCode.ToString().Length > 12 || !long.TryParse(JobNumberCode, out _)) {
                m_LastError = 0;
                return false;
            }
            m_LastError = Z_SSR_DeleteJobNumber(long.Parse(JobNumberCode));
            if (m_LastError != 1) {
                return false;
            }
            return true;
        }

    }
}
