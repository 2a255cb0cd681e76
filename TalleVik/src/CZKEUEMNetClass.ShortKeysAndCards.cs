/*
 * Sends configuration and maintenance commands to a connected device through myInterface: it sets
 * short-key records, deletes logs up to a given time, writes fingerprint templates to a card,
 * empties a card and clears data. Setting a short key builds a record, then reads the device's
 * whole key table with command 86. It checks each stored record for a clash and sends the new
 * record with command 85 only if none clashes. Devices whose version string sorts below
 * NewShortKeyVersion take a parallel path that uses the TOldShortKey layout and clashCheckOld. The
 * public bool methods store the int status of their private helpers in m_LastError, so callers
 * read the failure reason there after a false return.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        /// <summary>
        /// Version threshold compared with the device's version string by string.Compare, so the
        /// choice of record layout follows string ordering, not numeric ordering.
        /// </summary>
        private const string NewShortKeyVersion = VER620;

        /// <summary>
        /// Returns a Return code as int. For an auto-change key, sShortKeyParameter must hold seven
        /// hour/minute pairs separated by ':' or ';', giving 14 tokens. Fewer tokens throw
        /// IndexOutOfRangeException and non-numeric tokens throw FormatException, because no
        /// parsing here is guarded.
        /// </summary>
        private int Z_SSR_SetShortKey(int iKeyID, int iFunType, int iStatusCode, string sStatusName, int iAutochange, string sShortKeyParameter)
        {
            int Hour1, Min1, Hour2, Min2, Hour3, Min3, Hour4, Min4, Hour5, Min5, Hour6, Min6, Hour7, Min7;

            TShortKey ShortKeyTable = new TShortKey();
            if (!Connected)
                return (int)Return.DB_NOTCONNECT;
            // The version test comes after the connection test, so a disconnected device reports
            // DB_NOTCONNECT on either path.
            if (string.Compare(version, NewShortKeyVersion) < 0)
                return Z_SSR_SetOldShortKey(iKeyID, iFunType, iStatusCode, sStatusName, iAutochange, sShortKeyParameter);

            if (iFunType == (int)KEYTYPE.KEY_AUTOCHANGEATTSTATE)
            {
                // Both separators split the string alike, so "8:30;12:00;..." yields
                // "8","30","12","00" and so on, and token 2k is hour k+1 while token 2k+1 is its
                // minute.
                string[] pSplit = sShortKeyParameter.Split(':', ';');
                Hour1 = int.Parse(pSplit[0]);
                Min1 = int.Parse(pSplit[1]);
                Hour2 = int.Parse(pSplit[2]);
                Min2 = int.Parse(pSplit[3]);
                Hour3 = int.Parse(pSplit[4]);
                Min3 = int.Parse(pSplit[5]);
                Hour4 = int.Parse(pSplit[6]);
                Min4 = int.Parse(pSplit[7]);
                Hour5 = int.Parse(pSplit[8]);
                Min5 = int.Parse(pSplit[9]);
                Hour6 = int.Parse(pSplit[10]);
                Min6 = int.Parse(pSplit[11]);
                Hour7 = int.Parse(pSplit[12]);
                Min7 = int.Parse(pSplit[13]);
                // Hours may not exceed 23 and minutes may not exceed 59. Any negative
                // value rejects the whole key before anything is read from or sent to the device.
                if (Hour1 < 0 || Hour1 > 23 || Min1 < 0 || Min1 > 59 || Hour2 < 0 || Hour2 > 23 || Min2 < 0 || Min2 > 59 || Hour3 < 0 || Hour3 > 23 || Min3 < 0 || Min3 > 59 || Hour4 < 0 || Hour4 > 23 || Min4 < 0 || Min4 > 59 || Hour5 < 0 || Hour5 > 23 || Min5 < 0 || Min5 > 59 || Hour6 < 0 || Hour6 > 23 || Min6 < 0 || Min6 > 59 || Hour7 < 0 || Hour7 > 23 || Min7 < 0 || Min7 > 59)
                    return (int)Return.DB_PARAERROR;

                // The byte casts keep only the low 8 bits, so an iKeyID of 257 is stored as key 1.
                ShortKeyTable.keyID = (byte)iKeyID;
                ShortKeyTable.keyFun = (byte)iFunType;
                ShortKeyTable.stateCode = (byte)iStatusCode;
                // The name is encoded with the system default encoding and cut to the field's
                // length, so a name longer than stateName loses its trailing bytes.
                byte[] StateNameBytes = System.Text.Encoding.Default.GetBytes(sStatusName);
                Array.Copy(StateNameBytes, ShortKeyTable.stateName, Math.Min(StateNameBytes.Length, ShortKeyTable.stateName.Length));
                ShortKeyTable.autochange = (byte)iAutochange;
                // Each time is packed as hour*100+minute, e.g. 8:30 becomes 830 and 23:59 becomes
                // 2359, which fits a ushort. A time of 0:00 packs to 0, which clashCheck treats as
                // an empty slot.
                ShortKeyTable.Time1 = (ushort)(Hour1 * 100 + Min1);
                ShortKeyTable.Time2 = (ushort)(Hour2 * 100 + Min2);
                ShortKeyTable.Time3 = (ushort)(Hour3 * 100 + Min3);
                ShortKeyTable.Time4 = (ushort)(Hour4 * 100 + Min4);
                ShortKeyTable.Time5 = (ushort)(Hour5 * 100 + Min5);
                ShortKeyTable.Time6 = (ushort)(Hour6 * 100 + Min6);
                ShortKeyTable.Time7 = (ushort)(Hour7 * 100 + Min7);
            }
            else
            {
                // Keys of any other function get only ID and function. stateCode becomes 255
                // through the unchecked cast of -1, and the name, auto-change flag and times keep
                // their defaults.
                ShortKeyTable.keyID = (byte)iKeyID;
                ShortKeyTable.keyFun = (byte)iFunType;
                ShortKeyTable.stateCode = unchecked((byte)(-1));
            }

            ushort nParams = 86;

            TShortKey TempShortKey = new TShortKey();
            byte[] ShortKeyData = new byte[5120];
            int nCount = 0;
            int pnUpLoadSize = 0;

            // nParams carries command 86 in and the reply code out. The reply must be 2000 before
            // the buffer is trusted.
            pnUpLoadSize = myInterface.ZEMBPRO_READDATA(ref nParams, ShortKeyData, 5120, 0, BlockSize, 1000 + WaitTimeFor1KData);
            if (nParams != 2000)
                return (int)Return.DB_DATAARRAYERROR;

            // The upload is a 4-byte header followed by whole records. With record size S, an
            // upload of 4+3S bytes yields three records, and any remainder means a malformed
            // table.
            if ((pnUpLoadSize - 4) % Marshal.SizeOf(TempShortKey) != 0)
                return (int)Return.DB_DATAARRAYERROR;
            nCount = (pnUpLoadSize - 4) / Marshal.SizeOf(TempShortKey);

            // Checking happens before anything is written, so a key that conflicts with any record
            // of the table leaves the device table unchanged and returns DB_PARAERROR.
            for (int i = 0; i < nCount; i++)
            {
                // Each record is read at offset 4+i*S, skipping the header. The candidate is
                // passed as setItem and the stored record as shortKeyTable, which matters because
                // clashCheck picks its rules from setItem's function.
                TempShortKey = (TShortKey)RawDeserialize(ShortKeyData, 4 + i * Marshal.SizeOf(TempShortKey), typeof(TShortKey));
                if (clashCheck(TempShortKey, ShortKeyTable, 1))
                    return (int)Return.DB_PARAERROR;
            }

            // RawSerialize's output is copied into a buffer of exactly one record's marshalled
            // size, so only those bytes go out with command 85.
            byte[] bypData = new byte[Marshal.SizeOf(TempShortKey)];
            Array.Copy(RawSerialize(ShortKeyTable), bypData, Marshal.SizeOf(TempShortKey));

            nParams = 85;
            myInterface.SendCmd(ref nParams, bypData, Marshal.SizeOf(TempShortKey), Marshal.SizeOf(TempShortKey), WaitTimeForACommand);
            if (nParams == 2000)
                return (int)Return.DB_SUCCESS;

            return (int)Return.DB_DATAARRAYERROR;
        }

        /// <summary>
        /// Same flow as Z_SSR_SetShortKey, but it uses the TOldShortKey layout, so record size,
        /// offsets and the count all come from that struct. It checks the connection itself because
        /// it is also reached directly from the version branch.
        /// </summary>
        private int Z_SSR_SetOldShortKey(int iKeyID, int iFunType, int iStatusCode, string sStatusName, int iAutochange, string sShortKeyParameter)
        {
            int Hour1, Min1, Hour2, Min2, Hour3, Min3, Hour4, Min4, Hour5, Min5, Hour6, Min6, Hour7, Min7;

            TOldShortKey ShortKeyTable = new TOldShortKey();
            if (!Connected)
                return (int)Return.DB_NOTCONNECT;

            if (iFunType == (int)KEYTYPE.KEY_AUTOCHANGEATTSTATE)
            {
                string[] pSplit = sShortKeyParameter.Split(':', ';');
                Hour1 = int.Parse(pSplit[0]);
                Min1 = int.Parse(pSplit[1]);
                Hour2 = int.Parse(pSplit[2]);
                Min2 = int.Parse(pSplit[3]);
                Hour3 = int.Parse(pSplit[4]);
                Min3 = int.Parse(pSplit[5]);
                Hour4 = int.Parse(pSplit[6]);
                Min4 = int.Parse(pSplit[7]);
                Hour5 = int.Parse(pSplit[8]);
                Min5 = int.Parse(pSplit[9]);
                Hour6 = int.Parse(pSplit[10]);
                Min6 = int.Parse(pSplit[11]);
                Hour7 = int.Parse(pSplit[12]);
                Min7 = int.Parse(pSplit[13]);
                if (Hour1 < 0 || Hour1 > 23 || Min1 < 0 || Min1 > 59 || Hour2 < 0 || Hour2 > 23 || Min2 < 0 || Min2 > 59 || Hour3 < 0 || Hour3 > 23 || Min3 < 0 || Min3 > 59 || Hour4 < 0 || Hour4 > 23 || Min4 < 0 || Min4 > 59 || Hour5 < 0 || Hour5 > 23 || Min5 < 0 || Min5 > 59 || Hour6 < 0 || Hour6 > 23 || Min6 < 0 || Min6 > 59 || Hour7 < 0 || Hour7 > 23 || Min7 < 0 || Min7 > 59)
                    return (int)Return.DB_PARAERROR;

                ShortKeyTable.keyID = (byte)iKeyID;
                ShortKeyTable.keyFun = (byte)iFunType;
                ShortKeyTable.stateCode = (byte)iStatusCode;
                byte[] StateNameBytes = System.Text.Encoding.Default.GetBytes(sStatusName);
                Array.Copy(StateNameBytes, ShortKeyTable.stateName, Math.Min(StateNameBytes.Length, ShortKeyTable.stateName.Length));
                ShortKeyTable.autochange = (byte)iAutochange;
                ShortKeyTable.Time1 = (ushort)(Hour1 * 100 + Min1);
                ShortKeyTable.Time2 = (ushort)(Hour2 * 100 + Min2);
                ShortKeyTable.Time3 = (ushort)(Hour3 * 100 + Min3);
                ShortKeyTable.Time4 = (ushort)(Hour4 * 100 + Min4);
                ShortKeyTable.Time5 = (ushort)(Hour5 * 100 + Min5);
                ShortKeyTable.Time6 = (ushort)(Hour6 * 100 + Min6);
                ShortKeyTable.Time7 = (ushort)(Hour7 * 100 + Min7);
            }
            else
            {
                ShortKeyTable.keyID = (byte)iKeyID;
                ShortKeyTable.keyFun = (byte)iFunType;
                ShortKeyTable.stateCode = unchecked((byte)(-1));
            }

            ushort nParams = 86;

            TOldShortKey TempShortKey = new TOldShortKey();
            byte[] ShortKeyData = new byte[5120];
            int nCount = 0;
            int pnUpLoadSize = 0;

            pnUpLoadSize = myInterface.ZEMBPRO_READDATA(ref nParams, ShortKeyData, 5120, 0, BlockSize, 1000 + WaitTimeFor1KData);
            if (nParams != 2000)
                return (int)Return.DB_DATAARRAYERROR;

            // The old layout has the same 4-byte header before the records, so the same
            // divisibility test applies with the old record size.
            if ((pnUpLoadSize - 4) % Marshal.SizeOf(TempShortKey) != 0)
                return (int)Return.DB_DATAARRAYERROR;
            nCount = (pnUpLoadSize - 4) / Marshal.SizeOf(TempShortKey);

            for (int i = 0; i < nCount; i++)
            {
                TempShortKey = (TOldShortKey)RawDeserialize(ShortKeyData, 4 + i * Marshal.SizeOf(TempShortKey), typeof(TOldShortKey));
                // A clash with any stored record stops the loop and returns DB_PARAERROR before
                // command 85 is sent.
                if (clashCheckOld(TempShortKey, ShortKeyTable, 1))
                    return (int)Return.DB_PARAERROR;
            }

            byte[] bypData = new byte[Marshal.SizeOf(TempShortKey)];
            Array.Copy(RawSerialize(ShortKeyTable), bypData, Marshal.SizeOf(TempShortKey));

            nParams = 85;
            myInterface.SendCmd(ref nParams, bypData, Marshal.SizeOf(TempShortKey), Marshal.SizeOf(TempShortKey), WaitTimeForACommand);
            if (nParams == 2000)
                return (int)Return.DB_SUCCESS;
            return (int)Return.DB_DATAARRAYERROR;
        }

        /// <summary>
        /// Returns true when storing setItem would conflict with the stored record shortKeyTable.
        /// Callers pass Num as 1, which means one comparison; a Num of zero or less returns false
        /// without comparing anything.
        /// </summary>
        public bool clashCheck(TShortKey shortKeyTable, TShortKey setItem, int Num)
        {
            // An auto-change candidate clashes with a different key that has the same state code.
            // Stored keys set through the non-auto branch carry 255, so an iStatusCode of 255
            // matches them.
            if (setItem.keyFun == (int)KEYTYPE.KEY_AUTOCHANGEATTSTATE)
            {
                for (int i = 0; i < Num; i++)
                {
                    if (setItem.keyID != shortKeyTable.keyID && setItem.stateCode == shortKeyTable.stateCode)
                        return true;

                    // Schedule clashes are checked only between two auto-change keys with
                    // different IDs when both have a nonzero auto-change flag.
                    if (setItem.keyID != shortKeyTable.keyID && shortKeyTable.keyFun == (int)KEYTYPE.KEY_AUTOCHANGEATTSTATE && setItem.keyFun == (int)KEYTYPE.KEY_AUTOCHANGEATTSTATE && setItem.autochange != 0 && shortKeyTable.autochange != 0)
                    {
                        // A slot clashes when both times are equal and nonzero. For example, 830
                        // against 830 in slot 3 clashes, but 0 against 0 does not, so 0:00 never
                        // counts as a conflict. Slots are compared only by position: 830 in slot 1
                        // against 830 in slot 2 is no clash.
                        if (setItem.Time1 != 0 && shortKeyTable.Time1 != 0 && setItem.Time1 == shortKeyTable.Time1 || setItem.Time2 != 0 && shortKeyTable.Time2 != 0 && setItem.Time2 == shortKeyTable.Time2 || setItem.Time3 != 0 && shortKeyTable.Time3 != 0 && setItem.Time3 == shortKeyTable.Time3 || setItem.Time4 != 0 && shortKeyTable.Time4 != 0 && setItem.Time4 == shortKeyTable.Time4 || setItem.Time5 != 0 && shortKeyTable.Time5 != 0 && setItem.Time5 == shortKeyTable.Time5 || setItem.Time6 != 0 && shortKeyTable.Time6 != 0 && setItem.Time6 == shortKeyTable.Time6 || (setItem.Time7 != 0 && shortKeyTable.Time7 != 0 && setItem.Time7 == shortKeyTable.Time7))
                            return true;
                    }
                }
                return false;
            }

            // Any stored prefix key with another ID conflicts, so only one key ID can hold the
            // prefix function. Rewriting the same key ID passes.
            if (setItem.keyFun == (int)KEYTYPE.KEY_PREFIX)
            {
                for (int i = 0; i < Num; i++)
                {
                    if (shortKeyTable.keyFun == (int)KEYTYPE.KEY_PREFIX && setItem.keyID != shortKeyTable.keyID)
                        return true;
                }
                return false;
            }
            else if (setItem.keyFun == (int)KEYTYPE.KEY_CHANGEATTSTATE)
            {
                for (int i = 0; i < Num; i++)
                {
                    if (shortKeyTable.keyFun == (int)KEYTYPE.KEY_CHANGEATTSTATE && setItem.keyID != shortKeyTable.keyID)
                        return true;
                }
                return false;
            }
            // Any other function type never clashes, so duplicates of those functions are
            // accepted.
            return false;
        }

        /// <summary>
        /// Same rules as clashCheck for the old layout, written with early continue statements.
        /// Each continue skips the rest of the tests for that record, which matches the guards in
        /// clashCheck.
        /// </summary>
        public bool clashCheckOld(TOldShortKey shortKeyTable, TOldShortKey setItem, int Num)
        {
            if (setItem.keyFun == (int)KEYTYPE.KEY_AUTOCHANGEATTSTATE)
            {
                for (int i = 0; i < Num; i++)
                {
                    if (setItem.keyID != shortKeyTable.keyID && setItem.stateCode == shortKeyTable.stateCode)
                        return true;
                    if (setItem.keyID == shortKeyTable.keyID)
                        continue;

                    if (shortKeyTable.keyFun != (int)KEYTYPE.KEY_AUTOCHANGEATTSTATE)
                        continue;

                    if (setItem.keyFun != (int)KEYTYPE.KEY_AUTOCHANGEATTSTATE || setItem.autochange == 0 || shortKeyTable.autochange == 0)
                        continue;

                    if (setItem.Time1 != 0 && shortKeyTable.Time1 != 0 && setItem.Time1 == shortKeyTable.Time1 || setItem.Time2 != 0 && shortKeyTable.Time2 != 0 && setItem.Time2 == shortKeyTable.Time2 || setItem.Time3 != 0 && shortKeyTable.Time3 != 0 && setItem.Time3 == shortKeyTable.Time3 || setItem.Time4 != 0 && shortKeyTable.Time4 != 0 && setItem.Time4 == shortKeyTable.Time4 || setItem.Time5 != 0 && shortKeyTable.Time5 != 0 && setItem.Time5 == shortKeyTable.Time5 || setItem.Time6 != 0 && shortKeyTable.Time6 != 0 && setItem.Time6 == shortKeyTable.Time6 || (setItem.Time7 != 0 && shortKeyTable.Time7 != 0 && setItem.Time7 == shortKeyTable.Time7))
                        return true;
                }
                return false;
            }

            if (setItem.keyFun == (int)KEYTYPE.KEY_PREFIX)
            {
                for (int i = 0; i < Num; i++)
                {
                    if (shortKeyTable.keyFun == (int)KEYTYPE.KEY_PREFIX && setItem.keyID != shortKeyTable.keyID)
                        return true;
                }
                return false;
            }

            if (setItem.keyFun == (int)KEYTYPE.KEY_CHANGEATTSTATE)
            {
                for (int i = 0; i < Num; i++)
                {
                    if (shortKeyTable.keyFun == (int)KEYTYPE.KEY_CHANGEATTSTATE && setItem.keyID != shortKeyTable.keyID)
                        return true;
                }
                return false;
            }

            return false;
        }

        /// <summary>
        /// Expects the layout "yyyy-MM-dd HH:mm:ss" by position: year at 0–3, month 5–6, day 8–9,
        /// hour 11–12, minute 14–15 and second 17–18. Separator characters are not checked, and
        /// anything after index 18 is ignored.
        /// </summary>
        public bool SSR_DelLogByTime_Spa(string Time)
        {
            int iYear, iMonth, iMinute, iHour, iDay, iSecond;

            // The length check comes first so that every Substring call below stays within the
            // string.
            if (Time.Length < 19)
            {
                m_LastError = (int)Return.DB_PARAERROR;
                return false;
            }
            iMonth = int.Parse(Time.Substring(5, 2));
            iDay = int.Parse(Time.Substring(8, 2));
            iHour = int.Parse(Time.Substring(11, 2));
            iMinute = int.Parse(Time.Substring(14, 2));
            iSecond = int.Parse(Time.Substring(17, 2));
            iYear = int.Parse(Time.Substring(0, 4));

            // The year must be between 1900 and 2100 and the date must exist. Failures are reported
            // through m_LastError with a false return, not by throwing.
            if (iSecond > 59 || iMinute > 59 || iHour > 23 || iMonth < 1 || iMonth > 12 || iYear < 1900 || iYear > 2100 || iDay < 1 || iDay > DateTime.DaysInMonth(iYear, iMonth))
            {
                m_LastError = (int)Return.DB_PARAERROR;
                return false;
            }
            m_LastError = Z_SSR_DelLogByTime(iYear, iMonth, iDay, iHour, iMinute, iSecond);
            if (m_LastError != (int)Return.DB_SUCCESS)
                return false;
            return true;

        }

        /// <summary>
        /// Converts the six fields to a DateTime, encodes it with EncodeTime into a 4-byte value
        /// and sends it as the payload of CMD_SSR_DELLOGBYTIME.
        /// </summary>
        private int Z_SSR_DelLogByTime(int iYear, int iMonth, int iDay, int iHour, int iMinute, int iSecond)
        {
            ushort Command;
            DateTime ConvertTime;
            Command = (ushort)IResultCmd.CMD_SSR_DELLOGBYTIME;
            if (Connected)
            {
                ConvertTime = new DateTime(iYear, iMonth, iDay, iHour, iMinute, iSecond);
                uint iEncodeTime = EncodeTime(ConvertTime);
                byte[] data = new byte[4];
                // BitConverter writes the value in machine byte order, and Marshal.SizeOf of a
                // uint is 4, so all four bytes are sent.
                Array.Copy(BitConverter.GetBytes(iEncodeTime), data, 4);
                myInterface.SendCmd(ref Command, data, Marshal.SizeOf(iEncodeTime), Marshal.SizeOf(iEncodeTime), WaitTimeForACommand);
                // Command is replaced by the device's reply, and only 2000 counts as success.
                if (Command != 2000)
                    return (int)Return.DB_DATAARRAYERROR;
                else
                    return (int)Return.DB_SUCCESS;
            }
            return (int)Return.DB_NOTCONNECT;

        }

        /// <summary>
        /// Packs up to four fingerprint templates for one enroll number. buffer is a 12-byte header
        /// of four 3-byte slots at offsets 0, 3, 6 and 9, each holding a 2-byte length and a 1-byte
        /// finger index. bufEx holds the template bytes back to back in slot order.
        /// </summary>
        public bool WriteCard(int dwMachineNumber, int dwEnrollNumber, int dwFingerIndex1, byte[] TmpData1, int dwFingerIndex2, byte[] TmpData2, int dwFingerIndex3, byte[] TmpData3, int dwFingerIndex4, byte[] TmpData4)
        {
            byte[] buffer = new byte[12];
            byte[] bufEx = new byte[4096];
            int BufferLength = 0, nLength;

            // A null first template returns false without touching m_LastError. A first template
            // whose length is not positive leaves BufferLength at 0, which skips all later
            // templates but still calls Z_MFWrite with an empty header.
            if (TmpData1 != null)
            {
                if (Z_FPTempLength(TmpData1, out nLength) == (int)Return.DB_SUCCESS)
                {
                    // Only the low two bytes of the int length are kept. On a little-endian
                    // machine a length of 500 becomes 0xF4 0x01.
                    Array.Copy(BitConverter.GetBytes(nLength), buffer, 2);
                    buffer[2] = (byte)dwFingerIndex1;
                    Array.Copy(TmpData1, bufEx, nLength);
                    BufferLength += nLength;
                }
            }
            else
                return false;

            // Templates 2 to 4 need only the first template to have been accepted. A rejected
            // template leaves its slot zero and does not stop the later ones, so slot 2 may be
            // empty while slot 3 is filled.
            if (BufferLength != 0 && Z_FPTempLength(TmpData2, out nLength) == (int)Return.DB_SUCCESS)
            {
                Array.Copy(BitConverter.GetBytes(nLength), 0, buffer, 3, 2);

                buffer[5] = (byte)dwFingerIndex2;

                // Each template is appended at the running offset. With lengths 500 and 600,
                // template 2 occupies bufEx bytes 500 to 1099 and BufferLength becomes 1100.
                Array.Copy(TmpData2, 0, bufEx, BufferLength, nLength);
                BufferLength += nLength;
            }

            if (BufferLength != 0 && Z_FPTempLength(TmpData3, out nLength) == (int)Return.DB_SUCCESS)
            {
                Array.Copy(BitConverter.GetBytes(nLength), 0, buffer, 6, 2);
                buffer[8] = (byte)dwFingerIndex3;
                Array.Copy(TmpData3, 0, bufEx, BufferLength, nLength);
                BufferLength += nLength;
            }

            if (BufferLength != 0 && Z_FPTempLength(TmpData4, out nLength) == (int)Return.DB_SUCCESS)
            {
                Array.Copy(BitConverter.GetBytes(nLength), 0, buffer, 9, 2);
                buffer[11] = (byte)dwFingerIndex4;
                Array.Copy(TmpData4, 0, bufEx, BufferLength, nLength);
                BufferLength += nLength;
            }
            m_LastError = Z_MFWrite(dwEnrollNumber, buffer, bufEx);

            if (m_LastError == (int)Return.DB_SUCCESS)
            {
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Derives the length from BiokeyTemplateLength and treats only a positive result as valid.
        /// nLength is set even on failure.
        /// </summary>
        private int Z_FPTempLength(byte[] bytTmp, out int nLength)
        {
            nLength = BiokeyTemplateLength(bytTmp);
            if (nLength > 0)
                return (int)Return.DB_SUCCESS;
            else
                return (int)Return.DB_PARAERROR;
        }

        /// <summary>
        /// Builds the payload as the enroll number, the 12-byte slot header, then the template
        /// bytes. The data goes first through ZEMBPRO_SENDDATA, and CMD_MF_WRITEFP is then sent
        /// with no data of its own.
        /// </summary>
        private int Z_MFWrite(int idwEnrollNumber, byte[] byCardPKInfo, byte[] byFingerZipData)
        {

            ushort nParams;
            byte[] TmpData;
            int Result = 0;
            nParams = (ushort)IResultCmd.CMD_MF_WRITEFP;
            TmpData = new byte[4110];
            int TotalSize = 0, UploadSize = 0;
            if (Connected)
            {
                // The enroll number uses 2 bytes when m_PINWidth is 5 or less, and 4 bytes
                // otherwise, so the header begins at offset 2 or 4.
                if (m_PINWidth <= 5)
                {
                    Array.Copy(BitConverter.GetBytes(idwEnrollNumber), TmpData, 2);
                    UploadSize = 2;
                }
                else
                {
                    Array.Copy(BitConverter.GetBytes(idwEnrollNumber), TmpData, 4);
                    UploadSize = 4;
                }
                // Reads the four lengths back from the slot header at offsets 0, 3, 6 and 9 as
                // little-endian ushorts, matching WriteCard's layout. With lengths 500 and 600 and
                // two empty slots, TotalSize is 1100.
                TotalSize = BitConverter.ToUInt16(byCardPKInfo, 0) + BitConverter.ToUInt16(byCardPKInfo, 3) + BitConverter.ToUInt16(byCardPKInfo, 6) + BitConverter.ToUInt16(byCardPKInfo, 9);

                Array.Copy(byCardPKInfo, 0, TmpData, UploadSize, 12);
                Array.Copy(byFingerZipData, 0, TmpData, UploadSize + 12, TotalSize);
            }
            else
                return (int)Return.DB_NOTCONNECT;
            // If the bulk send fails, the command is never sent and the error is
            // DB_DATAARRAYERROR.
            if (myInterface.ZEMBPRO_SENDDATA(TmpData, UploadSize + 12 + TotalSize, 2500))
                Result = myInterface.SendCmd(ref nParams, TmpData, 0, 0, 1000);
            else
                return (int)Return.DB_DATAARRAYERROR;
            // An acknowledged reply wins over Result. Otherwise Result is mapped: 2 returns a raw
            // 0, 1 returns DB_MEMORYERROR, 4 returns DB_TIMEOUT, and any other value returns
            // DB_DATAARRAYERROR.
            if ((nParams == (int)IResultCmd.CMD_ACK_OK))
            {
                return (int)Return.DB_SUCCESS;
            }
            else if (Result == 2)
                return 0;
            else if (Result == 1)
                return (int)Return.DB_MEMORYERROR;
            else if (Result == 4)
                return (int)Return.DB_TIMEOUT;
            else
                return (int)Return.DB_DATAARRAYERROR;
        }

        public bool EmptyCard(int dwMachineNumber)
        {
            m_LastError = Z_MFEmpty();
            if (m_LastError == (int)Return.DB_SUCCESS)
                return true;
            return false;
        }

        /// <summary>
        /// Sends CMD_MF_EMPTY with no payload and maps the reply and Result the same way as
        /// Z_MFWrite.
        /// </summary>
        private int Z_MFEmpty()
        {
            ushort Command;
            int Result;

            Command = (ushort)IResultCmd.CMD_MF_EMPTY;
            if (Connected)
            {
                Result = myInterface.SendCmd(ref Command, null, 0, 0, WaitTimeForACommand);
                if (Command == (int)IResultCmd.CMD_ACK_OK)
                    return (int)Return.DB_SUCCESS;
                if (Result == 2)
                    return 0;
                if (Result == 1)
                    return (int)Return.DB_MEMORYERROR;
                if (Result == 4)
                    return (int)Return.DB_TIMEOUT;
                return (int)Return.DB_DATAARRAYERROR;
            }
            return (int)Return.DB_NOTCONNECT;
        }

        /// <summary>
        /// m_NeedRefresh is set only after Z_ClearDataEx reports DB_SUCCESS, so a failed clear
        /// leaves the flag as it was.
        /// </summary>
        public bool ClearData(int dwMachineNumber, int DataFlag)
        {
            m_LastError = Z_ClearDataEx(DataFlag);
            if (m_LastError != (int)Return.DB_SUCCESS)
                return false;
            m_NeedRefresh = true;
            return true;

        }
    }
}
