using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Microsoft.Win32;
using Tests.Shared;
using Xunit;

namespace _4BitConsole.Tests
{
    public class InstallTests : IDisposable
    {
        const string Layers = @"SOFTWARE\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers";
        const string Driver = @"SYSTEM\CurrentControlSet\Services\FAMv4";
        static readonly string Root = Path.Combine(Path.GetTempPath(), "4BitConsole.Tests." + Process.GetCurrentProcess().Id);

        static InstallTests()
        {
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
        }

        // the product's folder, with the open-file driver's scripts in it
        readonly string product = Path.Combine(Root, Guid.NewGuid().ToString("N"));
        readonly string basePath;

        public InstallTests()
        {
            Directory.CreateDirectory(product);
            foreach (string script in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "OFA*"))
                File.Copy(script, Path.Combine(product, Path.GetFileName(script)));
            basePath = product + "\\";
        }

        public void Dispose()
        {
            Directory.Delete(product, true);
        }

        static string[] Values(string keyName)
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(keyName))
                return key == null ? new string[0] : key.GetValueNames();
        }

        string[] DepEntries()
        {
            return Values(Layers).Where(name => name.StartsWith(basePath)).Select(name => name.Substring(basePath.Length)).OrderBy(n => n).ToArray();
        }

        string[] DriverRequests()
        {
            string log = Path.Combine(product, "OFADriver.log");
            return File.Exists(log) ? File.ReadAllLines(log).Select(line => line.Split(' ')[1]).ToArray() : new string[0];
        }

        [Fact]
        public void InstallWritesTheDriverValuesAndDepEntriesAndUninstallRemovesThem()
        {
            BuiltProgram.Run("4BitConsole.exe", "install true \"" + product + "\"");

            Assert.Equal(new[] { "install", "start" }, DriverRequests());
            using (RegistryKey parameters = Registry.LocalMachine.OpenSubKey(Driver + @"\CParameters"))
            {
                Assert.Equal(new[] { basePath + "rbclient.exe", basePath + "rbackup.exe" }, (string[])parameters.GetValue("FriendProcesses"));
                Assert.Equal(new[] { basePath }, (string[])parameters.GetValue("IgnoreCompletelyFolders"));
            }
            Assert.Equal(new[] { "daldelio.exe", "rbackup.exe", "rbclient.exe", "RemoteBackup.exe" }, DepEntries());
            Assert.EndsWith("DEP entries created successfully\r\n Finished", File.ReadAllText(Path.Combine(product, "install.txt")));

            BuiltProgram.Run("4BitConsole.exe", "uninstall true \"" + product + "\"");

            Assert.Equal(new[] { "install", "start", "stop", "uninstall" }, DriverRequests());
            Assert.Empty(DepEntries());
            using (RegistryKey services = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Services"))
                Assert.DoesNotContain("famv4", services.GetSubKeyNames().Select(n => n.ToLowerInvariant()));
        }

        [Fact]
        public void WithoutReinstallOnlyTheDepEntriesAreWrittenForTheFolderTheSettingsName()
        {
            File.WriteAllText(Path.Combine(product, "rbSchedule.exe"), "");
            using (RegistryKey settings = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\FennoVik, Inc.\Remote Backup\Settings"))
                settings.SetValue("ClientDB", product);

            BuiltProgram.Run("4BitConsole.exe", "install false");

            Assert.Empty(DriverRequests());
            Assert.Equal(new[] { "daldelio.exe", "rbackup.exe", "rbclient.exe", "rbSchedule.exe", "RemoteBackup.exe" }, DepEntries());
            Assert.Contains("Finished", File.ReadAllText(Path.Combine(product, "install.txt")));
        }
    }
}
