using System.IO;
using System.Linq;
using ADODB.ExOLEDB;
using ExchangeBackupExample;
using Xunit;

namespace RemoteExchClient.Tests
{
    [Collection("agent")]
    public class ExchangeClientTests
    {
        private readonly AgentFixture _agent;

        public ExchangeClientTests(AgentFixture agent)
        {
            _agent = agent;
        }

        [Fact]
        public void BackupLandsTheArchive_RestoreBringsTheItemBack()
        {
            var exch = new ExchangeClient();
            Assert.True(exch.CreateConn(), exch.SessionError);
            exch.Open("mail.example.com", SampleStore.Domain, "administrator", "secret");
            Assert.True(exch.isOpened, exch.SessionError);
            string temp = _agent.Root + "\\backup\\", node = temp + "Exchange Server\\Public Folders\\Projects";

            exch.initiateBackup("Public Folders", "Projects", "", temp, node, true, 1, _agent.Catalog, "");
            AgentFixture.Wait(() => exch.isBackupRunning);

            Assert.True(exch.isBackupSuccess, exch.BackupErrorMessage);
            Assert.Single(Directory.GetFiles(node.Replace('\\', '/'), "*@*.rbexag"));

            string kickoff = SampleStore.PublicStore + "/Projects/Kickoff.EML";
            FolderStore.Delete(FolderStore.Locate(kickoff));
            Assert.True(exch.startRestore(node, false), exch.RestoreErrorMessage);
            Assert.Equal("Kickoff", FolderStore.ReadAll(FolderStore.Locate(kickoff)).Get("urn:schemas:httpmail:subject"));
        }

        [Fact]
        public void IncrementalDatesComeFromTheNewestTransferredArchiveOfTheSet()
        {
            string folder = _agent.Folder("incremental"), item = "Exchange Server\\Public Folders\\Projects\\Kickoff.EML";
            DataStandIn.Catalog.CreateFile(Path.Combine(folder, "Backup.mdb"));
            using (var db = DataStandIn.Database.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Path.Combine(folder, "Backup.mdb")))
            {
                string insert = "INSERT INTO Catalog (File, Filename, TrfResult, SetNameID, DateStamp) VALUES (?, ?, ?, ?, ?)";
                db.Execute(insert, item, "Kickoff@2024&#4501&#4502 10&#5800&#5800.rbexag", 0, 7, "2024-01-02 10:00:00");
                db.Execute(insert, item, "Kickoff@2024&#4501&#4505 10&#5800&#5800.rbexag", 0, 7, "2024-01-05 10:00:00");
                db.Execute(insert, item, "Kickoff@2024&#4501&#4506 10&#5800&#5800.rbexag", 1, 7, "2024-01-06 10:00:00");
                db.Execute(insert, item, "Kickoff@2024&#4501&#4507 10&#5800&#5800.rbexag", 0, 8, "2024-01-07 10:00:00");
            }

            new ExchangeClient().IncrementalFromMDB(Path.Combine(folder, "Backup.mdb"), 7, "Exchange Server\\Public Folders");

            Assert.Equal(new[] { "[" + item + "]", "Date=2024-01-05 10:00:00" },
                File.ReadAllLines(Path.Combine(folder, "ExchIncremental.ini")).Where(l => l.Trim() != "").ToArray());
        }
    }
}
