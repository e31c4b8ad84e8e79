using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Restore.UIControls;
using Xunit;
using Ui = Tests.Shared.WindowThread;

namespace RestoreUIControls.Tests
{
    public class RestoreUIControlTests : IClassFixture<Catalog>
    {
        private readonly Catalog catalog;

        public RestoreUIControlTests(Catalog catalog) { this.catalog = catalog; }

        private HostForm OpenHost()
        {
            return Ui.Run(() =>
            {
                var host = new HostForm(catalog);
                host.Show();
                Application.DoEvents();
                return host;
            });
        }

        // Fills the search as the user does and presses Search; returns when the Loading dialog has closed.
        private static void Search(HostForm host, string mask, string set, int dateChoice, DateTime from, DateTime to)
        {
            Ui.Run(() =>
            {
                host.Part<TextBox>("txtSearchString").Text = mask;
                host.Part<ComboBox>("cmbBackupset").Text = set;
                host.Part<ComboBox>("cmbDate").SelectedIndex = dateChoice;
                host.Part<DateTimePicker>("dtpFrom").Value = from;
                host.Part<DateTimePicker>("dtpTo").Value = to;
                host.Part<Button>("btnSearch").PerformClick();
            });
        }

        private static List<string> Files(HostForm host)
        {
            return Ui.Run(() =>
            {
                var files = new List<string>();
                Walk(host.Part<TreeView>("tvwSelection").Nodes, files);
                files.Sort();
                return files;
            });
        }

        private static void Walk(TreeNodeCollection nodes, List<string> files)
        {
            foreach (TreeNode n in nodes)
            {
                if (n.Nodes.Count == 0) files.Add(n.FullPath);
                Walk(n.Nodes, files);
            }
        }

        private static TreeNode Node(HostForm host, string fullPath)
        {
            var all = new List<TreeNode>();
            Action<TreeNodeCollection> walk = null;
            walk = nodes => { foreach (TreeNode n in nodes) { all.Add(n); walk(n.Nodes); } };
            walk(host.Part<TreeView>("tvwSelection").Nodes);
            return all.First(n => n.FullPath == fullPath);
        }

        [Fact]
        public void Search_by_mask_set_and_dates_fills_the_tree_with_the_matching_files()
        {
            HostForm host = OpenHost();
            try
            {
                Search(host, ".doc", "Documents", 4, Catalog.Day1, Catalog.Day1);

                Assert.Equal(".doc", host.LastSearch.SearchString);
                Assert.Equal("Documents", host.LastSearch.BackupSet);
                Assert.False(host.LastSearch.AllDate);
                Assert.Equal(Catalog.Day1.Date, host.LastSearch.DateFrom);
                Assert.Equal(Catalog.Day1.Date, host.LastSearch.DateTo);
                Assert.Equal(new[] { @"C:\Users\ann\docs\letter.doc", @"C:\Users\ann\docs\report.doc" }, Files(host));
                Assert.True(Ui.Run(() => host.Part<Button>("btnSearch").Enabled));
            }
            finally { Ui.Run(() => host.Close()); }
        }

        [Fact]
        public void Marking_a_folder_marks_its_files_raises_Checked_for_each_and_counts_them()
        {
            HostForm host = OpenHost();
            try
            {
                Search(host, "", "All", 0, Catalog.Day1, Catalog.Day2);
                Assert.Equal(6, Files(host).Count);

                Ui.Run(() => Node(host, @"C:\Users\ann\docs").Checked = true);

                Assert.Equal(new long[] { 1, 2, 3, 4 }, host.Marked.OrderBy(i => i));
                Assert.True(Ui.Run(() => Node(host, @"C:\Users\ann\docs\old\memo.doc").Checked));
                Assert.False(Ui.Run(() => Node(host, @"C:\Users\ann\pics\beach.jpg").Checked));
                Assert.Equal("4", Ui.Run(() => host.Part<Label>("lblFilesSelected").Text));
                Assert.Equal(Manager.FileSize(7500), Ui.Run(() => host.Part<Label>("lblBytesSelected").Text));

                Ui.Run(() => Node(host, @"C:\Users\ann\docs").Checked = false);

                Assert.Equal(new long[] { 1, 2, 3, 4 }, host.Unmarked.OrderBy(i => i));
                Assert.Equal("0", Ui.Run(() => host.Part<Label>("lblFilesSelected").Text));
            }
            finally { Ui.Run(() => host.Close()); }
        }

        [Fact]
        public void Marking_a_file_without_a_plugin_name_adds_it_to_the_selection()
        {
            HostForm host = OpenHost();
            try
            {
                const string name = @"C:\Users\ann\misc\todo.txt";
                var entry = new cRestore(7, name, "txt", "set1", 1, Catalog.Day1, "", name, 0, "f7.rbz", 1, null, "todo.txt", 100, 100, 0, "", false, "");
                Ui.Run(() => host.UI.DelegateAddItem("C:\\", name, entry));

                Ui.Run(() => Node(host, name).Checked = true);

                Assert.Equal(new long[] { 7 }, host.Marked);
                Assert.Equal("1", Ui.Run(() => host.Part<Label>("lblFilesSelected").Text));
            }
            finally { Ui.Run(() => host.Close()); }
        }

        [Fact]
        public void A_redirect_folder_chosen_at_Restore_is_kept_in_the_settings()
        {
            string folder = System.IO.Directory.CreateDirectory(System.IO.Path.Combine(catalog.Folder, "redirect")).FullName;
            HostForm host = OpenHost();
            try
            {
                Search(host, "beach", "All", 0, Catalog.Day1, Catalog.Day2);
                Ui.Run(() => Node(host, @"C:\Users\ann\pics\beach.jpg").Checked = true);
                Ui.Run(() => host.Part<FolderBrowserDialog>("fldrRestore").SelectedPath = folder);

                // Restore; "Yes" to redirect, OK on the folder; the restore that starts then is stopped.
                IAsyncResult click = Ui.Post(() => { host.Part<Button>("btnRestore").PerformClick(); host.Part<Timer>("tmrRestore").Enabled = false; });
                Form box = Ui.WaitFor(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.GetType().Name == "MessageBoxForm"));
                Ui.Run(() => box.Controls.OfType<Button>().First(b => b.Text == "Yes").PerformClick());
                Form browse = Ui.WaitFor(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f != box && f.Modal));
                Ui.Run(() => ((Button)browse.AcceptButton).PerformClick());
                Assert.True(click.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(20)));

                Assert.Equal(folder, Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings").GetValue("RestoreFolder"));
            }
            finally
            {
                Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings", true).SetValue("RestoreFolder", "");
                Ui.Run(() => host.Close());
            }
        }

        // Presses Restore and answers each question with the next of the answers, else No or Cancel; a folder
        // dialog is cancelled. Returns the questions' titles once Restore has returned.
        private static List<string> Restore(HostForm host, params string[] answers)
        {
            var titles = new List<string>();
            IAsyncResult click = Ui.Post(() => { host.Part<Button>("btnRestore").PerformClick(); host.Part<Timer>("tmrRestore").Enabled = false; });
            while (!click.AsyncWaitHandle.WaitOne(100))
            {
                Form shown = Ui.Run(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.Modal));
                if (shown == null)
                    continue;
                if (shown.GetType().Name == "MessageBoxForm")
                    titles.Add(Ui.Run(() => shown.Text));
                string answer = titles.Count <= answers.Length ? answers[titles.Count - 1] : "";
                Ui.Run(() =>
                {
                    var buttons = shown.Controls.OfType<Button>().ToList();
                    (buttons.FirstOrDefault(b => b.Text == answer) ?? buttons.FirstOrDefault(b => b.Text == "No") ?? (Button)shown.CancelButton).PerformClick();
                });
                Ui.WaitFor(() => shown.Visible ? null : shown);
            }
            return titles;
        }

        [Fact]
        public void Restore_asks_about_an_image_only_while_one_is_marked_and_ends_when_its_volume_folder_is_cancelled()
        {
            HostForm host = OpenHost();
            try
            {
                const string image = @"C:\Images\volume-c.vhd", doc = @"C:\Users\ann\misc\todo.txt";
                Ui.Run(() =>
                {
                    host.UI.DelegateAddItem("C:\\", image, new cRestore(8, image, "vhd", "set3", 3, Catalog.Day1, "", image, 0, "f8.rbz", 1, "Full Image Backup", "volume-c.vhd", 100, 100, 0, "", false, ""));
                    host.UI.DelegateAddItem("C:\\", doc, new cRestore(7, doc, "txt", "set1", 1, Catalog.Day1, "", doc, 0, "f7.rbz", 1, null, "todo.txt", 100, 100, 0, "", false, ""));
                    Node(host, image).Checked = true;
                    Node(host, image).Checked = false;
                    Node(host, doc).Checked = true;
                });
                Assert.Equal(new[] { "Redirect Restore" }, Restore(host, "Cancel"));

                Ui.Run(() => { Node(host, doc).Checked = false; Node(host, image).Checked = true; });
                Assert.Equal(new[] { "Full Image Backup - Restore to VHD file?", "Redirect Restore" }, Restore(host, "No", "Yes"));
            }
            finally { Ui.Run(() => host.Close()); }
        }

        [Fact]
        public void Clearing_the_search_empties_the_tree_and_the_selection()
        {
            HostForm host = OpenHost();
            try
            {
                Search(host, "report", "All", 0, Catalog.Day1, Catalog.Day2);
                Ui.Run(() => Node(host, @"C:\Users\ann\pics\report.doc").Checked = true);
                Assert.Equal(2, Files(host).Count);

                Ui.Run(() => host.Part<Button>("btnAdd").PerformClick());

                Assert.Empty(Files(host));
                Assert.Equal("", Ui.Run(() => host.Part<Label>("lblFilesSelected").Text));
                Assert.Equal(0, Ui.Run(() => host.Part<colRestore>("cRestoreList").Count));
            }
            finally { Ui.Run(() => host.Close()); }
        }

        [Fact]
        public void A_failed_host_search_closes_the_Loading_dialog()
        {
            HostForm host = OpenHost();
            try
            {
                host.FailSearch = true;
                IAsyncResult click = Ui.Post(() => host.Part<Button>("btnSearch").PerformClick());
                bool closed = click.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(20));
                if (!closed)
                    Ui.Post(() => host.Part<frmLoading>("fLoading").Hide());

                Assert.True(closed, "the Loading dialog stayed open");
                Assert.True(Ui.Run(() => host.Part<Button>("btnSearch").Enabled));
            }
            finally { Ui.Run(() => host.Close()); }
        }

        [Fact]
        public void Another_culture_takes_the_texts_from_its_language_file()
        {
            string lang = System.IO.Path.Combine(catalog.Folder, "Culture", "Deutsch");
            System.IO.Directory.CreateDirectory(lang);
            System.IO.File.WriteAllText(System.IO.Path.Combine(lang, "Deutsch.ini"), "[restore]\r\nbtnRestore=Wiederherstellen\r\nlblSearch=Dateiname:\r\n");
            Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings", true).SetValue("Culture", "Deutsch");
            HostForm host = null;
            try
            {
                host = OpenHost();
                Assert.Equal("Wiederherstellen", Ui.Run(() => host.Part<Button>("btnRestore").Text));
                Assert.Equal("Dateiname:", Ui.Run(() => host.Part<Label>("lblSearch").Text));
                Assert.Equal("Backup Set:", Ui.Run(() => host.Part<Label>("lblbackupset").Text));
            }
            finally
            {
                Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings", true).SetValue("Culture", "English US");
                if (host != null) Ui.Run(() => host.Close());
            }
        }
    }
}
