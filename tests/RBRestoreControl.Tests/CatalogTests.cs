using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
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
    }
}
