using System;
using System.IO;
using System.Linq;
using Xunit;

namespace RemoteExchClient.Tests
{
    [Collection("agent")]
    public class VssClientTests
    {
        private readonly AgentFixture _agent;

        public VssClientTests(AgentFixture agent)
        {
            _agent = agent;
        }

        private static string[] Names(string folder)
        {
            return Directory.GetFiles(folder).Select(Path.GetFileName).OrderBy(n => n).ToArray();
        }

        private static void Backup(VssClient vss, string root, string type, string writerId, string incrSpecs, string stamp)
        {
            vss.PerformBackup(root, type, writerId, "", incrSpecs, stamp);
            AgentFixture.Wait(() => vss.isBackupRunning);
        }

        [Fact]
        public void FullCopiesTheWritersFiles_DifferentialOnlyChangedOnes_RestoreBringsThemBack()
        {
            string data = _agent.Folder("docs"), full = _agent.Folder("full"), diff = _agent.Folder("diff");
            foreach (string name in new[] { "a.txt", "b.txt", "c.txt" })
                File.WriteAllText(Path.Combine(data, name), name);
            File.WriteAllText(Path.Combine(data, "skip.dat"), "not in the component");
            string writer = _agent.AddWriter(data, "*.txt");
            var vss = new VssClient();

            Assert.True(vss.CheckAvailability(writer));
            Backup(vss, full, "Full", writer, "", "");
            Assert.True(vss.BackupSuccess, vss.GetSessionError());
            Assert.Equal(new[] { "a.txt", "b.txt", "c.txt" }, Names(full));
            string stamp = vss.FullBackupStamp;

            File.WriteAllText(Path.Combine(data, "b.txt"), "b changed");
            Backup(vss, diff, "Differential", writer, "", stamp);
            Assert.True(vss.BackupSuccess, vss.GetSessionError());
            Assert.Equal(new[] { "b.txt" }, Names(diff));

            foreach (string file in Directory.GetFiles(data))
                File.Delete(file);
            vss.InitializeRestore();
            Assert.True(vss.AddtoRestoreList(full, "Full", true, true));
            Assert.True(vss.AddtoRestoreList(diff, "Differential", false, true));
            Assert.True(vss.PerformRestore(writer, new[] { "c.txt" }), vss.GetSessionError());
            Assert.Equal(new[] { "a.txt", "b.txt" }, Names(data));
            Assert.Equal("b changed", File.ReadAllText(Path.Combine(data, "b.txt")));
        }

        [Fact]
        public void MissingWriterIsReported()
        {
            string missing = Guid.NewGuid().ToString();
            var vss = new VssClient();

            Assert.False(vss.CheckAvailability(missing));
            Backup(vss, _agent.Folder("missing"), "Full", missing, "", "");
            Assert.False(vss.BackupSuccess);
            Assert.Contains(missing, vss.GetSessionError());
        }

        [Fact]
        public void ExchangeIntegrity_FullStampsRequiredLogs_DifferentialNeedsThem_AnyCorruptDatabaseFails()
        {
            string exch = _agent.Folder("exch");
            AgentFixture.WriteEseFile(Path.Combine(exch, "priv1.edb"), "mailboxes");
            AgentFixture.WriteEseFile(Path.Combine(exch, "pub1.edb"), "public folders");
            AgentFixture.WriteEseFile(Path.Combine(exch, "E00.chk"), "checkpoint");
            for (int generation = 1; generation <= 3; generation++)
                AgentFixture.WriteEseFile(Path.Combine(exch, "E00" + generation.ToString("X8") + ".log"), "log " + generation);
            var vss = new VssClient();

            Backup(vss, _agent.Folder("exfull"), "Full", AgentFixture.ExchangeWriterId, "", "");
            Assert.True(vss.BackupSuccess, vss.GetSessionError());
            string stamp = vss.FullBackupStamp;
            Assert.StartsWith("0x1-0x3:E00", stamp);

            string diff = _agent.Folder("exdiff");
            Backup(vss, diff, "Differential", AgentFixture.ExchangeWriterId, "*.log", stamp);
            Assert.True(vss.BackupSuccess, vss.GetSessionError());
            Assert.Equal(new[] { "E0000000001.log", "E0000000002.log", "E0000000003.log" }, Names(diff));

            File.Delete(Path.Combine(exch, "E0000000001.log"));
            Backup(vss, _agent.Folder("exdiff2"), "Differential", AgentFixture.ExchangeWriterId, "*.log", stamp);
            Assert.False(vss.BackupSuccess);
            Assert.True(vss.DifferentialCheckFailed);

            File.WriteAllText(Path.Combine(exch, "pub1.edb"), "ESE-MD5 0\ndamaged page");
            Backup(vss, _agent.Folder("exfull2"), "Full", AgentFixture.ExchangeWriterId, "", "");
            Assert.False(vss.BackupSuccess);
            Assert.True(vss.IntegrityCheckFailed);
            Assert.Contains("pub1.edb", vss.GetSessionError());
        }
    }
}
