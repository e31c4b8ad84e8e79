/*
 * Builds and runs the catalog search behind the restore view, and returns an open OleDb reader
 * over the matching file versions. RestoreQuery drops and recreates a chain of saved queries on
 * the shared oleDB connection: procedures when intDBType is 0, views when it is 1. Each layer
 * reads the one made before it: a set-joined catalog, then a per-name latest pick, then the
 * filtered latest rows. Date range, backup location and status filters go either into those saved
 * definitions or into a final SELECT, and a semicolon-separated mask adds name LIKE clauses. Each
 * generated statement is logged with a numbered QUERY tag before it runs.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Windows.Forms;
using System.IO;
using System.Data.SqlClient;
using System.Timers;
using System.Globalization;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;
using RBSysLibNet82;

namespace RBRestoreControl {
	public partial class rbRestoreControl : System.Windows.Forms.Form {
		/// <summary>
		/// lngSetID of 0 means all sets; any other value limits rows to that SetNameID. bLatestOnly
		/// switches from the plain catalog to the per-name latest views. bAllDate skips date
		/// filtering. Otherwise sDateSearch picks 'Before Date', 'Between Dates' or 'On Date', and
		/// any other value gives a from-only filter. A null sBackupLocation adds no location
		/// filter, and so does any value other than Local, Cloud or Server.
		/// </summary>
		private OleDbDataReader RestoreQuery(long lngSetID, bool bLatestOnly, string sMask, 
			DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, 
			string sBackupLocation)
		{
			Restore.UIControls.Manager.WriteLog("CALLING RestoreQuery()...");

			int intF;

			string sSQL_1 = null;
			string sSQL_2 = null;
			string sSQL_3 = null;
			string sSQL_4 = null;
			string sSQL_5 = null;
			string sSQL_6 = null;
			string sSQL_7 = null;
			string sSQLWindow = null;
			string sSQLStatus = null;
			string sQueryName = null;
			
			// One command object serves every statement. Only CommandText changes between steps,
			// so each step overwrites the text of the one before.
			OleDbCommand cmdRestore = new OleDbCommand();
			OleDbDataReader rdrRestore = null;
			
			string sDate = null;
			string sSQL2 = null;
			// Holds the keyword for the next condition appended to qryGetLatest. It starts as
			// WHERE and becomes AND once a condition has been written, so the first filter opens
			// the clause and later ones chain onto it.
			string sSQLWhere = " WHERE";
			string sTempName = null;
			string[] sMaskList;
			string sMask2 = null;
			
			// Dates are formatted with en-US so the month/day order in the generated SQL does not
			// follow the machine's current culture; with it, a value prints as month/day/year,
			// then a 12-hour time with AM or PM.
			CultureInfo en = new CultureInfo("en-US");

			// A mask of -1 just lists the catalog entries marked for restore
			bool opt4 = (sMask == "-1");
		
			try {
				// The -1 mask bypasses every other argument and the saved-query rebuild; only rows
				// whose Restore column equals -1 come back.
				if(opt4) {
					cmdRestore.Connection = oleDB;
					cmdRestore.CommandText = "SELECT * FROM FullCatalog WHERE Restore=-1";

					Restore.UIControls.Manager.WriteLog("QUERY 1 - " + cmdRestore.CommandText);

					// The connection is opened on demand before each execution and is never closed
					// in this method, because the returned reader needs it open.
					if(cmdRestore.Connection.State != ConnectionState.Open)
						cmdRestore.Connection.Open();
	
					rdrRestore = cmdRestore.ExecuteReader();
				} else {
					// Remove the latest only queries
					try {
						// Both latest-per-name names go to DeleteQuery before their CREATE
						// statements run below. An exception here is caught and ignored so the
						// rebuild continues.
						DeleteQuery("qryGetLatestBySet");
						DeleteQuery("qryGetLatest");
					} 
					catch(Exception exc2) { }

					cmdRestore.Connection = oleDB;
							
					// Come up with the names of the queries
					// FullCatalogBySet		qryGetLatestBySet		FullCatalogLatestBySet
					// FullCatalog			qryGetLatest			FullCatalogLatest

					// First build the qryGetLatest query whether we need it or not
						sQueryName = "FullCatalogBySet";

						// Remove any old queries
						DeleteQuery(sQueryName);
					
						// Create this query whether it is needed or not
						try {
							// intDBType selects the SQL dialect. 0 uses #-delimited dates, IIF,
							// Mid and First, and stores queries as procedures. 1 uses quoted
							// dates, two-argument IsNull, Substring and Min, and stores them as
							// views.
							if(intDBType == 0) {
								// OrigName falls back to the catalog Filename when the RIGHT JOIN
								// finds no LongPaths row. A row whose LongPathID matches no path
								// therefore still gets a name: its plain Filename.
								sSQL_1 = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IIF(IsNull(LongPaths.[LongPath]),FullCatalog.[Filename],LongPaths.[LongPath]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation, FullCatalog.LPathID ";
							}
							else if(intDBType == 1) {
								// The dialect-1 form does the same fallback with two-argument
								// IsNull and casts the result to nvarchar.
								sSQL_1 = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, CAST(IsNull(LongPaths.[LongPath],FullCatalog.[Filename])  AS nvarchar) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation, FullCatalog.LPathID ";
							}
							// SetNames is inner-joined, so catalog rows whose SetNameID has no
							// SetNames entry drop out of this view. Rows without a long path are
							// kept by the RIGHT JOIN.
							sSQL_1 = sSQL_1 + "FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID"; 					

							// This all-sets version has no WHERE clause. A failure while creating
							// it is caught and ignored, and execution moves on to
							// qryGetLatestBySet.
							if(intDBType == 0)     cmdRestore.CommandText = "CREATE PROC FullCatalogBySet AS " + sSQL_1;
							else if(intDBType == 1) cmdRestore.CommandText = "CREATE VIEW  FullCatalogBySet AS " + sSQL_1;

							Restore.UIControls.Manager.WriteLog("QUERY 2 - " + cmdRestore.CommandText);

							if(cmdRestore.Connection.State != ConnectionState.Open)
								cmdRestore.Connection.Open();
							// ExecuteNonQuery only stores the definition. No rows are read until
							// the final SELECT.
							cmdRestore.ExecuteNonQuery();
						} 
						catch(Exception exc4) { }					
					
						// For each OrigName, qryGetLatestBySet keeps the largest DateStamp and the
						// largest ID found in FullCatalogBySet. For example, versions of one name
						// with IDs 5 and 9 reduce to ID 9. It is created after FullCatalogBySet
						// because it reads that object by name.
						if(intDBType == 0)     cmdRestore.CommandText = "CREATE PROC qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.ID) AS ID From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName;";
						else if(intDBType == 1) cmdRestore.CommandText = "CREATE VIEW qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.[ID]) AS [ID] From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName";
						
						Restore.UIControls.Manager.WriteLog("QUERY 3 - " + cmdRestore.CommandText);

						if(cmdRestore.Connection.State != ConnectionState.Open)
							cmdRestore.Connection.Open();
						// No inner try wraps this step. A failure jumps to the outer catch, and
						// the method returns null without building the later queries.
						cmdRestore.ExecuteNonQuery();

						// qryGetLatest groups FullCatalog by name in the same way, but it also
						// gets the date and location filters appended below, before its GROUP BY.
						if(intDBType == 0) sSQL_2 = "CREATE PROC qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";
						else if(intDBType == 1) sSQL_2 = "CREATE VIEW qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";

						// Putting the date filters inside qryGetLatest means the latest version of
						// each name is chosen only from versions inside the requested range.
						if(!bAllDate) {
							if(sDateSearch == "Before Date") {
								// 'Before Date' is an inclusive upper bound at dtFrom; dtTo is not
								// used in this mode.
								if(intDBType == 0)      sSQL_2 = sSQL_2 + sSQLWhere + " FullCatalog.DateStamp <= #" + dtFrom.ToString(en) + "# ";
								else if(intDBType == 1) sSQL_2 = sSQL_2 + sSQLWhere + " FullCatalog.DateStamp <= '"  + dtFrom.ToString(en) + "' ";
								sSQLWhere = " AND";
							}
							else {
								if(dtFrom.ToString() != "") {
									// Every mode other than 'Before Date' starts with an inclusive
									// lower bound at dtFrom.
									if(intDBType == 0)      sSQL_2 = sSQL_2 + sSQLWhere + " FullCatalog.DateStamp >= #" + dtFrom.ToString(en) + "# ";
									else if(intDBType == 1) sSQL_2 = sSQL_2 + sSQLWhere + " FullCatalog.DateStamp >= '"  + dtFrom.ToString(en) + "' ";
									sSQLWhere = " AND";
								}
	
								if(sDateSearch == "Between Dates") {
									if(dtTo.ToString() != "") {
										if(intDBType == 0)      sSQL_2 = sSQL_2 + sSQLWhere + " FullCatalog.DateStamp <= #" + dtTo.ToString(en) + "# ";
										else if(intDBType == 1) sSQL_2 = sSQL_2 + sSQLWhere + " FullCatalog.DateStamp <= '"  + dtTo.ToString(en) + "' ";
									}
								}
								else if(sDateSearch == "On Date") {
									// 'On Date' replaces dtTo with dtFrom plus one day, giving an
									// inclusive 24-hour window. A dtFrom at midnight matches
									// stamps up to and including midnight of the next day.
									dtTo = dtFrom.AddDays(1);
									if(intDBType == 0)      sSQL_2 = sSQL_2 + sSQLWhere + " FullCatalog.DateStamp <= #" + dtTo.ToString(en) + "# ";
									else if(intDBType == 1) sSQL_2 = sSQL_2 + sSQLWhere + " FullCatalog.DateStamp <= '"  + dtTo.ToString(en) + "' ";
									sSQLWhere = " AND"; 
								}
							}
						}

						// BackupLocation is read as a row of '1' flags by position: character 1 is
						// Server, 2 is Local, 3 is Cloud. A value of '011' therefore matches Local
						// and Cloud but not Server.
						if(sBackupLocation != null) {
							if(intDBType == 0) {
								if (sBackupLocation == "Local") {
									sSQL_2 = sSQL_2 + sSQLWhere + " Mid(FullCatalog.BackupLocation,2,1)='1' ";
								} 
								else if (sBackupLocation == "Cloud") {
									sSQL_2 = sSQL_2 + sSQLWhere + " Mid(FullCatalog.BackupLocation,3,1)='1' ";
								}
								else if (sBackupLocation == "Server") {
									sSQL_2 = sSQL_2 + sSQLWhere + " Mid(FullCatalog.BackupLocation,1,1)='1' ";
								}
							}
							else if(intDBType == 1) {
								if (sBackupLocation == "Local") {
									sSQL_2 = sSQL_2 + sSQLWhere + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
								} 
								else if (sBackupLocation == "Cloud") {
									sSQL_2 = sSQL_2 + sSQLWhere + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
								}
								else if (sBackupLocation == "Server") {
									sSQL_2 = sSQL_2 + sSQLWhere + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
								}
							}
							sSQLWhere = " AND";
						}

						// Grouping by OrigName collapses all versions of a file into one row that
						// carries its max DateStamp and max ID.
						sSQL_2 = sSQL_2 + " GROUP BY FullCatalog.OrigName";
						
						cmdRestore.CommandText = sSQL_2;

						Restore.UIControls.Manager.WriteLog("QUERY 4 - " + cmdRestore.CommandText);

						if(cmdRestore.Connection.State != ConnectionState.Open)
							cmdRestore.Connection.Open();
						cmdRestore.ExecuteNonQuery();

						if(bLatestOnly) {

							// With all sets, the latest view joins FullCatalog to qryGetLatest.
							// With one set, FullCatalogBySet is redefined for that set and joined
							// to qryGetLatestBySet.
							if(lngSetID == 0) {
								// If 'ALL' sets is selected, then we already have the list of
								// files that we need in 'FullCatalog' and a list of the latest 
								// ones in 'qryGetLatest'
								sQueryName = "FullCatalogLatest";

								// Remove any old queries
								DeleteQuery(sQueryName);

								// The join on qryGetLatest.ID keeps only the highest-ID row per
								// name within the filters, then drops it unless Status is 2.
								// Example: if ID 9 has another status and ID 5 has status 2, that
								// name is absent rather than falling back to ID 5.
								if(intDBType == 0) {
									sSQLWindow = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
									sSQLWindow = sSQLWindow + "First(FullCatalog.ID) AS ID, First(FullCatalog.SetNameID) AS SetNameID, First(FullCatalog.Extension) AS Extension, ";
									sSQLWindow = sSQLWindow + "First(FullCatalog.File) AS File, First(FullCatalog.Restore) AS Restore, First(FullCatalog.OrigSize) AS OrigSize, First(FullCatalog.Status) AS Status, ";
									sSQLWindow = sSQLWindow + "First(FullCatalog.PrepSize) AS PrepSize, First(FullCatalog.Attributes) AS Attributes, First(FullCatalog.Filename) AS Filename, ";
									sSQLWindow = sSQLWindow + "First(FullCatalog.StoreMethod) AS StoreMethod, First(FullCatalog.StoreName) AS StoreName, ";
									sSQLWindow = sSQLWindow + "First(FullCatalog.LongPathID) AS LongPathID, First(FullCatalog.SetName) AS SetName, First(FullCatalog.SubFolder) AS SubFolder, First(FullCatalog.FullPFolder) AS FullPFolder, ";
									sSQLWindow = sSQLWindow + "First(FullCatalog.Plugin) AS Plugin, First(FullCatalog.PatchName) AS PatchName, First(FullCatalog.DependentFolder) as DependentFolder, First(FullCatalog.Patch) AS Patch, First(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
									sSQLWindow = sSQLWindow + "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";				
								}
								else if(intDBType == 1) {
									// The dialect-1 form uses Min in place of First and leaves
									// Restore unaggregated, which is why Restore must also appear
									// in the GROUP BY at the end.
									sSQLWindow = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
									sSQLWindow = sSQLWindow + "Min(FullCatalog.ID) AS ID, Min(FullCatalog.SetNameID) AS SetNameID, Min(FullCatalog.Extension) AS Extension, ";
									sSQLWindow = sSQLWindow + "Min(FullCatalog.[File]) AS [File], FullCatalog.[Restore] AS [Restore], Min(FullCatalog.OrigSize) AS OrigSize, Min(FullCatalog.Status) AS Status, ";
									sSQLWindow = sSQLWindow + "Min(FullCatalog.PrepSize) AS PrepSize, Min(FullCatalog.Attributes) AS Attributes, Min(FullCatalog.Filename) AS Filename, ";
									sSQLWindow = sSQLWindow + "Min(FullCatalog.StoreMethod) AS StoreMethod, Min(FullCatalog.StoreName) AS StoreName, ";
									sSQLWindow = sSQLWindow + "Min(FullCatalog.LongPathID) AS LongPathID, Min(FullCatalog.SetName) AS SetName, Min(FullCatalog.SubFolder) AS SubFolder, Min(FullCatalog.FullPFolder) AS FullPFolder, ";
									sSQLWindow = sSQLWindow + "Min(FullCatalog.Plugin) AS Plugin, Min(FullCatalog.PatchName) AS PatchName, Min(FullCatalog.DependentFolder) as DependentFolder, Min(FullCatalog.Patch) AS Patch, Min(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
									sSQLWindow = sSQLWindow + "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";				
								}
							
								// The date and location conditions are repeated on the joined
								// rows. sSQLWindow already ends in a WHERE on Status, so each
								// condition starts with AND.
								if(!bAllDate) {
									if(sDateSearch == "Before Date") {
										if(intDBType == 0)      sSQLWindow = sSQLWindow + "AND FullCatalog.DateStamp <= #" + dtFrom.ToString(en) + "# ";
										else if(intDBType == 1) sSQLWindow = sSQLWindow + "AND FullCatalog.DateStamp <= '"  + dtFrom.ToString(en) + "' ";
									}
									else {
										if(dtFrom.ToString() != "") {
											if(intDBType == 0)      sSQLWindow = sSQLWindow + "AND FullCatalog.DateStamp >= #" + dtFrom.ToString(en) + "# ";
											else if(intDBType == 1) sSQLWindow = sSQLWindow + "AND FullCatalog.DateStamp >= '"  + dtFrom.ToString(en) + "' ";
										}   

										if(sDateSearch == "Between Dates") {
											if(dtTo.ToString() != "") {
												if(intDBType == 0)      sSQLWindow = sSQLWindow + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(en) + "# ";
												else if(intDBType == 1) sSQLWindow = sSQLWindow + "AND FullCatalog.DateStamp <= '"  + dtTo.ToString(en) + "' ";
											}
										}
										else if(sDateSearch == "On Date") {
											dtTo = dtFrom.AddDays(1);
											if(intDBType == 0)      sSQLWindow = sSQLWindow + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(en) + "# ";
											else if(intDBType == 1) sSQLWindow = sSQLWindow + "AND FullCatalog.DateStamp <= '"  + dtTo.ToString(en) + "' ";
										}
									}
									
									if(sBackupLocation != null) {
										if(intDBType == 0) {
											if (sBackupLocation == "Local") {
												sSQLWindow = sSQLWindow + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
											} 
											else if (sBackupLocation == "Cloud") {
												sSQLWindow = sSQLWindow + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
											}
											else if (sBackupLocation == "Server") {
												sSQLWindow = sSQLWindow + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
											}
										}
										else if(intDBType == 1) {
											if (sBackupLocation == "Local") {
												sSQLWindow = sSQLWindow + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
											} 
											else if (sBackupLocation == "Cloud") {
												sSQLWindow = sSQLWindow + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
											}
											else if (sBackupLocation == "Server") {
												sSQLWindow = sSQLWindow + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
											}
										}
									}
								}	
								else {
									// When all dates are selected, only the location flag is
									// applied to the latest view.
									if(sBackupLocation != null) {
										if(intDBType == 0) {
											if (sBackupLocation == "Local") {
												sSQLWindow = sSQLWindow + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
											} 
											else if (sBackupLocation == "Cloud") {
												sSQLWindow = sSQLWindow + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
											}
											else if (sBackupLocation == "Server") {
												sSQLWindow = sSQLWindow + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
											}
										}
										else if(intDBType == 1) {
											if (sBackupLocation == "Local") {
												sSQLWindow = sSQLWindow + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
											} 
											else if (sBackupLocation == "Cloud") {
												sSQLWindow = sSQLWindow + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
											}
											else if (sBackupLocation == "Server") {
												sSQLWindow = sSQLWindow + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
											}
										}
									}
								}
					
								// Only dialect 0 stores an ORDER BY, newest DateStamp first with
								// ID as tie-breaker. Dialect 1 gets none, because a view
								// definition does not accept ORDER BY without TOP.
								if(intDBType == 0)
									sSQLWindow = sSQLWindow + "GROUP BY FullCatalog.OrigName ORDER BY First(FullCatalog.DateStamp) DESC, First(FullCatalog.ID) DESC;";
								else if(intDBType == 1)
									sSQLWindow = sSQLWindow + "GROUP BY FullCatalog.OrigName, FullCatalog.[Restore]";

								if(intDBType == 0)      cmdRestore.CommandText = "CREATE PROC " + sQueryName + " AS " + sSQLWindow;
								else if(intDBType == 1) cmdRestore.CommandText = "CREATE VIEW " + sQueryName + " AS " + sSQLWindow;
									
								Restore.UIControls.Manager.WriteLog("QUERY 5 - " + cmdRestore.CommandText);

								if(cmdRestore.Connection.State != ConnectionState.Open)
									cmdRestore.Connection.Open();
								cmdRestore.ExecuteNonQuery();
							} 
							else {
								// Remove any old queries
								sQueryName = "FullCatalogBySet";
								// The all-sets FullCatalogBySet created earlier is replaced by a
								// version restricted to lngSetID and the date and location
								// filters. The name stays the same, so qryGetLatestBySet reads the
								// restricted rows.
								DeleteQuery(sQueryName);

								// This column list has no BackupLocation or LPathID. The location
								// conditions below still work because they reference FullCatalog,
								// which is in the view's FROM.
								if(intDBType == 0)       sSQL_3 = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IIF(IsNull([LongPaths.LongPath]),[FullCatalog.Filename],[LongPaths.LongPath]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder ";
								else if(intDBType == 1)  sSQL_3 = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, CAST(IsNull(LongPaths.[LongPath],FullCatalog.[Filename])  AS nvarchar) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder ";
								sSQL_3 = sSQL_3 + "FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID;";
							
								// The statement ends in a semicolon. Cutting the text at its index
								// removes it so a WHERE clause can follow.
								intF = sSQL_3.IndexOf(";");
								if (intF == 0) intF = sSQL_3.Length;

								if(sSQL_4 != null) 
									sSQL_3 = sSQL_3.Substring(0,intF) + " WHERE FullCatalog.Extension " + sSQL_4;
								else
									sSQL_3 = sSQL_3.Substring(0,intF) + " WHERE FullCatalog.SetNameID = " + lngSetID;

								// Set-level date filters follow the same rules as qryGetLatest:
								// inclusive bounds, with 'On Date' running from dtFrom to dtFrom
								// plus one day.
								if(!bAllDate) {
									if(sDateSearch == "Before Date") {
										if(intDBType == 0)       sSQL_3 = sSQL_3 + " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(en) + "# ";
										else if(intDBType == 1) sSQL_3 = sSQL_3 + " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(en) + "' ";
									}
									else {
										if(dtFrom.ToString() != "") {
											if(intDBType == 0)       sSQL_3 = sSQL_3 + " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(en) + "# ";
											else if(intDBType == 1) sSQL_3 = sSQL_3 + " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(en) + "' ";
										}
	
										if(sDateSearch == "Between Dates") {
											if(dtTo.ToString() != "") {
												if(intDBType == 0)       sSQL_3 = sSQL_3 + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(en) + "# ";
												else if(intDBType == 1) sSQL_3 = sSQL_3 + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(en) + "' ";
											}
										}
										else if(sDateSearch == "On Date") {
											dtTo = dtFrom.AddDays(1);
											if(intDBType == 0)       sSQL_3 = sSQL_3 + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(en) + "# ";
											else if(intDBType == 1) sSQL_3 = sSQL_3 + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(en) + "' ";
										}
									}
								}

								// Location filtering uses the same flag positions as above: Server
								// first, Local second, Cloud third.
								if(sBackupLocation != null) {
									if(intDBType == 0) {
										if (sBackupLocation == "Local") {
											sSQL_3 = sSQL_3 + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
										} 
										else if (sBackupLocation == "Cloud") {
											sSQL_3 = sSQL_3 + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server") {
											sSQL_3 = sSQL_3 + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
									else if(intDBType == 1) {
										if (sBackupLocation == "Local") {
											sSQL_3 = sSQL_3 + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
										} 
										else if (sBackupLocation == "Cloud") {
											sSQL_3 = sSQL_3 + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server") {
											sSQL_3 = sSQL_3 + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
								}

								if(intDBType == 0)      cmdRestore.CommandText = "CREATE PROC " + sQueryName + " AS " + sSQL_3;
								else if(intDBType == 1) cmdRestore.CommandText = "CREATE VIEW " + sQueryName + " AS " + sSQL_3;
									
								Restore.UIControls.Manager.WriteLog("QUERY 6 - " + cmdRestore.CommandText);

								if(cmdRestore.Connection.State != ConnectionState.Open)
									cmdRestore.Connection.Open();
								cmdRestore.ExecuteNonQuery();

								// Remove any old queries
								sQueryName = "FullCatalogLatestBySet";

								// For the chosen set, each name keeps the FullCatalogBySet row
								// whose ID qryGetLatestBySet picked, and only if its Status is 2,
								// the same way the all-sets view works.
								if(intDBType == 0) {
									sSQLWindow = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
									sSQLWindow = sSQLWindow + "First(FullCatalogBySet.ID) AS ID, First(FullCatalogBySet.SetNameID) AS SetNameID, ";
									sSQLWindow = sSQLWindow + "First(FullCatalogBySet.Extension) AS Extension, First(FullCatalogBySet.OrigSize) AS OrigSize, First(FullCatalogBySet.File) AS File, ";
									sSQLWindow = sSQLWindow + "First(FullCatalogBySet.PrepSize) AS PrepSize, First(FullCatalogBySet.Restore) AS Restore, First(FullCatalogBySet.Status) AS Status, ";
									sSQLWindow = sSQLWindow + "First(FullCatalogBySet.Attributes) AS Attributes, First(FullCatalogBySet.Filename) AS Filename, ";
									sSQLWindow = sSQLWindow + "First(FullCatalogBySet.StoreMethod) AS StoreMethod, First(FullCatalogBySet.StoreName) AS StoreName, ";
									sSQLWindow = sSQLWindow + "First(FullCatalogBySet.LongPathID) AS LongPathID, First(FullCatalogBySet.SetName) AS SetName, First(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
									sSQLWindow = sSQLWindow + "First(FullCatalogBySet.Plugin) AS Plugin, First(FullCatalogBySet.PatchName) AS PatchName, First(FullCatalogBySet.DependentFolder) as DependentFolder, First(FullCatalogBySet.Patch) AS Patch, First(FullCatalogBySet.SubFolder) AS SubFolder, First(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";
									sSQLWindow = sSQLWindow + "From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID WHERE FullCatalogBySet.Status = 2 ";				
								}
								else if(intDBType == 1) {
									sSQLWindow = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
									sSQLWindow = sSQLWindow + "Min(FullCatalogBySet.ID) AS ID, Min(FullCatalogBySet.SetNameID) AS SetNameID, ";
									sSQLWindow = sSQLWindow + "Min(FullCatalogBySet.Extension) AS Extension, Min(FullCatalogBySet.OrigSize) AS OrigSize, Min(FullCatalogBySet.[File]) AS [File], ";
									sSQLWindow = sSQLWindow + "Min(FullCatalogBySet.PrepSize) AS PrepSize, FullCatalogBySet.[Restore] AS [Restore], Min(FullCatalogBySet.Status) AS Status, ";
									sSQLWindow = sSQLWindow + "Min(FullCatalogBySet.Attributes) AS Attributes, Min(FullCatalogBySet.Filename) AS Filename, ";
									sSQLWindow = sSQLWindow + "Min(FullCatalogBySet.StoreMethod) AS StoreMethod, Min(FullCatalogBySet.StoreName) AS StoreName, ";
									sSQLWindow = sSQLWindow + "Min(FullCatalogBySet.LongPathID) AS LongPathID, Min(FullCatalogBySet.SetName) AS SetName, Min(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
									sSQLWindow = sSQLWindow + "Min(FullCatalogBySet.Plugin) AS Plugin, Min(FullCatalogBySet.PatchName) AS PatchName, Min(FullCatalogBySet.DependentFolder) as DependentFolder, Min(FullCatalogBySet.Patch) AS Patch, Min(FullCatalogBySet.SubFolder) AS SubFolder, Min(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";
									sSQLWindow = sSQLWindow + "From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID WHERE FullCatalogBySet.Status = 2 ";				
								}

								if(intDBType == 0)
									sSQLWindow = sSQLWindow + "GROUP BY FullCatalogBySet.OrigName ORDER BY First(FullCatalogBySet.DateStamp) DESC;";
								else if(intDBType == 1)
									sSQLWindow = sSQLWindow + "GROUP BY FullCatalogBySet.OrigName, FullCatalogBySet.[Restore]";

								// DeleteQuery is called for this name only after the SELECT text
								// is built, right before its CREATE runs.
								DeleteQuery(sQueryName);

								if(intDBType == 0)      cmdRestore.CommandText = "CREATE PROC " + sQueryName + " AS " + sSQLWindow;
								else if(intDBType == 1) cmdRestore.CommandText = "CREATE VIEW " + sQueryName + " AS " + sSQLWindow;
									
								Restore.UIControls.Manager.WriteLog("QUERY 7 - " + cmdRestore.CommandText);

								if(cmdRestore.Connection.State != ConnectionState.Open)
									cmdRestore.Connection.Open();
								cmdRestore.ExecuteNonQuery();
							
								// Set to this
								sQueryName = "FullCatalogLatestBySet";
							}
						}
						else {
							// Without latest-only, the final SELECT reads every matching
							// FullCatalog row, so several versions of one file can appear. Date
							// and location conditions collect in sDate as AND fragments, which are
							// appended after the status test.
							sQueryName = "FullCatalog";

							// Only bother with the date mess if we need to
							if (!bAllDate) {
								if (sDateSearch == "Before Date") {
									if(intDBType == 0)      sDate = " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(en) + "# ";
									else if(intDBType == 1) sDate = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(en) + "' ";
								}
								else {
									if(dtFrom.ToString() != "") {
										// sDate starts null. C# concatenation treats null as an
										// empty string, so the later appends and += steps still
										// produce the right text.
										if(intDBType == 0)      sDate = " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(en) + "# ";
										else if(intDBType == 1) sDate = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(en) + "' ";
									}

									if(sDateSearch == "Between Dates") {
										if(dtTo.ToString() != "") {
											if(intDBType == 0)      sDate = sDate + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(en) + "# ";
											else if(intDBType == 1) sDate = sDate + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(en) + "' ";
										}
									}
									else if(sDateSearch == "On Date") {
										// 'On Date' again moves dtTo to one day after dtFrom.
										dtTo = dtFrom.AddDays(1);
										if(intDBType == 0)      sDate = sDate + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(en) + "# ";
										else if(intDBType == 1) sDate = sDate + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(en) + "' ";
									}
								}

								if(sBackupLocation != null) {
									if(intDBType == 0) {
										if (sBackupLocation == "Local") {
											sDate += " And Mid(FullCatalog.BackupLocation,2,1)='1' ";
										} 
										else if (sBackupLocation == "Cloud") {
											sDate += " And Mid(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server") {
											sDate += " And Mid(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
									else if(intDBType == 1) {
										if (sBackupLocation == "Local") {
											sDate += " And Substring(FullCatalog.BackupLocation,2,1)='1' ";
										} 
										else if (sBackupLocation == "Cloud") {
											sDate += " And Substring(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server") {
											sDate += " And Substring(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
								}
							}
							else {
								// When all dates are selected, sDate stays null unless a location
								// is given; then it holds only the location fragment.
								if(sBackupLocation != null) {

									if(intDBType == 0) {
										if (sBackupLocation == "Local") {
											sDate += " And Mid(FullCatalog.BackupLocation,2,1)='1' ";
										} 
										else if (sBackupLocation == "Cloud") {
											sDate += " And Mid(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server") {
											sDate += " And Mid(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
									else if(intDBType == 1) {
										if (sBackupLocation == "Local") {
											sDate += " And Substring(FullCatalog.BackupLocation,2,1)='1' ";
										} 
										else if (sBackupLocation == "Cloud") {
											sDate += " And Substring(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server") {
											sDate += " And Substring(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}

									sSQLWhere = " AND";
								}
							}
						}

						// sSQL_5 limits the final SELECT to the chosen set. With lngSetID 0 it
						// stays null, and the all-sets form below is used.
						if (lngSetID != 0) sSQL_5 = "(" + sQueryName + ".SetNameID = " + lngSetID + ")";
						else sSQL_5 = null;

						if(sSQL_6 != null) sSQL_6 = "(" + sQueryName + ".Extension " + sSQL_6 + ")";
						
						// Search attributes
						sMaskList = sMask.Split(';');

						// Each semicolon-separated mask piece becomes an OrigName LIKE '%piece%'
						// test, and the tests are ORed together. Single quotes are doubled so a
						// piece such as it's stays inside the SQL string literal.
						for(int i=0; i < sMaskList.Length; i++) {
							sMask2 = sMaskList[i];
							sMask2 = sMask2.Replace("'","''");

							// Blank, '*.*' and '*' pieces match everything, so they add no test.
							if(sMask2 == "" || sMask2 == "*.*" || sMask2 == "*") {
							} 
							else {
								// Stars are removed rather than translated, so every piece is a
								// plain substring test. Example: 'rep*;*.doc' yields (OrigName
								// Like '%rep%') OR (OrigName Like '%.doc%').
								if (sMask2.IndexOf('*') > -1) {
									sTempName = sMask2.Replace("*","");

									if(sSQL_7 != null) sSQL_7 += " OR ";
									sSQL_7 += "(" + sQueryName + ".OrigName Like '%" + sTempName + "%')";
								} 
								else {
									if(sSQL_7 != null) sSQL_7 += " OR ";
									sSQL_7 += "(" + sQueryName + ".OrigName Like '%" + sMask2 + "%')";
								}
							}
						}

						// Parentheses around the OR list keep it from binding with the AND
						// conditions joined after it.
						if(sSQL_7 != null) sSQL_7 = "(" + sSQL_7 + ")";

						// Only Status 2 rows are returned. In the latest-only views this repeats a
						// condition they already contain.
						sSQLStatus = "(" + sQueryName + ".Status = 2) ";

						// All-sets form: the status test, ANDed with the mask group when there is
						// one, then the sDate fragments appended after the closing parenthesis.
						if (lngSetID == 0) {
							sSQL2 = "SELECT " + sQueryName + ".* from " + sQueryName;

							// The mask group is added only when sMask as a whole is not blank,
							// '*.*' or '*'; otherwise the status test alone forms the WHERE.
							if(sMask != "" && sMask != "*.*" && sMask != "*" ) 
								sSQL2 = sSQL2 + " WHERE (" + sSQL_7 + " AND " + sSQLStatus + ")";
							else  sSQL2 = sSQL2 + " WHERE " + sSQLStatus;

							if (sDate != null) sSQL2 = sSQL2 + sDate;
						} else {
							// Set form: the set, mask and status tests and the sDate fragments all
							// sit inside one parenthesised WHERE. sSQL_5 is always filled here
							// because lngSetID is nonzero.
							sSQL2 = "SELECT " + sQueryName + ".* from " + sQueryName + " WHERE (";

							if (sSQL_5 != null) sSQL2 = sSQL2 + sSQL_5;
			
							if (sSQL_6 != null) sSQL2 = sSQL2 + " AND " + sSQL_6;

							if (sSQL_7 != null) sSQL2 = sSQL2 + " AND " + sSQL_7;

							sSQL2 = sSQL2 + " AND " + sSQLStatus;

							if (sDate != null) sSQL2 = sSQL2 + sDate;

							sSQL2 = sSQL2 + ") ";
						}
						
						cmdRestore.CommandText = sSQL2;

						Restore.UIControls.Manager.WriteLog("QUERY 8 - " + cmdRestore.CommandText);

						if(cmdRestore.Connection.State != ConnectionState.Open)
							cmdRestore.Connection.Open();
						// Nothing in this method closes the reader or the connection; both are
						// still open when the reader is returned.
						rdrRestore = cmdRestore.ExecuteReader();
				}
			} 
			catch(Exception exc5) { }
			
			// rdrRestore is null if any step threw before ExecuteReader finished, because the
			// catch around the whole body discards the exception.
			return rdrRestore;
		}
	}
}
