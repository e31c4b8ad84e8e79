/*
 * Reads the client temp path from the first row of the Preferences table and stores it in
 * sClientTempPath, choosing OleDb or SqlClient by Manager.DBType. Every query error is logged
 * through Manager.WriteLog and swallowed. The same class also disposes its designer components.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Windows.Forms;

namespace Restore.UIControls
{
    public partial class RestoreUIControl : UserControl
    {
        private void GetClientTempPath()
        {
            Manager.WriteLog("CALLING GetClientTempPath()...");
            // Runs before either branch opens a connection with _ConnString.
            InitiateConnection();
            string sQuery = "";
            DataTable oDT = new DataTable();
            try
            {
                // DBType 0 uses OleDb and 1 uses SQL Server; any other value runs no query and
                // leaves sClientTempPath unchanged.
                sQuery = "SELECT * FROM [Preferences]";
                Manager.WriteLog("QUERY - " + sQuery);

                //Check the database type
                if (Manager.DBType == 0)
                {
                    try
                    {
                        using (OleDbConnection sqlConn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand sqlComm = new OleDbCommand(sQuery, sqlConn);
                            sqlConn.Open();

                            OleDbDataAdapter oDA = new OleDbDataAdapter();
                            oDA.SelectCommand = sqlComm;

                            // Fill loads every row of Preferences, but only the first row's
                            // TempPath is read below.
                            oDA.Fill(oDT);
                            sqlConn.Close();

                            oDA = null;
                            sqlComm = null;
                        }
                        // On an empty table sClientTempPath keeps its earlier value; a DBNull
                        // TempPath becomes an empty string through Convert.ToString.
                        if (oDT != null && oDT.Rows.Count > 0)
                        {
                            sClientTempPath = Convert.ToString(oDT.Rows[0]["TempPath"]);
                        }
                    }
                    catch (Exception ex1)
                    {
                        // The caller gets no signal of failure and sees whatever path was set
                        // before.
                        Manager.WriteLog("Error in GetClientTempPath() - " + ex1.Message.ToString());
                    }
                }
                else if (Manager.DBType == 1)
                {
                    try
                    {
                        // Mirrors the OleDb branch with the SQL Server provider classes.
                        using (SqlConnection sqlConn = new SqlConnection(_ConnString))
                        {
                            SqlCommand sqlComm = new SqlCommand(sQuery, sqlConn);
                            sqlConn.Open();

                            SqlDataAdapter sqlDa = new SqlDataAdapter();
                            sqlDa.SelectCommand = sqlComm;

                            sqlDa.Fill(oDT);
                            sqlConn.Close();

                            sqlDa = null;
                            sqlComm = null;
                        }
                        if (oDT != null && oDT.Rows.Count > 0)
                        {
                            sClientTempPath = Convert.ToString(oDT.Rows[0]["TempPath"]);
                        }
                    }
                    catch (Exception ex1)
                    {
                        Manager.WriteLog("Error in GetClientTempPath() - " + ex1.Message.ToString());
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in GetClientTempPath() - " + ex.Message.ToString());
            }
        }
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                // components is disposed only on an explicit Dispose call, not when disposing is
                // false from a finalizer.
                if (disposing && (components != null))
                {
                    components.Dispose();
                }
                // Sits inside the try, so exceptions from the base disposal are swallowed as well.
                base.Dispose(disposing);
            }
            catch (Exception)
            {
                //do nothing
            }
        }
    }
}
