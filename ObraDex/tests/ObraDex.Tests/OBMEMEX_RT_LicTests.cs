/*
 * Runs the licence service end to end against the local database. Each test object gets a fresh
 * temp folder, which serves as both the ini path and the log path. It also gets a Config.ini
 * holding encrypted connection values, and the 'Lk' settings row is cleared. Marker checks
 * therefore only see rows written during that test. Results are read back with MySqlHelper,
 * decrypted with DeCrypt and compared with a tick count taken just before the action. Private
 * members are reached by reflection, and Dispose deletes the folder.
 */
using MySql.Data.MySqlClient;
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using Xunit;

namespace ObraDex.Tests
{
    // Runs the service's jobs against the local MariaDB, with its own Config.ini and log in a temp folder.
    public class OBMEMEX_RT_LicTests : IDisposable
    {
        const string Db = "Server=127.0.0.1;Database=obmemex;User Id=obmemex;Password=obmemex;";
        /// <summary>
        /// Ends in a slash because the paths below are built by plain concatenation, such as dir +
        /// "Config.ini". The Guid keeps separate runs from sharing files.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) + "/";

        /// <summary>
        /// Exists so the tests can call OnStart and OnStop directly instead of going through the
        /// service control manager.
        /// </summary>
        class Service : OBMEMEX_RT_Lic
        {
            public void Start() => OnStart(new string[0]);
            public void End() => OnStop();
        }

        public OBMEMEX_RT_LicTests()
        {
            Directory.CreateDirectory(dir);
            ModSystem.strCestaIni = dir;
            ModSystem.strCestaLog = dir;
            WriteIni("127.0.0.1");
            MySqlHelper.ExecuteNonQuery(Db, "UPDATE settings SET Hodnota=@h WHERE DruhNastavenia='Lk';", new MySqlParameter("@h", ""));
        }

        public void Dispose() => Directory.Delete(dir, true);

        /// <summary>
        /// Each value goes through Crypt with a different second argument, 0 to 3. The IP is a
        /// parameter so a test can point the config at a host that is not local.
        /// </summary>
        void WriteIni(string ip) => File.WriteAllText(dir + "Config.ini", "[Dtb]\nDtbName=" + ModSystem.Crypt("obmemex", 0)
            + "\nPrMeno=" + ModSystem.Crypt("obmemex", 1) + "\nPrHeslo=" + ModSystem.Crypt("obmemex", 2) + "\nDtbIP=" + ModSystem.Crypt(ip, 3) + "\n");

        string Log()
        {
            string file = dir + "log_" + DateTime.Now.ToString("ddMMyyyy") + ".txt";
            // Returns an empty string when nothing has been logged today, which the tick test
            // expects for a non-local database.
            return File.Exists(file) ? File.ReadAllText(file) : "";
        }

        static string Marker() => (string)MySqlHelper.ExecuteScalar(Db, "SELECT Hodnota FROM settings WHERE DruhNastavenia='Lk';");

        // Without a licence key the tier is 0; the ticks are those of a moment since 'from'.
        static void AssertFreshMarker(long from)
        {
            // Character 0 is the tier, and the rest must parse as a long tick count. InRange
            // against from and the current ticks shows the row was written after the action, not
            // left over from earlier.
            string plain = (string)ModSystem.DeCrypt(Marker(), 1);
            Assert.Equal('0', plain[0]);
            Assert.InRange(long.Parse(plain.Substring(1)), from, DateTime.Now.Ticks);
        }

        [Fact]
        public void DebugSwitchRunsStartAndStopWritingMarker()
        {
            long from = DateTime.Now.Ticks;
            // Supplies one line on standard input so any console read during the -debug run
            // returns at once instead of blocking the test.
            Console.SetIn(new StringReader(Environment.NewLine));
            Assert.Equal(true, OBMEMEX_RT_Lic.ParseCommandLine(new[] { "-debug" }));
            AssertFreshMarker(from);
            Assert.Contains("ONSTART", Log());
        }

        [Fact]
        public void ServiceWritesMarkerAtStartAndEachTickUntilStopped()
        {
            var service = new Service();
            long from = DateTime.Now.Ticks;
            service.Start();
            AssertFreshMarker(from);
            // timerLic is private, so it is fetched by reflection; it must already be enabled
            // right after OnStart.
            var timer = (System.Timers.Timer)typeof(OBMEMEX_RT_Lic).GetField("timerLic", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(service);
            Assert.True(timer.Enabled);
            var ticked = new ManualResetEventSlim();
            // The handler is attached and from is taken before the interval drops to 100 ms. The
            // next Elapsed both releases the wait and yields a marker no older than from.
            timer.Elapsed += (s, e) => ticked.Set();
            from = DateTime.Now.Ticks;
            timer.Interval = 100;
            Assert.True(ticked.Wait(10000));
            service.End();
            Assert.False(timer.Enabled);
            AssertFreshMarker(from);
        }

        [Theory]
        [InlineData("-install", true)]
        [InlineData("-remove", true)]
        [InlineData("-start", true)]
        [InlineData("-stop", true)]
        [InlineData("-unknown", false)]
        public void SwitchesEndHandledAndUnknownFallsThrough(string arg, bool handled)
        {
            // Recognised switches must return true and an unknown one false, and a PARSE line must
            // reach the log in both cases.
            Assert.Equal(handled, OBMEMEX_RT_Lic.ParseCommandLine(new[] { arg }));
            Assert.Contains("PARSE", Log());
        }

        [Fact]
        public void TickRereadsSettingsAndWritesOnlyForLocalDatabase()
        {
            var service = new OBMEMEX_RT_Lic();
            MethodInfo tick = typeof(OBMEMEX_RT_Lic).GetMethod("timerLic_Tick", BindingFlags.NonPublic | BindingFlags.Instance);
            WriteIni("127.0.0.2");
            tick.Invoke(service, new object[] { null, null });
            Assert.Equal("", Marker());
            Assert.Equal("", Log());
            WriteIni("localhost");
            long from = DateTime.Now.Ticks;
            tick.Invoke(service, new object[] { null, null });
            AssertFreshMarker(from);
        }

        [Fact]
        public void ErroAppendsTimedLineAndStackPlace()
        {
            ModSystem.erro("first", "");
            ModSystem.erro("second", "   at ObraDex.Place()");
            // erro must write a line ending in " :" plus the message. A non-empty stack trace adds
            // a further line with its leading spaces trimmed.
            string[] lines = Log().Split(new[] { "\r\n" }, StringSplitOptions.None);
            Assert.EndsWith(" :first", lines[0]);
            Assert.EndsWith(" :second", lines[1]);
            Assert.Equal("at ObraDex.Place()", lines[2]);
        }
    }
}
