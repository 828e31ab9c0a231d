using System;

using System.ComponentModel;
using System.Configuration.Install;
using System.ServiceProcess;

namespace GalveLor
{
    [RunInstaller(true)]
    public class CaltetoServiceInstaller: Installer
    {
        private ServiceInstaller serviceInstaller1;
        private ServiceProcessInstaller processInstaller;

        public CaltetoServiceInstaller()
        {
            processInstaller = new ServiceProcessInstaller();
            serviceInstaller1 = new ServiceInstaller();

            //Specify Account under which the service should run
            processInstaller.Account = ServiceAccount.LocalSystem;

            serviceInstaller1.StartType = ServiceStartMode.Automatic;
            //This must be identical to the WindowsService.ServiceName value.
            serviceInstaller1.ServiceName = "GalveLor";
            serviceInstaller1.Description = "JalvaDex Systems clock communication service";

            Installers.Add(serviceInstaller1);
            Installers.Add(processInstaller);
        }
        public static void Main()
        {
            Console.WriteLine("Usage: InstallUtil.exe [<service>.exe]");
        }
    }
}
