/*
 * Exercises the access-control and per-user extra commands of CZKEUEMNetClass against a connected
 * test terminal, mostly as set-then-get round trips on machine number 1. Every test but the last
 * calls Connect() before using zk; the last checks that the same commands fail without it.
 * Failures are checked through Error(): these tests expect -1 when not connected, 4 when an
 * argument is out of range or badly formatted, and -100 when the requested record does not exist.
 * For user holidays and e-tickets, a read call comes first, and the get calls after it return the
 * stored entries one at a time.
 */
using TalleVik;
using Xunit;

namespace TalleVik.Tests
{
    // Access control (time zones, groups, unlock combinations, holidays) and the per-user extras,
    // through CZKEUEMNetClass against the terminal stand-in.
    public class AccessTests : StandInTest
    {
        [Fact]
        public void TimeZonesAndGroupsRoundTrip()
        {
            Connect();
            // tz is reused as the out value for every string read in this test, so each assertion
            // checks only the call just before it.
            string week = "08001800080018000800180008001800080018000900120000000000", tz = "";
            Assert.True(zk.SetTZInfo(1, 2, week));
            Assert.True(zk.GetTZInfo(1, 2, ref tz));
            Assert.Equal(week, tz);
            Assert.True(zk.SetUserTZStr(1, 101, "1:2:3:0"));
            Assert.True(zk.GetUserTZStr(1, 101, ref tz));
            Assert.Equal("1:2:3:0", tz);

            int g = 0, t1 = 0, t2 = 0, t3 = 0, h = 0, v = 0;
            Assert.True(zk.SetUserGroup(1, 101, 7));
            Assert.True(zk.GetUserGroup(1, 101, ref g));
            Assert.Equal(7, g);
            // SSR_SetGroupTZ takes three time zones, a holiday value and a verify value for group
            // 12, and they come back in the same order.
            Assert.True(zk.SSR_SetGroupTZ(1, 12, 4, 5, 6, 1, 3));
            Assert.True(zk.SSR_GetGroupTZ(1, 12, ref t1, ref t2, ref t3, ref h, ref v));
            Assert.Equal(new[] { 4, 5, 6, 1, 3 }, new[] { t1, t2, t3, h, v });
            // Group 100 is refused while group 12 is accepted, so group numbers have an upper
            // bound somewhere between them.
            Assert.False(zk.SSR_SetGroupTZ(1, 100, 4, 5, 6, 1, 3));
            Assert.True(zk.SetGroupTZStr(1, 2, "7:8:9"));
            Assert.True(zk.GetGroupTZStr(1, 2, ref tz));
            // String reads can carry trailing NUL characters, hence the TrimEnd before comparing.
            Assert.Equal("7:8:9", tz.TrimEnd('\0'));
            Assert.True(zk.SetGroupTZStr(1, 5, "10:11:12:13"));
            Assert.True(zk.GetGroupTZStr(1, 5, ref tz));
            // A fourth field is dropped: "10:11:12:13" is stored as only its first three fields.
            Assert.Equal("10:11:12", tz.TrimEnd('\0'));
            Assert.True(zk.SetGroupTZStr(1, 6, "5"));
            Assert.True(zk.GetGroupTZStr(1, 6, ref tz));
            // Missing fields are padded as empty, so "5" reads back as "5::".
            Assert.Equal("5::", tz.TrimEnd('\0'));
            // Group 3 was never given time zones, so the read fails with -100, the not-found code.
            Assert.False(zk.SSR_GetGroupTZ(1, 3, ref t1, ref t2, ref t3, ref h, ref v));
            Assert.Equal(-100, Error());
        }

        // A terminal with text enrollment numbers finds each user's group by the number's text.
        [Fact]
        public void GroupsOfUsersOnTextIdTerminals()
        {
            // The option string puts the terminal into text enrollment-number mode.
            Connect("~ZKFPVersion=10");
            int g = 0;
            Assert.True(zk.SSR_SetUserInfo(1, "7", "Ann", "", 0, true));
            Assert.True(zk.SSR_SetUserInfo(1, "8", "Bob", "", 0, true));
            // SetUserGroup takes a numeric id, and on this terminal it must find the users stored
            // under the texts "7" and "8".
            Assert.True(zk.SetUserGroup(1, 7, 3));
            Assert.True(zk.SetUserGroup(1, 8, 5));
            Assert.True(zk.GetUserGroup(1, 7, ref g));
            // Setting user 8's group afterwards must not overwrite user 7's group.
            Assert.Equal(3, g);
        }

        [Fact]
        public void UnlockCombinationsAndHolidaysRoundTripUntilAccessConfigIsCleared()
        {
            Connect();
            int a = 0, b = 0, c = 0, d = 0, e = 0;
            Assert.True(zk.SSR_SetUnLockGroup(1, 2, 1, 3, 0, 0, 0));
            Assert.True(zk.SSR_GetUnLockGroup(1, 2, ref a, ref b, ref c, ref d, ref e));
            Assert.Equal(new[] { 1, 3, 0, 0, 0 }, new[] { a, b, c, d, e });
            // Index 11 is refused while index 2 is accepted.
            Assert.False(zk.SSR_SetUnLockGroup(1, 11, 1, 3, 0, 0, 0));
            string text = "";
            Assert.True(zk.SetUnlockGroups(1, "1:3"));
            Assert.True(zk.GetUnlockGroups(1, ref text));
            Assert.Equal("1:3", text.TrimEnd('\0'));
            // Passing null clears the unlock combinations, which then read back as empty text.
            Assert.True(zk.SetUnlockGroups(1, null));
            Assert.True(zk.GetUnlockGroups(1, ref text));
            Assert.Equal("", text.TrimEnd('\0'));
            Assert.True(zk.SSR_SetHoliday(1, 5, 12, 24, 12, 26, 2));
            Assert.True(zk.SSR_GetHoliday(1, 5, ref a, ref b, ref c, ref d, ref e));
            Assert.Equal(new[] { 12, 24, 12, 26, 2 }, new[] { a, b, c, d, e });
            // Holiday index 25 is out of range, so the error is 4 and not the not-found code -100.
            Assert.False(zk.SSR_GetHoliday(1, 25, ref a, ref b, ref c, ref d, ref e));
            Assert.Equal(4, Error());
            // The text is 24 blocks of eight characters, 192 characters in all, and it must come
            // back unchanged.
            string days = string.Concat(System.Linq.Enumerable.Repeat("12241226", 23)) + "01010102";
            Assert.True(zk.SetHoliday(1, days));
            Assert.True(zk.GetHoliday(1, ref text));
            Assert.Equal(days, text.TrimEnd('\0'));

            // One clear call removes both the unlock combination and the holiday set above, so
            // both reads then fail with -100.
            Assert.True(zk.ClearAccessConfig_Spa(1));
            Assert.False(zk.SSR_GetUnLockGroup(1, 2, ref a, ref b, ref c, ref d, ref e));
            Assert.False(zk.SSR_GetHoliday(1, 5, ref a, ref b, ref c, ref d, ref e));
            Assert.Equal(-100, Error());
        }

        [Fact]
        public void UserHolidaysAreSetWalkedDeletedAndCleared()
        {
            Connect();
            string start = "", finish = "";
            int index = 0;
            Assert.True(zk.SetUserHolidayEx_Spa(1, 101, "2024-05-01 08:00:00", "2024-05-03 17:30:20", 1));
            Assert.True(zk.SSR_SetUserHolidayEx_Spa(1, 101, "2024-06-01 00:00:00", "2024-06-02 12:00:00", 2));
            // The read loads user 101's holidays, and the two get calls that follow return them in
            // index order.
            Assert.True(zk.ReadUserHoliday_Spa(1, 101));
            Assert.True(zk.GetUserHolidayEx_Spa(1, 101, ref start, ref finish, ref index));
            Assert.Equal("1 2024-05-01 08:00:00 2024-05-03 17:30:20", index + " " + start + " " + finish);
            // The SSR get continues from where the plain get stopped, so it returns index 2.
            Assert.True(zk.SSR_GetUserHolidayEx_Spa(1, 101, ref start, ref finish, ref index));
            Assert.Equal("2 2024-06-01 00:00:00 2024-06-02 12:00:00", index + " " + start + " " + finish);

            Assert.True(zk.SetUserHoliday_Spa(1, 300, "2024-07-01", "2024-07-02"));
            Assert.True(zk.SSR_SetUserHoliday_Spa(1, 44, "2025-12-24", "2025-12-26"));
            Assert.True(zk.ReadUserHoliday_Spa(1, 300));
            Assert.True(zk.GetUserHoliday_Spa(1, 300, ref start, ref finish));
            Assert.Equal("2024-07-01 00:00:00 2024-07-02 00:00:00", start + " " + finish);
            Assert.True(zk.SSR_ReadUserHoliday_Spa(1, 44));
            Assert.True(zk.SSR_GetUserHoliday_Spa(1, 44, ref start, ref finish));
            Assert.Equal("2025-12-24 00:00:00 2025-12-26 00:00:00", start + " " + finish);

            Assert.True(zk.DeleteUserHolidayEx_Spa(1, 101, 1));
            Assert.True(zk.ReadUserHoliday_Spa(1, 101));
            // After index 1 is deleted, the read still succeeds, but the plain get returns empty
            // start and finish texts.
            Assert.True(zk.GetUserHoliday_Spa(1, 101, ref start, ref finish));
            Assert.Equal("", start + finish);
            Assert.True(zk.DeleteUserHoliday_Spa(1, 300));
            // After DeleteUserHoliday_Spa the user has no holidays, so the read fails.
            Assert.False(zk.ReadUserHoliday_Spa(1, 300));
            // ClearUserHoliday_Spa removes the holidays of every user, including user 44's.
            Assert.True(zk.ClearUserHoliday_Spa(1));
            Assert.False(zk.SSR_ReadUserHoliday_Spa(1, 44));
            // Index 25 is refused with 4 for the Ex form too.
            Assert.False(zk.SetUserHolidayEx_Spa(1, 101, "2024-05-01 08:00:00", "2024-05-03 17:30:20", 25));
            Assert.Equal(4, Error());
        }

        [Fact]
        public void RelayPrivilegeAndNightFlagRoundTrip()
        {
            Connect();
            int r1 = 0, r2 = 0, night = 0;
            Assert.True(zk.SetRelayPrivilege_Spa(1, 101, 0, 1));
            Assert.True(zk.GetRelayPrivilege_Spa(1, 101, ref r1, ref r2));
            Assert.Equal(new[] { 0, 1 }, new[] { r1, r2 });
            // Records for users 102 and 103 are kept apart, and each reads back its own pair.
            Assert.True(zk.SetRelayPrivilege_Spa(1, 102, 1, 1));
            Assert.True(zk.SetRelayPrivilege_Spa(1, 103, 0, 0));
            Assert.True(zk.GetRelayPrivilege_Spa(1, 102, ref r1, ref r2));
            Assert.Equal(new[] { 1, 1 }, new[] { r1, r2 });
            Assert.True(zk.GetRelayPrivilege_Spa(1, 103, ref r1, ref r2));
            Assert.Equal(new[] { 0, 0 }, new[] { r1, r2 });
            Assert.True(zk.DelRelayPrivilege_Spa(1, 101));
            Assert.False(zk.GetRelayPrivilege_Spa(1, 101, ref r1, ref r2));
            // A relay value of 2 is refused; only 0 and 1 are used as accepted values.
            Assert.False(zk.SetRelayPrivilege_Spa(1, 101, 2, 0));
            Assert.Equal(4, Error());

            Assert.True(zk.SetNightFlag_Spa(1, 101, 1));
            Assert.True(zk.GetNightFlag_Spa(1, 101, ref night));
            Assert.Equal(1, night);
            // A negative user number is refused with 4.
            Assert.False(zk.SetNightFlag_Spa(1, -1, 1));
            Assert.Equal(4, Error());
        }

        [Fact]
        public void ETicketsAreSetReadAndDeleted()
        {
            Connect();
            ulong mode = 0, times = 0, user = 0;
            // start and finish begin as "x", so the assertions show the get call overwrote them.
            string start = "x", finish = "x";
            int minutes = 0;
            Assert.True(zk.SetTicketing_Spa(1, 101, 1, 10, "2024-05-01", "2024-05-31", 30));
            Assert.True(zk.SetTicketing_Spa(1, 102, 2, 5, "2024-06-01", "2024-06-30", 0));
            Assert.True(zk.GetTicketing_Spa(1, 101, ref mode, ref times, ref start, ref finish, ref minutes));
            // Dates given zero-padded come back without padding, for example "2024-05-01" reads as
            // "2024-5-1".
            Assert.Equal("1 10 2024-5-1 2024-5-31 30", mode + " " + times + " " + start + " " + finish + " " + minutes);

            // ReadAllEticket_Spa loads every ticket, and each ReadOneEticket_Spa call returns the
            // next one: 101, then 102, then false once none remain.
            Assert.True(zk.ReadAllEticket_Spa(1));
            Assert.True(zk.ReadOneEticket_Spa(1, ref user, ref mode, ref times, ref start, ref finish, ref minutes));
            Assert.Equal("101 1 10 2024-5-1", user + " " + mode + " " + times + " " + start);
            Assert.True(zk.ReadOneEticket_Spa(1, ref user, ref mode, ref times, ref start, ref finish, ref minutes));
            Assert.Equal("102 2024-6-30", user + " " + finish);
            Assert.False(zk.ReadOneEticket_Spa(1, ref user, ref mode, ref times, ref start, ref finish, ref minutes));

            Assert.True(zk.DelTicketing_Spa(1, 101));
            Assert.False(zk.GetTicketing_Spa(1, 101, ref mode, ref times, ref start, ref finish, ref minutes));
            // A start date without zero padding is refused with 4, even though reads return dates
            // in that form.
            Assert.False(zk.SetTicketing_Spa(1, 101, 1, 10, "2024-5-1", "2024-05-31", 30));
            Assert.Equal(4, Error());
        }

        [Fact]
        public void AccessCommandsNeedAConnection()
        {
            // There is no Connect() call here, so each command is expected to fail with -1.
            int g = 0;
            string tz = "";
            Assert.False(zk.GetUserGroup(1, 101, ref g));
            Assert.Equal(-1, Error());
            Assert.False(zk.GetUserTZStr(1, 101, ref tz));
            Assert.Equal(-1, Error());
            Assert.False(zk.SetTZInfo(1, 1, "08001800080018000800180008001800080018000800180008001800"));
            Assert.False(zk.GetUnlockGroups(1, ref tz));
            Assert.Equal(-1, Error());
        }
    }
}
