/*
 * Connects a restore UI control (RBrestoreUI) to a Jet/Access backup catalog database. The
 * constructors choose the catalog file, the temp folder and the root folder, then call
 * UseGivenCatalog and load the window icon. On load, the form fills the UI with backup set names
 * and date bounds from the catalog, and it answers the UI's file-info requests through
 * PopulateRestore. RestoreQuery_old deletes and recreates a chain of saved Access queries, then
 * runs one final SELECT over them. The fields _DBPath, _ConnString and oleDB are shared by these
 * paths, and getConnection builds _ConnString from _DBPath only once.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using System.Diagnostics;

using System.Data.Odbc;
using System.Data;
using System.Data.OleDb;

using Microsoft.Win32;
using System.Security.Cryptography;

using System.Xml.Serialization;

using System.Data.SqlClient;
using Restore.UIControls;
using System.Data.Common;



namespace RBRestoreControl
{
	/// <summary>
	/// Summary description for rbRestoreControl.
	/// </summary>
	public partial class rbRestoreControl : System.Windows.Forms.Form
	{
		#region Variable Declaration Secction
        private SqlConnection sqlConn;
	    private int intDBType = 0;
        private string sDBDatabase = null;
        private string sDBServer = null;
        private string sDBUser = null;
        private string sDBPass = null;
        /// <summary>
        /// Cached OLE DB connection string. While it is null, getConnection builds it from _DBPath
        /// on its next call. Once it is set, later changes to _DBPath no longer change the target.
        /// The ConnectionString setter can replace it directly or reset it to null.
        /// </summary>
        private string _ConnString = null;
        /// <summary>
        /// Connection used by RestoreQuery_old and DoesDBFieldExist. Apart from the DependentFolder
        /// step, RestoreQuery_old runs its commands and readers on it without opening it, so it
        /// must already be open.
        /// </summary>
        private OleDbConnection oleDB;        
		private static string strFName;

        /// <summary>
        /// Also exposed through DBPath. getConnection reads it only while _ConnString is null, but
        /// RestoreQuery_old puts it straight into its ODBC connection string every time.
        /// </summary>
        public string _DBPath = null;		
		private string _sPatchRefPath = null;
		private string _sRefPath = null;
		/// <summary>
		/// Assigned on load from MarkedForRestore.
		/// </summary>
		private bool bResumeRestore = false;
		private string _sRoot = null;		
		private string _sTemp = null;
        /// <summary>
        /// Copied into RBrestoreUI.bLocalRestore at the start of the load handler. The first two
        /// constructors take it from the caller, and the third always sets it to true.
        /// </summary>
        private bool bLocalRestore = false;
        
		private int intFleCNT = 0;


        private System.ComponentModel.IContainer components = null;
		#endregion

        #region Constructors
        /// <summary>
        /// Uses backup.mdb in the application's base directory and leaves _sTemp and _sRoot null.
        /// Any exception from logging, UseGivenCatalog or the icon is swallowed, so the form is
        /// still created with whatever state was set before the failure.
        /// </summary>
        public rbRestoreControl(bool LocalRestore)
		{
			InitializeComponent();		
            bLocalRestore = LocalRestore;
            try
            {
                Manager.WriteLog("calling rbRestoreControl(1)...");

                string strPath = AppDomain.CurrentDomain.BaseDirectory;

                _DBPath = Path.Combine(strPath, "backup.mdb");
                // Called after _DBPath is assigned, so UseGivenCatalog sees the path this
                // constructor chose.
                UseGivenCatalog();

                // The icon is loaded only when rbicon.ico sits next to the executable; otherwise
                // the form keeps its default icon.
                if (File.Exists(Path.Combine(strPath, "rbicon.ico")))
                {

                    Icon icon = new Icon(Path.Combine(strPath, "rbicon.ico"));

                    this.Icon = (icon);
                }

                this.Cursor = Cursors.Arrow;
            }
            catch (Exception)
            {

            }
            // Repeated outside the try so the arrow cursor is set even when an exception skipped
            // the assignment inside it.
            this.Cursor = Cursors.Arrow;
		}
        /// <summary>
        /// Takes the catalog path and temp folder from the caller and the root folder from
        /// Manager.UserRootFolder. strPath is used only to find the icon.
        /// </summary>
        public rbRestoreControl(bool LocalRestore, string strMDB, string strTemp)
        {
            InitializeComponent();
            bLocalRestore = LocalRestore;
            try
            {
                Manager.WriteLog("calling rbRestoreControl(2)...");

                string strPath = AppDomain.CurrentDomain.BaseDirectory;

                
                _DBPath = strMDB;
                _sTemp = strTemp;
                // The root and temp folders are set before UseGivenCatalog runs, so that call can
                // see them.
                _sRoot = Manager.UserRootFolder;
                UseGivenCatalog();

                if (File.Exists(Path.Combine(strPath, "rbicon.ico")))
                {

                    Icon icon = new Icon(Path.Combine(strPath, "rbicon.ico"));

                    this.Icon = (icon);
                }
                
                this.Cursor = Cursors.Arrow;
            }
            catch (Exception)
            {

            }
            this.Cursor = Cursors.Arrow;
        }
        /// <summary>
        /// Takes all three paths from the caller and forces local restore on. Unlike the other
        /// constructors, it sets the cursor only inside the try.
        /// </summary>
        public rbRestoreControl(string strMDB, string strRootPath, string strTemp)
        {
            InitializeComponent();
            try
            {
                Manager.WriteLog("calling rbRestoreControl(3)...");

                bLocalRestore = true;
                _DBPath = strMDB;
                _sRoot = strRootPath;

                _sTemp = strTemp;
                UseGivenCatalog();

                if (File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "rbicon.ico")))
                {

                    Icon icon = new Icon(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "rbicon.ico"));

                    this.Icon = (icon);
                }
                this.Cursor = Cursors.Arrow;
            }
            catch (Exception)
            {

            }
        }
        #endregion

		/// <summary>
		/// Opens and returns a new connection on every call. The caller owns it and must close it.
		/// With both _ConnString and _DBPath null, it falls back to a fixed default path and stores
		/// that in _DBPath. For example, _DBPath "D:\data\backup.mdb" gives the string
		/// "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=D:\data\backup.mdb". On any
		/// failure it shows a message box and returns null, so callers must check for null.
		/// </summary>
		private OleDbConnection getConnection()
		{
			try
			{
				string _ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=";
				OleDbConnection connection;
				if (null == _ConnString)
				{
					if (null == _DBPath)
						_DBPath = "C:\\Program Files\\Remote Backup\\backup.mdb";
					_ConnString = _ConnectionString + _DBPath;

				}

				connection = new OleDbConnection(_ConnString);
				connection.Open();
				return connection;

			}
			catch (Exception e)
			{
				MessageBox.Show("Error in establishing connection to the database " +e.Message); 
				return null;
			}

		}
		
		/// <summary>
		/// Setting this after a connection string has been cached does not move getConnection to
		/// the new file unless ConnectionString is also reset to null.
		/// </summary>
		public string DBPath
		{
			get{return _DBPath;}
			set{_DBPath = value;}
		}
		/// <summary>
		/// Assigning null here makes getConnection rebuild the string from DBPath on its next call.
		/// </summary>
		public string ConnectionString
		{
			get{return _ConnString;}
			set{_ConnString = value;}
		}


		/// <summary>
		/// Handles the UI's request for file details. The list it sends is converted by
		/// PopulateRestore and handed back through UpdateFileDelegate. A null list gets no reply.
		/// </summary>
		private void RBrestoreUI_FileInfoRequested(object sender, FileEventArgs e)
		{
			cRestore ctrlRestore = null;
			cRestore listRestore = e.RestoreList;
			if(null != listRestore)
			{
				ctrlRestore = PopulateRestore(listRestore);
				this.RBrestoreUI.UpdateFileDelegate(ctrlRestore);
			}
		}

		/// <summary>
		/// The order matters here. The local-restore flag reaches the UI first, and "All" is added
		/// before the real set names so it is the first entry. CreateLongPaths256 and
		/// InitiateConnection run before the catalog reads that follow. Any exception stops the
		/// remaining steps and is logged only when bDevLog is on.
		/// </summary>
		private void RBrestoreUI_Load(object sender, EventArgs e)
		{
            Manager.WriteLog("Loading RBrestoreUI_Load()...");
            try
            {
				RBrestoreUI.bLocalRestore = bLocalRestore;

                RBrestoreUI.AddBackupset("All");

                CreateLongPaths256();
                
                InitiateConnection();
                ArrayList listBset = getBackupsets();
                for (int i = 0; i < listBset.Count; i++)
                    RBrestoreUI.AddBackupset(listBset[i].ToString());

                // getBackupDate is called once with true and once with false. Each result goes to
                // both the From and the To picker, paired with the same boolean it was fetched
                // with.
                DateTime maxDateFrom = getBackupDate(true);
                DateTime maxDateTo = getBackupDate(false);

                RBrestoreUI.FromDate(maxDateFrom, true);
                RBrestoreUI.FromDate(maxDateTo, false);
                RBrestoreUI.ToDate(maxDateFrom, true);
                RBrestoreUI.ToDate(maxDateTo, false);

                this.bResumeRestore = MarkedForRestore();
                bResumeRestore = false;
                if (bResumeRestore)
                {
                    // Yes reloads the marked rows through the "-1" mask, which RestoreQuery_old
                    // treats as "Restore = -1". No clears the marks through ResetMarkedFiles.
                    if (MessageBox.Show("You have some files marked for Restore, Do you want to load those files?", "Resume Restore", MessageBoxButtons.YesNo) == DialogResult.Yes)
                    {
                        RBrestoreUI.SearchFiles("-1", 0); //Find All Files for which Restore was marked
                    }
                    else
                    {
                        ResetMarkedFiles();
                    }
                }
            }
            catch (Exception ex)
            {
                //Logging failure only in Debug mode
                if (RBrestoreUI.bDevLog)
                    Manager.WriteLog("Error in RBrestoreUI_Load() - " + ex.Message.ToString(), 3);
            }

		}

		/// <summary>
		/// Closing the form is the whole response to the UI's cancel event.
		/// </summary>
		private void RBrestoreUI_Cancel(object sender, EventArgs e)
		{
			this.Close();
		}

		/// <summary>
		/// Returns an open reader on oleDB, or null after showing a message if the final query
		/// failed. The caller must close the reader. A lngSetID of 0 means every set. When
		/// bLatestOnly is true, only one row per OrigName is kept. sMask holds name patterns
		/// separated by semicolons, and "-1" selects rows marked for restore. Dates apply only when
		/// bAllDate is false, in a mode chosen by sDateSearch.
		/// </summary>
		private OleDbDataReader RestoreQuery_old(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch)
		{
			int i;
			string sCmd = null;
			string sQry = null;
			string sWhereCondn = null;
			string sExtnSrchStr = null;
			string sNameSearchString = null;
			string sSrchType = null;
			string sLatestQry = null;
			OleDbCommand cmd = new OleDbCommand();
			OleDbDataReader reader = null;
			string sDateSrchStr = null;
			string strCmd = null;

			// Starts as WHERE and becomes AND after the first date condition, so qryGetLatest gets
			// a single WHERE keyword.
			string sWhereCondnPrefix = " WHERE"; //" AND or WHERE"
			string sCond = null;
			string sCur = null;

			// Dates are written as Jet #...# literals in en-US form, month before day, whatever
			// the machine's culture is.
			System.Globalization.CultureInfo culture = new System.Globalization.CultureInfo("en-US");

            try
            {
                // The saved queries below select Catalog.DependentFolder, so the column is added
                // to older catalogs that lack it. Any error in this check or in the ALTER is
                // ignored.
                bool dependentFolderExist = DoesDBFieldExist("Catalog", "DependentFolder", oleDB);
                if (!dependentFolderExist)
                {
                    oleDB.Close();
                    oleDB.Open();
                    cmd.Connection = oleDB;                    
                    sCmd = "ALTER TABLE [Catalog] ADD COLUMN [DependentFolder] TEXT(255)";
                    cmd.CommandText = sCmd;
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex1)
            {

            }
			// Reads the existing FullCatalog query without rebuilding anything. Jet stores a true
			// Yes/No value as -1, so this returns rows marked for restore.
			if (sMask == "-1")
			{
				try
				{
					cmd.Connection = oleDB;
					cmd.CommandText = "SELECT * FROM FullCatalog WHERE Restore=-1";

					reader = cmd.ExecuteReader();
				}
				catch(Exception e)
				{
					MessageBox.Show("Error in Restore File Selection , Error:" + e.Message + " in RestoreQuery(Mask:-1)");
				}
			}
			else
			{
				try
				{
                    // FullCatalog is recreated through a separate ODBC connection to the same
                    // file, and any failure is ignored. The RIGHT JOIN keeps catalog rows that
                    // have no long path, and OrigName falls back to Filename for them.
                    OdbcConnection odbcConn = new OdbcConnection("Driver={Microsoft Access Driver (*.mdb)};Dbq=" + _DBPath + ";Uid=Admin;Pwd=;");

					odbcConn.Open();
					System.Data.Odbc.OdbcCommand cmdOld = new OdbcCommand();
					cmdOld.Connection = odbcConn;

					// A saved query is deleted before each CREATE PROC because creating one under
					// an existing name fails.
					strCmd = "FullCatalog";
					DeleteQuery(strCmd);
								                    

					sCmd = "CREATE PROC FullCatalog AS ";
					sQry = "SELECT Catalog.ID, Catalog.DateStamp, Catalog.SetNameID, Catalog.Extension, Catalog.[File], Catalog.[Restore], Catalog.Status, Catalog.Attributes, Catalog.Filename, Catalog.StoreMethod, Catalog.StoreName, Catalog.LongPathID, Catalog.OrigSize, Catalog.PrepSize, Catalog.TrfResult, Catalog.PrepResult, Catalog.Patch, Catalog.FullPFolder, LongPaths.LongPath, IIf(IsNull([LongPath]),[Filename],[LongPath]) AS OrigName, SetNames.Name AS SetName, Catalog.SubFolder, Catalog.EncryptMethod, Catalog.Plugin, Catalog.ModifiedDate, Catalog.PatchName, Catalog.DependentFolder ";
					sQry += "FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [Catalog] ON LongPaths.PathID = Catalog.LongPathID) ON SetNames.ID = Catalog.SetNameID";
					sCmd += sQry;
				
					cmdOld.CommandText = sCmd;
					cmdOld.ExecuteNonQuery();

					odbcConn.Close();

				}
				catch(Exception e)
				{
				}



				// Both "latest" queries are dropped before their sources are rebuilt; errors, such
				// as a missing query, are ignored.
				try
				{
					DeleteQuery("qryGetLatestBySet");
					DeleteQuery("qryGetLatest");
				}
				catch(Exception e)
				{
				}

				try
				{
					cmd.Connection = oleDB;
				
					// An unfiltered FullCatalogBySet is created first so that qryGetLatestBySet,
					// which names it, can be created next. Errors are kept in a local variable and
					// otherwise ignored.
					strCmd = "FullCatalogBySet";
					DeleteQuery(strCmd);

                    try
                    {
                        sCmd = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IIF(IsNull(LongPaths.[LongPath]),FullCatalog.[Filename],LongPaths.[LongPath]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder ";
                        sCmd += "FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID;";


                        cmd.CommandText = "CREATE PROC FullCatalogBySet AS " + sCmd;
                        cmd.ExecuteNonQuery();
                    }
                    catch (Exception e1)
                    {
                        string sExceptn = e1.Message;
                    }

					// Returns one row per OrigName. Max(DateStamp) and Max(ID) are separate
					// aggregates, so ID is the highest ID for that name, which need not be the row
					// holding the latest date.
					cmd.CommandText = "CREATE PROC qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.ID) AS ID From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName;";
					cmd.ExecuteNonQuery();

					// Same grouping as qryGetLatestBySet, but over FullCatalog and limited by the
					// date conditions added below.
					sLatestQry = "CREATE PROC qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";

					if (!bAllDate)
					{
						if (sDateSearch == "Before Date")
						{
							// Before Date uses only dtFrom, as an inclusive upper bound.
							sLatestQry = sLatestQry + sWhereCondnPrefix + " FullCatalog.DateStamp <= #" + dtFrom.ToString(culture) + "# ";
							sWhereCondnPrefix = " AND";
						}
						else
						{
							// DateTime.ToString does not return null, so every mode other than
							// Before Date gets dtFrom as an inclusive lower bound.
							if (dtFrom.ToString() != null)
							{
								sLatestQry = sLatestQry + sWhereCondnPrefix + " FullCatalog.DateStamp >= #" + dtFrom.ToString(culture) + "# ";
								sWhereCondnPrefix = " AND";
							}
							if (sDateSearch == "Between Dates")
							{
								if (dtTo.ToString() != null)													
									sLatestQry = sLatestQry + sWhereCondnPrefix + " FullCatalog.DateStamp <= #" + dtTo.ToString(culture) + "# ";								
							}
							else if (sDateSearch == "On Date")
							{
								// On Date sets the upper bound to dtFrom plus one day. With dtFrom
								// at midnight, the window covers that whole day and the following
								// midnight, inclusive. A dtFrom with a time of day shifts the
								// window by the same amount.
								dtTo = dtFrom.AddDays(1);
								sLatestQry = sLatestQry + sWhereCondnPrefix + " FullCatalog.DateStamp <= #" + dtTo.ToString(culture) + "# ";
								sWhereCondnPrefix = " AND";
							}
						}
					}

					sLatestQry = sLatestQry + " GROUP BY FullCatalog.OrigName";

					cmd.CommandText = sLatestQry;
					cmd.ExecuteNonQuery();

					// Latest-only with no set builds FullCatalogLatest. With a set, it rebuilds
					// FullCatalogBySet with a set filter and then builds FullCatalogLatestBySet on
					// top of it. strCmd ends up naming the query the final SELECT reads.
					if(bLatestOnly)
					{
						if(lngSetID == 0)
						{
							strCmd = "FullCatalogLatest";
							DeleteQuery(strCmd);

							// Joins FullCatalog to qryGetLatest on ID to keep one row per name,
							// and only rows with Status 2. First() collapses the remaining columns
							// per OrigName, and the result is ordered newest first.
							sCmd = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
							sCmd += "First(FullCatalog.ID) AS ID, First(FullCatalog.SetNameID) AS SetNameID, First(FullCatalog.Extension) AS Extension, ";
							sCmd += "First(FullCatalog.File) AS File, First(FullCatalog.Restore) AS Restore, First(FullCatalog.OrigSize) AS OrigSize, First(FullCatalog.Status) AS Status, ";
							sCmd += "First(FullCatalog.PrepSize) AS PrepSize, First(FullCatalog.Attributes) AS Attributes, First(FullCatalog.Filename) AS Filename, ";
							sCmd += "First(FullCatalog.StoreMethod) AS StoreMethod, First(FullCatalog.StoreName) AS StoreName, ";
							sCmd += "First(FullCatalog.LongPathID) AS LongPathID, First(FullCatalog.SetName) AS SetName, First(FullCatalog.SubFolder) AS SubFolder, First(FullCatalog.FullPFolder) AS FullPFolder, ";
							sCmd += "First(FullCatalog.Plugin) AS Plugin, First(FullCatalog.PatchName) AS PatchName,  First(FullCatalog.DependentFolder) AS DependentFolder, First(FullCatalog.Patch) AS Patch, First(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
							sCmd += "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
							if (!bAllDate)
							{
								if (sDateSearch == "Before Date")
								{
									sCmd = sCmd + "AND FullCatalog.DateStamp <= #" + dtFrom.ToString(culture) + "# ";
								}
								else
								{
									if (dtFrom.ToString() != null)
										sCmd = sCmd + "AND FullCatalog.DateStamp >= #" + dtFrom.ToString(culture) + "# ";
									if (sDateSearch == "Between Dates")
									{
										if (dtTo.ToString() != null)
											sCmd = sCmd + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(culture) + "# ";
									}
									else if (sDateSearch == "On Date")
									{
										dtTo = dtFrom.AddDays(1);
										sCmd = sCmd + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(culture) + "# ";
									}
								}
							}

							sCmd += "GROUP BY FullCatalog.OrigName ORDER BY First(FullCatalog.DateStamp) DESC, First(FullCatalog.ID) DESC;";

							cmd.CommandText = "CREATE PROC " + strCmd + " AS " + sCmd;
							cmd.ExecuteNonQuery();
						}
						else
						{
							// FullCatalogBySet is rebuilt here, this time restricted to the chosen
							// set and dates.
							strCmd = "FullCatalogBySet";
							DeleteQuery(strCmd);

                            sCmd = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.File, FullCatalog.Restore, FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IIf(IsNull([LongPaths.LongPath]),[FullCatalog.Filename],[LongPaths.LongPath]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder ";
                            sCmd += "FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID;";

							// Cuts the statement at its terminating semicolon so a WHERE clause
							// can be appended.
							i = sCmd.IndexOf(';');
							if(i == 0)
								i = sCmd.Length ;
							// sExtnSrchStr is still null at this point, so the set-ID filter is
							// the branch that runs.
							if(sExtnSrchStr != null)
								sCmd = sCmd.Substring(0 , i ) + " WHERE FullCatalog.Extension " + sExtnSrchStr;
							else
								sCmd = sCmd.Substring(0 , i ) + " WHERE FullCatalog.SetNameID = " + lngSetID + " ";

							if (!bAllDate)
							{
								if (sDateSearch == "Before Date")
								{
									sCmd = sCmd + "AND FullCatalog.DateStamp <= #" + dtFrom.ToString(culture) + "# ";
								}
								else
								{
									if (dtFrom.ToString() != null)
										sCmd = sCmd + "AND FullCatalog.DateStamp >= #" + dtFrom.ToString(culture) + "# ";
									if (sDateSearch == "Between Dates")
									{
										if (dtTo.ToString() != null)
											sCmd = sCmd + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(culture) + "# ";
									}
									else if (sDateSearch == "On Date")
									{
										dtTo = dtFrom.AddDays(1);
										sCmd = sCmd + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(culture) + "# ";
									}
								}
							}

							cmd.CommandText = "CREATE PROC " + strCmd + " AS " + sCmd;
							cmd.ExecuteNonQuery();

							strCmd = "FullCatalogLatestBySet";
							// Joins the filtered FullCatalogBySet with qryGetLatestBySet, which
							// refers to FullCatalogBySet by name, and keeps only rows with Status
							// 2.
							sCmd = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
							sCmd += "First(FullCatalogBySet.ID) AS ID, First(FullCatalogBySet.SetNameID) AS SetNameID, ";
							sCmd += "First(FullCatalogBySet.Extension) AS Extension, First(FullCatalogBySet.OrigSize) AS OrigSize, First(FullCatalogBySet.File) AS File, ";
							sCmd += "First(FullCatalogBySet.PrepSize) AS PrepSize, First(FullCatalogBySet.Restore) AS Restore, First(FullCatalogBySet.Status) AS Status, ";
							sCmd += "First(FullCatalogBySet.Attributes) AS Attributes, First(FullCatalogBySet.Filename) AS Filename, ";
							sCmd += "First(FullCatalogBySet.StoreMethod) AS StoreMethod, First(FullCatalogBySet.StoreName) AS StoreName, ";
							sCmd += "First(FullCatalogBySet.LongPathID) AS LongPathID, First(FullCatalogBySet.SetName) AS SetName, First(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
							sCmd += "First(FullCatalogBySet.Plugin) AS Plugin, First(FullCatalogBySet.PatchName) AS PatchName, First(FullCatalogBySet.DependentFolder) AS DependentFolder, First(FullCatalogBySet.Patch) AS Patch, First(FullCatalogBySet.SubFolder) AS SubFolder, First(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";
							sCmd += "From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID WHERE FullCatalogBySet.Status = 2 ";
							sCmd += "GROUP BY FullCatalogBySet.OrigName ORDER BY First(FullCatalogBySet.DateStamp) DESC;";
							DeleteQuery(strCmd);

							cmd.CommandText = "CREATE PROC " + strCmd + " AS " + sCmd;
							// A failure here is ignored. The final SELECT against
							// FullCatalogLatestBySet then fails instead and shows its own message.
							try
							{
								cmd.ExecuteNonQuery();
							}
							catch(Exception)
							{
							}
						
							strCmd = "FullCatalogLatestBySet";

						}					
					}
					else
					{
						// Without latest-only, the final query reads FullCatalog directly. Each
						// date condition starts with " AND" so it can be appended after the WHERE
						// that is built below.
						strCmd = "FullCatalog";
						if (!bAllDate)
						{
							if (sDateSearch == "Before Date")
							{
								sDateSrchStr = " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(culture) + "# ";
							}
							else
							{
								if (dtFrom.ToString() != null)
									sDateSrchStr = " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(culture) + "# ";
								if (sDateSearch == "Between Dates")
								{
									if (dtTo.ToString() != null)
										sDateSrchStr = sDateSrchStr + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(culture) + "# ";
								}
								else if (sDateSearch == "On Date")
								{
									dtTo = dtFrom.AddDays(1);
									sDateSrchStr = sDateSrchStr + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(culture) + "# ";
								}
							}
						}
					}
				
					// The set filter is qualified with whichever query the final SELECT reads.
					if(lngSetID != 0)
						sNameSearchString = "(" + strCmd + ".SetNameID = " + lngSetID + ")";
					else
						sNameSearchString = null;

					if(sExtnSrchStr != null)
						sExtnSrchStr = "(" + strCmd + ".Extension " + sExtnSrchStr + ")";
				
					// Each pattern becomes a substring LIKE on OrigName, and the patterns are
					// joined with OR. For example, "*.doc;report" gives "(FullCatalog.OrigName
					// Like '%.doc%') OR (FullCatalog.OrigName Like '%report%')". Stars are
					// removed, and single quotes are doubled for the Jet string literal.
					string[] sSrchMasks = sMask.Split(';');
				
					for(i = 0 ; i < sSrchMasks.Length; i++)
					{
                        sCur = sSrchMasks[i];
                        sCur = sCur.Replace("'", "''");

						// Empty entries and the match-all patterns add no name condition.
						if (sCur == "" || sCur == "*.*" || sCur == "*")
						{
							//Ignore the Name String
						}
						else if(sCur.IndexOf('*') >= 0)
						{
							sCond = sCur.Replace("*" , "");
							if(sSrchType != null)
								sSrchType = sSrchType + " OR ";
							sSrchType =  sSrchType + "(" + strCmd + ".OrigName Like '%" + sCond + "%')";
						}
						else
						{
							if(sSrchType != null)
								sSrchType = sSrchType + " OR ";
							sSrchType = sSrchType + "(" + strCmd + ".OrigName Like '%" + sCur + "%')";
						}
					}

					if(sSrchType != null)
						sSrchType = "(" + sSrchType + ")";

					// Every final query keeps only rows with Status 2.
					sWhereCondn = "(" + strCmd + ".Status = 2) ";

					// With all sets, the name condition is left out only when the whole mask is
					// empty, "*.*" or "*".
					if(lngSetID == 0)
					{
						sCmd = "SELECT " + strCmd + ".* from " + strCmd;
						if(sMask == "" || sMask == "*.*" || sMask == "*")
							sCmd = sCmd + " WHERE " + sWhereCondn;
						else
							sCmd = sCmd + " WHERE (" + sSrchType + " AND " + sWhereCondn + ")";
						if(sDateSrchStr != null)
							sCmd += sDateSrchStr;
					}
					else
					{
						// With a set, sNameSearchString is non-null and opens the condition.
						// Extension, name, status and date parts are then appended with AND, and
						// the whole condition is wrapped in one pair of parentheses.
						sCmd = "SELECT " + strCmd + ".* from " + strCmd + " WHERE (";

						if(sNameSearchString != null)
							sCmd = sCmd + sNameSearchString;
						if(sExtnSrchStr != null)
							sCmd = sCmd + " AND " + sExtnSrchStr;

						if(sSrchType != null)
							sCmd = sCmd + " AND " + sSrchType;

						sCmd = sCmd + " AND " + sWhereCondn;

						if(sDateSrchStr != null)
							sCmd += sDateSrchStr;

						sCmd += ") ";
					}

					// The reader stays open on oleDB, so that connection cannot run another
					// command until the caller closes it.
					cmd.CommandText = sCmd;
					reader = cmd.ExecuteReader();
				}
				catch(Exception e)
				{
					MessageBox.Show("Error in executing restore query " + e.Message);
				}
			}
			return(reader);
		}
        /// <summary>
        /// Fills a DataTable from a TOP 1 query. Its columns come from the result schema, so the
        /// check also works on an empty table. Closing brackets are removed from the table name to
        /// keep the bracket quoting intact, and a null name becomes empty. Any error, such as a
        /// missing table, returns false.
        /// </summary>
        public bool DoesDBFieldExist(string tblName, string fldName, OleDbConnection odbcConn)
        {
            string strCmd;
            DataTable dataTable = new DataTable();
            bool bFldExist = false;            

            strCmd = "Select TOP 1 * from [" + (tblName ?? "").Replace("]", "") + "]";
            OleDbDataAdapter dataAdapter = new OleDbDataAdapter(strCmd, odbcConn);

            try
            {
                dataAdapter.Fill(dataTable);
                if (dataTable.Columns.Contains(fldName))
                    bFldExist = true;
                dataTable.Dispose();
                
            }
            catch (Exception exGeneral)
            {

            }
            return bFldExist;

        }
		
		/// <summary>
		/// Loads PathID and LongPath pairs into dsLongPaths. The path is always backup.mdb in the
		/// user's temp folder. The registry value is read but then replaced, and a missing key is
		/// caught.
		/// </summary>
		private void GetLongPaths_Old()
		{
			string strDBPath = null;
			string strConnString = null;
			string strPath = null;

			RegistryKey keyBase = Registry.LocalMachine;
			RegistryKey key = keyBase.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");

			try
			{
				strPath = key.GetValue("ClientDB").ToString();

                strDBPath = Path.Combine(strPath, "backup.mdb");
				strDBPath = Path.GetTempPath() + "backup.mdb";
	
			}
			catch( Exception ex) {}

			if (strConnString == null)
			{
				if (strDBPath == null)
					strDBPath = "C:\\Program Files\\Remote Backup\\backup.mdb";
                strDBPath = Path.GetTempPath() + "backup.mdb";
                strConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + strDBPath;

			}

			string strConnStr = strConnString;
			OleDbConnection oleDBSource = new OleDbConnection(strConnStr);
			OleDbCommand cmdSource = new OleDbCommand();
			OleDbDataAdapter daSource = new OleDbDataAdapter();

			string strSQL = "";
			try
			{
				// A new table is created on every call, replacing any earlier result.
				dsLongPaths = new DataTable();
				oleDBSource.Open();
				strSQL = "Select [PathID], [LongPath] from [LongPaths]";
				cmdSource = new OleDbCommand(strSQL, oleDBSource);
				daSource.SelectCommand = cmdSource;
				daSource.Fill(dsLongPaths);

			}
			catch(Exception ex)
			{
                if (RBrestoreUI.bDevLog)
                    Manager.WriteLog("Error in " + ex.Message.ToString(), 3);
			}
			finally
			{
				// The connection is disposed whether or not the fill succeeded.
				oleDBSource.Dispose();
				oleDBSource = null;
			}

		}

	}
}
