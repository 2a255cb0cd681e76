/*
 * Declares how the service is installed. One installer runs the process as LocalSystem, and the
 * other registers it under the name OBMEMEX_RT_Lic to start automatically. Both are added to
 * Installers so the install helper applies them together.
 */
using System.ComponentModel;
using System.Configuration.Install;
using System.ServiceProcess;
namespace ObraDex
{
    // Describes the service to ManagedInstallerClass.InstallHelper, which -install and -remove call.
    [RunInstaller(true)]
    public class ProjectInstaller : Installer
    {
        public ProjectInstaller()
        {
            var serviceProcessInstaller = new ServiceProcessInstaller();
            serviceProcessInstaller.Account = ServiceAccount.LocalSystem;
            var serviceInstaller = new ServiceInstaller();
            serviceInstaller.ServiceName = "OBMEMEX_RT_Lic";
            serviceInstaller.StartType = ServiceStartMode.Automatic;
            Installers.AddRange(new Installer[] { serviceProcessInstaller, serviceInstaller });
        }
    }
}
