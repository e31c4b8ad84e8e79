using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using DataStandIn;
using Restore.UIControls;
using Tests.Shared;

namespace RestoreUIControls.Tests
{
    // The settings (registry under a folder of the test's own) and a catalog made from the schema script:
    // two backup sets, files on two dates.
    public sealed class Catalog : IDisposable
    {
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "ruic-" + Guid.NewGuid().ToString("N"));
        public string CatalogFile { get { return Path.Combine(Folder, "backup.mdb"); } }
        public static readonly DateTime Day1 = new DateTime(2021, 3, 1, 10, 0, 0);
        public static readonly DateTime Day2 = new DateTime(2021, 3, 8, 10, 0, 0);

        public Catalog()
        {
            Directory.CreateDirectory(Folder);
            ClientSettings.Write(Folder, Folder);
            DataStandIn.Catalog.CreateFile(CatalogFile);
            using (Database db = Open())
            {
                db.Execute("INSERT INTO SetNames (ID, Name) VALUES (?, ?)", 1, "Documents");
                db.Execute("INSERT INTO SetNames (ID, Name) VALUES (?, ?)", 2, "Photos");
                AddFile(db, 1, 1, @"C:\Users\ann\docs\report.doc", Day1, 1000);
                AddFile(db, 2, 1, @"C:\Users\ann\docs\letter.doc", Day1, 2000);
                AddFile(db, 3, 1, @"C:\Users\ann\docs\budget.xls", Day2, 4000);
                AddFile(db, 4, 1, @"C:\Users\ann\docs\old\memo.doc", Day2, 500);
                AddFile(db, 5, 2, @"C:\Users\ann\pics\beach.jpg", Day1, 9000);
                AddFile(db, 6, 2, @"C:\Users\ann\pics\report.doc", Day2, 300);
            }
        }

        private static void AddFile(Database db, int id, int set, string name, DateTime stamp, double size)
        {
            db.Execute("INSERT INTO Catalog (ID, SetNameID, Filename, File, Extension, DateStamp, OrigSize, PrepSize, StoreName, SubFolder, StoreMethod, EncryptMethod, Plugin) " +
                "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 0, 1, '')",
                id, set, name, System.IO.Path.GetFileName(name.Replace('\\', '/')), name.Substring(name.LastIndexOf('.') + 1), stamp, size, size, "f" + id + ".rbz", "set" + set);
        }

        public Database Open() { return Database.Open("Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + CatalogFile); }

        public void Dispose()
        {
            try { Directory.Delete(Folder, true); } catch (Exception) { }
        }
    }

    // The control in a plain window, as 012's and 010's windows hold it; the host's part of a search
    // (query the catalog with what the user asked, hand each row to the control) done plainly.
    sealed class HostForm : Form
    {
        public readonly RestoreUIControl UI;
        public readonly List<long> Marked = new List<long>();
        public readonly List<long> Unmarked = new List<long>();
        public SelectInfoEventArgs LastSearch;
        public bool FailSearch;
        private readonly Catalog catalog;

        public HostForm(Catalog catalog)
        {
            this.catalog = catalog;
            ClientSize = new System.Drawing.Size(862, 478);
            UI = new RestoreUIControl();
            UI.Dock = DockStyle.Fill;
            Controls.Add(UI);
            UI.SearchStarted += UI_SearchStarted;
            UI.Checked += (s, e) => (e.Checked ? Marked : Unmarked).Add(e.FileID);
            UI.AddBackupset("All");
            UI.AddBackupset("Documents");
            UI.AddBackupset("Photos");
        }

        private void UI_SearchStarted(object sender, SelectInfoEventArgs e)
        {
            LastSearch = e;
            if (FailSearch)
                throw new InvalidOperationException("The catalog could not be read.");
            string sql = "SELECT Catalog.ID, Filename, Extension, SubFolder, SetNameID, DateStamp, StoreMethod, StoreName, EncryptMethod, File, OrigSize, PrepSize " +
                "FROM Catalog INNER JOIN SetNames ON SetNames.ID = Catalog.SetNameID WHERE Filename LIKE ?";
            var values = new List<object> { "%" + e.SearchString.Replace("*", "%") + "%" };
            if (e.BackupSet != "All")
            {
                sql += " AND SetNames.Name = ?";
                values.Add(e.BackupSet);
            }
            if (!e.AllDate && e.SearchDate == "Between Dates")
            {
                sql += " AND DateStamp >= ? AND DateStamp < ?";
                values.Add(e.DateFrom);
                values.Add(e.DateTo.AddDays(1));
            }
            using (Database db = catalog.Open())
            using (var r = db.Query(sql, values.ToArray()))
            {
                while (r.Read())
                {
                    string name = r.GetString(1);
                    var c = new cRestore(r.GetInt64(0), name, r.GetString(2), r.GetString(3), r.GetInt64(4), r.GetDateTime(5), "", name,
                        r.GetInt32(6), r.GetString(7), r.GetInt32(8), "", r.GetString(9), r.GetDouble(10), r.GetDouble(11), 0, "", false, "");
                    UI.DelegateAddItem(name.Substring(0, 3), name, c);
                }
            }
            UI.SearchFinishedDelegate();
        }

        // The control's parts, as the user sees them.
        public T Part<T>(string name) where T : class
        {
            return (T)typeof(RestoreUIControl).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(UI);
        }
    }
}
