/*
 * Small console client for one terminal. Exit code 2 means missing arguments and 1 a failed
 * connect, with the client's last error code printed; 0 means the listing ran. The clock and
 * firmware lines are printed only when their calls succeed, and the user and record loops run only
 * if the matching read call succeeded.
 */
using System;
using TalleVik;

namespace TalleVik.Example
{
    /// <summary>
    /// Connects to a terminal, reads its clock and firmware, lists its users and attendance
    /// records, and disconnects.
    ///   mono TalleVik.Example.exe IP [PORT] [tcp]
    /// </summary>
    class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.WriteLine("usage: TalleVik.Example.exe IP [PORT] [tcp]");
                return 2;
            }
            // The second argument is read as a port unless it is the literal tcp, so "IP tcp"
            // keeps the default 4370. A port that is not a number throws from int.Parse.
            int port = args.Length > 1 && args[1] != "tcp" ? int.Parse(args[1]) : 4370;
            // Requiring an index above 0 means an IP argument spelled tcp is not taken as the
            // flag.
            bool tcp = Array.IndexOf(args, "tcp") > 0;
            var zk = new CZKEUEMNetClass();
            int error = 0, y = 0, mo = 0, d = 0, h = 0, mi = 0, s = 0;
            if (!(tcp ? zk.Connect_Net_Tcp(args[0], port) : zk.Connect_Net(args[0], port)))
            {
                zk.GetLastError(ref error);
                Console.WriteLine("cannot connect (error {0})", error);
                return 1;
            }
            string firmware = "";
            if (zk.GetDeviceTime(1, ref y, ref mo, ref d, ref h, ref mi, ref s))
                Console.WriteLine("clock: {0:0000}-{1:00}-{2:00} {3:00}:{4:00}:{5:00}", y, mo, d, h, mi, s);
            if (zk.GetFirmwareVersion(1, ref firmware))
                Console.WriteLine("firmware: " + firmware);

            Console.WriteLine("users:");
            int pin = 0, privilege = 0;
            string name = "", password = "";
            bool enabled = false;
            // Each GetAllUserInfo call fills the ref variables with the next user, and the loop
            // ends when it returns false.
            if (zk.ReadAllUserID(1))
                while (zk.GetAllUserInfo(1, ref pin, ref name, ref password, ref privilege, ref enabled))
                    Console.WriteLine("  {0} {1} privilege {2}{3}", pin, name, privilege, enabled ? "" : " (disabled)");

            Console.WriteLine("attendance records:");
            int machine = 0, verify = 0, state = 0;
            if (zk.ReadGeneralLogData(1))
                while (zk.GetGeneralLogData(1, ref machine, ref pin, ref machine, ref verify, ref state, ref y, ref mo, ref d, ref h, ref mi))
                    Console.WriteLine("  {0} {1:0000}-{2:00}-{3:00} {4:00}:{5:00} state {6} verify {7}", pin, y, mo, d, h, mi, state, verify);

            zk.Disconnect();
            return 0;
        }
    }
}
