// Adds to a storage folder (examples/DiskRestoreStorage) the sets a client whose catalog lives in SQL Server leaves
// there, as the restore program's disaster recovery reads them: a base "backup!mdf(B).<folder>" beside the first
// day's catalog and, a week after the last backup, a patch "backup!mdf(P).<folder>" in a folder of its own with the
// "%session$info.ini" that names its base. Each holds the catalog database as the SQL Server stand-in keeps it (one
// SQLite file; its backup is that file, stubs/SQLBackupAgent): the base the first day's catalog, the patch the same
// after the client dropped its "Photos" set. Each is zipped as the entry "rbbackup.baksql" with the key as password
// and encrypted as the storage folder's catalogs are (AES-128-ECB, the restore program's method 5).
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using DataStandIn;
using DiskRestoreStorage;
using ICSharpCode.SharpZipLib.Zip;

namespace DisasterRecoverySet
{
    public static class SqlSets
    {
        public static readonly DateTime Day3 = StorageFolder.Day2.AddDays(7);

        /// <summary>Writes the base and the patch.</summary>
        public static void Make(string root)
        {
            string day1 = StorageFolder.Folder(StorageFolder.Day1), day3 = StorageFolder.Folder(Day3);
            byte[] catalog = FirstCatalog(root);
            Write(root, day1, "(B)", catalog, StorageFolder.Day1);
            string plain = Path.Combine(Path.GetTempPath(), "catalog-" + Guid.NewGuid().ToString("N") + ".db");
            try
            {
                File.WriteAllBytes(plain, catalog);
                using (Database db = Database.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + plain))
                {
                    db.Execute("DELETE FROM Catalog WHERE SetNameID = 2");
                    db.Execute("DELETE FROM SetNames WHERE ID = 2");
                }
                Write(root, day3, "(P)", File.ReadAllBytes(plain), Day3);
            }
            finally
            {
                File.Delete(plain);
            }
            File.WriteAllText(Path.Combine(root, day3, "%session$info.ini"),
                "[Session]\r\nPatchMDB=True\r\nBaseMDB=" + day1 + "/backup!mdf(B)." + day1 + "\r\n");
        }

        private static void Write(string root, string folder, string kind, byte[] database, DateTime stamp)
        {
            string file = Path.Combine(Directory.CreateDirectory(Path.Combine(root, folder)).FullName, "backup!mdf" + kind + "." + folder);
            var zipped = new MemoryStream();
            using (var zip = new ZipOutputStream(zipped) { Password = StorageFolder.Key })
            {
                zip.PutNextEntry(new ZipEntry("rbbackup.baksql") { DateTime = stamp });
                zip.Write(database, 0, database.Length);
            }
            byte[] data = zipped.ToArray();
            using (ICryptoTransform t = Cipher().CreateEncryptor())
                File.WriteAllBytes(file, t.TransformFinalBlock(data, 0, data.Length));
            File.SetLastWriteTime(file, stamp);
        }

        /// <summary>The first day's catalog of the storage folder (a whole one, not a patch), decrypted and unzipped: the catalog database.</summary>
        public static byte[] FirstCatalog(string root)
        {
            string day1 = StorageFolder.Folder(StorageFolder.Day1);
            byte[] stored = File.ReadAllBytes(Path.Combine(root, day1, "backup!mdb(B)." + day1));
            byte[] data;
            using (ICryptoTransform t = Cipher().CreateDecryptor())
                data = t.TransformFinalBlock(stored, 0, stored.Length);
            using (var zip = new ZipFile(new MemoryStream(data)) { Password = StorageFolder.Key })
            using (Stream entry = zip.GetInputStream(0))
            {
                var plain = new MemoryStream();
                entry.CopyTo(plain);
                return plain.ToArray();
            }
        }

        private static SymmetricAlgorithm Cipher()
        {
            Aes aes = Aes.Create();
            aes.Mode = CipherMode.ECB;
            aes.Key = Encoding.ASCII.GetBytes(StorageFolder.Key);
            return aes;
        }
    }
}
