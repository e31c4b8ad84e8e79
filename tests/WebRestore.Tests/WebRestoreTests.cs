using System;
using System.Collections.Generic;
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
    // The backup server stand-in (stubs/RBSServer) serving an account made as the example makes it
    // (examples/WebRestoreAccount): once as the README starts it, once with the account authorized by the test's own
    // call; the restore window's server list names first a port nothing serves, then the authorized server.
    public sealed class Server : IDisposable
    {
        public readonly string Root = Ui.Folder("storage");
        public readonly RBSServer Authorized, AsShipped;
        public readonly List<StorageFolder.Item> Items;

        public Server()
        {
            Authorized = new RBSServer(Ui.Folder("server"), Root, true);
            AsShipped = new RBSServer(Ui.Folder("server"), Root, false);
            Items = WebAccount.Make(Root, "127.0.0.1:" + DownPort() + ";127.0.0.1:" + Authorized.Port, Authorized.Port);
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
            Authorized.Dispose();
            AsShipped.Dispose();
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
        private frmEncryptionKey WebPanel(string password, string temp, RBSServer rbs)
        {
            var w = new frmEncryptionKey(1);
            w.Show();
            Ui.Part<RadioButton>(w, "rdManualBtn").Checked = true;
            Click(w, "btnNext");
            Ui.Part<TextBox>(w, "txtFTPUser").Text = WebAccount.User;
            Ui.Part<TextBox>(w, "txtFTPPassword").Text = password;
            Ui.Part<TextBox>(w, "txtFTPAccountGroup").Text = WebAccount.Group;
            Ui.Part<TextBox>(w, "txtKey").Text = StorageFolder.Key;
            Ui.Part<CheckBox>(w, "chkAscii").Checked = true;
            using (new Dialogs(f =>
            {
                Ui.Part<TextBox>(f, "txtServerAddress").Text = "127.0.0.1";
                Ui.Part<TextBox>(f, "txtServerPort").Text = rbs.Port.ToString();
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
                wizard = WebPanel(WebAccount.Password, Path.Combine(work, "temp"), server.Authorized);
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
        public void AWrongPasswordOrTheServerAsShippedEndsAtTheCodesMessage()
        {
            var cases = new[]
            {
                new { Server = server.Authorized, Password = "wrong", Messages = new[] {
                    "Connection Failed: Please Check the Login, Password and Account Group. Response: 530 Login, password or account group incorrect.",
                    "No Connection: Connection to Server could not be Established, Please check the Server Address and Port by clicking on the Advanced button." } },
                // The stand-in as shipped: the provider's server is not authorized to run a restore, and the check stays.
                new { Server = server.AsShipped, Password = WebAccount.Password, Messages = new[] {
                    "Not Authorized: The server is not authrorized to run the Restore Agent, Please contact your provider." } },
            };
            foreach (var c in cases)
            {
                string work = Ui.Folder("refused");
                Dialogs dialogs = Ui.Run(() =>
                {
                    frmEncryptionKey w = WebPanel(c.Password, Path.Combine(work, "temp"), c.Server);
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
