using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Microsoft.Win32;
using Xunit;

namespace RemoteExchClient.Tests
{
    [CollectionDefinition("agent")]
    public class AgentCollection : ICollectionFixture<AgentFixture> { }

    /// <summary>
    /// Starts the Exchange Backup Agent as its own process, on an ipc port and a tcp port of its own written to the
    /// ExchangeService.ini the clients read (beside the tests), with its own registry, VSS writers file and store.
    /// </summary>
    public sealed class AgentFixture : IDisposable
    {
        public const string ExchangeWriterId = "76fe1ac4-15f7-4bcd-987e-8e1acb462fb7";
        public readonly string Root = Path.Combine(Path.GetTempPath(), "RemoteExchClient.Tests." + Process.GetCurrentProcess().Id);
        public string Catalog { get { return Path.Combine(Root, "Backup.mdb"); } }
        private readonly Process _agent;

        public AgentFixture()
        {
            Directory.CreateDirectory(Root);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
            Environment.SetEnvironmentVariable("VSS_WRITERS", Path.Combine(Root, "VssWriters.ini"));
            ExchangeBackupExample.SampleStore.Create(Path.Combine(Root, "store"));
            DataStandIn.Catalog.CreateFile(Catalog);
            Environment.SetEnvironmentVariable("MONO_IOMAP", "all");
            string plugins = @"Software\FennoVik, Inc.\Remote Backup\Plugins\";
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(plugins + "Exchange Server(VSS)"))
                key.SetValue("EseutilPath", Path.Combine(Root, "Exchange"));
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(plugins + "Exchange Server"))
                key.SetValue("64Bit", "True");
            Directory.CreateDirectory(Path.Combine(Root, "Exchange", "Bin"));
            File.Copy(typeof(Eseutil.Program).Assembly.Location, Path.Combine(Root, "Exchange", "Bin", "Eseutil.exe"));
            File.WriteAllText(Path.Combine(Root, "VssWriters.ini"), "[" + ExchangeWriterId + "]\nName=Microsoft Exchange Writer\n" +
                @"Database=Microsoft Exchange Server\Microsoft Information Store\H7|First Storage Group|" + Folder("exch") + "|priv1.edb;pub1.edb|E00.chk;E00*.log\n");

            // Where the clients look (BaseDirectory + name; the test host's BaseDirectory has no trailing separator).
            string ini = AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini";
            File.WriteAllText(ini, "Channel=ipc\nPort=" + (20000 + Process.GetCurrentProcess().Id % 40000) + "\nHost=localhost\n" +
                "Channel-VSS=tcp\nPort-VSS=" + FreeTcpPort() + "\nHost-VSS=localhost\n");
            var info = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExchangeBackupAgent.exe") + "\" \"" + ini + "\"");
            info.UseShellExecute = false;
            info.RedirectStandardOutput = true;
            info.RedirectStandardError = true;
            info.WorkingDirectory = Root;
            _agent = Process.Start(info);
            _agent.BeginErrorReadLine();
            string line = _agent.StandardOutput.ReadLine();
            if (line == null || !line.StartsWith("Exchange Backup Agent running"))
                throw new InvalidOperationException("The agent did not start: " + line);
        }

        public void Dispose()
        {
            if (!_agent.HasExited)
                _agent.Kill();
            _agent.WaitForExit();
            Directory.Delete(Root, true);
        }

        private static int FreeTcpPort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        /// <summary>A new empty folder under the fixture's root.</summary>
        public string Folder(string name)
        {
            string path = Path.Combine(Root, name);
            if (Directory.Exists(path))
                Directory.Delete(path, true);
            Directory.CreateDirectory(path);
            return path;
        }

        /// <summary>Adds a writer with one component over <paramref name="folder"/> to the writers file; returns its id.</summary>
        public string AddWriter(string folder, string specs)
        {
            string id = Guid.NewGuid().ToString();
            File.AppendAllText(Path.Combine(Root, "VssWriters.ini"), "[" + id + "]\nName=Test Writer\nComponent=Files|Documents|" + folder + "|" + specs + "\n");
            return id;
        }

        /// <summary>Writes a file of the store Eseutil checks: the checksum line, then the body.</summary>
        public static void WriteEseFile(string path, string body)
        {
            using (MD5 md5 = MD5.Create())
            {
                string sum = BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(body))).Replace("-", "");
                File.WriteAllText(path, "ESE-MD5 " + sum + "\n" + body);
            }
        }

        public static void Wait(Func<bool> running)
        {
            for (int i = 0; i < 600 && running(); i++)
                Thread.Sleep(100);
        }
    }
}
