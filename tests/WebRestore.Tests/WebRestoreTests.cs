using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Windows.Forms;
using DiskRestoreStorage;
using GlacialComponents.Controls;
using RBRestoreControl;
using RBRestoreControl.Tests;
using Restore.UIControls;
using Tests.Shared;
using Xunit;

namespace WebRestore.Tests
{
    // The backup server stand-in (stubs/RBSServer), started as the README starts it, serving an account made as the
    // example makes it (examples/WebRestoreAccount); the restore window's server list names first a port nothing serves.
    public sealed class Server : IDisposable
    {
        public readonly string Root = Ui.Folder("storage");
        public readonly int Port;
        public readonly List<StorageFolder.Item> Items;
        private readonly Process process;

        public Server()
        {
            string settings = Path.Combine(Ui.Folder("server"), "rbs_server.ini");
            File.WriteAllText(settings, WebAccount.Settings(0, Root));
            var info = new ProcessStartInfo("/usr/bin/python3", "\"" + Script() + "\" --config \"" + settings + "\"");
            info.UseShellExecute = false;
            info.RedirectStandardOutput = true;
            process = Process.Start(info);
            string listening = process.StandardOutput.ReadLine();
            Port = int.Parse(listening.Substring(listening.LastIndexOf(':') + 1));
            Items = WebAccount.Make(Root, "127.0.0.1:" + DownPort() + ";127.0.0.1:" + Port, Port);
        }

        private static string Script()
        {
            for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); dir != null; dir = dir.Parent)
            {
                string script = Path.Combine(dir.FullName, "stubs", "RBSServer", "rbs_server.py");
                if (File.Exists(script))
                    return script;
            }
            throw new FileNotFoundException("stubs/RBSServer/rbs_server.py");
        }

        private static int DownPort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public void Dispose()
        {
            if (!process.HasExited)
                process.Kill();
            process.Dispose();
        }
    }

    // The restore program's web restore, from the wizard on, against the server stand-in.
    public class WebRestoreTests : IClassFixture<Server>
    {
        private readonly Server server;

        public WebRestoreTests(Server server) { this.server = server; }

        private static void Click(object window, string button)
        {
            Ui.Part<Button>(window, button).PerformClick();
        }

        // The wizard's web restore panel, filled in as the user does, the server and temp folder given in its Advanced dialog.
        private frmEncryptionKey WebPanel(string user, string password, string temp)
        {
            var w = new frmEncryptionKey(1);
            w.Show();
            Ui.Part<RadioButton>(w, "rdManualBtn").Checked = true;
            Click(w, "btnNext");
            Ui.Part<TextBox>(w, "txtFTPUser").Text = user;
            Ui.Part<TextBox>(w, "txtFTPPassword").Text = password;
            Ui.Part<TextBox>(w, "txtFTPAccountGroup").Text = WebAccount.Group;
            Ui.Part<TextBox>(w, "txtKey").Text = StorageFolder.Key;
            Ui.Part<CheckBox>(w, "chkAscii").Checked = true;
            using (new Dialogs(f =>
            {
                Ui.Part<TextBox>(f, "txtServerAddress").Text = "127.0.0.1";
                Ui.Part<TextBox>(f, "txtServerPort").Text = server.Port.ToString();
                Ui.Part<TextBox>(f, "txtTempLocation").Text = temp;
                Click(f, "btnOK");
            }, w))
                Click(w, "btnAdvanced");
            return w;
        }

        [Fact]
        public void TheWebRestoreGivesBackTheMarkedFilesTheSecondServerServingWhenTheFirstIsDown()
        {
            string work = Ui.Folder("restore");
            string restored = Path.Combine(work, "restored");
            StorageFolder.WriteSettings(work, restored);
            rbRestoreControl window = null;
            frmEncryptionKey wizard = null;
            Dialogs dialogs = Ui.Run(() =>
            {
                wizard = WebPanel(WebAccount.User, WebAccount.Password, Path.Combine(work, "temp"));
                var d = new Dialogs(f => window = window ?? f as rbRestoreControl, wizard);
                d.Answer = m => m.Contains("connect to the next configured server") ? "Yes" : null;
                return d;
            });
            try
            {
                WindowThread.Post(() => Click(wizard, "btnNext"));
                WindowThread.WaitFor(() => window);
                RestoreUIControl ui = Ui.Part<RestoreUIControl>(window, "RBrestoreUI");
                Ui.Run(() =>
                {
                    Ui.Part<ComboBox>(ui, "cmbBackupset").Text = "All";
                    Click(ui, "btnSearch");
                    var nodes = new Stack<TreeNode>(Ui.Part<TreeView>(ui, "tvwSelection").Nodes.Cast<TreeNode>());
                    while (nodes.Count > 0)
                    {
                        TreeNode n = nodes.Pop();
                        n.Checked = n.Nodes.Count == 0;
                        foreach (TreeNode c in n.Nodes)
                            nodes.Push(c);
                    }
                    Click(ui, "btnRestore");
                });
                WindowThread.WaitFor(() => Ui.Part<System.Windows.Forms.Timer>(ui, "tmrRestore").Enabled ? null : ui);

                foreach (StorageFolder.Item item in server.Items.Where(i => i.ID != 2))
                    Assert.Equal(item.Content, File.ReadAllBytes(Path.Combine(restored, item.Path.Substring(3).Replace('\\', '/'))));
                Assert.Empty(Ui.Run(() => Ui.Part<GlacialList>(ui, "EProgressGLList").Items.Cast<GLItem>().Select(g => g.Text + ": " + g.SubItems[4].Text).ToArray()));
            }
            finally
            {
                Ui.Run(() =>
                {
                    if (window != null)
                        window.Close();
                });
                WindowThread.WaitFor(() => wizard.IsDisposed ? wizard : null);
                Ui.Run(() => dialogs.Dispose());
            }
            string refused = dialogs.Messages.Single();
            Assert.StartsWith("Connection Failed: Failed to establish connection to the server, Error: ", refused);
            Assert.Contains("connect to the next configured server", refused);
        }

        [Fact]
        public void AWrongPasswordOrAnAccountNotAuthorizedEndsAtTheCodesMessage()
        {
            var cases = new[]
            {
                new { User = WebAccount.User, Password = "wrong", Messages = new[] {
                    "Connection Failed: Please Check the Login, Password and Account Group. Response: 530 Login, password or account group incorrect.",
                    "No Connection: Connection to Server could not be Established, Please check the Server Address and Port by clicking on the Advanced button." } },
                new { User = WebAccount.NotAuthorized, Password = WebAccount.Password, Messages = new[] {
                    "Not Authorized: The server is not authrorized to run the Restore Agent, Please contact your provider." } },
            };
            foreach (var c in cases)
            {
                string work = Ui.Folder("refused");
                Dialogs dialogs = Ui.Run(() =>
                {
                    frmEncryptionKey w = WebPanel(c.User, c.Password, Path.Combine(work, "temp"));
                    using (var d = new Dialogs(f => f.Close(), w))
                    {
                        Click(w, "btnNext");
                        w.Close();
                        return d;
                    }
                });
                Assert.Equal(c.Messages, dialogs.Messages);
                Assert.DoesNotContain(dialogs.Opened, f => f is rbRestoreControl);
            }
        }
    }
}
