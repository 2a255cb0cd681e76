using System;
using System.Collections.Generic;
using TalleVik;
using Xunit;

namespace TalleVik.Tests
{
    // Job costing: projects, job numbers, tasks and their links, through the terminal stand-in.
    public class JobCostingTests : StandInTest
    {
        [Fact]
        public void KeepsReadsListsAndDeletesProjects()
        {
            Connect();
            string name = "", start = "", finish = "", code = "";
            // A name with a non-ASCII letter is stored and read back unchanged.
            Assert.True(zk.SSR_SetProject_JC("1001", "Brücke", "2024-03-01", "2024-12-31"));
            Assert.True(zk.SSR_SetProject_JC("1002", "Tunnel", "2024-04-01", "2025-01-31"));
            Assert.True(zk.SSR_GetProject_JC("1001", ref name, ref start, ref finish));
            // The dates sent as 2024-03-01 and 2024-12-31 come back day first, as 01-03-2024 and
            // 31-12-2024.
            Assert.Equal(new[] { "Brücke", "01-03-2024", "31-12-2024" }, new[] { name, start, finish });
            Assert.True(zk.ReadAllProjectID_JC());
            var all = new List<string>();
            while (zk.SSR_GetAllProjectInfo_JC(ref code, ref name, ref start, ref finish)) all.Add(code + " " + name + " " + finish);
            Assert.Equal(new[] { "1001 Brücke 31-12-2024", "1002 Tunnel 31-01-2025" }, all);
            Assert.True(zk.SSR_DeleteProject_JC("1001"));
            Assert.False(zk.SSR_GetProject_JC("1001", ref name, ref start, ref finish));
            // Deleting a project that is already gone returns false but leaves error 0.
            Assert.False(zk.SSR_DeleteProject_JC("1001"));
            Assert.Equal(0, Error());
        }

        [Fact]
        public void KeepsReadsListsAndDeletesJobNumbers()
        {
            Connect();
            string code = "", name = "", start = "", finish = "";
            int units = 0;
            Assert.True(zk.SSR_SetJobNumber_JC("2001", "Pour", "10", "2024-03-01", "2024-06-30"));
            // A 12-digit code is accepted alongside the 4-digit one.
            Assert.True(zk.SSR_SetJobNumber_JC("200000000002", "Cure", "7", "2024-07-01", "2024-08-31"));
            Assert.True(zk.SSR_GetJobNumber_JC("2001", ref name, ref units, ref start, ref finish));
            // The units go up as the text "10" and come back as the number 10.
            Assert.Equal("Pour 10 01-03-2024 30-06-2024", name + " " + units + " " + start + " " + finish);
            Assert.True(zk.ReadAllJobNumberID_JC());
            var all = new List<string>();
            while (zk.SSR_GetAllJobNumberInfo_JC(ref code, ref name, ref units, ref start, ref finish)) all.Add(code + " " + name + " " + units);
            Assert.Equal(new[] { "2001 Pour 10", "200000000002 Cure 7" }, all);
            Assert.True(zk.SSR_DeleteJobNumber_JC("200000000002"));
            Assert.False(zk.SSR_GetJobNumber_JC("200000000002", ref name, ref units, ref start, ref finish));
            Assert.False(zk.SSR_DeleteJobNumber_JC("200000000002"));
            Assert.Equal(0, Error());
        }

        // A terminal without the tables' own reads gives them through the generic read 7.
        [Fact]
        public void ListsProjectsJobNumbersTasksAndLinksThroughTheGenericRead()
        {
            Connect("READ7=1");
            string code = "", name = "", start = "", finish = "", job = "", time = "";
            int units = 0, task = 0;
            Assert.True(zk.SSR_SetProject_JC("1001", "Bridge", "", "") && zk.SSR_SetJobNumber_JC("2001", "Pour", "10", "", ""));
            Assert.True(zk.ReadAllProjectID_JC());
            Assert.True(zk.SSR_GetAllProjectInfo_JC(ref code, ref name, ref start, ref finish));
            Assert.Equal("1001 Bridge", code + " " + name);
            Assert.True(zk.ReadAllJobNumberID_JC());
            Assert.True(zk.SSR_GetAllJobNumberInfo_JC(ref code, ref name, ref units, ref start, ref finish));
            Assert.Equal("2001 Pour 10", code + " " + name + " " + units);
            // A task's standard time has six digits, while the time on a job-number link has
            // eight.
            Assert.True(zk.SSR_SetTask_JC(11, "Weld", "013000") && zk.SSR_SetJobNumberFromProject_JC("1001", "2001")
                && zk.SSR_SetTaskFromJobNumber_JC("2001", 11, "Weld", "00013000"));
            Assert.True(zk.ReadAllTaskID_JC());
            Assert.True(zk.SSR_GetAllTaskInfo_JC(ref task, ref name, ref time));
            Assert.Equal("11 Weld 013000", task + " " + name + " " + time);
            Assert.True(zk.ReadAllRelProjectJobNumberID_JC());
            Assert.True(zk.SSR_GetAllRelProjectJobNumberInfo_JC(ref code, ref job));
            Assert.Equal("1001/2001", code + "/" + job);
            Assert.True(zk.ReadAllRelJobNumberTaskID_JC());
            Assert.True(zk.SSR_GetAllRelJobNumberTaskInfo_JC(ref job, ref task, ref name, ref time));
            Assert.Equal("2001/11 Weld 00013000", job + "/" + task + " " + name + " " + time);
        }

        [Fact]
        public void KeepsReadsListsAndDeletesTasks()
        {
            Connect();
            string name = "", time = "";
            int code = 0;
            Assert.True(zk.SSR_SetTask_JC(11, "Weld", "013000"));
            // An empty time is stored and listed as 000000.
            Assert.True(zk.SSR_SetTask_JC(12345, "Paint", ""));
            Assert.True(zk.SSR_GetTask_JC(11, ref name, ref time));
            Assert.Equal("Weld 013000", name + " " + time);
            Assert.True(zk.ReadAllTaskID_JC());
            var all = new List<string>();
            while (zk.SSR_GetAllTaskInfo_JC(ref code, ref name, ref time)) all.Add(code + " " + name + " " + time);
            Assert.Equal(new[] { "11 Weld 013000", "12345 Paint 000000" }, all);
            Assert.True(zk.SSR_DeleteTask_JC(11));
            Assert.False(zk.SSR_GetTask_JC(11, ref name, ref time));
            Assert.False(zk.SSR_DeleteTask_JC(11));
            Assert.Equal(0, Error());
        }

        [Fact]
        public void LinksJobNumbersToProjects()
        {
            Connect();
            string project = "", job = "";
            Assert.True(zk.SSR_SetJobNumberFromProject_JC("1001", "2001"));
            // One project may link to several job numbers.
            Assert.True(zk.SSR_SetJobNumberFromProject_JC("1001", "200000000002"));
            Assert.True(zk.SSR_GetJobNumberFromProject_JC("1001", "2001"));
            // The check is true only for a pair that was linked; 1002 never was.
            Assert.False(zk.SSR_GetJobNumberFromProject_JC("1002", "2001"));
            Assert.True(zk.ReadAllRelProjectJobNumberID_JC());
            var all = new List<string>();
            while (zk.SSR_GetAllRelProjectJobNumberInfo_JC(ref project, ref job)) all.Add(project + "/" + job);
            Assert.Equal(new[] { "1001/2001", "1001/200000000002" }, all);
            Assert.True(zk.SSR_DelJobNumberFromProject_JC("1001", "2001"));
            Assert.False(zk.SSR_GetJobNumberFromProject_JC("1001", "2001"));
            Assert.False(zk.SSR_DelJobNumberFromProject_JC("1001", "2001"));
            Assert.Equal(0, Error());
        }

        [Fact]
        public void LinksTasksToJobNumbers()
        {
            Connect();
            string job = "", name = "", time = "";
            int task = 0;
            // Spaces around the standard time are not part of it.
            Assert.True(zk.SSR_SetTaskFromJobNumber_JC("2001", 11, "Weld", " 00013000 "));
            // An empty time on a link comes back as 00000000.
            Assert.True(zk.SSR_SetTaskFromJobNumber_JC("200000000002", 12345, "Paint", ""));
            Assert.True(zk.SSR_GetTaskFromJobNumber_JC("2001", 11, ref name, ref time));
            Assert.Equal("Weld 00013000", name + " " + time);
            Assert.True(zk.ReadAllRelJobNumberTaskID_JC());
            var all = new List<string>();
            while (zk.SSR_GetAllRelJobNumberTaskInfo_JC(ref job, ref task, ref name, ref time)) all.Add(job + "/" + task + " " + name + " " + time);
            Assert.Equal(new[] { "2001/11 Weld 00013000", "200000000002/12345 Paint 00000000" }, all);
            Assert.True(zk.SSR_DelTaskFromJobNumber_JC("2001", 11));
            Assert.False(zk.SSR_GetTaskFromJobNumber_JC("2001", 11, ref name, ref time));
            Assert.False(zk.SSR_DelTaskFromJobNumber_JC("2001", 11));
            Assert.Equal(0, Error());
        }

        // Each clear (command 14 with the table's byte) empties its table.
        [Fact]
        public void ClearsEachTable()
        {
            Connect();
            Assert.True(zk.SSR_SetProject_JC("1001", "Bridge", "", "") && zk.SSR_SetJobNumber_JC("2001", "Pour", "10", "", "")
                && zk.SSR_SetTask_JC(11, "Weld", "") && zk.SSR_SetJobNumberFromProject_JC("1001", "2001")
                && zk.SSR_SetTaskFromJobNumber_JC("2001", 11, "Weld", ""));
            // Each of the five clears succeeds, and the reads below show all five tables empty.
            Assert.True(zk.SSR_ClearAllProjects_JC() && zk.SSR_ClearAllJobNumbers_JC() && zk.SSR_ClearAllTasks_JC()
                && zk.SSR_ClearAllRelProjectJobNumber_JC() && zk.SSR_ClearAllRelJobNumberTask_JC());
            // Each ReadAll fails while Error() stays 0, the result of an empty table rather than
            // of an error.
            Assert.All(new Func<bool>[] { zk.ReadAllProjectID_JC, zk.ReadAllJobNumberID_JC, zk.ReadAllTaskID_JC,
                zk.ReadAllRelProjectJobNumberID_JC, zk.ReadAllRelJobNumberTaskID_JC }, read => Assert.False(read() || Error() != 0));
        }

        // Bad arguments fail before anything is sent (0, or 4 for tasks); without a connection the
        // calls fail with -1.
        [Fact]
        public void RefusesBadArgumentsAndWorksOnlyWhenConnected()
        {
            // The test never connects. The refusals with error 0 or 4 therefore come from the
            // argument checks, which run before the connection is needed.
            string name = "", time = "";
            // The code "0" is refused.
            Assert.False(zk.SSR_SetProject_JC("0", "Bridge", "", ""));
            Assert.Equal(0, Error());
            // Codes that are not numbers and names longer than their fields are refused too.
            Assert.False(zk.SSR_SetProject_JC("10A", "Bridge", "", ""));
            Assert.Equal(0, Error());
            Assert.False(zk.SSR_GetProject_JC("10A", ref name, ref time, ref time));
            Assert.Equal(0, Error());
            Assert.False(zk.SSR_DeleteProject_JC("10A") || zk.SSR_SetJobNumberFromProject_JC("10A", "2001") || zk.SSR_DelTaskFromJobNumber_JC("20A", 11));
            Assert.Equal(0, Error());
            // A 42-character project or job-number name, and a 32-character task name on a link,
            // are too long.
            Assert.False(zk.SSR_SetProject_JC("1001", new string('B', 42), "", ""));
            Assert.Equal(0, Error());
            Assert.False(zk.SSR_SetJobNumber_JC("2001", new string('P', 42), "10", "", ""));
            Assert.Equal(0, Error());
            Assert.False(zk.SSR_SetTaskFromJobNumber_JC("2001", 11, new string('W', 32), ""));
            Assert.Equal(0, Error());
            // Units that are not a number are refused.
            Assert.False(zk.SSR_SetJobNumber_JC("2001", "Pour", "ten", "", ""));
            Assert.Equal(0, Error());
            // A task with the standard time 016000 is refused with 4, while 013000 is accepted
            // elsewhere.
            Assert.False(zk.SSR_SetTask_JC(11, "Weld", "016000"));
            Assert.Equal(4, Error());
            // Seven digits are not enough for the eight-digit time of a link.
            Assert.False(zk.SSR_SetTaskFromJobNumber_JC("2001", 11, "Weld", "0001300"));
            Assert.Equal(0, Error());
            // Valid arguments get as far as the connection check and fail with -1.
            Assert.False(zk.SSR_GetTask_JC(11, ref name, ref time));
            Assert.Equal(-1, Error());
            Assert.False(zk.ReadAllRelJobNumberTaskID_JC());
            Assert.Equal(-1, Error());
        }
    }
}
