using System;
using System.IO;
using Microsoft.Win32;

namespace Tests.Shared
{
    // The client's settings, which the restore control and its hosts read (an Access catalog, English US), kept in a
    // registry folder of the test's own below the given folder; the catalog folder (ClientDB) only where it is named.
    static class ClientSettings
    {
        public static void Write(string folder, string clientDB = null)
        {
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(folder, "registry"));
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings"))
            {
                k.SetValue("DLog", "False");
                k.SetValue("LogFolder", folder);
                k.SetValue("LogLevel", "0");
                k.SetValue("RestoreFolder", "");
                k.SetValue("Culture", "English US");
                k.SetValue("DBType", "0");
                foreach (string name in new[] { "DBName", "DBServer", "DBUser", "DBPass" })
                    k.SetValue(name, "");
                if (clientDB != null)
                    k.SetValue("ClientDB", clientDB);
            }
        }
    }
}
