using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using DataStandIn;
using DisasterRecoverySet;
using DiskRestoreStorage;
using Microsoft.Win32;
using RBRestoreControl;
using RBRestoreControl.Tests;
using Restore.UIControls;
using Tests.Shared;
using Xunit;

namespace DisasterRecovery.Tests
{
    // The restore program's disaster recovery ("DR" as its first argument): the client's own catalog recovered from a
    // storage folder or from the backup server stand-in (examples/DisasterRecoverySet makes both), as an Access file
    // or into the SQL Server stand-in.
    public class DisasterRecoveryTests
    {
        private const string SettingsKey = @"Software\FennoVik, Inc.\Remote Backup\Settings";

        private static void Click(object window, string button)
        {
            Ui.Part<Button>(window, button).PerformClick();
        }

        private static void Check(object window, string radio)
        {
            Ui.Part<RadioButton>(window, radio).Checked = true;
        }

        private static void Enter(object window, string box, string text)
        {
            Ui.Part<TextBox>(window, box).Text = text;
        }

        // A work folder with the storage folder (Access catalogs and SQL Server sets; the catalogs name the server stand-in
        // on this port), the window's settings and an empty SQL Server stand-in (its master database only).
        private static string Storage(string work, int port = 0)
        {
            string root = Directory.CreateDirectory(Path.Combine(work, "storage")).FullName;
            WebAccount.Make(root, "127.0.0.1", port);
            SqlSets.Make(root);
            StorageFolder.WriteSettings(work, Path.Combine(work, "restored"));
            Environment.SetEnvironmentVariable(Target.SqlServerFolderVariable, Path.Combine(work, "sqlserver"));
            Database.Create("Server=(local);Database=master", true).Dispose();
            return root;
        }

        // The mode "RBRestoreControl.exe DR" gives (the wizard's Load reads it from the program's command line), the temp
        // folder and where the catalog goes.
        private static frmEncryptionKey Recovery(frmEncryptionKey w, string temp, bool sqlServer)
        {
            Manager.sCommArg = "DR";
            Enter(Ui.Part<frmServer>(w, "frmMyServer"), "txtTempLocation", temp);
            Check(w, sqlServer ? "rbSQL" : "rbAccess");
            return w;
        }

        // Manual entry: the storage folder and the key as text.
        private static frmEncryptionKey FromFolder(string root, string key, string temp, bool sqlServer)
        {
            return Recovery(Ui.DiskPanel(root, key), temp, sqlServer);
        }

        // The key file's choice, its fields filled as the key file fills them: the example's account on the server stand-in.
        private static frmEncryptionKey FromServer(int port, string temp, bool sqlServer)
        {
            var w = new frmEncryptionKey(0, "DR");
            w.Show();
            Recovery(w, temp, sqlServer);
            Check(w, "rdBtn");
            Enter(w, "txtFTPUser", WebAccount.User);
            Enter(w, "txtFTPPassword", WebAccount.Password);
            Enter(w, "txtFTPAccountGroup", WebAccount.Group);
            Enter(w, "txtFTPURL", "127.0.0.1");
            Enter(w, "txtFTPPort", port.ToString());
            Check(w, "rbAsciiFormat");
            Enter(w, "txtKey", StorageFolder.Key);
            return w;
        }

        // Next, as the user clicks it; the window that opens on the recovered catalog goes to inWindow, then closes.
        private static Dialogs Next(frmEncryptionKey w, Action<rbRestoreControl> inWindow)
        {
            using (var dialogs = new Dialogs(f =>
            {
                if (f is rbRestoreControl)
                    inWindow((rbRestoreControl)f);
                f.Close();
            }, w))
            {
                Click(w, "btnNext");
                if (!w.IsDisposed)
                    w.Close();
                return dialogs;
            }
        }

        private static string[] Files(string catalogConnection)
        {
            using (Database db = Database.Open(catalogConnection))
                return db.Fill("SELECT Filename FROM Catalog ORDER BY ID").Rows.Cast<System.Data.DataRow>().Select(r => (string)r[0]).ToArray();
        }

        [Fact]
        public void AccessRecoveryFromTheFolderAndFromTheServerGivesTheDecryptedCatalog()
        {
            string[] listed = StorageFolder.Items().Select(i => i.Path).ToArray();
            foreach (bool fromServer in new[] { false, true })
            {
                string work = Ui.Folder("access"), root = Storage(work), temp = Path.Combine(work, "temp");
                string catalog = null;
                string[] files = null;
                Dialogs run;
                using (RBSServer server = fromServer ? new RBSServer(work, root, true) : null)
                    run = Ui.Run(() => Next(fromServer ? FromServer(server.Port, temp, false) : FromFolder(root, StorageFolder.Key, temp, false), window =>
                    {
                        catalog = window.DBPath;
                        files = Files("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + catalog);
                    }));
                Assert.Empty(run.Messages);
                Assert.Equal(Path.Combine(temp, "backup.mdb"), catalog);
                Assert.Equal(listed, files);
            }
        }

        private static void Until(string what, Func<bool> done)
        {
            for (int i = 0; i < 600 && !done(); i++)
                System.Threading.Thread.Sleep(100);
            Assert.True(done(), what);
        }

        [Fact]
        public void SqlServerRecoveryRestoresTheSetTheSettingsNameItAndTheWindowRestoresFromIt()
        {
            foreach (bool fromServer in new[] { false, true })
            {
                string work = Ui.Folder("sql"), root = Directory.CreateDirectory(Path.Combine(work, "storage")).FullName;
                // From the folder the data files go where the panel says; from the server to the SQL Server's default place.
                string data = fromServer ? Path.Combine(work, "sqlserver") : Path.Combine(work, "data");
                rbRestoreControl window = null;
                frmEncryptionKey wizard = null;
                using (RBSServer server = fromServer ? new RBSServer(work, root, true) : null)
                {
                    Storage(work, fromServer ? server.Port : 0);
                    Dialogs run = Ui.Run(() =>
                    {
                        wizard = fromServer ? FromServer(server.Port, Path.Combine(work, "temp"), true) : FromFolder(root, StorageFolder.Key, Path.Combine(work, "temp"), true);
                        if (!fromServer)
                            Enter(wizard, "txtSQLDataFilePath", data);
                        return new Dialogs(f => window = window ?? f as rbRestoreControl, wizard);
                    });
                    try
                    {
                        WindowThread.Post(() => Click(wizard, "btnNext"));
                        Until("the window opens", () => window != null || run.Messages.Count > 0);
                        Assert.Empty(run.Messages);
                        using (RegistryKey k = Registry.LocalMachine.OpenSubKey(SettingsKey))
                        {
                            Assert.Equal("1", k.GetValue("DBType"));
                            Assert.Equal("rbbackup", k.GetValue("DBName"));
                            Assert.Equal(Disaster.getInstanceName(), k.GetValue("DBServer"));
                        }
                        // The patch (the first day's catalog without its Photos set) over its base: the database is the patch;
                        // the window searches it (DBType 1) and restores from the folder or from the server the catalog names.
                        List<StorageFolder.Item> kept = StorageFolder.Items().Where(i => i.SetID == 1 && i.Stamp == StorageFolder.Day1).ToList();
                        Assert.True(File.Exists(Path.Combine(data, "rbbackup.db")));
                        Assert.Equal(kept.Select(i => i.Path).ToArray(), Files("Server=(local);Database=rbbackup"));
                        RestoreUIControl ui = Ui.Part<RestoreUIControl>(window, "RBrestoreUI");
                        List<TreeNode> found = null;
                        Ui.Run(() =>
                        {
                            Assert.Equal(1, Manager.DBType);
                            found = Ui.Search(ui, "All");
                            foreach (TreeNode n in found)
                                n.Checked = true;
                            Click(ui, "btnRestore");
                        });
                        Assert.Equal(kept.Select(i => i.Path).OrderBy(p => p), found.Select(n => ((cRestore)n.Tag).FileName).OrderBy(p => p));
                        Until("the restore ends", () => Ui.Run(() => !Ui.Part<System.Windows.Forms.Timer>(ui, "tmrRestore").Enabled));
                        foreach (StorageFolder.Item item in kept)
                            Assert.Equal(item.Content, File.ReadAllBytes(Path.Combine(work, "restored", item.Path.Substring(3).Replace('\\', '/'))));
                    }
                    finally
                    {
                        Ui.Run(() =>
                        {
                            if (window != null)
                                window.Close();
                        });
                        Until("the wizard closes", () => Ui.Run(() => wizard.IsDisposed));
                        Ui.Run(() => run.Dispose());
                    }
                    Assert.Empty(run.Messages);
                }
            }
        }

        [Fact]
        public void AWrongKeyAMissingSetOrTheServerAsShippedEndsWithTheCodesMessage()
        {
            var cases = new[]
            {
                new { Key = "not-the-key-0000", Method = 0, Sql = false, Sets = true, Server = false, Message = "Decryption: Error in decrypting catalog file, Please enter the correct Encryption Key and Method" },
                // The right key with another method than the set's (AES 256-Bit): the method chosen is the one tried.
                new { Key = StorageFolder.Key, Method = 7, Sql = false, Sets = true, Server = false, Message = "Decryption: Error in decrypting catalog file, Please enter the correct Encryption Key and Method" },
                new { Key = StorageFolder.Key, Method = 0, Sql = true, Sets = false, Server = false, Message = "Error: Unable to get latest folder" },
                // The server stand-in as shipped: the provider's server is not authorized to run a restore, and the check stays.
                new { Key = StorageFolder.Key, Method = 0, Sql = false, Sets = true, Server = true, Message = "Error: The server is not authrorized to run the Restore Agent, Please contact your provider." },
            };
            foreach (var c in cases)
            {
                string work = Ui.Folder("fails"), root = Storage(work);
                if (!c.Sets)
                    foreach (string set in Directory.GetFiles(root, "backup!mdf*", SearchOption.AllDirectories))
                        File.Delete(set);
                bool opened = false;
                Dialogs run;
                using (RBSServer server = c.Server ? new RBSServer(work, root, false) : null)
                    run = Ui.Run(() =>
                    {
                        frmEncryptionKey w = c.Server ? FromServer(server.Port, Path.Combine(work, "temp"), c.Sql) : FromFolder(root, c.Key, Path.Combine(work, "temp"), c.Sql);
                        Ui.Part<frmServer>(w, "frmMyServer").cmbMethod.SelectedIndex = c.Method;
                        return Next(w, window => opened = true);
                    });
                Assert.Equal(new[] { c.Message }, run.Messages);
                Assert.False(opened);
                using (RegistryKey k = Registry.LocalMachine.OpenSubKey(SettingsKey))
                    Assert.Equal("0", k.GetValue("DBType"));
            }
        }

        [Fact]
        public void TheBatchFormRestoresAMarkedFileFromTheServer()
        {
            string work = Ui.Folder("batch"), root = Directory.CreateDirectory(Path.Combine(work, "storage")).FullName;
            StorageFolder.Item report = StorageFolder.Items().Single(i => i.ID == 1);
            using (var server = new RBSServer(work, root, false))
            {
                Storage(work, server.Port);
                // The client's catalog as the first day's backup left it (its Preferences name the server and login), and
                // the key as the client gives it, in hex; the engine's key settings as a fresh start of the program has them.
                string catalog = Path.Combine(Directory.CreateDirectory(Path.Combine(work, "client")).FullName, "backup.mdb");
                File.WriteAllBytes(catalog, SqlSets.FirstCatalog(root));
                string key = BitConverter.ToString(System.Text.Encoding.ASCII.GetBytes(StorageFolder.Key)).Replace("-", "");
                Manager.TextKey = false;
                Manager.UserRootFolder = null;
                rbRestoreControl window = null;
                Dialogs run = Ui.Run(() => new Dialogs(f => window = window ?? f as rbRestoreControl));
                try
                {
                    string[] args = { key, "true", catalog, Path.Combine(work, "restore.ini") };
                    WindowThread.Post(() => typeof(frmEncryptionKey).Assembly.EntryPoint.Invoke(null, new object[] { args }));
                    Until("the window opens", () => window != null || run.Messages.Count > 0);
                    Assert.Equal(catalog, window.DBPath);
                    RestoreUIControl ui = Ui.Part<RestoreUIControl>(window, "RBrestoreUI");
                    // The click starts the restore's timer: until then "the restore ends" would hold already.
                    Assert.True(Ui.Run(() =>
                    {
                        foreach (TreeNode n in Ui.Search(ui, "All"))
                            n.Checked = ((cRestore)n.Tag).FileName == report.Path;
                        Click(ui, "btnRestore");
                        return Ui.Part<System.Windows.Forms.Timer>(ui, "tmrRestore").Enabled;
                    }), "the restore begins");
                    Until("the restore ends", () => Ui.Run(() => !Ui.Part<System.Windows.Forms.Timer>(ui, "tmrRestore").Enabled));
                }
                finally
                {
                    Ui.Run(() =>
                    {
                        if (window != null)
                            window.Close();
                        run.Dispose();
                    });
                }
                Assert.Empty(run.Messages);
            }
            string restored = Path.Combine(work, "restored");
            Assert.Equal(new[] { Path.Combine(restored, "Users/ann/docs/report.doc") }, Directory.GetFiles(restored, "*", SearchOption.AllDirectories));
            Assert.Equal(report.Content, File.ReadAllBytes(Path.Combine(restored, "Users/ann/docs/report.doc")));
        }
    }
}
