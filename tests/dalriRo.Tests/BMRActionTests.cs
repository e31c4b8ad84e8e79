using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Microsoft.Win32;
using Xunit;

namespace dalriRo.Tests
{
    public class BMRActionTests : IDisposable
    {
        const string Settings = @"Software\FennoVik, Inc.\Remote Backup\Settings";
        static readonly string Root = Path.Combine(Path.GetTempPath(), "dalriRo.Tests." + Process.GetCurrentProcess().Id);
        static readonly string Tool = typeof(FullImageTool.Program).Assembly.Location;

        static BMRActionTests()
        {
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
        }

        readonly string work = Path.Combine(Root, Guid.NewGuid().ToString("N"));

        public BMRActionTests()
        {
            Directory.CreateDirectory(work);
            Registry.LocalMachine.DeleteSubKeyTree(@"Software\FennoVik, Inc.", false);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(Settings))
                key.SetValue("LogFolder", work);
        }

        public void Dispose()
        {
            Directory.Delete(work, true);
        }

        static void SetSetting(string name, string value)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(Settings)) key.SetValue(name, value);
        }

        static string Setting(string name)
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(Settings)) return (string)key.GetValue(name);
        }

        static string WaitFor(string statusName)
        {
            for (int i = 0; i < 600; i++)
            {
                string status = Setting(statusName);
                if (status == "Ready" || status == "Error") return status;
                Thread.Sleep(100);
            }
            return Setting(statusName);
        }

        string Volume(string name, string content)
        {
            string volume = Path.Combine(work, name);
            Directory.CreateDirectory(Path.Combine(volume, "docs"));
            File.WriteAllText(Path.Combine(volume, "docs", "a.txt"), content);
            return volume;
        }

        string ReadLog()
        {
            string log = Path.Combine(work, "BMR_" + DateTime.Now.Date.ToString("MM-dd-yyyy") + ".log");
            using (var reader = new StreamReader(new FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
                return reader.ReadToEnd();
        }

        [Fact]
        public void BackupOfAVolumeEndsReady()
        {
            string image = Path.Combine(work, "images", "C.vhd");
            int started = new BMRAction().BackupProcess(Tool, Volume("C", "one"), image, "Full", "Partition", "Consist");

            Assert.Equal(0, started);
            Assert.Equal("Ready", WaitFor("BMRStatus"));
            Assert.Equal("0", Setting("BMRExitCode"));
            Assert.Equal("BMR Action - Status : VHDB_RUN_OK", Setting("BMRExitMsg"));
            Assert.True(File.Exists(image));
        }

        [Fact]
        public void BackupTheToolRefusesEndsInErrorWithTheMappedMessage()
        {
            new BMRAction().BackupProcess(Tool, Volume("C", "one"), Path.Combine(work, "C.vhd"), "Weekly", "Partition", "Consist");

            Assert.Equal("Error", WaitFor("BMRStatus"));
            Assert.Equal("-5", Setting("BMRExitCode"));
            Assert.Equal("BMR Action - Status : VHDB_WRONG_COMMAND_LINE", Setting("BMRExitMsg"));
        }

        [Theory]
        [InlineData("D.vhd")]
        [InlineData("Image files/D.vhd")]
        public void RestoreWritesTheImageBackAndEndsReadyUnderTheSettingsKey(string imageName)
        {
            string image = Path.Combine(work, imageName);
            new BMRAction().BackupProcess(Tool, Volume("D", "kept"), image, "", "", "");
            Assert.Equal("Ready", WaitFor("BMRStatus"));
            string target = Path.Combine(work, "E");

            int started = new BMRAction().RestoreProcess(Tool, target, image);

            Assert.Equal(0, started);
            Assert.Equal("Ready", WaitFor("BMRStatusR"));
            Assert.Equal("0", Setting("BMRExitCodeR"));
            Assert.Equal("BMR Action - Status : VHDB_RUN_OK", Setting("BMRExitMsgR"));
            Assert.Equal("kept", File.ReadAllText(Path.Combine(target, "docs", "a.txt")));
            Assert.Null(Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\FennoVik, Inc.\Remote Backup\Settings"));
        }

        [Fact]
        public void RestoreWithoutTheToolEndsInError()
        {
            new BMRAction().RestoreProcess(Path.Combine(work, "missing.exe"), Path.Combine(work, "E"), Path.Combine(work, "D.vhd"));

            Assert.Equal("Error", WaitFor("BMRStatusR"));
        }

        [Fact]
        public void SettingsUnderTheVendorKeyShapeTheToolsCommandLineAndTheLog()
        {
            SetSetting("IsDevLog", "True");
            SetSetting("OverridePCheck", "75");

            new BMRAction().BackupProcess(Tool, Volume("F", "x"), Path.Combine(work, "F.vhd"), "Incremental", "File", "AppConsist");
            WaitFor("BMRStatus");

            string log = ReadLog();
            Assert.Contains("BMR Backup Action - OverridePCheck Value : 75", log);
            Assert.Contains(" type=Incremental mode=AppConsist pCheck=75", log);
            Assert.Contains("BMR Backup Action - Exit Msg : BMR Action - Status : VHDB_RUN_OK", log);
        }
    }
}
