using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Tests.Shared;

namespace RBRestoreControl.Tests
{
    // The tests' work folder and settings (a registry folder of their own); their windows live on the one window thread.
    static class Ui
    {
        public static readonly string Work = Path.Combine(Path.GetTempPath(), "rbrc-" + Guid.NewGuid().ToString("N"));

        static Ui()
        {
            Directory.CreateDirectory(Work);
            ClientSettings.Write(Work);
        }

        public static T Run<T>(Func<T> work) { return WindowThread.Run(work); }
        public static void Run(Action work) { WindowThread.Run(work); }

        public static string Folder(string name)
        {
            string path = Path.Combine(Work, name + "-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Directory.CreateDirectory(path);
            return path;
        }

        // A private field of the program's windows (their controls), as the user reaches them.
        public static T Part<T>(object window, string name)
        {
            return (T)window.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).GetValue(window);
        }

        public static object Call(object window, string method, params object[] args)
        {
            return window.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).Invoke(window, args);
        }

        // The disk restore's second panel, reached as the user reaches it, with a root folder and a key typed in.
        public static frmEncryptionKey DiskPanel(string root, string key)
        {
            var w = new frmEncryptionKey(0);
            w.Show();
            Part<RadioButton>(w, "rdManualBtn").Checked = true;
            Part<Button>(w, "btnNext").PerformClick();
            Part<TextBox>(w, "txtRoot").Text = root;
            Part<RadioButton>(w, "rbAscii").Checked = true;
            Part<TextBox>(w, "txtEncryptionKey").Text = key;
            return w;
        }

        // A search in "Select Files to Restore" (the backup set chosen, the rest as it stands): the files it lists.
        public static List<TreeNode> Search(Restore.UIControls.RestoreUIControl ui, string set)
        {
            Part<ComboBox>(ui, "cmbBackupset").Text = set;
            Part<Button>(ui, "btnSearch").PerformClick();
            var files = new List<TreeNode>();
            var nodes = new Stack<TreeNode>(Part<TreeView>(ui, "tvwSelection").Nodes.Cast<TreeNode>());
            while (nodes.Count > 0)
            {
                TreeNode n = nodes.Pop();
                if (n.Nodes.Count == 0)
                    files.Add(n);
                foreach (TreeNode c in n.Nodes)
                    nodes.Push(c);
            }
            return files;
        }
    }

    // Answers the windows that open while a step runs on the window thread (a timer there ticks inside their
    // modal loops): message boxes are noted ("caption: text") and closed, or answered; any other window goes to the handler once.
    sealed class Dialogs : IDisposable
    {
        public readonly List<string> Messages = new List<string>();
        public readonly List<Form> Opened = new List<Form>();
        /// <summary>The button to press on a message box ("caption: text"); the box is closed when it names none.</summary>
        public Func<string, string> Answer;
        private readonly System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 100 };
        private readonly Action<Form> handler;

        public Dialogs(Action<Form> handler = null, params Form[] known)
        {
            this.handler = handler;
            Opened.AddRange(known);
            Opened.AddRange(Application.OpenForms.Cast<Form>());
            timer.Tick += Tick;
            timer.Start();
        }

        private void Tick(object sender, EventArgs e)
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().ToArray())
            {
                if (!f.Visible || Opened.Contains(f))
                    continue;
                if (f.GetType().Name == "MessageBoxForm")
                {
                    string message = f.Text + ": " + f.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(f);
                    Messages.Add(message);
                    Button press = Answer == null ? null : f.Controls.OfType<Button>().FirstOrDefault(b => b.Text == Answer(message));
                    if (press != null)
                        press.PerformClick();
                    else
                        f.Close();
                }
                else
                {
                    Opened.Add(f);
                    if (handler != null)
                        handler(f);
                }
            }
        }

        public void Dispose()
        {
            timer.Stop();
            timer.Dispose();
        }
    }
}
