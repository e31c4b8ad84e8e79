/*
 * Builds and runs the catalog queries behind the restore screen, and handles two of its events.
 * RestoreQuery_SQL either reads rows already marked for restore, or rebuilds a chain of SQL Server
 * views from the chosen set, dates and backup location and then opens a reader over the last view,
 * filtered by file-name mask. Each view is dropped through DeleteQuery before it is recreated, and
 * later views read earlier ones by name, so the steps must run in the order written.
 * RBrestoreUI_Checked writes the -1 restore mark that the "-1" mask path reads back.
 * RBrestoreUI_RestoreStarted hands root paths or FTP settings from Preferences to RBrestoreUI
 * before a restore starts.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Windows.Forms;
using System.Globalization;

namespace RBRestoreControl
{
    public partial class rbRestoreControl : System.Windows.Forms.Form
    {
        /// <summary>
        /// Returns an open reader over the catalog rows that match the search, or null when the
        /// final query fails. For the "-1" mask it reads the marked rows directly. Otherwise the
        /// result comes from FullCatalog, FullCatalogLatest or FullCatalogLatestBySet, depending on
        /// bLatestOnly and on whether lngSetID is zero. Date and backup-location filters are built
        /// into the views on the latest-only path, and into sDateSQl on the other path. The reader
        /// is opened with CommandBehavior.CloseConnection, so the caller owns it and closes the
        /// connection by closing the reader.
        /// </summary>
        private SqlDataReader RestoreQuery_SQL(Int64 lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo,
            bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation)
        {
              Restore.UIControls.Manager.WriteLog("CALLING RestoreQuery_SQL()...");
              int intSCnt;
              string sSQL = null;
              string sZIP = null;
              string sSetID = null;
              string sSetID2 = null;
              string sMaskSQL = null;
              string sMaskSQL2 = null;
              string sT = null;
              SqlDataReader oConRest = null;
              string sDateSQl = null;
              string sDateSQl2 = null;
              // Tracks whether a WHERE keyword has already been emitted while the qryGetLatest
              // text is built. It starts as " WHERE" and switches to " AND" after the first
              // condition, so later conditions join with AND.
              string sWhereSQL = " WHERE";
              string sBackupLocSQL = null;

              string[] arrMask;
              string sM = null;
              int iSFolder = 0;
              // Every date literal is formatted with the en-US culture, which gives month/day/year
              // with a 12-hour time. The result therefore does not depend on the culture of the
              // machine running the form.
              System.Globalization.CultureInfo myCIintl = new System.Globalization.CultureInfo("en-US");
              System.Data.SqlClient.SqlConnection oConn;

              // A mask of "-1" skips all view building and returns only rows whose [Restore]
              // column holds -1, the value RBrestoreUI_Checked writes when a file is ticked.
              if (sMask == "-1")
              {
                  try
                  {
                      sSQL = "SELECT * FROM FullCatalog WHERE [Restore]=-1";
                      oConn = new System.Data.SqlClient.SqlConnection(_ConnString);
                      System.Data.SqlClient.SqlCommand oCmd = new SqlCommand(sSQL, oConn);
                      oConn.Open();
                      // CloseConnection ties the connection's lifetime to the returned reader,
                      // because oConn is not closed here. If opening or executing fails, the error
                      // is logged and control falls through to the final return, which yields
                      // null.
                      SqlDataReader oRes = oCmd.ExecuteReader(CommandBehavior.CloseConnection);
                      oConRest = oRes;
                      return oConRest;
                  }
                  catch (Exception err)
                  {
                      Restore.UIControls.Manager.WriteLog("Error in QUERY 1 - " + err.Message.ToString());
                  }
              }
              else
              {
                  try
                  {
                      // Both grouping views read FullCatalogBySet or FullCatalog by name. They are
                      // dropped first so the base view can be replaced, and so that each view can
                      // be created again below without a name clash.
                      DeleteQuery("qryGetLatestBySet");
                      DeleteQuery("qryGetLatest");
                  }
                  catch (Exception err)
                  {
                      Restore.UIControls.Manager.WriteLog("Error in QUERY 1.1 - " + err.Message.ToString());
                  }

                  try
                  {
                      string sQueryName;
                      sQueryName = "FullCatalogBySet";
                      // CREATE VIEW fails when the name already exists, so every view in this
                      // method is dropped just before it is recreated.
                      DeleteQuery(sQueryName);

                      try
                      {
                          // OrigName is the long path when LongPaths has a matching PathID and the
                          // catalog Filename otherwise. The RIGHT JOIN keeps catalog rows that
                          // have no long path, while the INNER JOIN with SetNames keeps only rows
                          // whose SetNameID matches a set.
                          sSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IsNull(LongPaths.[LongPath], FullCatalog.[Filename]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation, FullCatalog.LPathID ";
                          sSQL += " FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID";

                          Restore.UIControls.Manager.WriteLog("QUERY 2 - CREATE VIEW  " + sQueryName + " AS " + sSQL);

                          using (oConn = new System.Data.SqlClient.SqlConnection(_ConnString))
                          {
                              // Each view is created on its own short-lived connection inside a
                              // using block. Each step also has its own try/catch, so a failure is
                              // logged and the following steps still run.
                              System.Data.SqlClient.SqlCommand oCmd = new System.Data.SqlClient.SqlCommand("CREATE VIEW  " + sQueryName + " AS " + sSQL, oConn);
                              oConn.Open();
                              oCmd.ExecuteNonQuery();
                              oConn.Close();
                              oCmd = null;
                          }
                      }
                      catch (Exception err)
                      {
                          Restore.UIControls.Manager.WriteLog("Error in QUERY 2 - " + err.Message.ToString());
                      }

                      try
                      {
                          // Groups the per-set view by OrigName and keeps the newest DateStamp and
                          // highest ID for each name. Because the view refers to FullCatalogBySet
                          // by name, it reads whatever definition that view has when it is
                          // queried.
                          sSQL = "CREATE VIEW qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.[ID]) AS [ID] From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName";

                          Restore.UIControls.Manager.WriteLog("QUERY 3 - " + sSQL);

                          using (oConn = new System.Data.SqlClient.SqlConnection(_ConnString))
                          {
                              System.Data.SqlClient.SqlCommand oCmd = new System.Data.SqlClient.SqlCommand(sSQL, oConn);
                              oConn.Open();
                              oCmd.ExecuteNonQuery();
                              oConn.Close();
                              oCmd = null;
                          }
                      }
                      catch (Exception err)
                      {
                          Restore.UIControls.Manager.WriteLog("Error in QUERY 3 - " + err.Message.ToString());
                      }

                      try
                      {
                          // qryGetLatest picks one ID per OrigName, the highest. FullCatalogLatest
                          // later joins on that ID to keep a single catalog row per file name.
                          sSQL = "CREATE VIEW qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";

                          // When bAllDate is false, a lower or upper bound is always added.
                          // "Before Date" gives DateStamp <= dtFrom, and every other mode gives
                          // DateStamp >= dtFrom. "Between Dates" then adds <= dtTo, and "On Date"
                          // adds <= dtFrom plus one day.
                          if (!bAllDate)
                          {
                              if (sDateSearch == "Before Date")
                              {
                                  sSQL += sWhereSQL + " FullCatalog.DateStamp <= '" + dtFrom.ToString(myCIintl) + "' ";
                                  sWhereSQL = " AND";
                              }
                              else if (dtFrom.ToString() != null)
                              {
                                  sSQL += sWhereSQL + " FullCatalog.DateStamp >= '" + dtFrom.ToString(myCIintl) + "' ";
                                  sWhereSQL = " AND";
                              }
                              // This check runs after the lower bound, so for "Between Dates" the
                              // view keeps stamps from dtFrom through dtTo inclusive.
                              if (sDateSearch == "Between Dates")
                              {
                                  if (dtTo.ToString() != null)
                                  {
                                      sSQL += sWhereSQL + " FullCatalog.DateStamp <= '" + dtTo.ToString(myCIintl) + "' ";
                                  }
                              }
                              else if (sDateSearch == "On Date")
                              {
                                  // For "On Date" the window runs from dtFrom to exactly one day
                                  // later. A midnight dtFrom therefore covers that whole day,
                                  // including the following midnight.
                                  dtTo = dtFrom.AddDays(1);
                                  sSQL += sWhereSQL + " FullCatalog.DateStamp <= '" + dtTo.ToString(myCIintl) + "' ";
                                  sWhereSQL = " AND";
                              }
                          }
                          // BackupLocation is read as a string of flag characters. The code pairs
                          // position 1 with "Server", position 2 with "Local" and position 3 with
                          // "Cloud", and keeps rows whose flag at that position is '1'.
                          if (sBackupLocation != null)
                          {
                              if (sBackupLocation == "Local")
                              {
                                  sSQL += sWhereSQL + " Substring(FullCatalog.BackupLocation,2,1)='1' "; // FULL SQL
                              }
                              else if (sBackupLocation == "Cloud")
                              {
                                  sSQL += sWhereSQL + " Substring(FullCatalog.BackupLocation,3,1)='1' "; // FULL SQL
                              }
                              else if (sBackupLocation == "Server")
                              {
                                  sSQL += sWhereSQL + " Substring(FullCatalog.BackupLocation,1,1)='1' "; // FULL SQL
                              }
                              sWhereSQL = " AND";
                          }
                          // The filters sit in WHERE, before GROUP BY, so the maximum ID per name
                          // is chosen only among rows that already pass the date and location
                          // filters.
                          sSQL += " GROUP BY FullCatalog.OrigName";
                          
                          Restore.UIControls.Manager.WriteLog("QUERY 4 - " + sSQL);

                          using (oConn = new System.Data.SqlClient.SqlConnection(_ConnString))
                          {
                              System.Data.SqlClient.SqlCommand oCmd = new System.Data.SqlClient.SqlCommand(sSQL, oConn);
                              oConn.Open();
                              oCmd.ExecuteNonQuery();
                              oConn.Close();
                              oCmd = null;
                          }
                      }
                      catch (Exception err)
                      {
                          Restore.UIControls.Manager.WriteLog("Error in QUERY 4 - " + err.Message.ToString());
                      }

                      // For latest-only searches, the final view is FullCatalogLatest when no set
                      // is chosen and FullCatalogLatestBySet when a set ID is given. sQueryName
                      // keeps that name for the final SELECT.
                      if (bLatestOnly)
                      {
                          if (lngSetID == 0)
                          {
                              try
                              {
                                  // The name stays in sQueryName after this block, so the final
                                  // SELECT reads from FullCatalogLatest.
                                  sQueryName = "FullCatalogLatest";
                                  DeleteQuery(sQueryName);

                                  // The join with qryGetLatest on ID reduces each OrigName to its
                                  // highest-ID row. The Min aggregates then just copy that row's
                                  // columns, because GROUP BY OrigName and [Restore] normally
                                  // leaves one row per group.
                                  sSQL = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
                                  sSQL += "Min(FullCatalog.ID) AS ID, Min(FullCatalog.SetNameID) AS SetNameID, Min(FullCatalog.Extension) AS Extension, ";
                                  sSQL += "Min(FullCatalog.[File]) AS [File], FullCatalog.[Restore] AS [Restore], Min(FullCatalog.OrigSize) AS OrigSize, Min(FullCatalog.Status) AS Status, ";
                                  sSQL += "Min(FullCatalog.PrepSize) AS PrepSize, Min(FullCatalog.Attributes) AS Attributes, Min(FullCatalog.Filename) AS Filename, ";
                                  sSQL += "Min(FullCatalog.StoreMethod) AS StoreMethod, Min(FullCatalog.StoreName) AS StoreName, ";
                                  sSQL += "Min(FullCatalog.LongPathID) AS LongPathID, Min(FullCatalog.SetName) AS SetName, Min(FullCatalog.SubFolder) AS SubFolder, Min(FullCatalog.FullPFolder) AS FullPFolder, ";
                                  sSQL += "Min(FullCatalog.Plugin) AS Plugin, Min(FullCatalog.PatchName) AS PatchName, Min(FullCatalog.DependentFolder) as DependentFolder, Min(FullCatalog.Patch) AS Patch, Min(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
                                  // Status = 2 is the only fixed condition. The date and location
                                  // filters below are appended with a leading AND, so no WHERE
                                  // tracking is needed here.
                                  sSQL += "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";

                                  // The same date and location filters are applied a second time
                                  // on FullCatalog. Rows outside the window are dropped even when
                                  // their name's highest ID passed the filters in qryGetLatest.
                                  if (!bAllDate)
                                  {
                                      if (sDateSearch == "Before Date")
                                      {
                                          sSQL += "AND FullCatalog.DateStamp <= '" + dtFrom.ToString(myCIintl) + "' ";
                                      }
                                      else if (dtFrom.ToString() != null)
                                      {
                                          sSQL += "AND FullCatalog.DateStamp >= '" + dtFrom.ToString(myCIintl) + "' ";
                                      }
                                      if (sDateSearch == "Between Dates")
                                      {
                                          if (dtTo.ToString() != null)
                                          {
                                              sSQL += "AND FullCatalog.DateStamp <= '" + dtTo.ToString(myCIintl) + "' ";
                                          }
                                      }
                                      else if (sDateSearch == "On Date")
                                      {
                                          dtTo = dtFrom.AddDays(1);
                                          sSQL += "AND FullCatalog.DateStamp <= '" + dtTo.ToString(myCIintl) + "' ";
                                      }
                                      if (sBackupLocation != null)
                                      {
                                          if (sBackupLocation == "Local")
                                          {
                                              sSQL += "AND Substring(FullCatalog.BackupLocation,2,1)='1' "; // FULL SQL
                                          }
                                          else if (sBackupLocation == "Cloud")
                                          {
                                              sSQL += "AND Substring(FullCatalog.BackupLocation,3,1)='1' "; // FULL SQL
                                          }
                                          else if (sBackupLocation == "Server")
                                          {
                                              sSQL += "AND Substring(FullCatalog.BackupLocation,1,1)='1' "; // FULL SQL
                                          }
                                      }
                                  }
                                  else
                                  {
                                      // With all dates selected, only the backup-location flag is
                                      // filtered. The same position-to-label mapping is used as
                                      // above.
                                      if (sBackupLocation != null)
                                            {
                                                if (sBackupLocation == "Local")
                                                {
                                                    sSQL += "AND Substring(FullCatalog.BackupLocation,2,1)='1' "; // FULL SQL
                                                }
                                                else if (sBackupLocation == "Cloud")
                                                {
                                                    sSQL += "AND Substring(FullCatalog.BackupLocation,3,1)='1' "; // FULL SQL
                                                }
                                                else if (sBackupLocation == "Server")
                                                {
                                                    sSQL += "AND Substring(FullCatalog.BackupLocation,1,1)='1' "; // FULL SQL
                                                }
                                            }
                                  }

                                  // [Restore] is a grouping column so the checked state of the
                                  // chosen row comes through unchanged into the view.
                                  sSQL += "GROUP BY FullCatalog.OrigName, FullCatalog.[Restore]";

                                  Restore.UIControls.Manager.WriteLog("QUERY 5 - CREATE VIEW " + sQueryName + " AS " + sSQL);

                                  using (oConn = new System.Data.SqlClient.SqlConnection(_ConnString))
                                  {
                                      System.Data.SqlClient.SqlCommand oCmd = new System.Data.SqlClient.SqlCommand("CREATE VIEW " + sQueryName + " AS " + sSQL, oConn);
                                      oConn.Open();
                                      oCmd.ExecuteNonQuery();
                                      oConn.Close();
                                      oCmd = null;
                                  }
                              }
                              catch (Exception err)
                              {
                                  Restore.UIControls.Manager.WriteLog("Error in QUERY 5 - " + err.Message.ToString());
                              }
                              
                          }
                          else
                          {
                              
                              // For a chosen set, FullCatalogBySet is dropped and rebuilt with the
                              // set filter. The unfiltered version created earlier is replaced,
                              // and qryGetLatestBySet now reads this filtered view.
                              sQueryName = "FullCatalogBySet";
                              DeleteQuery(sQueryName);

                              sSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IsNull(LongPaths.[LongPath], FullCatalog.[Filename]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder ";
                              // This definition has no BackupLocation or LPathID columns, so the
                              // location filters below must read FullCatalog directly inside the
                              // view body.
                              sSQL += "FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID;";

                              // The trailing semicolon is cut off at its index so that a WHERE
                              // clause can be appended to the statement.
                              intSCnt = sSQL.IndexOf(';');
                              if (intSCnt == 0)
                                intSCnt = sSQL.Length;
                              if(sZIP!=null)
                                sSQL = sSQL.Substring(0, intSCnt) + " WHERE FullCatalog.Extension " + sZIP ;
                              else
                                sSQL = sSQL.Substring(0, intSCnt) + " WHERE FullCatalog.SetNameID = " + lngSetID;
                                                 
                              // The date rules match those used for qryGetLatest: "Before Date"
                              // gives an upper bound at dtFrom, any other mode a lower bound, then
                              // dtTo or dtFrom plus one day as the upper bound.
                              if (!bAllDate)
                              {
                                  if (sDateSearch == "Before Date")
                                  {
                                      sSQL += " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(myCIintl) + "' ";
                                  }
                                  else if (dtFrom.ToString() != null)
                                  {
                                      sSQL += " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(myCIintl) + "' ";
                                  }
                                  if (sDateSearch == "Between Dates")
                                  {
                                      if (dtTo.ToString() != null)
                                      {
                                          sSQL += " AND FullCatalog.DateStamp <= '" + dtTo.ToString(myCIintl) + "' ";
                                      }
                                  }
                                  else if (sDateSearch == "On Date")
                                  {
                                      dtTo = dtFrom.AddDays(1);
                                      sSQL += " AND FullCatalog.DateStamp <= '" + dtTo.ToString(myCIintl) + "' ";
                                  }
                              }
                              // Location filters follow the set filter, so each one joins with
                              // AND. The flag positions are the same as for the other views.
                              if (sBackupLocation != null)
                              {
                                if (iSFolder == 0)
                                  {
                                  if (sBackupLocation == "Local")
                                  {
                                      sSQL += " AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                  }
                                  else if (sBackupLocation == "Cloud")
                                  {
                                      sSQL += " AND Substring(FullCatalog.BackupLocation,3,1)='1' "; // FULL SQL
                                  }
                                  else if (sBackupLocation == "Server")
                                  {
                                      sSQL += " AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                  }
                                }
                                else if (iSFolder == 1)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        sSQL += "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        sSQL += "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        sSQL += "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                              }
                              try
                              {
                                  Restore.UIControls.Manager.WriteLog("QUERY 6 - CREATE VIEW " + sQueryName + " AS " + sSQL);

                                  using (oConn = new System.Data.SqlClient.SqlConnection(_ConnString))
                                  {
                                      System.Data.SqlClient.SqlCommand oCmd = new System.Data.SqlClient.SqlCommand("CREATE VIEW " + sQueryName + " AS " + sSQL, oConn);
                                      oConn.Open();
                                      oCmd.ExecuteNonQuery();
                                      oConn.Close();
                                      oCmd = null;
                                  }
                              }
                              catch (Exception err)
                              {
                                  Restore.UIControls.Manager.WriteLog("Error in QUERY 6 - " + err.Message.ToString());
                              }

                              // FullCatalogLatestBySet collapses the filtered per-set view to one
                              // row per OrigName and [Restore] pair, taking the newest DateStamp
                              // and the lowest ID within that group. Only rows with Status 2 are
                              // kept.
                              sQueryName = "FullCatalogLatestBySet";

                              sSQL = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
                              sSQL += "Min(FullCatalogBySet.ID) AS ID, Min(FullCatalogBySet.SetNameID) AS SetNameID, ";
                              sSQL += "Min(FullCatalogBySet.Extension) AS Extension, Min(FullCatalogBySet.OrigSize) AS OrigSize, Min(FullCatalogBySet.[File]) AS [File], ";
                              sSQL += "Min(FullCatalogBySet.PrepSize) AS PrepSize, FullCatalogBySet.[Restore] AS [Restore], Min(FullCatalogBySet.Status) AS Status, ";
                              sSQL += "Min(FullCatalogBySet.Attributes) AS Attributes, Min(FullCatalogBySet.Filename) AS Filename, ";
                              sSQL += "Min(FullCatalogBySet.StoreMethod) AS StoreMethod, Min(FullCatalogBySet.StoreName) AS StoreName, ";
                              sSQL += "Min(FullCatalogBySet.LongPathID) AS LongPathID, Min(FullCatalogBySet.SetName) AS SetName, Min(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
                              sSQL += "Min(FullCatalogBySet.Plugin) AS Plugin, Min(FullCatalogBySet.PatchName) AS PatchName, Min(FullCatalogBySet.DependentFolder) as DependentFolder, Min(FullCatalogBySet.Patch) AS Patch, Min(FullCatalogBySet.SubFolder) AS SubFolder, Min(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";
                              // No date or location filter is needed here, because
                              // FullCatalogBySet already applies them for the chosen set.
                              sSQL += "From FullCatalogBySet WHERE FullCatalogBySet.Status = 2 ";                          
                              sSQL += "GROUP BY FullCatalogBySet.OrigName, FullCatalogBySet.[Restore]";

                              // Unlike the earlier views, this drop follows the text build, but it
                              // still comes before the CREATE VIEW that needs the name free.
                              DeleteQuery(sQueryName);

                              try
                              {
                                  Restore.UIControls.Manager.WriteLog("QUERY 7 - CREATE VIEW " + sQueryName + " AS " + sSQL);

                                  using (oConn = new System.Data.SqlClient.SqlConnection(_ConnString))
                                  {
                                      System.Data.SqlClient.SqlCommand oCmd = new System.Data.SqlClient.SqlCommand("CREATE VIEW " + sQueryName + " AS " + sSQL, oConn);
                                      oConn.Open();
                                      oCmd.ExecuteNonQuery();
                                      oConn.Close();
                                      oCmd = null;
                                  }
                              }
                              catch (Exception err)
                              {
                                  Restore.UIControls.Manager.WriteLog("Error in QUERY 7 - " + err.Message.ToString());
                              }
                          }
                      }
                      else
                      {
                          // Without latest-only, the final SELECT reads the FullCatalog object
                          // itself. All date and location conditions are collected in sDateSQl and
                          // appended to its WHERE clause.
                          sQueryName = "FullCatalog";
                          // Each piece of sDateSQl starts with " AND", because it is appended
                          // after the status condition in the final query.
                          if (!bAllDate)
                          {
                              if (sDateSearch == "Before Date")
                              {
                                  sDateSQl = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(myCIintl) + "' ";
                              }
                              else if (dtFrom.ToString() != null)
                              {
                                  sDateSQl = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(myCIintl) + "' ";
                              }
                              if (sDateSearch == "Between Dates")
                              {
                                  if (dtTo.ToString() != null)
                                  {
                                      sDateSQl += " AND FullCatalog.DateStamp <= '" + dtTo.ToString(myCIintl) + "' ";
                                  }
                              }
                              else if (sDateSearch == "On Date")
                              {
                                  dtTo = dtFrom.AddDays(1);
                                  sDateSQl += " AND FullCatalog.DateStamp <= '" + dtTo.ToString(myCIintl) + "' ";
                              }
                          }
                          // When bAllDate is true, sDateSQl is still null here. C# string
                          // concatenation treats null as empty, so the location condition becomes
                          // the whole of sDateSQl.
                          if (sBackupLocation != null)
                          {
                              if (sBackupLocation == "Local")
                              {
                                  sDateSQl += " And Substring(FullCatalog.BackupLocation,2,1)='1' ";
                              }
                              else if (sBackupLocation == "Cloud")
                              {
                                  sDateSQl += " And Substring(FullCatalog.BackupLocation,3,1)='1' ";
                              }
                              else if (sBackupLocation == "Server")
                              {
                                  sDateSQl += " And Substring(FullCatalog.BackupLocation,1,1)='1' ";
                              }
                              sWhereSQL = " AND";
                          }
                      }
                      // The set condition names the final view through sQueryName, so it matches
                      // whichever view or table the SELECT reads.
                      if (lngSetID != 0)
                          sSetID = "(" + sQueryName + ".SetNameID = " + lngSetID + ")";
                      else
                          sSetID = null;
                      
                      if (sZIP != null)
                          sSetID2 = "(" + sQueryName + ".Extension " + sZIP + ")";
                      
                      // The mask is split on semicolons, and each entry becomes an OR-ed LIKE test
                      // on OrigName. For "*.doc;report", the entry "*.doc" loses its asterisk and
                      // gives Like '%.doc%', and "report" gives Like '%report%'. The two are
                      // joined with OR and wrapped in parentheses.
                      if (sMask == "")
                          sMaskSQL = null;
                      else
                      {
                          string sOutString = sMask;
                          char[] charSeparators = new char[] { ';' };
                          arrMask = sOutString.Split(charSeparators);

                          foreach(string masker in arrMask)
                          {
                              sM = masker;
                              // Single quotes are doubled before the entry is placed inside the
                              // quoted LIKE literal, so a name such as O'Brien stays one string.
                              sM = sM.Replace("'", "''");
                              // Empty, "*.*" and "*" entries match everything, so they add no
                              // condition. If every entry is one of these, sMaskSQL stays null.
                              if (sM == "" || sM == "*.*" || sM == "*")
                                  continue;
                              // Every asterisk is removed, not only leading ones, and the rest is
                              // wrapped in %…%. "a*b" therefore matches names containing "ab", and
                              // entries without an asterisk are also matched as substrings.
                              if (sM.IndexOf('*') >= 0)
                              {
                                  sT = sM.Replace("*", "");
                                  if (sMaskSQL != null)
                                      sMaskSQL = sMaskSQL + " OR ";
                                  sMaskSQL = sMaskSQL + "(" + sQueryName + ".OrigName Like '%" + sT + "%')";
                              }
                              else
                              {
                                  if (sMaskSQL != null)
                                      sMaskSQL = sMaskSQL + " OR ";
                                  sMaskSQL = sMaskSQL + "(" + sQueryName + ".OrigName Like '%" + sM + "%')";
                              }
                          }
                          if (sMaskSQL != null)
                              sMaskSQL = "(" + sMaskSQL + ")";
                      }
                      // Status = 2 is required in every final query, whichever view is read.
                      sMaskSQL2 = "(" + sQueryName + ".Status = 2) ";
                      // With no set chosen, the WHERE holds the mask and status conditions.
                      // sDateSQl then extends the clause with its own leading AND terms.
                      if (lngSetID == 0)
                      {
                          sSQL = "SELECT " + sQueryName + ".* from " + sQueryName;
                          // A mask that is empty or a match-all wildcard skips the mask clause
                          // entirely and filters on status alone.
                          if (sMask == "" || sMask == "*.*" || sMask =="*")
                              sSQL += " WHERE " + sMaskSQL2;
                          else
                              sSQL += " WHERE (" + sMaskSQL + " AND " + sMaskSQL2 + ")";
                          
                          
                          if (sDateSQl != null)
                              sSQL += sDateSQl;
                      }
                      else
                      {
                          
                          // With a set chosen, every condition sits inside one pair of
                          // parentheses, starting with the set ID and followed by the mask, the
                          // status and any date or location terms.
                          sSQL = "SELECT " + sQueryName + ".* from " + sQueryName + " WHERE (";
                          if (sSetID != null)
                              sSQL += sSetID;
                          if (sZIP != null)
                              sSQL = sSQL + " AND " + sSetID2;
                          if (sMaskSQL != null)
                              sSQL = sSQL + " AND " + sMaskSQL;
                          // Status is always appended, so the parenthesised clause is never left
                          // empty.
                          sSQL = sSQL + " AND " + sMaskSQL2;
                          if (sDateSQl != null)
                              sSQL += sDateSQl;
                          sSQL += ") ";
                      }
                      try
                      {
                          Restore.UIControls.Manager.WriteLog("QUERY 8 - CREATE VIEW " + sSQL);

                          // This connection is not wrapped in using because it must stay open for
                          // the reader. The reader's CloseConnection behaviour closes it when the
                          // caller closes the reader.
                          oConn = new System.Data.SqlClient.SqlConnection(_ConnString);
                          System.Data.SqlClient.SqlCommand oCmd = new SqlCommand(sSQL, oConn);
                          oConn.Open();
                          SqlDataReader oRes = oCmd.ExecuteReader(CommandBehavior.CloseConnection);
                          oConRest = oRes;
                      }
                      catch (Exception err)
                      {
                          Restore.UIControls.Manager.WriteLog("Error in QUERY 8 - " + err.Message.ToString());
                      }
                      

                      // oConRest is still null here if the final query failed.
                      return oConRest;
                  }
                  catch (Exception err)
                  {
                      
                  }
              }
              // Reached when the "-1" query throws, or when an exception escapes the outer block.
              // In both cases the method returns null.
              return oConRest;
        }
      

        /// <summary>
        /// Runs when a file's check box changes. A tick sets [Restore] to -1 for that catalog ID,
        /// and an untick hands the ID to ResetMarkedFile. DBType 0 uses the OLE DB connection
        /// oleDB, and DBType 1 uses the SqlClient connection sqlConn. Any other value makes no
        /// change.
        /// </summary>
        private void RBrestoreUI_Checked(object sender, Restore.UIControls.FileIDEventArgs e)
        {
            Restore.UIControls.Manager.WriteLog("CALLING RBrestoreUI_Checked()...");
            Int64 lngFileID = 0;

            string sFieldName = null;
            string sSQL = "";

            try
            {
                lngFileID = e.FileID;

                // IDs of zero or below are ignored, so no row is updated or reset.
                if (lngFileID > 0)
                {
                    
                    if (e.Checked == true)
                    {
                        // -1 is the mark that RestoreQuery_SQL selects when called with the "-1"
                        // mask.
                        sSQL = "UPDATE [Catalog] Set [Restore]=-1 Where [ID]=" + lngFileID;

                        Restore.UIControls.Manager.WriteLog("QUERY - " + sSQL);

                        if (Restore.UIControls.Manager.DBType == 0)
                        {
                            System.Data.OleDb.OleDbCommand oCmd = new System.Data.OleDb.OleDbCommand();
                            try
                            {
                                // The shared connection is opened on demand. InitiateConnection is
                                // called when the connection is missing or not open, before the
                                // command is bound to it.
                                if (oleDB == null)
                                    InitiateConnection();
                                if (oleDB.State != ConnectionState.Open)
                                    InitiateConnection();
                                oCmd.Connection = oleDB;
                                oCmd.CommandText = sSQL;
                                oCmd.ExecuteNonQuery();
                            }
                            catch (Exception err)
                            {
                                // On failure the shared connection is closed, so the next call
                                // goes through InitiateConnection again.
                                oleDB.Close();
                                oCmd = null;

                                Restore.UIControls.Manager.WriteLog("Error in RBrestoreUI_Checked() - " + err.Message.ToString());
                            }
                        }
                        else if (Restore.UIControls.Manager.DBType == 1)
                        {
                            System.Data.SqlClient.SqlCommand oCmd = new System.Data.SqlClient.SqlCommand();
                            try
                            {
                                if (sqlConn == null)
                                    InitiateConnection();
                                if (sqlConn.State != ConnectionState.Open)
                                    InitiateConnection();
                                oCmd.Connection = sqlConn;
                                oCmd.CommandText = sSQL;
                                oCmd.ExecuteNonQuery();
                            }
                            catch (Exception err)
                            {
                                sqlConn.Close();
                                oCmd = null;

                                Restore.UIControls.Manager.WriteLog("Error in RBrestoreUI_Checked() - " + err.Message.ToString());
                            }
                        }
                    }
                    else
                    {
                        // Unticking delegates the reset to ResetMarkedFile instead of writing the
                        // value here.
                        ResetMarkedFile(lngFileID);
                    } 
                }
            }
            catch (Exception err)
            {
                
            }
        }

        /// <summary>
        /// Called when a restore begins, to give RBrestoreUI its paths. A local restore gets the
        /// root, the temp folder and a "Patch" subfolder of temp. A remote restore gets FTP
        /// settings read from Preferences, plus the reference paths from getRefPath and
        /// getPatchRefPath.
        /// </summary>
        private void RBrestoreUI_RestoreStarted(object sender, EventArgs e)
        {
            Restore.UIControls.Manager.WriteLog("CALLING RBrestoreUI_RestoreStarted()...");

            // The patch folder is built with Path.Combine, so the right separator is used after
            // _sTemp.
            if (bLocalRestore == true)
                RBrestoreUI.RootParameters(_sRoot, _sTemp, System.IO.Path.Combine(_sTemp, "Patch"));
            else
            {
                string sFTPLogin, sFTPPassword, sFTPURL, sFTPPort, szAuthType, sPatchRefPath , sRefPath ;
                
                // Only the first Preferences row is read. Column order matters because the values
                // are fetched by index 0 to 4.
                string sSQL = "SELECT FTPLogin, FTPPassword, ServerURL, FTPPort, Authentication FROM Preferences";

                Restore.UIControls.Manager.WriteLog("QUERY - " + sSQL);

                if (Restore.UIControls.Manager.DBType == 0)
                {
                    System.Data.OleDb.OleDbCommand oCmd = new System.Data.OleDb.OleDbCommand();
                    try
                    {
                        if (oleDB == null)
                            InitiateConnection();
                        if (oleDB.State != ConnectionState.Open)
                            InitiateConnection();
                        oCmd.Connection = oleDB;
                        oCmd.CommandText = sSQL;
                        System.Data.OleDb.OleDbDataReader sqlDR = oCmd.ExecuteReader();

                        // If Preferences has no row, FTPParameters is not called, and RBrestoreUI
                        // keeps whatever FTP settings it already had.
                        if (sqlDR.Read())
                        {
                            sFTPLogin = RBrestoreUI.DecryptString(sqlDR.GetString(0));
                            sFTPPassword = RBrestoreUI.DecryptString(sqlDR.GetString(1));
                            sFTPURL = RBrestoreUI.DecryptString(sqlDR.GetString(2));
                            // The port is the only column passed through as stored. Login,
                            // password, URL and authentication type go through
                            // RBrestoreUI.DecryptString first.
                            sFTPPort = sqlDR.GetString(3);
                            szAuthType = RBrestoreUI.DecryptString(sqlDR.GetString(4));
                            sPatchRefPath = getPatchRefPath();
                            sRefPath = getRefPath();
                        
                            // The refPath argument comes before the patch path here, which is the
                            // reverse of the order they were fetched in.
                            RBrestoreUI.FTPParameters(sFTPLogin, sFTPPassword, sFTPURL, sFTPPort, szAuthType, sRefPath, sPatchRefPath);
                        }
                        // The connection is closed after a normal read, so InitiateConnection
                        // reopens it on the next use.
                        oleDB.Close();
                    }
                    catch (Exception err)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in RBrestoreUI_RestoreStarted() - " + err.Message.ToString());

                        // On error the OLE DB connection is disposed rather than closed. A later
                        // caller then relies on the State check to call InitiateConnection.
                        oleDB.Dispose();
                        oCmd = null;
                    }
                }
                else if (Restore.UIControls.Manager.DBType == 1)
                {
                    System.Data.SqlClient.SqlCommand oCmd = new System.Data.SqlClient.SqlCommand();
                    try
                    {
                        if (sqlConn == null)
                            InitiateConnection();
                        if (sqlConn.State != ConnectionState.Open)
                            InitiateConnection();
                       
                        oCmd.Connection = sqlConn;
                        oCmd.CommandText = sSQL;
                        System.Data.SqlClient.SqlDataReader sqlDR = oCmd.ExecuteReader();

                        // Same single-row read as the OLE DB branch, using SqlClient for DBType 1,
                        // with the same column indexes and decryption.
                        if (sqlDR.Read())
                        {
                            sFTPLogin = RBrestoreUI.DecryptString(sqlDR.GetString(0));
                            sFTPPassword = RBrestoreUI.DecryptString(sqlDR.GetString(1));
                            sFTPURL = RBrestoreUI.DecryptString(sqlDR.GetString(2));
                            sFTPPort = sqlDR.GetString(3);
                            szAuthType = RBrestoreUI.DecryptString(sqlDR.GetString(4));
                            sPatchRefPath = getPatchRefPath();
                            sRefPath = getRefPath();
                            RBrestoreUI.FTPParameters(sFTPLogin, sFTPPassword, sFTPURL, sFTPPort, szAuthType, sRefPath, sPatchRefPath);
                        }
                        // The connection is closed after the read, mirroring the OLE DB branch.
                        sqlConn.Close();
                    }
                    catch (Exception err)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in RBrestoreUI_RestoreStarted() - " + err.Message.ToString());

                        // On error the SqlClient connection is disposed, and the error has already
                        // been logged above.
                        sqlConn.Dispose();
                        oCmd = null;
                    }
                }
            }
        }
    }
}
