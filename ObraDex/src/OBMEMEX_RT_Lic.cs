/*
 * Runs as a Windows service that periodically reads settings from an INI file and, when the
 * database address is loopback, writes a value derived from the licence user count and the current
 * time into the `settings` table. Main first lets ParseCommandLine handle install, remove, start,
 * stop or debug switches; otherwise the service runs in the console when interactive and is then
 * handed to the service control manager. OnStart runs one tick at once and then every minute on a
 * timer. Each tick refills the ModSystem static fields through NacitajNastavenieIni and then reads
 * them back, so the order of those two steps matters.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Configuration.Install;
using System.Diagnostics;
using System.Management;
using System.Security.AccessControl;
using System.Security.Principal;
using System.ServiceProcess;
using System.Threading;
using System.Timers;
namespace ObraDex
{
    public partial class OBMEMEX_RT_Lic : System.ServiceProcess.ServiceBase
    {

        /// <summary>
        /// A recognised switch makes ParseCommandLine return true, and the process ends without
        /// running as a service.
        /// </summary>
        [DebuggerNonUserCode()]
        [MTAThread()]
        public static void Main(string[] cmdArgs)
        {
            if (Conversions.ToBoolean(ParseCommandLine(cmdArgs)))
                return;
            // UserInteractive is true when the program is launched from a console rather than by
            // the service control manager; after the console run ends, execution still reaches
            // ServiceBase.Run below.
            if (Environment.UserInteractive)
            {
                var service = new OBMEMEX_RT_Lic();
                service.TestStartupAndStop(cmdArgs);
            }
            System.ServiceProcess.ServiceBase[] ServicesToRun;
            ServicesToRun = new System.ServiceProcess.ServiceBase[] { new OBMEMEX_RT_Lic() };
            ServiceBase.Run(ServicesToRun);
        }
        /// <summary>
        /// Drives the service lifecycle in-process: it blocks on Console.ReadLine until a line is
        /// entered, then stops, and any exception is swallowed.
        /// </summary>
        internal void TestStartupAndStop(string[] args)
        {
            try
            {
                OnStart(args);
                Console.ReadLine();
                OnStop();
            }
            catch (Exception ex)
            {
            }
        }
        private System.Timers.Timer timerLic = null;
        private System.Threading.Mutex mut;
        private System.Threading.Mutex mutLocal;
        /// <summary>
        /// Both mutexes are created unowned under the same name: the Global\ one is visible across
        /// all sessions, the Local\ one only within the current session.
        /// </summary>
        public OBMEMEX_RT_Lic() : 
                base()
        {

            this.InitializeComponent();
            bool createdNew = false;
            MutexSecurity MutSecurity = new MutexSecurity();
            // Granting the World SID full control lets processes under other accounts open these
            // named mutexes.
            MutSecurity.AddAccessRule(new MutexAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null), MutexRights.FullControl, AccessControlType.Allow));

            mut = new Mutex(false, "Global\\OBMEMEX_RT_LIC_MUTEX", out createdNew, MutSecurity);
            mutLocal = new Mutex(false, "Local\\OBMEMEX_RT_LIC_MUTEX", out createdNew, MutSecurity);
        }

        /// <summary>
        /// Returns a boxed bool: the first exact, case-sensitive switch match is handled and yields
        /// true; arguments shorter than two characters, not starting with '-', or unknown are
        /// skipped; no match or an exception yields false.
        /// </summary>
        public static object ParseCommandLine(string[] args)
        {
            try
            {
                ModSystem.erro(System.Reflection.Assembly.GetExecutingAssembly().Location, "");
                ModSystem.erro("PARSE", "");
                string arg = "";
                var enm = args.GetEnumerator();
                while (enm.MoveNext())
                {
                    arg = enm.Current.ToString();
                    if (arg.Length < 2 || arg[0] != '-')
                    {
                    }
                    else
                    {
                        switch (arg)
                        {
                            case "-install":
                                {
                                    try
                                    {
                                        // InstallHelper runs the installer components in this
                                        // assembly, the same work as installutil; the "/u" form
                                        // below uninstalls.
                                        ManagedInstallerClass.InstallHelper(new[] { System.Reflection.Assembly.GetExecutingAssembly().Location });
                                    }
                                    catch (Exception ex)
                                    {
                                    }
                                    try
                                    {
                                        // FullName looks like "Name, Version=..., Culture=...,
                                        // PublicKeyToken=...", so the first comma-separated piece
                                        // is the simple assembly name.
                                        string assemblyFullName = System.Reflection.Assembly.GetExecutingAssembly().FullName;
                                        var serviceName = assemblyFullName.Split(new[] { ',' });
                                        if (serviceName.Length > 0)
                                            SetRecoveryOptions(serviceName[0]);
                                    }
                                    catch (Exception ex)
                                    {
                                    }
                                    return true;
                                }
                            case "-remove":
                                {
                                    try
                                    {
                                        ManagedInstallerClass.InstallHelper(new[] { "/u", System.Reflection.Assembly.GetExecutingAssembly().Location });
                                    }
                                    catch (Exception ex)
                                    {
                                    }
                                    return true;
                                }
                            case "-start":
                                {
                                    StartService();
                                    return true;
                                }
                            case "-stop":
                                {
                                    StopService();
                                    return true;
                                }
                            case "-debug":
                                {
                                    var service = new OBMEMEX_RT_Lic();
                                    service.TestStartupAndStop(args);
                                    return true;
                                }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
            }
            return false;
        }
        /// <summary>
        /// ServiceController addresses the service by its registered name; WaitForStatus throws a
        /// timeout exception after 5 seconds if the service is not Running, and that error is
        /// passed to ModSystem.erro.
        /// </summary>
        public static void StartService()
        {
            try
            {
                ModSystem.erro("START", "");
                var sc = new System.ServiceProcess.ServiceController("OBMEMEX_RT_Lic");
                var tsp = System.TimeSpan.FromMilliseconds(5000d);
                sc.Start();
                //service needs to start within 5000 ms
                sc.WaitForStatus(ServiceControllerStatus.Running, tsp);
            }
            catch (Exception ex)
            {
                ModSystem.erro(ex.Message, ex.StackTrace);
            }
        }
        /// <summary>
        /// Same pattern as StartService, but failures, including the 5-second timeout, are ignored.
        /// </summary>
        public static void StopService()
        {
            try
            {
                var sc = new System.ServiceProcess.ServiceController("OBMEMEX_RT_Lic");
                var tsp = System.TimeSpan.FromMilliseconds(5000d);
                sc.Stop();
                //service needs to stop within 5000 ms
                sc.WaitForStatus(ServiceControllerStatus.Stopped, tsp);
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Runs sc.exe to set failure actions: restart with a 0 ms delay after the first, second
        /// and later failures, and reset the failure count after 86400 seconds (one day).
        /// </summary>
        public static void SetRecoveryOptions(string serviceName)
        {
            int exitCode;
            try
            {
                var p = new Process();
                var startInfo = p.StartInfo;
                startInfo.FileName = "sc";
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                startInfo.Arguments = string.Format("failure \"{0}\"  actions= restart/0/restart/0/restart/0 reset= 86400", "OBMEMEX_RT_Lic");
                p.Start();
                // Waiting for exit is required before ExitCode can be read.
                p.WaitForExit();

                exitCode = p.ExitCode;
                //seznam vysledkov
                //https://msdn.microsoft.com/en-us/library/windows/desktop/ms681383(v=vs.85).aspx
                switch (exitCode)
                {
                    // Exit code 0 means sc succeeded; any other code becomes an
                    // InvalidOperationException, which the catch below passes to ModSystem.erro.
                    case 0:
                        {
                            break;
                        }

                    default:
                        {
                            throw new InvalidOperationException();
                        }
                }
            }
            catch (Exception ex)
            {
                ModSystem.erro(ex.Message, ex.StackTrace);
            }
        }

        [System.Runtime.InteropServices.DllImport("advapi32.dll", EntryPoint = "SetServiceStatus", CharSet = System.Runtime.InteropServices.CharSet.Auto, SetLastError = true)]
        public static extern bool SetServiceStatus(IntPtr handle, ref ServiceStatus serviceStatus);

        /// <summary>
        /// The timer is configured but not yet started, so the first tick runs synchronously before
        /// the service reports RUNNING. AutoReset defaults to true, so after Start the Elapsed
        /// handler repeats every 60000 ms.
        /// </summary>
        protected override void OnStart(string[] args)
        {
            try
            {
                ModSystem.erro("ONSTART", "");
                this.timerLic = new System.Timers.Timer();
                this.timerLic.Elapsed += this.timerLic_Tick;
                this.timerLic.Interval = 60000d;
                ServiceStatus serviceStatus = new ServiceStatus();
                serviceStatus.dwCurrentState = ServiceState.SERVICE_START_PENDING;
                // The wait hint tells the service control manager to allow up to 100000 ms for the
                // pending start, covering the synchronous first tick.
                serviceStatus.dwWaitHint = 100000;
                SetServiceStatus(ServiceHandle, ref serviceStatus);
                // The handler ignores its sender and event arguments, so nulls are accepted here.
                timerLic_Tick(null, null);
                this.timerLic.Start();
                serviceStatus.dwCurrentState = ServiceState.SERVICE_RUNNING;
                SetServiceStatus(ServiceHandle, ref serviceStatus);
            }
            catch (Exception ex)
            {
                ModSystem.erro(ex.Message, ex.StackTrace);
            }
        }
        /// <summary>
        /// Stops the periodic ticks and releases both named mutexes; an exception is passed to
        /// ModSystem.erro.
        /// </summary>
        protected override void OnStop()
        {
            try
            {
                this.timerLic.Stop();
                mut.ReleaseMutex();
                mutLocal.ReleaseMutex();

            }
            catch (Exception ex)
            {
                ModSystem.erro(ex.Message, ex.StackTrace);
            }
        }

        /// <summary>
        /// Each INI value is read with ModSystem.NacitatZIni and passed with a numeric selector to
        /// ModSystem.DeCrypt, and the result is stored in a ModSystem static field. If a step
        /// throws, the fields after it keep their previous values. intLicenUser is computed last,
        /// from the key read just before it.
        /// </summary>
        private void NacitajNastavenieIni()
        {
            try
            {
                ModSystem.strDtbHeslo = Conversions.ToString(ModSystem.DeCrypt(Conversions.ToString(ModSystem.NacitatZIni("Dtb", "PrHeslo", "", 100, 1, "")), 2));
                ModSystem.strDtbIp = Conversions.ToString(ModSystem.DeCrypt(Conversions.ToString(ModSystem.NacitatZIni("Dtb", "DtbIP", "", 100, 1, "")), 3));
                ModSystem.strDtbMeno = Conversions.ToString(ModSystem.DeCrypt(Conversions.ToString(ModSystem.NacitatZIni("Dtb", "DtbName", "", 100, 1, "")), 0));
                ModSystem.strDtbPrMeno = Conversions.ToString(ModSystem.DeCrypt(Conversions.ToString(ModSystem.NacitatZIni("Dtb", "PrMeno", "", 100, 1, "")), 1));
                ModSystem.strLicencnyKey = Conversions.ToString(ModSystem.DeCrypt(Conversions.ToString(ModSystem.NacitatZIni("System", "LK", "", 500, 1, "")), 1));
                ModSystem.strLicenFirma = Conversions.ToString(ModSystem.DeCrypt(Conversions.ToString(ModSystem.NacitatZIni("System", "LF", "", 500, 1, "")), 2));
                ModSystem.intLicenUser = Conversions.ToInteger(ModSystem.ZistPocetUserLicenciaRetunInteger(ModSystem.strLicencnyKey));
            }
            catch (Exception ex)
            {
                ModSystem.erro(ex.Message, ex.StackTrace);
            }
        }
        /// <summary>
        /// Maps a licence user count to a code: 25→1, 50→2, 250→3, 30000→4, any other count→0. The
        /// result is boxed and converted to a byte by the caller.
        /// </summary>
        private object ZistiCisloLicencie(int intCislo)
        {
            if (intCislo == 25)
                return 1;
            if (intCislo == 50)
                return 2;
            if (intCislo == 250)
                return 3;
            if (intCislo == 30000)
                return 4;
            return 0;
        }

        private void timerLic_Tick(object sender, System.Timers.ElapsedEventArgs e)
        {
            try
            {
                NacitajNastavenieIni();

                if (ModSystem.strDtbIp == "localhost" | ModSystem.strDtbIp == "127.0.0.1")
                {

                    byte bytRetCislo;
                    var dtmDatum = DateTime.Now;
                    bytRetCislo = Conversions.ToByte(ZistiCisloLicencie(ModSystem.intLicenUser));
                    // Example: a count of 50 gives code 2, and with Ticks 638000000000000000 the
                    // string passed to Crypt is "2638000000000000000".
                    string strData = Conversions.ToString(ModSystem.Crypt(Conversions.ToString(bytRetCislo) + Conversions.ToString(dtmDatum.Ticks), 1));
                    ModMySql.CreateConnection();
                    // EscapeString escapes quote characters so the value stays inside the
                    // single-quoted literal; if no row has DruhNastavenia='Lk', nothing is
                    // changed.
                    ModMySql.ExecSql("UPDATE settings SET Hodnota='" + MySql.Data.MySqlClient.MySqlHelper.EscapeString(strData) + "' WHERE DruhNastavenia='Lk';");
                }
            }
            catch (Exception ex)
            {
                ModSystem.erro(ex.Message, ex.StackTrace);
            }
        }

    }
}
