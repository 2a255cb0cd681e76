using System;
using System.Collections.Generic;
using System.Threading;
using Xunit;

namespace TalleVik.Tests
{
    // Attendance and operation logs and the real-time events, through CZKEUEMNetClass against the
    // terminal stand-in; records come from punch lines, events from "event TYPE bytes" lines.
    public class LogTests : StandInTest
    {
        void Punch(params string[] lines)
        {
            foreach (string l in lines) standIn.StandardInput.WriteLine(l);
            while (!standIn.StandardOutput.ReadLine().StartsWith("stored " + lines.Length)) { }
        }

        /// <summary>
        /// These fields serve as the ref targets of the reader helpers and stay set to the last
        /// record read.
        /// </summary>
        int pin, vm, io, y, mo, d, h, mi, s, wc, rs, op, p1, p2, p3, p4, units, other, task;
        string id = "", time = "", project = "", job = "";

        /// <summary>
        /// Joins the ID, vm, io and the six date and time parts; wc and rs are read but left out.
        /// </summary>
        string Ext() { return zk.GetGeneralExtLogData(1, ref pin, ref vm, ref io, ref y, ref mo, ref d, ref h, ref mi, ref s, ref wc, ref rs) ? string.Join(" ", pin, vm, io, y, mo, d, h, mi, s) : null; }

        string Ssr() { return zk.SSR_GetGeneralLogData(1, ref id, ref vm, ref io, ref y, ref mo, ref d, ref h, ref mi, ref s, ref wc) ? string.Join(" ", id, vm, io, y, mo, d, h, mi, s) : null; }

        /// <summary>
        /// Only the year and the seconds of the date go into the string, next to the job-costing
        /// fields.
        /// </summary>
        string Jc() { return zk.SSR_GetGeneralLogData_JC(ref id, ref vm, ref io, ref y, ref mo, ref d, ref h, ref mi, ref s, ref units, ref other, ref project, ref job, ref task) ? string.Join(" ", id, vm, io, y, s, units, other, project, job, task) : null; }

        /// <summary>
        /// Only op and p1 of an operation record go into the string.
        /// </summary>
        string Op() { return zk.GetSuperLogData2(1, ref wc, ref rs, ref p4, ref p1, ref p2, ref op, ref p3, ref y, ref mo, ref d, ref h, ref mi, ref s) ? op + " " + p1 : null; }

        [Fact]
        public void AttendanceLogReadsDeletesByTimeAndClears()
        {
            Connect();
            Punch("7 1 2 2024-05-01 08:30:05", "8 4 1 2024-05-02 17:45:10");
            // The first record comes through GetGeneralLogDataStr and the second through Ext. A
            // punch line's second number arrives in io and its third in vm, so "7 1 2" reads as vm
            // 2 and io 1.
            Assert.True(zk.ReadAllGLogData(1));
            Assert.True(zk.GetGeneralLogDataStr(1, ref pin, ref vm, ref io, ref time));
            Assert.Equal("7 2 1 2024-05-01 08:30:05", pin + " " + vm + " " + io + " " + time);
            Assert.Equal("8 1 4 2024 5 2 17 45 10", Ext());
            // Past the last record the reader returns false, and the error stays 0.
            Assert.Null(Ext());
            Assert.Equal(0, Error());
            // Deleting everything before May 2 removes the record of May 1, and only the record of
            // May 2 remains.
            Assert.True(zk.SSR_DelLogByTime_Spa("2024-05-02 00:00:00"));
            Assert.True(zk.ReadLog(0));
            Assert.Equal("8", Ext().Split(' ')[0]);
            Assert.Null(Ext());
            // After the clear, reading fails with error 0: an empty log is not an error.
            Assert.True(zk.ClearGLog(1));
            Assert.False(zk.ReadGeneralLogData(1));
            Assert.Equal(0, Error());
            Punch("9 0 1 2024-05-03 09:00:00");
            Assert.True(zk.ReadGeneralLogData(1));
            Assert.True(zk.ClearLogData(1));
            Assert.False(zk.ReadGeneralLogData(1));
        }

        // Nothing is read or cleared unconnected; a time that is not one is refused before anything is sent.
        [Fact]
        public void LogsAndEventsNeedAConnectionAndDeletionATime()
        {
            Assert.False(zk.ReadGeneralLogData(1) || zk.GetGeneralLogDataStr(1, ref pin, ref vm, ref io, ref time) || zk.ClearGLog(1)
                || zk.ClearSLog(1) || zk.RegEvent(1, 1) || zk.ReadRTLog(1));
            Assert.Equal(-1, Error());
            // Month 13, hour 24, month 0, April 31 and a date without a time are each refused with
            // 4.
            Assert.False(zk.SSR_DelLogByTime_Spa("2024-13-01 00:00:00"));
            Assert.Equal(4, Error());
            foreach (string t in new[] { "2024-05-01 24:00:00", "2024-00-01 00:00:00", "2024-04-31 00:00:00" })
            {
                Assert.False(zk.SSR_DelLogByTime_Spa(t));
                Assert.Equal(4, Error());
            }
            Assert.False(zk.SSR_DelLogByTime_Spa("2024-05-01"));
            Assert.Equal(4, Error());
        }

        [Fact]
        public void ExtendedRecordsReadWithTheirFields()
        {
            Connect("ExtendFmt=1");
            Punch("12 3 1 2024-06-07 10:20:30");
            Assert.True(zk.ReadGeneralLogData(1));
            Assert.Equal("12 1 3 2024 6 7 10 20 30", Ext());
        }

        [Fact]
        public void StringIdRecordsReadWithSsr()
        {
            Connect("ATTLOG=ssr");
            Punch("345 5 2 2024-06-07 10:20:30", "346 0 1 2024-06-08 11:00:00");
            Assert.True(zk.ReadGeneralLogData(1));
            Assert.Equal("345 2 5 2024 6 7 10 20 30", Ssr());
            Assert.Equal("346 1 0 2024 6 8 11 0 0", Ssr());
            Assert.Null(Ssr());
        }

        [Fact]
        public void JobCostingRecordsReadWithTheirFields()
        {
            Connect("ATTLOG=jc");
            Punch("jc 4321 2 1 2024-06-07 10:20:30 3 4 1001 2002 5");
            Assert.True(zk.ReadGeneralLogData(1));
            // The punch "2 1" arrives as vm 1 and io 2. It is followed by 3 and 4 as units and
            // other, then project 1001, job 2002 and task 5.
            Assert.Equal("4321 1 2 2024 30 3 4 1001 2002 5", Jc());
            Assert.Null(Jc());
        }

        // Clearing the attendance log is logged as operation 15 with the records removed; clearing
        // the operation log leaves one record of that, operation 33.
        [Fact]
        public void OperationLogRecordsWhatWasCleared()
        {
            Connect();
            Punch("7 1 1 2024-05-01 08:30:00", "8 1 1 2024-05-01 08:31:00");
            // The operation log starts empty, which reads as false with error 0.
            Assert.False(zk.ReadSuperLogData(1));
            Assert.Equal(0, Error());
            Assert.True(zk.ClearGLog(1));
            Assert.True(zk.ReadAllSLogData(1));
            Assert.True(zk.GetSuperLogData(1, ref wc, ref rs, ref p3, ref p1, ref p2, ref op, ref p4, ref y, ref mo, ref d, ref h, ref mi, ref s));
            // The clear is logged as operation 15 with p1 2, the two records removed, in the
            // current year.
            Assert.Equal(new[] { 15, 2, DateTime.Now.Year }, new[] { op, p1, y });
            // The clear was the only operation logged.
            Assert.Null(Op());
            DateTime a = DateTime.Now.AddHours(-1), b = DateTime.Now.AddHours(1);
            // The time window runs from one hour before now to the end of the hour after, so it
            // takes in the clear just made.
            Assert.True(zk.ReadSuperLogDataEx(1, a.Year, a.Month, a.Day, a.Hour, 0, 0, b.Year, b.Month, b.Day, b.Hour, 59, 59, 0));
            Assert.True(zk.GetSuperLogDataEx(1, ref id, ref p4, ref p1, ref p2, ref op, ref p3, ref y, ref mo, ref d, ref h, ref mi, ref s));
            Assert.Equal(new[] { 2, DateTime.Now.Year }, new[] { p1, y });
            Assert.False(zk.GetSuperLogDataEx(1, ref id, ref p4, ref p1, ref p2, ref op, ref p3, ref y, ref mo, ref d, ref h, ref mi, ref s));
            Assert.True(zk.ClearSLog(1));
            Assert.True(zk.ReadSuperLogData(1));
            // ClearSLog leaves exactly one record, operation 33 with p1 1.
            Assert.Equal("33 1", Op());
        }

        /// <summary>
        /// Written by the event handlers off the test thread, so every access goes through its
        /// lock.
        /// </summary>
        readonly List<string> got = new List<string>();

        /// <summary>
        /// Adds the event text and wakes any WaitFor blocked on the list.
        /// </summary>
        void Got(string e) { lock (got) { got.Add(e); Monitor.PulseAll(got); } }

        void Push(int type, params int[] bytes) { standIn.StandardInput.WriteLine("event " + type + " " + string.Join(" ", bytes)); }

        /// <summary>
        /// Each wait lasts up to 5 seconds; if one times out before n entries have arrived, the
        /// assertion fails instead of the test hanging.
        /// </summary>
        void WaitFor(int n) { lock (got) while (got.Count < n) Assert.True(Monitor.Wait(got, 5000)); }

        [Fact]
        public void PushedEventsRaiseTheirHandlersWithTheirFields()
        {
            Connect();
            zk.OnAttTransactionEx += (o, pin, valid, state, verify, y, mo, d, h, mi, s, wc) => Got("att " + pin + " " + valid + " " + state + " " + verify + " " + wc);
            zk.OnFinger += o => Got("finger");
            zk.OnNewUser += (o, pin, enroll, machine, backup) => Got("newuser " + pin + " " + backup[0] + " " + machine[0] + " " + enroll[0]);
            zk.OnEnrollFinger += (o, pin, finger, result, len, tmp) => Got("enroll " + pin + " " + finger + " " + result + " " + len);
            zk.OnKeyPress += (o, e) => Got("key " + e.key);
            zk.OnVerify += (o, id, state) => Got("verify " + id);
            zk.OnFingerFeature += (o, e) => Got("feature " + e.score);
            zk.OnDoor += (o, e) => Got("door " + e.eventType);
            zk.OnAlarm += (o, e) => Got("alarm " + e.alarmType);
            zk.OnIsInvalidUser += (o, pin, rest) => Got("invalid " + pin + " " + rest[0] + " " + rest[1]);
            zk.OnHIDNum += (o, e) => Got("hid " + e.cardNumber);
            zk.OnWriteCard += (o, e) => Got("write " + e.enrollNumber + " " + e.actionResult + " " + e.length);
            zk.OnEmptyCard += (o, e) => Got("empty " + e.actionResult);
            zk.OnDeleteTemplate += (o, pin, finger) => Got("delete " + pin + " " + finger);
            zk.OnEnterMenu += (o, id) => Got("menu " + id);
            zk.OnEventNum += (o, n) => Got("eventnum " + n);
            // The 0xFFFF mask covers every event bit used below, so each pushed event reaches its
            // handler.
            Assert.True(zk.RegEvent(1, 0xFFFF));
            // The work code bytes are 0 here, so the pushed event shows work code 0, while the
            // polled record below shows 77.
            Push(1, 7, 0, 2, 17, 24, 5, 1, 8, 30, 0, 77, 0, 0, 0);
            Push(2);
            Push(4, 42, 0, 3, 1, 2, 3, 4, 5, 65, 66, 67, 68, 69, 70, 71, 72);
            Push(8, 0, 0, 0, 2, 9, 0, 6);
            Push(16, 5);
            Push(128, 42, 0, 0, 0);
            Push(256, 80);
            Push(512, 53, 0, 0, 0);
            // The second door event carries 8 bytes, and its door type of 2 comes from the bytes
            // after the first four.
            Push(512, 54, 0, 0, 0, 2, 0, 0, 0);
            Push(512, 58, 0, 0, 0);
            Push(600, 9, 0, 1, 2);
            // Read as a little-endian number, the bytes 57 and 48 give 57 + 48 × 256 = 12345.
            Push(1024, 57, 48, 0, 0);
            Push(2048, 0, 0, 0, 2, 9, 0);
            Push(4096, 1, 0);
            Push(8192, 9, 0, 0, 0, 3);
            Push(16384, 77, 69, 78, 85, 48, 48, 48, 48, 49);
            Push(32768, 7, 0, 0, 0);
            // Seventeen pushes raise seventeen entries, one per push.
            WaitFor(17);
            Assert.Equal(new[] { "att 7 1 1 2 0", "finger", "newuser 42 3 1 65", "enroll 9 6 0 512", "key 5", "verify 42", "feature 80",
                "door 53", "door 2", "alarm 58", "invalid 9 1 2", "hid 12345", "write 9 0 512", "empty 1", "delete 9 3",
                "menu MENU00001", "eventnum 7" }, got);
            string card = "";
            Assert.True(zk.GetHIDEventCardNumAsStr(ref card));
            Assert.Equal("12345", card);
            // Polled again, they raise the same (with the work code of the record); events 600,
            // 16384 and 32768 are not polled, and the 8-byte door event is read at another offset.
            Assert.True(zk.ReadRTLog(1));
            // GetRTLog raises one handler per polled event and returns false when none is left.
            while (zk.GetRTLog(1)) { }
            Assert.Equal(0, Error());
            // The 14 polled events come from the 17 pushed, less the three types that are not
            // polled: 17 + 14 = 31 entries.
            Assert.Equal(31, got.Count);
            got.RemoveRange(0, 17);
            // Index 8 of the polled entries is the 8-byte door event, whose value differs from the
            // pushed one and is removed before comparing.
            got.RemoveAt(8);
            Assert.Equal(new[] { "att 7 1 1 2 77", "finger", "newuser 42 3 1 65", "enroll 9 6 0 512", "key 5", "verify 42", "feature 80",
                "door 53", "alarm 58", "hid 12345", "write 9 0 512", "empty 1", "delete 9 3" }, got);
        }

        // An ID that is empty or not a number reaches the handlers as 0.
        [Fact]
        public void EventWithoutANumericIdRaisesIdZero()
        {
            Connect("~ZKFPVersion=10 PINWidth=9");
            // A 69-value event whose leading ID bytes are all 0. Bytes 24 and 25 carry the verify
            // value and the state, and bytes 26 to 31 the year after 2000, month, day, hour,
            // minute and second.
            var e = new int[69];
            e[24] = 2; e[25] = 1; e[26] = 24; e[27] = 5; e[28] = 1; e[29] = 8; e[30] = 30; e[31] = 15;
            zk.OnAttTransactionEx += (o, pin, valid, state, verify, y, mo, d, h, mi, s, wc) => Got("att " + pin + " " + state);
            zk.OnJobCostingTransactionEx += (o, pin, st, vf, wc, y, mo, d, h, mi, s, sn, usn, machine, tna, over) => Got("jc " + pin);
            Assert.True(zk.RegEvent(1, 0xFFFF));
            Push(1, e);
            // The letter A makes the ID text non-numeric, which also reaches the handlers as 0.
            e[0] = 'A';
            Push(1, e);
            WaitFor(4);
            Assert.True(zk.ReadRTLog(1));
            while (zk.GetRTLog(1)) { }
            // Each push raises both handlers, four entries in all; the two polled records raise
            // only the attendance handler.
            Assert.Equal(new[] { "att 0 1", "jc 0", "att 0 1", "jc 0", "att 0 1", "att 0 1" }, got);
        }

        // A terminal of fingerprint version 10 with long IDs sends the ID as text and the
        // job-costing fields after it; the same event is then read again by polling.
        [Fact]
        public void JobCostingEventIsPushedAndPolled()
        {
            Connect("~ZKFPVersion=10 PINWidth=9 WorkCode=1");
            var e = new int[69];
            e[0] = '1'; e[1] = '2'; e[2] = '3';
            e[24] = 2; e[25] = 1; e[26] = 24; e[27] = 5; e[28] = 1; e[29] = 8; e[30] = 30; e[31] = 15;
            // Byte 32 is the work code 77. Bytes 36 and 40 carry the last two job-costing fields
            // (4 and 5), the text at 44 and 52 the next two (55 and 66), and byte 64 the one
            // between them (7), as the expected strings show.
            e[32] = 77; e[36] = 4; e[40] = 5; e[44] = '5'; e[45] = '5'; e[52] = '6'; e[53] = '6'; e[64] = '7';
            zk.OnAttTransactionEx += (o, pin, valid, state, verify, y, mo, d, h, mi, s, wc) => Got("att " + pin + " " + state + " " + verify + " " + wc);
            zk.OnJobCostingTransactionEx += (o, pin, st, vf, wc, y, mo, d, h, mi, s, sn, usn, machine, tna, over) =>
                Got("jc " + pin + " " + y + "-" + mo + "-" + d + " " + h + ":" + mi + ":" + s + " " + sn + " " + usn + " " + machine + " " + tna + " " + over);
            Assert.True(zk.RegEvent(1, 0xFFFF));
            Push(1, e);
            WaitFor(2);
            Assert.True(zk.ReadRTLog(1));
            Assert.True(zk.GetRTLog(1));
            // Polling raises only the attendance handler, with the same fields as the pushed
            // event.
            Assert.Equal(new[] { "att 123 1 2 77", "jc 123 2024-5-1 8:30:15 55 66 7 4 5", "att 123 1 2 77" }, got);
            // The single pushed event gives a single record, so the next poll returns false with
            // error 0.
            Assert.False(zk.GetRTLog(1));
            Assert.Equal(0, Error());
        }
    }
}
