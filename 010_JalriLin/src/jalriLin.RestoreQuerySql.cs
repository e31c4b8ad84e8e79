/*
 * Builds the SQL that lists catalog file rows and returns an open SqlDataReader over them. Rows
 * can be filtered by set, file-name mask, date window and backup location. A mask of "-1" skips
 * everything else and reads only rows flagged as deleted. Other masks first drop and recreate a
 * chain of saved queries through the shared sqlConn and command. These are FullCatalogBySet,
 * qryGetLatestBySet and qryGetLatest, plus FullCatalogLatest or FullCatalogLatestBySet when only
 * the newest versions are wanted. A final SELECT is then assembled against whichever object
 * sViewName names at the end. Each statement is written in one of two dialects chosen by
 * intDBType: 0 uses # date delimiters, Mid, First and CREATE PROC, and 1 uses quoted dates,
 * Substring, Min and CREATE VIEW.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.IO;
using Restore.UIControls;
using Dart.PowerTCP.Ftp;
using System.Globalization;

namespace JalriLin 
{
	/// <summary>
	/// Summary description for jalriLin.
	/// </summary>
	public partial class jalriLin : System.Windows.Forms.Form
	{
		/// <summary>
		/// Returns a reader over the chosen view, ordered newest DateStamp first. lngSetID 0 means
		/// no set filter, bLatestOnly keeps one row per OrigName, and bAllDate true ignores dtFrom,
		/// dtTo and sDateSearch. sDateSearch may be "Before Date", "Between Dates" or "On Date";
		/// any other text falls through to a lower bound only. sBackupLocation null skips the
		/// location test, and values other than "Local", "Cloud" or "Server" add nothing. The
		/// reader keeps sqlConn busy until the caller closes it.
		/// </summary>
		private SqlDataReader RestoreQuery_SQL(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation)
		{
			// Every statement below is logged with a "QUERY n" label before it runs, so a failure
			// in the log can be matched to the exact SQL text that caused it.
			Manager.WriteLog("CALLING RestoreQuery_SQL()...");
			int pos;
			string sql = null;
			string sMainSql = null;
			string sDeleteSql = null;
			string sExtSql = null;
			string sMaskSql = null; 
			string sViewName = null;
			string sAdtlWhere = null;
			// One command object is reused for every statement in this method; only CommandText
			// changes between executions, and its Connection is set to the shared sqlConn before
			// the first use.
			SqlCommand command	= new SqlCommand();
			
			SqlDataReader myReader = null;
			string sStatusSql = null;
			// wc holds the keyword that joins the next condition onto qryGetLatest: " WHERE" for
			// the first clause, then " AND" for every clause after it.
			string wc =" WHERE";
			string sPart = null;
			string sMaskPartInit = null;
			// Every date is formatted with en-US rules, putting month before day, so the SQL text
			// does not depend on the machine's regional settings.
			System.Globalization.CultureInfo ci = new System.Globalization.CultureInfo("en-US");
			// The mask value "-1" selects only rows whose Delete column is -1 and ignores set,
			// date, location and latest-only arguments entirely.
			if (sMask == "-1")
			{
				//Deleted filenames
				try
				{
					command.Connection  = sqlConn;

					// The LongPaths join is a RIGHT JOIN, so catalog rows without a long path are
					// kept, and OrigName falls back to the short Filename when LongPath is null.
					command.CommandText = "SELECT [Catalog].ID, [Catalog].DateStamp, [Catalog].SetNameID, [Catalog].Extension, [Catalog].[File], [Catalog].[Restore], [Catalog].Status, [Catalog].Attributes, [Catalog].Filename, [Catalog].StoreMethod, [Catalog].StoreName, [Catalog].LongPathID, [Catalog].OrigSize, [Catalog].PrepSize, [Catalog].TrfResult, [Catalog].PrepResult, [Catalog].Patch, [Catalog].FullPFolder, LongPaths.LongPath, IsNull(LongPaths.[LongPath], [Catalog].[Filename]) AS OrigName, SetNames.Name AS SetName, [Catalog].SubFolder, [Catalog].EncryptMethod, [Catalog].Plugin, [Catalog].ModifiedDate, [Catalog].PatchName, [Catalog].DependentFolder FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [Catalog] ON LongPaths.PathID = [Catalog].LongPathID) ON SetNames.ID = [Catalog].SetNameID Where [Catalog].[Delete]=-1";
					Manager.WriteLog("QUERY 1 - " + command.CommandText);
					// The connection is opened only if it is not already open, and it is left open
					// afterwards because the returned reader needs it.
					if (command.Connection.State != ConnectionState.Open)
					{
						command.Connection.Open();
					}
					myReader = command.ExecuteReader();
				}
				catch (Exception ex)
				{
					// A failure here is only logged, so myReader stays null and the caller
					// receives null instead of an exception.
					Manager.WriteLog("RestoreQuery_SQL() QUERY 1 failed: " + ex.Message);
				}
			}
			else
			{
				try
				{
					// Both grouped queries are dropped up front; any error, such as the object not
					// existing yet, is swallowed so the rebuild can continue.
					DeleteQuery("qryGetLatestBySet");
					DeleteQuery("qryGetLatest");
				}
				catch (Exception ex) 
				{
				}
				try
				{
					command.Connection  = sqlConn;

					// This first FullCatalogBySet covers all sets with no filter. It exists so
					// qryGetLatestBySet below has a source. If latest-only is requested for a
					// specific set, it is dropped and rebuilt later with a set filter.
					sViewName = "FullCatalogBySet";
					DeleteQuery(sViewName);
					// Errors while creating this first FullCatalogBySet are swallowed, so the
					// method continues even when the CREATE fails.
					try
					{
						if (intDBType == 0)
						{
							sql = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IsNull(LongPaths.[LongPath], FullCatalog.[Filename]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
						}
						else if (intDBType == 1)
						{
							sql = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IsNull(LongPaths.[LongPath], FullCatalog.[Filename]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
						}
						// The same FROM clause serves both dialects, so only the column list
						// differs above. It carries the same RIGHT JOIN and OrigName fallback as
						// the deleted-rows query.
						sql = sql + "FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID";
						// Dialect 0 stores the SELECT as a procedure and dialect 1 as a view;
						// everything later selects from it by name either way.
						if (intDBType == 0)
						{
							command.CommandText = "CREATE PROC FullCatalogBySet AS " + sql;
						}
						else if (intDBType == 1)
						{
							command.CommandText = "CREATE VIEW  FullCatalogBySet AS " + sql;
						}
						Manager.WriteLog("QUERY 2 - " + command.CommandText);
						if (command.Connection.State != ConnectionState.Open)
						{
							command.Connection.Open();
						}
						command.ExecuteNonQuery();
					}
					catch (Exception ex)
					{
	
					}
					// qryGetLatestBySet takes, per OrigName, the newest DateStamp and the highest
					// ID as two separate maxima. It must be created after FullCatalogBySet because
					// it selects from it.
					if (intDBType == 0)
					{
						command.CommandText = "CREATE PROC qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.ID) AS ID From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName;";
					}
					else if (intDBType == 1)
					{
						command.CommandText = "CREATE VIEW qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.[ID]) AS [ID] From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName";
					}
					Manager.WriteLog("QUERY 3 - " + command.CommandText);
					if (command.Connection.State != ConnectionState.Open)
					{
						command.Connection.Open();
					}
					// Unlike the first FullCatalogBySet creation, a failure here is not swallowed.
					// It propagates to the outer catch and is rethrown to the caller.
					command.ExecuteNonQuery();
					
					// qryGetLatest groups FullCatalog itself, not FullCatalogBySet. Its WHERE
					// clause is built from the date and location arguments before the GROUP BY
					// closes it.
					if (intDBType == 0)
					{
						sql = "CREATE PROC qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";
					}
					else if (intDBType == 1)
					{
						sql = "CREATE VIEW qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";
					}
					// Only with bAllDate false do date bounds go into qryGetLatest. Backup
					// location is then appended inside each date branch; with bAllDate true it is
					// handled in the else branch further down.
					if (bAllDate == false)
					{
						//specific date or dates
						if (sDateSearch == "Before Date")
						{
							if (intDBType == 0)
							{
								// Before Date sets only an upper bound: rows at or before dtFrom
								// pass, and dtTo is ignored.
								sql = sql + wc + " FullCatalog.DateStamp <= #" +  dtFrom.ToString(ci) + "# "; 
							}
							else if (intDBType == 1)
							{
								sql = sql + wc + " FullCatalog.DateStamp <= '" + dtFrom.ToString(ci) + "' ";
							}
							// After the first clause wc becomes " AND". For example, "Before Date"
							// with "Cloud" yields " WHERE FullCatalog.DateStamp <= #...# AND
							// Mid(FullCatalog.BackupLocation,3,1)='1' ".
							wc = " AND";
							if ((sBackupLocation != null))
							{
								if (intDBType == 0)
								{
									// BackupLocation is read as a string of flag characters with
									// 1-based positions: position 1 is Server, 2 is Local and 3 is
									// Cloud. A value of "101" therefore matches Server and Cloud
									// but not Local.
									if (sBackupLocation == "Local")
									{
										sql = sql + wc + " Mid(FullCatalog.BackupLocation,2,1)='1' ";
									}
									else if (sBackupLocation == "Cloud")
									{
										sql = sql + wc + " Mid(FullCatalog.BackupLocation,3,1)='1' ";
									}
									else if (sBackupLocation == "Server")
									{
										sql = sql + wc + " Mid(FullCatalog.BackupLocation,1,1)='1' ";
									}
								}
								else if (intDBType == 1)
								{
									if (sBackupLocation == "Local")
									{
										sql = sql + wc + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
									}
									else if (sBackupLocation == "Cloud")
									{
										sql = sql + wc + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
									}
									else if (sBackupLocation == "Server")
									{
										sql = sql + wc + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
									}
								}
								wc = " AND";
							}
						}
						else
						{
							// DateTime.ToString always returns a string, so this test passes.
							// Every sDateSearch other than "Before Date", including unrecognised
							// text, gets the lower bound dtFrom.
							if (dtFrom.ToString() != null)
							{
								if (intDBType == 0)
								{
									sql = sql + wc + " FullCatalog.DateStamp >= #" + dtFrom.ToString(ci) + "# ";
								}
								else if (intDBType == 1)
								{
									sql = sql + wc + " FullCatalog.DateStamp >= '" + dtFrom.ToString(ci) + "' ";
								}
								wc = " AND";
							}
							// "Between Dates" adds dtTo as an inclusive upper bound. wc is already
							// " AND" from the lower bound, so it is not reset here.
							if (sDateSearch == "Between Dates")
							{
								if (dtTo.ToString() != null)
								{
									if (intDBType == 0)
									{
										sql = sql + wc + " FullCatalog.DateStamp <= #" + dtTo.ToString(ci)  + "# ";
									}
									else if (intDBType == 1)
									{
										sql = sql + wc + " FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
									}
								}
							}
							else if (sDateSearch == "On Date") 
							{
								// "On Date" replaces dtTo with dtFrom plus one day. A dtFrom at
								// 00:00 therefore gives a window from 00:00 to 00:00 the next day,
								// with both ends inclusive.
								dtTo = dtFrom.AddDays(1);
								if (intDBType == 0)
								{
									sql = sql + wc + " FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
								}
								else if (intDBType == 1)
								{
									sql = sql + wc + " FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
								}
								wc = " AND";
							}
							// The location test is added after whichever date bounds were written,
							// joined with the current wc.
							if ((sBackupLocation != null))
							{
								if (intDBType == 0)
								{
									if (sBackupLocation == "Local")
									{
										sql = sql + wc + " Mid(FullCatalog.BackupLocation,2,1)='1' ";
									}
									else if (sBackupLocation == "Cloud")
									{
										sql = sql + wc + " Mid(FullCatalog.BackupLocation,3,1)='1' ";
									}
									else if (sBackupLocation == "Server")
									{
										sql = sql + wc + " Mid(FullCatalog.BackupLocation,1,1)='1' ";
									}
								}
								else if (intDBType == 1)
								{
									if (sBackupLocation == "Local")
									{
										sql = sql + wc + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
									}
									else if (sBackupLocation == "Cloud")
									{
										sql = sql + wc + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
									}
									else if (sBackupLocation == "Server")
									{
										sql = sql + wc + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
									}
								}
								wc = " AND";
							}
						}
					}
					else
					{
						// With no date filter, the location test is the only condition, so it
						// opens its own Where directly instead of using wc.
						if ((sBackupLocation != null))
						{
							if (intDBType == 0)
							{
								if (sBackupLocation == "Local")
								{
									sql = sql + " Where Mid(FullCatalog.BackupLocation,2,1)='1' ";
								}
								else if (sBackupLocation == "Cloud")
								{
									sql = sql + " Where Mid(FullCatalog.BackupLocation,3,1)='1' ";
								}
								else if (sBackupLocation == "Server")
								{
									sql = sql + " Where Mid(FullCatalog.BackupLocation,1,1)='1' ";
								}
							}
							else if (intDBType == 1)
							{
								if (sBackupLocation == "Local")
								{
									sql = sql + " Where Substring(FullCatalog.BackupLocation,2,1)='1' ";
								}
								else if (sBackupLocation == "Cloud")
								{
									sql = sql + " Where Substring(FullCatalog.BackupLocation,3,1)='1' ";
								}
								else if (sBackupLocation == "Server")
								{
									sql = sql + " Where Substring(FullCatalog.BackupLocation,1,1)='1' ";
								}
							}
						}
					}
					// qryGetLatest ends up with one row per OrigName, holding that name's newest
					// DateStamp and highest ID within the filters above.
					sql = sql + " GROUP BY FullCatalog.OrigName";

					command.CommandText = sql;
					Manager.WriteLog("QUERY 4 - " + command.CommandText);
					if (command.Connection.State != ConnectionState.Open)
					{
						command.Connection.Open();
					}
					command.ExecuteNonQuery();

					// Latest-only builds an extra grouped view that becomes the final source.
					// Without it, FullCatalog is read directly and the filters are carried in
					// sAdtlWhere.
					if ((bLatestOnly))
					{
						if (lngSetID == 0)	//get latest for selected files only...
						{
							// FullCatalogLatest reads all sets, so its date and location filters
							// are written into the view definition itself.
							sViewName = "FullCatalogLatest";
							DeleteQuery(sViewName);
							if (intDBType == 0)
							{
								sql = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
								sql = sql + "First(FullCatalog.ID) AS ID, First(FullCatalog.SetNameID) AS SetNameID, First(FullCatalog.Extension) AS Extension, ";
								sql = sql + "First(FullCatalog.File) AS File, First(FullCatalog.Restore) AS Restore, First(FullCatalog.OrigSize) AS OrigSize, First(FullCatalog.Status) AS Status, ";
								sql = sql + "First(FullCatalog.PrepSize) AS PrepSize, First(FullCatalog.Attributes) AS Attributes, First(FullCatalog.Filename) AS Filename, ";
								sql = sql + "First(FullCatalog.StoreMethod) AS StoreMethod, First(FullCatalog.StoreName) AS StoreName, ";
								sql = sql + "First(FullCatalog.LongPathID) AS LongPathID, First(FullCatalog.SetName) AS SetName, First(FullCatalog.SubFolder) AS SubFolder, First(FullCatalog.FullPFolder) AS FullPFolder, ";
								// The INNER JOIN on qryGetLatest.ID keeps only each OrigName's
								// highest-ID row. For example, if IDs 5 and 9 share a name, only
								// row 9 survives. The First aggregates then just pick that row's
								// values.
								sql = sql + "First(FullCatalog.Plugin) AS Plugin, First(FullCatalog.PatchName) AS PatchName, First(FullCatalog.DependentFolder) as DependentFolder, First(FullCatalog.Patch) AS Patch, First(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
								// Only Status 2 rows are kept. Because WHERE already opens here,
								// every condition appended after this starts with "AND".
								sql = sql + "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
							}
							else if (intDBType == 1)
							{
								sql = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
								sql = sql + "Min(FullCatalog.ID) AS ID, Min(FullCatalog.SetNameID) AS SetNameID, Min(FullCatalog.Extension) AS Extension, ";
								// In dialect 1, Restore is selected without an aggregate, so it
								// also has to appear in the GROUP BY added below.
								sql = sql + "Min(FullCatalog.[File]) AS [File], FullCatalog.[Restore] AS [Restore], Min(FullCatalog.OrigSize) AS OrigSize, Min(FullCatalog.Status) AS Status, ";
								sql = sql + "Min(FullCatalog.PrepSize) AS PrepSize, Min(FullCatalog.Attributes) AS Attributes, Min(FullCatalog.Filename) AS Filename, ";
								sql = sql + "Min(FullCatalog.StoreMethod) AS StoreMethod, Min(FullCatalog.StoreName) AS StoreName, ";
								sql = sql + "Min(FullCatalog.LongPathID) AS LongPathID, Min(FullCatalog.SetName) AS SetName, Min(FullCatalog.SubFolder) AS SubFolder, Min(FullCatalog.FullPFolder) AS FullPFolder, ";
								sql = sql + "Min(FullCatalog.Plugin) AS Plugin, Min(FullCatalog.PatchName) AS PatchName, Min(FullCatalog.DependentFolder) as DependentFolder, Min(FullCatalog.Patch) AS Patch, Min(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
								sql = sql + "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
							}
							// The date bounds follow the same rules as in qryGetLatest: Before
							// Date gives an upper bound only, and other modes give a lower bound
							// plus "Between Dates" or "On Date" upper bounds.
							if (bAllDate == false)
							{
								//specific date or dates
								if (sDateSearch == "Before Date")
								{
									if (intDBType == 0)
									{
										sql = sql + "AND FullCatalog.DateStamp <= #" + dtFrom.ToString(ci) + "# ";
									}
									else if (intDBType == 1)
									{
										sql = sql + "AND FullCatalog.DateStamp <= '" + dtFrom.ToString(ci) + "' ";
									}
								}
								else
								{
									if (dtFrom.ToString() != null)
									{
										if (intDBType == 0)
										{
											sql = sql + "AND FullCatalog.DateStamp >= #" + dtFrom.ToString(ci) + "# ";
										}
										else if (intDBType == 1)
										{
											sql = sql + "AND FullCatalog.DateStamp >= '" + dtFrom.ToString(ci) + "' ";
										}
									}
									if (sDateSearch == "Between Dates")
									{
										if (dtTo.ToString() != null)
										{
											if (intDBType == 0)
											{
												sql = sql + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
											}
											else if (intDBType == 1)
											{
												sql = sql + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
											}
										}
									}
									else if (sDateSearch == "On Date")
									{
										// As above, "On Date" sets the upper bound to dtFrom plus
										// one day.
										dtTo = dtFrom.AddDays(1);
										if (intDBType == 0)
										{
											sql = sql + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
										}
										else if (intDBType == 1)
										{
											sql = sql + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
										}
									}
								}
							}
							//Backup Location
							if ((sBackupLocation != null))
							{
								if (intDBType == 0)
								{
									if (sBackupLocation == "Local")
									{
										sql = sql + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
									}
									else if (sBackupLocation == "Cloud")
									{
										sql = sql + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
									}
									else if (sBackupLocation == "Server")
									{
										sql = sql + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
									}
								}
								else if (intDBType == 1)
								{
									if (sBackupLocation == "Local")
									{
										sql = sql + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
									}
									else if (sBackupLocation == "Cloud")
									{
										sql = sql + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
									}
									else if (sBackupLocation == "Server")
									{
										sql = sql + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
									}
								}
							}
							// Dialect 0 orders by DateStamp and then ID inside the saved query.
							// Dialect 1 views carry no ORDER BY, since SQL Server views reject one
							// without TOP. The final SELECT orders by DateStamp in every case.
							if (intDBType == 0)
							{
								sql = sql + "GROUP BY FullCatalog.OrigName ORDER BY First(FullCatalog.DateStamp) DESC, First(FullCatalog.ID) DESC;";
							}
							else if (intDBType == 1)
							{
								sql = sql + "GROUP BY FullCatalog.OrigName, FullCatalog.[Restore]";
							}
							if (intDBType == 0)
							{
								command.CommandText = "CREATE PROC " + sViewName + " AS " + sql;
							}
							else if (intDBType == 1)
							{
								command.CommandText = "CREATE VIEW " + sViewName + " AS " + sql;
							}
							Manager.WriteLog("QUERY 5 - " + command.CommandText);
							if (command.Connection.State != ConnectionState.Open)
							{
								command.Connection.Open();
							}
							command.ExecuteNonQuery();
						}
						else	//get latest for set
						{
							// For a specific set, FullCatalogBySet is dropped and recreated, this
							// time limited to that set and the requested filters.
							// FullCatalogLatestBySet is then grouped from it.
							sViewName = "FullCatalogBySet";
							DeleteQuery(sViewName);
							if (intDBType == 0)
							{
								sql = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IsNull(LongPaths.[LongPath], FullCatalog.[Filename]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
							}
							else if (intDBType == 1)
							{
								sql = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IsNull(LongPaths.[LongPath], FullCatalog.[Filename]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
							}
							// This SELECT ends with a semicolon, which is cut off below so a WHERE
							// clause can be attached.
							sql = sql + "FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID;";

							// pos is the index of that semicolon, and Substring(0, pos) keeps
							// everything before it.
							pos = sql.IndexOf(";");
							if (pos == 0)
							{
								pos = sql.Length;
							}
							if (sExtSql != null)
							{
								sql = sql.Substring(0, pos) + " WHERE FullCatalog.Extension " + sExtSql;
							}
							else
							{
								// The set condition opens the WHERE here, so every date and
								// location clause after it starts with AND.
								sql = sql.Substring(0, pos) + " WHERE FullCatalog.SetNameID = " + lngSetID;
							}
							// The date rules match the ones used for qryGetLatest. Here, though,
							// the location test sits inside the date branch, and the else branch
							// covers the all-date case.
							if (bAllDate == false)
							{
								//specific date or dates
								if (sDateSearch == "Before Date")
								{
									if (intDBType == 0)
									{
										sql = sql + " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(ci) + "# ";
									}
									else if (intDBType == 1)
									{
										sql = sql + " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(ci) + "' ";
									}
								}
								else
								{
									if (dtFrom.ToString() != null)
									{
										if (intDBType == 0)
										{
											sql = sql + " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(ci) + "# ";
										}
										else if (intDBType == 1)
										{
											sql = sql + " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(ci) + "' ";
										}
									}
									if (sDateSearch == "Between Dates")
									{
										if (dtTo.ToString() != null)
										{
											if (intDBType == 0)
											{
												sql = sql + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
											}
											else if (intDBType == 1)
											{
												sql = sql + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
											}
										}
									}
									else if (sDateSearch == "On Date")
									{
										// "On Date" again widens to dtFrom plus one day, making
										// the upper bound the same time on the following day.
										dtTo = dtFrom.AddDays(1);
										if (intDBType == 0)
										{
											sql = sql + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
										}
										else if (intDBType == 1)
										{
											sql = sql + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
										}
									}
									if ((sBackupLocation != null))
									{
										if (intDBType == 0)
										{
											if (sBackupLocation == "Local")
											{
												sql = sql + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
											}
											else if (sBackupLocation == "Cloud")
											{
												sql = sql + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
											}
											else if (sBackupLocation == "Server")
											{
												sql = sql + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
											}
										}
										else if (intDBType == 1)
										{
											if (sBackupLocation == "Local")
											{
												sql = sql + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
											}
											else if (sBackupLocation == "Cloud")
											{
												sql = sql + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
											}
											else if (sBackupLocation == "Server")
											{
												sql = sql + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
											}
										}
									}
								}
							}
							else
							{
								if ((sBackupLocation != null))
								{
									if (intDBType == 0)
									{
										if (sBackupLocation == "Local")
										{
											sql = sql + " AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
										}
										else if (sBackupLocation == "Cloud")
										{
											sql = sql + " AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server")
										{
											sql = sql + " AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
									else if (intDBType == 1)
									{
										if (sBackupLocation == "Local")
										{
											sql = sql + " AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
										}
										else if (sBackupLocation == "Cloud")
										{
											sql = sql + " AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server")
										{
											sql = sql + " AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
								}
							}

							// The set-filtered FullCatalogBySet must exist before
							// FullCatalogLatestBySet is created, because that view reads from it.
							if (intDBType == 0)
							{
								command.CommandText = "CREATE PROC " + sViewName + " AS " + sql;
							}
							else if (intDBType == 1)
							{
								command.CommandText = "CREATE VIEW " + sViewName + " AS " + sql;
							}
							Manager.WriteLog("QUERY 6 - " + command.CommandText);
							if (command.Connection.State != ConnectionState.Open)
							{
								command.Connection.Open();
							}
							command.ExecuteNonQuery();

							// FullCatalogLatestBySet groups the set-filtered rows by OrigName. Max
							// takes the newest DateStamp, and each other column is aggregated on
							// its own with First (dialect 0) or Min (dialect 1) within the same
							// group.
							sViewName = "FullCatalogLatestBySet";
							if (intDBType == 0)
							{
								sql = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
								sql = sql + "First(FullCatalogBySet.ID) AS ID, First(FullCatalogBySet.SetNameID) AS SetNameID, ";
								sql = sql + "First(FullCatalogBySet.Extension) AS Extension, First(FullCatalogBySet.OrigSize) AS OrigSize, First(FullCatalogBySet.File) AS File, ";
								sql = sql + "First(FullCatalogBySet.PrepSize) AS PrepSize, First(FullCatalogBySet.Restore) AS Restore, First(FullCatalogBySet.Status) AS Status, ";
								sql = sql + "First(FullCatalogBySet.Attributes) AS Attributes, First(FullCatalogBySet.Filename) AS Filename, ";
								sql = sql + "First(FullCatalogBySet.StoreMethod) AS StoreMethod, First(FullCatalogBySet.StoreName) AS StoreName, ";
								sql = sql + "First(FullCatalogBySet.LongPathID) AS LongPathID, First(FullCatalogBySet.SetName) AS SetName, First(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
								sql = sql + "First(FullCatalogBySet.Plugin) AS Plugin, First(FullCatalogBySet.PatchName) AS PatchName, First(FullCatalogBySet.DependentFolder) as DependentFolder, First(FullCatalogBySet.Patch) AS Patch, First(FullCatalogBySet.SubFolder) AS SubFolder, First(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";
								// Only Status 2 rows are grouped, and the location test below is
								// appended with AND after this WHERE.
								sql = sql + "From FullCatalogBySet WHERE FullCatalogBySet.Status = 2 ";
							}
							else if (intDBType == 1)
							{
								sql = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
								sql = sql + "Min(FullCatalogBySet.ID) AS ID, Min(FullCatalogBySet.SetNameID) AS SetNameID, ";
								sql = sql + "Min(FullCatalogBySet.Extension) AS Extension, Min(FullCatalogBySet.OrigSize) AS OrigSize, Min(FullCatalogBySet.[File]) AS [File], ";
								// In dialect 1, Restore is left unaggregated, so the GROUP BY
								// below also includes it.
								sql = sql + "Min(FullCatalogBySet.PrepSize) AS PrepSize, FullCatalogBySet.[Restore] AS [Restore], Min(FullCatalogBySet.Status) AS Status, ";
								sql = sql + "Min(FullCatalogBySet.Attributes) AS Attributes, Min(FullCatalogBySet.Filename) AS Filename, ";
								sql = sql + "Min(FullCatalogBySet.StoreMethod) AS StoreMethod, Min(FullCatalogBySet.StoreName) AS StoreName, ";
								sql = sql + "Min(FullCatalogBySet.LongPathID) AS LongPathID, Min(FullCatalogBySet.SetName) AS SetName, Min(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
								sql = sql + "Min(FullCatalogBySet.Plugin) AS Plugin, Min(FullCatalogBySet.PatchName) AS PatchName, Min(FullCatalogBySet.DependentFolder) as DependentFolder, Min(FullCatalogBySet.Patch) AS Patch, Min(FullCatalogBySet.SubFolder) AS SubFolder, Min(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";
								sql = sql + "From FullCatalogBySet WHERE FullCatalogBySet.Status = 2 ";
							}
							//Backup Location
							if ((sBackupLocation != null))
							{
								if (intDBType == 0)
								{
									if (sBackupLocation == "Local")
									{
										sql = sql + " AND Mid(FullCatalogBySet.BackupLocation,2,1)='1' ";
									}
									else if (sBackupLocation == "Cloud")
									{
										sql = sql + " AND Mid(FullCatalogBySet.BackupLocation,3,1)='1' ";
									}
									else if (sBackupLocation == "Server")
									{
										sql = sql + " AND Mid(FullCatalogBySet.BackupLocation,1,1)='1' ";
									}
								}
								else if (intDBType == 1)
								{
									if (sBackupLocation == "Local")
									{
										sql = sql + " AND Substring(FullCatalogBySet.BackupLocation,2,1)='1' ";
									}
									else if (sBackupLocation == "Cloud")
									{
										sql = sql + " AND Substring(FullCatalogBySet.BackupLocation,3,1)='1' ";
									}
									else if (sBackupLocation == "Server")
									{
										sql = sql + " AND Substring(FullCatalogBySet.BackupLocation,1,1)='1' ";
									}
								}
							}
							if (intDBType == 0)
							{
								sql = sql + "GROUP BY FullCatalogBySet.OrigName ORDER BY First(FullCatalogBySet.DateStamp) DESC;";
							}
							else if (intDBType == 1)
							{
								sql = sql + "GROUP BY FullCatalogBySet.OrigName, FullCatalogBySet.[Restore]";
							}
							// The old FullCatalogLatestBySet is dropped only after the new
							// definition is built, immediately before its CREATE.
							DeleteQuery(sViewName);
							if (intDBType == 0)
							{
								command.CommandText = "CREATE PROC " + sViewName + " AS " + sql;
							}
							else if (intDBType == 1)
							{
								command.CommandText = "CREATE VIEW " + sViewName + " AS " + sql;
							}
							Manager.WriteLog("QUERY 7 - " + command.CommandText);
							if (command.Connection.State != ConnectionState.Open)
							{
								command.Connection.Open();
							}
							command.ExecuteNonQuery();
							// sViewName stays FullCatalogLatestBySet, so the final SELECT reads
							// from the grouped per-set view.
							sViewName = "FullCatalogLatestBySet";
						}
					}
					else
					{
						// Without latest-only, the final SELECT reads FullCatalog directly. Date
						// and location filters are gathered into sAdtlWhere, which is later
						// appended to the final WHERE.
						sViewName = "FullCatalog";
						if (bAllDate == false)
						{
							//specific date or dates
							if (sDateSearch == "Before Date")
							{
								if (intDBType == 0)
								{
									// Each fragment in sAdtlWhere starts with AND because it is
									// always appended after an earlier condition in the final
									// SELECT.
									sAdtlWhere = " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(ci) + "# ";
								}
								else if (intDBType == 1)
								{
									sAdtlWhere = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(ci) + "' ";
								}
							}
							else
							{
								if (dtFrom.ToString() != null)
								{
									if (intDBType == 0)
									{
										sAdtlWhere = " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(ci) + "# ";
									}
									else if (intDBType == 1)
									{
										sAdtlWhere = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(ci) + "' ";
									}
								}
								if (sDateSearch == "Between Dates")
								{
									if (dtTo.ToString() != null)
									{
										if (intDBType == 0)
										{
											sAdtlWhere = sAdtlWhere + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
										}
										else if (intDBType == 1)
										{
											sAdtlWhere = sAdtlWhere + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
										}
									}
								}
								else if (sDateSearch == "On Date")
								{
									// "On Date" sets dtTo to dtFrom plus one day, as in the other
									// branches.
									dtTo = dtFrom.AddDays(1);
									if (intDBType == 0)
									{
										sAdtlWhere = sAdtlWhere + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
									}
									else if (intDBType == 1)
									{
										sAdtlWhere = sAdtlWhere + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' ";
									}
								}
							}
						}
						//Backup Location
						if ((sBackupLocation != null))
						{
							if (intDBType == 0)
							{
								if (sBackupLocation == "Local")
								{
									sAdtlWhere = sAdtlWhere + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
								}
								else if (sBackupLocation == "Cloud")
								{
									sAdtlWhere = sAdtlWhere + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
								}
								else if (sBackupLocation == "Server")
								{
									sAdtlWhere = sAdtlWhere + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
								}
							}
							else if (intDBType == 1)
							{
								if (sBackupLocation == "Local")
								{
									sAdtlWhere = sAdtlWhere + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
								}
								else if (sBackupLocation == "Cloud")
								{
									sAdtlWhere = sAdtlWhere + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
								}
								else if (sBackupLocation == "Server")
								{
									sAdtlWhere = sAdtlWhere + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
								}
							}
						}
					}

					// For a non-zero set, sMainSql holds the set condition, qualified with
					// whichever view the final SELECT reads.
					if (lngSetID != 0)
					{
						sMainSql = "(" + sViewName + ".SetNameID = " + lngSetID + ")";
					}
					else
					{
						sMainSql = null;
					}
					if (sExtSql != null)
					{
						sDeleteSql = "(" + sViewName + ".Extension " + sExtSql + ")";
					}
					string[] saMask;
					// The mask is split on semicolons, so "*.doc;report" gives two parts. Each
					// part is matched separately and the parts are joined with OR.
					saMask = sMask.Split(';');
					foreach (string sMaskPart in saMask)
					{
						sMaskPartInit = sMaskPart;
						// Single quotes are doubled so a name such as O'Neil stays inside the
						// quoted LIKE literal.
						sMaskPartInit = sMaskPartInit.Replace("'", "''");
						// Empty parts and the wildcards "*.*" and "*" add no condition, because
						// they match every name.
						if (sMaskPartInit != "" && sMaskPartInit != "*.*" && sMaskPartInit != "*")
						{
							if (sMaskPartInit.IndexOf("*") >= 0)
							{
								// Every asterisk is removed and the rest is wrapped in %...%. For
								// example, "*.doc" becomes OrigName Like '%.doc%', a substring
								// match.
								sPart = sMaskPartInit.Replace("*", "");
								if (sMaskSql != null)
								{
									sMaskSql = sMaskSql + " OR ";
								}
								sMaskSql = sMaskSql + "(" + sViewName + ".OrigName Like " + "'%" + sPart + "%')";
							}
							else
							{
								// A part without an asterisk is also used as a substring match, so
								// "report" matches any OrigName containing "report".
								if (sMaskSql != null)
								{
									sMaskSql = sMaskSql + " OR ";
								}
								sMaskSql = sMaskSql + "(" + sViewName + ".OrigName Like " + "'%" + sMaskPartInit + "%')";
							}
						}
					}
					if (sMaskSql != null)
					{
						// The OR chain is parenthesised so the AND conditions added later do not
						// bind into it. For example: ((V.OrigName Like '%.doc%') OR (V.OrigName
						// Like '%report%')).
						sMaskSql = "(" + sMaskSql + ")";
					}
					// The final SELECT keeps only Status 2 rows, whichever view is read.
					sStatusSql = "("+sViewName+".Status = 2) ";					

					if ((lngSetID == 0))
					{
						// With no set, the mask and status conditions form the WHERE, and
						// sAdtlWhere adds date and location only on the plain FullCatalog path.
						sql = "SELECT " + sViewName + ".* from " + sViewName;

						// The whole-mask test looks at the original sMask, so a single wildcard or
						// empty mask leaves only the status condition.
						if ((sMask == "" || sMask == "*.*" || sMask == "*"))
						{
							sql = sql + " WHERE " + sStatusSql;
						}
						else
						{
							sql = sql + " WHERE " + sMaskSql + " AND " + sStatusSql;
						}
						if ((sAdtlWhere != null))
						{
							sql = sql + sAdtlWhere;
						}
						sql = sql + " ORDER BY " + sViewName + ".DateStamp DESC ";
					}
					else
					{
						// With a set, the SetNameID condition opens the WHERE. Mask, extra filters
						// and status are then each appended with AND.
						sql = "SELECT " + sViewName + ".* from " + sViewName + " WHERE ";
						if ((sMainSql != null))
						{
							sql = sql + sMainSql;
						}
						if ((sExtSql != null))
						{
							sql = sql + " AND " + sDeleteSql;
						}
						if ((sMaskSql != null))
						{
							sql = sql + " AND " + sMaskSql;
						}
						if ((sAdtlWhere != null))
						{
							sql = sql + sAdtlWhere;
						}
						if ((sStatusSql != null))
						{
							sql = sql + " AND " + sStatusSql;
						}
						sql = sql + " ORDER BY " + sViewName + ".DateStamp DESC ";
					}
					// The newest rows come first because of the ORDER BY DateStamp DESC added in
					// both branches.
					command.CommandText = sql;
					Manager.WriteLog("QUERY 8 - " + command.CommandText);
					if (command.Connection.State != ConnectionState.Open)
					{
						command.Connection.Open();
					}
					// The reader is created on the shared sqlConn and handed to the caller, who
					// owns it and must close it.
					myReader = command.ExecuteReader();
				}
				catch (Exception) 
				{
					// Every failure after the first FullCatalogBySet creation is rethrown
					// unchanged to the caller, with its stack trace kept.
					throw;
				}
			}
			// This returns null only when the deleted-rows query failed; otherwise it returns the
			// open reader from whichever branch ran.
			return myReader;
        }
	}
}
