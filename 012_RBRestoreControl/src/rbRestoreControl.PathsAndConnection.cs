/*
 * Provides the restore form's helpers for file-system paths and database access. A restored file
 * gets a name that does not clash with one already in its folder (name(1).ext, name(2).ext and so
 * on), and a nested directory chain is built one level at a time through the long-path API.
 * InitiateConnection fills the shared _ConnString from Manager settings for either an OLE DB .mdb
 * file or SQL Server, and opens the oleDB or sqlConn field to match Manager.DBType.
 * GetLongPaths256, GetTempPath and DeleteQuery each open their own short-lived connection from
 * that _ConnString, so it must be set first; only GetTempPath sets it on demand. Query results are
 * left in the dsLPaths256 and dsTempPath fields.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.IO;


using Xceed.Zip;
using Xceed.FileSystem;


using Microsoft.Win32;

using Restore.UIControls;
using Microsoft.Experimental.IO;


namespace RBRestoreControl
{
	public partial class rbRestoreControl : System.Windows.Forms.Form
	{
		#region Methods -
		/// <summary>
		/// Recursive search for a free name. On a clash it bumps the intFleCNT field, which is not
		/// reset here, and retries. Each retry builds its name from the strFleName field, not from
		/// the parameter. So while strFleName is "a.txt", the tries run a.txt, a(1).txt, a(2).txt
		/// rather than stacking suffixes. The answer comes back through the strFName field: the
		/// innermost call sets it and each level returns it. An empty name returns strFName
		/// unchanged.
		/// </summary>
		private string FileNameCreation(string strFolderName, string strFileName)
		{
			string strFN = null;
			string strName = "";
			string strExtenstion;

			try
			{
				// Dev logging is on when Manager.DevLog is "TRUE" or "SREST", in any letter case.
				// A null DevLog throws here and lands in the catch.
				bDevLog = ((Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "SREST")? true : false);
				if(bDevLog == true)
				{
					Manager.WriteLog("Loading FileNameCreation() start...",3);
				}

				if(string.IsNullOrEmpty(strFileName) == false)
				{
					if(CheckFileAlreayExists(Manager.AppendBS(strFolderName) + strFileName) == true)
					{
						strExtenstion = "";
						strExtenstion = Path.GetExtension(strFleName);
						strName = strFleName.Replace(strExtenstion, "");
						
						intFleCNT++;
						strFName = strName + "("+intFleCNT +")" + strExtenstion;

						FileNameCreation(strFolderName, strFName);
					}
					else
					{
						strFName = strFileName;
						strFN = strFileName;
						return strFN;
					}
                }
			}
			catch(Exception ex)
			{
                if (RBrestoreUI.bDevLog == true)
                {
                    Manager.WriteLog("Error in FileNameCreation() - " + ex.Message.ToString(), 3);
                }
			}
			return strFName;
		}
		
		/// <summary>
		/// Uses the long-path-aware LongPathFile, so full paths longer than the classic Windows
		/// limit are still checked. A null or empty name counts as not existing.
		/// </summary>
		private bool CheckFileAlreayExists(string strFileName)
		{
			if(string.IsNullOrEmpty(strFileName) == true)
			{
				return false;
			}
			if(LongPathFile.Exists(strFileName) == true)
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Creates every directory level of sPat in turn and returns true. It returns false on any
		/// exception. For "C:\A\B" the segments are C:, A, B: step 0 creates "C:\A" and skips
		/// segment 1, then step 2 creates "C:\A\B".
		/// </summary>
		private bool CreateNewDir(string sPat)
		{
			try
			{
				string sNewPath = "";
				string[] arrPath = sPat.Split(Path.DirectorySeparatorChar);
				if(arrPath != null && arrPath.Length > 0)
				{
					// A path with no separator has no level below its root to create, so it
					// succeeds without touching the disk.
					if(arrPath.Length == 1)
					{
						return true;
					}
					for(int i = 0; i < arrPath.Length; i++)
					{
						// Empty segments, from doubled or trailing separators, are skipped.
						if(arrPath[i] != "")
						{
							// The first segment is joined with the second before creating, because
							// a bare drive such as "C:" is not a directory to create. Incrementing
							// i makes the loop skip the segment already used.
							if(i == 0)
							{
								
								sNewPath = Manager.AppendBS(arrPath[0].ToString()) + arrPath[1].ToString();
								LongPathDirectory.Create(sNewPath);
								i++;
							}
							else
							{
								sNewPath = Manager.AppendBS(sNewPath) + arrPath[i].ToString();
								LongPathDirectory.Create(sNewPath);
							}
							
						}
					}
					return true;
				}
				return false;
			}
			catch(Exception ex)
			{
				return false;
			}
		}

        /// <summary>
        /// Path of Bit Backup.
        /// </summary>
        /// <returns></returns>
        private string getPatchRefPath() {
            // Computed once and cached in _sPatchRefPath, so a later change in getBRefPath() is
            // not reflected.
            if (_sPatchRefPath == null)
                _sPatchRefPath = Path.Combine(getBRefPath(), "BitBackup");
            return _sPatchRefPath;
        }

		/// <summary>
		/// Ensures a leading forward slash: "a/b" becomes "/a/b", "/a" stays as it is, and "" stays
		/// "". A null argument passes the empty check, then throws at StartsWith and comes back as
		/// "".
		/// </summary>
		public string FirstSlash(string strA)
		{
			string strName = null;
			try
			{
				if(strA != "")
				{
					if(strA.StartsWith("/"))
						strName = strA;
					else 
						strName = "/" + strA;
				}
				else
					strName = strA;
			}
			catch(Exception ex)
			{
				strName ="";
			}
			return strName;
		}

		private void rbRestoreControl_Load(object sender, System.EventArgs e)
		{		
		}

        private void InitiateConnection()
        {
            Exception ex;

            try
            {
                // Forces Manager.DevLog on, so the connection steps are always written to the log.
                Manager.DevLog = "True";
                Manager.WriteLog("CALLING InitiateConnection(Ctrl)...");

                try
                {
                    Manager.WriteLog("DBType - " + Manager.DBType.ToString());
                    // For OLE DB only the file path is taken, and only if none is set yet. The
                    // connection string itself is built in the fallback below.
                    if (Manager.DBType == 0)
                    {
                        if (_DBPath == null) _DBPath = Manager.DBPath.ToString();
                    }
                    else
                    {
                        Manager.WriteLog("DBServer - " + Manager.DBServer.ToString());
                        Manager.WriteLog("DBName - " + Manager.DBName.ToString());

                        sDBServer = Manager.DBServer.ToString();
                        sDBDatabase = Manager.DBName.ToString();

                        // Built on every call for SQL Server and overwrites any earlier
                        // _ConnString. It uses Windows integrated security, with no user or
                        // password.
                        _ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;";
                    }
                }
                catch (Exception exx)
                {
                    // Failures reading Manager settings are only logged, so the fallback below
                    // still runs.
                    ex = exx;
                    Manager.WriteLog("Error in InitiateConnection() - " + ex.Message.ToString());
                }

                Manager.WriteLog("DBPath - " + Manager.DBPath);
                // The Jet string is built only when the intDBType field is 0, and this field is
                // separate from Manager.DBType. If _ConnString stays null, the ToString below
                // throws and the outer catch logs it, so no connection is opened.
                if (_ConnString == null)
                {
                    if (_DBPath == null) _DBPath = @"C:\Program Files\Remote Backup\backup.mdb";
                    if (intDBType == 0)
                        _ConnString = @"Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                }
                
                Manager.WriteLog("InitiateConnection() _ConnString - " + _ConnString.ToString());
                // The opened connection stays in a field. A DBType other than 0 or 1 opens
                // nothing.
                if (Manager.DBType == 0) //oledb
                {
                    oleDB = new OleDbConnection(_ConnString);
                    oleDB.Open();
                    Manager.WriteLog("oleDB opened.");
                }
                else if (Manager.DBType == 1) //sql
                {
                    sqlConn = new SqlConnection(_ConnString);
                    sqlConn.Open();
                    Manager.WriteLog("sqlConn opened.");
                }
            }
            catch (Exception exx)
            {
                ex = exx;
                Manager.WriteLog("Error in InitiateConnection() - " + ex.Message.ToString());
            }
        }

		/// <summary>
		/// Registry-driven variant. It reads SwitchSQL from a LocalMachine settings key. "TRUE"
		/// selects SQL Server, and any other value selects the .mdb file named by ClientDB. A
		/// missing key or value throws inside the inner try, which logs "ERROR STEP 3" and falls
		/// through to the default .mdb path.
		/// </summary>
		private void InitiateConnection_Old()
		{
			try
			{
				Microsoft.Win32.RegistryKey SubKey;
				Microsoft.Win32.RegistryKey Key;
				Manager.WriteLog("CALLING InitiateConnection(Ctrl)...");
				string sSwitchSQL;
				try
				{
					Key = Microsoft.Win32.Registry.LocalMachine; 
					SubKey = Key.OpenSubKey("Software\\FennoVik, Inc.\\Remote Backup\\Settings");

					sSwitchSQL = SubKey.GetValue("SwitchSQL").ToString();
					
					Manager.WriteLog("sSwitchSQL - " + sSwitchSQL.ToString());
					if(sSwitchSQL.ToUpper() == "TRUE")
					{
						Manager.WriteLog("STEP 1");
						sDBServer = SubKey.GetValue("DBServer").ToString();

						if(string.IsNullOrEmpty(SubKey.GetValue("DBType").ToString()) == true)
							intDBType = 0;
						else
							intDBType = Convert.ToInt32(SubKey.GetValue("DBType").ToString());
						
						sDBDatabase = SubKey.GetValue("DBName").ToString();

						// The values just read from the registry are replaced by fixed ones. Only
						// the fixed server and database reach _ConnString.
						intDBType = 1;
						sDBServer= "DEVHOST-PC\\SQLEXPRESS";
						sDBDatabase = "RBBACKUP";
						Manager.sDEVLOG ="TRUE";
						Manager.DBType = intDBType;
						_ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;";
					
					}
					else
					{
						Manager.WriteLog("STEP 2");
						intDBType = 0;
						Manager.sDEVLOG ="TRUE";
						Manager.DBType = intDBType;
						string sClientDB;
						sClientDB = SubKey.GetValue("ClientDB").ToString();
						_DBPath = Path.Combine(sClientDB, "backup.mdb");
					}
				}
				catch(Exception exx)
				{
					Manager.WriteLog("ERROR STEP 3");
					Manager.WriteLog("Error - " + exx.Message.ToString());
				}
					
					Manager.WriteLog("DBType - " + Manager.DBType.ToString());
					if(_ConnString == null)
					{
						if(_DBPath == null) _DBPath = @"C:\Program Files\Remote Backup\backup.mdb";
						if(intDBType == 0)
							_ConnString = @"Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
					}
					Manager.WriteLog("InitiateConnection() _ConnString - " + _ConnString.ToString());
					if(Manager.DBType == 0) //oledb
					{
						oleDB = new OleDbConnection(_ConnString);
						oleDB.Open();
						Manager.WriteLog("oleDB opened.");
					}
					else if(Manager.DBType == 1) //sql
					{
						sqlConn = new SqlConnection(_ConnString);
						sqlConn.Open();
						Manager.WriteLog("sqlConn opened.");
					}
			}
			catch(Exception ex)
			{
				Manager.WriteLog("Error - " + ex.Message);
			}
		}

		/// <summary>
		/// Returns a new open connection, which the caller owns and must close. It returns null on
		/// any failure, including when _ConnString already holds an OLE DB string that
		/// SqlConnection rejects. SQL login is used when sDBUser is non-empty; otherwise integrated
		/// security is used.
		/// </summary>
		private SqlConnection getSQLConnection()
		{
			try
			{
				if(_ConnString == null)
				{
					if(!(sDBUser == null || sDBUser == ""))
						_ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";User ID=" + sDBUser + ";Password=" + sDBPass + ";";
					else 
						_ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;";
				}

				SqlConnection conn = new SqlConnection(_ConnString);
				conn.Open();
				return conn;
				
			}
			catch(Exception ex)
			{
				return null;
			}
		}

		private void DeleteQuery(string sQuery)
		{
			try
			{
				Manager.WriteLog("CALLING DeleteQuery()...");

				// The argument is the view name. It is placed straight into the DROP VIEW text.
				sQuery = "DROP VIEW " + sQuery;

				Manager.WriteLog("QUERY - " + sQuery); 
				if(Manager.DBType == 0) //oledb
				{	
					try
					{
						using(OleDbConnection conn = new OleDbConnection (_ConnString))
						{
							OleDbCommand cmd = new OleDbCommand(sQuery, conn);
							conn.Open();
							cmd.ExecuteNonQuery();
							conn.Close();
							cmd = null;
						}
					}
					catch(Exception ex)
					{}
				}
				else if(Manager.DBType == 1) //sql
				{	
					SqlCommand cmd = new SqlCommand();
					{
						try
						{
							using(SqlConnection conn = new SqlConnection (_ConnString))
							{
								SqlCommand cmdF = new SqlCommand(sQuery, conn);
								conn.Open();
								cmdF.ExecuteNonQuery();
								conn.Close();
								cmdF = null;
							}
						}
						catch(Exception ex)
						{}
					}
				}
			}
			catch(Exception ex)
			{}
		}

        /// <summary>
        /// True only if every comma-separated piece parses as a long. "4,7" passes. "4,,7", "4,7,"
        /// and an empty string fail. Surrounding spaces are allowed, so "4, 7" passes.
        /// </summary>
        private bool IsNumericIDList(string sIDs)
        {
            if (string.IsNullOrEmpty(sIDs) == true)
            {
                return false;
            }
            long lngID;
            foreach (string sID in sIDs.Split(','))
            {
                if (long.TryParse(sID, out lngID) == false)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Loads catalog rows whose long path is stored in LongPaths256 into dsLPaths256. A set ID
        /// of "0" or "" means any set. An empty category list means any category.
        /// </summary>
        private void GetLongPaths256(string lngSetID, string lngCatID)
        {
            Manager.WriteLog("CALLING GetLongPaths256()...");
            if(Manager.strLPBSID =="")
            {
            }

            string sQuery = "";
            try
            {
                // A new table is made before validation, so rejected input leaves an empty
                // dsLPaths256 rather than earlier results. A null argument throws at Trim and is
                // logged by the outer catch.
                dsLPaths256 = new DataTable();
                if (lngSetID.Trim() == "0") lngSetID = "";

                long lngSetNameID;
                // Both IDs are pasted into the SQL text, so only numeric values are let through.
                // For example, set "0" with categories "4,7" adds "And Cat.ID in (4,7)".
                if ((lngSetID != "" && long.TryParse(lngSetID, out lngSetNameID) == false) || (lngCatID != "" && IsNumericIDList(lngCatID) == false))
                {
                    Manager.WriteLog("Error in GetLongPaths256() - invalid ID value.");
                    return;
                }

                if (lngSetID == "")
                {
                    if(lngCatID == "")
                    {
                        sQuery = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0";
                    }
                    else
                    {
                        sQuery = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0 And Cat.ID in (" + lngCatID + ")";
                    }
                }
                else
                {
                    if (lngCatID == "")
                    {
                        sQuery = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0 And Cat.SetNameID = " + lngSetID;
                    }
                    else
                    {
                        sQuery = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0 And Cat.SetNameID = " + lngSetID + " And Cat.ID in (" + lngCatID + ")";
                    }
                }
                Manager.WriteLog("QUERY - " + sQuery);
                if(Manager.DBType == 0) //oledb
                {	
                    try
                    {
                        using(OleDbConnection conn = new OleDbConnection (_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            OleDbDataAdapter adp = new OleDbDataAdapter();
                            adp.SelectCommand = cmd;
                            adp.Fill(dsLPaths256);
                            conn.Close();
                            adp = null;
                            cmd = null;
                        }
                    }
                    catch(Exception ex)
                    {
						Manager.WriteLog("Error in GetLongPaths256() - " + ex.Message.ToString());
                    }
                }
                else if(Manager.DBType == 1) //sql
                {	
                    try
                    {
                        using(SqlConnection conn = new SqlConnection (_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            conn.Open();
                            SqlDataAdapter adp = new SqlDataAdapter();
                            adp.SelectCommand = cmd;
                            adp.Fill(dsLPaths256);
                            conn.Close();
                            adp = null;
                            cmd = null;
                        }
                    }
                    catch(Exception ex)
                    {
                        Manager.WriteLog("Error in GetLongPaths256() - " + ex.Message.ToString());	
                    }
                }
            }
            catch(Exception ex)
            {
                Manager.WriteLog("Error in GetLongPaths256() - " + ex.Message.ToString());
            }
            finally
            {}
        }

        /// <summary>
        /// Returns the TempPath column of Preferences. If _ConnString is unset it connects first.
        /// The table is empty if the query fails or DBType is neither 0 nor 1.
        /// </summary>
        private DataTable GetTempPath()
        {
            Manager.WriteLog("CALLING GetTempPath()...");
            if (_ConnString == null)
            {
                InitiateConnection();
            }

            string sQuery = "";
            try
            {
                dsTempPath = new DataTable();
                sQuery = "Select [TempPath] from [Preferences]";

                Manager.WriteLog("QUERY - " + sQuery);
                if (Manager.DBType == 0) //oledb
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            OleDbDataAdapter adp = new OleDbDataAdapter();
                            adp.SelectCommand = cmd;
                            adp.Fill(dsTempPath);
                            conn.Close();
                            cmd = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in GetTempPath() - " + ex.Message.ToString());
                    }
                }
                else if (Manager.DBType == 1) //sql
                {
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            conn.Open();
                            SqlDataAdapter adp = new SqlDataAdapter();
                            adp.SelectCommand = cmd;
                            adp.Fill(dsTempPath);
                            conn.Close();
                            cmd = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in GetTempPath() - " + ex.Message.ToString());
                    }
                }
                return dsTempPath;

            }
            catch (Exception ex)
            {
                return dsTempPath;
            }
            finally
            {
            }
        }
		#endregion
    }
}
