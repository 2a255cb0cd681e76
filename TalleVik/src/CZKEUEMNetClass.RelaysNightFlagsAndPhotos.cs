/*
 * Wraps device commands that delete a user's data record by SMS id, read, set and delete per-user
 * relay privileges and night flags, start fingerprint enrollment, clear access settings and user
 * photos, and move photo files to and from the device. Each public _Spa method checks its
 * arguments, calls a private Z_ method, stores that method's integer result in m_LastError and
 * returns true only when it equals 1. The Z_ methods return -1 when not connected and 1 on
 * success, and most return -2 when the reply code is not 2000. The command code goes in by ref,
 * and myInterface overwrites it with the device's reply code, which is then tested.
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
        /// Returns 0 when the user is not found or the device answers 2001 with result 2, -2 on any
        /// other non-2000 reply, and 1 on success.
        /// </summary>
        private int Z_DelSsrUData(string pin, int smsId)
        {
            ushort command = 74;
            TUData tudata = default(TUData);
            if (!Connected)
            {
                return -1;
            }
            // The cached user list is loaded first, because the PIN text has to be mapped to a
            // stored user before the request can be built.
            if (UserBuffer == null || UserBufferLen == 0)
            {
                Z_ReadUserInfo();
            }
            // The PIN text goes into a fixed 24-byte field, so it must fit in 24 bytes or the copy
            // throws.
            byte[] pinBytes = new byte[24];
            Array.Copy(Encoding.Default.GetBytes(pin), pinBytes, pin.Length);
            SSR_TUser ssr_TUser = SSR_SearchPIN2(UserBuffer, UserSize, pinBytes);
            if (ssr_TUser == null) { return 0; }
            tudata.PIN = ssr_TUser.PIN;
            tudata.SMSID = (ushort)smsId;
            byte[] buffer = new byte[Marshal.SizeOf(tudata)];
            Array.Copy(RawSerialize(tudata), buffer, Marshal.SizeOf(tudata));
            // The wait is 4000 longer than for ordinary commands.
            int result = myInterface.SendCmd(ref command, buffer, 0, Marshal.SizeOf(tudata), 4000 + WaitTimeForACommand);
            if (command == 2001)
            {
                if (result == 2)
                {
                    return 0;
                }
            }
            if (command != 2000) { return -2; }
            return 1;
        }

        /// <summary>
        /// The out values are zeroed first, so a failed call leaves both at 0.
        /// </summary>
        public bool GetRelayPrivilege_Spa(int dwMachineNumber, int dwEnrollNumber, ref int EnableRelay1, ref int EnableRelay2)
        {
            int enable1 = 0;
            int enable2 = 0;
            EnableRelay1 = 0;
            EnableRelay2 = 0;
            m_LastError = Z_GetRelayPrivilege(dwEnrollNumber, ref enable1, ref enable2);
            if (m_LastError != 1)
                return false;
            EnableRelay1 = enable1;
            EnableRelay2 = enable2;
            return true;
        }

        /// <summary>
        /// Relay 1 is read from bit 0 of Privilege and relay 2 from bit 1. For example, Privilege 3
        /// gives 1 and 1, and Privilege 2 gives 0 and 1. An unset bit leaves the caller's value as
        /// it was.
        /// </summary>
        private int Z_GetRelayPrivilege(int aUserID, ref int nEnable1, ref int nEnable2)
        {
            ushort nOutLen = 1724;
            TRelayPrivilege trelayPrivilege = new TRelayPrivilege();
            // The request carries the user ID in its first 4 bytes. The same array receives the
            // reply, so it is sized to hold a whole record plus 2 bytes.
            byte[] array = new byte[Marshal.SizeOf(trelayPrivilege) + 2];
            if (!Connected)
            {
                return -1;
            }
            byte[] bytes = BitConverter.GetBytes(aUserID);
            Array.Copy(bytes, array, bytes.Length);
            myInterface.SendCmd(ref nOutLen, array, array.Length, array.Length, WaitTimeForACommand);
            if (nOutLen != 2000)
                return -2;
            // The reply is read from the request array starting at offset 0.
            trelayPrivilege = (TRelayPrivilege)RawDeserialize(array, 0, typeof(TRelayPrivilege));
            if ((trelayPrivilege.Privilege & 1) != 0)
                nEnable1 = 1;
            if ((trelayPrivilege.Privilege & 2) != 0)
                nEnable2 = 1;
            return 1;
        }

        public bool SetRelayPrivilege_Spa(int dwMachineNumber, int dwEnrollNumber, int EnableRelay1, int EnableRelay2)
        {
            // Each relay flag must be exactly 0 or 1. Anything else sets error 4 and sends
            // nothing.
            if (EnableRelay1 > 1 || EnableRelay1 < 0 || EnableRelay2 > 1 || EnableRelay2 < 0)
            {
                m_LastError = 4;
                return false;
            }
            m_LastError = Z_SetRelayPrivilege(dwEnrollNumber, EnableRelay1, EnableRelay2);
            if (m_LastError == 1)
            {
                return true;
            }
            return false;
        }

        private int Z_SetRelayPrivilege(int aUserID, int nEnable1, int nEnable2)
        {
            ushort nOutLen = 1725;
            // Both flags are packed into one byte. For example, 1 and 1 give 3, and 0 and 1 give
            // 2.
            int privilege = ((nEnable1 > 0) ? 1 : 0) | ((nEnable2 > 0) ? 2 : 0);
            TRelayPrivilege trelayPrivilege = new TRelayPrivilege();
            if (!Connected)
            {
                return -1;
            }
            trelayPrivilege.UserID = (uint)aUserID;
            trelayPrivilege.Privilege = (byte)privilege;
            byte[] array = new byte[Marshal.SizeOf(trelayPrivilege)];
            byte[] source = RawSerialize(trelayPrivilege);
            Array.Copy(source, array, Marshal.SizeOf(trelayPrivilege));
            myInterface.SendCmd(ref nOutLen, array, Marshal.SizeOf(trelayPrivilege), Marshal.SizeOf(trelayPrivilege), WaitTimeForACommand);
            if (nOutLen != 2000)
                return -2;
            return 1;
        }

        public bool DelRelayPrivilege_Spa(int dwMachineNumber, int dwEnrollNumber)
        {
            this.m_LastError = Z_DelRelayPrivilege(dwEnrollNumber);
            if (this.m_LastError == 1)
            {
                return true;
            }
            return false;
        }

        private int Z_DelRelayPrivilege(int adwEnrollNumber)
        {
            ushort nOutLen = 1726;
            // Only the first 4 bytes hold the enroll number. The fifth byte stays zero and is sent
            // too.
            byte[] value = new byte[5];
            if (!Connected)
            {
                return -1;
            }
            byte[] bytes = BitConverter.GetBytes(adwEnrollNumber);
            Array.Copy(bytes, value, bytes.Length);
            myInterface.SendCmd(ref nOutLen, value, value.Length, value.Length, 3000 + WaitTimeForACommand);
            if (nOutLen != 2000)
                return -2;
            return 1;
        }

        public bool SSR_StartEnrollEx_Spa(string UserID, int FingerID)
        {
            // FingerID must be 0 to 10 and UserID must not be blank. Otherwise error 4 is set and
            // nothing is sent.
            if (UserID.Trim() == "" || FingerID < 0 || FingerID > 10)
            {
                m_LastError = 4;
                return false;
            }
            if (!Connected)
            {
                m_LastError = -1;
            }
            else
            {
                m_LastError = Z_SSR_StartEnrollEx(UserID, FingerID);
            }
            if (m_LastError == 1)
            {
                // Success marks the cached data as needing a refresh.
                m_NeedRefresh = true;
                return true;
            }
            return false;
        }

        private int Z_SSR_StartEnrollEx(string aPIN, int aFingerID)
        {
            if (!Connected)
            {
                return -1;
            }
            ushort command = 61;
            // The PIN sits in bytes 0 to 23 and the finger number starts at byte 24. Only the
            // first pinSize + 1 = 25 bytes are sent.
            byte[] buffer = new byte[30];
            int pinSize = 24;
            Array.Copy(Encoding.Default.GetBytes(aPIN), buffer, aPIN.Length);
            Array.Copy(BitConverter.GetBytes(aFingerID), 0, buffer, 24, aFingerID.ToString().Length);
            int result = myInterface.SendCmd(ref command, buffer, 30, pinSize + 1, WaitTimeForACommand);
            if (command == 2000)
            {
                return 1;
            }
            // On failure the raw SendCmd result is returned, not -2.
            return result;
        }

        public bool ClearAccessConfig_Spa(int dwMachineNumber)
        {
            this.m_LastError = Z_ClearAccessConfig();
            if (this.m_LastError == 1)
            {
                return true;
            }
            return false;
        }

        private int Z_ClearAccessConfig()
        {
            // Command 47 carries no payload.
            ushort nOutLen = 47;
            if (!Connected)
            {
                return -1;
            }
            myInterface.SendCmd(ref nOutLen, null, 0, 0, WaitTimeForACommand);
            if (nOutLen == 2000)
                return 1;
            return -2;
        }

        public bool GetNightFlag_Spa(int dwMachineNumber, int dwEnrollNumber, ref int NightFlag)
        {
            int flag = 0;
            NightFlag = 0;
            m_LastError = Z_GetNightFlag(dwEnrollNumber, ref flag);
            if (m_LastError != 1)
                return false;
            NightFlag = flag;
            return true;
        }

        /// <summary>
        /// Only a stored Flag of exactly 1 reports 1. Any other value leaves nightFlag at 0.
        /// </summary>
        private int Z_GetNightFlag(int aUserID, ref int nightFlag)
        {
            ushort nOutLen = 1760;
            TNightFlag tnightFlag = new TNightFlag();
            byte[] array = new byte[Marshal.SizeOf(tnightFlag) + 2];
            if (!Connected)
            {
                return -1;
            }
            byte[] bytes = BitConverter.GetBytes(aUserID);
            Array.Copy(bytes, array, bytes.Length);
            myInterface.SendCmd(ref nOutLen, array, array.Length, array.Length, WaitTimeForACommand);
            if (nOutLen != 2000)
                return -2;
            tnightFlag = (TNightFlag)RawDeserialize(array, 0, typeof(TNightFlag));
            if (tnightFlag.Flag == 1)
                nightFlag = 1;
            return 1;
        }

        public bool SetNightFlag_Spa(int dwMachineNumber, int dwEnrollNumber, int NightFlag)
        {
            // A negative enroll number or a flag outside 0 to 256 sets error 4.
            if (dwEnrollNumber < 0 || NightFlag > 256 || NightFlag < 0)
            {
                m_LastError = 4;
                return false;
            }
            m_LastError = Z_SetNightFlag(dwEnrollNumber, NightFlag);
            if (m_LastError == 1)
            {
                return true;
            }
            return false;
        }

        private int Z_SetNightFlag(int aPIN, int aFlag)
        {
            ushort nOutLen = 1761;
            TNightFlag t = new TNightFlag();
            if (!Connected)
            {
                return -1;
            }
            t.UserID = (uint)aPIN;
            // Only the low 8 bits of the flag are stored.
            t.Flag = (byte)aFlag;
            byte[] buffer = new byte[Marshal.SizeOf(t)];
            Array.Copy(RawSerialize(t), buffer, Marshal.SizeOf(t));
            myInterface.SendCmd(ref nOutLen, buffer, Marshal.SizeOf(t), Marshal.SizeOf(t), WaitTimeForACommand);
            if (nOutLen != 2000)
            {
                return -2;
            }
            return 1;
        }

        public bool SSR_ReadPhoto_Spa(int dwMachineNumber, string SavePath, string PhotoName)
        {
            if (PhotoName.Trim() == "" || SavePath.Trim() == "")
            {
                m_LastError = 4;
                return false;
            }
            m_LastError = Z_ReadPhoto(PhotoName, SavePath);
            return m_LastError == 1;
        }

        /// <summary>
        /// The photo name is sent to the device, and the data it returns is written to sSavePath
        /// joined directly to the name. The save path therefore needs its own trailing separator.
        /// </summary>
        private int Z_ReadPhoto(string aFileName, string sSavePath)
        {
            ushort command = 1600;
            byte[] buffer = new byte[MAXSIZE];
            int dataSize = 0;
            if (!Connected)
            {
                return -1;
            }
            if (buffer == null)
            {
                return -4;
            }
            // The buffer is zero-filled, so sending aFileName.Length + 1 bytes includes a
            // terminating zero after the name.
            Array.Copy(Encoding.Default.GetBytes(aFileName), buffer, aFileName.Length);
            // The reply data overwrites the same buffer, and dataSize is the number of bytes
            // received.
            dataSize = myInterface.ZEMBPRO_READDATA(ref command, buffer, MAXSIZE, aFileName.Length + 1, BlockSize, 2000 + WaitTimeFor1KData);
            if (command != 2000)
            {
                return -2;
            }
            // A size that is negative or fills the whole buffer is treated as a failure.
            if (dataSize < 0 || dataSize > buffer.Length - 1)
            {
                return -2;
            }
            // The full save path is checked against the full save folder, so a name containing
            // ".." or a rooted path that leads outside the folder returns -2. The comparison
            // ignores case. An empty save path is checked against the current directory.
            string path = sSavePath + aFileName;
            string fullBase = Path.GetFullPath(sSavePath.Length == 0 ? "." + Path.DirectorySeparatorChar : sSavePath);
            string fullPath = Path.GetFullPath(path);
            if (!fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase))
            {
                return -2;
            }
            // FileMode.Create replaces any existing file with the same name.
            FileStream fileStream = new FileStream(path, FileMode.Create);
            if (fileStream == null)
            {
                return -2;
            }
            fileStream.Write(buffer, 0, dataSize);
            fileStream.Close();
            return 1;
        }

        public bool SSR_SendPhoto_Spa(int dwMachineNumber, string PhotoName)
        {
            if (PhotoName.Trim() == "")
            {
                m_LastError = 4;
                return false;
            }
            m_LastError = Z_SendPhoto(PhotoName);
            return m_LastError == 1;
        }

        /// <summary>
        /// The device path field is 40 bytes, and the name is written from offset 4. The file is
        /// read whole into a 1 MiB buffer before it is sent.
        /// </summary>
        private int Z_SendPhoto(string aPIN)
        {
            ushort command = 110;
            byte[] pathName = new byte[40];
            byte[] buffer = new byte[1048576];
            int fileSize = 0;
            FileStream fileStream;
            if (aPIN.Trim() == "")
            {
                // A blank name returns 4 here, not a negative code.
                return 4;
            }
            if (!Connected)
            {
                return -1;
            }
            if (!aPIN.Contains("\\"))
            {
                Array.Copy(Encoding.Default.GetBytes(aPIN), 0, pathName, 4, aPIN.Length);
            }
            else
            {
                // All backslashes are removed. The name with no backslashes is both sent and used
                // to open the local file, relative to the current directory.
                aPIN = aPIN.Replace("\\", "");
                Array.Copy(Encoding.Default.GetBytes(aPIN), 0, pathName, 4, aPIN.Length);
            }
            if (buffer == null)
            {
                return -4;
            }
            fileStream = new FileStream(aPIN, FileMode.Open);
            if (fileStream == null)
            {
                return -2;
            }
            fileSize = int.Parse(fileStream.Length.ToString());
            fileStream.Seek(0L, SeekOrigin.Begin);
            fileStream.Read(buffer, 0, (int)fileStream.Length);
            // The request length counts the 4-byte prefix, the name and one terminating zero. The
            // wait is four times the normal command wait.
            myInterface.ZEMBPRO_SENDCMDDATA(ref command, buffer, fileSize, pathName, aPIN.Length + 4 + 1, 4 * WaitTimeForACommand);
            fileStream.Close();
            if (command != 2000)
            {
                return -2;
            }
            return 1;
        }

        public bool ClearUserPhoto_Spa(int dwMachineNumber)
        {
            this.m_LastError = Z_ClearUserPhoto();
            if (this.m_LastError == 1)
            {
                return true;
            }
            return false;
        }

        private int Z_ClearUserPhoto()
        {
            // Command 1764 carries no payload.
            ushort nOutLen = 1764;
            if (!Connected)
            {
                return -1;
            }
            myInterface.SendCmd(ref nOutLen, null, 0, 0, WaitTimeForACommand);
            if (nOutLen != 2000)
                return -2;
            return 1;
        }
    }
}
