using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using DataStandIn;
using GlacialComponents.Controls;
using Restore.UIControls;
using Xunit;

namespace PluginRestore.Tests
{
    // Plug-in items restored by 016's control from a storage folder, each through its own path.
    public class PluginRestoreTests
    {
        private static readonly Dictionary<string, string> ToTheStore = new Dictionary<string, string>
        {
            { "Full Image Backup - Restore to VHD file?", "Yes" },
            { "Plugin Restore", "Yes" },
            { "Restore to PST file?", "No" },
            { "System State Restore", "OK" },
        };

        private static byte[] Bytes(int length, int seed)
        {
            var bytes = new byte[length];
            new Random(seed).NextBytes(bytes);
            return bytes;
        }

        [Fact]
        public void EachKindOfItemIsRestoredThroughItsPath()
        {
            string mailbox = Lab.MailboxBackup();
            string work = Lab.Folder("kinds"), restored = Path.Combine(work, "restored");
            string sqlBackup = Path.Combine(work, "Sales.bak");
            using (Database db = Database.Create("Data Source=" + sqlBackup))
                db.ExecuteScript("CREATE TABLE Orders (ID INTEGER, Item TEXT); INSERT INTO Orders VALUES (1, 'disk'); INSERT INTO Orders VALUES (2, 'tape');");
            var items = new List<Item>
            {
                Lab.Exchange(SampleSite.MailboxName, mailbox),
                new Item { FileName = @"C:\Program Files\Microsoft SQL Server\Backup\Sales.bak", PlugIn = "SQL Server", Root = "SQL Server", Node = @"SQL Server\Sales",
                    SQLInstance = "SQLSRV", Content = File.ReadAllBytes(sqlBackup) },
                new Item { FileName = @"E:\Images\C.vhd", File = @"C:\", PlugIn = "Full Image Backup", Root = "Full Image Backup", Node = @"Full Image Backup\C.vhd", Content = Bytes(70000, 1) },
                new Item { FileName = @"D:\VMs\web01\web01.vmdk", PlugIn = @"D:\VMs\web01\web01.vmx", PatchName = "VMBackup", Root = "VMware - web01",
                    Node = @"D:\VMs\web01\web01.vmdk - 3/1/2021", Content = Bytes(30000, 2) },
                new Item { FileName = @"C:\SystemState\SystemState.bkf", PlugIn = "System State", Root = "System State", Node = @"System State\System State", Content = Bytes(5000, 4) },
            };

            RestoreUIControl ui = Lab.Restore(work, restored, items, ToTheStore);
            try
            {
                Assert.Equal("Restore Complete.", Lab.Status(ui));
                Assert.All(items, i => Assert.Equal(RestoreStatus.ExtractPatchFinish, i.Entry.Status));
                foreach (string message in new[] { Path.Combine("Inbox", "budget.eml"), Path.Combine("Inbox", "meeting.eml"), Path.Combine("Sent Items", "reply.eml") })
                    Assert.True(File.Exists(Path.Combine(Lab.Site.MailboxFolder, message)), message + " is not back in the mailbox");
                using (Database db = Database.Open("Server=SQLSRV;Initial Catalog=Sales", true))
                    Assert.Equal(2L, Convert.ToInt64(db.Scalar("SELECT COUNT(*) FROM Orders")));
                Assert.Equal(items[2].Content, File.ReadAllBytes(Path.Combine(restored, "C.vhd")));
                Assert.Equal(items[3].Content, File.ReadAllBytes(Path.Combine(restored, "web01.vmdk")));
                Assert.Contains("System State Restore: The Machine has to be restarted for the System State Restore to take effect.", Lab.Messages);
            }
            finally { Lab.Close(ui); }
        }

        [Fact]
        public void AFullImageRestoredToItsVolumeGivesBackTheVolumesFiles()
        {
            string work = Lab.Folder("volume"), restored = Path.Combine(work, "restored");
            byte[] report = Bytes(3000, 5);
            var image = new MemoryStream();
            using (var zip = new ZipArchive(image, ZipArchiveMode.Create, true))
            using (Stream entry = zip.CreateEntry("docs/report.doc").Open())
                entry.Write(report, 0, report.Length);
            var item = new Item { FileName = @"E:\Images\D_Data.vhd", File = @"D:\", PlugIn = "Full Image Backup", Root = "Full Image Backup",
                Node = @"Full Image Backup\D_Data.vhd", Content = image.ToArray() };
            var answers = new Dictionary<string, string>(ToTheStore) { ["Full Image Backup - Restore to VHD file?"] = "No", ["Format Confirmation"] = "Yes" };

            RestoreUIControl ui = Lab.Restore(work, restored, new List<Item> { item }, answers);
            try
            {
                Assert.Equal("Restore Complete.", Lab.Status(ui));
                Assert.Equal(report, File.ReadAllBytes(Path.Combine(restored, "docs", "report.doc")));
            }
            finally { Lab.Close(ui); }
        }

        [Fact]
        public void MailboxRestoredAsPSTIsCopiedToTheRestoreLocation()
        {
            string mailbox = Lab.MailboxBackup();
            string work = Lab.Folder("pst"), restored = Path.Combine(work, "restored");
            Item item = Lab.Exchange(SampleSite.MailboxName, mailbox);
            var answers = new Dictionary<string, string>(ToTheStore) { ["Restore to PST file?"] = "Yes" };

            RestoreUIControl ui = Lab.Restore(work, restored, new List<Item> { item }, answers);
            try
            {
                Assert.Equal("Restore Complete.", Lab.Status(ui));
                string pst = Path.Combine(restored, "Exchange Server", "MailBoxes", SampleSite.MailboxName, Path.GetFileName(mailbox).Split('.')[0] + ".pst");
                Assert.Equal(item.Content, File.ReadAllBytes(pst));
                Assert.False(Directory.Exists(Path.Combine(Lab.Site.MailboxFolder, "Inbox")));
            }
            finally { Lab.Close(ui); }
        }

        [Fact]
        public void AFailedExchangeRestoreEndsTheRestoreWithTheItemFailed()
        {
            string mailbox = Lab.MailboxBackup();
            string work = Lab.Folder("exchfail");
            Item item = Lab.Exchange("Nobody", mailbox), restored = Lab.Exchange(SampleSite.MailboxName, mailbox);

            RestoreUIControl ui = Lab.Restore(work, Path.Combine(work, "restored"), new List<Item> { restored, item }, ToTheStore);
            try
            {
                Assert.Equal("Restore Completed With Errors.", Lab.Status(ui));
                Assert.Equal(RestoreStatus.Error, item.Entry.Status);
                Assert.Equal(RestoreStatus.ExtractPatchFinish, restored.Entry.Status);
                string[] errors = RBRestoreControl.Tests.Ui.Run(() => RBRestoreControl.Tests.Ui.Part<GlacialList>(ui, "EProgressGLList").Items.Cast<GLItem>().Select(g => g.SubItems[4].Text).ToArray());
                Assert.Equal(new[] { item.Entry.SubStatus }, errors);
                Assert.StartsWith(@"Exchange Server Folder Restore Failed, Path(Exchange Server\MailBoxes\Nobody)", item.Entry.SubStatus);
            }
            finally { Lab.Close(ui); }
        }

        [Fact]
        public void RestoredPermissionFilesAreAppliedToTheirFolders()
        {
            string work = Lab.Folder("ntfs");
            string folder = Path.Combine(work, "data", "folder");
            string acl = "folder\r\nD:PAI(A;OICI;FA;;;BA)\r\nfolder\\a.txt\r\nD:(A;;FR;;;WD)(A;;FA;;;SY)\r\n";
            // The client's temp folder as the client writes it; the permission files are restored to its NTFS twin.
            Lab.TempPath(Lab.Windows(Path.Combine(Lab.Root, "rbackup")));
            var items = new List<Item>
            {
                new Item { FileName = Lab.Windows(Path.Combine(folder, "a.txt")), Root = @"C:\", Node = Lab.Windows(Path.Combine(folder, "a.txt")), Content = Bytes(100, 3) },
                new Item { FileName = Lab.Windows(Path.Combine(Lab.Root, "NTFS", "p@C@" + Lab.Windows(folder).Substring(2).Replace('\\', '_') + ".txt")), Root = @"C:\",
                    Node = "p@C@_data_folder.txt", Content = System.Text.Encoding.Unicode.GetBytes(acl) },
            };

            RestoreUIControl ui = null;
            try
            {
                ui = Lab.Restore(work, "", items, new Dictionary<string, string> { { "Restore NTFS Permissions", "OK" } }, true);
                Assert.Equal("Restore Complete.", Lab.Status(ui));
                Assert.Equal(items[0].Content, File.ReadAllBytes(Path.Combine(folder, "a.txt")));
                Lab.WaitFor(() => Mode(Path.Combine(folder, "a.txt")) == "744", 30);
                Assert.Equal("700", Mode(folder));
            }
            finally
            {
                Lab.TempPath(Path.Combine(Lab.Root, "temp"));
                if (ui != null) Lab.Close(ui);
            }
        }

        private static string Mode(string path)
        {
            using (var stat = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("stat", "-c %a " + path) { UseShellExecute = false, RedirectStandardOutput = true }))
                return stat.StandardOutput.ReadToEnd().Trim();
        }
    }
}
