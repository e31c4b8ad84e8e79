/*
 * Keeps one shared OleDb connection and uses it for two lookups: whether a backup item needs a
 * full or an incremental backup, and which temp folder to use. The connection string is built once
 * and cached in _ConnString, from the database path in the registry and the type, server and user
 * fields. Each query method calls InitiateConnection when the connection is not open and closes it
 * after reading, so every query reopens it. CheckBackupType stores the newest matching catalog
 * timestamp in shared state that LastBackupTime exposes.
 */
using System;
using System.Text;
using System.Data;
using System.Data.OleDb;
using System.Data.Common;
using Microsoft.Win32;

namespace RBExch2010
{
    public static class DBModule
    {

        /// <summary>
        /// Used by every query method; InitiateConnection replaces it with a new connection object
        /// each time it runs.
        /// </summary>
        public static OleDbConnection oleDB = new OleDbConnection();

        public static string _DBPath = null;
        /// <summary>
        /// 0 selects the Jet file database at _DBPath and 1 selects SQLOLEDB with the sDB fields;
        /// any other value leaves _ConnString null.
        /// </summary>
        public static int intDBType = 0;
        public static string sDBDatabase = null;
        public static string sDBServer = null;
        public static string sDBUser = null;
        public static string sDBPass = null;


        private const int SESSION_LOG = 0;
        private const int BACKUP_LOG = 1;
        /// <summary>
        /// Once this is non-null, later changes to intDBType or the sDB fields have no effect until
        /// it is set back to null.
        /// </summary>
        public static string _ConnString = null;
        /// <summary>
        /// Backing field for LastBackupTime; CheckBackupType updates it only when a matching
        /// catalog row is read, and otherwise it keeps its earlier value.
        /// </summary>
        private static DateTime LastBackupStamp;

        
        public static void InitiateConnection()
        {
            try
            {
                // The registry lookup and string building happen only on the first call; later
                // calls just reopen with the cached string.
                if (_ConnString == null)
                {
                    RegistryKey rk = null;
                    rk = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\FennoVik, Inc.\Remote Backup\Settings", true);
                    // Tries the 32-bit registry view path when the native key is missing.
                    if (rk == null)
                        rk = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Wow6432Node\FennoVik, Inc.\Remote Backup\Settings", true);
                    string sClientDB = Convert.ToString(rk.GetValue("ClientDB"));
                    _DBPath = null;
                    if (!string.IsNullOrEmpty(sClientDB))
                    {
                        // Adds a separator only when needed, e.g. "D:\Data" becomes
                        // "D:\Data\backup.mdb".
                        _DBPath = AppendBS(sClientDB);
                        _DBPath = _DBPath + "backup.mdb";
                    }

                    if (_DBPath == null)
                        _DBPath = @"C:\Program Files\Remote Backup\backup.mdb";           // Default Location if Registry settings are not present 

                    if (intDBType == 0)
                        _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    else if (intDBType == 1)
                        if (sDBUser != null && sDBUser != "")
                            _ConnString = "Provider=SQLOLEDB;Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";UserId=" + sDBUser + ";Password=" + sDBPass + ";";
                        else
                            _ConnString = "Provider=SQLOLEDB;Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;"; 
                }

                oleDB = new OleDbConnection(_ConnString);
                oleDB.Open();
            }
            catch (Exception ex)
            {
                // The error is logged but not rethrown, so callers go on to use oleDB in whatever
                // state it is in.
                clsLog.WriteLog("Error in establishing connection to the database " + ex.Message, SESSION_LOG, 0);
            }
        }

        public static bool CheckBackupType(string ExchItem, long SetID)
        {
            //This function returns True if a Full backup is expected. Returns false if a Incremental backup is expected.

            try
            {
                bool blnBackupType = false;
                bool blnForceFull;
                int intIncLimit;

                //Get the Backup Type from the registry.
                RegistryKey rk = null;
                rk = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server", true);
                if (rk == null)
                    rk = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Wow6432Node\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server", true);
                // Missing registry values default to "False" and "10"; a true ForceFull returns
                // full before the database is touched.
                blnForceFull = Convert.ToBoolean(rk.GetValue("ForceFull", "False"));
                intIncLimit = Convert.ToInt32(rk.GetValue("IncLimit", "10"));

                if (blnForceFull == true)
                {
                    clsLog.WriteLog("ForceFull flag set to True, forcing full backup.", SESSION_LOG, BACKUP_LOG);
                    return true;
                }

                //Connect the local database
                OleDbCommand cmd = new OleDbCommand();
                OleDbDataReader reader;

                if (oleDB.State != ConnectionState.Open)
                    InitiateConnection();

                cmd.Connection = oleDB;
                // The LIKE parameter carries a trailing %, so ExchItem "DB1" matches any Filename
                // that starts with "DB1". Rows are filtered by SetID and TrfResult 0 and sorted
                // newest first, so the first row read is the latest.
                string sql = "SELECT * From [Catalog] Where Filename LIKE ?" + " AND SetNameID = " + SetID + " AND TrfResult = 0 ORDER BY DateStamp DESC";
                cmd.CommandText = sql;
                cmd.Parameters.AddWithValue("@Filename", ExchItem + "%");

                // Level 3 entries are written only when clsLog.intLogLevel is 3 or higher.
                clsLog.WriteLog("[DEBUG] Query: " + sql, 3, BACKUP_LOG);

                reader = cmd.ExecuteReader();

                if (reader != null && (reader.HasRows == true))
                {
                    if (reader.Read() == true)
                    {
                        LastBackupStamp = reader.GetDateTime(reader.GetOrdinal("DateStamp"));

                        blnBackupType = false; //Incremental backup, because there is a history of backups performed for this database.
                        clsLog.WriteLog("[DEBUG] LastBackupStamp: " + LastBackupStamp.ToString(), 3, BACKUP_LOG);
                    }
                }
                else
                {
                    clsLog.WriteLog("[DEBUG] No previous backups, do full backup.", 3, BACKUP_LOG);
                    blnBackupType = true; //Full backup
                }

                reader.Close();

                // Closing here forces the next query to reopen through InitiateConnection.
                oleDB.Close();

                return blnBackupType;
            }
            catch (Exception ex)
            {
                clsLog.WriteLog("Error in CheckBackupType(), Message: " + ex.Message, SESSION_LOG, BACKUP_LOG);

                //Check if connection is open? close it and return default value.
                if (oleDB.State == ConnectionState.Open)
                    oleDB.Close();

                // On any error the method falls back to a full backup.
                return true; //Return Full backup as default.
            }
        }

        public static DateTime LastBackupTime
        {
            get
            {
                return LastBackupStamp;
            }

            set
            {
                LastBackupStamp = value;
            }
        }

        /// <summary>
        /// "C:\Temp" becomes "C:\Temp\", and "C:\Temp\" is returned unchanged.
        /// </summary>
        public static string AppendBS(string strA)
        {
            string strB;
            if (strA.EndsWith(@"\") == true)
            {
                strB = strA;
            }
            else
            {
                strB = strA + @"\";
            }
            return strB;
        }


        /// <summary>
        /// Reads only the first Preferences row and returns its TempPath with an "Exchange Server\"
        /// subfolder, e.g. "D:\Tmp" becomes "D:\Tmp\Exchange Server\". It returns an empty string
        /// when the table has no rows, and exceptions are not caught here.
        /// </summary>
        public static string GetTempPath()
        {
            string strTempPath = "";

            OleDbCommand cmd = new OleDbCommand();
            OleDbDataReader reader;

            if (oleDB.State != ConnectionState.Open)
                InitiateConnection();

            cmd.Connection = oleDB;
            string sql = "SELECT * From Preferences";
            cmd.CommandText = sql;

            reader = cmd.ExecuteReader();

            if (reader != null && (reader.HasRows == true))
            {
                if (reader.Read() == true)
                {
                    strTempPath = reader.GetString(reader.GetOrdinal("TempPath"));
                    strTempPath = AppendBS(strTempPath) + AppendBS(@"Exchange Server");
                    clsLog.WriteLog("[DEBUG] TempPath: " + strTempPath.ToString(), 3, BACKUP_LOG);

                }
            }
            else
            {
                strTempPath = "";
            }
            
            reader.Close();

            oleDB.Close();

            return strTempPath;
        }
       


    }
}
