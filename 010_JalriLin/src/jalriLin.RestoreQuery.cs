/*
 * Builds the list of backed-up files to restore. It turns the caller's set, name-mask, date-range
 * and backup-location choices into SQL over the catalog and returns an open OLE DB reader over the
 * matching rows. Except for the mask "-1", it first rebuilds a chain of saved queries on
 * this.oleDB: Access procedures or SQLite views, depending on intDBType. These are
 * FullCatalogBySet, qryGetLatestBySet, qryGetLatest, and then either FullCatalogLatest or a
 * set-filtered FullCatalogBySet plus FullCatalogLatestBySet. Later objects select from earlier
 * ones, and each is passed to DeleteQuery before its CREATE, so the order of creation matters. The
 * final SELECT reads whichever object sGroupTable names at the end and adds the set, mask and
 * status predicates, plus the date and location predicates for all-version listings.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.IO;
using Restore.UIControls;
using System.Data.SqlClient;

namespace JalriLin {
	public partial class jalriLin : System.Windows.Forms.Form {
		/// <summary>
		/// lngSetID 0 means no set filter. bLatestOnly keeps one row per OrigName instead of every
		/// version. sMask is a ';'-separated list of name patterns, or "-1" for a fixed query on
		/// Catalog. bAllDate skips date bounds; otherwise sDateSearch selects "Before Date",
		/// "Between Dates" or "On Date", and any other value adds only the lower bound dtFrom.
		/// sBackupLocation "Local", "Cloud" or "Server" filters on one BackupLocation character;
		/// null or other text adds nothing. The reader is returned open, so the caller owns it and
		/// must close it.
		/// </summary>
		private System.Data.OleDb.OleDbDataReader RestoreQuery(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation) {
			Manager.WriteLog("CALLING RestoreQuery()...");
			int iNextSpace;
			string sSQL = null;
			string sSetSQL = null;
			string sExtSQL = null;
			string sSetExtSQL = null;
			string sMaskSQL = null;
			string szSearchTerms = null;
			string sQueryBase = null;
			// One command object carries every statement in this method: its connection is set
			// once and only CommandText is replaced before each execute.
			System.Data.OleDb.OleDbCommand cmdQuery=new System.Data.OleDb.OleDbCommand();
			System.Data.OleDb.OleDbDataReader myQuery=null;
			string sGroupTable=null;
			string sDateWhere=null;
			// Holds the joiner for the next predicate added to qryGetLatest. It starts as " WHERE"
			// so the first predicate opens the clause, and it is switched to " AND" after each
			// one. Example: Between Dates with Local gives " WHERE ...DateStamp >= from AND
			// ...DateStamp <= to AND Mid(...,2,1)='1'".
			string sDateSQL=" WHERE";
			string sLatestSQL=null;
			string sMaskFile=null;
			// Every date literal is rendered with en-US, so the SQL text does not depend on the
			// machine's regional settings. Access receives it between # signs and SQLite as a
			// quoted string.
			System.Globalization.CultureInfo ci = new System.Globalization.CultureInfo("en-US");
			Manager.WriteLog("calling RestoreQuery()... ", 4);

			if (sMask == "-1") { // -1 bypass all
				// This path skips saved-query creation and all mask, set and date handling, and
				// reads Catalog directly with the same columns the views expose. Any exception is
				// swallowed, which leaves myQuery null as the return value.
				try {
					cmdQuery.Connection = this.oleDB;
					// The RIGHT JOIN keeps Catalog rows that have no LongPaths match; for those
					// LongPath is null and OrigName falls back to Filename. The INNER JOIN to
					// SetNames drops rows whose SetNameID has no SetNames entry.
					cmdQuery.CommandText = "SELECT [Catalog].ID, [Catalog].DateStamp, [Catalog].SetNameID, [Catalog].Extension, [Catalog].File, [Catalog].Restore, [Catalog].Status, [Catalog].Attributes, [Catalog].Filename, [Catalog].StoreMethod, [Catalog].StoreName, [Catalog].LongPathID, [Catalog].OrigSize, [Catalog].PrepSize, [Catalog].TrfResult, [Catalog].PrepResult, [Catalog].Patch, [Catalog].FullPFolder, LongPaths.LongPath, IIf(IsNull([LongPath]),[Filename],[LongPath]) AS OrigName, SetNames.Name AS SetName, [Catalog].SubFolder, [Catalog].EncryptMethod, [Catalog].Plugin, [Catalog].ModifiedDate, [Catalog].PatchName, [Catalog].DependentFolder FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [Catalog] ON LongPaths.PathID = [Catalog].LongPathID) ON SetNames.ID = [Catalog].SetNameID Where [Catalog].Delete=-1";
					Manager.WriteLog(@"QUERY 1 - " + cmdQuery.CommandText);
					if (cmdQuery.Connection.State != System.Data.ConnectionState.Open) {
						cmdQuery.Connection.Open();
					}
					myQuery = cmdQuery.ExecuteReader();
				} catch (Exception) {
				;
				}
			} else {
				// Both grouping queries are dropped before FullCatalogBySet, which
				// qryGetLatestBySet selects from. An exception from either call is ignored so the
				// rebuild continues.
				try {
					DeleteQuery("qryGetLatestBySet");
					DeleteQuery("qryGetLatest");
				} catch (Exception) {
				;
				}


				try {
					cmdQuery.Connection = this.oleDB;

					// Create querydefs in Microsoft Access
					sGroupTable = "FullCatalogBySet";
	    // This first FullCatalogBySet has no set filter. It exists so the name is present when
	    // qryGetLatestBySet, which selects from it, is created below. Exceptions in the inner try
	    // that follows are swallowed, so a failure here does not stop the method.
	    DeleteQuery(sGroupTable);
	    try {
	    // Both dialects derive OrigName as the long path when one exists, otherwise Filename.
	    // Access uses IIF(IsNull(...)) and SQLite uses the two-argument IsNull cast to nvarchar.
	    // BackupLocation is included so the later location filters can read it.
	    if (intDBType == DBMS.ACCESS) {
	    sQueryBase = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IIF(IsNull(LongPaths.[LongPath]),FullCatalog.[Filename],LongPaths.[LongPath]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
			} else if (intDBType == DBMS.SQLITE) {
			     sQueryBase = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, CAST(IsNull(LongPaths.[LongPath],FullCatalog.[Filename])  AS nvarchar) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
			}
						sQueryBase = sQueryBase + "FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID" ;

			// Access stores the query as a procedure and SQLite as a view; both are later selected
			// from by name.
			if (intDBType == DBMS.ACCESS) {
				cmdQuery.CommandText = "CREATE PROC " + sGroupTable + " AS " + sQueryBase;
			} else if (intDBType == DBMS.SQLITE) {
			        cmdQuery.CommandText = "CREATE VIEW  " + sGroupTable + " AS " + sQueryBase;
                                }
			    
			    Manager.WriteLog(@"QUERY 2 - " + cmdQuery.CommandText);

					    if (cmdQuery.Connection.State != System.Data.ConnectionState.Open) {
						cmdQuery.Connection.Open();
					    }
					    cmdQuery.ExecuteNonQuery();
					} catch (Exception) {
					;
					}

					// Groups FullCatalogBySet by OrigName, taking Max(DateStamp) and Max(ID)
					// independently. Later joins match on ID only. This statement is outside the
					// inner try, so a failure goes to the outer catch and is rethrown.
					if (intDBType == DBMS.ACCESS) {
						cmdQuery.CommandText = "CREATE PROC qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.ID) AS ID From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName;";
					} else if (intDBType == DBMS.SQLITE) {
					         cmdQuery.CommandText = "CREATE VIEW qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.["+"ID]) AS ["+"ID] From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName";
					}

					if (cmdQuery.Connection.State != System.Data.ConnectionState.Open) {
						cmdQuery.Connection.Open();
					}

					Manager.WriteLog(@"QUERY 3 - " + cmdQuery.CommandText);
					cmdQuery.ExecuteNonQuery();

				// qryGetLatest groups FullCatalog itself, and the date and location predicates
				// below are applied before grouping. Example: versions of one file on days 1, 5
				// and 9 with Before Date = day 6 leave days 1 and 5, so Max(ID) is taken over
				// those two rows only.
				if (intDBType == DBMS.ACCESS) {
					sLatestSQL = "CREATE PROC qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog " ;
				} else if (intDBType == DBMS.SQLITE) {
				sLatestSQL = "CREATE VIEW qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog " ;
				}
					// The WHERE clause is built only from the predicates that apply, joined
					// through sDateSQL.
					if (!bAllDate) {
						// "Before Date" sets only an upper bound at dtFrom. Every other value
						// falls to default, which sets the lower bound at dtFrom and then adds an
						// upper bound for "Between Dates" or "On Date".
						switch (sDateSearch) {
							case "Before Date":
								if (intDBType == DBMS.ACCESS) {
									sLatestSQL = sLatestSQL + sDateSQL + " FullCatalog.DateStamp <= #" + dtFrom.ToString(ci) + "# ";
								} else if (intDBType == DBMS.SQLITE) {
								sLatestSQL = sLatestSQL + sDateSQL + " FullCatalog.DateStamp <= '" + dtFrom.ToString(ci) + "' ";
								}
								// Any predicate appended after the first one must use AND.
								sDateSQL = " AND";
								// BackupLocation is read as a string of flag characters, one per
								// destination. Mid and Substring are 1-based: position 1 is
								// checked for Server, 2 for Local and 3 for Cloud. Example: "011"
								// matches Local and Cloud but not Server.
								if (sBackupLocation != null) {
									if (intDBType == DBMS.ACCESS) {
										if (sBackupLocation=="Local"){
											sLatestSQL = sLatestSQL + sDateSQL + " Mid(FullCatalog.BackupLocation,2,1)='1' ";
										}else if(sBackupLocation=="Cloud"){
											sLatestSQL = sLatestSQL + sDateSQL + " Mid(FullCatalog.BackupLocation,3,1)='1' ";
										}else if(sBackupLocation=="Server"){
											sLatestSQL = sLatestSQL + sDateSQL + " Mid(FullCatalog.BackupLocation,1,1)='1' ";
										}
									} else if (intDBType == DBMS.SQLITE) {
	   									if (sBackupLocation=="Local"){
				   							sLatestSQL = sLatestSQL + sDateSQL + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
	   									}else if(sBackupLocation=="Cloud"){
		   									sLatestSQL = sLatestSQL + sDateSQL + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
	   									}else if(sBackupLocation=="Server"){
		   									sLatestSQL = sLatestSQL + sDateSQL + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
	   									}
									}
		   							sDateSQL = " AND";
								}
								break;
							default:
								// Lower bound for "Between Dates", "On Date" and any unrecognised
								// search text.
								if (dtFrom.ToString() != null) {
									if (intDBType == DBMS.ACCESS) {
										sLatestSQL = sLatestSQL + sDateSQL + " FullCatalog.DateStamp >= #" + dtFrom.ToString(ci) + "# ";
									} else if (intDBType == DBMS.SQLITE) {
									sLatestSQL = sLatestSQL + sDateSQL + " FullCatalog.DateStamp >= '" + dtFrom.ToString(ci) + "' ";
									}
									sDateSQL = " AND";
								}
								switch (sDateSearch) {
									case "Between Dates":
										if (dtTo.ToString() != null) {
											if (intDBType == DBMS.ACCESS) {
												sLatestSQL = sLatestSQL + sDateSQL + " FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
											} else if (intDBType == DBMS.SQLITE) {
											sLatestSQL = sLatestSQL + sDateSQL + " FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
											}
										} 
										break;
									case "On Date":
										// On Date overwrites the dtTo parameter with dtFrom plus
										// one day, giving dtFrom <= DateStamp <= dtFrom + 1 day.
										// Example: dtFrom at midnight of day D includes stamps up
										// to and including midnight of D+1. The later blocks
										// recompute dtTo the same way.
										dtTo = dtFrom.AddDays(1);
										if (intDBType == DBMS.ACCESS) {
											sLatestSQL = sLatestSQL + sDateSQL + " FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
										} else if (intDBType == DBMS.SQLITE) {
										sLatestSQL = sLatestSQL + sDateSQL + " FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
										}
										sDateSQL = " AND";
										break;
								}
								// The location flag is added after the date bounds, using whatever
								// joiner sDateSQL holds at this point.
								if (sBackupLocation != null) {
									if (intDBType == DBMS.ACCESS) {
										if (sBackupLocation=="Local"){
											sLatestSQL = sLatestSQL + sDateSQL + " Mid(FullCatalog.BackupLocation,2,1)='1' ";
										}else if(sBackupLocation=="Cloud"){
											sLatestSQL = sLatestSQL + sDateSQL + " Mid(FullCatalog.BackupLocation,3,1)='1' ";
										}else if(sBackupLocation=="Server"){
											sLatestSQL = sLatestSQL + sDateSQL + " Mid(FullCatalog.BackupLocation,1,1)='1' ";
										}
									} else if (intDBType == DBMS.SQLITE) {
									    if (sBackupLocation=="Local"){
				    							sLatestSQL = sLatestSQL + sDateSQL + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
										}else if(sBackupLocation=="Cloud"){
		    									sLatestSQL = sLatestSQL + sDateSQL + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
										}else if(sBackupLocation=="Server"){
											sLatestSQL = sLatestSQL + sDateSQL + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
									    sDateSQL = " AND";
								}
								break;
						}
					} else {
						// With no date bounds, the location test is the only predicate, so it
						// opens the clause with " Where" directly and sDateSQL is not used.
						if (sBackupLocation != null) {
							
							if (intDBType == DBMS.ACCESS) {
								if (sBackupLocation=="Local"){
									sLatestSQL = sLatestSQL + " Where Mid(FullCatalog.BackupLocation,2,1)='1' ";
								}else if(sBackupLocation=="Cloud"){
									sLatestSQL = sLatestSQL + " Where Mid(FullCatalog.BackupLocation,3,1)='1' ";
								}else if(sBackupLocation=="Server"){
									sLatestSQL = sLatestSQL + " Where Mid(FullCatalog.BackupLocation,1,1)='1' ";
								}
							} else if (intDBType == DBMS.SQLITE) {
							    if (sBackupLocation=="Local"){
			    					sLatestSQL = sLatestSQL + " Where Substring(FullCatalog.BackupLocation,2,1)='1' ";
							}else if(sBackupLocation=="Cloud"){
    	    						sLatestSQL = sLatestSQL + " Where Substring(FullCatalog.BackupLocation,3,1)='1' ";
							}else if(sBackupLocation=="Server"){
    							sLatestSQL = sLatestSQL + " Where Substring(FullCatalog.BackupLocation,1,1)='1' ";
							}
							}
						
						}
						
					}

					// Closes qryGetLatest with one row per OrigName. Its ID column is what
					// FullCatalogLatest joins on.
					sLatestSQL = sLatestSQL + " GROUP BY FullCatalog.OrigName";

					cmdQuery.CommandText = sLatestSQL;
					Manager.WriteLog(@"QUERY 4 - " + cmdQuery.CommandText);

					if (cmdQuery.Connection.State != System.Data.ConnectionState.Open) {
						cmdQuery.Connection.Open();
					}
					// No inner try surrounds this execute, so a failure reaches the outer catch
					// and is rethrown to the caller.
					cmdQuery.ExecuteNonQuery();

				// Latest-only listings read a per-name grouping object. Otherwise the final SELECT
				// reads FullCatalog with every version.
				if (bLatestOnly) { // Latest ONLY
					// Without a set, the grouping is built over the whole catalog as
					// FullCatalogLatest.
					if (lngSetID == 0) {
						// ------------------ SETS DISABLED
						// +++++++++++++FullCatalog
		    sGroupTable = "FullCatalogLatest";
					    DeleteQuery(sGroupTable);
					    // The join to qryGetLatest narrows each OrigName to the rows carrying that
					    // name's maximum ID, and Status = 2 keeps only those. The Access First()
					    // and SQLite Min() aggregates exist to satisfy GROUP BY OrigName.
					    if (intDBType == DBMS.ACCESS) {
					    sQueryBase = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
					    sQueryBase = sQueryBase + "First(FullCatalog.ID) AS ID, First(FullCatalog.SetNameID) AS SetNameID, First(FullCatalog.Extension) AS Extension, ";
					    sQueryBase = sQueryBase + "First(FullCatalog.File) AS File, First(FullCatalog.Restore) AS Restore, First(FullCatalog.OrigSize) AS OrigSize, First(FullCatalog.Status) AS Status, ";
					    sQueryBase = sQueryBase + "First(FullCatalog.PrepSize) AS PrepSize, First(FullCatalog.Attributes) AS Attributes, First(FullCatalog.Filename) AS Filename, ";
					    sQueryBase = sQueryBase + "First(FullCatalog.StoreMethod) AS StoreMethod, First(FullCatalog.StoreName) AS StoreName, ";
					    sQueryBase = sQueryBase + "First(FullCatalog.LongPathID) AS LongPathID, First(FullCatalog.SetName) AS SetName, First(FullCatalog.SubFolder) AS SubFolder, First(FullCatalog.FullPFolder) AS FullPFolder, ";
					    sQueryBase = sQueryBase + "First(FullCatalog.Plugin) AS Plugin, First(FullCatalog.PatchName) AS PatchName, First(FullCatalog.DependentFolder) as DependentFolder, First(FullCatalog.Patch) AS Patch, First(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
					    sQueryBase = sQueryBase + "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
					} else if (intDBType == DBMS.SQLITE) {
					    sQueryBase = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
					    sQueryBase = sQueryBase + "Min(FullCatalog.ID) AS ID, Min(FullCatalog.SetNameID) AS SetNameID, Min(FullCatalog.Extension) AS Extension, ";
					    sQueryBase = sQueryBase + "Min(FullCatalog.[File]) AS [File], FullCatalog.[Restore] AS [Restore], Min(FullCatalog.OrigSize) AS OrigSize, Min(FullCatalog.Status) AS Status, ";
					    sQueryBase = sQueryBase + "Min(FullCatalog.PrepSize) AS PrepSize, Min(FullCatalog.Attributes) AS Attributes, Min(FullCatalog.Filename) AS Filename, ";
					    sQueryBase = sQueryBase + "Min(FullCatalog.StoreMethod) AS StoreMethod, Min(FullCatalog.StoreName) AS StoreName, ";
					    sQueryBase = sQueryBase + "Min(FullCatalog.LongPathID) AS LongPathID, Min(FullCatalog.SetName) AS SetName, Min(FullCatalog.SubFolder) AS SubFolder, Min(FullCatalog.FullPFolder) AS FullPFolder, ";
					    sQueryBase = sQueryBase + "Min(FullCatalog.Plugin) AS Plugin, Min(FullCatalog.PatchName) AS PatchName, Min(FullCatalog.DependentFolder) as DependentFolder, Min(FullCatalog.Patch) AS Patch, Min(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
					    sQueryBase = sQueryBase + "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
					}
						// The same date bounds used in qryGetLatest are applied again to the
						// joined rows. They start with AND because the Status predicate already
						// opened the WHERE.
						if (!bAllDate) {
							if (sDateSearch == "Before Date") {
								if (intDBType == DBMS.ACCESS) {
									sQueryBase = sQueryBase + "AND FullCatalog.DateStamp <= #" + dtFrom.ToString(ci) + "# ";
								} else if (intDBType == DBMS.SQLITE) {
								sQueryBase = sQueryBase + "AND FullCatalog.DateStamp <= '" + dtFrom.ToString(ci) + "' ";
								}
							} else {
								if (dtFrom.ToString() != null) {
									if (intDBType == DBMS.ACCESS) {
										sQueryBase = sQueryBase + "AND FullCatalog.DateStamp >= #" + dtFrom.ToString(ci) + "# ";
									} else if (intDBType == DBMS.SQLITE) {
									sQueryBase = sQueryBase + "AND FullCatalog.DateStamp >= '" + dtFrom.ToString(ci) + "' ";
									}
								}
								if (sDateSearch == "Between Dates") {
									if (dtTo.ToString() != null) {
										if (intDBType == DBMS.ACCESS) {
											sQueryBase = sQueryBase + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
										} else if (intDBType == DBMS.SQLITE) {
										sQueryBase = sQueryBase + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
										}
									}
								} else if (sDateSearch == "On Date") {
									dtTo = dtFrom.AddDays(1);
									if (intDBType == DBMS.ACCESS) {
										sQueryBase = sQueryBase + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
									} else if (intDBType == DBMS.SQLITE) {
									sQueryBase = sQueryBase + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
									}
								}
							}
						}
						// Unlike qryGetLatest, the location test here is added whether or not
						// dates are filtered.
						if (sBackupLocation!=null){
							if (intDBType == DBMS.ACCESS) {
								if (sBackupLocation=="Local"){
									sQueryBase = sQueryBase + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
								}else if(sBackupLocation=="Cloud"){
									sQueryBase = sQueryBase + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
								}else if(sBackupLocation=="Server"){
									sQueryBase = sQueryBase + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
								}
							} else if (intDBType == DBMS.SQLITE) {
		    					if (sBackupLocation=="Local"){
		    						sQueryBase = sQueryBase + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
								}else if(sBackupLocation=="Cloud"){
    								sQueryBase = sQueryBase + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
								}else if(sBackupLocation=="Server"){
									sQueryBase = sQueryBase + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
								}
							}
						}

		    // Access groups by name and orders the stored query newest first. SQLite groups by
		    // name and Restore and has no ORDER BY in the view, but the final SELECT orders by
		    // DateStamp anyway.
		    if (intDBType == DBMS.ACCESS) {
			sQueryBase = sQueryBase + "GROUP BY FullCatalog.OrigName ORDER BY First(FullCatalog.DateStamp) DESC, First(FullCatalog.ID) DESC;";
			} else if (intDBType == DBMS.SQLITE) {
			sQueryBase = sQueryBase + "GROUP BY FullCatalog.OrigName, FullCatalog.[Restore]";
			}
		    if (intDBType == DBMS.ACCESS) {
		    cmdQuery.CommandText = "CREATE PROC " + sGroupTable + " AS " + sQueryBase;
		    } else if (intDBType == DBMS.SQLITE) {
		    cmdQuery.CommandText = "CREATE VIEW " + sGroupTable + " AS " + sQueryBase;
		    }
		    Manager.WriteLog(@"QUERY 5 - " + cmdQuery.CommandText);
					    if (cmdQuery.Connection.State != System.Data.ConnectionState.Open) {
						cmdQuery.Connection.Open();
					    }
					    cmdQuery.ExecuteNonQuery();
					} else {
						// ++++++++++++FullCatalogBySet
		    sGroupTable = "FullCatalogBySet";
					    // With a set chosen, FullCatalogBySet is replaced by a version restricted
					    // to lngSetID. qryGetLatestBySet selects from this name, so its per-name
					    // maxima then cover only that set.
					    DeleteQuery(sGroupTable);
	if (intDBType == DBMS.ACCESS) {
	sQueryBase = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IIF(IsNull([LongPaths.LongPath]),[FullCatalog.Filename],[LongPaths.LongPath]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation "; 
	} else if (intDBType == DBMS.SQLITE) {

	sQueryBase = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, CAST(IsNull(LongPaths.[LongPath],FullCatalog.[Filename])  AS nvarchar) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
	}
						// The trailing ';' is appended here and cut off just below, before the
						// WHERE clause is attached.
						sQueryBase = sQueryBase + "FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID;";

						// Strip out the last ';' character and add Where clause
						iNextSpace = sQueryBase.IndexOf(";");
						if (iNextSpace == 0) iNextSpace = sQueryBase.Length;
						// While sExtSQL is null, the set predicate is used. Example: lngSetID 7
						// gives "... WHERE FullCatalog.SetNameID = 7".
						if (sExtSQL != null) { // NO Sets, just extensions
							sQueryBase = sQueryBase.Substring(0, iNextSpace) + " WHERE FullCatalog.Extension " + sExtSQL;
						} else {
							sQueryBase = sQueryBase.Substring(0, iNextSpace) + " WHERE FullCatalog.SetNameID = " + lngSetID;
						}

						// Date bounds follow the set predicate, each prefixed with AND.
						if (!bAllDate) {
							if (sDateSearch == "Before Date") {
								if (intDBType == DBMS.ACCESS) {
									sQueryBase = sQueryBase + " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(ci) + "# ";
								} else if (intDBType == DBMS.SQLITE) {
								sQueryBase = sQueryBase + " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(ci) + "' ";
								}
							} else {
								if (dtFrom.ToString() != null) {
									if (intDBType == DBMS.ACCESS) {
										sQueryBase = sQueryBase + " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(ci) + "# ";
									} else if (intDBType == DBMS.SQLITE) {
									sQueryBase = sQueryBase + " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(ci) + "' ";
									}
								}
								if (sDateSearch == "Between Dates") {
									if (dtTo.ToString() != null) {
										if (intDBType == DBMS.ACCESS) {
											sQueryBase = sQueryBase + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
										} else if (intDBType == DBMS.SQLITE) {
										sQueryBase = sQueryBase + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
										}
									}
								} else if (sDateSearch == "On Date") {
									dtTo = dtFrom.AddDays(1);
									if (intDBType == DBMS.ACCESS) {
										sQueryBase = sQueryBase + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
									} else if (intDBType == DBMS.SQLITE) {
									sQueryBase = sQueryBase + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
									}
								}
								if (sBackupLocation != null) {
									if (intDBType == DBMS.ACCESS) {
										if (sBackupLocation=="Local"){
											sQueryBase = sQueryBase + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
										}else if(sBackupLocation=="Cloud"){
											sQueryBase = sQueryBase + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
										}else if(sBackupLocation=="Server"){
											sQueryBase = sQueryBase + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
										}
									} else if (intDBType == DBMS.SQLITE) {
				    						if (sBackupLocation=="Local"){
				    							sQueryBase = sQueryBase + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
				    						}else if(sBackupLocation=="Cloud"){
		    									sQueryBase = sQueryBase + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
		    						}else if(sBackupLocation=="Server"){
		    							sQueryBase = sQueryBase + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
									}
									}
								}
							}
						}else{
							// With bAllDate, only the location test is appended after the set
							// predicate.
							if (sBackupLocation != null) {
								if (intDBType == DBMS.ACCESS) {
									if (sBackupLocation=="Local"){
										sQueryBase = sQueryBase + " AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
									}else if(sBackupLocation=="Cloud"){
										sQueryBase = sQueryBase + " AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
									}else if(sBackupLocation=="Server"){
										sQueryBase = sQueryBase + " AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
									}
								} else if (intDBType == DBMS.SQLITE) {
								if (sBackupLocation=="Local"){
		    					sQueryBase = sQueryBase + " AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
								}else if(sBackupLocation=="Cloud"){
	    						sQueryBase = sQueryBase + " AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
								}else if(sBackupLocation=="Server"){
		    						sQueryBase = sQueryBase + " AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
								}
								}
							}
						}

						// The set-filtered FullCatalogBySet is created under the same name the
						// grouping query already selects from.
						if (intDBType == DBMS.ACCESS) {
							cmdQuery.CommandText = "CREATE PROC " + sGroupTable + " AS " + sQueryBase;
						} else if (intDBType == DBMS.SQLITE) {
						cmdQuery.CommandText = "CREATE VIEW " + sGroupTable + " AS " + sQueryBase;
						}
						Manager.WriteLog(@"QUERY 6 - " + cmdQuery.CommandText);

					    if (cmdQuery.Connection.State != System.Data.ConnectionState.Open) {
						cmdQuery.Connection.Open();
					    }
					    cmdQuery.ExecuteNonQuery();

				    // Now add FullCatalogLatestBySet for Restore
					    sGroupTable = "FullCatalogLatestBySet";
				// FullCatalogLatestBySet joins FullCatalogBySet to qryGetLatestBySet on ID and
				// keeps Status = 2, giving one row per OrigName within the set. No date predicates
				// are added here because the date bounds already sit inside FullCatalogBySet.
				if (intDBType == DBMS.ACCESS) {
				sQueryBase = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
				sQueryBase = sQueryBase + "First(FullCatalogBySet.ID) AS ID, First(FullCatalogBySet.SetNameID) AS SetNameID, ";
				sQueryBase = sQueryBase + "First(FullCatalogBySet.Extension) AS Extension, First(FullCatalogBySet.OrigSize) AS OrigSize, First(FullCatalogBySet.File) AS File, ";
				sQueryBase = sQueryBase + "First(FullCatalogBySet.PrepSize) AS PrepSize, First(FullCatalogBySet.Restore) AS Restore, First(FullCatalogBySet.Status) AS Status, ";
				sQueryBase = sQueryBase + "First(FullCatalogBySet.Attributes) AS Attributes, First(FullCatalogBySet.Filename) AS Filename, ";
				sQueryBase = sQueryBase + "First(FullCatalogBySet.StoreMethod) AS StoreMethod, First(FullCatalogBySet.StoreName) AS StoreName, ";
				sQueryBase = sQueryBase + "First(FullCatalogBySet.LongPathID) AS LongPathID, First(FullCatalogBySet.SetName) AS SetName, First(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
				sQueryBase = sQueryBase + "First(FullCatalogBySet.Plugin) AS Plugin, First(FullCatalogBySet.PatchName) AS PatchName, First(FullCatalogBySet.DependentFolder) as DependentFolder, First(FullCatalogBySet.Patch) AS Patch, First(FullCatalogBySet.SubFolder) AS SubFolder, First(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";
				sQueryBase = sQueryBase + "From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID WHERE FullCatalogBySet.Status = 2 ";
			} else if (intDBType == DBMS.SQLITE) {
				sQueryBase = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
				sQueryBase = sQueryBase + "Min(FullCatalogBySet.ID) AS ID, Min(FullCatalogBySet.SetNameID) AS SetNameID, ";
				sQueryBase = sQueryBase + "Min(FullCatalogBySet.Extension) AS Extension, Min(FullCatalogBySet.OrigSize) AS OrigSize, Min(FullCatalogBySet.[File]) AS [File], ";
				sQueryBase = sQueryBase + "Min(FullCatalogBySet.PrepSize) AS PrepSize, FullCatalogBySet.[Restore] AS [Restore], Min(FullCatalogBySet.Status) AS Status, ";
				sQueryBase = sQueryBase + "Min(FullCatalogBySet.Attributes) AS Attributes, Min(FullCatalogBySet.Filename) AS Filename, ";
				sQueryBase = sQueryBase + "Min(FullCatalogBySet.StoreMethod) AS StoreMethod, Min(FullCatalogBySet.StoreName) AS StoreName, ";
				sQueryBase = sQueryBase + "Min(FullCatalogBySet.LongPathID) AS LongPathID, Min(FullCatalogBySet.SetName) AS SetName, Min(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
				sQueryBase = sQueryBase + "Min(FullCatalogBySet.Plugin) AS Plugin, Min(FullCatalogBySet.PatchName) AS PatchName, Min(FullCatalogBySet.DependentFolder) as DependentFolder, Min(FullCatalogBySet.Patch) AS Patch, Min(FullCatalogBySet.SubFolder) AS SubFolder, Min(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";
				sQueryBase = sQueryBase + "From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID WHERE FullCatalogBySet.Status = 2 ";
			}
						// The location test reads FullCatalogBySet.BackupLocation with the same
						// character positions as elsewhere.
						if (sBackupLocation != null) {
							if (intDBType == DBMS.ACCESS) {
								if (sBackupLocation=="Local"){
									sQueryBase = sQueryBase + " AND Mid(FullCatalogBySet.BackupLocation,2,1)='1' ";
								}else if(sBackupLocation=="Cloud"){
									sQueryBase = sQueryBase + " AND Mid(FullCatalogBySet.BackupLocation,3,1)='1' ";
								}else if(sBackupLocation=="Server"){
									sQueryBase = sQueryBase + " AND Mid(FullCatalogBySet.BackupLocation,1,1)='1' ";
								}
							} else if (intDBType == DBMS.SQLITE) {
			    				if (sBackupLocation=="Local"){
				    				sQueryBase = sQueryBase + " AND Substring(FullCatalogBySet.BackupLocation,2,1)='1' ";
								}else if(sBackupLocation=="Cloud"){
		    						sQueryBase = sQueryBase + " AND Substring(FullCatalogBySet.BackupLocation,3,1)='1' ";
								}else if(sBackupLocation=="Server"){
    								sQueryBase = sQueryBase + " AND Substring(FullCatalogBySet.BackupLocation,1,1)='1' ";
								}
							}
						}
	    // Same split as FullCatalogLatest: Access uses First() and ORDER BY, SQLite groups by
	    // OrigName and Restore.
	    if (intDBType == DBMS.ACCESS) {
		    sQueryBase = sQueryBase + "GROUP BY FullCatalogBySet.OrigName ORDER BY First(FullCatalogBySet.DateStamp) DESC;";
		    } else if (intDBType == DBMS.SQLITE) {
		    sQueryBase = sQueryBase + "GROUP BY FullCatalogBySet.OrigName, FullCatalogBySet.[Restore]";
		    }
					    // The old object is dropped only after its replacement text is ready,
					    // immediately before the CREATE.
					    DeleteQuery(sGroupTable);
				if (intDBType == DBMS.ACCESS) {
					cmdQuery.CommandText = "CREATE PROC " + sGroupTable + " AS " + sQueryBase;
				} else if (intDBType == DBMS.SQLITE) {
				cmdQuery.CommandText = "CREATE VIEW " + sGroupTable + " AS " + sQueryBase;
				}
				Manager.WriteLog(@"QUERY 7 - " + cmdQuery.CommandText);
					    if (cmdQuery.Connection.State != System.Data.ConnectionState.Open) {
						cmdQuery.Connection.Open();
					    }
					    cmdQuery.ExecuteNonQuery();
					    // sGroupTable names the object the final SELECT reads.
					    sGroupTable = "FullCatalogLatestBySet";
					}
				} else {
					// ------------------ ALL VERSIONS
					// ++++++++++++FullCatalog
		    sGroupTable = "FullCatalog";
					// For all versions, no grouping object is created and FullCatalog is read
					// directly. The date and location predicates are gathered in sDateWhere, each
					// beginning with AND, so they can be appended after the other predicates.
					if (!bAllDate) {
						if (sDateSearch == "Before Date") {
							if (intDBType == DBMS.ACCESS) {
								sDateWhere = " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(ci) + "# ";
							}else if (intDBType == DBMS.SQLITE) {
							sDateWhere = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(ci) + "' ";
							}
						} else {
							// Lower bound for "Between Dates", "On Date" and any other search
							// text.
							if (dtFrom.ToString() != null) {
								if (intDBType == DBMS.ACCESS) {
									sDateWhere = " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(ci) + "# ";
								} else if (intDBType == DBMS.SQLITE) {
								sDateWhere = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(ci) + "' ";
								}
							}
							if (sDateSearch == "Between Dates") {
								if (dtTo.ToString() != null) {
									if (intDBType == DBMS.ACCESS) {
										sDateWhere = sDateWhere + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
									} else if (intDBType == DBMS.SQLITE) {
									sDateWhere = sDateWhere + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
									}
								}
							} else if (sDateSearch == "On Date") {
								// Same one-day window as above: DateStamp from dtFrom up to and
								// including dtFrom plus one day.
								dtTo = dtFrom.AddDays(1);
								if (intDBType == DBMS.ACCESS) {
									sDateWhere = sDateWhere + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
								} else if (intDBType == DBMS.SQLITE) {
								sDateWhere = sDateWhere + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
								}
							}
						}
					}
					// When bAllDate is true, sDateWhere starts with this "AND ..." text. It still
					// reads correctly because the status predicate before it ends with a space.
					if (sBackupLocation != null) {
						if (intDBType == DBMS.ACCESS) {
							if (sBackupLocation=="Local"){
								sDateWhere = sDateWhere + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
							}else if(sBackupLocation=="Cloud"){
								sDateWhere = sDateWhere + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
							}else if(sBackupLocation=="Server"){
								sDateWhere = sDateWhere + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
							}
						} else if (intDBType == DBMS.SQLITE) {
		    				if (sBackupLocation=="Local"){
		    					sDateWhere = sDateWhere + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
							}else if(sBackupLocation=="Cloud"){
		    					sDateWhere = sDateWhere + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
							}else if(sBackupLocation=="Server"){
		    					sDateWhere = sDateWhere + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
							}
						}
					}
				}
					// The set predicate is qualified by the chosen object. Example: lngSetID 7 in
					// the latest path gives "(FullCatalogLatestBySet.SetNameID = 7)".
					if (lngSetID!=0) {
						sSetSQL = "(" + sGroupTable + ".SetNameID = " + lngSetID + ")";
					} else {
						sSetSQL = null;
					}

					if (sExtSQL != null) {
						sExtSQL = "(" + sGroupTable + ".Extension " + sExtSQL + ")";
					}

					// Each ';'-separated term becomes one substring match on OrigName, and the
					// matches are ORed. Example: "*.doc;report" gives "((X.OrigName Like '%.doc%')
					// OR (X.OrigName Like '%report%'))".
					string[] szSearch = sMask.Split(';');
					foreach (string szSearchTerm in szSearch) {
						szSearchTerms = szSearchTerm;
						// Single quotes are doubled so the term stays inside the SQL string
						// literal. Example: a'b becomes a''b.
						if (szSearchTerms.IndexOf("'") >= 0) szSearchTerms = szSearchTerms.Replace("'", "''");
						// Empty terms and the match-all forms "*.*" and "*" add no predicate.
						if ((szSearchTerms != "") && (szSearchTerms != "*.*") && (szSearchTerms != "*")) {
							// Stars are removed and the term is wrapped in % on both sides, so
							// matching is by substring. Example: "*.doc" becomes '%.doc%', which
							// also matches "a.docx".
							if (szSearchTerms.IndexOf("*") >= 0) {
								sMaskFile = szSearchTerms.Replace("*", "");
								if (sMaskSQL != null) {
									sMaskSQL = sMaskSQL + " OR ";
								}
								sMaskSQL = sMaskSQL + "(" + sGroupTable + ".OrigName Like '%" + sMaskFile + "%')";
							} else {
								if (sMaskSQL != null) {
									sMaskSQL = sMaskSQL + " OR ";
								}
								sMaskSQL = sMaskSQL + "(" + sGroupTable + ".OrigName Like '%" + szSearchTerms + "%')";
							}
						}
					}
					// The parentheses keep the ORed terms together when they are joined to other
					// predicates with AND.
					if (sMaskSQL != null) {
						sMaskSQL = "(" + sMaskSQL + ")";
					}

					// Status is 2 for Successful Backups
					sSQL = "(" + sGroupTable + ".Status = 2) ";
					// Without a set, the query is the mask (unless sMask as a whole is match-all),
					// then status, then any date or location predicates, newest first.
					if (lngSetID == 0) {
						sQueryBase = "SELECT " + sGroupTable + ".* from " + sGroupTable ;
						// This tests the whole sMask rather than the individual terms.
						if (sMask == "" || sMask == "*.*" || sMask == "*") {
							sQueryBase = sQueryBase + " WHERE " + sSQL;
						} else {
							sQueryBase = sQueryBase + " WHERE " + sMaskSQL + " AND " + sSQL;
					}
						// sDateWhere is non-null only in the all-versions path. In the latest
						// paths these bounds are already built into the grouping objects.
						if (sDateWhere != null) sQueryBase += sDateWhere;
							sQueryBase = sQueryBase + " ORDER BY " + sGroupTable + ".DateStamp DESC ";
					} else {
						// With a set, predicates follow in this order: set, extension, mask,
						// date/location, status.
						sQueryBase = "SELECT " + sGroupTable + ".* from " + sGroupTable + " WHERE ";
						if (sSetSQL != null) sQueryBase += sSetSQL;
						if (sExtSQL != null) {
							sQueryBase = sQueryBase + " AND " + sExtSQL;
						}
						if (sMaskSQL != null) {
							sQueryBase = sQueryBase + " AND " + sMaskSQL;
						}
						if (sDateWhere != null) sQueryBase += sDateWhere;
						if (sSQL != null) {
							sQueryBase = sQueryBase + " AND " + sSQL;
						}
						sQueryBase = sQueryBase + " ORDER BY " + sGroupTable + ".DateStamp DESC ";

					}
					// This is the only statement in the main path that returns rows. Every earlier
					// one only defines objects.
					cmdQuery.CommandText = sQueryBase;
					Manager.WriteLog(@"QUERY 8 - " + cmdQuery.CommandText);

					if (cmdQuery.Connection.State != System.Data.ConnectionState.Open) {
						cmdQuery.Connection.Open();
					}
					// The connection is left open because the reader needs it until the caller
					// closes the reader.
					myQuery= cmdQuery.ExecuteReader();
			} catch (Exception) {
				// Rethrowing keeps the original stack trace. Failures from QUERY 3 onward reach
				// the caller instead of a null reader.
				throw;
			}
		}
		// Null only when the "-1" query failed. The other path either returns a reader or throws.
		return myQuery;
	}
	}
}
