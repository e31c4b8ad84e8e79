// Stand-in for the SQLBackupAgent COM object's SQLBackupClass (SQL Server backup/restore agent), with the members
// the restore program calls. The SQL Server stand-in (stubs/Data) keeps each database as one SQLite file,
// "<name>.db", in its database folder; a backup file of a set is such a file, holding the whole database as it was.
// Restoring a set copies its files in order over "<folder>/<database>.db", so the newest (the patch) wins.
using System;
using System.IO;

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
                    File.Copy(file, target, true);
                    restored = true;
                }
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
    }
}
