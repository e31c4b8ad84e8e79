// Stand-in for the SQLBackupAgent COM object's SQLBackupClass (SQL Server backup/restore agent), with the members
// the restore program calls. The SQL Server stand-in (stubs/Data) keeps each database as one SQLite file,
// "<name>.db", in its database folder; a backup file of a set is such a file, holding the whole database as it was.
// Restoring a set copies its files in order over "<data path>/<database>.db", so the newest (the patch) wins.
// Where the data path is not the stand-in's folder, the database is attached there: the folder gets a symbolic
// link "<database>.db" to the restored file, as SQL Server knows a database whose files lie elsewhere.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace SQLBackupAgent
{
    public class SQLBackupClass
    {
        /// <summary>The open ADO connection to the server (an ADODB.Connection).</summary>
        public object ADO_SQLConnection { get; set; }

        /// <summary>The server's default data-file folder: the SQL Server stand-in's database folder.</summary>
        public string GetDbDefaultLocation(string sBackupFile)
        {
            string folder = DataStandIn.Target.SqlServerFolder;
            return folder.EndsWith(Path.DirectorySeparatorChar.ToString()) ? folder : folder + Path.DirectorySeparatorChar;
        }

        /// <summary>Restores database <paramref name="sDatabase"/> into <paramref name="sDataPath"/> from the set's
        /// files, which the caller puts from index 1 on (base first, then the patch).</summary>
        public bool RestoreBackupSet(string sDatabase, string sDataPath, ref Array oFiles)
        {
            if (ADO_SQLConnection == null || string.IsNullOrEmpty(sDatabase) || string.IsNullOrEmpty(sDataPath) || oFiles == null)
                return false;
            string target = Path.Combine(sDataPath, sDatabase + ".db");
            string known = Path.Combine(DataStandIn.Target.SqlServerFolder, sDatabase + ".db");
            bool restored = false;
            try
            {
                Directory.CreateDirectory(sDataPath);
                for (int i = oFiles.GetLowerBound(0); i <= oFiles.GetUpperBound(0); i++)
                {
                    string file = oFiles.GetValue(i) as string;
                    if (string.IsNullOrEmpty(file))
                        continue;
                    if (!File.Exists(file))
                        return false;
                    Replace(target);
                    File.Copy(file, target, true);
                    restored = true;
                }
                if (restored && !SameFile(target, known))
                    restored = Attach(target, known);
            }
            catch (IOException)
            {
                return false;
            }
            catch (UnauthorizedAccessException)
            {
                return false;
            }
            return restored;
        }

        // A database file about to be replaced loses the journal files SQLite keeps beside it, which belong to the old one.
        private static void Replace(string database)
        {
            foreach (string suffix in new[] { "-wal", "-shm", "-journal" })
                if (File.Exists(database + suffix))
                    File.Delete(database + suffix);
        }

        private static bool SameFile(string a, string b)
        {
            return string.Equals(Path.GetFullPath(a), Path.GetFullPath(b), StringComparison.Ordinal);
        }

        [DllImport("libc", SetLastError = true)]
        private static extern int symlink(string target, string linkPath);

        private static bool Attach(string database, string known)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(known));
            Replace(known);
            File.Delete(known);
            return symlink(Path.GetFullPath(database), known) == 0;
        }
    }
}
