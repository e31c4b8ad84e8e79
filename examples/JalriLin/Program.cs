// Example of 010 JalriLin, doing a calling program's part: the settings (registry) and a catalog made from the
// schema script in a folder, the "Select Files To Delete" dialog opened on it, then the silent form (a caller
// without a window) reading the marked rows back.
//   MONO_IOMAP=all MONO_REGISTRY_PATH=<folder>/registry xvfb-run -a mono JalriLinExample.exe <folder> [mask]
// With a mask the user's part is played too: search for it, tick each file found, close the dialog.
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using DataStandIn;
using JalriLin;
using Microsoft.Win32;

static class Program
{
    [STAThread]
    static int Main(string[] args)
    {
        if (args.Length < 1)
        {
            Console.Error.WriteLine("usage: JalriLinExample.exe <folder> [mask]");
            return 2;
        }
        string folder = Path.GetFullPath(args[0]);
        MakeCatalog(folder);

        var dialog = new jalriLin();
        if (args.Length > 1)
            dialog.Shown += (s, e) => PlayUser(dialog, args[1]);
        dialog.ShowDialog();

        // The silent form: no window; it reads the rows marked [Delete] = -1.
        var silent = new jalriLin(true, "");
        DataSet marked = silent.DeleteQuery();
        Console.WriteLine("Marked for delete:");
        foreach (DataRow row in marked.Tables[0].Rows)
            Console.WriteLine("  " + row["ID"] + "  " + row["Filename"] + "  (" + row["SetName"] + ")");
        return 0;
    }

    // The settings the dialog reads and a catalog with two backup sets.
    static void MakeCatalog(string folder)
    {
        Directory.CreateDirectory(folder);
        string catalog = Path.Combine(folder, "backup.mdb");
        if (File.Exists(catalog))
            File.Delete(catalog);
        using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings"))
        {
            k.SetValue("ClientDB", folder);
            k.SetValue("DBType", "0");
            k.SetValue("LogFolder", folder);
            k.SetValue("Culture", "English US");
            foreach (string name in new[] { "DBName", "DBServer", "DBUser", "DBPass", "RestoreFolder", "BackupSet" })
                k.SetValue(name, "");
        }
        Catalog.CreateFile(catalog);
        using (Database db = Database.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + catalog))
        {
            db.Execute("INSERT INTO SetNames (ID, Name) VALUES (1, 'Documents')");
            db.Execute("INSERT INTO SetNames (ID, Name) VALUES (2, 'Photos')");
            db.Execute("INSERT INTO BackupAudit (StartTimeStamp, DateStamp) VALUES (?, ?)", new DateTime(2021, 3, 1), new DateTime(2021, 3, 8));
            string[] files = { @"C:\Users\ann\docs\report.doc", @"C:\Users\ann\docs\budget.xls", @"C:\Users\ann\pics\beach.jpg" };
            for (int i = 0; i < files.Length; i++)
                db.Execute("INSERT INTO Catalog (ID, DateStamp, SetNameID, Extension, File, Filename, Attributes, StoreMethod, StoreName, SubFolder, OrigSize, PrepSize, Status) " +
                    "VALUES (?, ?, ?, ?, ?, ?, '', 1, ?, '', 1000, 800, 2)",
                    i + 1, new DateTime(2021, 3, 1 + i), i < 2 ? 1 : 2, Path.GetExtension(files[i]).TrimStart('.'), Path.GetFileName(files[i].Replace('\\', '/')), files[i], "f" + (i + 1) + ".rbz");
        }
    }

    // What the user does: the mask in the search box, Search, a tick on each file found, Close.
    static void PlayUser(Form dialog, string mask)
    {
        Control Part(string name) { return dialog.Controls.Find(name, true).First(); }
        Part("txtSearchString").Text = mask;
        ((Button)Part("btnSearch")).PerformClick();
        foreach (TreeNode file in Files(((TreeView)Part("tvwSelection")).Nodes))
            file.Checked = true;
        dialog.Close();
    }

    static TreeNode[] Files(TreeNodeCollection nodes)
    {
        return nodes.Cast<TreeNode>().SelectMany(n => n.Nodes.Count == 0 ? new[] { n } : Files(n.Nodes)).ToArray();
    }
}
