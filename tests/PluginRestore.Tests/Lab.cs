// The machine the plug-in restores run on, made once for all tests in one folder: the registry, the client's
// catalog and an Exchange 2010 organisation (examples/RBExch2010's sample site), a SQL Server stand-in folder and
// the Windows commands (stubs/System32) on PATH; and the host's part of 016's control (012's search and file
// information, done plainly), on the restore program's window thread, its dialogs answered (012's test harness).
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using DataStandIn;
using Microsoft.Win32;
using RBRestoreControl.Tests;
using Restore.UIControls;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PluginRestore.Tests
{
    /// <summary>A file as the catalog lists it and the host shows it: its tree node, and what it held.</summary>
    sealed class Item
    {
        public string FileName, File, PlugIn = "", Root, Node, PatchName = "", SQLInstance = "";
        public byte[] Content;
        public cRestore Entry;
    }

    static class Lab
    {
        public static readonly string Root = Path.Combine(Path.GetTempPath(), "plugin" + Guid.NewGuid().ToString("N"));
        public static readonly SampleSite Site;
        /// <summary>The message boxes ("caption: text") the last restore showed.</summary>
        public static List<string> Messages = new List<string>();
        private static int Files;

        static Lab()
        {
            Site = new SampleSite(Root);
            Environment.SetEnvironmentVariable(Target.SqlServerFolderVariable, Path.Combine(Root, "sqlserver"));
            using (Database.Create("Server=SQLSRV;Initial Catalog=master", true)) { }
            string system32 = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "System32"));
            Environment.SetEnvironmentVariable("PATH", system32 + Path.PathSeparator + Environment.GetEnvironmentVariable("PATH"));
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"Software\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server"))
            {
                k.SetValue("exch2010", "14.3");
                k.SetValue("64Bit", "False");
                k.SetValue("ServerName", SampleSite.Server);
                k.SetValue("Username", Hidden(SampleSite.User));
                k.SetValue("Password", Hidden(SampleSite.Password));
            }
            // 012's test harness: its settings for the restore window go into the same registry.
            System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(Ui).TypeHandle);
        }

        /// <summary>The client's settings keep the Exchange account as the control reads it: DES (ECB, the key padded
        /// with 0xDB) in hex.</summary>
        private static string Hidden(string text)
        {
            using (DES des = DES.Create())
            {
                des.Mode = CipherMode.ECB;
                des.Key = Enumerable.Repeat((byte)0xDB, 8).ToArray();
                byte[] plain = Encoding.GetEncoding(28591).GetBytes(text);
                return BitConverter.ToString(des.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).Replace("-", "");
            }
        }

        public static string Folder(string name)
        {
            return Directory.CreateDirectory(Path.Combine(Root, name + ++Files)).FullName;
        }

        /// <summary>A path of this machine as the client wrote it on Windows ("C:\tmp\...").</summary>
        public static string Windows(string path)
        {
            return "C:" + path.Replace('/', '\\');
        }

        public static void WaitFor(Func<bool> done, int seconds = 120)
        {
            for (int i = 0; i < seconds * 10 && !done(); i++)
                Thread.Sleep(100);
            Assert.True(done(), "not done after " + seconds + " s");
        }

        /// <summary>A backup of John Smith's whole mailbox as 005 makes it; then his mail folders are emptied.</summary>
        public static string MailboxBackup()
        {
            Site.NewStore();
            RBExch2010.session s = Site.Connect();
            s.StartBackup(SampleSite.MailboxName, @"Exchange Server\MailBoxes\" + SampleSite.MailboxName);
            WaitFor(() => !s.isBackupRunning());
            Assert.True(s.isBackupSuccess(), s.sessionerror());
            string file = new DirectoryInfo(Site.BackupFolder(SampleSite.MailboxName)).GetFiles().OrderBy(f => f.LastWriteTimeUtc).Last().FullName;
            foreach (string folder in Directory.GetDirectories(Site.MailboxFolder))
                Directory.Delete(folder, true);
            return file;
        }

        public static Item Exchange(string mailbox, string backupFile)
        {
            string node = @"Exchange Server\MailBoxes\" + mailbox;
            return new Item { FileName = node + @"\" + Path.GetFileName(backupFile), File = node, PlugIn = "Exchange Server", Root = "Exchange Server", Node = node, Content = System.IO.File.ReadAllBytes(backupFile) };
        }

        /// <summary>Restores the items from a storage folder made in work: the host's window opens, a search lists
        /// them, all are marked (with the permission files when asked), and the restore runs to its end.</summary>
        public static RestoreUIControl Restore(string work, string restoreFolder, List<Item> items, Dictionary<string, string> answers, bool permissions = false)
        {
            string storage = Path.Combine(work, "storage");
            for (int i = 0; i < items.Count; i++)
            {
                Item item = items[i];
                string name = Manager.FileNameOnly(item.FileName);
                Directory.CreateDirectory(Path.Combine(storage, "set1"));
                using (var zip = new ZipArchive(System.IO.File.Create(Path.Combine(storage, "set1", "f" + i + ".rbz")), ZipArchiveMode.Create))
                using (Stream entry = zip.CreateEntry(name).Open())
                    entry.Write(item.Content, 0, item.Content.Length);
                item.Entry = new cRestore(i + 1, item.FileName, name.Substring(name.LastIndexOf('.') + 1), "set1", 1, new DateTime(2021, 3, 1, 10, 0, 0), "", item.FileName,
                    1, "f" + i + ".rbz", 1, item.PlugIn, item.File ?? name, item.Content.Length, item.Content.Length, 0, "", false, "");
                item.Entry.PatchName = item.PatchName;
                item.Entry.SQLInstance = item.SQLInstance;
                item.Entry.HasFullInformation = 1;
            }
            if (restoreFolder != "")
                Directory.CreateDirectory(restoreFolder);
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings"))
                k.SetValue("RestoreFolder", restoreFolder);
            Manager.EncryptionKey = "plugin-key";
            Manager.TextKey = true;
            Manager.strVMBackupPath = null;

            RestoreUIControl ui = Ui.Run(() =>
            {
                var host = new Form { ClientSize = new System.Drawing.Size(862, 478) };
                var control = new RestoreUIControl { Dock = DockStyle.Fill };
                host.Controls.Add(control);
                control.AddBackupset("All");
                control.RestoreStarted += (s, e) => control.RootParameters(storage, Path.Combine(work, "ref"), Path.Combine(work, "patchref"));
                control.SearchStarted += (s, e) =>
                {
                    foreach (Item item in items)
                        control.DelegateAddItem(item.Root, item.Node, item.Entry);
                    control.SearchFinishedDelegate();
                };
                host.Show();
                return control;
            });
            Dialogs dialogs = Ui.Run(() => new Dialogs { Answer = m => answers.Where(a => m.StartsWith(a.Key + ": ")).Select(a => a.Value).FirstOrDefault() });
            try
            {
                Ui.Run(() =>
                {
                    Ui.Part<CheckBox>(ui, "chkRestorePermissionFile").Checked = permissions;
                    foreach (TreeNode file in Ui.Search(ui, "All"))
                        file.Checked = true;
                    Ui.Part<Button>(ui, "btnRestore").PerformClick();
                });
                // The end: the timer stopped, and the System State restore's notice (shown after that) answered.
                WaitFor(() => Ui.Run(() => !Ui.Part<System.Windows.Forms.Timer>(ui, "tmrRestore").Enabled && !Manager.bSysStateRestoreCompleted), 180);
            }
            finally
            {
                Ui.Run(() => dialogs.Dispose());
            }
            Messages = dialogs.Messages;
            return ui;
        }

        /// <summary>The client's temp folder in its catalog's Preferences.</summary>
        public static void TempPath(string folder)
        {
            using (Database db = Database.Open("Data Source=" + Site.CatalogPath))
                db.Execute("UPDATE Preferences SET TempPath = ?", folder);
        }

        public static string Status(RestoreUIControl ui)
        {
            return Ui.Run(() => Ui.Part<ToolStripStatusLabel>(ui, "lblStatus").Text);
        }

        public static void Close(RestoreUIControl ui)
        {
            Ui.Run(() => ui.FindForm().Close());
        }
    }
}
