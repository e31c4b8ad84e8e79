// Backups and restores through RBExch2010.session, as its COM client and the restore control drive it, against the
// Exchange stand-in on a store each test makes afresh.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using Xunit;

namespace RBExch2010.Tests
{
    public sealed class SiteFixture : IDisposable
    {
        public SampleSite Site { get; } = new SampleSite(Path.Combine(Path.GetTempPath(), "RBExch2010.Tests." + Guid.NewGuid().ToString("N")));

        public void Dispose()
        {
            Directory.Delete(Site.Root, true);
        }
    }

    public sealed class SessionTests : IClassFixture<SiteFixture>
    {
        private readonly SampleSite m_Site;

        public SessionTests(SiteFixture fixture)
        {
            m_Site = fixture.Site;
            m_Site.NewStore();
        }

        [DllImport("libc")]
        private static extern int symlink(string target, string link);

        private static void WaitWhile(Func<bool> running)
        {
            DateTime end = DateTime.Now.AddSeconds(60);
            while (running())
            {
                Assert.True(DateTime.Now < end, "still running after a minute");
                Thread.Sleep(100);
            }
        }

        /// <summary>Backs an item up as the backup agent asks for it; the file it made, or null.</summary>
        private string Backup(session s, string item)
        {
            string folder = m_Site.BackupFolder(item);
            Func<string[]> files = () => Directory.Exists(folder) ? Directory.GetFiles(folder).Select(f => f + "|" + File.GetLastWriteTimeUtc(f).Ticks).ToArray() : new string[0];
            string[] before = files();
            s.StartBackup(item, @"Exchange Server\MailBoxes\" + item);
            WaitWhile(s.isBackupRunning);
            return files().Except(before).Select(f => f.Substring(0, f.LastIndexOf('|'))).SingleOrDefault();
        }

        private static List<string> Messages(string backupFile)
        {
            using (ZipArchive zip = new ZipArchive(File.OpenRead(backupFile)))
                return zip.Entries.Select(e => e.FullName).Where(n => !n.EndsWith("/")).OrderBy(n => n, StringComparer.Ordinal).ToList();
        }

        [Fact]
        public void FullBackupHoldsEveryMessageOfTheMailbox()
        {
            session s = m_Site.Connect();
            string file = Backup(s, "John Smith");
            Assert.True(s.isBackupSuccess(), s.sessionerror());
            Assert.Equal(new[] { "Inbox/budget.eml", "Inbox/meeting.eml", "Sent Items/reply.eml" }, Messages(file));
        }

        [Fact]
        public void FolderBackupHoldsOnlyThatFolder()
        {
            session s = m_Site.Connect();
            string file = Backup(s, @"John Smith\Sent Items");
            Assert.True(s.isBackupSuccess(), s.sessionerror());
            Assert.Equal(new[] { "Sent Items/reply.eml" }, Messages(file));
        }

        [Theory]
        [InlineData(null)]
        [InlineData("th-TH")]
        public void IncrementalBackupHoldsOnlyMessagesReceivedSinceTheLastBackup(string culture)
        {
            CultureInfo before = CultureInfo.CurrentCulture;
            if (culture != null)
                CultureInfo.DefaultThreadCurrentCulture = Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo(culture);
            try
            {
                m_Site.RecordBackup(@"Exchange Server\MailBoxes\John Smith\jsmith#1#.rbexag", 2, DateTime.Now.AddDays(-5));
                session s = m_Site.Connect();
                s.SetID = 2;
                string file = Backup(s, "John Smith");
                Assert.True(s.isBackupSuccess(), s.sessionerror());
                Assert.Equal(new[] { "Inbox/meeting.eml", "Sent Items/reply.eml" }, Messages(file));
            }
            finally
            {
                CultureInfo.DefaultThreadCurrentCulture = null;
                Thread.CurrentThread.CurrentCulture = before;
            }
        }

        [Fact]
        public void ExcludeListLeavesThoseFoldersOut()
        {
            session s = m_Site.Connect();
            s.ExcludeList = new[] { "Sent Items" };
            Assert.Equal(new[] { "Inbox/budget.eml", "Inbox/meeting.eml" }, Messages(Backup(s, "John Smith")));
        }

        [Fact]
        public void RestoreBringsTheMessagesBack()
        {
            string file = Backup(m_Site.Connect(), "John Smith");
            Directory.Delete(Path.Combine(m_Site.MailboxFolder, "Inbox"), true);
            Directory.Delete(Path.Combine(m_Site.MailboxFolder, "Sent Items"), true);
            // The restore control downloads the file under its own reference folder and names that as ExchTemp.
            string exchTemp = m_Site.Root + @"/download\Exchange Server\";
            string item = exchTemp + @"MailBoxes\John Smith";
            Directory.CreateDirectory(item.Replace('\\', '/'));
            File.Copy(file, Path.Combine(item.Replace('\\', '/'), Path.GetFileName(file)));

            session r = m_Site.Connect();
            r.IsRestore = true;
            r.ExchTemp = exchTemp;
            r.StartRestore(item, item, Path.GetFileName(file));
            WaitWhile(r.isRestoreRunning);

            Assert.True(r.isRestoreSucessful(), r.sessionerror());
            Assert.True(File.Exists(Path.Combine(m_Site.MailboxFolder, "Inbox", "budget.eml")));
            Assert.True(File.Exists(Path.Combine(m_Site.MailboxFolder, "Inbox", "meeting.eml")));
            Assert.True(File.Exists(Path.Combine(m_Site.MailboxFolder, "Sent Items", "reply.eml")));
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void TheMailboxListLeavesTheDiscoveryMailboxOut(bool discoveryMailbox)
        {
            if (!discoveryMailbox)
                Directory.Delete(Directory.GetDirectories(Path.GetDirectoryName(m_Site.MailboxFolder), "DiscoverySearchMailbox*").Single(), true);
            Assert.Equal(new[] { SampleSite.MailboxName }, m_Site.Connect().GetMailBoxes("MailBoxes", ""));
        }

        [Fact]
        public void WrongPasswordEndsWithTheSessionError()
        {
            session s = m_Site.Connect("not-the-password");
            Assert.Equal("", s.GetExchangeServers());
            Assert.Contains("Access is denied", s.Messages());
        }

        [Fact]
        public void FailedExportShowsFailed()
        {
            Assert.Equal(0, symlink("/nonexistent/message.eml", Path.Combine(m_Site.MailboxFolder, "Inbox", "damaged.eml")));
            session s = m_Site.Connect();
            Backup(s, "John Smith");
            Assert.True(s.hasBackupErrors);
            Assert.False(s.isBackupSuccess());
            Assert.Equal("Mailbox Backup Failed", s.sessionerror());
        }

        [Fact]
        public void BackupThatCouldNotStartLeavesTheNextOneWorking()
        {
            session s = m_Site.Connect();
            Assert.Null(Backup(s, "Nobody"));
            Assert.StartsWith("Backup could not start", s.sessionerror());
            Backup(s, "John Smith");
            Assert.True(s.isBackupSuccess(), s.sessionerror());
        }
    }
}
