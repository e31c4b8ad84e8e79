using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Restore.UIControls;
using Tests.Shared;
using Xunit;
using Ui = Tests.Shared.WindowThread;

namespace JalriLin.Tests
{
    public class JalriLinTests : IClassFixture<Catalog>
    {
        private readonly Catalog catalog;

        public JalriLinTests(Catalog catalog)
        {
            this.catalog = catalog;
            catalog.Settings("English US");
            catalog.Mark();
        }

        // Opens the dialog as a calling program does, lets the user search for the mask, then closes it.
        private static void Searched(string mask, Action<jalriLin> then)
        {
            jalriLin dialog = Ui.Run(() =>
            {
                var opened = new jalriLin();
                opened.Show();
                Application.DoEvents();
                return opened;
            });
            try
            {
                Dialog.Search(dialog, mask);
                then(dialog);
            }
            finally { Ui.Run(() => dialog.Close()); }
        }

        private static void Tick(jalriLin dialog, string file, bool on)
        {
            Ui.Run(() => Dialog.File(dialog, file).Checked = on);
        }

        private static string[] Names(jalriLin dialog)
        {
            return Ui.Run(() => Dialog.Files(dialog)).Select(f => Path.GetFileName(f.Substring(0, f.IndexOf(" - ")).Replace('\\', '/'))).OrderBy(n => n).ToArray();
        }

        [Fact]
        public void A_search_lists_the_files_that_match()
        {
            Searched(".doc", dialog => Assert.Equal(new[] { "letter.doc", "report.doc" }, Names(dialog)));
        }

        // Each search closes the catalog connection; ticks after it (and after each other) still write.
        [Fact]
        public void Ticking_and_unticking_a_file_sets_and_clears_its_Delete_mark()
        {
            Searched("docs", dialog =>
            {
                Tick(dialog, "report.doc", true);
                Assert.Equal(new long[] { 1 }, catalog.Marked());
                Tick(dialog, "budget.xls", true);
                Assert.Equal(new long[] { 1, 3 }, catalog.Marked());
                Tick(dialog, "report.doc", false);
                Assert.Equal(new long[] { 3 }, catalog.Marked());
            });
        }

        // The SQL Server catalog (DBType 1): the same search and marks, through SqlClient.
        [Fact]
        public void With_the_SQL_Server_catalog_a_search_lists_the_files_and_a_tick_marks_one()
        {
            catalog.MakeSqlServerCatalog();
            catalog.Settings("English US", 1);
            catalog.Mark();
            Searched("docs", dialog =>
            {
                Assert.Equal(new[] { "budget.xls", "letter.doc", "report.doc" }, Names(dialog));
                Tick(dialog, "letter.doc", true);
                Assert.Equal(new long[] { 2 }, catalog.Marked());
            });
        }

        // A catalog older than the [Delete] column gets it at the first tick.
        [Fact]
        public void A_tick_on_a_catalog_without_the_Delete_column_adds_it_and_marks_the_file()
        {
            catalog.DropDeleteColumn();
            try
            {
                Searched("beach", dialog =>
                {
                    Tick(dialog, "beach.jpg", true);
                    Assert.Equal(new long[] { 4 }, catalog.Marked());
                });
            }
            finally { catalog.RestoreFullCatalog(); }
        }

        // Opening with files marked asks whether to load them: the prompt's buttons read as the language file
        // names them (user32's hook); Yes brings the marked files back, ticked; No clears the marks.
        [Theory]
        [InlineData("Oui")]
        [InlineData("Non")]
        public void On_opening_the_earlier_marks_are_resumed_or_cleared(string answer)
        {
            string lang = Path.Combine(catalog.Folder, "Culture", "Francais");
            Directory.CreateDirectory(lang);
            File.WriteAllText(Path.Combine(lang, "Francais.ini"),
                "[delete]\nMsg4=Des fichiers sont marqués. Les charger ?\nMsg5=Reprendre\n[progress]\nbtnYes=Oui\nbtnNo=Non\n");
            catalog.Settings("Francais");
            catalog.Mark(2, 4);

            jalriLin dialog = null;
            IAsyncResult opening = Ui.Post(() => { dialog = new jalriLin(); dialog.Show(); });
            try
            {
                Form prompt = Ui.WaitFor(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.Text == "Reprendre"
                    && f.Controls.OfType<Button>().Any(b => b.Text == "Non")));
                Ui.Run(() =>
                {
                    Assert.Equal(new[] { "Non", "Oui" }, prompt.Controls.OfType<Button>().Select(b => b.Text).OrderBy(t => t));
                    prompt.Controls.OfType<Button>().First(b => b.Text == answer).PerformClick();
                });
                Assert.True(opening.AsyncWaitHandle.WaitOne(20000));

                if (answer == "Oui")
                {
                    Assert.Equal(new[] { "beach.jpg", "letter.doc" }, Names(dialog));
                    Assert.True(Ui.Run(() => Dialog.Leaves(Dialog.Part<TreeView>(dialog, "tvwSelection").Nodes).All(n => n.Checked)));
                    Assert.Equal(new long[] { 2, 4 }, catalog.Marked());
                }
                else
                {
                    Assert.Empty(Names(dialog));
                    Assert.Empty(catalog.Marked());
                }
            }
            finally { Ui.Run(() => dialog?.Close()); }
        }

        // What the restore asks of the dialog (its caller without a window) for a searched item before it starts: the
        // item's base and whether the base's kept patch is there. Row 11 is a patch on row 10, or a file kept beside
        // row 10 (a patch, in folder D1); both by name or by long path (LongPaths row 50, the Filename left empty).
        [Theory]
        [InlineData(false, 2L, "")]
        [InlineData(true, 2L, "")]
        [InlineData(false, 0L, "D1")]
        [InlineData(true, 0L, "D1")]
        public void The_restore_information_names_the_base_and_finds_its_kept_patch(bool longPath, long patch, string dependentFolder)
        {
            const string name = @"C:\Users\ann\music\song.mp3";
            string patches = Path.Combine(catalog.Folder, "patches");
            Directory.CreateDirectory(Path.Combine(patches, "BitBackup"));
            File.WriteAllText(Path.Combine(patches, "BitBackup", "f10.base"), "base");
            using (var db = catalog.Open())
            {
                db.Execute("UPDATE Preferences SET PatchRefPath = ?", patches);
                db.Execute("INSERT INTO LongPaths (PathID, LongPath) VALUES (50, ?)", name);
                db.Execute("INSERT INTO Patch (SetNameID, CatalogID, FileName, BasePatchName) VALUES (1, 10, ?, 'f10.base')", name);
                foreach (object[] r in new[] { new object[] { 10, 1, dependentFolder }, new object[] { 11, patch, "" } })
                    db.Execute("INSERT INTO Catalog (ID, DateStamp, SetNameID, Extension, File, Filename, LongPathID, Attributes, StoreMethod, StoreName, SubFolder, Patch, Status) " +
                        "VALUES (?, ?, 1, 'mp3', 'song.mp3', ?, ?, '', 1, ?, ?, ?, 2)",
                        r[0], new DateTime(2021, 3, (int)r[0]), longPath ? null : name, longPath ? (object)50 : null, "f" + r[0] + ".rbz", r[2], r[1]);
            }
            var item = new cRestore(11, name, "mp3", "", 1, new DateTime(2021, 3, 11), "", name, 1, "f11.rbz", 0, "", name, 1000, 800, patch, "", false, "")
                { bPathID = longPath, FullPFolder = "", DependentFolder = dependentFolder };
            jalriLin silent = Ui.Run(() => new jalriLin(true, ""));
            try
            {
                MethodInfo populate = typeof(jalriLin).GetMethod("PopulateRestore", BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { typeof(cRestore) }, null);
                cRestore info = Ui.Run(() => (cRestore)populate.Invoke(silent, new object[] { item }));
                Assert.Equal(1, info.HasFullInformation);
                Assert.Equal(10, info.bRcdID);
                Assert.Equal("f10.rbz", info.bStoreName);
                Assert.True(info.bBaseExists);
            }
            finally
            {
                Ui.Run(() => silent.Dispose());
                using (var db = catalog.Open())
                    foreach (string undo in new[] { "DELETE FROM Catalog WHERE ID >= 10", "DELETE FROM LongPaths", "DELETE FROM Patch", "UPDATE Preferences SET PatchRefPath = ''" })
                        db.Execute(undo);
            }
        }

        // The example as the README starts it: the user opens the dialog, searches, ticks what is found and closes it,
        // then a caller without a window (the silent form) reads the rows marked for delete; and the program ends.
        [Fact]
        public void The_example_ends_after_its_silent_form_reads_the_ticked_row()
        {
            string folder = Path.Combine(catalog.Folder, "example"), output;
            int? exit = BuiltProgram.Run("JalriLinExample.exe", "\"" + folder + "\" report", 60000, out output, "MONO_REGISTRY_PATH", Path.Combine(folder, "registry"));
            Assert.Equal(0, exit);
            Assert.Equal(new[] { "Marked for delete:", @"  1  C:\Users\ann\docs\report.doc  (Documents)" }, output.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries));
        }
    }
}
