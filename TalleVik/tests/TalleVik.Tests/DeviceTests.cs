using System;
using TalleVik;
using Xunit;

namespace TalleVik.Tests
{
    // The device jobs (clock, control, identity, options, info and status, clearing, daylight
    // saving, display and sound) through CZKEUEMNetClass against the terminal stand-in.
    public class DeviceTests : StandInTest
    {
        /// <summary>
        /// Calls the static parameterless method Get&lt;n&gt; of the library assembly's internal
        /// StringTable type through reflection. The test therefore uses the very option names the
        /// library sends, without spelling them out. A missing type or method ends the test with an
        /// exception.
        /// </summary>
        static string Str(int n)
        {
            return (string)typeof(CZKEUEMNetClass).Assembly.GetType("StringTable").GetMethod("Get" + n).Invoke(null, null);
        }

        string Shown() { return standIn.StandardOutput.ReadLine(); }

        [Fact]
        public void DeviceCallsAreRefusedBeforeConnect()
        {
            // One variable serves as every ref output of GetDeviceTime, because the call is
            // expected to fail before it fills any of them.
            int y = 0, v = 0;
            string s = "";
            Assert.False(zk.GetDeviceTime(1, ref y, ref y, ref y, ref y, ref y, ref y));
            // -1 is the code an unconnected call leaves; checking it again at the end shows that
            // each later refused call left the same code.
            Assert.Equal(-1, Error());
            Assert.False(zk.EnableDevice(1, true));
            Assert.False(zk.PowerOffDevice(1));
            Assert.False(zk.GetVendor(ref s));
            Assert.False(zk.SetSysOption(1, "VOLUME", "1"));
            Assert.False(zk.GetDeviceInfo(1, 4, ref v));
            Assert.False(zk.ClearData(1, 1));
            Assert.False(zk.WriteLCD(0, 0, "Hello"));
            Assert.Equal(-1, Error());
        }

        [Fact]
        public void ClockIsSetAndReadBack()
        {
            Connect();
            int y = 0, mo = 0, d = 0, h = 0, mi = 0, s = 0;
            Assert.True(zk.SetDeviceTime2(1, 2070, 6, 15, 10, 0, 0));
            Assert.True(zk.GetDeviceTime(1, ref y, ref mo, ref d, ref h, ref mi, ref s));
            Assert.Equal(new[] { 2070, 6, 15, 10, 0, 0 }, new[] { y, mo, d, h, mi, s });
            // SetDeviceTime takes the host clock, so only the date is compared below; the time of
            // day may move on between the set and the read.
            Assert.True(zk.SetDeviceTime(1));
            Assert.True(zk.GetDeviceTime(1, ref y, ref mo, ref d, ref h, ref mi, ref s));
            Assert.Equal(DateTime.Now.Date, new DateTime(y, mo, d));
        }

        [Fact]
        public void ControlReachesTheTerminalAndPowerOffAndRestartEndTheLink()
        {
            Connect();
            bool dropped = false;
            string v = "";
            // The handler only records the drop; PowerOffDevice has to raise it for the check
            // after the power-off to pass.
            zk.OnDisConnected += sender => dropped = true;
            Assert.True(zk.EnableDevice(1, false));
            Assert.Equal("disabled 0", Shown());
            Assert.True(zk.DisableDeviceWithTimeOut(1, 30));
            Assert.Equal("disabled 30", Shown());
            Assert.True(zk.RefreshData(1));
            Assert.Equal("refreshed", Shown());
            Assert.True(zk.EnableDevice(1, true));
            Assert.Equal("enabled", Shown());
            Assert.True(zk.PowerOffDevice(1));
            Assert.Equal("powered off", Shown());
            Assert.True(dropped);
            // The link is gone after the power-off, so a plain read fails until Connect_Net opens
            // a new link.
            Assert.False(zk.GetFirmwareVersion(1, ref v));
            Assert.True(zk.Connect_Net("127.0.0.1", port));
            Assert.True(zk.RestartDevice(1));
            Assert.Equal("restarted", Shown());
            // Restarting also ends the link, so the read fails with -1 like an unconnected call.
            Assert.False(zk.GetFirmwareVersion(1, ref v));
            Assert.Equal(-1, Error());
        }

        [Fact]
        public void IdentityAndNetworkParametersRoundTrip()
        {
            Connect("~SerialNumber=SN42 ~Platform=PF7");
            string v = "";
            Assert.True(zk.GetFirmwareVersion(1, ref v));
            Assert.Equal("Ver 6.60 Stand-in", v);
            Assert.True(zk.GetSerialNumber(1, ref v));
            Assert.Equal("SN42", v);
            Assert.True(zk.GetPlatform(1, ref v));
            Assert.Equal("PF7", v);
            // The option names come from the library's string table, so each getter reads back the
            // value that SetSysOption stored under the same key.
            Assert.True(zk.SetSysOption(1, Str(35), "Vendor1"));
            Assert.True(zk.GetVendor(ref v));
            Assert.Equal("Vendor1", v);
            Assert.True(zk.SetSysOption(1, Str(37), "Prod1"));
            Assert.True(zk.GetProductCode(1, ref v));
            Assert.Equal("Prod1", v);
            Assert.True(zk.SetSysOption(1, Str(22), "Sensor1"));
            Assert.True(zk.GetSensorSN(1, ref v));
            Assert.Equal("Sensor1", v);
            // GetDeviceStrInfo with item n reads the option named GetDeviceInfo followed by n, as
            // the two pairs here show.
            Assert.True(zk.SetSysOption(1, "GetDeviceInfo1", "Info1"));
            Assert.True(zk.SetSysOption(1, "GetDeviceInfo2", "Info2"));
            Assert.True(zk.GetDeviceStrInfo(1, 1, ref v));
            Assert.Equal("Info1", v);
            Assert.True(zk.GetDeviceStrInfo(1, 2, ref v));
            Assert.Equal("Info2", v);
            Assert.True(zk.SetDeviceIP(1, "127.0.0.1"));
            Assert.True(zk.GetIPAddress(1, ref v));
            Assert.Equal("127.0.0.1", v);
            Assert.True(zk.GetDeviceIP(1, ref v));
            Assert.Equal("127.0.0.1", v);
            Assert.True(zk.SetDeviceMAC(1, "00:17:61:10:50:9A"));
            Assert.True(zk.GetDeviceMAC(1, ref v));
            Assert.Equal("00:17:61:10:50:9A", v);
            // The new comm key holds from the next connect on.
            Assert.True(zk.SetDeviceCommPwd(1, 1234));
            // After the key change, reconnecting without it fails because the terminal now expects
            // 1234. SetCommPassword supplies the key for the next connect.
            Assert.True(zk.Disconnect());
            Assert.False(zk.Connect_Net("127.0.0.1", port));
            zk.SetCommPassword(1234);
            Assert.True(zk.Connect_Net("127.0.0.1", port));
        }

        [Fact]
        public void OptionsAndWiegandFormatRoundTrip()
        {
            Connect();
            string v = "";
            Assert.True(zk.SetSysOption(1, "VOLUME", "50"));
            Assert.True(zk.GetSysOption(1, "VOLUME", ref v));
            Assert.Equal("50", v);
            // ReadOption returns the raw value padded with NUL characters, so they are trimmed
            // before comparing.
            Assert.Equal("50", zk.ReadOption("VOLUME").TrimEnd('\0'));
            Assert.True(zk.SetWiegandFmt(1, "26"));
            Assert.True(zk.GetWiegandFmt(1, ref v));
            Assert.Equal("26", v);
            // An empty value is refused with 4. An unknown option name fails with -2 instead, a
            // different code.
            Assert.False(zk.SetSysOption(1, "VOLUME", ""));
            Assert.Equal(4, Error());
            Assert.False(zk.GetSysOption(1, "NOSUCH", ref v));
            Assert.Equal(-2, Error());
            // A long option name leaves less than 60 bytes of the reply for the value.
            string name = new string('O', 40);
            Assert.True(zk.SetSysOption(1, name, "7") && zk.GetSysOption(1, name, ref v));
            Assert.Equal("7", v);
        }

        [Fact]
        public void DeviceInfoItemsAndStatusCounters()
        {
            Connect("CheckFingerVerify=1");
            int v = 0;
            Assert.True(zk.SetDeviceInfo(1, 4, 10));
            Assert.True(zk.GetDeviceInfo(1, 4, ref v));
            Assert.Equal(10, v);
            Assert.True(zk.SetDeviceInfo(1, 9, 5));
            Assert.True(zk.GetDeviceInfo(1, 9, ref v));
            Assert.Equal(5, v);
            Assert.True(zk.SetDeviceInfo(1, 69, 3));
            Assert.True(zk.GetDeviceInfo(1, 69, ref v));
            Assert.Equal(3, v);
            // Item 8999 keeps a full 32-bit value, so stored values are not cut to a byte.
            Assert.True(zk.SetDeviceInfo(1, 8999, 0x12345678));
            Assert.True(zk.GetDeviceInfo(1, 8999, ref v));
            Assert.Equal(0x12345678, v);
            // Items 0 and 70 are rejected with 4; item 2 lies between the accepted items yet fails
            // with -2.
            Assert.False(zk.SetDeviceInfo(1, 0, 1));
            Assert.Equal(4, Error());
            Assert.False(zk.GetDeviceInfo(1, 70, ref v));
            Assert.Equal(4, Error());
            Assert.False(zk.GetDeviceInfo(1, 2, ref v));
            Assert.Equal(-2, Error());
            standIn.StandardInput.WriteLine("7 1 1 2024-05-01 08:30:00");
            Assert.Equal("stored 1", Shown());
            Assert.True(zk.GetDeviceStatus(1, 6, ref v));
            Assert.Equal(1, v);
            Assert.False(zk.GetDeviceStatus(1, 0, ref v));
            Assert.Equal(4, Error());
            // QueryState reports 0 before StartIdentify and 2 after it.
            Assert.True(zk.QueryState(ref v));
            Assert.Equal(0, v);
            Assert.True(zk.StartIdentify());
            Assert.True(zk.QueryState(ref v));
            Assert.Equal(2, v);
            Assert.True(zk.GetBackupNumber(1));
            Assert.True(zk.GetACFun(ref v));
            Assert.Equal(1, v);
            // With this string-table option set to 1, GetCardFun reports 2.
            Assert.True(zk.SetSysOption(1, Str(38), "1"));
            Assert.True(zk.GetCardFun(1, ref v));
            Assert.Equal(2, v);
        }

        [Fact]
        public void ClearDataEmptiesTheNamedTableOrAll()
        {
            Connect();
            int n = 0;
            // Three punches give the running counts 1, 2 and 3, so the clear below has records to
            // remove.
            for (int i = 1; i <= 3; i++)
            {
                standIn.StandardInput.WriteLine("7 1 1 2024-05-01 08:30:00");
                Assert.Equal("stored " + i, Shown());
            }
            // Table 1 is the attendance table: its count, status item 6, drops to 0.
            Assert.True(zk.ClearData(1, 1));
            Assert.True(zk.GetDeviceStatus(1, 6, ref n));
            Assert.Equal(0, n);
            standIn.StandardInput.WriteLine("7 1 1 2024-05-01 08:30:00");
            Assert.Equal("stored 1", Shown());
            // ClearKeeperData with a machine number empties both the attendance records (status 6)
            // and the user just added (status 2).
            Assert.True(zk.SetUserInfo(1, 101, "Ann", "", 0, true));
            Assert.True(zk.ClearKeeperData(1));
            Assert.True(zk.GetDeviceStatus(1, 6, ref n));
            Assert.Equal(0, n);
            Assert.True(zk.GetDeviceStatus(1, 2, ref n));
            Assert.Equal(0, n);
            standIn.StandardInput.WriteLine("7 1 1 2024-05-01 08:30:00");
            Assert.Equal("stored 1", Shown());
            // The overload without a machine number clears as well.
            Assert.True(zk.ClearKeeperData());
            Assert.True(zk.GetDeviceStatus(1, 6, ref n));
            Assert.Equal(0, n);
            // Table 6 is refused with 4.
            Assert.False(zk.ClearData(1, 6));
            Assert.Equal(4, Error());
        }

        [Fact]
        public void DaylightSavingRoundTrips()
        {
            Connect();
            bool on = false;
            int bm = 0, bd = 0, bh = 0, bmi = 0, em = 0, ed = 0, eh = 0, emi = 0, support = 0;
            string b = "", e = "";
            Assert.True(zk.SetDaylightEx(1, true, 3, 31, 2, 0, 10, 27, 3, 0));
            Assert.Equal("refreshed", Shown());
            Assert.True(zk.GetDaylightEx(1, ref on, ref bm, ref bd, ref bh, ref bmi, ref em, ref ed, ref eh, ref emi));
            Assert.True(on);
            Assert.Equal(new[] { 3, 31, 2, 0, 10, 27, 3, 0 }, new[] { bm, bd, bh, bmi, em, ed, eh, emi });
            // SetDaylight keeps only month, day, hour and minute; GetDaylight returns them with
            // the year 2000, whatever year was passed in.
            Assert.True(zk.SetDaylight(1, 1, new DateTime(2024, 4, 1, 1, 30, 0), new DateTime(2024, 9, 30, 2, 45, 0)));
            Assert.True(zk.GetDaylight(1, ref support, ref b, ref e));
            Assert.Equal(1, support);
            Assert.Equal("2000-04-01 01:30:00", b);
            Assert.Equal("2000-09-30 02:45:00", e);
            // A support value of 0 turns the setting off; GetDaylight then fails and reports
            // support 0.
            Assert.True(zk.SetDaylight(1, 0, new DateTime(2024, 4, 1, 1, 30, 0), new DateTime(2024, 9, 30, 2, 45, 0)));
            Assert.False(zk.GetDaylight(1, ref support, ref b, ref e));
            Assert.Equal(0, support);
            // February 30 is not a date, so the call is refused.
            Assert.False(zk.SetDaylightEx(1, true, 2, 30, 2, 0, 10, 27, 3, 0));
        }

        [Fact]
        public void DisplayVoiceBeepAndLinkCounters()
        {
            Connect();
            string rx = "", tx = "";
            Assert.True(zk.WriteLCD(0, 5, "Hello"));
            Assert.Equal("lcd 0 5 Hello", Shown());
            // Non-ASCII text reaches the display unchanged, here and for the TFT below.
            Assert.True(zk.WriteLCD(0, 5, "Vítajte"));
            Assert.Equal("lcd 0 5 Vítajte", Shown());
            // 120 characters are cut to the first 97.
            Assert.True(zk.WriteLCD(0, 0, new string('x', 120)));
            Assert.Equal("lcd 0 0 " + new string('x', 97), Shown());
            Assert.True(zk.ClearLCD());
            Assert.Equal("lcd cleared", Shown());
            Assert.True(zk.CustomWriteTFT("Welcome"));
            Assert.Equal("tft Welcome", Shown());
            Assert.True(zk.CustomWriteTFT("Vítajte"));
            Assert.Equal("tft Vítajte", Shown());
            Assert.True(zk.PlayVoice(3, 4));
            Assert.Equal("voice 3 4", Shown());
            Assert.True(zk.PlayVoiceByIndex(0));
            Assert.Equal("voice 0", Shown());
            Assert.True(zk.Beep(200));
            Assert.Equal("beep 200", Shown());
            // Text of a single space is refused.
            Assert.False(zk.WriteLCD(0, 0, " "));
            Assert.True(zk.ReadRxAndTx(ref rx, ref tx));
            // Before clearing, the counters include all the traffic above.
            Assert.NotEqual("0B", rx);
            // Once cleared, only the 8-byte read request and the clear's 8-byte reply are counted.
            Assert.True(zk.ClearRxAndTx(1));
            Assert.True(zk.ReadRxAndTx(ref rx, ref tx));
            Assert.Equal("8B", rx);
            Assert.Equal("8B", tx);
        }
    }
}
