using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using Tests.Shared;
using Xunit;

namespace rbregconsole.Tests
{
    public class RegistrationTests : IDisposable
    {
        static readonly string Root = Path.Combine(Path.GetTempPath(), "rbregconsole.Tests." + Process.GetCurrentProcess().Id);

        static RegistrationTests()
        {
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
        }

        readonly string machine = Path.Combine(Root, Guid.NewGuid().ToString("N"));
        readonly string product;
        readonly string windir;

        // The product's folder (ClientDB) with two of the DLLs, RBDBModule's with its dependency beside it,
        // and beside that folder a Windows folder holding regasm (regasm, started by its Windows path, has the
        // folder above Windows for its own: inside the product's it would find the dependencies there)
        public RegistrationTests()
        {
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            product = Path.Combine(machine, "Remote Backup");
            Directory.CreateDirectory(product);
            foreach (string dll in new[] { "dalriRo.dll", "RBDBModule.dll", "DataStandIn.dll" })
                File.Copy(Path.Combine(bin, dll), Path.Combine(product, dll));
            windir = Path.Combine(machine, "Windows");
            string framework = Path.Combine(windir, "microsoft.net", "Framework", "v2.0.50727");
            Directory.CreateDirectory(framework);
            File.Copy(Path.Combine(bin, "regasm.exe"), Path.Combine(framework, "regasm.exe"));
            using (RegistryKey settings = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\FennoVik, Inc.\Remote Backup\Settings"))
                settings.SetValue("ClientDB", product);
        }

        public void Dispose()
        {
            Directory.Delete(machine, true);
        }

        static string ClassOf(string progId)
        {
            using (RegistryKey key = Registry.ClassesRoot.OpenSubKey(progId + @"\CLSID"))
            {
                if (key == null) return null;
                using (RegistryKey server = Registry.ClassesRoot.OpenSubKey(@"CLSID\" + key.GetValue("") + @"\InprocServer32"))
                    return server == null ? null : (string)server.GetValue("Class");
            }
        }

        string Log()
        {
            return File.ReadAllText(Path.Combine(product, "rbregconsole-output.txt"));
        }

        [Fact]
        public void InstallRegistersTheBuiltDllsAndLogsTheMissingAndUninstallClearsThem()
        {
            BuiltProgram.Run("rbregconsole.exe", "install", "windir", windir);

            Assert.Equal("dalriRo.BMRAction", ClassOf("dalriRo.BMRAction"));
            Assert.Contains("coclass dalriRo.BMRAction", File.ReadAllText(Path.Combine(product, "dalriRo.tlb")));
            Assert.Equal("RBDBModule.DBModule", ClassOf("RBDBModule.DBModule"));
            Assert.Contains("coclass RBDBModule.DBModule", File.ReadAllText(Path.Combine(product, "RBDBModule.tlb")));
            Assert.Contains("Unable to locate input assembly '" + product + "\\ScanLibrary.dll'", Log());

            BuiltProgram.Run("rbregconsole.exe", "uninstall", "windir", windir);

            Assert.Null(ClassOf("dalriRo.BMRAction"));
            Assert.Null(ClassOf("RBDBModule.DBModule"));
            Assert.Contains("\"" + product + "\\dalriRo.dll\" /unregister", Log());
        }

        [Fact]
        public void WithoutRegasmUnderWindirNothingIsRegistered()
        {
            BuiltProgram.Run("rbregconsole.exe", "install", "windir", product);

            Assert.Null(ClassOf("dalriRo.BMRAction"));
            Assert.DoesNotContain("Attributes:", Log());
        }
    }
}
