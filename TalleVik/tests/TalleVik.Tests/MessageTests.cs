/*
 * Each test calls Connect (except RefusedWhenNotConnected) and then drives one area of
 * CZKEUEMNetClass through a set, read back, delete and clear cycle, checking each boolean result.
 * The expected Error() values follow the class's m_LastError scale: 0 no data, 4 bad argument, -1
 * not connected, -2 bad reply. Events raised by the class are queued into a BlockingCollection
 * from the handler and taken with a 5000 ms limit, so an event that never comes fails the test
 * instead of hanging it.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using TalleVik;
using Xunit;

namespace TalleVik.Tests
{
    // Short messages, work codes, users' work codes, the lock, enrollment: through
    // CZKEUEMNetClass against the terminal stand-in.
    public class MessageTests : StandInTest
    {
        // Old layout; DeleteUserSMS works after a failed call too.
        [Fact]
        public void ShortMessagesAndTheirUsers()
        {
            Connect();
            int tag = 0, minutes = 0;
            string start = "", text = "";
            // Two messages are stored so that deleting message 1 can be told apart from clearing
            // all: message 2 outlives DeleteSMS and is gone only after ClearSMS.
            Assert.True(zk.SetSMS(1, 1, 254, 60, "2024-05-01 08:00:00", "Hi"));
            Assert.True(zk.SetSMS(1, 2, 253, 5, "2024-06-01 09:30:00", "Two"));
            Assert.True(zk.GetSMS(1, 1, ref tag, ref minutes, ref start, ref text));
            // TrimEnd drops trailing NULs, so a text read back from a padded field still equals
            // "Hi".
            Assert.Equal(new object[] { 254, 60, "2024-05-01 08:00:00", "Hi" }, new object[] { tag, minutes, start, text.TrimEnd('\0') });
            Assert.True(zk.SetUserSMS(1, 101, 1));
            // Message 9 was never set, so the read fails.
            Assert.False(zk.GetSMS(1, 9, ref tag, ref minutes, ref start, ref text));
            Assert.True(zk.DeleteUserSMS(1, 101, 1));
            // A second delete of the same user link reports failure rather than success.
            Assert.False(zk.DeleteUserSMS(1, 101, 1));
            Assert.True(zk.DeleteSMS(1, 1));
            Assert.False(zk.GetSMS(1, 1, ref tag, ref minutes, ref start, ref text));
            Assert.False(zk.DeleteSMS(1, 1));
            Assert.True(zk.SetUserSMS(1, 101, 2));
            Assert.True(zk.ClearUserSMS(1));
            // ClearUserSMS removed the link set just before, so deleting it afterwards fails.
            Assert.False(zk.DeleteUserSMS(1, 101, 2));
            Assert.True(zk.ClearSMS(1));
            Assert.False(zk.GetSMS(1, 2, ref tag, ref minutes, ref start, ref text));
        }

        // New layout (a terminal whose fingerprint version names 10) carries longer text; the
        // string-ID user calls find no such user on an empty terminal.
        [Fact]
        public void ShortMessagesInTheNewLayout()
        {
            Connect("~ZKFPVersion=10");
            int tag = 0, minutes = 0;
            // The 100-character text must come back whole in the round trip below.
            string start = "", text = "", longText = new string('x', 100);
            Assert.True(zk.SetSMS(1, 7, 1, 30, "2025-02-03 04:05:06", longText));
            Assert.True(zk.GetSMS(1, 7, ref tag, ref minutes, ref start, ref text));
            Assert.Equal(new object[] { 1, 30, "2025-02-03 04:05:06", longText }, new object[] { tag, minutes, start, text.TrimEnd('\0') });
            // With no users stored yet, both string-ID calls fail with 0, the no-data code, not a
            // reply error.
            Assert.False(zk.SSR_SetUserSMS(1, "101", 7));
            Assert.Equal(0, Error());
            Assert.False(zk.SSR_DeleteUserSMS(1, "101", 7));
            Assert.Equal(0, Error());
            Assert.True(zk.SSR_SetUserInfo(1, "101", "Ann", "", 0, true));
            Assert.True(zk.ReadAllUserID(1));
            Assert.True(zk.SSR_SetUserSMS(1, "101", 7));
            Assert.True(zk.SSR_DeleteUserSMS(1, "101", 7));
            Assert.False(zk.SSR_DeleteUserSMS(1, "101", 7));
        }

        [Fact]
        public void WorkCodes()
        {
            Connect();
            int code = 0, flag = 0;
            string name = "", detail;
            Assert.True(zk.SetWorkCode(1, 123));
            Assert.True(zk.GetWorkCode(1, ref code));
            Assert.Equal(123, code);
            // ID 65535 is refused with 0, not with the bad-argument code 4.
            Assert.False(zk.SetWorkCode(65535, 1));
            Assert.Equal(0, Error());
            // The ID is wider than 16 bits and the name has a non-ASCII letter, so both must
            // survive the round trip.
            Assert.True(zk.SSR_SetWorkCode(123456789, "Répair"));
            Assert.True(zk.SSR_GetWorkCode(123456789, ref name));
            Assert.Equal("Répair", name.TrimEnd('\0'));
            Assert.True(zk.SetWorkCodeEx_Spa(300, 5, 1, "détail"));
            Assert.True(zk.GetWorkCodeEx_Spa(300, ref code, ref flag, out detail));
            Assert.Equal(new object[] { 5, 1, "détail" }, new object[] { code, flag, detail.TrimEnd('\0') });
            // A flag of 257 does not fit in a byte and is refused with 4.
            Assert.False(zk.SetWorkCodeEx_Spa(1, 5, 257, "x"));
            Assert.Equal(4, Error());
            Assert.True(zk.SSR_DeleteWorkCode(123456789));
            Assert.False(zk.SSR_GetWorkCode(123456789, ref name));
            Assert.True(zk.SSR_SetWorkCode(6, "Build"));
            Assert.True(zk.SSR_ClearWorkCode());
            Assert.False(zk.SSR_GetWorkCode(6, ref name));
            Assert.True(zk.DeleteWorkCode(1));
            Assert.False(zk.DeleteWorkCode(1));
            Assert.False(zk.GetWorkCode(1, ref code));
            Assert.True(zk.ClearWorkCode());
            // After ClearWorkCode the extended entry 300 is gone too, and this read fails with -2
            // rather than the 0 of the other missing reads.
            Assert.False(zk.GetWorkCodeEx_Spa(300, ref code, ref flag, out detail));
            Assert.Equal(-2, Error());
        }

        [Fact]
        public void UsersWorkCodes()
        {
            Connect();
            int user = 0, code = 0;
            // On an empty terminal the walk fails at once with 0.
            Assert.False(zk.GetAllUserWorkCode(ref user, ref code));
            Assert.Equal(0, Error());
            Assert.True(zk.SetUserWorkCode(101, 5));
            Assert.True(zk.SetUserWorkCode(70000, 6));
            var got = new List<int>();
            // The walk returns records in the order they were set, and 70000, above 16 bits, keeps
            // its value.
            while (zk.GetAllUserWorkCode(ref user, ref code)) { got.Add(user); got.Add(code); }
            Assert.Equal(new[] { 101, 5, 70000, 6 }, got);
            Assert.True(zk.DeleteUserWorkCode(101, 5));
            Assert.False(zk.DeleteUserWorkCode(101, 5));
            Assert.True(zk.ClearUserWorkCode());
            Assert.False(zk.GetAllUserWorkCode(ref user, ref code));
            // A walk after a clear starts at the first record.
            Assert.True(zk.SetUserWorkCode(101, 5) && zk.SetUserWorkCode(102, 7));
            // This walk has taken 101 and still has 102 ahead when the records are cleared.
            Assert.True(zk.GetAllUserWorkCode(ref user, ref code));
            Assert.True(zk.ClearUserWorkCode() && zk.SetUserWorkCode(103, 8));
            Assert.True(zk.GetAllUserWorkCode(ref user, ref code));
            // The next step returns 103, the first record after the clear, not 102 from before it.
            Assert.Equal(103, user);
        }

        [Fact]
        public void LockAndDoorState()
        {
            Connect();
            int state = -1;
            // The door reads 0 before any call; ACUnlock and OpenLock each give 1, CloseLock gives
            // 0.
            Assert.True(zk.GetDoorState(1, ref state));
            Assert.Equal(0, state);
            Assert.True(zk.ACUnlock(1, 5));
            Assert.True(zk.GetDoorState(1, ref state));
            Assert.Equal(1, state);
            Assert.True(zk.CloseLock());
            Assert.True(zk.GetDoorState(1, ref state));
            Assert.Equal(0, state);
            Assert.True(zk.OpenLock());
            Assert.True(zk.GetDoorState(1, ref state));
            Assert.Equal(1, state);
        }

        // A five-digit ID, a string ID and the string-ID form each come back as enrolled.
        [Fact]
        public void EnrollmentPushesTheEnrolledFinger()
        {
            var got = new BlockingCollection<string>();
            // The handler records the PIN and finger as "pin/finger" for comparison with the IDs
            // sent.
            zk.OnEnrollFinger += (sender, pin, finger, result, length, template) => got.Add(pin + "/" + finger);
            Connect();
            // The event mask is registered before any enrollment starts.
            Assert.True(zk.RegEvent(1, 8));
            string e;
            Assert.True(zk.StartEnroll(10001, 3));
            Assert.True(got.TryTake(out e, 5000));
            Assert.Equal("10001/3", e);
            Assert.True(zk.StartEnrollEx("101", 0, 1));
            Assert.True(got.TryTake(out e, 5000));
            Assert.Equal("101/0", e);
            Assert.True(zk.SSR_StartEnrollEx_Spa("102", 2));
            Assert.True(got.TryTake(out e, 5000));
            Assert.Equal("102/2", e);
            Assert.True(zk.CancelOperation());
            Assert.True(zk.StartIdentify());
            // Finger index 11 is refused with 4.
            Assert.False(zk.StartEnrollEx("101", 11, 0));
            Assert.Equal(4, Error());
            // A terminal with numeric IDs refuses an ID that is not a number.
            Assert.False(zk.StartEnrollEx("A1", 0, 0));
            Assert.Equal(4, Error());
        }

        /// <summary>
        /// Builds an n-byte template whose bytes 8 and 9 hold n high byte first: for 500 that is 1
        /// and 244, since 1 × 256 + 244 = 500.
        /// </summary>
        static byte[] Template(int n) { var t = new byte[n]; t[8] = (byte)(n >> 8); t[9] = (byte)n; return t; }

        // A card written with four templates, then emptied; a card write takes a first template.
        [Fact]
        public void CardIsWrittenAndEmptied()
        {
            var got = new BlockingCollection<string>();
            zk.OnWriteCard += (sender, e) => got.Add(e.enrollNumber + "/" + e.actionResult + "/" + e.length);
            zk.OnEmptyCard += (sender, e) => got.Add("empty/" + e.actionResult);
            Connect();
            // 2048 | 4096 is 6144, two bits registered before the card calls so the two handlers
            // above can receive their events.
            Assert.True(zk.RegEvent(1, 2048 | 4096));
            string e1;
            Assert.True(zk.WriteCard(1, 101, 0, Template(500), 1, Template(600), 2, Template(100), 3, Template(200)));
            Assert.True(got.TryTake(out e1, 5000));
            // 1400 is the sum of the four template sizes: 500 + 600 + 100 + 200.
            Assert.Equal("101/0/1400", e1);
            Assert.True(zk.EmptyCard(1));
            Assert.True(got.TryTake(out e1, 5000));
            Assert.Equal("empty/0", e1);
            Assert.False(zk.WriteCard(1, 101, 0, null, 1, null, 2, null, 3, null));
        }

        [Fact]
        public void RefusedWhenNotConnected()
        {
            // Connect is not called here, so each call fails with -1.
            int tag = 0, state = 0;
            string start = "", text = "";
            Assert.False(zk.GetSMS(1, 1, ref tag, ref tag, ref start, ref text));
            Assert.Equal(-1, Error());
            Assert.False(zk.SSR_SetWorkCode(5, "x"));
            Assert.Equal(-1, Error());
            Assert.False(zk.GetDoorState(1, ref state));
            Assert.Equal(-1, Error());
            Assert.False(zk.StartEnroll(1, 0));
            Assert.Equal(-1, Error());
        }
    }
}
