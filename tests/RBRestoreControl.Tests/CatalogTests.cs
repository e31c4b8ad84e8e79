using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Reflection;
using Xunit;

namespace RBRestoreControl.Tests
{
    public class CatalogTests
    {
        [Fact]
        public void ANonRecursiveDecryptionIsReportedAsTheLibraryReportsIt()
        {
            string folder = Ui.Folder("decrypt");
            string stored = Path.Combine(folder, "backup!mdb.000001"), dest = Path.Combine(folder, "dec1backup.mdb");
            File.WriteAllBytes(stored, new byte[32]);
            // A key said to be hex that is not: it does not decrypt, and the file an earlier run left stays as it was.
            File.WriteAllText(dest, "left from an earlier run");
            Assert.False(rbManager.DecryptFile(stored, dest, "disk-restore-key", 7, false, false));
            // An empty stored copy is copied as it is.
            File.Delete(dest);
            File.WriteAllBytes(stored, new byte[0]);
            Assert.True(rbManager.DecryptFile(stored, dest, "disk-restore-key", 7, true, false));
            Assert.Empty(File.ReadAllBytes(dest));
        }

        [Fact]
        public void TheMaskMinusOneListsTheFilesMarkedForRestoreInASqlServerCatalog()
        {
            Environment.SetEnvironmentVariable(DataStandIn.Target.SqlServerFolderVariable, Ui.Folder("sqlserver"));
            string conn = "Data Source=(local);Initial Catalog=rbbackup;Integrated Security=SSPI;";
            DataStandIn.Catalog.Create(conn, true);
            using (DataStandIn.Database db = DataStandIn.Database.Open(conn, true))
            {
                db.Execute("INSERT INTO SetNames (ID, Name) VALUES (1, 'Documents')");
                db.Execute("INSERT INTO Catalog (ID, SetNameID, Filename, Status, [Restore]) VALUES (1, 1, 'C:\\docs\\a.txt', 2, 0)");
                db.Execute("INSERT INTO Catalog (ID, SetNameID, Filename, Status, [Restore]) VALUES (2, 1, 'C:\\docs\\b.txt', 2, -1)");
            }
            var marked = new List<string>();
            Ui.Run(() =>
            {
                using (var w = new rbRestoreControl(false, null, null) { ConnectionString = conn })
                using (var reader = (IDataReader)Ui.Call(w, "RestoreQuery_SQL", 0L, false, "-1", DateTime.Now, DateTime.Now, true, true, "", "All"))
                    while (reader.Read())
                        marked.Add(Convert.ToString(reader["OrigName"]));
            });
            Assert.Equal(new[] { "C:\\docs\\b.txt" }, marked);
        }

        // The information the restore asks for each marked file: row 11 is a patch on row 10, by name or by long path
        // (LongPaths row 50, the Filename left empty), or a file kept beside row 10 in folder D1 by long path.
        [Theory]
        [InlineData(false, 2L, "")]
        [InlineData(true, 2L, "")]
        [InlineData(true, 0L, "D1")]
        public void TheRestoreInformationNamesTheBaseOfAFileKeptByNameOrByLongPath(bool longPath, long patch, string dependentFolder)
        {
            const string name = @"C:\Users\ann\music\song.mp3";
            string folder = Ui.Folder("populate"), mdb = Path.Combine(folder, "backup.mdb");
            DataStandIn.Catalog.CreateFile(mdb);
            Directory.CreateDirectory(Path.Combine(folder, "BitBackup"));
            File.WriteAllText(Path.Combine(folder, "BitBackup", "f10.base"), "base");
            using (DataStandIn.Database db = DataStandIn.Database.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + mdb))
            {
                db.Execute("INSERT INTO Preferences (PatchRefPath) VALUES (?)", folder);
                db.Execute("INSERT INTO SetNames (ID, Name) VALUES (1, 'Music')");
                db.Execute("INSERT INTO LongPaths (PathID, LongPath) VALUES (50, ?)", name);
                db.Execute("INSERT INTO Patch (SetNameID, CatalogID, FileName, BasePatchName, PatchStatus) VALUES (1, 10, ?, 'f10.base', 0)", name);
                foreach (object[] r in new[] { new object[] { 10, 1, dependentFolder }, new object[] { 11, patch, "" } })
                    db.Execute("INSERT INTO Catalog (ID, DateStamp, SetNameID, Extension, File, Filename, LongPathID, Attributes, StoreMethod, StoreName, SubFolder, Patch, Status) " +
                        "VALUES (?, ?, 1, 'mp3', 'song.mp3', ?, ?, '', 1, ?, ?, ?, 2)",
                        r[0], new DateTime(2021, 3, (int)r[0]), longPath ? null : name, longPath ? (object)50 : null, "f" + r[0] + ".rbz", r[2], r[1]);
            }
            var item = new Restore.UIControls.cRestore(11, name, "mp3", "", 1, new DateTime(2021, 3, 11), "", name, 1, "f11.rbz", 0, "", name, 1000, 800, patch, "", false, "")
                { bPathID = longPath, FullPFolder = dependentFolder, DependentFolder = dependentFolder };
            Restore.UIControls.Manager.DBType = 0;
            Restore.UIControls.cRestore info = Ui.Run(() =>
            {
                using (var w = new rbRestoreControl(false, null, null) { DBPath = mdb })
                    return (Restore.UIControls.cRestore)typeof(rbRestoreControl).GetMethod("PopulateRestore", BindingFlags.Instance | BindingFlags.NonPublic,
                        null, new[] { typeof(Restore.UIControls.cRestore) }, null).Invoke(w, new object[] { item });
            });
            Assert.Equal(1, info.HasFullInformation);
            Assert.Equal(10, info.bRcdID);
            Assert.Equal("f10.rbz", info.bStoreName);
        }
    }
}
