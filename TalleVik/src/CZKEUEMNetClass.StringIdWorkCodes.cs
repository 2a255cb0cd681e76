/*
 * Sends commands to a connected device through myInterface.SendCmd. They upload a fingerprint
 * template, read, write, delete and clear work codes in two record formats, and close a lock. The
 * public methods check their arguments, call a private Z_ helper, store its ZKERROR code in
 * m_LastError and return whether it was ZKERROR_OK. The helpers check Connected, build a byte
 * buffer (often by RawSerialize of a record struct) and send a numbered command. They treat a
 * reply code of 2000 in nCommand as success, and the readers deserialize the reply from the same
 * buffer they sent. When IsBatchUpdate is set, the template upload writes into the shared
 * TmpOpBuf/TmpsBuf buffers and their length counters instead of sending.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;

namespace TalleVik
{
    public partial class CZKEUEMNetClass
    {
        #region V3

        /// <summary>
        /// Request layout: name in bytes 0–23, PIN at 24, finger index at 25, template length at
        /// 26–27, and the template from offset 28. Both the send length (ret + 28) and the batch
        /// copy read the template from offset 28.
        /// </summary>
        private int SSR_Z_SetUserTmpExt(Int32 APIN, byte[] AName, Int32 AFID, Byte[] TmpData)
        {

            // Used as the size of one queued record in TmpOpBuf: each batched template adds 30
            // bytes there.
            const Int32 MAX_TASK_NAME_LEN = 30;

            UInt16 nCommand;
            Byte[] MsgBuf;
            Int32 ret;
            nCommand = (UInt16)132;

            //valid the template(fp)
            MsgBuf = new Byte[2048];

            if (!Connected) return (int)ZKERROR.ZKERROR_NOT_CONNECT;
            Int32 tmpLen = 0x1C;
            // Marshal.SizeOf(28) measures a boxed Int32, so 4 bytes are copied.
            System.Array.Copy(BitConverter.GetBytes(tmpLen), MsgBuf, Marshal.SizeOf(28)); //4 bytes
            // From here on, ret is used as the template's byte length.
            ret = TestTemplate41_(TmpData, MsgBuf);
            // A length over 1011 goes through SetBiokeyTemplateLen_ with a limit of 1011. Its
            // result replaces ret, and a result of 0 is reported as bad data.
            if (ret > 1011)
            {
                ret = SetBiokeyTemplateLen_(TmpData, 1011);
                if (ret == 0)
                    return (int)ZKERROR.ZKERROR_BADDATA;
            }

            // This check covers both the tested and the adjusted length, so a template of 40 bytes
            // ends as ZKERROR_BADDATA.
            if (ret < 50)
                return (int)ZKERROR.ZKERROR_BADDATA;

            System.Array.Copy(AName, MsgBuf, 24); //24 bytes
            // PIN and finger index are each cut to one byte, so values above 255 wrap (a PIN of
            // 300 is sent as 44); the length takes both of its bytes.
            MsgBuf[24] = (byte)APIN;                 //1 byte
            MsgBuf[25] = (byte)AFID;                 //1 byte
            // BitConverter writes the length in the machine's byte order.
            System.Array.Copy(BitConverter.GetBytes((UInt16)ret), 0, MsgBuf, 26, 2); //2 bytes

            // Batch mode queues the template without contacting the device. It appends a 30-byte
            // record to TmpOpBuf (op type byte, then the name) and a length-prefixed copy of the
            // template to TmpsBuf.
            if (IsBatchUpdate)
            {
                // BitConverter.GetBytes gives 4 bytes, and only the first (the low byte on
                // little-endian machines) is copied as the op type.
                if (IsForceUpdate == 1)
                    System.Array.Copy(BitConverter.GetBytes(2), 0, TmpOpBuf, TmpOpBufLen, 1); //Operate type 2 = after clear all
                else
                    System.Array.Copy(BitConverter.GetBytes(1), 0, TmpOpBuf, TmpOpBufLen, 1); //Operate type 1 = write

                // The name (the first 24 bytes of MsgBuf) follows the operation type.
                System.Array.Copy(MsgBuf, 0, TmpOpBuf, TmpOpBufLen + 1, 24);
                // Record offset 26 takes the finger index's first byte. Offset 27 takes the
                // current TmpsBufLen, which is where this template's entry starts in TmpsBuf, so
                // the record points to its data.
                System.Array.Copy(BitConverter.GetBytes(AFID), 0, TmpOpBuf, TmpOpBufLen + MAX_TASK_NAME_LEN - 4, 1);
                System.Array.Copy(BitConverter.GetBytes(TmpsBufLen), 0, TmpOpBuf, TmpOpBufLen + MAX_TASK_NAME_LEN - 3, sizeof(Int32));
                // With ret = 500, TmpOpBufLen grows by 30 and TmpsBufLen by 502 (2 length bytes
                // plus 500 template bytes).
                TmpOpBufLen += MAX_TASK_NAME_LEN;

                System.Array.Copy(BitConverter.GetBytes((UInt16)ret), 0, TmpsBuf, TmpsBufLen, 2);
                System.Array.Copy(MsgBuf, 28, TmpsBuf, TmpsBufLen + 2, ret);
                TmpsBufLen += ret + 2;

                return (int)ZKERROR.ZKERROR_OK;
            }

            //send command
            ret = (int)myInterface.SendCmd(ref nCommand, MsgBuf, 0, ret + 28, 1000 + WaitTimeForACommand);

            // SendCmd replaces nCommand with the reply code. For any reply other than 2000, the
            // returned status decides the error.
            if (nCommand != (UInt16)2000)
            {
                if (ret == (int)OPERATOR_STATUS.OPERATOR_ERROR)
                    return (int)ZKERROR.ZKERROR_NODATA;
                if (ret == (int)OPERATOR_STATUS.OPERATOR_PEN)
                    return (int)ZKERROR.ZKERROR_NO_PEN;
                if (ret == (int)OPERATOR_STATUS.OPERATOR_OVERFLOW)
                    return (int)ZKERROR.ZKERROR_DB_FULL;
                // Any other status, including an unrecognised one, becomes a generic response
                // error.
                return (int)ZKERROR.ZKERROR_RESPONSE;
            }


            return (int)ZKERROR.ZKERROR_OK;
        }

        /// <summary>
        /// Retrieves Details of a WorkCode
        /// </summary>
        /// <param name="AWorkCode">WorkCode identifier</param>
        /// <param name="AName">Returned WorkCode description</param>
        /// <returns>ZKERROR_OK if successful; otherwise an error code.</returns>
        private int Z_SSR_GetWorkCode(Int32 AWorkCode, byte[] AName)
        {
            UInt16 nCommand;
            TWORKCODE_TFT Result, TmpWorkCode;
            Byte[] MsgBuf;

            //Init 
            nCommand = (UInt16)83;
            Result = new TWORKCODE_TFT();
            // Sized for a whole TWORKCODE_TFT plus 2, because the reply is deserialized from this
            // same buffer.
            MsgBuf = new Byte[Marshal.SizeOf(Result) + 2];

            // PC -> machine
            if (!Connected) return (int)ZKERROR.ZKERROR_NOT_CONNECT;
            // The work code goes out as its decimal digits in ASCII-style bytes, up to 9 (as
            // SSR_SetWorkCode's Code field), beginning at offset 1 in the request buffer.
            byte[] bttmp = Encoding.Default.GetBytes(AWorkCode.ToString());
            System.Array.Copy(bttmp, 0, MsgBuf, 1, bttmp.Length);
            
            // Send the command and receive the response
            myInterface.SendCmd(ref nCommand, MsgBuf, Marshal.SizeOf(Result) + 2, 10, WaitTimeForACommand);
            // On failure, AName is left untouched.
            if (nCommand != (UInt16)2000)
                return (int)ZKERROR.ZKERROR_RESPONSE;

            // Deserialize the reponse
            TmpWorkCode = (TWORKCODE_TFT)RawDeserialize(MsgBuf, 0, Result.GetType());

            // Return the data
            Result = TmpWorkCode;
            // AName must hold at least 25 bytes: 24 name bytes are copied and byte 24 is set to 0.
            System.Array.Copy(TmpWorkCode.Name, AName, 24);
            AName[24] = 0;
            return (int)ZKERROR.ZKERROR_OK;
        }

        #endregion V3

        #region V4

        /// <summary>
        /// Retrieves Details of a WorkCode
        /// </summary>
        /// <param name="AWorkCode">WorkCode identifier</param>
        /// <param name="Name">Returned WorkCode description</param>
        /// <returns>True if successful; otherwise false. Extended error information is returned by GetLastError.</returns>
        public bool SSR_GetWorkCode(Int32 AWorkCode, ref string Name)
        {
            Byte[] bArrName;

            bArrName = new byte[25];

            // ToString().Length counts a minus sign too, so -12345678 (9 characters) passes and
            // 1000000000 (10 characters) is rejected. Name must be non-null even though it only
            // receives output.
            if (AWorkCode.ToString().Length <= 9 && Name != null)
            {
                m_LastError = Z_SSR_GetWorkCode(AWorkCode, bArrName);
                if (m_LastError == (int)ZKERROR.ZKERROR_OK)
                {
                    // All 25 bytes are decoded, so a short name comes back with trailing '\0'
                    // characters.
                    string s = Encoding.Default.GetString(bArrName);
                    Name = s;
                    return true;
                }
                return false;
            }

            m_LastError = (int)ZKERROR.ZKERROR_NODATA;
            return false;
        }

        /// <summary>
        /// Same checks, call and result as SSR_GetWorkCode.
        /// </summary>
        public bool SSR_GetWorkCode_Spa(Int32 AWorkCode, ref string Name)
        {
            Byte[] bArrName;

            bArrName = new byte[25];

            if (AWorkCode.ToString().Length <= 9 && Name != null)
            {
                m_LastError = Z_SSR_GetWorkCode(AWorkCode, bArrName);
                if (m_LastError == (int)ZKERROR.ZKERROR_OK)
                {
                    string s = Encoding.Default.GetString(bArrName);
                    Name = s;
                    return true;
                }
                return false;
            }

            m_LastError = (int)ZKERROR.ZKERROR_NODATA;
            return false;
        }

        /// <summary>
        /// Adds a new WorkCode
        /// </summary>
        /// <param name="AWorkCode">WorkCode identifier</param>
        /// <param name="AName">New WorkCode description</param>
        /// <returns>ZKERROR_OK if successful; otherwise an error code.</returns>
        private int Z_SSR_SetWorkCode(Int32 AWorkCode, byte[] AName)
        {
            UInt16 nCommand;
            Byte[] MsgBuf;
            TWORKCODE_TFT WorkCode;

            //Init
            nCommand = (UInt16)82;
            // Scratch space for the decimal digits of the work code; the string is at most 11
            // characters.
            MsgBuf = new Byte[11];

            //valid the WorkCode ID
            if (!Connected) return (int)ZKERROR.ZKERROR_NOT_CONNECT;

            WorkCode = new TWORKCODE_TFT();
            WorkCode.PIN = 0;
            // PC -> machine
            string sPIN = AWorkCode.ToString();
            // The work code's decimal digits are copied as one byte per character; the rest of the
            // scratch buffer stays zero.
            System.Array.Copy(Encoding.Default.GetBytes(sPIN), MsgBuf, sPIN.Length);
            // The Code field takes Code.Length bytes of the scratch buffer, so the digits arrive
            // zero-padded.
            System.Array.Copy(MsgBuf, WorkCode.Code, WorkCode.Code.Length);
            System.Array.Copy(AName, WorkCode.Name, WorkCode.Name.Length);

            byte[] TmpMsgBuf = new byte[Marshal.SizeOf(WorkCode)];
            // The whole serialized record, with PIN 0, the code digits and the name, is what gets
            // sent.
            System.Array.Copy(RawSerialize(WorkCode), TmpMsgBuf, Marshal.SizeOf(WorkCode));

            // Send the WorkCode
            myInterface.SendCmd(ref nCommand, TmpMsgBuf, Marshal.SizeOf(WorkCode), Marshal.SizeOf(WorkCode), WaitTimeForACommand);
            if (nCommand != (UInt16)2000)
                return (int)ZKERROR.ZKERROR_RESPONSE;
            return (int)ZKERROR.ZKERROR_OK;
        }

        public bool SSR_SetWorkCode(Int32 AWorkCode, string Name)
        {
            // 0 is rejected as well as codes longer than 9 characters; for example 1000000000
            // fails with ZKERROR_NODATA.
            if (AWorkCode.ToString().Length <= 9 && AWorkCode != 0 && Name != null)
            {
                byte[] bArrName = new byte[25];
                // The encoded name is copied up to its byte count, capped at 25.
                System.Array.Copy(Encoding.Default.GetBytes(Name), bArrName, Math.Min(Encoding.Default.GetByteCount(Name), bArrName.Length));
                m_LastError = Z_SSR_SetWorkCode(AWorkCode, bArrName);
                if (ZKERROR.ZKERROR_OK == (ZKERROR)m_LastError)
                {
                    return true;
                }
                return false;
            }

            m_LastError = (int)ZKERROR.ZKERROR_NODATA;
            return false;
        }

        /// <summary>
        /// Same result as SSR_SetWorkCode.
        /// </summary>
        public bool SSR_SetWorkCode_Spa(Int32 AWorkCode, string Name)
        {
            return SSR_SetWorkCode(AWorkCode, Name);
        }


        public Boolean GetWorkCodeEx_Spa(Int32 WorkCodeID, ref Int32 AWorkCode, ref Int32 FlagValue, out string WorkDetail)
        {
            // WorkCodeID must be in 0-65534. A parameter failure or a device error returns false;
            // a device error also zeroes the outputs.
            if ((WorkCodeID < 65535) && (WorkCodeID >= 0))
            {
                Int32 retAWorkCode = 0, retFlagValue = 0;
                string retWorkDetail;
                retWorkDetail = "";
                // The outputs are only copied back when the helper returns ZKERROR_OK.
                m_LastError = Z_GetWorkCodeExValue(WorkCodeID, ref retAWorkCode, ref retFlagValue, out retWorkDetail);
                if (m_LastError == (int)ZKERROR.ZKERROR_OK)
                {
                    AWorkCode = retAWorkCode;
                    FlagValue = retFlagValue;
                    WorkDetail = retWorkDetail;
                }
                else
                {
                    AWorkCode = 0;
                    FlagValue = 0;
                    WorkDetail = "";
                }
                return m_LastError == (int)ZKERROR.ZKERROR_OK;
            }
            else
            {
                // On an out-of-range ID, AWorkCode and FlagValue keep the caller's values and only
                // WorkDetail is set.
                WorkDetail = "";
                m_LastError = (int)ZKERROR.ZKERROR_INVALIDPARAM;
                return false;
            }
        }

        private int Z_GetWorkCodeExValue(Int32 WorkCodeID, ref Int32 WorkCode, ref Int32 FlagValue, out string WorkDetail)
        {
            UInt16 nCommand;
            TWORKCODEEX Result, TmpWorkCode;
            Byte[] MsgBuf;

            //Init 
            nCommand = (UInt16)87;
            Result = new TWORKCODEEX();

            // The reply is deserialized from this buffer, which is sized for one TWORKCODEEX plus
            // 2.
            MsgBuf = new Byte[Marshal.SizeOf(Result) + 2];

            // PC -> machine
            if (!Connected)
            {
                WorkDetail = "";
                return (int)ZKERROR.ZKERROR_NOT_CONNECT;
            }
            // The request is only the ID as 2 bytes at offset 0. IDs 0–65534 (checked by the
            // caller) fit a UInt16.
            System.Array.Copy(BitConverter.GetBytes((UInt16)WorkCodeID), MsgBuf, 2);

            // Send the command and receive the response
            myInterface.SendCmd(ref nCommand, MsgBuf, Marshal.SizeOf(Result) + 4, 2, WaitTimeForACommand);
            if (nCommand != (UInt16)2000)
            {
                WorkDetail = "";
                return (int)ZKERROR.ZKERROR_RESPONSE;
            }

            // Deserialize the reponse
            TmpWorkCode = (TWORKCODEEX)RawDeserialize(MsgBuf, 0, Result.GetType());

            // Return the data
            WorkCode = TmpWorkCode.WORKCODE;
            // The flag travels in the first byte of the record's reserved field, matching what
            // Z_SetWorkCodeExValue writes.
            FlagValue = TmpWorkCode.Reserver[0];
            // The whole WorkDetail array is decoded, so padding zeros show up as '\0' characters.
            WorkDetail = Encoding.Default.GetString(TmpWorkCode.WorkDetail);
   
            return (int)ZKERROR.ZKERROR_OK;
        }

        public Boolean SetWorkCodeEx_Spa(Int32 WorkCodeID, Int32 AWorkCode, Int32 FlagValue, string WorkDetail)
        {
            // FlagValue 256 passes this check, but Z_SetWorkCodeExValue keeps one byte of it, so
            // 256 is sent as 0.
            if ((WorkCodeID >= 65535) || (WorkCodeID < 0) || (AWorkCode <= 0) || (FlagValue > 256) || (FlagValue < 0))
            {
                m_LastError = (int)ZKERROR.ZKERROR_INVALIDPARAM;
                return false;
            }

            // Fixed at 12 bytes because Z_SetWorkCodeExValue copies exactly 12 into the record.
            byte[] bArrName = new byte[12];
            // WorkDetail must not be null. Up to 12 of its encoded bytes are copied.
            System.Array.Copy(Encoding.Default.GetBytes(WorkDetail), bArrName, Math.Min(Encoding.Default.GetByteCount(WorkDetail), bArrName.Length));

            m_LastError = Z_SetWorkCodeExValue(WorkCodeID, AWorkCode, FlagValue, bArrName);

            if (m_LastError == (int)ZKERROR.ZKERROR_OK)
                return true;

            return false;

        }

        private int Z_SetWorkCodeExValue(Int32 WorkCodeID, Int32 WorkCode, Int32 FlagValue, byte[] WorkDetail)
        {
            UInt16 nCommand;
            TWORKCODEEX AExValue;

            //Init
            nCommand = (UInt16)89;
            AExValue = new TWORKCODEEX();

            if (!Connected)
                return (int)ZKERROR.ZKERROR_NOT_CONNECT;

            // Both IDs are narrowed to 16 bits: a work code of 70000 is stored as 4464 (70000 −
            // 65536).
            AExValue.WORKID = (UInt16)WorkCodeID;
            AExValue.WORKCODE = (UInt16)WorkCode;
            // The flag goes into Reserver[0] and Reserver[1] is zeroed; Z_GetWorkCodeExValue reads
            // the flag back from Reserver[0].
            AExValue.Reserver[0] = (byte)FlagValue;
            AExValue.Reserver[1] = 0;

            // The WorkDetail argument must hold at least 12 bytes.
            System.Array.Copy(WorkDetail, AExValue.WorkDetail, 12);
            byte[] TmpMsgBuf = RawSerialize(AExValue);

            // Send The Message
            myInterface.SendCmd(ref nCommand, TmpMsgBuf, Marshal.SizeOf(AExValue), Marshal.SizeOf(AExValue), WaitTimeForACommand);
            if (nCommand != (UInt16)2000)
                return (int)ZKERROR.ZKERROR_RESPONSE;
            return (int)ZKERROR.ZKERROR_OK;
        }

        /// <summary>
        /// Deletes a WorkCode
        /// </summary>
        /// <param name="AWorkCode">WorkCode to be deleted</param>
        /// <returns>True if successful; otherwise false.  Extended error information is returned by GetLastError.</returns>
        public bool SSR_DeleteWorkCode(Int32 AWorkCode)
        {
            // Same rules as SSR_SetWorkCode: 0 and values longer than 9 characters are rejected
            // with ZKERROR_NODATA.
            if (AWorkCode.ToString().Length > 9 || AWorkCode == 0)
            {
                m_LastError = (int)ZKERROR.ZKERROR_NODATA;
                return false;
            }

            m_LastError = Z_SSR_DeleteWorkCode(AWorkCode);
            if (ZKERROR.ZKERROR_OK == (ZKERROR)m_LastError)
            {
                return true;
            }

            return false;

        }


        /// <summary>
        /// Same checks and calls as SSR_DeleteWorkCode.
        /// </summary>
        public bool SSR_DeleteWorkCode_Spa(Int32 AWorkCode)
        {
            if ((AWorkCode.ToString().Length > 9)|| (AWorkCode == 0))
            {
                m_LastError = (int)ZKERROR.ZKERROR_NODATA;
                return false;
            }

            m_LastError = Z_SSR_DeleteWorkCode(AWorkCode);
            if (ZKERROR.ZKERROR_OK == (ZKERROR)m_LastError)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Deletes a WorkCode
        /// </summary>
        /// <param name="AWorkCode">WorkCode to be deleted (max 9 digits)</param>
        /// <returns>ZKERROR_OK if successful; otherwise an error code.</returns>
        private int Z_SSR_DeleteWorkCode(Int32 AWorkCode)
        {
            UInt16 nCommand;
            Int32 Result;
            Byte[] MsgBuf;

            //Init
            nCommand = (UInt16)84;
            Result = 0;
            MsgBuf = new byte[10];

            if (!Connected) return (int)ZKERROR.ZKERROR_NOT_CONNECT;
            // The digits start at offset 0 here, while Z_SSR_GetWorkCode places them at offset 1.
            byte[] bttmp = Encoding.Default.GetBytes(AWorkCode.ToString());
            System.Array.Copy(bttmp, MsgBuf, bttmp.Length);
            // Send the command and receive the response
            Result = myInterface.SendCmd(ref nCommand, MsgBuf, 10, 10, WaitTimeForACommand);

            // A 2001 reply with OPERATOR_ERROR status is reported as "no data" (nothing deleted).
            // Any other non-2000 reply is a response error.
            if (nCommand == (UInt16)2001 && Result == (int)OPERATOR_STATUS.OPERATOR_ERROR)
                return (int)ZKERROR.ZKERROR_NODATA;
            if (nCommand != (UInt16)2000)
                return (int)ZKERROR.ZKERROR_RESPONSE;
            return (int)ZKERROR.ZKERROR_OK;
        }

        public bool SSR_ClearWorkCode()
        {
            m_LastError = Z_SSR_ClearWorkCode();
            if (ZKERROR.ZKERROR_OK == (ZKERROR)m_LastError)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Same call and result as SSR_ClearWorkCode.
        /// </summary>
        public bool SSR_ClearWorkCode_Spa()
        {
            m_LastError = Z_SSR_ClearWorkCode();
            if (ZKERROR.ZKERROR_OK == (ZKERROR)m_LastError)
            {
                return true;
            }

            return false;
        }

        private int Z_SSR_ClearWorkCode()
        {
            UInt16 nCommand;
            Byte[] MsgBuf;

            //Init
            nCommand = (UInt16)14;
            MsgBuf = new byte[1];

            if (!Connected)
                return (int)ZKERROR.ZKERROR_NOT_CONNECT;

            // The one-byte payload is 17; the extra 3 seconds of timeout allow for
            // clearing the whole table.
            MsgBuf[0] = 17;

            myInterface.SendCmd(ref nCommand, MsgBuf, 1, 1, 3000 + WaitTimeForACommand);
            if (nCommand != (UInt16)2000)
                return (int)ZKERROR.ZKERROR_RESPONSE;
            return (int)ZKERROR.ZKERROR_OK;
        }

        #endregion V4

        public bool CloseLock()
        {
            m_LastError = Z_CloseLock();
            if (m_LastError == (int)ZKERROR.ZKERROR_OK)
                return true;

            return false;
        }

        /// <summary>
        /// No payload is sent: a null buffer with zero lengths and an extra second of timeout. Only
        /// the 2000 reply code decides success.
        /// </summary>
        private int Z_CloseLock()
        {
            UInt16 nCommand;

            nCommand = (UInt16)1709;

            if (!Connected)
                return (int)ZKERROR.ZKERROR_NOT_CONNECT;

            myInterface.SendCmd(ref nCommand, null, 0, 0, 1000 + WaitTimeForACommand);
            if (nCommand != (UInt16)2000)
                return (int)ZKERROR.ZKERROR_RESPONSE;
            return (int)ZKERROR.ZKERROR_OK;
        }
    }
}
