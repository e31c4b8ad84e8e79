// Stand-in for the open-file driver (FAMv4) that the third-party scripts OFAInstall/OFAStart/OFAStop/
// OFAUninstall.cmd install and control; each .cmd here runs this program with its verb. It records
// each request in OFADriver.log beside itself, and keeps what the driver's install leaves in the
// registry: install registers the service key SYSTEM\CurrentControlSet\Services\FAMv4 with its
// CParameters subkey (where 4BitConsole then writes FriendProcesses/IgnoreCompletelyFolders),
// start and stop set the service's State, uninstall removes the service key.
using System;
using System.IO;
using Microsoft.Win32;

namespace OFADriver
{
    public static class Program
    {
        const string Service = @"SYSTEM\CurrentControlSet\Services\FAMv4";

        public static int Main(string[] args)
        {
            string verb = args.Length > 0 ? args[0].ToLowerInvariant() : "";
            string log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OFADriver.log");
            File.AppendAllText(log, DateTime.Now.ToString("s") + " " + verb + Environment.NewLine);
            switch (verb)
            {
                case "install":
                    using (RegistryKey key = Registry.LocalMachine.CreateSubKey(Service + @"\CParameters")) { }
                    SetState("Stopped");
                    return 0;
                case "start":
                    return SetState("Running");
                case "stop":
                    return SetState("Stopped");
                case "uninstall":
                    Registry.LocalMachine.DeleteSubKeyTree(Service, false);
                    return 0;
            }
            Console.Error.WriteLine("usage: OFADriver install|start|stop|uninstall");
            return 1;
        }

        // The service's state, where the driver is installed; 1 (as sc does) where it is not.
        static int SetState(string state)
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(Service, true))
            {
                if (key == null) return 1;
                key.SetValue("State", state);
                return 0;
            }
        }
    }
}
