using System.Runtime.InteropServices;
namespace ObraDex
{
    // The Windows SERVICE_STATUS record that SetServiceStatus takes, and the states OnStart reports.
    public enum ServiceState
    {
        SERVICE_START_PENDING = 2,
        SERVICE_RUNNING = 4
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct ServiceStatus
    {
        public int dwServiceType;
        public ServiceState dwCurrentState;
        public int dwControlsAccepted;
        public int dwWin32ExitCode;
        public int dwServiceSpecificExitCode;
        public int dwCheckPoint;
        public int dwWaitHint;
    }
}
