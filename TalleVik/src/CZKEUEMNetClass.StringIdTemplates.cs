/*
 * Deletes users and finger templates on a connected device, reads templates from a cached buffer
 * or from the device, and writes templates either directly or into batch buffers. Each public
 * method copies the enrollment number into a 24-byte zero-filled PIN buffer, which SSR_GetPIN1
 * turns into a numeric id sent as an unsigned 16-bit value. The private SSR_Z_ helpers return
 * status codes, and the public methods store them in m_LastError, returning true only when it is
 * 1. Successful writes and deletions set m_NeedRefresh. Reads use the Buffer, TmpBuffer and
 * TmpSize cache when it is present, and writes append to TmpOpBuf and TmpsBuf when IsBatchUpdate
 * is set.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        #region Operating user data in "pri.dat"

        /// <summary>
        /// Returns -1 when not connected, and 0 when SSR_GetPIN1 yields -1 or the device replies
        /// 2001. It returns 1 on a 2000 reply and -2 on any other reply.
        /// </summary>
        private int SSR_Z_DelUser(byte[] PIN)
        {
            int nPIN = 0;
            ushort nCmdID = 18;
            byte[] IntToBuf = new byte[2];
            SSR_TUser info = new SSR_TUser();
            if (!Connected)
            {
                return -1;
            }
            nPIN = SSR_GetPIN1(PIN);
            if (nPIN == -1)
            {
                return 0;
            }
            // The id is cut to 16 bits and written in machine byte order; for example, 70000
            // becomes 4464.
            Array.Copy(BitConverter.GetBytes((ushort)nPIN), IntToBuf, 2);

            // nCmdID is passed by ref and replaced with the device's reply code, which the checks
            // below inspect. The timeout is 2000 plus WaitTimeForACommand.
            myInterface.SendCmd(ref nCmdID, IntToBuf, 0, 2, 2000 + WaitTimeForACommand);
            if (nCmdID == 2001)
            {
                return 0;
            }
            if (nCmdID != 2000)
            {
                return -2;
            }
            return 1;
        }

        /// <summary>
        /// Returns 0 only when the reply is 2001 and two bytes of reply data came back, so a 2001
        /// with any other length falls through to -2. A 2000 reply gives 1.
        /// </summary>
        private int SSR_Z_DelUserTmp(byte[] PIN, int FingerID)
        {
            ushort nCmdID = 19;
            byte[] CmdBuf = new byte[6];
            int nDataLength = 0;
            if (!Connected)
            {
                return -1;
            }
            // The payload is the 16-bit id followed by the finger byte. CmdBuf has six bytes, but
            // only these three are sent.
            Array.Copy(BitConverter.GetBytes((ushort)SSR_GetPIN1(PIN)), CmdBuf, 2);
            CmdBuf[2] = (byte)FingerID;

            nDataLength = myInterface.SendCmd(ref nCmdID, CmdBuf, 0, 3, 4000 + WaitTimeForACommand);
            if (nCmdID == 2001 && nDataLength == 2)
            {
                return 0;
            }
            if (nCmdID == 2000)
            {
                return 1;
            }
            return -2;
        }

        #region Operating template data in "pri.dat"

        /// <summary>
        /// dwBackupNumber selects the action. 12 deletes the whole user and 11 deletes
        /// fingers 0 to 9. 10 clears the card, and 0 to 9 delete a single finger. Any other value
        /// sets error 4. The method returns true only when m_LastError ends at 1.
        /// </summary>
        public bool SSR_DeleteEnrollData(int dwMachineNumber, string dwEnrollNumber, int dwBackupNumber)
        {
            byte[] PIN = null;
            int dwEMachineNumber;

            PIN = new byte[24];
            dwEMachineNumber = 0;
            // The copy length is the string's character count. For "123", PIN holds the three
            // encoded bytes followed by 21 zero bytes.
            Array.Copy(Encoding.Default.GetBytes(dwEnrollNumber), PIN, dwEnrollNumber.Length);

            if (dwBackupNumber == 12)
            {
                m_LastError = SSR_Z_DelUser(PIN);
            }
            else if (dwBackupNumber == 11)
            {
                // Stops on the first real error. A 0 (finger absent) is treated as normal so the
                // loop carries on to the remaining fingers. The result is success when any finger
                // was deleted, even if the last one had no template.
                bool Deleted = false;
                for (dwBackupNumber = 0; dwBackupNumber < 10; dwBackupNumber++)
                {
                    m_LastError = SSR_Z_DelUserTmp(PIN, dwBackupNumber);
                    if (m_LastError != 1 && m_LastError != 0)
                        break;
                    if (m_LastError == 1)
                        m_NeedRefresh = Deleted = true;
                }
                if (Deleted && m_LastError == 0)
                    m_LastError = 1;
            }
            else if (dwBackupNumber == 10)
            {
                int Priviledge = 0;
                int Enabled = 0;
                byte[] Card = new byte[10];
                byte[] Pass = new byte[24];
                byte[] TimeZones = new byte[10];
                // Reads the user's record into local buffers. The m_Group and m_TZs fields are
                // filled here and passed back unchanged when the record is rewritten.
                m_LastError = SSR_Z_QueryUserInfo(PIN, Pass, ref Priviledge, ref Enabled, TimeZones, Card, ref m_Group, m_TZs, ref dwEMachineNumber);
                if (m_LastError == 1)
                {
                    // A zero first card byte is treated as "no card", so there is nothing to clear
                    // and the result is success.
                    if (Card[0] == 0)
                    {
                        m_LastError = 1;
                    }
                    else
                    {
                        // BitConverter.GetBytes(0) is four bytes, so only the first four card
                        // bytes are zeroed. The record is then written back with every other field
                        // as queried.
                        Array.Copy(BitConverter.GetBytes(0), 0, Card, 0, 4);
                        m_LastError = SSR_Z_SetUserInfo(PIN, Pass, Priviledge, Enabled, TimeZones, Card, m_Group, m_TZs);
                        if (m_LastError == 1)
                        {
                            int i;
                            int lBufSize = 0;
                            bool IsTmpFound = false;
                            byte[] tmpBuf = new byte[2048];
                            // Once the card is cleared, fingers 0 to 9 are probed. If none has a
                            // template, the whole user is removed. That deletion's result does not
                            // change m_LastError, which stays 1.
                            for (i = 0; i < 10; i++)
                            {
                                if (SSR_Z_GetUserTmp(PIN, i, tmpBuf, ref lBufSize) == 1)
                                {
                                    IsTmpFound = true;
                                    break;
                                }
                            }
                            if (!IsTmpFound)
                            {
                                SSR_Z_DelUser(PIN);
                            }
                        }
                    }
                }
            }
            else if (dwBackupNumber >= 0 && dwBackupNumber < 10)
            {
                // A result of 0 (finger absent) still goes on to check whether the user has
                // anything left. Any other failure skips the cleanup and is returned as is.
                m_LastError = SSR_Z_DelUserTmp(PIN, dwBackupNumber);
                if (m_LastError == 1 || m_LastError == 0)
                {
                    int i;
                    int lBufSize = 0;
                    bool IsTmpFound = false;
                    byte[] tmpBuf = new byte[2048];
                    // The index just deleted is skipped, so only the remaining fingers decide
                    // whether any template is left.
                    for (i = 0; i < 10; i++)
                    {
                        if (i == dwBackupNumber)
                            continue;
                        if (SSR_Z_GetUserTmp(PIN, i, tmpBuf, ref lBufSize) == 1)
                        {
                            IsTmpFound = true;
                            break;
                        }
                    }
                    if (!IsTmpFound)
                    {
                        byte[] lPass = new byte[24];
                        byte[] lCard = new byte[10];
                        byte[] lTimeZones = new byte[10];
                        int lPriviledge = 0, lEnabled = 0;
                        dwEMachineNumber = 0;
                        // The user is removed only when no other finger has a template, the query
                        // succeeds and the first card byte is zero. m_LastError keeps the template
                        // deletion's result, so a 0 here still makes the method return false.
                        if (SSR_Z_QueryUserInfo(PIN, lPass, ref lPriviledge, ref lEnabled, lTimeZones, lCard, ref m_Group, m_TZs, ref dwEMachineNumber) == 1)
                        {
                            if (lCard[0] == 0)
                            {
                                SSR_Z_DelUser(PIN);
                            }
                        }
                    }
                }
            }
            else
            {
                m_LastError = 4;
            }
            if (m_LastError == 1)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Same dispatch as SSR_DeleteEnrollData, but it uses the Ext delete calls and adds an
        /// extra case, 13. That case passes 13 itself as the finger index. The template
        /// lookups still use the non-Ext SSR_Z_GetUserTmp.
        /// </summary>
        public bool SSR_DeleteEnrollDataExt(int dwMachineNumber, string dwEnrollNumber, int dwBackupNumber)
        {
            byte[] PIN = null;
            int dwEMachineNumber = 0;

            PIN = new byte[24];
            if (dwEnrollNumber != "")
            {
                Array.Copy(Encoding.Default.GetBytes(dwEnrollNumber), PIN, dwEnrollNumber.Length);
            }
            if (dwBackupNumber == 12)
            {
                // Uses the Ext helper for the whole-user case. The loop and the single-finger case
                // below use SSR_Z_DelUserTmpExt in the same way that SSR_DeleteEnrollData uses
                // SSR_Z_DelUserTmp.
                m_LastError = SSR_Z_DelUserExt(PIN);
            }
            else if (dwBackupNumber == 11)
            {
                bool Deleted = false;
                for (dwBackupNumber = 0; dwBackupNumber < 10; dwBackupNumber++)
                {
                    m_LastError = SSR_Z_DelUserTmpExt(PIN, dwBackupNumber);
                    if (m_LastError != 1 && m_LastError != 0)
                        break;
                    if (m_LastError == 1)
                        m_NeedRefresh = Deleted = true;
                }
                if (Deleted && m_LastError == 0)
                    m_LastError = 1;
            }
            else if (dwBackupNumber == 13)
            {
                // Only a result of 1 sets m_NeedRefresh; any other value returns false without
                // further steps.
                m_LastError = SSR_Z_DelUserTmpExt(PIN, dwBackupNumber);
                if (m_LastError == 1)
                    m_NeedRefresh = true;
            }
            else if (dwBackupNumber == 10)
            {
                int Priviledge = 0;
                int Enabled = 0;
                byte[] Card = new byte[10];
                byte[] Pass = new byte[24];
                byte[] TimeZones = new byte[10];
                m_LastError = SSR_Z_QueryUserInfo(PIN, Pass, ref Priviledge, ref Enabled, TimeZones, Card, ref m_Group, m_TZs, ref dwEMachineNumber);
                if (m_LastError == 1)
                {
                    if (Card[0] == 0)
                    {
                        m_LastError = 1;
                    }
                    else
                    {
                        Array.Copy(BitConverter.GetBytes(0), 0, Card, 0, 4);
                        m_LastError = SSR_Z_SetUserInfo(PIN, Pass, Priviledge, Enabled, TimeZones, Card, m_Group, m_TZs);
                        if (m_LastError == 1)
                        {
                            int i;
                            int lBufSize = 0;
                            bool IsTmpFound = false;
                            byte[] tmpBuf = new byte[2048];
                            for (i = 0; i < 10; i++)
                            {
                                if (SSR_Z_GetUserTmp(PIN, i, tmpBuf, ref lBufSize) == 1)
                                {
                                    IsTmpFound = true;
                                    break;
                                }
                            }
                            if (!IsTmpFound)
                            {
                                // The final removal of a user with no card and no templates goes
                                // through SSR_Z_DelUserExt, both here and in the single-finger
                                // branch.
                                SSR_Z_DelUserExt(PIN);
                            }
                        }
                    }
                }
            }
            else if (dwBackupNumber >= 0 && dwBackupNumber < 10)
            {
                m_LastError = SSR_Z_DelUserTmpExt(PIN, dwBackupNumber);
                if (m_LastError == 1 || m_LastError == 0)
                {
                    int i;
                    int lBufSize = 0;
                    bool IsTmpFound = false;
                    byte[] tmpBuf = new byte[2048];
                    for (i = 0; i < 10; i++)
                    {
                        if (i == dwBackupNumber)
                            continue;
                        if (SSR_Z_GetUserTmp(PIN, i, tmpBuf, ref lBufSize) == 1)
                        {
                            IsTmpFound = true;
                            break;
                        }
                    }

                    if (!IsTmpFound)
                    {
                        byte[] lPass = new byte[24];
                        byte[] lCard = new byte[10];
                        byte[] lTimeZones = new byte[10];
                        int lPriviledge = 0, lEnabled = 0;
                        dwEMachineNumber = 0;
                        if (SSR_Z_QueryUserInfo(PIN, lPass, ref lPriviledge, ref lEnabled, lTimeZones, lCard, ref m_Group, m_TZs, ref dwEMachineNumber) == 1)
                        {
                            if (lCard[0] == 0)
                            {
                                SSR_Z_DelUserExt(PIN);
                            }
                        }

                    }
                }
            }
            else
            {
                m_LastError = 4;
            }



            if (m_LastError == 1)
            {
                return true;
            }
            else
            {
                return false;
            }
        }


        /// <summary>
        /// The caller's array is passed by ref to SSR_Z_QueryUserTemp, which fills it and sets
        /// TmpLength to the template's byte count on success.
        /// </summary>
        public bool SSR_GetUserTmp(int dwMachineNumber, string dwEnrollNumber, int dwFingerIndex, ref byte[] TmpData, ref int TmpLength)
        {
            byte[] PIN = null;

            PIN = new byte[24];
            Array.Copy(Encoding.Default.GetBytes(dwEnrollNumber), PIN, dwEnrollNumber.Length);

            m_LastError = SSR_Z_QueryUserTemp(PIN, dwFingerIndex, ref TmpData, ref TmpLength);
            if (m_LastError == 1)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        //get fp data to a string
        public bool SSR_GetUserTmpStr(int dwMachineNumber, string dwEnrollNumber, int dwFingerIndex, ref string TmpData, ref int TmpLength)
        {
            byte[] PIN = new byte[24];
            byte[] tmpBuf = new byte[2048];

            int bufSize = 2048;
            // TmpLength starts at 2048, the size of tmpBuf. This value is passed in before the
            // query, and the query may overwrite it with the template's length.
            TmpLength = bufSize;

            Array.Copy(Encoding.Default.GetBytes(dwEnrollNumber), PIN, dwEnrollNumber.Length);
            m_LastError = SSR_Z_QueryUserTemp(PIN, dwFingerIndex, ref tmpBuf, ref TmpLength);
            if (m_LastError == 1)
            {
                char[] destStr = new char[2048];
                // EncodeStr writes characters into destStr and returns how many it wrote. On
                // success TmpLength therefore holds the string's length, not the template's byte
                // count.
                TmpLength = EncodeStr(destStr, tmpBuf, TmpLength);
                string ret = new string(destStr, 0, TmpLength);
                TmpData = ret;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Without a cache (TmpSize or TmpBuffer is zero), the template is requested from the
        /// device. Otherwise, records in Buffer are scanned from offset TmpBuffer up to TmpBuffer +
        /// TmpSize. The method returns 1 when a record is found, 0 when none matches and -1 when
        /// not connected.
        /// </summary>
        private int SSR_Z_QueryUserTemp(byte[] PIN, int FingerID, ref byte[] TmpData, ref int TmpLength)
        {
            ushort nPIN = 0;
            if (!Connected)
                return -1;
            if (TmpSize == 0 || TmpBuffer == 0)
            {
                return SSR_Z_GetUserTmp(PIN, FingerID, TmpData, ref TmpLength);
            }
            else
            {
                int pos = TmpBuffer;
                TTemplate struTmp;
                nPIN = (ushort)SSR_GetPIN1(PIN);
                // An id of 0 returns 0 without scanning the cache.
                if (nPIN == 0) return 0;
                while (pos < TmpBuffer + TmpSize)
                {
                    // RawDeserialize maps the bytes at pos onto a TTemplate, whose PIN, FingerID
                    // and Size fields are then compared and used.
                    struTmp = (TTemplate)RawDeserialize(Buffer, pos, typeof(TTemplate));
                    if ((struTmp.PIN == nPIN) && (struTmp.FingerID == FingerID))
                    {
                        // Size counts a 6-byte record header, so the template starts at pos + 6.
                        // For example, a Size of 506 copies 500 bytes into TmpData.
                        TmpLength = struTmp.Size - 6;
                        if (TmpLength != 0)
                        {
                            Array.Copy(Buffer, pos + 6, TmpData, 0, TmpLength);
                        }
                        return 1;
                    }
                    else
                    {
                        // Moves to the next record, Size bytes further on.
                        pos += struTmp.Size;
                    }
                }
                return 0;

            }

        }

        #endregion

        #endregion

        #region Enroll Sample Data

        /// <summary>
        /// On success m_NeedRefresh is set. In batch mode SSR_Z_SetUserTmp returns 1 once the
        /// template is queued, so a queued write also counts as success here.
        /// </summary>
        public bool SSR_SetUserTmp(int dwMachineNumber, string dwEnrollNumber, int dwFingerIndex, byte[] TmpData)
        {
            byte[] PIN;
            PIN = new byte[24];
            Array.Copy(Encoding.Default.GetBytes(dwEnrollNumber), PIN, dwEnrollNumber.Length);
            m_LastError = SSR_Z_SetUserTmp(PIN, dwFingerIndex, TmpData);
            if (1 == m_LastError)
            {
                m_NeedRefresh = true;
                return true;
            }
            return false;
        }
        
        public bool SSR_SetUserTmpExt(int dwMachineNumber, int IsDeleted, string dwEnrollNumber, int dwFingerIndex, byte[] TmpData)
        {
            byte[] PIN;
            PIN = new byte[24];

            // A null enrollment number sets -3 and returns before any encoding or device call.
            if (dwEnrollNumber == null)
            {
                m_LastError = -3;
                return false;
            }
            Array.Copy(Encoding.Default.GetBytes(dwEnrollNumber), PIN, dwEnrollNumber.Length);
            // IsDeleted is passed through to SSR_Z_SetUserTmpExt unchanged.
            m_LastError = SSR_Z_SetUserTmpExt(IsDeleted, PIN, dwFingerIndex, TmpData);
            if (1 == m_LastError)
            {
                m_NeedRefresh = true;
                return true;
            }
            else
            {
                return false;
            }
        }

        //write fp data from a string
        public bool SSR_SetUserTmpStr(int dwMachineNumber, string dwEnrollNumber, int dwFingerIndex, string TmpData)
        {
            byte[] PIN;
            PIN = new byte[24];
            Array.Copy(Encoding.Default.GetBytes(dwEnrollNumber), PIN, dwEnrollNumber.Length);
            int bufSize = 2048;
            byte[] buf = new byte[bufSize];

            // DecodeStr fills buf from the string. A return of 0 is treated as a decoding failure,
            // which sets error 4 without contacting the device.
            if (DecodeStr(TmpData, buf) != 0)
            {
                m_LastError = SSR_Z_SetUserTmp(PIN, dwFingerIndex, buf);
                if (1 == m_LastError)
                {
                    m_NeedRefresh = true;
                    return true;
                }
                return false;
            }
            else
            {
                m_LastError = 4;
                return false;
            }
        }

        #region private function

        /// <summary>
        /// Reads the "~ZKFPVersion" option and picks one of two validation paths depending on
        /// whether it starts with "10". It then builds a 5-byte header in buf2k. Outside batch mode
        /// it sends the header and template; in batch mode it queues them. Returns -1 when not
        /// connected, -100 or -3 on validation failures, and otherwise a code derived from the
        /// reply.
        /// </summary>
        private int SSR_Z_SetUserTmp(byte[] PIN, int FingerID, byte[] TmpData)
        {
            int nDataLength = 0;
            ushort nCmdID = 10;
            byte[] buf2k = new byte[2048];
            byte[] tmpBuffer = new byte[TMP_BUF_LEN];
            int nRetLen = 0;
            int nTmplength = 0;
            if (!Connected)
                return -1;
            string strProduct = "";
            GetSysOption(1, "~ZKFPVersion", ref strProduct);
            if (strProduct.Length >= 2 && strProduct[0] == '1' && strProduct[1] == '0')
            {
                // The integer 5 fills the first four bytes of buf2k before TestTemplate41_ runs. A
                // result of zero or below rejects the template with -100.
                Array.Copy(BitConverter.GetBytes(5), buf2k, Marshal.SizeOf(5));
                if ((nRetLen = TestTemplate41_(TmpData, buf2k)) <= 0)
                {
                    return -100;
                }
                // The length is read big-endian from template bytes 8 and 9. For example, 0x02 and
                // 0x10 give 528, which must not exceed TMP_BUF_LEN.
                nTmplength = TmpData[8] * 0x100 + TmpData[9];
                if (nTmplength > TMP_BUF_LEN)
                {
                    return -3;
                }
                Array.Copy(TmpData, tmpBuffer, nTmplength);
            }
            else
            {
                Array.Copy(BitConverter.GetBytes(5), buf2k, Marshal.SizeOf(5));
                nRetLen = TestTemplate41_(TmpData, buf2k);
                // A length above 1011 is passed to SetBiokeyTemplateLen_ with a limit of 1011, and
                // a result of 0 gives -3. Any final length under 50 is also rejected with -3.
                if (nRetLen > 1011)
                {
                    nRetLen = SetBiokeyTemplateLen_(TmpData, 1011);
                    if (nRetLen == 0)
                        return -3;
                }
                if (nRetLen < 50)
                    return -3;
            }

            // Header: u16 PIN, finger, u16 template length.
            Array.Copy(BitConverter.GetBytes((ushort)SSR_GetPIN1(PIN)), buf2k, 2);
            buf2k[2] = (byte)FingerID;
            // The send and queue steps below take the template bytes from buf2k starting at offset
            // 5, right after this header.
            Array.Copy(BitConverter.GetBytes((ushort)nRetLen), 0, buf2k, 3, 2);
            if (!IsBatchUpdate)
            {
                if (strProduct.Length >= 2 && strProduct[0] == '1' && strProduct[1] == '0')
                {
                    // On the "10" path, the 5-byte header goes as command data and the nTmplength
                    // bytes from tmpBuffer go as the data block, with the WaitTimeFor1KData
                    // timeout. The other path sends one buffer of nRetLen + 5 bytes.
                    nDataLength = myInterface.ZEMBPRO_SENDCMDDATA(ref nCmdID, tmpBuffer, nTmplength, buf2k, 5, WaitTimeFor1KData);
                }
                else
                {
                    nDataLength = myInterface.SendCmd(ref nCmdID, buf2k, 0, nRetLen + 5, 1000 + WaitTimeForACommand);
                }
            }
            else
            {
                // Nothing is sent in batch mode. An 8-byte entry is appended to TmpOpBuf: a flag
                // byte (2 when IsForceUpdate is 1, otherwise 1), the 16-bit id, the finger byte,
                // and the 4-byte offset where this template starts in TmpsBuf.
                if (IsForceUpdate == 1)
                {
                    byte[] data = BitConverter.GetBytes(2);
                    Array.Copy(data, 0, TmpOpBuf, TmpOpBufLen, 1);
                }
                else
                {
                    byte[] data = BitConverter.GetBytes(1);
                    Array.Copy(data, 0, TmpOpBuf, TmpOpBufLen, 1);
                }
                Array.Copy(buf2k, 0, TmpOpBuf, TmpOpBufLen + 1, 2);
                byte[] data1 = BitConverter.GetBytes(FingerID);
                Array.Copy(data1, 0, TmpOpBuf, TmpOpBufLen + 3, 1);
                Array.Copy(BitConverter.GetBytes(TmpsBufLen), 0, TmpOpBuf, TmpOpBufLen + 4, 4);
                TmpOpBufLen += 8;
                // TmpsBuf receives a 16-bit length followed by the template bytes. For example,
                // with TmpsBufLen at 0 and nRetLen at 600, the entry records offset 0 and
                // TmpsBufLen becomes 602.
                Array.Copy(BitConverter.GetBytes((ushort)nRetLen), 0, TmpsBuf, TmpsBufLen, 2);
                Array.Copy(buf2k, 5, TmpsBuf, TmpsBufLen + 2, nRetLen);
                TmpsBufLen += nRetLen + 2;
                return 1;
            }

            // A 2000 reply gives 1. Otherwise the result depends on the reply data length: 2 gives
            // 0, 1 gives -4, 4 gives -5, and any other length gives -2.
            if (nCmdID == 2000)
            {
                return 1;
            }
            else
            {
                if (nDataLength == 2)
                {
                    return 0;
                }
                if (nDataLength == 1)
                {
                    return -4;
                }
                else
                {
                    if (nDataLength == 4)
                    {
                        return -5;
                    }
                    return -2;
                }
            }
        }

        #endregion

        #endregion

    }
}
