/*
 * Reads and updates a catalog database behind the form: backup set IDs and names, preference
 * paths, the schedule backup location, audit dates, and the restore mark on catalog rows. Each
 * method builds a fixed SQL string and logs it through Manager.WriteLog. It then branches on
 * Manager.DBType: 0 uses OleDb, 1 uses SqlClient, and any other value skips both and returns the
 * method's initial value. Most methods open a fresh connection from _ConnString inside a using
 * block. getBRefPath and ResetMarkedFiles instead reuse the shared oleDB or sqlConn fields, open
 * them if needed and leave them open after success. Errors inside the queries are caught and
 * turned into a fallback result.
 */
using System;
using System.Collections;
using System.Data;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Text;

using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting;

using Dart.PowerTCP.Ftp;
using Restore.UIControls;

namespace JalriLin {
    public partial class jalriLin : System.Windows.Forms.Form {

        // drops a view
        private void DeleteQuery(string sQuery) {
            // The view name is appended as given after "DROP VIEW ", so sQuery "V1" runs "DROP
            // VIEW V1" with no brackets or quoting added. The caller must therefore pass a name
            // already valid for the target database. A failed drop, such as a view that does not
            // exist, is swallowed by the inner catch without a log entry.
            try {
                Manager.WriteLog("CALLING DeleteQuery()...");
                sQuery = "DROP VIEW " + sQuery;
                Manager.WriteLog("QUERY - " + sQuery);
                // DBType 0 runs the statement through OleDb and 1 through SqlClient; any other
                // value runs nothing and the method simply returns.
                if (Manager.DBType == 0) {
                    try {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            cmd.ExecuteNonQuery();
                            conn.Close();
                            cmd = null;
                        }
                    }
                    catch (Exception ex) {
                        // The using block has already disposed the per-call connection; this
                        // closes the shared oleDB field instead, which methods that reuse oleDB
                        // reopen by checking its State.
                        oleDB.Close();
                    }
                }
                else if (Manager.DBType == 1) {
                    try {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmdDeleteSP = new SqlCommand(sQuery, conn);
                            conn.Open();
                            cmdDeleteSP.ExecuteNonQuery();
                            conn.Close();
                            cmdDeleteSP = null;
                        }
                    }
                    catch (Exception ex) {
                        // Same pattern for SqlClient: the shared sqlConn field is closed, not the
                        // local connection.
                        sqlConn.Close();
                    }
                }
            }
            catch (Exception exc) {
                Manager.WriteLog("ERROR in DeleteQuery() - " + exc.Message.ToString());
                // Reached only by exceptions thrown outside the inner try blocks; it logs, then
                // closes the shared oleDB whatever DBType is.
                oleDB.Close();
            }
        }

        /// <summary>
        /// Looks up the numeric ID of the set whose Name equals strBackupSet. It returns 0 when no
        /// row matches, the query fails or DBType is neither 0 nor 1. The name goes in as a command
        /// parameter rather than being spliced into the SQL text, and a null name is sent as an
        /// empty string. If several rows share a name, the loop keeps the ID of the last row read.
        /// </summary>
        private int getBackupSetID(string strBackupSet) {
            Manager.WriteLog("CALLING getBackupSetID()...");
            int intSetID = 0;
            string sQuery = "";

            sQuery = "Select [ID] FROM SetNames WHERE Name=@Name";
            Manager.WriteLog("QUERY - " + sQuery);
            try {
                if (Manager.DBType == 0) {
                    try {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(sQuery, conn);
                            cmd.Parameters.AddWithValue("@Name", strBackupSet ?? "");
                            conn.Open();
                            OleDbDataReader oleDbReader = cmd.ExecuteReader();
                            while (oleDbReader.Read()) {
                                // GetInt32 needs the ID column to hold a 32-bit integer; any other
                                // type throws, the catch logs it, and the method returns whatever
                                // was read before, 0 on the first row.
                                intSetID = oleDbReader.GetInt32(0);
                            }
                            oleDbReader.Close();
                            conn.Close();
                            oleDbReader = null;
                            cmd = null;
                        }

                    }
                    catch (Exception exc) {
                        Manager.WriteLog("ERROR in getBackupSetID() - " + exc.Message.ToString());
                    }

                }
                else if (Manager.DBType == 1) {
                    try {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            cmd.Parameters.AddWithValue("@Name", strBackupSet ?? "");
                            conn.Open();
                            SqlDataReader sqlReader = cmd.ExecuteReader();
                            while (sqlReader.Read()) {
                                intSetID = sqlReader.GetInt32(0);
                            }
                            sqlReader.Close();
                            conn.Close();
                            sqlReader = null;
                            cmd = null;
                        }
                    }
                    catch (Exception exc) {
                        Manager.WriteLog("ERROR in getBackupSetID() - " + exc.Message.ToString());
                    }
                }
            }
            catch (Exception exc) {
                Manager.WriteLog("ERROR in getBackupSetID() - " + exc.Message.ToString());
            }

            return intSetID;
        }


        /// <summary>
        /// Reads PatchRefPath from Preferences over the form's shared connection rather than a new
        /// one, opening it if it is not open. After a successful read the connection stays open for
        /// later callers. An empty table returns null. Any error returns the fixed fallback path
        /// and closes the shared connection.
        /// </summary>
        private string getBRefPath() {
            Manager.WriteLog("CALLING getBRefPath()...");
            string strReturnValue = null;
            string sQuery = "";

            sQuery = "Select PatchRefPath FROM Preferences";
            Manager.WriteLog("QUERY - " + sQuery);
            try {
                if (Manager.DBType == 0) {
                    OleDbCommand cmd = new OleDbCommand();
                    try {
                        cmd.Connection = oleDB;
                        if (oleDB.State != ConnectionState.Open) oleDB.Open();
                        cmd.CommandText = sQuery;

                        OleDbDataReader oleReader = cmd.ExecuteReader();
                        while (oleReader.Read()) {
                            // GetString throws on a NULL column, so a NULL PatchRefPath lands in
                            // the catch and yields the fallback path, not null; with several rows
                            // the last one read wins.
                            strReturnValue = oleReader.GetString(0);
                        }
                        oleReader.Close();
                    }
                    catch (Exception exc) {
                        // Closing oleDB here means the next method that uses the shared connection
                        // finds it closed and reopens it.
                        strReturnValue = "C:\\Temp\\Rbackup\\BitBackup";
                        cmd = null;
                        oleDB.Close();
                        Manager.WriteLog("ERROR in getBRefPath() - " + exc.Message.ToString());
                    }
                }
                else if (Manager.DBType == 1) {
                    SqlCommand cmd = new SqlCommand();
                    try {
                        // This branch opens the shared connection before attaching it, the OleDb
                        // branch attaches first; either order works because the connection only
                        // has to be open when ExecuteReader runs.
                        if (sqlConn.State!=ConnectionState.Open) {
                            sqlConn.Open();
                        }
                        cmd.Connection = sqlConn;
                        cmd.CommandText = sQuery;
                        SqlDataReader sqlReader = cmd.ExecuteReader();
                        while (sqlReader.Read()) {
                            strReturnValue = sqlReader.GetString(0);
                        }
                        sqlReader.Close();
                    }
                    catch (Exception exc) {
                        strReturnValue = "C:\\Temp\\Rbackup\\BitBackup";
                        cmd = null;
                        sqlConn.Close();
                        Manager.WriteLog("ERROR in getBRefPath() - " + exc.Message.ToString());
                    }
                }
            }
            catch (Exception exc) {
                Manager.WriteLog("ERROR in getBRefPath() - " + exc.Message.ToString());
                strReturnValue = "C:\\Temp\\Rbackup\\BitBackup";
            }
            return strReturnValue;
        }

        /// <summary>
        /// Returns BackupLoc from Schedules. The query has no WHERE or ORDER BY and the loop
        /// overwrites the result, so with several schedules the value comes from whichever row the
        /// database returns last. No rows gives null, while a failure gives an empty string, so
        /// callers can tell the two apart.
        /// </summary>
        private string getBackupLoc() {
            Manager.WriteLog("CALLING getBackupLoc()...");
            string strReturnValue = null;
            string sQuery = "";

            sQuery = "Select BackupLoc FROM Schedules";
            Manager.WriteLog("QUERY - " + sQuery);
            try {
                if (Manager.DBType == 0) {
                    try {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            OleDbDataReader oleDbReader = cmd.ExecuteReader();
                            while (oleDbReader.Read()) {
                                strReturnValue = oleDbReader.GetString(0);
                            }
                            oleDbReader.Close();
                            conn.Close();
                            oleDbReader = null;
                            cmd = null;
                        }
                    }
                    catch (Exception exc) {
                        // An empty string, not null and not a path, marks a failed read in this
                        // method.
                        strReturnValue = "";
                        Manager.WriteLog("ERROR in getBackupLoc() - " + exc.Message.ToString());
                    }
                }
                else if (Manager.DBType == 1) {
                    try {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            conn.Open();
                            SqlDataReader sqlReader = cmd.ExecuteReader();
                            while (sqlReader.Read()) {
                                strReturnValue = sqlReader.GetString(0);
                            }
                            sqlReader.Close();
                            conn.Close();
                            sqlReader = null;
                            cmd = null;
                        }
                    }
                    catch (Exception exc) {
                        strReturnValue = "";
                        Manager.WriteLog("ERROR in getBackupLoc() - " + exc.Message.ToString());
                    }
                }
            }
            catch (Exception exc) {
                strReturnValue = "";
                Manager.WriteLog("ERROR in getBackupLoc() - " + exc.Message.ToString());
            }
            return strReturnValue;
        }

        /// <summary>
        /// Works like getBackupLoc but reads TempPath from Preferences. A failure, including a NULL
        /// TempPath that makes GetString throw, returns a fixed fallback path. An empty table still
        /// returns null.
        /// </summary>
        private string getRefPath() {
            Manager.WriteLog("CALLING getRefPath()...");
            string strReturnValue = null;
            string sQuery = "";

            sQuery = "Select TempPath FROM Preferences";
            Manager.WriteLog("QUERY - " + sQuery);
            try {
                if (Manager.DBType == 0) {
                    try {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            OleDbDataReader oleDbReader = cmd.ExecuteReader();
                            while (oleDbReader.Read()) {
                                strReturnValue = oleDbReader.GetString(0);
                            }
                            oleDbReader.Close();
                            conn.Close();
                            oleDbReader = null;
                            cmd = null;
                        }
                    }
                    catch (Exception exc) {
                        // This fallback is the parent folder of the one getBRefPath falls back to.
                        strReturnValue = "C:\\Temp\\Rbackup";
                        Manager.WriteLog("ERROR in getRefPath() - " + exc.Message.ToString());
                    }
                }
                else if (Manager.DBType == 1) {
                    try {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            conn.Open();
                            SqlDataReader sqlReader = cmd.ExecuteReader();
                            while (sqlReader.Read()) {
                                strReturnValue = sqlReader.GetString(0);
                            }
                            sqlReader.Close();
                            conn.Close();
                            sqlReader = null;
                            cmd = null;
                        }
                    }
                    catch (Exception exc) {
                        strReturnValue = "C:\\Temp\\Rbackup";
                        Manager.WriteLog("ERROR in getRefPath() - " + exc.Message.ToString());
                    }
                }
            }
            catch (Exception exc) {
                strReturnValue = "C:\\Temp\\Rbackup";
                Manager.WriteLog("ERROR in getRefPath() - " + exc.Message.ToString());
            }
            return strReturnValue;
        }

        //bLeast = TRUE....GET LEAST DATE
        //bLeast = FALSE....GET GREATEST DATE
        private DateTime getBackupDate(bool bLeast) {
            Manager.WriteLog("CALLING getBackupDate()...");
            DateTime sDateReturned;
            sDateReturned = new DateTime();
            string sQuery = "";

            // The two branches read different columns, the earliest StartTimeStamp versus the
            // latest DateStamp, so a least/greatest pair does not span one column's range.
            if (bLeast) {
                sQuery = "Select Min(StartTimeStamp) FROM BackupAudit";
            }
            else {
                sQuery = "Select Max(DateStamp) FROM BackupAudit";
            }
            Manager.WriteLog("QUERY - " + sQuery);
            // A MIN or MAX query always returns one row. On an empty BackupAudit table that row
            // holds NULL, so GetDateTime throws and the catch returns the current time. If DBType
            // is outside 0 and 1, neither branch runs and default(DateTime) comes back.
            try {
                if (Manager.DBType == 0) {
                    try {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            OleDbDataReader oleDbReader = cmd.ExecuteReader();
                            while (oleDbReader.Read()) {
                                sDateReturned = oleDbReader.GetDateTime(0);
                            }
                            oleDbReader.Close();
                            conn.Close();
                            oleDbReader = null;
                            cmd = null;
                        }
                    }
                    catch (Exception exc) {
                        Manager.WriteLog("ERROR in getBackupDate() - " + exc.Message.ToString());
                        sDateReturned = System.DateTime.Now;
                    }
                }
                else if (Manager.DBType == 1) {
                    try {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            conn.Open();
                            SqlDataReader sqlReader = cmd.ExecuteReader();
                            while (sqlReader.Read()) {
                                sDateReturned = sqlReader.GetDateTime(0);
                            }
                            sqlReader.Close();
                            conn.Close();
                            sqlReader = null;
                            cmd = null;
                        }
                    }
                    catch (Exception exc) {
                        Manager.WriteLog("ERROR in getBackupDate() - " + exc.Message.ToString());
                        sDateReturned = System.DateTime.Now;
                    }
                }
            }
            catch (Exception exc) {
                Manager.WriteLog("ERROR in getBackupDate() - " + exc.Message.ToString());
                sDateReturned = System.DateTime.Now;
            }
            return sDateReturned;
        }


        /// <summary>
        /// Reports whether any catalog row has its Delete flag at -1, the value this file treats as
        /// marked; ResetMarkedFiles and ResetMarkedFile set it back to 0. A failure reports false,
        /// which looks the same as nothing being marked.
        /// </summary>
        private bool MarkedForRestore() {
            Manager.WriteLog("CALLING MarkedForRestore()...");
            bool bResult = false;
            string sQuery = "";
            try {
                sQuery = "SELECT Filename From [Catalog] Where [Delete] = -1";
                Manager.WriteLog("QUERY - " + sQuery);
                if (Manager.DBType == 0) {
                    try {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            OleDbDataReader oleDbReader = cmd.ExecuteReader();
                            // HasRows answers the question without reading a row, so the selected
                            // Filename values are never fetched.
                            if (oleDbReader.HasRows) {
                                bResult = true;
                            }
                            oleDbReader.Close();
                            conn.Close();
                            oleDbReader = null;
                            cmd = null;
                        }
                    }
                    catch (Exception exc) {
                        bResult = false;
                        Manager.WriteLog("ERROR in MarkedForRestore() - " + exc.Message.ToString());
                    }
                }
                else if (Manager.DBType == 1) {
                    try {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            conn.Open();
                            SqlDataReader sqlReader = cmd.ExecuteReader();
                            if (sqlReader.HasRows) {
                                bResult = true;
                            }
                            sqlReader.Close();
                            conn.Close();
                            sqlReader = null;
                            cmd = null;
                        }
                    }
                    catch (Exception exc) {
                        bResult = false;
                        Manager.WriteLog("ERROR in MarkedForRestore() - " + exc.Message.ToString());
                    }
                }
            }
            catch (Exception exc) {
                bResult = false;
                Manager.WriteLog("ERROR in MarkedForRestore() - " + exc.Message.ToString());
            }
            return bResult;
        }

        /// <summary>
        /// Clears every mark in one UPDATE over the shared connection, opened here if needed and
        /// left open on success. True means the statement ran, not that any row changed, so it is
        /// also true when nothing was marked. On failure the shared connection is closed and false
        /// is returned with no log entry.
        /// </summary>
        private bool ResetMarkedFiles() {
            Manager.WriteLog("CALLING ResetMarkedFiles()...");
            bool bResult = false;
            string sQuery = "";

            // Only rows at -1 are touched, so other Delete values are left as they are.
            sQuery = "UPDATE [Catalog] Set [Delete] = 0 Where [Delete] = -1";
            Manager.WriteLog("QUERY - " + sQuery);
            try {
                if (Manager.DBType == 0) {
                    OleDbCommand cmd = new OleDbCommand();
                    try {
                        cmd.Connection = oleDB;
                        if (oleDB.State != ConnectionState.Open) oleDB.Open();
                        cmd.CommandText = sQuery;
                        cmd.ExecuteNonQuery();
                        bResult = true;
                    }
                    catch (Exception exc) {
                        oleDB.Close();
                        cmd = null;
                        bResult = false;
                    }
                }
                else if (Manager.DBType == 1) {
                    SqlCommand cmd = new SqlCommand();
                    try {
                        cmd.Connection = sqlConn;
                        if (sqlConn.State != ConnectionState.Open) sqlConn.Open();
                        cmd.CommandText = sQuery;
                        cmd.ExecuteNonQuery();
                        bResult = true;
                    }
                    catch (Exception exc) {
                        sqlConn.Close();
                        cmd = null;
                        bResult = false;
                    }
                }
            }
            catch (Exception exc) {
                bResult = false;
            }
            return bResult;
        }

        /// <summary>
        /// Clears the mark on one catalog row by ID, formatting the long into the SQL text, so
        /// lngFileID 42 gives "... Where [ID] = 42". It returns true once the statement executes,
        /// even if no row has that ID. Failures return false without a log entry.
        /// </summary>
        private bool ResetMarkedFile(long lngFileID) {
            Manager.WriteLog("CALLING ResetMarkedFile()...");
            bool bResult = false;
            string sQuery = "";

            try {
                // A long formats as digits with an optional minus sign, so the value cannot change
                // the shape of the statement.
                sQuery = "UPDATE [Catalog] Set [Delete] = 0 Where [ID] = " + lngFileID.ToString();
                Manager.WriteLog("QUERY - " + sQuery);
                if (Manager.DBType == 0) {
                    try 
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmdDelete = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            cmdDelete.ExecuteNonQuery();
                            bResult = true;
                            conn.Close();
                            cmdDelete = null;
                            bResult = true;
                        }
                    }
                    catch (Exception exc) {
                        bResult = false;
                    }
                }
                else if (Manager.DBType == 1) {
                    try 
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmdDelete = new SqlCommand(sQuery, conn);
                            conn.Open();
                            cmdDelete.ExecuteNonQuery();
                            bResult = true;
                            conn.Close();
                            cmdDelete = null;
                            bResult = true;
                        }
                    }
                    catch (Exception exc) {
                        bResult = false;
                    }
                }
            }
            catch (Exception exc) {
                bResult = false;
            }
            return bResult;
        }

        // returns the names of all backup sets in the catalog
        private ArrayList getBackupsets() {
            Manager.WriteLog("CALLING getBackupsets()...");
            // Names are added as raw objects from GetValue, so a NULL name is stored as
            // DBNull.Value and non-string column types are kept unchanged.
            System.Collections.ArrayList a = new System.Collections.ArrayList();

            string sQuery = "Select [NAME] FROM SetNames";
            Manager.WriteLog("QUERY - " + sQuery);
            try {
                if (Manager.DBType == 0) {
                    try {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            OleDbDataReader oleDbReader = cmd.ExecuteReader();
                            while (oleDbReader.Read()) {
                                a.Add(oleDbReader.GetValue(0));
                            }
                            oleDbReader.Close();
                            conn.Close();
                            oleDbReader = null;
                            cmd = null;
                        }
                    }
                    catch (Exception exc) {
                        // Values added before an error stay in the list, so a failure returns a
                        // partial or empty list, never null.
                        Manager.WriteLog("ERROR in getBackupsets() - " + exc.Message.ToString());
                    }

                }
                else if (Manager.DBType == 1) {
                    try {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            conn.Open();
                            SqlDataReader sqlReader = cmd.ExecuteReader();
                            while (sqlReader.Read()) {
                                a.Add(sqlReader.GetValue(0));
                            }

                            sqlReader.Close();
                            conn.Close();
                            sqlReader = null;
                            cmd = null;
                        }
                    }
                    catch (Exception exc) {
                        Manager.WriteLog("ERROR in getBackupsets() - " + exc.Message.ToString());
                    }
                }
            }
            catch (Exception exc) {
                Manager.WriteLog("ERROR in getBackupsets() - " + exc.Message.ToString());
            }
            return a;
        }

        /// <summary>
        /// Looks up the name of a set from its ID given as a string. It returns "ALL" when no row
        /// matches, the query fails or DBType is unsupported. With duplicate IDs, the last row read
        /// wins.
        /// </summary>
        private string getBackupSetName(string SetID) {
            string sReturn = "ALL";
            Manager.WriteLog("CALLING getBackupSetName()...");
            string sQuery = "";

            // The conversion runs before the try. A non-numeric SetID such as "abc" therefore
            // throws FormatException out of this method, while a null SetID converts to 0. SetID
            // "7" gives WHERE [ID] = 7.
            sQuery = "SELECT [NAME] FROM SetNames WHERE [ID] = " + Convert.ToInt32(SetID).ToString();
            Manager.WriteLog("QUERY - " + sQuery);
            try {
                if (Manager.DBType == 0) {
                    try {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            OleDbDataReader oleDbReader = cmd.ExecuteReader();
                            while (oleDbReader.Read()) {
                                // GetString throws on a NULL name, which the catch turns into
                                // "ALL".
                                sReturn = oleDbReader.GetString(0);
                            }
                            oleDbReader.Close();
                            conn.Close();
                            oleDbReader = null;
                            cmd = null;
                        }
                    }
                    catch (Exception exc) {
                        sReturn = "ALL";
                        Manager.WriteLog("ERROR in getBackupSetName() - " + exc.Message.ToString());
                    }
                }
                else if (Manager.DBType == 1) {
                    try {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            conn.Open();
                            SqlDataReader sqlReader = cmd.ExecuteReader();
                            while (sqlReader.Read()) {
                                sReturn = sqlReader.GetString(0);
                            }
                            sqlReader.Close();
                            conn.Close();
                            sqlReader = null;
                            cmd = null;
                        }

                    }
                    catch (Exception exc) {
                        sReturn = "ALL";
                        Manager.WriteLog("ERROR in getBackupSetName() - " + exc.Message.ToString());
                    }
                }
            }
            catch (Exception exc) {
                sReturn = "ALL";
                Manager.WriteLog("ERROR in getBackupSetName() - " + exc.Message.ToString());
            }
            return sReturn;
        }
    }
}
