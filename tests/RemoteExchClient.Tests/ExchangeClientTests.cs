using System.IO;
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
    }
}
