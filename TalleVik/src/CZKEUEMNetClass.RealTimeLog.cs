/*
 * Converts card numbers, reads the real-time event log and sends a few single-shot device
 * commands. Real-time events are read in two stages. ReadRTLog fetches a batch into
 * GetRTLogStartAddr, records its byte size in RTLogSize and resets the read offset
 * GetRTLogLoopAddr. Each GetRTLog call then takes the next record, advances the offset and raises
 * the matching event, and it returns false once the batch is used up. The record layout depends on
 * Is_TFTMachine, IsNewRTStru and m_PINWidth. The command helpers return -1 when disconnected and
 * -2 when the reply code is not 2000.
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
        /// Parses the decimal string into CardID and stores its 4 bytes in m_CardNumber, then sets
        /// m_ValueSet. On a little-endian machine, "12345" (0x3039) is stored as 39 30 00 00. A
        /// null string gives error 4, and a non-numeric one makes int.Parse throw.
        /// </summary>
        public bool SetStrCardNumber(string ACardNumber)
        {
            if (ACardNumber == null)
            {
                m_LastError = 4;
                return false;
            }
            else
            {
                this.CardID = int.Parse(ACardNumber);
                {
                    int localSizeOfBytes = 8;
                    byte[] buftmp = new byte[localSizeOfBytes];
                    // The 8-byte array is replaced by the 4-byte result of GetBytes, and only
                    // those 4 bytes are copied.
                    buftmp = BitConverter.GetBytes(CardID);
                    byte[] buf = buftmp;
                    int srcoffset = 0;
                    int count = 4;
                    Array.Copy(buf, srcoffset, this.m_CardNumber, 0, count);
                    m_ValueSet = true;
                    return true;
                }
            }
        }

        /// <summary>
        /// Rebuilds CardID from the first 4 bytes of m_CardNumber, reversing SetStrCardNumber, and
        /// always returns true.
        /// </summary>
        public bool GetStrCardNumber(out string ACardNumber)
        {
            int localSizeOfBytes = 8;
            byte[] buftmp = new byte[localSizeOfBytes];
            byte[] buf = buftmp;
            Array.Copy(m_CardNumber, 0, buf, 0, 4);
            this.CardID = BitConverter.ToInt32(buf, 0);
            ACardNumber = this.CardID.ToString();
            return true;
        }

        public bool ReadRTLog(int dwMachineNumber)
        {
            m_LastError = Z_ReadRTLog();
            const int resultSuccess = 1;
            if (m_LastError == resultSuccess)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Fetches the next batch of real-time records. RTLogNum is sent as the 4-byte request. The
        /// first 4 bytes of the reply give the batch size, and the rest becomes the record area
        /// that Z_GetRTLog walks.
        /// </summary>
        private int Z_ReadRTLog()
        {
            UInt16 cmdOut;
            const int outsize = 1024;
            const int insize = 4;
            int retSize;
            cmdOut = 90;
            retSize = 0;
            if (false == Connected)
            {
                return -1;
            }
            // string.Compare orders the version text lexically. A version that sorts before the
            // fixed threshold returns -100 and nothing is sent.
            if (string.Compare(version, "9.20.20150116") < 0)
            {
                return -100;
            }
            retSize = 2048;
            // Both 2048-byte buffers are allocated on the first call and reused afterward.
            if (null == ReadRTLogBuf)
            {
                ReadRTLogBuf = new byte[retSize];
                GetRTLogStartAddr = new byte[retSize];
            }
            byte[] rtlognumBytes = System.BitConverter.GetBytes(this.RTLogNum);
            Array.Copy(rtlognumBytes, ReadRTLogBuf, insize);
            myInterface.SendCmd(ref cmdOut, ReadRTLogBuf, outsize, insize, WaitTimeForACommand);
            if (cmdOut != 2000)
            {
                return -2;
            }
            // Records start after the 4-byte size, so 2044 bytes are copied and the read offset
            // restarts at 0.
            Array.Copy(ReadRTLogBuf, 4, GetRTLogStartAddr, 0, retSize - 4);
            GetRTLogLoopAddr = 0;
            // Z_GetRTLog compares RTLogSize against byte offsets, so it acts as the batch length
            // in bytes.
            this.RTLogSize = BitConverter.ToInt32(ReadRTLogBuf, 0);
            if (this.RTLogSize > 0)
            {
                // The request counter moves on only when records arrived, so an empty reply asks
                // for the same batch next time.
                this.RTLogNum++;
            }
            return 1;
        }

        /// <summary>
        /// Pulls one record through Z_GetRTLog into DataBuffer and dispatches on its event type. A
        /// helper result of 0 (batch used up) or an error code makes this return false. Unknown
        /// event types return true without raising anything. Callers read a batch with ReadRTLog,
        /// then call this until it returns false.
        /// </summary>
        public bool GetRTLog(int dwMachineNumber)
        {
            int uiEventType;
            int sizeTFT;
            uiEventType = 0;
            byte[] Tmp = new byte[25];
            string tmp = null;
            sizeTFT = 0;
            m_LastError = Z_GetRTLog(ref uiEventType, DataBuffer);
            if (m_LastError != 1)
            {
                return false;
            }
            else
            {
                switch (uiEventType)
                {
                    // Attendance event; the byte layout depends on whether the device is TFT and
                    // on the PIN width.
                    case 1:
                        if (Is_TFTMachine == 1)
                        {
                            // TFT layout: the PIN as ASCII in bytes 0..23, a byte at 24, the two
                            // nibbles of byte 25 (0x21 gives 2 and 1), and an int at offset 32.
                            // The date and time passed are the local clock at dispatch.
                            Array.Copy(DataBuffer, Tmp, 24);
                            sizeTFT = BitConverter.ToInt32(DataBuffer, 32);
                            tmp = System.Text.Encoding.ASCII.GetString(Tmp, 0, 25);
                            uint pin;
                            // TryParse leaves pin at 0 when the text does not parse.
                            uint.TryParse(tmp, out pin);
                            if (onAttTransactionEx != null)
                            {
                                onAttTransactionEx(this,
                                    pin,
                                    DataBuffer[25] >> 4,
                                    DataBuffer[25] & 15,
                                    DataBuffer[24],
                                    DateTime.Now.Year,
                                    DateTime.Now.Month,
                                    DateTime.Now.Day,
                                    DateTime.Now.Hour,
                                    DateTime.Now.Minute,
                                    DateTime.Now.Second,
                                    sizeTFT);
                            }
                        }
                        else
                            if (m_PINWidth == 5)
                            {
                                // Five-digit PIN layout: a 16-bit PIN at 0, byte 2, the nibbles of
                                // byte 3, and the device date and time in bytes 4..9 with the year
                                // stored as an offset from 2000. An int follows at offset 10.
                                sizeTFT = BitConverter.ToInt32(DataBuffer, 10);
                                if (onAttTransactionEx != null)
                                {
                                    onAttTransactionEx(this,
                                        BitConverter.ToUInt16(DataBuffer, 0),
                                        DataBuffer[3] >> 4,
                                        DataBuffer[3] & 15,
                                        DataBuffer[2],
                                        DateTime.Now.Year,
                                        DateTime.Now.Month,
                                        DateTime.Now.Day,
                                        DateTime.Now.Hour,
                                        DateTime.Now.Minute,
                                        System.DateTime.Now.Second,
                                        sizeTFT);
                                }
                                // Both handlers can fire for one record: the Ex handler gets the
                                // local clock time, and this one gets the time stored in the
                                // record.
                                if (onAttTransaction != null)
                                {
                                    onAttTransaction(this,
                                        BitConverter.ToUInt16(DataBuffer, 0),
                                        DataBuffer[3] >> 4,
                                        DataBuffer[3] & 15,
                                        DataBuffer[2],
                                        DataBuffer[4] + 2000,
                                        DataBuffer[5],
                                        DataBuffer[6],
                                        DataBuffer[7],
                                        DataBuffer[8],
                                        DataBuffer[9]);
                                }
                            }
                            else
                            {
                                // Wider PIN layout: a 32-bit PIN at 0, byte 4, the nibbles of byte
                                // 5, the date and time in bytes 6..11, and an int at offset 12.
                                sizeTFT = BitConverter.ToInt32(DataBuffer, 12);
                                if (onAttTransactionEx != null)
                                {
                                    onAttTransactionEx(this,
                                        BitConverter.ToUInt32(DataBuffer, 0),
                                        DataBuffer[5] >> 4,
                                        DataBuffer[5] & 15,
                                        DataBuffer[4],
                                        DateTime.Now.Year,
                                        DateTime.Now.Month,
                                        DateTime.Now.Day,
                                        DateTime.Now.Hour,
                                        DateTime.Now.Minute,
                                        DateTime.Now.Second,
                                        sizeTFT);
                                }
                                if (onAttTransaction != null)
                                {
                                    onAttTransaction(this,
                                        BitConverter.ToUInt32(DataBuffer, 0),
                                        DataBuffer[5] >> 4,
                                        DataBuffer[5] & 15,
                                        DataBuffer[4],
                                        DataBuffer[6] + 2000,
                                        DataBuffer[7],
                                        DataBuffer[8],
                                        DataBuffer[9],
                                        DataBuffer[10],
                                        DataBuffer[11]);
                                }
                            }
                        break;
                    case 2:
                        if (onFinger != null)
                        {
                            onFinger(this);
                        }
                        break;
                    case 4:
                        // New-user record: the PIN at 0 (16-bit for width 5, 32-bit otherwise),
                        // one byte from offset 2, five bytes from 3 and eight from 8. The unfilled
                        // array slots stay zero.
                        byte[] dwEventTemplateNo = new byte[10];
                        byte[] bsReason = new byte[9];
                        byte[] dwEventTemplateNo_2 = new byte[1];
                        Array.Copy(DataBuffer, 2, dwEventTemplateNo_2, 0, 1);
                        Array.Copy(DataBuffer, 3, dwEventTemplateNo, 0, 5);
                        Array.Copy(DataBuffer, 8, bsReason, 0, 8);
                        if (this.m_PINWidth == 5)
                        {
                            if (onNewUser != null)
                            {
                                onNewUser(this,
                                    BitConverter.ToUInt16(DataBuffer, 0),
                                    bsReason,
                                    dwEventTemplateNo,
                                    dwEventTemplateNo_2);
                            }
                        }
                        else
                        {
                            if (onNewUser != null)
                            {
                                onNewUser(this,
                                    BitConverter.ToUInt32(DataBuffer, 0),
                                    bsReason,
                                    dwEventTemplateNo,
                                    dwEventTemplateNo_2);
                            }
                        }
                        break;
                    case 8:
                        {
                            byte[] Data = new byte[1024];
                            int TheSize = 0;
                            if (5 == m_PINWidth)
                            {
                                // Five-digit layout: the template length at 2, the data from 8,
                                // the PIN at 0 and a 16-bit value at 4. The length is clamped to
                                // 0..min(1024, DataBuffer.Length - 8), so a stored -3 becomes 0
                                // and an oversized length is cut to fit.
                                TheSize = BitConverter.ToInt16(DataBuffer, 2);
                                TheSize = Math.Max(0, Math.Min(TheSize, Math.Min(Data.Length, DataBuffer.Length - 8)));
                                Array.Copy(DataBuffer, 8, Data, 0, TheSize);
                                if (onEnrollFinger != null)
                                {
                                    onEnrollFinger(this,
                                        BitConverter.ToUInt16(DataBuffer, 4),
                                        DataBuffer[6],
                                        BitConverter.ToUInt16(DataBuffer, 0),
                                        TheSize,
                                        Data);
                                }
                            }
                            else
                                if (9 == m_PINWidth)
                                {
                                    // The nine-digit layout moves the length to offset 4, the data
                                    // to 12, and a 32-bit PIN to offset 8.
                                    TheSize = BitConverter.ToInt16(DataBuffer, 4);
                                    TheSize = Math.Max(0, Math.Min(TheSize, Math.Min(Data.Length, DataBuffer.Length - 12)));
                                    Array.Copy(DataBuffer, 12, Data, 0, TheSize);
                                    if (onEnrollFinger != null)
                                    {
                                        onEnrollFinger(this,
                                            BitConverter.ToUInt32(DataBuffer, 8),
                                            DataBuffer[6],
                                            BitConverter.ToUInt16(DataBuffer, 0),
                                            TheSize,
                                            Data);
                                    }
                                }
                            // Set for every enroll record, including PIN widths other than 5 and
                            // 9, which raise no event.
                            m_NeedRefresh = true;
                        }
                        break;
                    case 16:
                        if (onKeyPress != null)
                        {
                            onKeyPress(this, new _IZKEMEvents_OnKeyPressEvent(DataBuffer[0]));
                        }
                        break;
                    case 128:
                        if (onVerify != null)
                        {
                            // userSN copies userID only when it is positive; otherwise 0 is
                            // passed.
                            int userID = 0;
                            int userSN = 0;
                            userID = BitConverter.ToInt32(DataBuffer, 0);
                            if (userID > 0)
                            {
                                userSN = userID;
                            }
                            onVerify(this, userID, userSN);
                        }
                        break;
                    case 256:
                        if (onFingerFeature != null)
                        {
                            onFingerFeature(this, new _IZKEMEvents_OnFingerFeatureEvent(DataBuffer[0]));
                        }
                        break;
                    case 512:
                        // Byte 0 selects the subtype: 55 and 58 raise an alarm, 53 raises a door
                        // event with that code, and 54 raises a door event carrying the int read
                        // from offsets 1..4. Other codes raise nothing.
                        if (DataBuffer[0] == 55)
                        {
                            if (onAlarm != null)
                            {
                                onAlarm(this, new _IZKEMEvents_OnAlarmEvent(DataBuffer[0], 0u, 0));
                            }
                        }
                        else if (DataBuffer[0] == 53)
                        {
                            if (onDoor != null)
                            {
                                onDoor(this, new _IZKEMEvents_OnDoorEvent(DataBuffer[0]));
                            }
                        }
                        else if (DataBuffer[0] == 54)
                        {
                            if (onDoor != null)
                            {
                                onDoor(this, new _IZKEMEvents_OnDoorEvent(BitConverter.ToInt32(DataBuffer, 1)));
                            }
                        }
                        else if (DataBuffer[0] == 58)
                        {
                            if (onAlarm != null)
                            {
                                onAlarm(this, new _IZKEMEvents_OnAlarmEvent(DataBuffer[0], 0u, 0));
                            }
                        }
                        break;
                    case 1024:
                        // Keeps the raw 4-byte card number in ENVENT_CardNumver and sets HIDEvent
                        // before notifying.
                        Array.Copy(DataBuffer, ENVENT_CardNumver, 4);
                        this.HIDEvent = 1;
                        if (onHIDNum != null)
                        {
                            onHIDNum(this, new _IZKEMEvents_OnHIDNumEvent(BitConverter.ToUInt32(DataBuffer, 0)));
                        }
                        break;
                    case 2048:
                        // PIN widths above 5 read a 32-bit value at offset 4; other widths read 16
                        // bits there. Both read two 16-bit values at 0 and 2.
                        if ((this.m_PINWidth) > 5)
                        {
                            if (onWriteCard != null)
                            {
                                onWriteCard(this, new _IZKEMEvents_OnWriteCardEvent(
                                    BitConverter.ToUInt32(DataBuffer, 4),
                                    BitConverter.ToUInt16(DataBuffer, 0),
                                    BitConverter.ToUInt16(DataBuffer, 2)));
                            }
                        }
                        else
                        {
                            if (onWriteCard != null)
                            {
                                onWriteCard(this, new _IZKEMEvents_OnWriteCardEvent(
                                    BitConverter.ToUInt16(DataBuffer, 4),
                                    BitConverter.ToUInt16(DataBuffer, 0),
                                    BitConverter.ToUInt16(DataBuffer, 2)));
                            }
                        }
                        break;
                    case 4096:
                        if (onEmptyCard != null)
                        {
                            onEmptyCard(this, new _IZKEMEvents_OnEmptyCardEvent(BitConverter.ToUInt16(DataBuffer, 0)));
                        }
                        break;
                    case 8192:
                        if (onDeleteTemplate != null)
                        {
                            onDeleteTemplate(this, BitConverter.ToUInt32(DataBuffer, 0), DataBuffer[4]);
                        }
                        break;
                }
                return true;
            }
        }

        /// <summary>
        /// Reads one record at GetRTLogLoopAddr and advances the offset by that record's marshalled
        /// size. Returns 0 when no batch is loaded or the offset has reached RTLogSize. For
        /// example, if records were 32 bytes and RTLogSize were 96, three calls would return 1 and
        /// the fourth 0.
        /// </summary>
        private int Z_GetRTLog(ref int eventType, byte[] data)
        {
            TRTLog rtLog = new TRTLog();
            TNewRTLog newRtLog = new TNewRTLog();
            TTFTRTLog tftRtLog = new TTFTRTLog();
            int logSize;
            if (false == Connected)
            {
                return -1;
            }
            if (RTLogSize == 0 || null == GetRTLogStartAddr)
            {
                return 0;
            }
            if (GetRTLogLoopAddr >= RTLogSize)
            {
                return 0;
            }
            // The TFT flag takes precedence over IsNewRTStru, and the TRTLog layout is the
            // fallback.
            if (Is_TFTMachine == 1)
            {
                logSize = Marshal.SizeOf(tftRtLog);
                tftRtLog = (TTFTRTLog)RawDeserialize(GetRTLogStartAddr, GetRTLogLoopAddr, typeof(TTFTRTLog));
                eventType = tftRtLog.EventType;
                // TFT records copy TFTRTLOGSIZE bytes into data, and the fallback layout copies
                // RTLOGSIZE bytes.
                Array.Copy(tftRtLog.Data, data, TFTRTLOGSIZE);
                GetRTLogLoopAddr += logSize;
                return 1;
            }
            if (IsNewRTStru == 1)
            {
                logSize = Marshal.SizeOf(newRtLog);
                // This layout supplies only the event type; data keeps whatever it held before.
                newRtLog = (TNewRTLog)RawDeserialize(GetRTLogStartAddr, GetRTLogLoopAddr, typeof(TNewRTLog));
                eventType = newRtLog.EventType;
                GetRTLogLoopAddr += logSize;
                return 1;
            }
            logSize = Marshal.SizeOf(rtLog);
            rtLog = (TRTLog)RawDeserialize(GetRTLogStartAddr, GetRTLogLoopAddr, typeof(TRTLog));
            eventType = rtLog.EventType;
            Array.Copy(rtLog.Data, data, RTLOGSIZE);
            GetRTLogLoopAddr += logSize;
            return 1;
        }

        /// <summary>
        /// Reports the cached Is_TFTMachine flag without querying the device. A disconnected device
        /// reads as false because the helper clears isTFT before the connection check.
        /// </summary>
        public bool IsTFTMachine(int dwMachineNumber)
        {
            int isTFT = 0;
            Z_IsTFTMachine(ref isTFT);
            const int resultTFT = 1;
            if (isTFT == resultTFT)
            {
                return true;
            }
            return false;
        }

        private int Z_IsTFTMachine(ref int isTFT)
        {
            isTFT = 0;
            if (false == Connected)
            {
                return -1;
            }
            if (this.Is_TFTMachine == 1)
            {
                isTFT = 1;
            }
            return 1;
        }

        public bool PowerOffDevice(long dwMachineNumber)
        {
            // After the device accepts the power-off, the local connection is closed before
            // onDisConnected is raised, so handlers see the disconnected state.
            m_LastError = Z_PowerOffDevice();
            const int resultSuccess = 1;
            if (m_LastError == resultSuccess)
            {
                this.Disconnect();
                if (onDisConnected != null)
                {
                    onDisConnected(this);
                }
                return true;
            }
            else
            {
                return false;
            }
        }

        private int Z_PowerOffDevice()
        {
            ushort cmdOut;
            byte[] bufOut = null;
            const int outsize = 0;
            const int insize = 0;
            cmdOut = 1005;
            if (false == Connected)
            {
                return -1;
            }
            // No payload is sent: a null buffer with zero lengths.
            myInterface.SendCmd(ref cmdOut, bufOut, outsize, insize, WaitTimeForACommand);
            switch (cmdOut)
            {
                case 2000:
                    return 1;
                default:
                    return -2;
            }
        }

        public bool SetBatchUserInfoEx(int dwMachineNumber, int dwFromEnrollNumber, int dwToEnrollNumber, int VerifyStyle)
        {
            this.m_LastError = Z_SetBatchUserInfoEx(dwFromEnrollNumber, dwToEnrollNumber, VerifyStyle);
            if (1 == this.m_LastError)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        private int Z_SetBatchUserInfoEx(int dwFromEnrollNumber, int dwToEnrollNumber, int VerifyStyle)
        {
            UInt16 cmdOut;
            const int outsize = 12;
            const int insize = 12;
            cmdOut = 3004;
            byte[] inBuf;
            inBuf = new byte[30];
            if (false == Connected)
            {
                return -1;
            }
            // The request is three 4-byte ints: the from number at 0, the to number at 4 and
            // VerifyStyle at 8. That makes 12 bytes sent from a 30-byte buffer.
            Array.Copy(BitConverter.GetBytes(dwFromEnrollNumber), inBuf, Marshal.SizeOf(dwFromEnrollNumber));
            Array.Copy(BitConverter.GetBytes(dwToEnrollNumber), 0, inBuf, 4, Marshal.SizeOf(dwToEnrollNumber));
            Array.Copy(System.BitConverter.GetBytes(VerifyStyle), 0, inBuf, 8, Marshal.SizeOf(VerifyStyle));
            myInterface.SendCmd(ref cmdOut, inBuf, outsize, insize, WaitTimeForACommand);
            if (cmdOut != 2000)
            {
                return -2;
            }
            return 1;
        }

        /// <summary>
        /// Only Length values from 5 to 50 are accepted; outside that range m_LastError becomes 0
        /// and no call is made. The Part strings come straight from the helper. Name is decoded
        /// from NameBuf, stripped of fixed sequences, cut at the first NUL, then stripped of one
        /// more sequence.
        /// </summary>
        public bool SSR_GetBarCode(int Length, ref string Name, ref string Part1, ref string Part2, ref string Part3, ref string Part4, ref string Part5)
        {
            byte[] NameBuf = new byte[MAX_BARCODE_NAME_LEN + 1];
            if (Length < 5 || Length > 50)
            {
                m_LastError = 0;
                return false;
            }
            m_LastError = Z_SSR_GetBarCode(Length, NameBuf, ref Part1, ref Part2, ref Part3, ref Part4, ref Part5);
            if (m_LastError != 1)
            {
                return false;
            }
            else
            {
                Name = System.Text.Encoding.Default.GetString(NameBuf).Replace("ÿÿÿE¥çv", "").Replace("u\u000C\u0090É\u0004\u00A0Ø‡", "").Replace("¥", "").Replace("*v,", "");
                if (Name.IndexOf("\0") != -1)
                {
                    Name = Name.Remove(Name.IndexOf("\0"));
                }
                Name = Name.Replace("\u0005èxþÿÿÿ\nräu\nräu,\u0090\u0001\u0010", "");
                return true;
            }
        }
    }
}
