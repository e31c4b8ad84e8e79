/*
 * These methods read and update a catalog database for the restore form, through OLE DB when
 * Manager.DBType is 0 or SqlClient when it is 1; any other value runs no query and leaves the
 * starting result. Most of them open a short-lived connection from _ConnString inside a using
 * block. getBRefPath and ResetMarkedFiles instead reuse the form's shared oleDB or sqlConn,
 * calling InitiateConnection when it is not ready, and close it on failure. Exceptions are caught
 * rather than thrown, and most are logged through WriteLog. Each lookup then hands back a fallback
 * value: zero, null, a default path, DateTime.Now, false or an empty list.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.Text;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using Xceed.Zip;
using Xceed.FileSystem;

namespace RBRestoreControl
{
	public partial class rbRestoreControl : System.Windows.Forms.Form
	{
        /// <summary>
        /// Loads every PathID/LongPath pair into the dsLongPaths field rather than returning it.
        /// Callers that resolve long paths need this to have run first.
        /// </summary>
        private void GetLongPaths()
		{			
			Restore.UIControls.Manager.WriteLog("CALLING GetLongPaths()...");
            string strQuery = "";
			try
			{
				strQuery = "Select [PathID], [LongPath] from [LongPaths]";
				Restore.UIControls.Manager.WriteLog("QUERY - " + strQuery);

				// The table is created before the provider branch and stored unconditionally at
				// the end. After a failed query or an unknown DBType, dsLongPaths therefore
				// becomes an empty table (or the rows read so far) instead of staying null.
				System.Data.DataTable oDT = new System.Data.DataTable();
                if (Restore.UIControls.Manager.DBType == 0)
                {
                    try
                    {
                        using (OleDbConnection cn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand oCmd = new OleDbCommand(strQuery, cn);
                            cn.Open();
                            System.Data.OleDb.OleDbDataAdapter oDA = new System.Data.OleDb.OleDbDataAdapter();
                            oDA.SelectCommand= oCmd;
                            // Fill adds columns named after the SELECT list, so readers of
                            // dsLongPaths can index by "PathID" and "LongPath".
                            oDA.Fill(oDT);
                            cn.Close();
                            oDA = null;
                            oCmd = null;
                        }
                    }
                    catch (System.Exception tErr)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in GetLongPaths() - " + tErr.Message.ToString());
                    }
                }
                else if (Restore.UIControls.Manager.DBType == 1)
                {
                    try
                    {
                        using (SqlConnection cn = new SqlConnection(_ConnString))
                        {
                            SqlCommand oCmd = new SqlCommand(strQuery, cn);
                            cn.Open();
                            System.Data.SqlClient.SqlDataAdapter oDA = new System.Data.SqlClient.SqlDataAdapter();
                            oDA.SelectCommand = oCmd;
                            oDA.Fill(oDT);
                            cn.Close();
                            oDA = null;
                            oCmd = null;
                        }
                    }
                    catch (System.Exception tErr)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in GetLongPaths() - " + tErr.Message.ToString());
                    }
                }
                // This runs even when the inner catch has swallowed an error, so the field is
                // replaced on every call.
                dsLongPaths = oDT;
			}
			catch (System.Exception err) 
			{		
				Restore.UIControls.Manager.WriteLog("Error in GetLongPaths() - " + err.Message.ToString());
            }
            finally
            {              
            }
        }

        /// <summary>
        /// Looks up the numeric ID of a backup set by its Name in SetNames. Zero means either no
        /// match or a failed query, so callers cannot tell the two apart.
        /// </summary>
        private int getBackupSetID(string strBackupSet)
        {
            Restore.UIControls.Manager.WriteLog("CALLING getBackupSetID()...");
            int iRetVal = 0;
            string strSQL = "";
            
            // OLE DB binds parameters by position with "?" placeholders. The SqlClient branch
            // below rewrites the same text to a named parameter.
            strSQL = "Select [ID] FROM SetNames WHERE Name=?";            
            Restore.UIControls.Manager.WriteLog("QUERY - " + strSQL);
            try
            {
                if (Restore.UIControls.Manager.DBType == 0)
                {
                    try
                    {
                        using (OleDbConnection cn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(strSQL, cn);
                            // A null set name is sent as an empty string, so the parameter always
                            // carries a value and simply matches no row.
                            cmd.Parameters.AddWithValue("?", strBackupSet ?? "");
                            cn.Open();
                            System.Data.OleDb.OleDbDataReader oData = cmd.ExecuteReader();
                            // If several rows share the name, each read overwrites iRetVal, so the
                            // ID of the last row returned wins.
                            while ((oData.Read()) == true)
                            {
                                // GetInt32 requires the ID column to be a 32-bit integer. Any
                                // other type throws, lands in the catch, and leaves the result at
                                // 0.
                                iRetVal = oData.GetInt32(0);
                            }
                            oData.Close();
                            cn.Close();
                            oData = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception tError)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in getBackupSetID() - " + tError.Message.ToString());
                    }
                }
                else if (Restore.UIControls.Manager.DBType == 1)
                {
                    try
                    {
                        using (SqlConnection cn = new SqlConnection(_ConnString))
                        {
                            // SqlClient does not accept positional "?" markers. Here "Name=?"
                            // becomes "Name=@Name", matching the parameter added next.
                            SqlCommand cmd = new SqlCommand(strSQL.Replace("?", "@Name"), cn);
                            cmd.Parameters.AddWithValue("@Name", strBackupSet ?? "");
                            cn.Open();
                            System.Data.SqlClient.SqlDataReader oData = cmd.ExecuteReader();
                            while ((oData.Read()) == true)
                            {
                                iRetVal = oData.GetInt32(0);
                            }
                            oData.Close();
                            cn.Close();
                            oData = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception tError)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in getBackupSetID() - " + tError.Message.ToString());
                    }
                }
            }
            catch (System.Exception err)
            {
                Restore.UIControls.Manager.WriteLog("Error in getBackupSetID() - " + err.Message.ToString());
            }
            return iRetVal;
        }


        /// <summary>
        /// Reads PatchRefPath from Preferences using the form's shared connection rather than a
        /// private one. On any exception it returns a fixed default folder instead.
        /// </summary>
        private string getBRefPath()
		{
			Restore.UIControls.Manager.WriteLog("CALLING getBRefPath()...");
			// Starts as null, so an empty Preferences table returns null rather than the default
			// path; the default is only set in the catch blocks.
			string strRetVal = null;
            string strSQL = "";
			strSQL = "Select PatchRefPath FROM Preferences";
			Restore.UIControls.Manager.WriteLog("QUERY - " + strSQL);
            try
            {
                if (Restore.UIControls.Manager.DBType == 0)
                {
                    OleDbCommand cmd1 = new OleDbCommand();
                    try
                    {
                        // Reopens the shared connection through InitiateConnection when it is
                        // missing or not open. This lets the method run before or after other code
                        // has closed it.
                        if (oleDB == null || oleDB.State != ConnectionState.Open)
                            InitiateConnection();
                        cmd1.Connection = oleDB;
                        cmd1.CommandText = strSQL;
                        System.Data.OleDb.OleDbDataReader oData = cmd1.ExecuteReader();
                        // With several Preferences rows, the last row's value is returned. A NULL
                        // value makes GetString throw, which switches the result to the default
                        // path.
                        while ((oData.Read()) == true)
                        {
                            strRetVal = oData.GetString(0);
                        }
                        // The reader must be closed before the shared connection can run another
                        // command. On success the connection is deliberately left open for later
                        // callers.
                        oData.Close();
                    }
                    catch (System.Exception tError)
                    {
                        strRetVal = "C:\\Temp\\Rbackup\\BitBackup";
                        cmd1 = null; 
                        // The shared connection is closed after a failure, so the next caller's
                        // state check triggers InitiateConnection again.
                        oleDB.Close();
                        Restore.UIControls.Manager.WriteLog("Error in getBRefPath() - " + tError.Message.ToString());
                    }
                }
                else if (Restore.UIControls.Manager.DBType == 1)
                {
                    SqlCommand cmd1 = new SqlCommand();
                    try
                    {
                        // Same readiness check as the OLE DB branch, applied to sqlConn.
                        if (sqlConn == null || sqlConn.State != ConnectionState.Open)
                            InitiateConnection();
                        cmd1.Connection = sqlConn;
                        cmd1.CommandText = strSQL;
                        System.Data.SqlClient.SqlDataReader oData = cmd1.ExecuteReader();
                        while ((oData.Read()) == true)
                        {
                            strRetVal = oData.GetString(0);
                        }
                        oData.Close();
                    }
                    catch (System.Exception tError)
                    {
                        // The same fixed default is used whichever provider failed. This matches
                        // the outer catch below.
                        strRetVal = "C:\\Temp\\Rbackup\\BitBackup";
                        cmd1 = null;
                        sqlConn.Close();
                        Restore.UIControls.Manager.WriteLog("Error in getBRefPath() - " + tError.Message.ToString());
                    }
                }
            }
            catch (System.Exception err)
            {
                Restore.UIControls.Manager.WriteLog("Error in getBRefPath() - " + err.Message.ToString());
                strRetVal = "C:\\Temp\\Rbackup\\BitBackup";
            }
			return strRetVal;
		}

		/// <summary>
		/// Reads TempPath from Preferences using its own connection built from _ConnString, so the
		/// shared connections are not touched. The fallback on error is a shorter default folder
		/// than the one getBRefPath uses.
		/// </summary>
		private string getRefPath()
		{
			Restore.UIControls.Manager.WriteLog("CALLING getRefPath()...");
			// No rows means null is returned, not the default folder. Only exceptions, including a
			// NULL TempPath, produce "C:\\Temp\\Rbackup".
			string strRetVal=null;
            string strSQL = "";
			strSQL = "Select TempPath FROM Preferences";			
			Restore.UIControls.Manager.WriteLog("QUERY - " + strSQL);
            try
            {
                if (Restore.UIControls.Manager.DBType == 0)
                {
                    try
                    {
                        using (OleDbConnection cn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(strSQL, cn);
                            cn.Open();
                            System.Data.OleDb.OleDbDataReader oData = cmd.ExecuteReader();
                            // Each row overwrites the previous value, so the last row read wins.
                            while ((oData.Read()) == true)
                            {
                                strRetVal = oData.GetString(0);
                            }
                            oData.Close();
                            cn.Close();
                            oData = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception tError)
                    {
                        strRetVal = "C:\\Temp\\Rbackup";
                        Restore.UIControls.Manager.WriteLog("Error in getRefPath() - " + tError.Message.ToString());
                    }
                }
                else if (Restore.UIControls.Manager.DBType == 1)
                {
                    try
                    {
                        using (SqlConnection cn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(strSQL, cn);
                            cn.Open();
                            System.Data.SqlClient.SqlDataReader oData = cmd.ExecuteReader();
                            while ((oData.Read()) == true)
                            {
                                strRetVal = oData.GetString(0);
                            }
                            oData.Close();
                            cn.Close();
                            oData = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception tError)
                    {
                        strRetVal = "C:\\Temp\\Rbackup";
                        Restore.UIControls.Manager.WriteLog("Error in getRefPath() - " + tError.Message.ToString());
                    }
                }
            }
            catch (System.Exception err)
            {
                strRetVal = "C:\\Temp\\Rbackup";
                Restore.UIControls.Manager.WriteLog("Error in getRefPath() - " + err.Message.ToString());
            }
			return strRetVal;
		}

		/// <summary>
		/// Returns the earliest backup start (bLeast true) or the latest backup DateStamp (bLeast
		/// false) recorded in BackupAudit. Note that the two choices read different columns.
		/// </summary>
		private System.DateTime getBackupDate(bool bLeast)
		{
			Restore.UIControls.Manager.WriteLog("CALLING getBackupDate()...");
			System.DateTime dtRetVal;
            // The default DateTime (0001-01-01) is only returned when the aggregate query yields
            // no row at all. An unknown DBType also leaves it unchanged.
            dtRetVal = new System.DateTime();
            string strSQL = "";
			// Passing true selects Min over StartTimeStamp; false selects Max over DateStamp.
			if (bLeast)
				strSQL = "Select Min(StartTimeStamp) FROM BackupAudit";
			else
				strSQL = "Select Max(DateStamp) FROM BackupAudit";
			Restore.UIControls.Manager.WriteLog("QUERY - " + strSQL);
            try
            {
                if (Restore.UIControls.Manager.DBType == 0)
                {
                    try
                    {
                        using (OleDbConnection cn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(strSQL, cn);
                            cn.Open();
                            System.Data.OleDb.OleDbDataReader oData = cmd.ExecuteReader();
                            // An aggregate without GROUP BY always returns one row. On an empty
                            // BackupAudit that row holds NULL, GetDateTime throws, and the catch
                            // substitutes the current time.
                            while ((oData.Read()) == true)
                            {
                                dtRetVal = oData.GetDateTime(0);
                            }
                            oData.Close();
                            cn.Close();
                            oData = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception tError)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in getBackupDate() - " + tError.Message.ToString());
                        // DateTime.Now stands in for any failure, so a caller sees the present
                        // moment rather than an error.
                        dtRetVal = System.DateTime.Now;
                    }
                }
                else if (Restore.UIControls.Manager.DBType == 1)
                {
                    try
                    {
                        using (SqlConnection cn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(strSQL, cn);
                            cn.Open();
                            System.Data.SqlClient.SqlDataReader oData = cmd.ExecuteReader();
                            while ((oData.Read()) == true)
                            {
                                dtRetVal = oData.GetDateTime(0);
                            }
                            oData.Close();
                            cn.Close();
                            oData = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception tError)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in getBackupDate() - " + tError.Message.ToString());
                        dtRetVal = System.DateTime.Now;
                    }
                }
            }
            catch (System.Exception err)
            {
                Restore.UIControls.Manager.WriteLog("Error in getBackupDate() - " + err.Message.ToString());
                dtRetVal = System.DateTime.Now;
            }
			return dtRetVal;
		}

		/// <summary>
		/// Reports whether any Catalog row has Restore set to -1, the value this code uses to mean
		/// marked for restore. Only the presence of rows is tested; no Filename is read.
		/// </summary>
		private bool MarkedForRestore()
		{
			Restore.UIControls.Manager.WriteLog("CALLING MarkedForRestore()...");
			bool bRetVal = false;
			string strSQL="";
            try
            {
                strSQL = "SELECT Filename From [Catalog] Where [Restore]=-1";
                Restore.UIControls.Manager.WriteLog("QUERY - " + strSQL);		
                if (Restore.UIControls.Manager.DBType == 0)
                {
                    try
                    {
                        using (OleDbConnection cn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(strSQL, cn);
                            cn.Open();
                            System.Data.OleDb.OleDbDataReader oData = cmd.ExecuteReader();
                            // HasRows answers without advancing the reader. For example, one
                            // marked row gives true and zero rows gives false.
                            if (oData.HasRows)
                                bRetVal = true;
                            oData.Close();
                            cn.Close();
                            oData = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception tError)
                    {
                        // Any failure reports "nothing marked", which is indistinguishable from a
                        // genuine empty result.
                        bRetVal = false;
                        Restore.UIControls.Manager.WriteLog("Error in MarkedForRestore() - " + tError.Message.ToString());
                    }
                }
                else if (Restore.UIControls.Manager.DBType == 1)
                {
                    try
                    {
                        using (SqlConnection cn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(strSQL, cn);
                            cn.Open();
                            System.Data.SqlClient.SqlDataReader oData = cmd.ExecuteReader();
                            if (oData.HasRows)
                                bRetVal = true;
                            oData.Close();
                            cn.Close();
                            oData = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception tError)
                    {
                        bRetVal = false;
                        Restore.UIControls.Manager.WriteLog("Error in MarkedForRestore() - " + tError.Message.ToString());
                    }
                }
            }
            catch (System.Exception err)
            {
                bRetVal = false;
                Restore.UIControls.Manager.WriteLog("Error in MarkedForRestore() - " + err.Message.ToString());
            }
			return bRetVal;
		}

		/// <summary>
		/// Clears every restore mark at once by setting Restore from -1 to 0, on the shared
		/// connection. Returns true when the UPDATE runs, even if no rows were marked.
		/// </summary>
		private bool ResetMarkedFiles()
		{
			Restore.UIControls.Manager.WriteLog("CALLING ResetMarkedFiles()...");
			bool bRetVal = false;
			string strSQL="";
            try
            {
                strSQL = "UPDATE [Catalog] Set [Restore]=0 Where [Restore]=-1";
                Restore.UIControls.Manager.WriteLog("QUERY - " + strSQL);		
                if (Restore.UIControls.Manager.DBType == 0)
                {
                    OleDbCommand cmd = new OleDbCommand();
                    try
                    {
                        // Two separate checks: first create the connection if missing, then reopen
                        // it if it exists but is not open.
                        if (oleDB == null)
                            InitiateConnection();
                        if (oleDB.State != ConnectionState.Open)
                            InitiateConnection();
                        cmd.Connection = oleDB;
                        cmd.CommandText = strSQL;
                        // The count of affected rows is ignored. Success is judged only by the
                        // statement not throwing.
                        cmd.ExecuteNonQuery();
                        bRetVal = true;
                    }
                    catch (System.Exception)
                    {
                        oleDB.Close();
                        cmd = null;
                        bRetVal = false;
                    }
                }
                else if (Restore.UIControls.Manager.DBType == 1)
                {
                    SqlCommand cmd = new SqlCommand();
                    try
                    {
                        if (sqlConn == null)
                            InitiateConnection();
                        if (sqlConn.State != ConnectionState.Open)
                            InitiateConnection();
                        cmd.Connection = sqlConn;
                        cmd.CommandText = strSQL;
                        cmd.ExecuteNonQuery();
                        bRetVal = true;
                    }
                    catch (System.Exception)
                    {
                        sqlConn.Close();
                        cmd = null;
                        bRetVal = false;
                    }
                }
            }
            catch (System.Exception)
            {
                bRetVal = false;
            }
			return bRetVal;
		}


		/// <summary>
		/// Clears the restore mark on the single Catalog row whose ID matches lngFileID, using a
		/// private connection. Returns true when the UPDATE executes, even if that ID does not
		/// exist.
		/// </summary>
		private bool ResetMarkedFile(long lngFileID)
		{
			Restore.UIControls.Manager.WriteLog("CALLING ResetMarkedFile()...");
			bool bRetVal = false;
			string strSQL="";
            try
            {
                // The numeric ID is concatenated directly into the text. For example, 42 produces
                // "UPDATE [Catalog] Set [Restore]=0 Where ID=42".
                strSQL = "UPDATE [Catalog] Set [Restore]=0 Where ID=" + lngFileID;
                Restore.UIControls.Manager.WriteLog("QUERY - " + strSQL);	
                if (Restore.UIControls.Manager.DBType == 0)
                {
                    try
                    {
                        using (OleDbConnection cn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(strSQL, cn);
                            cn.Open();
                            cmd.ExecuteNonQuery();
                            // The result is set to true before the connection is closed and again
                            // after, so only an exception from Open or ExecuteNonQuery yields
                            // false.
                            bRetVal = true;
                            cn.Close();
                            cmd = null;
                            bRetVal = true;
                        }
                    }
                    catch (System.Exception)
                    {
                        bRetVal = false;
                    }
                }
                else if (Restore.UIControls.Manager.DBType == 1)
                {
                    try
                    {
                        using (SqlConnection cn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(strSQL, cn);
                            cn.Open();
                            cmd.ExecuteNonQuery();
                            bRetVal = true;
                            cn.Close();
                            cmd = null;
                            bRetVal = true;
                        }
                    }
                    catch (System.Exception)
                    {
                        bRetVal = false;
                    }
                }
            }
            catch (System.Exception)
            {
                bRetVal = false;
            }
			return bRetVal;
		}

        /// <summary>
        /// Collects every Name from SetNames, in the order the database returns them, as boxed
        /// values. A failure mid-read keeps the names already added.
        /// </summary>
        private ArrayList getBackupsets()
        {
            Restore.UIControls.Manager.WriteLog("CALLING getBackupsets()...");
            // The list exists before any query runs, so callers always receive a non-null
            // ArrayList; after an error or an unknown DBType it is empty.
            ArrayList arrList = new ArrayList();
            string strSQL = "Select NAME FROM SetNames";
            Restore.UIControls.Manager.WriteLog("QUERY - " + strSQL);
            try
            {
                if (Restore.UIControls.Manager.DBType == 0)
                {
                    try
                    {
                        using (OleDbConnection cn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(strSQL, cn);
                            cn.Open();
                            System.Data.OleDb.OleDbDataReader oData = cmd.ExecuteReader();
                            while ((oData.Read()) == true)
                            {
                                // GetValue returns the column as an object, so a NULL name is
                                // stored as DBNull.Value rather than skipped. Callers casting
                                // entries to string must allow for that.
                                arrList.Add(oData.GetValue(0));
                            }
                            oData.Close();
                            cn.Close();
                            oData = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception tError)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in getBackupsets() - " + tError.Message.ToString());
                    }
                }
                else if (Restore.UIControls.Manager.DBType == 1)
                {
                    
                    try
                    {
                        using (SqlConnection cn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(strSQL, cn);
                            cn.Open();
                            System.Data.SqlClient.SqlDataReader oData = cmd.ExecuteReader();
                            while ((oData.Read()) == true)
                            {
                                arrList.Add(oData.GetValue(0));
                            }
                            oData.Close();
                            cn.Close();
                            oData = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception tError)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in getBackupsets() - " + tError.Message.ToString());
                    }
                }
            }
            catch (System.Exception err)
            {
                Restore.UIControls.Manager.WriteLog("Error in getBackupsets() - " + err.Message.ToString());
            }
            // No sorting or de-duplication is applied; duplicate set names appear as many times as
            // they are stored.
            return arrList;
        }
}
}
