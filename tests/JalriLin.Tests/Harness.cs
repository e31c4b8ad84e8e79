using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using DataStandIn;
using Microsoft.Win32;
using Ui = Tests.Shared.WindowThread;

namespace JalriLin.Tests
{
    // The settings (registry under a folder of the test's own) and a catalog made from the schema script:
    // two backup sets, four files.
    public sealed class Catalog : IDisposable
    {
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "jalrilin-" + Guid.NewGuid().ToString("N"));
        public string CatalogFile { get { return Path.Combine(Folder, "backup.mdb"); } }

        public Catalog()
        {
            Directory.CreateDirectory(Folder);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Folder, "registry"));
            Settings("English US");
            DataStandIn.Catalog.CreateFile(CatalogFile);
            using (Database db = Open())
            {
                db.Execute("INSERT INTO SetNames (ID, Name) VALUES (1, 'Documents')");
                db.Execute("INSERT INTO SetNames (ID, Name) VALUES (2, 'Photos')");
                db.Execute("INSERT INTO BackupAudit (StartTimeStamp, DateStamp) VALUES (?, ?)", new DateTime(2021, 3, 1), new DateTime(2021, 3, 8));
                AddFile(db, 1, 1, @"C:\Users\ann\docs\report.doc");
                AddFile(db, 2, 1, @"C:\Users\ann\docs\letter.doc");
                AddFile(db, 3, 1, @"C:\Users\ann\docs\budget.xls");
                AddFile(db, 4, 2, @"C:\Users\ann\pics\beach.jpg");
            }
        }

        // The SQL Server catalog (the SQL Server stand-in's database), a copy of the file's rows.
        public const string SqlServerCatalog = "Data Source=(local);Initial Catalog=RBCatalog";
        private bool sqlServer;

        public void Settings(string culture, int dbType = 0)
        {
            sqlServer = dbType == 1;
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings"))
            {
                k.SetValue("ClientDB", Folder);
                k.SetValue("DBType", dbType.ToString());
                k.SetValue("DBName", dbType == 1 ? "RBCatalog" : "");
                k.SetValue("DBServer", dbType == 1 ? "(local)" : "");
                k.SetValue("LogFolder", Folder);
                k.SetValue("Culture", culture);
                foreach (string name in new[] { "DBUser", "DBPass", "RestoreFolder", "BackupSet" })
                    k.SetValue(name, "");
            }
        }

        private static void AddFile(Database db, int id, int set, string name)
        {
            db.Execute("INSERT INTO Catalog (ID, DateStamp, SetNameID, Extension, File, Filename, Attributes, StoreMethod, StoreName, SubFolder, OrigSize, PrepSize, Status) " +
                "VALUES (?, ?, ?, ?, ?, ?, '', 1, ?, '', 1000, 800, 2)",
                id, new DateTime(2021, 3, id), set, name.Substring(name.LastIndexOf('.') + 1), name.Substring(name.LastIndexOf('\\') + 1), name, "f" + id + ".rbz");
        }

        public void MakeSqlServerCatalog()
        {
            string folder = Path.Combine(Folder, "sqlserver");
            Directory.CreateDirectory(folder);
            Environment.SetEnvironmentVariable(Target.SqlServerFolderVariable, folder);
            if (File.Exists(Path.Combine(folder, "RBCatalog.db")))
                return;
            DataStandIn.Catalog.Create(SqlServerCatalog, true);
            using (Database db = Database.Open(SqlServerCatalog, true))
            {
                db.Execute("ATTACH DATABASE ? AS src", CatalogFile);
                foreach (string t in new[] { "SetNames", "BackupAudit", "Catalog" })
                    db.Execute("INSERT INTO " + t + " SELECT * FROM src." + t);
            }
        }

        public Database Open()
        {
            return sqlServer ? Database.Open(SqlServerCatalog, true) : Database.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + CatalogFile);
        }

        // The IDs of the rows marked [Delete] = -1.
        public long[] Marked()
        {
            using (Database db = Open())
                return db.Fill("SELECT ID FROM Catalog WHERE [Delete] = -1 ORDER BY ID").Rows.Cast<System.Data.DataRow>().Select(r => Convert.ToInt64(r[0])).ToArray();
        }

        public void Mark(params long[] ids)
        {
            using (Database db = Open())
            {
                db.Execute("UPDATE Catalog SET [Delete] = 0");
                foreach (long id in ids)
                    db.Execute("UPDATE Catalog SET [Delete] = -1 WHERE ID = ?", id);
            }
        }

        // The catalog as it was before the [Delete] column (its FullCatalog view without it), and back. The views
        // the searches made go first: they rest on FullCatalog.
        public void DropDeleteColumn()
        {
            using (Database db = Open())
            {
                DropViews(db);
                db.Execute("ALTER TABLE Catalog DROP COLUMN [Delete]");
                db.Execute(FullCatalogView().Replace("Catalog.[Delete], ", ""));
            }
        }

        public void RestoreFullCatalog()
        {
            using (Database db = Open())
            {
                DropViews(db);
                db.Execute(FullCatalogView());
            }
        }

        private static void DropViews(Database db)
        {
            foreach (System.Data.DataRow view in db.Fill("SELECT name FROM sqlite_master WHERE type = 'view'").Rows)
                db.Execute("DROP VIEW [" + view[0] + "]");
        }

        private static string FullCatalogView()
        {
            return SqlDialect.SplitStatements(DataStandIn.Catalog.Script).First(s => s.Contains("CREATE VIEW FullCatalog"));
        }

        public void Dispose()
        {
            try { Directory.Delete(Folder, true); } catch (Exception) { }
        }
    }

    // The dialog as a calling program opens it, and its parts as the user sees them.
    static class Dialog
    {
        public static T Part<T>(Form dialog, string name) where T : Control
        {
            return (T)dialog.Controls.Find(name, true).First();
        }

        // The files the tree lists (its leaves), by their path in the tree.
        public static List<string> Files(Form dialog)
        {
            var files = new List<string>();
            foreach (TreeNode n in Leaves(Part<TreeView>(dialog, "tvwSelection").Nodes))
                files.Add(n.FullPath);
            files.Sort();
            return files;
        }

        public static IEnumerable<TreeNode> Leaves(TreeNodeCollection nodes)
        {
            return nodes.Cast<TreeNode>().SelectMany(n => n.Nodes.Count == 0 ? new[] { n } : Leaves(n.Nodes));
        }

        public static TreeNode File(Form dialog, string name)
        {
            return Leaves(Part<TreeView>(dialog, "tvwSelection").Nodes).First(n => n.Text.StartsWith(name));
        }

        // Types the mask and presses Search, as the user does; returns when the Loading dialog has closed.
        public static void Search(Form dialog, string mask)
        {
            Ui.Run(() =>
            {
                Part<TextBox>(dialog, "txtSearchString").Text = mask;
                Part<Button>(dialog, "btnSearch").PerformClick();
            });
        }
    }
}
