// Makes a backup storage folder as the restore program's disk restore reads it: session folders under a root, and
// each file's stored copy at <root>\<SubFolder>\<StoreName>. The catalog (db/catalog.sql) lists five files in two
// backup sets on two dates; one of them is kept as a patch onto its earlier version, one is stored without compression.
// The first session folder holds that day's catalog, "backup!mdb(B).20210301"; the newest holds
// "backup!mdb(P).20210308", a patch onto it that gives the full catalog, and "%session$info.ini" naming the base.
// Each stored copy is the file zipped (entry comment: its full path; password: the key) and encrypted with AES-128
// (the restore program's method 5: AES-128-ECB, PKCS#7, bare ciphertext); the one without compression is encrypted
// only. A catalog is zipped as the entry "backup.mdb" and encrypted the same way. A patch is in the patch engine
// stand-in's format (stubs/native/PWCE2A/PWCE2A.c), made by MakePatch.
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using DataStandIn;
using ICSharpCode.SharpZipLib.Zip;
using Microsoft.Win32;

namespace DiskRestoreStorage
{
    public static class StorageFolder
    {
        /// <summary>A text key of 16 characters: AES-128 takes it as it is, with no padding.</summary>
        public const string Key = "disk-restore-key";
        public const int Method = 5;
        public static readonly DateTime Day1 = new DateTime(2021, 3, 1, 10, 0, 0);
        public static readonly DateTime Day2 = new DateTime(2021, 3, 8, 10, 0, 0);

        /// <summary>A file as the catalog lists it, with its content as it was backed up.</summary>
        public sealed class Item
        {
            public int ID, SetID, Patch;
            public string Path, SubFolder, StoreName;
            public DateTime Stamp;
            public bool Zipped = true;
            public byte[] Content;
        }

        public static readonly string[] Sets = { "Documents", "Photos" };

        /// <summary>The files, in catalog order. Item 3 is a patch (Patch 2) onto item 2 (Patch 1, its base).</summary>
        public static List<Item> Items()
        {
            byte[] notes = Text("Meeting notes\r\n", 200);
            byte[] notes2 = (byte[])notes.Clone();
            Encoding.ASCII.GetBytes("Changed after the meeting").CopyTo(notes2, 1500);
            var items = new List<Item>
            {
                new Item { ID = 1, SetID = 1, Path = @"C:\Users\ann\docs\report.doc", Stamp = Day1, Content = Text("Quarterly report\r\n", 100) },
                new Item { ID = 2, SetID = 1, Path = @"C:\Users\ann\docs\notes.txt", Stamp = Day1, Patch = 1, Content = notes },
                new Item { ID = 3, SetID = 1, Path = @"C:\Users\ann\docs\notes.txt", Stamp = Day2, Patch = 2, Content = Concat(notes2, Text("Next steps\r\n", 20)) },
                new Item { ID = 4, SetID = 1, Path = @"C:\Users\ann\docs\budget.xls", Stamp = Day2, Content = Text("Budget 2021;", 300) },
                new Item { ID = 5, SetID = 2, Path = @"C:\Users\ann\pics\beach.jpg", Stamp = Day1, Zipped = false, Content = Random(5000, 5) },
            };
            foreach (Item item in items)
            {
                item.SubFolder = Folder(item.Stamp);
                item.StoreName = item.ID.ToString("D6") + ".rbz";
            }
            return items;
        }

        public static string Folder(DateTime stamp) { return stamp.ToString("yyyyMMdd"); }

        /// <summary>Writes the storage folder under root; returns the files it holds. catalogRows, when given, adds to each catalog.</summary>
        public static List<Item> Make(string root, Action<Database> catalogRows = null)
        {
            List<Item> items = Items();
            string newest = Folder(Day2);
            Directory.CreateDirectory(Path.Combine(root, Folder(Day1)));
            Directory.CreateDirectory(Path.Combine(root, newest));
            foreach (Item item in items)
            {
                byte[] stored = item.Content;
                if (item.Patch == 2)
                    stored = MakePatch(items.Find(i => i.ID == item.ID - 1).Content, item.Content);
                if (item.Zipped)
                    stored = Zip(System.IO.Path.GetFileName(item.Path.Replace('\\', '/')), item.Path, stored);
                File.WriteAllBytes(Path.Combine(root, item.SubFolder, item.StoreName), Encrypt(stored));
            }

            byte[] baseCatalog = CatalogFile(items.FindAll(i => i.Stamp == Day1), root, catalogRows);
            byte[] catalog = CatalogFile(items, root, catalogRows);
            string baseName = Folder(Day1) + "/backup!mdb(B)." + Folder(Day1);
            string basePath = Path.Combine(root, Folder(Day1), "backup!mdb(B)." + Folder(Day1));
            File.WriteAllBytes(basePath, Encrypt(Zip("backup.mdb", "backup.mdb", baseCatalog)));
            File.SetLastWriteTime(basePath, Day1);
            string patchPath = Path.Combine(root, newest, "backup!mdb(P)." + newest);
            File.WriteAllBytes(patchPath, Encrypt(Zip("backup.mdb", baseName, MakePatch(baseCatalog, catalog))));
            File.SetLastWriteTime(patchPath, Day2);
            File.WriteAllText(Path.Combine(root, newest, "%session$info.ini"), "[Session]\r\nPatchMDB=True\r\nBaseMDB=" + baseName + "\r\n");
            return items;
        }

        /// <summary>A catalog listing the files given, as the bytes of its file.</summary>
        private static byte[] CatalogFile(List<Item> items, string root, Action<Database> catalogRows)
        {
            string plain = Path.Combine(Path.GetTempPath(), "catalog-" + Guid.NewGuid().ToString("N") + ".mdb");
            try
            {
                DataStandIn.Catalog.CreateFile(plain);
                using (Database db = Database.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + plain))
                {
                    for (int i = 0; i < Sets.Length; i++)
                        db.Execute("INSERT INTO SetNames (ID, Name) VALUES (?, ?)", i + 1, Sets[i]);
                    foreach (Item item in items)
                        db.Execute("INSERT INTO Catalog (ID, DateStamp, SetNameID, Extension, [File], Status, Attributes, Filename, StoreMethod, StoreName, " +
                            "OrigSize, PrepSize, Patch, SubFolder, EncryptMethod, Plugin, ModifiedDate) VALUES (?, ?, ?, ?, ?, 2, '', ?, 1, ?, ?, ?, ?, ?, ?, '', ?)",
                            item.ID, item.Stamp, item.SetID, item.Path.Substring(item.Path.LastIndexOf('.') + 1), System.IO.Path.GetFileName(item.Path.Replace('\\', '/')),
                            item.Path, item.StoreName, (double)item.Content.Length, (double)new FileInfo(Path.Combine(root, item.SubFolder, item.StoreName)).Length,
                            item.Patch, item.SubFolder, Method, item.Stamp);
                    if (catalogRows != null)
                        catalogRows(db);
                }
                return File.ReadAllBytes(plain);
            }
            finally
            {
                File.Delete(plain);
            }
        }

        /// <summary>The settings the restore window reads (an installed client's): its log folder, the language, and the
        /// restore location, where restored files go below their drive.</summary>
        public static void WriteSettings(string logFolder, string restoreFolder)
        {
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings"))
            {
                k.SetValue("LogFolder", logFolder);
                k.SetValue("LogLevel", "0");
                k.SetValue("DLog", "False");
                k.SetValue("Culture", "English US");
                k.SetValue("RestoreFolder", restoreFolder);
                k.SetValue("DBType", "0");
            }
        }

        /// <summary>A patch turning original into result: the common start and end copied, the middle put.</summary>
        public static byte[] MakePatch(byte[] original, byte[] result)
        {
            int head = 0;
            while (head < original.Length && head < result.Length && original[head] == result[head])
                head++;
            int tail = 0;
            while (tail < original.Length - head && tail < result.Length - head && original[original.Length - 1 - tail] == result[result.Length - 1 - tail])
                tail++;
            var patch = new MemoryStream();
            var w = new BinaryWriter(patch);
            w.Write(Encoding.ASCII.GetBytes("RBPATCH1"));
            w.Write((ulong)result.Length);
            w.Write((ulong)original.Length);
            w.Write((byte)'C'); w.Write((ulong)0); w.Write((ulong)head);
            w.Write((byte)'D'); w.Write((ulong)(result.Length - head - tail)); w.Write(result, head, result.Length - head - tail);
            w.Write((byte)'C'); w.Write((ulong)(original.Length - tail)); w.Write((ulong)tail);
            w.Flush();
            return patch.ToArray();
        }

        private static byte[] Zip(string entryName, string comment, byte[] data)
        {
            var zipped = new MemoryStream();
            using (var zip = new ZipOutputStream(zipped) { Password = Key })
            {
                zip.PutNextEntry(new ZipEntry(entryName) { Comment = comment, DateTime = Day2 });
                zip.Write(data, 0, data.Length);
            }
            return zipped.ToArray();
        }

        private static byte[] Encrypt(byte[] data)
        {
            using (Aes aes = Aes.Create())
            {
                aes.Mode = CipherMode.ECB;
                aes.Padding = PaddingMode.PKCS7;
                aes.Key = Encoding.ASCII.GetBytes(Key);
                return aes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length);
            }
        }

        private static byte[] Text(string line, int times)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < times; i++)
                sb.Append(i).Append(' ').Append(line);
            return Encoding.ASCII.GetBytes(sb.ToString());
        }

        private static byte[] Random(int length, int seed)
        {
            var bytes = new byte[length];
            new Random(seed).NextBytes(bytes);
            return bytes;
        }

        private static byte[] Concat(byte[] a, byte[] b)
        {
            var c = new byte[a.Length + b.Length];
            a.CopyTo(c, 0);
            b.CopyTo(c, a.Length);
            return c;
        }
    }
}
