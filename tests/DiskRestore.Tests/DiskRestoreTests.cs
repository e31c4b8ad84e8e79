using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using DataStandIn;
using DiskRestoreStorage;
using GlacialComponents.Controls;
using Microsoft.Win32;
using RBRestoreControl;
using RBRestoreControl.Tests;
using Tests.Shared;
using Restore.UIControls;
using Xunit;

namespace DiskRestore.Tests
{
    // The restore program's disk restore, from the wizard on: a storage folder made as the client leaves it
    // (examples/DiskRestoreStorage), the key typed in, the window on its catalog, a search, the marked files restored.
    public class DiskRestoreTests
    {
        private static void Click(object window, string button)
        {
            Ui.Part<Button>(window, button).PerformClick();
        }

        // The wizard's disk restore panel with the root folder, the key (as text) and the temp folder filled in.
        private static frmEncryptionKey DiskPanel(string root, string key, string temp)
        {
            frmEncryptionKey w = Ui.DiskPanel(root, key);
            Ui.Part<TextBox>(Ui.Part<frmServer>(w, "frmMyServer"), "txtTempLocation").Text = temp;
            return w;
        }

        private static void WaitFor(Func<bool> done)
        {
            for (int i = 0; i < 600 && !done(); i++)
                Thread.Sleep(100);
            Assert.True(done());
        }

        private static string Storage(string work)
        {
            string root = Path.Combine(work, "storage");
            Directory.CreateDirectory(root);
            StorageFolder.Make(root);
            return root;
        }

        [Fact]
        public void TheDiskRestoreGivesBackTheMarkedFilesAndReportsTheOneWhoseStoreIsMissing()
        {
            string work = Ui.Folder("disk");
            string root = Storage(work);
            List<StorageFolder.Item> items = StorageFolder.Items();
            StorageFolder.Item missing = items.Single(i => i.Path.EndsWith("budget.xls"));
            File.Delete(Path.Combine(root, missing.SubFolder, missing.StoreName));
            string restored = Path.Combine(work, "restored"), temp = Path.Combine(work, "temp");
            StorageFolder.WriteSettings(work, restored);
            // The client's own catalog, which the window neither reads nor deletes; the settings name SQL Server.
            string live = Path.Combine(Directory.CreateDirectory(Path.Combine(work, "client")).FullName, "backup.mdb");
            DataStandIn.Catalog.CreateFile(live);
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings"))
            {
                k.SetValue("ClientDB", Path.GetDirectoryName(live));
                k.SetValue("DBType", "1");
            }

            rbRestoreControl window = null;
            frmEncryptionKey wizard = null;
            Dialogs dialogs = Ui.Run(() =>
            {
                wizard = DiskPanel(root, StorageFolder.Key, temp);
                return new Dialogs(f => window = window ?? f as rbRestoreControl, wizard);
            });
            try
            {
                WindowThread.Post(() => Click(wizard, "btnNext"));
                WaitFor(() => window != null);
                Assert.Equal(Path.Combine(temp, "backup.mdb"), window.DBPath);

                RestoreUIControl ui = Ui.Part<RestoreUIControl>(window, "RBrestoreUI");
                Func<string, List<TreeNode>> search = set => Ui.Run(() => Ui.Search(ui, set));
                Assert.Equal(new[] { items.Single(i => i.SetID == 2).Path }, search("Photos").Select(n => ((cRestore)n.Tag).FileName));
                List<TreeNode> found = search("All");
                var latest = items.Where(i => i.ID != 2).Select(i => i.Path).OrderBy(p => p);
                Assert.Equal(latest, found.Select(n => ((cRestore)n.Tag).FileName).OrderBy(p => p));

                Ui.Run(() =>
                {
                    foreach (TreeNode n in found)
                        n.Checked = true;
                    Click(ui, "btnRestore");
                });
                WaitFor(() => Ui.Run(() => !Ui.Part<System.Windows.Forms.Timer>(ui, "tmrRestore").Enabled));

                foreach (StorageFolder.Item item in items.Where(i => i.ID != 2 && i != missing))
                    Assert.Equal(item.Content, File.ReadAllBytes(Path.Combine(restored, item.Path.Substring(3).Replace('\\', '/'))));
                Assert.False(File.Exists(Path.Combine(restored, missing.Path.Substring(3).Replace('\\', '/'))));
                string[] errors = Ui.Run(() => Ui.Part<GlacialList>(ui, "EProgressGLList").Items.Cast<GLItem>()
                    .Select(g => g.Text + ": " + g.SubItems[4].Text).ToArray());
                Assert.Equal(new[] { "budget.xls: Stored copy not found: " + root + @"\" + missing.SubFolder + @"\" + missing.StoreName }, errors);
                using (Database db = Database.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + window.DBPath))
                using (var r = db.Query("SELECT ID FROM Catalog WHERE Restore = -1"))
                {
                    Assert.True(r.Read());
                    Assert.Equal(missing.ID, Convert.ToInt32(r.GetValue(0)));
                    Assert.False(r.Read());
                }
            }
            finally
            {
                Ui.Run(() =>
                {
                    if (window != null)
                        window.Close();
                });
                WaitFor(() => Ui.Run(() => wizard.IsDisposed));
                Ui.Run(() => dialogs.Dispose());
            }
            Assert.Empty(dialogs.Messages);
            Assert.True(File.Exists(live));
        }

        [Fact]
        public void AWrongKeyEndsWithTheCodesMessageAndNoWindow()
        {
            string work = Ui.Folder("wrongkey");
            string root = Storage(work);
            StorageFolder.WriteSettings(work, Path.Combine(work, "restored"));
            Dialogs dialogs = Ui.Run(() =>
            {
                frmEncryptionKey w = DiskPanel(root, "not-the-key-0000", Path.Combine(work, "temp"));
                using (var d = new Dialogs(f => f.Close(), w))
                {
                    Click(w, "btnNext");
                    w.Close();
                    return d;
                }
            });
            Assert.Equal(new[] { "Decryption: Error in decrypting catalog file, Please enter the correct Encryption Key and Method" }, dialogs.Messages);
            Assert.DoesNotContain(dialogs.Opened, f => f is rbRestoreControl);
        }
    }
}
