using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using ICSharpCode.SharpZipLib.Zip;
using Xunit;

namespace RBRestoreControl.Tests
{
    public class WizardTests
    {
        private const string Key = "0123456789abcdef0123456789abcdef"; // an AES-256 key as text: no padding

        private static readonly MethodInfo Main = typeof(frmEncryptionKey).Assembly.EntryPoint;

        // Starts the program as its command line would, on a window thread of its own (its message loop ends with its
        // window); the handler gets each window it opens.
        private static Dialogs Start(string[] args, Action<Form> handler)
        {
            Dialogs dialogs = null;
            Exception failure = null;
            var thread = new Thread(() =>
            {
                try
                {
                    dialogs = new Dialogs(handler);
                    Main.Invoke(null, new object[] { args });
                    dialogs.Dispose();
                }
                catch (Exception ex)
                {
                    failure = ex;
                }
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            thread.Join();
            if (failure != null)
                throw failure;
            return dialogs;
        }

        private static void Click(object window, string button)
        {
            Ui.Part<Button>(window, button).PerformClick();
        }

        private static bool Shown(object window, string part)
        {
            return Ui.Part<Control>(window, part).Visible;
        }

        [Fact]
        public void TheWizardWalksForwardAndBackThroughItsPanels()
        {
            string serverConfig = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServerConfig.ini");
            File.Delete(serverConfig);
            foreach (string second in new[] { "grpInput", "grpRestore" })
            {
                // The program folder's server settings make it the web restore; without them it is the disk restore.
                if (second == "grpRestore")
                    File.WriteAllText(serverConfig, "[Server]\nTimeout=30\nUsePassive=True\n");
                var walked = new System.Collections.Generic.List<string>();
                try
                {
                    Start(new string[0], w =>
                    {
                        walked.Add(w.GetType().Name);
                        Assert.True(Shown(w, "grpWebInput"));
                        Assert.False(Ui.Part<Button>(w, "btnNext").Enabled);
                        Ui.Part<RadioButton>(w, "rdManualBtn").Checked = true;
                        Click(w, "btnNext");
                        Assert.False(Shown(w, "grpWebInput"));
                        Assert.True(Shown(w, second));
                        Assert.True(Shown(w, "btnBack"));
                        Click(w, "btnBack");
                        Assert.True(Shown(w, "grpWebInput"));
                        Assert.False(Shown(w, second));
                        walked.Add("back");
                        w.Close();
                    });
                }
                finally
                {
                    File.Delete(serverConfig);
                }
                Assert.Equal(new[] { "frmEncryptionKey", "back" }, walked);
            }
        }

        [Fact]
        public void EachCommandLineFormOpensTheWindowItNames()
        {
            string catalog = Path.Combine(Ui.Folder("batch"), "backup.mdb");
            DataStandIn.Catalog.CreateFile(catalog);
            // (The disaster-recovery form reads its mode from the process's own command line: the README's run shows it.)
            var forms = new[]
            {
                new { Args = new string[0], Window = "frmEncryptionKey|" },
                new { Args = new[] { "KEY1" }, Window = "frmEncryptionKey|KEY1" },
                new { Args = new[] { "KEY1", "true", catalog, "restore.ini" }, Window = "rbRestoreControl|" },
            };
            foreach (var form in forms)
            {
                string opened = null;
                Start(form.Args, w =>
                {
                    if (opened == null)
                        opened = w.GetType().Name + "|" + (w is frmEncryptionKey ? Ui.Part<TextBox>(w, "txtEncryptionKey").Text : "");
                    w.Close();
                });
                Assert.Equal(form.Window, opened);
            }
            Assert.Contains("Missing Input Parameters", Start(new[] { "KEY1", "true" }, w => w.Close()).Messages.Single());
        }

        [Fact]
        public void NextOnAMissingRootFolderOrAnEmptyKeyShowsTheMessageAndStays()
        {
            var cases = new[]
            {
                new { Root = Path.Combine(Ui.Work, "no-such-folder"), Key = Key, Message = "User Root Folder: Please enter a valid User Root Folder" },
                new { Root = Ui.Folder("root"), Key = "", Message = "Encryption Key: Please enter a valid Encryption Key" },
            };
            foreach (var c in cases)
            {
                Ui.Run(() =>
                {
                    frmEncryptionKey w = Ui.DiskPanel(c.Root, c.Key);
                    using (var dialogs = new Dialogs(null, w))
                    {
                        Click(w, "btnNext");
                        Assert.Equal(new[] { c.Message }, dialogs.Messages);
                    }
                    Assert.True(Shown(w, "grpInput"));
                    Assert.False(Shown(w, "grpProgress"));
                    w.Close();
                });
            }
        }

        // A storage folder as the client leaves it: one backup folder holding the catalog, zipped with the key as its
        // password and encrypted with AES-256 (method 7).
        private static string StorageFolder()
        {
            string root = Ui.Folder("root");
            string set = Path.Combine(root, "000001");
            Directory.CreateDirectory(set);
            string plain = Path.Combine(Ui.Folder("plain"), "backup.mdb");
            DataStandIn.Catalog.CreateFile(plain);
            var zipped = new MemoryStream();
            using (var zip = new ZipOutputStream(zipped) { Password = Key })
            {
                zip.PutNextEntry(new ZipEntry("backup.mdb"));
                byte[] data = File.ReadAllBytes(plain);
                zip.Write(data, 0, data.Length);
            }
            using (Aes aes = Aes.Create())
            {
                aes.Mode = CipherMode.ECB;
                aes.Padding = PaddingMode.PKCS7;
                aes.Key = Encoding.ASCII.GetBytes(Key);
                byte[] plainZip = zipped.ToArray();
                File.WriteAllBytes(Path.Combine(set, "backup!mdb.000001"), aes.CreateEncryptor().TransformFinalBlock(plainZip, 0, plainZip.Length));
            }
            return root;
        }

        [Fact]
        public void TheAdvancedMethodIsTheOneTheDiskRestoreUses()
        {
            string root = StorageFolder();
            foreach (int method in new[] { 5, 7 })
            {
                string temp = Ui.Folder("temp");
                string catalogShown = null;
                Dialogs run = Ui.Run(() =>
                {
                    frmEncryptionKey w = Ui.DiskPanel(root, Key);
                    using (var dialogs = new Dialogs(f =>
                    {
                        if (f is frmServer)
                        {
                            Ui.Part<ComboBox>(f, "cmbMethod").SelectedIndex = method;
                            Ui.Part<TextBox>(f, "txtTempLocation").Text = temp;
                            Click(f, "btnOK");
                        }
                        else if (f is rbRestoreControl)
                        {
                            catalogShown = ((rbRestoreControl)f)._DBPath;
                            Assert.True(File.Exists(catalogShown));
                            f.Close();
                        }
                    }, w))
                    try
                    {
                        Click(w, "btnLocalAdvanced");
                        Click(w, "btnNext");
                        return dialogs;
                    }
                    finally
                    {
                        if (!w.IsDisposed)
                            w.Close();
                    }
                });
                if (method == 7)
                {
                    Assert.Equal(Path.Combine(temp, "backup.mdb"), catalogShown);
                    Assert.Empty(run.Messages);
                }
                else
                {
                    Assert.Null(catalogShown);
                    Assert.Equal(new[] { "Decryption: Error in decrypting catalog file, Please enter the correct Encryption Key and Method" }, run.Messages);
                }
            }
        }

        [Fact]
        public void ARecoveryFileFillsTheKeyMethodUserServerAndPort()
        {
            // recovery.dat: the key-file settings, encrypted as the code reads it without its helper (the older DES,
            // keyed with the placeholder the code holds).
            string folder = Ui.Folder("keyfile");
            byte[] settings = Encoding.ASCII.GetBytes("ServerURL=127.0.0.1\rFTPPort=2121\rAuth=Group1\rUsername=ann\rPassword=pw1\rEncryptpw=00112233AABBCCDD\rEncryptMethod=3");
            using (DES des = DES.Create())
            {
                des.Mode = CipherMode.ECB;
                des.Padding = PaddingMode.PKCS7;
                des.Key = Encoding.ASCII.GetBytes("KEY_FILE_PASSWORD_PLACEHOLDER".Substring(0, 8));
                File.WriteAllBytes(Path.Combine(folder, "recovery.dat"), des.CreateEncryptor().TransformFinalBlock(settings, 0, settings.Length));
            }
            Ui.Run(() =>
            {
                var w = new frmEncryptionKey(1);
                w.Show();
                using (var dialogs = new Dialogs(null, w))
                {
                    Assert.True((bool)Ui.Call(w, "ReadKeyFile", folder));
                    Assert.Empty(dialogs.Messages);
                }
                Assert.Equal("00112233AABBCCDD", Ui.Part<TextBox>(w, "txtKey").Text);
                Assert.True(Ui.Part<RadioButton>(w, "rbHexFormat").Checked);
                Assert.Equal(3, Ui.Part<frmServer>(w, "frmMyServer").cmbMethod.SelectedIndex);
                Assert.Equal("ann", Ui.Part<TextBox>(w, "txtFTPUser").Text);
                Assert.Equal("pw1", Ui.Part<TextBox>(w, "txtFTPPassword").Text);
                Assert.Equal("Group1", Ui.Part<TextBox>(w, "txtFTPAccountGroup").Text);
                Assert.Equal("127.0.0.1", Ui.Part<TextBox>(w, "txtFTPURL").Text);
                Assert.Equal("2121", Ui.Part<TextBox>(w, "txtFTPPort").Text);
                w.Close();
            });
        }
    }
}
