using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using ADODB.ExOLEDB;
using ExchangeBackupExample;
using ICSharpCode.SharpZipLib.Zip;
using WebDav;
using Xunit;

namespace ExchangeBackup.Tests
{
    /// <summary>Backups and restores through ExchangeBackup.Session, as the agent and the restore control run them.</summary>
    public class SessionTests : IDisposable
    {
        private readonly string _work = Path.Combine(Path.GetTempPath(), "exchbackup-tests-" + Guid.NewGuid().ToString("N"));
        private readonly string _temp;
        private readonly WebDavAnswerer _webDav;
        private readonly Session _session = new Session();

        public SessionTests()
        {
            SampleStore.Create(Path.Combine(_work, "store"));
            _temp = _work + "\\backup\\";
            DataStandIn.Catalog.CreateFile(Path.Combine(_work, "backup.mdb"));
            _webDav = new WebDavAnswerer(SampleStore.Domain);
            Environment.SetEnvironmentVariable(Configuration.WebDavHostVariable, _webDav.Host);
            _session.Open("mail.example.com", SampleStore.Domain, "administrator", "secret");
            Assert.True(_session.IsOpened, _session.SessionError);
            _session.hasBackupErrors = false;
            _session.hasRestoreErrors = false;
            _session.RestoreErrorMessage = "";
            _session.RestoreRecoverableError = null;
        }

        public void Dispose()
        {
            _webDav.Dispose();
            Directory.Delete(_work, true);
        }

        private string NodePath(string type, string name)
        {
            return _temp + "Exchange Server\\" + type + "\\" + name;
        }

        private string Backup(string type, string name, bool overwrite = true)
        {
            _session.initiateBackup(type, name, "", _temp, NodePath(type, name), overwrite, 1, Path.Combine(_work, "backup.mdb"), "");
            while (_session.isBackupRunning) Thread.Sleep(20);
            return NodePath(type, name).Replace('\\', '/');
        }

        private static List<string> Entries(string archive)
        {
            List<string> names = new List<string>();
            using (ZipFile zip = new ZipFile(archive))
                foreach (ZipEntry e in zip) names.Add(e.Name);
            names.Sort(StringComparer.Ordinal);
            return names;
        }

        private static string Archive(string folder)
        {
            string[] archives = Directory.GetFiles(folder, "*@*.rbexag");
            Assert.Single(archives);
            return archives[0];
        }

        private static List<string> Items(string url)
        {
            List<string> names = new List<string>();
            foreach (StoreLocation item in FolderStore.Children(FolderStore.Locate(url))) names.Add(item.Name);
            return names;
        }

        [Theory]
        [InlineData("MailBoxes", "jdoe@example.com", "Inbox", "Report.EML.item.rbexag,Welcome.EML.item.rbexag,directory.metadata.rbexag")]
        [InlineData("Public Folders", "Projects", "", "Kickoff.EML.item.rbexag,directory.metadata.rbexag")]
        [InlineData("Address Lists", "All Users", "", "directory.metadata.rbexag")]
        public void BackupWritesAnArchiveHoldingTheItems(string type, string node, string folder, string entries)
        {
            string target = Backup(type, node);

            Assert.True(_session.isBackupSuccess, _session.SessionError);
            Assert.False(_session.hasBackupErrors, _session.BackupErrorMessage);
            Assert.Equal(entries, string.Join(",", Entries(Archive(Path.Combine(target, folder)))));
        }

        [Theory]
        [InlineData("MailBoxes", "jdoe@example.com", "Inbox", "Report.EML.item.rbexag")]
        [InlineData("Public Folders", "Projects", "", "Kickoff.EML.item.rbexag")]
        public void BackupWithoutOverwriteKeepsAnItemAlreadyExported(string type, string node, string folder, string entry)
        {
            string exported = Path.Combine(NodePath(type, node).Replace('\\', '/'), folder, entry);
            Directory.CreateDirectory(Path.GetDirectoryName(exported));
            File.WriteAllText(exported, "exported earlier");

            string target = Backup(type, node, false);

            Assert.True(_session.isBackupSuccess, _session.SessionError);
            using (ZipFile zip = new ZipFile(Archive(Path.Combine(target, folder))))
            using (StreamReader reader = new StreamReader(zip.GetInputStream(zip.GetEntry(entry))))
                Assert.Equal("exported earlier", reader.ReadToEnd());
        }

        [Fact]
        public void AFolderTwoLevelsIntoAMailboxIsFoundAndBackedUp()
        {
            FolderStore.CreateFolder(FolderStore.Locate(SampleStore.Mailbox + "/Inbox/Archive"));
            string target = Backup("MailBoxes", "jdoe@example.com\\Inbox\\Archive");

            Assert.True(_session.isBackupSuccess, _session.SessionError);
            Assert.Equal("directory.metadata.rbexag", string.Join(",", Entries(Archive(target))));
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void MailboxRestoreBringsTheItemsBack(bool overwrite)
        {
            string path = Backup("MailBoxes", "jdoe@example.com");
            FolderStore.Delete(FolderStore.Locate(SampleStore.Mailbox + "/Inbox/Welcome.EML"));
            File.WriteAllText(FolderStore.Locate(SampleStore.Mailbox + "/Inbox").DiskPath + "/Later.EML", "Subject: later\r\n\r\nlater\r\n");

            Assert.True(_session.startRestore(NodePath("MailBoxes", "jdoe@example.com"), overwrite), _session.RestoreErrorMessage);

            Assert.False(_session.hasRestoreErrors, _session.RestoreErrorMessage);
            Assert.Equal(overwrite ? "Report.EML,Welcome.EML" : "Later.EML,Report.EML,Welcome.EML", string.Join(",", Items(SampleStore.Mailbox + "/Inbox")));
            StoreLocation welcome = FolderStore.Locate(SampleStore.Mailbox + "/Inbox/Welcome.EML");
            Assert.Equal("Subject: Welcome\r\nContent-Class: urn:content-classes:message\r\n\r\nWelcome body\r\n", File.ReadAllText(welcome.DiskPath));
            PropertyBag props = FolderStore.ReadAll(welcome);
            Assert.Equal("IPM.Note", props.Get("http://schemas.microsoft.com/exchange/outlookmessageclass"));
            Assert.Equal(new DateTime(2024, 1, 2, 9, 0, 0, DateTimeKind.Utc), props.Get("urn:schemas:httpmail:datereceived"));
        }

        [Fact]
        public void PublicFolderAndAddressListRestoresBringThemBack()
        {
            Backup("Public Folders", "Projects");
            Backup("Address Lists", "All Users");
            FolderStore.Delete(FolderStore.Locate(SampleStore.PublicStore + "/Projects"));
            Directory.Delete(Path.Combine(FolderStore.Root, "directory/DC=com/DC=example/CN=Configuration/CN=Services/CN=Microsoft Exchange/CN=Example Org/CN=Address Lists Container/CN=All Address Lists/CN=All Users"), true);

            Assert.True(_session.startRestore(NodePath("Public Folders", "Projects"), false), _session.RestoreErrorMessage);
            _session.initiateRestore(NodePath("Address Lists", "All Users"), false);
            while (_session.isRestoreRunning) Thread.Sleep(20);

            Assert.True(_session.isRestoreSuccess);
            Assert.False(_session.hasRestoreErrors, _session.RestoreErrorMessage);
            StoreLocation kickoff = FolderStore.Locate(SampleStore.PublicStore + "/Projects/Kickoff.EML");
            Assert.Equal("Kickoff", FolderStore.ReadAll(kickoff).Get("urn:schemas:httpmail:subject"));
            Assert.Equal("IPF.Note", FolderStore.ReadAll(FolderStore.Locate(SampleStore.PublicStore + "/Projects")).Get("http://schemas.microsoft.com/exchange/outlookfolderclass"));
            System.DirectoryServices.DirectoryEntry list = new System.DirectoryServices.DirectoryEntry("LDAP://CN=All Users," + SampleStore.AllAddressLists);
            Assert.Equal("(&(objectClass=user)(mail=*))", list.Properties["purportedSearch"].Value);
            Assert.Equal("addressBookContainer", list.SchemaClassName);
        }

        [Fact]
        public void DistributionListMembersGoThroughWebDav()
        {
            Backup("MailBoxes", "jdoe@example.com");
            FolderStore.Delete(FolderStore.Locate(SampleStore.Mailbox + "/Contacts/Team.EML"));

            Assert.True(_session.startRestore(NodePath("MailBoxes", "jdoe@example.com"), true), _session.RestoreErrorMessage);

            Assert.False(_session.hasRestoreErrors, _session.RestoreErrorMessage);
            PropertyBag stored = FolderStore.ReadAll(FolderStore.Locate(SampleStore.Mailbox + "/Contacts/Team.EML"), true);
            Assert.Equal(SampleStore.ListMembers, (byte[][])stored.Get(FolderStore.DlMembers));
            Assert.Equal("urn:content-classes:group", stored.Get("DAV:contentclass"));
        }

        [Fact]
        public void ItemThatFailsIsReportedAndLeavesNoPartialArchive()
        {
            Environment.SetEnvironmentVariable(Configuration.WebDavHostVariable, "127.0.0.1:1");   // no WebDAV answer for the list

            string target = Backup("MailBoxes", "jdoe@example.com");

            Assert.True(_session.hasBackupErrors);
            Assert.Contains("Team.EML", _session.BackupErrorMessage);
            Assert.Equal("Jane Roe.EML.item.rbexag,directory.metadata.rbexag", string.Join(",", Entries(Archive(Path.Combine(target, "Contacts")))));
        }

        [Fact]
        public void MissingObjectsReportThroughTheSessionErrors()
        {
            Backup("MailBoxes", "jdoe@example.com\\Drafts");
            Assert.False(_session.isBackupSuccess);
            Assert.Contains("Error in finding Object", _session.SessionError);

            Backup("MailBoxes", "jdoe@example.com");
            Directory.Delete(Path.Combine(FolderStore.Root, "directory/DC=com/DC=example/CN=Users/CN=John Doe"), true);
            Directory.Delete(FolderStore.Locate(SampleStore.Mailbox).DiskPath, true);

            _session.startRestore(NodePath("MailBoxes", "jdoe@example.com"), false);

            Assert.True(_session.hasRestoreErrors);
            Assert.Contains("jdoe", _session.RestoreErrorMessage);
        }
    }
}
