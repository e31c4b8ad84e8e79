using System;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Data.SqlClient;
using Restore.UIControls;

namespace JalriLin
{
    /// <summary>user32's HOOKPROC: the procedure SetWindowsHookEx calls.</summary>
    public delegate int HookProc(int nCode, IntPtr wParam, IntPtr lParam);

    /// <summary>
    /// The catalog's engines as DBType holds them: ACCESS the Access file (Jet SQL), SQLITE the SQL Server
    /// catalog (the T-SQL forms of the queries).
    /// </summary>
    internal static class DBMS
    {
        public const int ACCESS = (int)RestoreGenWindows.Utility.DatabaseType.Access;
        public const int SQLITE = (int)RestoreGenWindows.Utility.DatabaseType.MSSQLServer;
    }

    public partial class jalriLin
    {
        /// <summary>The Resume prompt's CBT hook, as SetWindowsHookEx gives it.</summary>
        private static int _hook;

        /// <summary>The catalog's long paths (PathID, LongPath), read by GetLongPaths for each search.</summary>
        private DataTable dsLongPaths;

        /// <summary>
        /// Gives [Catalog] the [Delete] mark column where the catalog predates it (the ticks write it).
        /// </summary>
        private void AddColumnToDB()
        {
            try
            {
                using (DbConnection conn = Manager.DBType == (int)Manager.DBTYPE.MSSQLServer ? (DbConnection)new SqlConnection(_ConnString) : new OleDbConnection(_ConnString))
                {
                    conn.Open();
                    DbCommand cmd = conn.CreateCommand();
                    cmd.CommandText = "SELECT * FROM [Catalog] WHERE 1 = 0";
                    using (DbDataReader reader = cmd.ExecuteReader())
                    {
                        for (int i = 0; i < reader.FieldCount; i++)
                        {
                            if (string.Equals(reader.GetName(i), "Delete", StringComparison.OrdinalIgnoreCase))
                                return;
                        }
                    }
                    // Jet takes ADD COLUMN, T-SQL a plain ADD.
                    cmd.CommandText = Manager.DBType == (int)Manager.DBTYPE.MSSQLServer ? "ALTER TABLE [Catalog] ADD [Delete] INTEGER" : "ALTER TABLE [Catalog] ADD COLUMN [Delete] INTEGER";
                    Manager.WriteLog("QUERY - " + cmd.CommandText);
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception exc)
            {
                Manager.WriteLog("ERROR in AddColumnToDB() - " + exc.Message);
            }
        }

        /// <summary>
        /// PopulateRestore(cRestore) for the SQL Server catalog: the same lookups, made through SQL Server's
        /// OLE DB provider on the catalog the connection string names.
        /// </summary>
        private cRestore PopulateRestore_SQLDB(cRestore cRestCopy)
        {
            Manager.WriteLog("CALLING PopulateRestore_SQLDB(cRestore)...");
            OleDbConnection accessDB = oleDB;
            oleDB = new OleDbConnection("Provider=SQLOLEDB;" + _ConnString);
            try
            {
                try
                {
                    oleDB.Open();
                }
                catch (Exception exc)
                {
                    Manager.WriteLog("ERROR in PopulateRestore_SQLDB() - " + exc.Message);
                }
                return PopulateRestore(cRestCopy);
            }
            finally
            {
                oleDB.Close();
                oleDB = accessDB;
            }
        }
    }
}
