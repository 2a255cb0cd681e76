/*
 * Copies marshalled structures to and from byte arrays, converts bytes to and from base64 or hex
 * text, and looks up user records in a cached buffer of consecutive TUser structures that starts
 * at offset 4. Encode64, Decode64 and their bit helpers share the fields m_lBitStorage,
 * m_nBitsRemaining, m_szInput and m_nInputSize, and each top-level call resets that state, so two
 * conversions on one instance must not overlap. GetPIN1, GetPIN2, Z_QueryUserByPIN2 and
 * QueryFreeUserID load UserBuffer through Z_ReadUserInfo when it is empty and then search it with
 * SearchUID or SearchPIN2. SetUserTZValue packs up to three time-zone indexes into a user's Group
 * and TimeZones fields.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using TalleVik.Properties;
namespace TalleVik
{


    public partial class CZKEUEMNetClass
    {

        /// <summary>
        /// Handlers are combined and removed with a compare-exchange loop, so concurrent
        /// subscriptions do not lose each other. The loop retries until onIsInvalidUser has not
        /// changed underneath it.
        /// </summary>
        public event OnIsInvalidUserEvent OnIsInvalidUser
        {
            add
            {
                OnIsInvalidUserEvent current = onIsInvalidUser;
                OnIsInvalidUserEvent previous;
                do
                {
                    previous = current;
                    OnIsInvalidUserEvent combined = (OnIsInvalidUserEvent)Delegate.Combine(previous, value);
                    current = Interlocked.CompareExchange(ref onIsInvalidUser, combined, previous);
                } while (current != previous);
            }
            remove
            {
                OnIsInvalidUserEvent current = onIsInvalidUser;
                OnIsInvalidUserEvent previous;
                do
                {
                    previous = current;
                    OnIsInvalidUserEvent removed = (OnIsInvalidUserEvent)Delegate.Remove(previous, value);
                    current = Interlocked.CompareExchange(ref onIsInvalidUser, removed, previous);
                } while (current != previous);
            }
        }

        /// <summary>
        /// Marshals the structure into an unmanaged block of Marshal.SizeOf bytes and copies that
        /// block out. The array length is therefore the marshalled layout size, which can differ
        /// from the managed size.
        /// </summary>
        public static byte[] RawSerialize(object anything)
        {
            int rawsize = Marshal.SizeOf(anything);
            IntPtr buffer = Marshal.AllocHGlobal(rawsize);
            Marshal.StructureToPtr(anything, buffer, false);
            byte[] rawdatas = new byte[rawsize];
            Marshal.Copy(buffer, rawdatas, 0, rawsize);
            Marshal.FreeHGlobal(buffer);
            return rawdatas;
        }

        /// <summary>
        /// Reverses RawSerialize by reading Marshal.SizeOf(anytype) bytes from startIndex into a
        /// new instance of anytype.
        /// </summary>
        public static object RawDeserialize(byte[] rawdatas, int startIndex, Type anytype)
        {
            int rawsize = Marshal.SizeOf(anytype);
            // A record that does not fit between startIndex and the end of the array gives null.
            if (startIndex + rawsize > rawdatas.Length)
            {
                return null;
            }
            IntPtr buffer = Marshal.AllocHGlobal(rawsize);
            Marshal.Copy(rawdatas, startIndex, buffer, rawsize);
            object retobj = Marshal.PtrToStructure(buffer, anytype);
            Marshal.FreeHGlobal(buffer);
            return retobj;
        }

        #region Common functions
        #region Base64

        /// <summary>
        /// Returns the next nbits of m_szInput, most significant bit first, and refills the storage
        /// one byte at a time. ngiven gets the number of real bits. For the single input byte 0xFF,
        /// a request for 6 returns 0x3F and keeps 2 bits. The next request for 6 returns those 2
        /// bits shifted up with ngiven 2, and a request after that gives ngiven 0.
        /// </summary>
        private uint read_bits(int nbits, ref int ngiven, ref int isrc)
        {
            while ((m_nBitsRemaining < nbits) && (isrc < m_nInputSize))
            {
                int lTemp = (int)m_szInput[isrc++];
                m_lBitStorage = m_lBitStorage << 8;
                m_lBitStorage = m_lBitStorage | (uint)(lTemp & 0xff);
                m_nBitsRemaining += 8;
            }
            if (m_nBitsRemaining < nbits)
            {
                // At end of input the remaining bits are shifted into the high end of an
                // nbits-wide value, so the low bits are zero padding.
                uint wTemp = m_lBitStorage << (nbits - m_nBitsRemaining);
                ngiven = m_nBitsRemaining;
                m_nBitsRemaining = 0;
                return (uint)(wTemp & Base64Mask[nbits]);
            }
            uint bits;
            int shiftbits = (m_nBitsRemaining - nbits) & 31;
            bits = m_lBitStorage >> shiftbits;
            ngiven = nbits;
            m_nBitsRemaining -= nbits;
            return (uint)(bits & Base64Mask[nbits]);
        }
        /// <summary>
        /// Appends value as nbits low-order bits and then emits every complete byte, high bits
        /// first. Fewer than 8 bits stay in m_nBitsRemaining for the next call.
        /// </summary>
        private void write_bits(uint value, int nbits, byte[] dest, ref int idest)
        {
            uint Temp;
            m_lBitStorage = m_lBitStorage << (nbits & 31) | value;
            m_nBitsRemaining += nbits;
            while (m_nBitsRemaining > 7)
            {
                Temp = m_lBitStorage >> (m_nBitsRemaining - 8);
                dest[idest++] = (byte)(Temp & 0xff);
                m_nBitsRemaining -= 8;
            }
        }
        /// <summary>
        /// nbits is both the size requested and the count returned, so after a short final group
        /// the next request asks only for that smaller count. A reply of 0 bits ends the loop. With
        /// one input byte this writes a 6-bit character and a 2-bit character, then pads with "=="
        /// to 4. szOutput must hold the length rounded up to a multiple of 4.
        /// </summary>
        private int Encode64(byte[] szInput, char[] szOutput, int lInput)
        {
            int i;
            i = 0;
            int nbits = 6;
            uint value;
            int isrc = 0;


            if (szInput == null) return 0;

            m_szInput = szInput; m_nInputSize = lInput;

            m_lBitStorage = 0; m_nBitsRemaining = 0;

            value = read_bits(nbits, ref nbits, ref isrc);
            while (true)
            {
                while (nbits > 0)
                {
                    szOutput[i++] = Base64Alphabet[(int)value];
                    value = read_bits(nbits, ref nbits, ref isrc);
                }
                if (nbits == 0) break;
            }
            while (i % 4 != 0) szOutput[i++] = '=';

            return i;
        }
        /// <summary>
        /// Clears input length + 1 bytes of szOutput, so the output must be at least that long.
        /// Padding characters are skipped wherever they appear. Any character outside the table
        /// returns 0, which callers treat as failure. Trailing bits that do not make a full byte
        /// are dropped: two 6-bit characters give 12 bits, so one byte.
        /// </summary>
        private int Decode64(char[] szInput, byte[] szOutput)
        {
            int nSrcLength;
            char[] pSrcBuf;
            int[] Base64AlphabetIndex;

            if (szOutput == null) return 0;
            if (szInput == null) return 0;
            nSrcLength = szInput.Length;
            if (nSrcLength == 0) return 0;
            pSrcBuf = szInput;
            Array.Clear(szOutput, 0, pSrcBuf.GetLength(0) + 1);
            Base64AlphabetIndex = new int[256];

            int j;
            // Build a lookup table for the base64 alphabet characters
            for (j = 0; j < 256; j++) Base64AlphabetIndex[j] = -2; // init  

            for (j = 0; j < 64; j++)
            {
                Base64AlphabetIndex[Base64Alphabet[j]] = j;

                Base64AlphabetIndex[Base64Alphabet[j] + 128] = j;
            }
            // -1 marks padding, which is skipped below, while the -2 default marks an illegal
            // character.
            Base64AlphabetIndex[(byte)('=')] = -1;

            Base64AlphabetIndex[(byte)('=') + 128] = -1;
            m_lBitStorage = 0; m_nBitsRemaining = 0; j = 0;
            for (int i = 0; i < pSrcBuf.GetLength(0); i++)
            {
                char t = pSrcBuf[i];
                int temp = Base64AlphabetIndex[t & 0x7f];
                if (temp < -1) return 0; // Bad characters -- error       
                else if (temp >= 0)
                    write_bits((uint)(temp & 0x3f), 6, szOutput, ref j); // Not padding   
            }
            return j;
        }
        /// <summary>
        /// Writes two characters per byte from HEXCHAR, high nibble first, then a '\0' at index
        /// 2*lInput. szOutput therefore needs 2*lInput+1 slots, and the returned count excludes the
        /// terminator.
        /// </summary>
        int Encode16(char[] szOutput, byte[] szInput, int lInput)
        {
            int i;
            for (i = 0; i < lInput; i++)
            {
                szOutput[i * 2] = HEXCHAR[szInput[i] / 0X10];
                szOutput[i * 2 + 1] = HEXCHAR[szInput[i] & 0xf];
            }
            szOutput[i * 2] = '\0';
            return 2 * i;
        }
        /// <summary>
        /// Converts character pairs to bytes, so an odd trailing character is ignored. A pair
        /// outside 0..15 returns 0 at once, even though earlier bytes have already been written.
        /// For example, "a1CA" gives 0xA1 0xCA and returns 2.
        /// </summary>
        int Decode16(char[] szInput, byte[] szOutput)
        {
            int i = 0;
            int nByteHigh;
            int nByteLow;


            for (i = 0; i < szInput.GetLength(0) / 2; i++)
            {
                int ch = szInput[i * 2];
                if (ch <= 'F' && ch >= 'A')
                    nByteHigh = ch - 'A' + 0xa;
                else
                    if (ch <= 'f' && ch >= 'a')
                        nByteHigh = ch - 'a' + 0xa;
                    else nByteHigh = ch - '0';
                ch = szInput[i * 2 + 1];

                if (ch <= 'f' && ch >= 'a')
                    nByteLow = ch - 'a' + 0xa;
                else
                    if (ch <= 'F' && ch >= 'A')
                        nByteLow = ch - 'A' + 0xa;
                    else nByteLow = ch - '0';

                if (nByteHigh < 0) return 0;
                if (nByteLow < 0) return 0;
                if (nByteHigh > 0xf) return 0;
                if (nByteLow > 0xf) return 0;

                szOutput[i] = (byte)(nByteHigh * 0X10 + nByteLow);
            }
            return i;
        }
        #endregion base64
        /// <summary>
        /// m_BASE64 selects the encoding; any nonzero value means base64.
        /// </summary>
        public int EncodeStr(char[] String, byte[] Data, int Size)
        {
            if (m_BASE64 != 0)
                return Encode64(Data, String, Size);

            return Encode16(String, Data, Size);
        }

        /// <summary>
        /// Hex is tried first but is kept only when it yields 61 to 2047 bytes starting with 0xA1
        /// 0xCA. Otherwise the codec chosen by m_BASE64 is tried, then the other one. Data is
        /// overwritten by each attempt, so only the returned attempt's bytes are meaningful.
        /// </summary>
        int DecodeStr(string gbsn, byte[] Data)
        {
            char[] szSN = gbsn.ToCharArray();
            int n = Decode16(szSN, Data);
            if (n != 0)
                if ((n > 60) && (n < 2048) && Data[0] == 0xa1 && Data[1] == 0xCA) return n;
            if (m_BASE64 != 0)
            {
                n = Decode64(szSN, Data); if (n != 0) return n; else return Decode16(szSN, Data);
            }
            else
            {
                n = Decode16(szSN, Data); if (n != 0) return n; else return Decode64(szSN, Data);
            }
        }
        /// <summary>
        /// True when any bit other than bit 0 is set: 0 and 1 give false, while 2 and 3 give true.
        /// </summary>
        bool ISADMIN(int privillege)
        {
            bool k = (privillege & ~(0x00000001)) == 0 ? true : false;
            if (k == false) return true;
            return false;
        }
        /// <summary>
        /// True exactly when bit 0 of Privillege is set.
        /// </summary>
        bool ISINVALIDUSER(TUser uinfo)
        {

            bool k = ((uinfo.Privillege & 1) == 0) ? false : true;
            if (k == true) return true;
            return false;
        }
        /// <summary>
        /// Compares the first two bytes of each record, read as an unsigned 16-bit number, with
        /// PIN. It steps Marshal.SizeOf(TUser) bytes per record and returns null when no record
        /// matches.
        /// </summary>
        TUser SearchUID(byte[] buffer, int BufferSize, int PIN)
        {
            int Records, I;
            int K;
            TUser user = new TUser();

            Records = BufferSize / (Marshal.SizeOf(user)); //USERSIZE)
            K = 4;
            for (I = 0; I < Records; I++)
            {

                if ((ushort)BitConverter.ToInt16(buffer, K) == PIN)
                {
                    user = (TUser)RawDeserialize(buffer, K, typeof(TUser));
                    return user;
                }
                else
                    K += Marshal.SizeOf(user);// USERSIZE;
            }
            return null;
        }
        /// <summary>
        /// Matches the 32-bit value at byte 24 of each record against PIN. It returns null without
        /// searching when version compares below Resources.Version.
        /// </summary>
        TUser SearchPIN2(byte[] buffer, int BufferSize, int PIN)
        {
            int Records, I;
            int K;
            TUser user = new TUser();

            K = 4;
            if (string.Compare(version, Resources.Version) < 0) return null;
            Records = BufferSize / (Marshal.SizeOf(user)); //USERSIZE)
            for (I = 0; I < Records; I++)
            {
                int idpin = BitConverter.ToInt32(buffer, K + 24);
                if (idpin == PIN)
                {
                    return (TUser)RawDeserialize(buffer, K, typeof(TUser));
                }
                else
                    K += Marshal.SizeOf(user);// USERSIZE;
            }
            return null;
        }
        /// <summary>
        /// Maps a PIN2 to the internal PIN. It returns PIN2 unchanged for an older version, or when
        /// the width is at most 5 and PIN2 is below 65535. Otherwise it searches the cached users,
        /// loading them if needed, and then the batch buffer during a batch update. If nothing
        /// matches, PIN2 is returned.
        /// </summary>
        int GetPIN1(int PIN2)
        {
            if (string.Compare(version, Resources.Version) < 0) return PIN2;
            if (m_PINWidth <= 5 && PIN2 < 65535) return PIN2;
            if (UserBuffer == null || UserBufferLen == 0) Z_ReadUserInfo();
            TUser US = SearchPIN2(UserBuffer, UserSize, PIN2);
            if (US != null) return US.PIN;
            if (m_PINWidth <= 5) return PIN2;
            if (IsBatchUpdate)
            {
                US = SearchPIN2(BatchTmpUserInfo, BatchTmpSize, PIN2);
                if (US != null) return US.PIN;
                else return PIN2;
            }
            return PIN2;
        }
        /// <summary>
        /// Reverse of GetPIN1. It returns the record's PIN2 only when the record exists and PIN2 is
        /// positive, and otherwise returns PIN itself.
        /// </summary>
        int GetPIN2(int PIN)
        {
            TUser US = new TUser();
            if (string.Compare(version, Resources.Version) < 0) return PIN;
            if (UserBuffer == null || UserBufferLen == 0) Z_ReadUserInfo();
            US = SearchUID(UserBuffer, UserSize, PIN);
            if (US != null)
            {
                if (US.PIN2 > 0)
                {
                    return (int)US.PIN2;
                }
                else
                    return PIN;
            }
            else return PIN;
        }
        /// <summary>
        /// Returns 0 both when disconnected (m_LastError = -1) and when no user matches. It returns
        /// -2 when the user list cannot be read.
        /// </summary>
        int Z_QueryUserByPIN2(int PIN2)
        {
            if (!Connected) { m_LastError = -1; return 0; }
            if (UserSize == 0 || UserBuffer == null)
                if (Z_ReadUserInfo() == false) return -2;
            TUser US = SearchPIN2(UserBuffer, UserSize, PIN2);
            if (US == null) return 0;
            else return US.PIN;
        }
        #endregion

        /// <summary>
        /// Marks every record ID in a 65536-entry table. PIN2 is returned if it is below 65535 and
        /// unused; otherwise the lowest unused ID from 1 is returned. With IDs 1, 2 and 4 used and
        /// PIN2 = 2, the result is 3. It returns 65535 when 1..65534 are all taken, 1 if reading
        /// users fails, and 0 when disconnected.
        /// </summary>
        public int QueryFreeUserID(int PIN2)
        {
            if (!Connected) { m_LastError = -1; return 0; }
            int uid = 1;
            byte[] boolids = new byte[65536];
            if (UserBuffer == null)
                if (Z_ReadUserInfo() == false) return 1;
            int offset = 0;
            offset = 4;
            uid = 0;
            for (int i = 0; i < UserSize / Marshal.SizeOf(tuser); i++)
            {
                boolids[BitConverter.ToUInt16(UserBuffer, offset)] = 1;
                offset += Marshal.SizeOf(tuser);
            }
            uid = 0;
            if (PIN2 < 65535 && boolids[PIN2] == 0) uid = PIN2;
            if (uid == 0)
            {
                uid = 1;
                while (uid < 65535)
                {
                    if (boolids[uid] == 0) break;
                    uid++;
                }
            }
            return uid;
        }

        /// <summary>
        /// Changes uinfo in place. With cn null or cn[0] == -1, only the low nibble of Group is
        /// kept and 0 is returned. Otherwise up to three nonzero entries, stopping at the first
        /// zero, are packed 6 bits each. For cn = {1, 2, 3}, the value is 1 | 2&lt;&lt;6 |
        /// 3&lt;&lt;12 = 0x3081: TimeZones becomes 0x3081, Group's high nibble stays 0, and the
        /// result is 3.
        /// </summary>
        private int SetUserTZValue(TUser uinfo, int[] cn)
        {
            int tzvalue = 0, i = 0;
            bool useGroupTZ = (cn == null) || cn[0] == -1;
            if (useGroupTZ)
            {
                uinfo.Group = (byte)(uinfo.Group & 0xF);
                return i;
            }
            for (i = 0; i < 3; i++)
            {
                if (cn[i] == 0) break;
                tzvalue = tzvalue | (cn[i] & 0x3F) << (i * 6);
            }
            // Bits 16-19 of the packed value go to bits 4-7 of Group; with at most 18 bits, only
            // bits 4-5 can come from it. On this path useGroupTZ is false, so bit 7 (128) is set.
            uinfo.Group = (byte)((uinfo.Group & 0xF) | (((tzvalue >> 16) & 0xF) << 4) | ((useGroupTZ)?0:128)); uinfo.TimeZones = (ushort)(tzvalue & 0xffff);
            return i;
        }
    }
}
