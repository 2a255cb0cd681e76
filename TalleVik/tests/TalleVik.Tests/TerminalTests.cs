using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Threading;
using TalleVik;
using Xunit;

namespace TalleVik.Tests
{
    // The connect jobs and the rules the other jobs rest on, through CZKEUEMNetClass against the
    // terminal stand-in (stubs/TerminalStandIn), started on a free port for each test. The serial
    // test moves the working directory, so FileTests, which writes files there, never runs beside it.
    [Collection("Working directory")]
    public class TerminalTests : StandInTest
    {
        [DllImport("libc")] static extern int symlink(string target, string link);

        [Fact]
        public void ConnectsOverUdpAndRefusesCommandsOnceDisconnected()
        {
            Start();
            string version = "";
            Assert.True(zk.Connect_Net("127.0.0.1", port));
            Assert.True(zk.GetFirmwareVersion(1, ref version));
            Assert.NotEqual("", version);
            Assert.True(zk.Disconnect());
            int error = 0;
            Assert.False(zk.GetFirmwareVersion(1, ref version));
            zk.GetLastError(ref error);
            Assert.Equal(-1, error);
        }

        // One punch comes back inline (1501); 200 come in 1500 chunks, checked by the hash.
        [Fact]
        public void ConnectsOverTcp()
        {
            Assert.False(zk.Connect_Net_Tcp("127.0.0.1", 1));
            Assert.Equal(-2, Error());
            Start();
            int y = 0, mo = 0, d = 0, h = 0, mi = 0, s = 0, pin = 0, vm = 0, io = 0, count = 0;
            string time = "";
            Assert.True(zk.Connect_Net_Tcp("127.0.0.1", port));
            Assert.True(zk.GetDeviceTime(1, ref y, ref mo, ref d, ref h, ref mi, ref s));
            Assert.Equal(DateTime.Now.Year, y);
            for (int i = 1; i <= 200; i++)
            {
                standIn.StandardInput.WriteLine(i + " 1 1 2024-05-01 08:30:00");
                Assert.Equal("stored " + i, standIn.StandardOutput.ReadLine());
                if (i != 1 && i != 200) continue;
                Assert.True(zk.ReadGeneralLogData(1));
                for (count = 0; zk.GetGeneralLogDataStr(1, ref pin, ref vm, ref io, ref time); count++) { }
                Assert.Equal(i + " " + i + " 2024-05-01 08:30:00", count + " " + pin + " " + time);
            }
        }

        // The library opens its port-name prefix followed by the port argument; the test links that
        // name, in its scratch folder, to the stand-in's pseudo-terminal and connects from there.
        [Fact]
        public void ConnectsOverSerial()
        {
            Start();
            string prefix = (string)typeof(CZKEUEMNetClass).Assembly.GetType("StringTable").GetMethod("Get0").Invoke(null, null);
            Assert.Equal(0, symlink(dir + "/pty", Path.Combine(dir, prefix + "1")));
            string cwd = Environment.CurrentDirectory;
            Environment.CurrentDirectory = dir;
            try
            {
                // A UDP link open before is closed: it takes no punch pushed to it afterwards.
                bool pushed = false;
                zk.OnAttTransaction += (sender, enroll, valid, st, verify, yy, mm, dd, hh, mi, ss) => pushed = true;
                Assert.True(zk.Connect_Net("127.0.0.1", port));
                Assert.True(zk.RegEvent(1, 0xFFFF));
                string version = "", time = "";
                int pin = 0, vm = 0, io = 0;
                Assert.True(zk.Connect_Com("1", 2, 115200));
                standIn.StandardInput.WriteLine("7 1 1 2024-05-01 08:30:00");
                Assert.Equal("stored 1", standIn.StandardOutput.ReadLine());
                Assert.True(zk.GetFirmwareVersion(1, ref version));
                Assert.False(pushed);
                Assert.True(zk.ReadGeneralLogData(1));
                Assert.True(zk.GetGeneralLogDataStr(1, ref pin, ref vm, ref io, ref time));
                Assert.Equal("7 2024-05-01 08:30:00", pin + " " + time);
                // 520 records fill a 4 KB block, more than the line takes in one poll.
                for (int i = 2; i <= 520; i++)
                    standIn.StandardInput.WriteLine(i + " 1 1 2024-05-01 08:30:00");
                while (standIn.StandardOutput.ReadLine() != "stored 520") { }
                Assert.True(zk.ReadGeneralLogData(1));
                int count = 0;
                while (zk.GetGeneralLogDataStr(1, ref pin, ref vm, ref io, ref time)) count++;
                Assert.Equal("520 520", count + " " + pin);
                // An empty table (2001) reads as no data; a table's size is its data bytes.
                Assert.False(zk.Z_ReadAllUserWorkCode());
                Assert.Equal(0, Error());
                Assert.True(zk.SSR_SetShortkey_Spa(7, 1, 1, "Out"));
                Assert.True(zk.Disconnect());
            }
            finally { Environment.CurrentDirectory = cwd; }
        }

        [Fact]
        public void CommKeyMustMatchTheTerminals()
        {
            Start("KEY=1234");
            zk.SetCommPassword(1234);
            Assert.True(zk.Connect_Net("127.0.0.1", port));
            Assert.True(zk.Disconnect());
            zk.SetCommPassword(4321);
            Assert.False(zk.Connect_Net("127.0.0.1", port));
        }

        // An empty table answers 2001; 2100 records of 8 bytes take a 16 KB block and a last one
        // small enough to come back inline.
        [Fact]
        public void AttendanceLogReadsEmptyAndAcrossBlocks()
        {
            Start();
            int error = 0, m = 0, count = 0, pin = 0, vm = 0, io = 0, y = 0, mo = 0, d = 0, h = 0, mi = 0;
            Assert.True(zk.Connect_Net("127.0.0.1", port));
            Assert.False(zk.ReadGeneralLogData(1));
            zk.GetLastError(ref error);
            Assert.Equal(0, error);
            for (int i = 1; i <= 2100; i++)
                standIn.StandardInput.WriteLine(i + " 1 1 2024-05-01 08:" + (i % 60).ToString("00") + ":00");
            while (standIn.StandardOutput.ReadLine() != "stored 2100") { }
            Assert.True(zk.ReadGeneralLogData(1));
            while (zk.GetGeneralLogData(1, ref m, ref pin, ref m, ref vm, ref io, ref y, ref mo, ref d, ref h, ref mi))
                count++;
            Assert.Equal(new[] { 2100, 2100, 1, 1, 2024, 5, 1, 8, 0 }, new[] { count, pin, vm, io, y, mo, d, h, mi });
        }

        [Fact]
        public void PushedPunchRaisesAttTransactionAfterRegEvent()
        {
            Start();
            var got = new ManualResetEvent(false);
            uint pin = 0;
            int state = 0, year = 0, minute = 0;
            zk.OnAttTransaction += (sender, enroll, valid, st, verify, yy, mm, dd, hh, mi, ss) => { pin = enroll; state = st; year = yy; minute = mi; got.Set(); };
            Assert.True(zk.Connect_Net("127.0.0.1", port));
            Assert.True(zk.RegEvent(1, 0xFFFF));
            standIn.StandardInput.WriteLine("7 1 1 2024-05-01 08:30:00");
            Assert.True(got.WaitOne(5000));
            Assert.Equal(new[] { 7, 1, 2024, 30 }, new[] { (int)pin, state, year, minute });
        }
    }
}
