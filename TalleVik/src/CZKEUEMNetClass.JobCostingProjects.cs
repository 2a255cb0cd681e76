/*
 * Sends job-costing commands to a connected device through myInterface and translates the replies
 * into results. One group deletes or clears profession and job-cost shortkeys. The other reads the
 * project list in bulk, walks it one record at a time, and fetches or stores a single project by
 * its numeric code. Each public method returns a bool and leaves its detailed code in m_LastError:
 * 1 is success, 0 is rejected input or no data, -1 is not connected, and -2 is a failed reply.
 * Project browsing shares ProjectBuffer, ProjectSize and the cursor cProjectBuffer across calls,
 * so ReadAllProjectID_JC starts a pass and repeated SSR_GetAllProjectInfo_JC calls consume it.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// Returns -1 when not connected, -2 when the reply command is anything but 0x7d0, and 1
        /// otherwise.
        /// </summary>
        private int Z_SSR_DeleteProfStateRule(int shortKeyID, int nStateID)
        {
            int nRes;
            if (!Connected) return -1;
            UInt16 CMD_COMMAND = 0xbcd;
            int index = 0;
            int keyNumber = 0;
            int datalen = 128;
            byte[] TESData = new byte[datalen];
            keyNumber = shortKeyID + 1;
            index = nStateID;
            System.Array.Copy(BitConverter.GetBytes(keyNumber), 0, TESData, 0, 4);
            System.Array.Copy(BitConverter.GetBytes(index), 0, TESData, 4, 4);
            // The 8-byte payload holds shortKeyID + 1 at offset 0 and nStateID at offset 4, both as
            // little-endian Int32. Only reply 0x7d0 counts as success; nRes is not checked.
            nRes = myInterface.SendCmd(ref CMD_COMMAND, TESData, 128, 8, 3000 + WaitTimeForACommand);
            if (CMD_COMMAND != 0x7d0)
            {
                return -2;
            }
            return 1;
        }

        /// <summary>
        /// Negative IDs fail with m_LastError 0 and never reach the device. Otherwise the private
        /// result is stored, and only 1 maps to true.
        /// </summary>
        public bool SSR_DeleteProfShortkey(int ShortKeyID)
        {
            if (ShortKeyID < 0)
            {
                m_LastError = 0;
                return false;
            }
            m_LastError = Z_SSR_DeleteProfShortKey(ShortKeyID);
            if (1 == m_LastError) return true;
            return false;
        }
        /// <summary>
        /// The device numbers shortkeys from 1, so the caller's zero-based ID is sent plus one: ID
        /// 0 goes out as the Int32 value 1 in a 4-byte payload.
        /// </summary>
        private int Z_SSR_DeleteProfShortKey(int nID)
        {
            int nRes;
            if (!Connected) return -1;
            UInt16 CMD_COMMAND = 0xbc3;
            nRes = myInterface.SendCmd(ref CMD_COMMAND, BitConverter.GetBytes(nID + 1), 0, 4, 4000 + WaitTimeForACommand);
            // A 0x7d1 reply with nRes 2 returns 0, which sets it apart from other failures (-2).
            // Both make the public wrapper return false.
            if (CMD_COMMAND == 0x7d1 && nRes == 2)
            {
                return 0;
            }
            if (CMD_COMMAND != 0x7d0)
            {
                return -2;
            }
            return 1;
        }
        /// <summary>
        /// Same flow as SSR_DeleteProfShortkey, but its private helper sends command 0xbd0 instead
        /// of 0xbc3.
        /// </summary>
        public bool SSR_DeleteJobCostShortkey(int ShortKeyID)
        {
            if (ShortKeyID < 0)
            {
                m_LastError = 0;
                return false;
            }
            m_LastError = Z_SSR_DeleteJobCostShortKey(ShortKeyID);
            if (1 == m_LastError) return true;
            return false;
        }
        private int Z_SSR_DeleteJobCostShortKey(int nID)
        {
            int nRes;
            UInt16 CMD_COMMAND;
            byte[] ShortkeyIDBuffer;
            if (!Connected) return -1;
            CMD_COMMAND = 0xbd0;
            ShortkeyIDBuffer = BitConverter.GetBytes(nID + 1);
            nRes = myInterface.SendCmd(ref CMD_COMMAND, ShortkeyIDBuffer, 0, 4, 4000 + WaitTimeForACommand);
            if (CMD_COMMAND == 0x7d1 && nRes == 2)
            {
                return 0;
            }
            if (CMD_COMMAND != 0x7d0)
            {
                return -2;
            }
            return 1;
        }
        /// <summary>
        /// Clears the profession shortkeys. It returns true only when the helper returns 1, and it
        /// takes no input to validate.
        /// </summary>
        public bool SSR_ClearProfShortkey()
        {
            m_LastError = Z_SSR_ClearProfShortKey();
            if (1 == m_LastError) return true;
            return false;
        }
        private int Z_SSR_ClearProfShortKey()
        {
            int nRes;
            if (!Connected) return -1;
            UInt16 CMD_COMMAND = 0xbc4;
            // The payload is a single fixed byte. Only the 0x7d0 reply command decides success,
            // and nRes is ignored.
            byte[] Buffer = new byte[1];
            Buffer[0] = 0x33;
            nRes = myInterface.SendCmd(ref CMD_COMMAND, Buffer, 1, 1, 3000 + WaitTimeForACommand);
            if (CMD_COMMAND != 0x7d0)
            {
                return -2;
            }
            return 1;
        }
        /// <summary>
        /// Job-cost twin of SSR_ClearProfShortkey that sends command 0xbd1 with the same one-byte
        /// payload.
        /// </summary>
        public bool SSR_ClearJobCostShortkey()
        {
            m_LastError = Z_SSR_ClearJobCostShortKey();
            if (1 == m_LastError) return true;
            return false;
        }
        private int Z_SSR_ClearJobCostShortKey()
        {
            int nRes;
            if (!Connected) return -1;
            UInt16 CMD_COMMAND = 0xbd1;
            byte[] Buffer = new byte[1];
            Buffer[0] = 0x33;
            nRes = myInterface.SendCmd(ref CMD_COMMAND, Buffer, 1, 1, 3000 + WaitTimeForACommand);
            if (CMD_COMMAND != 0x7d0)
            {
                return -2;
            }
            return 1;
        }
        /// <summary>
        /// Calling this again re-reads the list and resets the cursor. That is the only way to
        /// restart a pass once SSR_GetAllProjectInfo_JC has run out of records.
        /// </summary>
        public bool ReadAllProjectID_JC()
        {
            return Z_ReadProjectInfo();
        }
        /// <summary>
        /// Fills ProjectBuffer and sets ProjectSize and the start cursor cProjectBuffer. It tries
        /// command 0x28 first and falls back to command 7 unless the device reports an empty list.
        /// </summary>
        public bool Z_ReadProjectInfo()
        {
            int nRes;
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            // The buffer is allocated once, at 0x600000 bytes (6,291,456), and reused on later
            // reads.
            if (this.ProjectBufferLen == 0)
            {
                ProjectBufferLen = 0x600000;
                ProjectBuffer = new byte[ProjectBufferLen];
            }
            // The first byte of the request buffer tells the device which table to return.
            ProjectBuffer[0] = FCT_PROJECT;
            UInt16 CMD_COMMAND = 0x28;
            nRes = myInterface.ZEMBPRO_READDATA2(ref CMD_COMMAND, ProjectBuffer, ProjectBufferLen, 1, BlockSize, WaitTimeFor1KData);
            // On success the first 4 bytes hold ProjectSize and records begin at offset 4. Records
            // are later read while the cursor stays below ProjectSize.
            if (CMD_COMMAND == 0x7d0 && nRes > 0)
            {
                ProjectSize = BitConverter.ToInt32(ProjectBuffer, 0);
                cProjectBuffer = 4;
                m_LastError = 1;
                return true;
            }
            // A 0x7d1 reply with nothing read means no projects. It returns 0 without trying the
            // fallback.
            if (CMD_COMMAND == 0x7d1 && nRes == 0)
            {
                m_LastError = 0;
                return false;
            }
            // Fallback read with command 7: records start at offset 0, with no size prefix.
            CMD_COMMAND = 7;
            // The fallback uses a fixed 1000 timeout rather than WaitTimeFor1KData. Its result is
            // the byte count itself, so ProjectSize is nRes and no prefix is skipped.
            nRes = myInterface.ZEMBPRO_READDATA2(ref CMD_COMMAND, ProjectBuffer, ProjectBufferLen, 1, BlockSize, 1000);
            if (nRes > 0)
            {
                ProjectSize = nRes;
                cProjectBuffer = 0;
                m_LastError = 1;
                return true;
            }
            if (nRes == 0)
            {
                m_LastError = 0;
                return false;
            }
            m_LastError = -2;
            return false;
        }
        /// <summary>
        /// Each successful call yields the next project in the buffer, so a loop until false lists
        /// them all. The byte array sizes leave one spare byte after each field's width.
        /// </summary>
        public bool SSR_GetAllProjectInfo_JC(ref string ProjectCode, ref string ProjectName, ref string StartDate, ref string FinishDate)
        {
            byte[] bCode;
            byte[] bName;
            byte[] bStartDate;
            byte[] bFinishDate;
            int index;

            bCode = new byte[9];
            bName = new byte[41];
            bStartDate = new byte[11];
            bFinishDate = new byte[11];
            if (SSR_Z_GetProjectInfo(bCode, bName, bStartDate, bFinishDate))
            {
                // The device fields are zero-padded, so each string is cut at its first NUL.
                ProjectCode = Encoding.Default.GetString(bCode);
                index = ProjectCode.IndexOf("\0");
                if (index != -1)
                {
                    ProjectCode = ProjectCode.Remove(ProjectCode.IndexOf("\0"));
                }
                ProjectName = Encoding.Default.GetString(bName);
                index = ProjectName.IndexOf("\0");
                if (index != -1)
                {
                    ProjectName = ProjectName.Remove(ProjectName.IndexOf("\0"));
                }
                // The name is stripped of two fixed character sequences and then cut at the first
                // "E¥". This is the same cleanup SSR_GetProject_JC applies.
                ProjectName = ProjectName.Replace("ZKþÿÿÿE¥ÔuE¥Ôu¼z\u0001\u0010°â=\u0006°â=\u0006°â=\u0006", "").Replace("~ùþÿÿÿE¥ÔuE¥Ôu¼z\u0001\u0010Ðßo\u0005Ðßo\u0005Ðßo\u0005", "");

                index = ProjectName.IndexOf("E¥");
                if (index != -1)
                {
                    ProjectName = ProjectName.Remove(index);
                }
                // Dates have every NUL removed instead of being cut at the first one.
                StartDate = Encoding.Default.GetString(bStartDate);
                StartDate = StartDate.Replace("\0", "");
                FinishDate = Encoding.Default.GetString(bFinishDate);
                FinishDate = FinishDate.Replace("\0", "");
                return true;
            }
            return false;
        }
        /// <summary>
        /// Reads the record at cProjectBuffer and advances the cursor by one TPROJECT size. With
        /// record size S, the third call in primary mode reads at offset 4 + 2S.
        /// </summary>
        private bool SSR_Z_GetProjectInfo(byte[] bProjectCode, byte[] bProjectName, byte[] bStartDate, byte[] bFinishDate)
        {
            TPROJECT MyProject;
            if (!Connected)
            {
                m_LastError = -1;
                return false;
            }
            // The list is loaded lazily when nothing has been read yet. A failed load reports -2,
            // whatever code Z_ReadProjectInfo set.
            if ((ProjectSize == 0) || (ProjectBuffer == null))
            {
                if (!Z_ReadProjectInfo())
                {
                    m_LastError = -2;
                    return false;
                }
            }
            // A read that succeeded but left ProjectSize at 0 is treated as an empty list.
            if ((ProjectSize == 0) || (ProjectBuffer == null))
            {
                m_LastError = 0;
                return false;
            }
            // Once the cursor reaches ProjectSize, every later call returns false with 0, because
            // ProjectSize is nonzero and no re-read happens.
            if (cProjectBuffer < ProjectSize)
            {
                MyProject = (TPROJECT)(RawDeserialize(ProjectBuffer, cProjectBuffer, typeof(TPROJECT)));
                cProjectBuffer += Marshal.SizeOf(MyProject);
                // The code is 8 bytes and the name 0x28 (40) bytes. Each gets an explicit
                // terminator at index 8 or 40 of the caller's 9- and 41-byte arrays.
                Array.Copy(MyProject.Code, bProjectCode, 8);
                bProjectCode[8] = 0;
                Array.Copy(MyProject.Name, bProjectName, 0x28);
                bProjectName[40] = 0;
                // Only 10 date bytes are copied, so the last byte of each 11-byte array keeps the
                // zero it was allocated with.
                Array.Copy(MyProject.StartDate, bStartDate, 10);
                Array.Copy(MyProject.FinishDate, bFinishDate, 10);
                m_LastError = 1;
                return true;
            }
            m_LastError = 0;
            return false;
        }
        /// <summary>
        /// A null ProjectCode throws on Length. Other codes must parse as a long and be at most 8
        /// characters long.
        /// </summary>
        public bool SSR_GetProject_JC(string ProjectCode, ref string ProjectName, ref string StartDate, ref string FinishDate)
        {
            byte[] bName, bStartDate, bFinishDate;
            bName = new byte[41];
            bStartDate = new byte[11];
            bFinishDate = new byte[11];

            // Codes longer than 8 characters or not a number are rejected before long.Parse.
            if (ProjectCode.Length > 8 || !long.TryParse(ProjectCode, out _))
            {
                m_LastError = 0;
                return false;
            }
            // The code goes through long.Parse, so leading zeros are dropped: "00012" is looked up
            // as 12.
            m_LastError = Z_SSR_GetProject(long.Parse(ProjectCode), bName, bStartDate, bFinishDate);
            if (1 == m_LastError)
            {
                ProjectName = Encoding.Default.GetString(bName);
                if (ProjectName.IndexOf("\0") != -1)
                {
                    ProjectName = ProjectName.Remove(ProjectName.IndexOf("\0"));
                }

                ProjectName = ProjectName.Replace("ZKþÿÿÿE¥ÔuE¥Ôu¼z\u0001\u0010°â=\u0006°â=\u0006°â=\u0006", "");
                ProjectName = ProjectName.Replace("~ùþÿÿÿE¥ÔuE¥Ôu¼z\u0001\u0010Ðßo\u0005Ðßo\u0005Ðßo\u0005", "");
                int index = ProjectName.IndexOf("E¥");
                if (index != -1)
                {
                    ProjectName = ProjectName.Remove(index);
                }


                StartDate = Encoding.Default.GetString(bStartDate);
                StartDate = StartDate.Replace("\0", "");
                FinishDate = Encoding.Default.GetString(bFinishDate);
                FinishDate = FinishDate.Replace("\0", "");
                return true;
            }
            return false;
        }
        /// <summary>
        /// Returns -1 when not connected and -2 on any reply other than 0x7d0. Otherwise it fills
        /// the three arrays from the reply and returns 1.
        /// </summary>
        private int Z_SSR_GetProject(long ProjectCode, byte[] bName, byte[] bStartDate, byte[] bFinishDate)
        {
            UInt16 CMD_COMMAND;
            if (!Connected) return -1;
            CMD_COMMAND = 0x6b;
            TPROJECT MyProject = new TPROJECT();
            // The buffer holds a full TPROJECT plus 70 spare bytes. It carries the request out and
            // is read back as the reply.
            byte[] buffer = new byte[Marshal.SizeOf(MyProject) + 70];
            // The code's decimal digits are written starting at offset 1, and offset 0 is left
            // zero.
            System.Array.Copy(Encoding.Default.GetBytes(ProjectCode.ToString()), 0, buffer, 1, ProjectCode.ToString().Length);
            // 0x4e (78) bytes of the buffer are sent, and the SendCmd return value is not checked.
            myInterface.SendCmd(ref CMD_COMMAND, buffer, Marshal.SizeOf(MyProject) + 70, 0x4e, WaitTimeForACommand);
            if (CMD_COMMAND != 0x7d0) return -2;
            // The reply record is read from offset 0 of the same buffer.
            MyProject = (TPROJECT)RawDeserialize(buffer, 0, typeof(TPROJECT));
            Array.Copy(MyProject.Name, bName, 0x28);
            bName[40] = 0;
            Array.Copy(MyProject.StartDate, bStartDate, 10);
            Array.Copy(MyProject.FinishDate, bFinishDate, 10);
            return 1;
        }

        /// <summary>
        /// Checks and normalises the inputs, encodes them into fixed-size arrays, and passes them
        /// with the numeric code to Z_SSR_SetProject, whose result becomes m_LastError.
        /// </summary>
        public bool SSR_SetProject_JC(string ProjectCode, string ProjectName, string StartDate, string FinishDate)
        {
            string strDate, strMonth;
            byte[] bName;
            byte[] bStartDate;
            byte[] bFinishDate;

            bName = new byte[41];
            bStartDate = new byte[11];
            bFinishDate = new byte[11];
            // An empty code, "0", more than 8 characters or not a number is rejected with
            // m_LastError 0. A null code throws on Length.
            if (((ProjectCode == string.Empty) || (ProjectCode == "0")) || (ProjectCode.Length > 8) || !long.TryParse(ProjectCode, out _))
            {
                m_LastError = 0;
                return false;
            }
            // The name must be non-blank and encode to at most 41 bytes, the size of bName.
            if (ProjectName.Trim() == "" || Encoding.Default.GetByteCount(ProjectName) > bName.Length)
            {
                m_LastError = 0;
                return false;
            }
            // A non-blank date must be 8–10 characters after trimming. The untrimmed text is
            // parsed with the current culture, and any parse error returns 0.
            if (StartDate.Trim() != "")
            {
                if ((StartDate.Trim().Length < 8) || (StartDate.Trim().Length > 10))
                {
                    m_LastError = 0;
                    return false;
                }
                try
                {
                    // The date is re-emitted as day-month-year with hyphens and two-digit day and
                    // month. Day 5 of month 3 becomes "05-03-" followed by the four-digit year.
                    DateTime time = DateTime.Parse(StartDate);
                    if (time.Day.ToString().Length == 1)
                    {
                        strDate = "0" + time.Day.ToString();
                    }
                    else
                    {
                        strDate = time.Day.ToString();
                    }
                    if (time.Month.ToString().Length == 1)
                    {
                        strMonth = "0" + time.Month.ToString();
                    }
                    else
                    {
                        strMonth = time.Month.ToString();
                    }
                    StartDate = strDate + "-" + strMonth + "-" + time.Year.ToString();
                }
                catch
                {
                    m_LastError = 0;
                    return false;
                }
            }
            else
            {
                // A blank start date defaults to today, in the same day-month-year form.
                if (DateTime.Now.Day.ToString().Length == 1)
                    strDate = "0" + DateTime.Now.Day.ToString().ToString();
                else
                    strDate = DateTime.Now.Day.ToString();
                if (DateTime.Now.Month.ToString().Length == 1)
                    strMonth = "0" + DateTime.Now.Month.ToString();
                else
                    strMonth = DateTime.Now.Month.ToString();

                StartDate = strDate + "-" + strMonth + "-" + DateTime.Now.Year.ToString();
            }

            // The finish date follows the same rules, and the same default of today, as the start
            // date.
            if (FinishDate.Trim() != "")
            {
                if ((FinishDate.Trim().Length < 8) || (FinishDate.Trim().Length > 10))
                {
                    m_LastError = 0;
                    return false;
                }
                try
                {
                    DateTime time2 = DateTime.Parse(FinishDate);
                    if (time2.Day.ToString().Length == 1)
                    {
                        strDate = "0" + time2.Day.ToString();
                    }
                    else
                    {
                        strDate = time2.Day.ToString();
                    }
                    if (time2.Month.ToString().Length == 1)
                    {
                        strMonth = "0" + time2.Month.ToString();
                    }
                    else
                    {
                        strMonth = time2.Month.ToString();
                    }
                    FinishDate = strDate + "-" + strMonth + "-" + time2.Year.ToString();
                }
                catch
                {
                    m_LastError = 0;
                    return false;
                }
            }
            else
            {
                if (DateTime.Now.Day.ToString().Length == 1)
                    strDate = "0" + DateTime.Now.Day.ToString();
                else
                    strDate = DateTime.Now.Day.ToString();
                if (DateTime.Now.Month.ToString().Length == 1)
                    strMonth = "0" + DateTime.Now.Month.ToString();
                else
                    strMonth = DateTime.Now.Month.ToString();

                FinishDate = strDate + "-" + strMonth + "-" + DateTime.Now.Year.ToString();
            }

            Array.Copy(Encoding.Default.GetBytes(ProjectName), bName, Encoding.Default.GetByteCount(ProjectName));
            // The date strings are digits and hyphens, so the character count used here equals the
            // byte count: 10 bytes for a four-digit year, which fits the 11-byte arrays.
            Array.Copy(Encoding.Default.GetBytes(StartDate), bStartDate, StartDate.Length);
            Array.Copy(Encoding.Default.GetBytes(FinishDate), bFinishDate, FinishDate.Length);
            // The code is re-parsed, so leading zeros are dropped before sending, as in
            // SSR_GetProject_JC.
            m_LastError = Z_SSR_SetProject(long.Parse(ProjectCode), bName, bStartDate, bFinishDate);
            if (1 == m_LastError)
            {
                return true;
            }
            return false;
        }
    }
}
