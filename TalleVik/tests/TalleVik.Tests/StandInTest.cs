using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using TalleVik;
using Xunit;

namespace TalleVik.Tests
{
    // Each test starts the terminal stand-in (stubs/TerminalStandIn) on a free port of its own.
    public class StandInTest : IDisposable
    {
        protected readonly CZKEUEMNetClass zk = new CZKEUEMNetClass();
        protected readonly string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        protected Process standIn;
        protected int port;

        protected void Start(string options = "")
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            Directory.CreateDirectory(dir);
            standIn = Process.Start(new ProcessStartInfo("mono", "TerminalStandIn.exe 127.0.0.1 " + port + " -pty " + dir + "/pty " + options)
            {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true,
                WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
            });
            Assert.Equal("ready", standIn.StandardOutput.ReadLine());
        }

        /// <summary>The library's last error code.</summary>
        protected int Error()
        {
            int e = 0;
            zk.GetLastError(ref e);
            return e;
        }

        /// <summary>Starts the stand-in and connects to it over UDP, as a caller does.</summary>
        protected void Connect(string options = "")
        {
            Start(options);
            Assert.True(zk.Connect_Net("127.0.0.1", port));
        }

        public void Dispose()
        {
            try { zk.Disconnect(); }
            finally
            {
                if (standIn != null) standIn.Kill();
                if (Directory.Exists(dir)) Directory.Delete(dir, true);
            }
        }
    }
}
