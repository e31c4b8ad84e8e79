/*
 * Builds a complete restore record for one catalog entry. It combines the values on the incoming
 * copy with lookups over the form's shared OLE DB connection. The copy's patch type picks the
 * path. Type 1 checks whether the entry's own base patch file exists under the patch reference
 * folder. Type 2 finds the newest patch-marked catalog row for the same file, treats it as the
 * parent and checks that row's base patch. When the type is not 2 and a dependent folder other
 * than "Full" is set, the newest row in that folder becomes the base information. For the SQL
 * Server plug-in, the instance and decrypted credentials are read from the set's SetNames row.
 * Success is marked with HasFullInformation 1; any exception is reported to the log or a message
 * box and yields an empty record marked 2.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Data.OleDb;

using Restore.UIControls;

namespace JalriLin
{
	public partial class jalriLin : Form
    {
		/// <summary>
		/// populateRestore1() - INCLUDES PATCH
		/// </summary>
		/// <returns></returns>
		private cRestore PopulateRestore(cRestore cRestCopy)
		{
			// The entry log line is written before the try block, so the call is recorded even
			// when the connection or a later query fails.
			Manager.WriteLog("CALLING PopulateRestore(cRestore)...");
			
			string sFileName = null;
			string sExtension;
			string sQuery;
			long iCatalogID;
			long iSetNameID;
			DateTime dtDateStamp;
			string sAttribute;
			int iStoreMethod;
			string sStoreName;
			int iEncryptMethod;
			string sSubFolder;
			string sPlugIn;
			double dOrigSize;
			double dPrepSize;
			// These base-information locals keep their defaults when no parent or dependent row is
			// read. In that case AddBaseInfo receives them as they are: a type 2 entry with no
			// parent passes ID 0, a null path and zero sizes.
			string sNetworkPath = null;
			string sExt = null;
			Int64 iID = 0;
			Int64 iSNID = 0;
			DateTime dtDate;
			dtDate = new DateTime();
			string sAttributes = null;
			Int32 iSMethod = 0;
			string sSName = null;
			Int32 iEMethod = 0;
			string sSub = null;
			double dOSize = 0.0;
			double PSize = 0.0;

			string sPatchRefPath = null;
			string sAPath = null;
			string sParallelPath = null;
			string sSlashPath = null;

            //DEPENDENT FILES
            string sAFileName = null;

			string sActiveDirectory;
			Int64 iPatch;

			// bPatchExists holds the result of the File.Exists checks made below, while
			// bBaseExists keeps the flag that came in on the copy.
			bool bPatchExists = false;
			bool bBaseExists = false;

			Int64 iPathID = 0;
			bool bPathID = false;
			string sName;
			Int64 iBasePathID = 0;

			string sDependentFolder = null;
			bool bHasDependent = false;
			// The Patch column of the dependent row is read into this value; only the value 1
			// triggers the Patch table lookup for that row.
			Int64 iMarkType = 0;
			string sPatchPath = null;

			// cRestResult is assigned in both the try and the catch, so it always has a value at
			// the return.
			cRestore cRestResult;

            try
            {
				// Need to store SQL Instance and get SQL User/Pass
				string SQLInstance = "";
				string SQLUser = "";
				string SQLPass = "";

                // One command object is reused for every text query below. The code closes each
                // reader before the next ExecuteReader on the same connection.
                OleDbCommand cmd = new OleDbCommand();
                cmd.Connection = oleDB;  // SQL Connection
                // The shared connection is opened only if it is not already open, and it is not
                // closed by this method.
                if (oleDB.State != System.Data.ConnectionState.Open) oleDB.Open();

                // Load variables from FullCatalog record.
                iCatalogID = cRestCopy.RcdID;
				
				// When bPathID is set, the FullCatalog queries below identify the file by
				// LongPathID instead of by file name. That ID is fetched with a parameterized
				// query; if no row comes back, ExecuteScalar returns null and Convert.ToInt64
				// turns it into 0.
				bPathID = cRestCopy.bPathID;
				if (bPathID)
				{
					OleDbCommand cmdPathID = new OleDbCommand("SELECT LongPathID FROM FullCatalog WHERE ID = ?", oleDB);
					cmdPathID.Parameters.AddWithValue("ID", iCatalogID);
					iPathID = Convert.ToInt64(cmdPathID.ExecuteScalar());
				}

                sFileName = cRestCopy.FileName;

                // File is kept apart from FileName and is passed to the constructor in its own
                // position.
                sAFileName = cRestCopy.File;

                sExtension = cRestCopy.Ext;

                iSetNameID = cRestCopy.SNID;

                dtDateStamp = cRestCopy.DateStamp;

                sAttribute = cRestCopy.Attrib;

                iStoreMethod = cRestCopy.StoreMethod;

                sStoreName = cRestCopy.StoreName;

                iEncryptMethod = cRestCopy.EncryptMethod;

                sSubFolder = cRestCopy.SubFolder;

                dOrigSize = cRestCopy.OrigSize;

                dPrepSize = cRestCopy.PrepSize;

				// The patch type routes the work below: 1 runs the own-patch check, 2 runs the
				// parent search, and any other value can reach the dependent-folder branch.
				iPatch = cRestCopy.PatchType;

				sPlugIn = cRestCopy.PlugIn;

				sDependentFolder = cRestCopy.DependentFolder;

				// Need for transactional restore.
                sParallelPath = cRestCopy.FullPFolder;

				// The copy's existence flag goes to the constructor unchanged. For type 1 it is
				// later replaced by the value checked here.
				bBaseExists = cRestCopy.bPatchExists;

                // ONLY RETRIEVE THE BASE PATH IF THIS IS A PATCH FOLDER
                if (iPatch == 1)
                {
                    // SET FILENAME FOR SQL
                    if (sFileName.Length > 255)
                    {
                        // Names longer than 255 characters are cut to their first 250. A
                        // 300-character name becomes 250 characters, while a 253-character name is
                        // kept whole, so names of 251 to 255 characters are matched in full.
                        sName = sFileName.Substring(0, 250);
                    }
                    else
                    {
                        sName = sFileName;
                    }

                    // Single quotes are doubled so that a name like O'Neil becomes O''Neil inside
                    // the SQL literal. Only rows of this set with PatchStatus 0 are considered.
                    sQuery = "SELECT * FROM Patch WHERE FileName = '" + sName.Replace("'", "''") + "' AND SetNameID = " + iSetNameID + " AND PatchStatus = 0";
                    cmd.CommandText = sQuery;

                    // The query text is logged at level 3 only when DevLog reads TRUE or DFS, in
                    // any letter case; the same check repeats before every query below.
                    if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "DFS")
                    {
                        Manager.WriteLog("PopulateRestore1() : Query - " + cmd.CommandText, 3);
                    }

                    OleDbDataReader dr = cmd.ExecuteReader();

                    // Several Patch rows can share a file name. Only the row whose CatalogID
                    // equals this entry's ID counts, and the loop stops at the first such row. If
                    // no row matches, bPatchExists stays false.
                    if (dr.HasRows)
                    {
                        while (dr.Read())
                        {
                            if (iCatalogID == dr.GetInt32(dr.GetOrdinal("CatalogID")))
                            {
                                // The patch path is getPatchRefPath() passed through AppendBS,
                                // followed by BasePatchName. This sAPath is later handed to the
                                // result constructor whether or not the file exists.
                                sAPath = RBrestoreUI.AppendBS(getPatchRefPath()) +
                                             dr.GetString(dr.GetOrdinal("BasePatchName"));

                                if (File.Exists(sAPath))
                                {
                                    bPatchExists = true;
                                }
                                else
                                {
                                    bPatchExists = false;
                                }
                                break;
                            }
                            else
                            {
                                bPatchExists = false;
                            }
                        }
                    }
                    else
                    {
                        bPatchExists = false;
                    }

                    // The reader is closed before any later query reuses cmd.
                    dr.Close();
                }

                // GET PARENT PATH
                // ONLY RETRIEVE THE PARENT FOR DIRECTORIES
                if (iPatch == 2)
                {
                    // SEARCH FOR PARENT FOLDER ON THE DEPENDENT
                    // RATHER THAN WALK BACK THE FULL PARENT PATH LOOKING FOR DEPENDENT
                    if (sParallelPath != "")
                    {
                        // With a parallel folder, candidates are Patch=1 rows whose SubFolder
                        // matches it as a LIKE pattern, so any % or _ in the path acts as a
                        // wildcard. Rows are sorted newest first, so the first row read is the
                        // latest one.
                        if (bPathID)
                        {
                            sQuery = "SELECT * FROM FullCatalog WHERE LongPathID = " + iPathID +
                                        " AND SetNameID = " + iSetNameID + " AND SubFolder LIKE '" + sParallelPath.Replace("'", "''") +
                                            "' AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            sQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + iSetNameID + " AND SubFolder LIKE '" + sParallelPath.Replace("'", "''") +
                                                            "' AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }
                    else
                    {
                        // Without a parallel folder, the parent must have a lower catalog ID than
                        // this entry. For example, entry ID 500 only considers rows with IDs 1 to
                        // 499.
                        if (bPathID)
                        {
                            sQuery = "SELECT * FROM FullCatalog WHERE LongPathID = " + iPathID +
                                        " AND SetNameID = " + iSetNameID + " AND ID < " + iCatalogID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            sQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + iSetNameID + " AND ID < " + iCatalogID +
                                                                " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }


                    cmd.CommandText = sQuery;

                    if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "DFS")
                    {
                        Manager.WriteLog("PopulateRestore1() : Query - " + cmd.CommandText, 3);
                    }

                    OleDbDataReader dr = cmd.ExecuteReader();

                    // IF NO MATCH, RETRY WITH THE FIRST FOLDER OF THE PATH
                    if (!dr.HasRows)
                    {
                        if (sParallelPath != "")
                        {
                            // The retry uses FirstSlash(sParallelPath) as an exact SubFolder value
                            // rather than a LIKE pattern.
                            sSlashPath = FirstSlash(sParallelPath);


                            if (bPathID)
                            {
                                sQuery = "SELECT * FROM FullCatalog WHERE LongPathID = " + iPathID +
                                            " AND SetNameID = " + iSetNameID + " AND SubFolder = '" + sSlashPath.Replace("'", "''") +
                                                "' AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                sQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + iSetNameID +
                                                " AND SubFolder = '" + sSlashPath.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                        }
                        else
                        {
                            //ONLY SUBDIRECTORIES
                            if (bPathID)
                            {
                                sQuery = "SELECT * FROM FullCatalog WHERE LongPathID = " + iPathID +
                                            " AND SetNameID = " + iSetNameID + " AND ID < " + iCatalogID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                sQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + iSetNameID + " AND ID < " +
                                    iCatalogID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                        }

                        // The first reader is closed only after the retry query text is built, and
                        // before that query runs on the same command.
                        dr.Close();

                        cmd.CommandText = sQuery;

                        if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "DFS")
                        {
                            Manager.WriteLog("PopulateRestore1() : Query - " + cmd.CommandText, 3);
                        }

                        dr = cmd.ExecuteReader();
                    }

                    // Only the first row, the newest by DateStamp, is read; older candidate
                    // parents are ignored.
                    if (dr.HasRows)
                    {
                        if (dr.Read())
                        {
                            iBasePathID = 0;

                            // GetInt32 needs the ID column to hold a 32-bit integer; the value is
                            // widened into the Int64 local.
                            iID = dr.GetInt32(dr.GetOrdinal("ID"));

                            // IF FILENAME IS NULL, USE LONG PATH
                            if (dr.GetValue(dr.GetOrdinal("Filename")) == System.DBNull.Value)
                            {
                                iBasePathID = dr.GetInt32(dr.GetOrdinal("LongpathID"));
                            }
                            else
                            {
                                sNetworkPath = dr.GetString(dr.GetOrdinal("Filename"));
                            }

                            // Extension and Attributes are read with GetString without a NULL
                            // check. A NULL in either column throws, and the method then returns
                            // the error record.
                            sExt = dr.GetString(dr.GetOrdinal("Extension"));
                            iSNID = dr.GetInt32(dr.GetOrdinal("SetNameID"));
                            dtDate = dr.GetDateTime(dr.GetOrdinal("DateStamp"));
                            // Attributes pass through RBrestoreUI.DecryptString before being kept
                            // for the base information.
                            sAttributes = RBrestoreUI.DecryptString(dr.GetString(dr.GetOrdinal("Attributes")));

                            // A NULL StoreMethod is treated as method 0.
                            if (dr.GetValue(dr.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                            {
                                iSMethod = 0;
                            }
                            else
                            {
                                iSMethod = dr.GetInt32(dr.GetOrdinal("StoreMethod"));
                            }

                            // For store method 0, the stored name is the row's Filename, a dot,
                            // and the extension taken from the incoming copy: Filename "report"
                            // with extension "docx" gives "report.docx". Other methods use the
                            // StoreName column. With method 0 and a NULL Filename, GetString
                            // throws.
                            if (iSMethod == 0)
                            {
                                sSName = dr.GetString(dr.GetOrdinal("Filename")) + "." + sExtension;
                            }
                            else
                            {
                                sSName = dr.GetString(dr.GetOrdinal("StoreName"));
                            }

                            if (dr.GetValue(dr.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                            {
                                iEMethod = 0;
                            }
                            else
                            {
                                iEMethod = dr.GetInt32(dr.GetOrdinal("EncryptMethod"));
                            }

                            if (dr.GetValue(dr.GetOrdinal("SubFolder")) == System.DBNull.Value)
                            {
                                sSub = "";
                            }
                            else
                            {
                                sSub = dr.GetString(dr.GetOrdinal("SubFolder"));
                            }

                            if (dr["OrigSize"] == null || dr["OrigSize"] == System.DBNull.Value)
                            {
                                dOSize = 0.0;
                            }
                            else
                            {
                                dOSize = Convert.ToDouble(dr["OrigSize"]);
                            }

                            if (dr["PrepSize"] == null || dr["PrepSize"] == System.DBNull.Value)
                            {
                                PSize = 0.0;
                            }
                            else
                            {
                                PSize = Convert.ToDouble(dr["PrepSize"]);
                            }

                            // Every needed value has been copied into locals, so the reader can be
                            // closed before the LongPaths query reuses cmd.
                            dr.Close();

                            // iBasePathID is only above 0 when the row's Filename was NULL. If
                            // LongPaths has no row for it, sNetworkPath stays null and the length
                            // check below throws, which leads to the error record.
                            if (iBasePathID > 0)
                            {
                                cmd.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + iBasePathID;

                                if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "DFS")
                                {
                                    Manager.WriteLog("PopulateRestore1() : Query - " + cmd.CommandText, 3);
                                }

                                OleDbDataReader drL = cmd.ExecuteReader();

                                if (drL.Read())
                                {
                                    sNetworkPath = drL.GetString(drL.GetOrdinal("LongPath"));
                                }

                                drL.Close();
                            }

                            // SET FILENAME FOR SQL
                            if (sNetworkPath.Length > 255)
                            {
                                // The same 255/250 truncation rule is applied to the parent's path
                                // before it is used as the Patch file name.
                                sName = sNetworkPath.Substring(0, 250);
                            }
                            else
                            {
                                sName = sNetworkPath;
                            }

                            // This Patch lookup uses the parent's path, and the loop below
                            // requires CatalogID to equal the parent's ID (iID). bPatchExists
                            // therefore reports on the parent's base patch, not the entry's own.
                            sQuery = "SELECT * FROM Patch WHERE FileName = '" + sName.Replace("'", "''") + "' AND SetNameID = " + iSetNameID + " AND PatchStatus = 0";
                            cmd.CommandText = sQuery;

                            if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "DFS")
                            {
                                Manager.WriteLog("PopulateRestore1() : Query - " + cmd.CommandText, 3);
                            }

                            OleDbDataReader drP = cmd.ExecuteReader();

                            if (drP.HasRows)
                            {
                                while (drP.Read())
                                {
                                    // The first Patch row tied to the parent's catalog ID decides
                                    // the result, and the loop stops there.
                                    if (iID == drP.GetInt32(drP.GetOrdinal("CatalogID")))
                                    {
                                        sAPath = RBrestoreUI.AppendBS(getPatchRefPath()) +
                                                     drP.GetString(drP.GetOrdinal("BasePatchName"));

                                        if (File.Exists(sAPath))
                                        {
                                            bPatchExists = true;
                                        }
                                        else
                                        {
                                            bPatchExists = false;
                                        }
                                        break;
                                    }
                                    else
                                    {
                                        bPatchExists = false;
                                    }
                                }
                            }
                            else
                            {
                                bPatchExists = false;
                            }

                            drP.Close();
                        }
                        else
                        {
                            // HasRows was true but Read returned nothing, so the reader is just
                            // closed and the base locals keep their defaults.
                            dr.Close();
                        }
                    }
                    else
                    // IF NO PARENT FOLDER FOUND
                    {
                        // No parent row was found, so the Patch lookup falls back to this entry's
                        // own name. The first returned row is taken without any CatalogID check.
                        // The query has no ORDER BY, so the database decides which row comes
                        // first.
                        dr.Close();

                        // SET FILENAME FOR SQL
                        if (sFileName.Length > 255)
                        {
                            sName = sFileName.Substring(0, 250);
                        }
                        else
                        {
                            sName = sFileName;
                        }

                        sQuery = "SELECT * FROM Patch WHERE FileName = '" + sName.Replace("'", "''") + "' AND SetNameID = " + iSetNameID + " AND PatchStatus = 0";
                        cmd.CommandText = sQuery;

                        if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "DFS")
                        {
                            Manager.WriteLog("PopulateRestore1() : Query - " + cmd.CommandText, 3);
                        }

                        OleDbDataReader drP = cmd.ExecuteReader();

                        if (drP.HasRows)
                        {
                            if (drP.Read())
                            {
                                sAPath = RBrestoreUI.AppendBS(getPatchRefPath()) +
                                             drP.GetString(drP.GetOrdinal("BasePatchName"));

                                if (File.Exists(sAPath))
                                {
                                    bPatchExists = true;
                                }
                                else
                                {
                                    bPatchExists = false;
                                }
                            }
                            else
                            {
                                bPatchExists = false;
                            }
                        }
                        else
                        {
                            bPatchExists = false;
                        }

                        drP.Close();
                    }
                }
                else
                    if (sDependentFolder != "" && sDependentFolder != null && sDependentFolder != "Full")
                {
                    // This branch is the else of the type 2 check. It therefore also runs for type
                    // 1 when a dependent folder other than "Full" is set, after the own-patch
                    // check. The flag later sends the dependent row into AddBaseInfo.
                    bHasDependent = true;

                    if (bPathID)
                    {
                        // Unlike the parent search, there is no Patch=1 filter here, so any row of
                        // this file in the dependent folder qualifies. Rows are sorted newest
                        // first.
                        sQuery = "SELECT * FROM FullCatalog WHERE LongPathID = " + iPathID +
                                    " AND SetNameID = " + iSetNameID + " AND SubFolder LIKE '" + sDependentFolder.Replace("'", "''") +
                                                    "' ORDER BY DateStamp DESC";
                    }
                    else
                    {
                        sQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + iSetNameID + " AND SubFolder LIKE '" + sDependentFolder.Replace("'", "''") +
                                                        "' ORDER BY DateStamp DESC";
                    }


                    cmd.CommandText = sQuery;

                    if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "DFS")
                    {
                        Manager.WriteLog("PopulateRestore1() : Query - " + cmd.CommandText, 3);
                    }

                    OleDbDataReader dr = cmd.ExecuteReader();

                    // IF NO MATCH, RETRY WITH THE FIRST FOLDER OF THE PATH
                    if (!dr.HasRows)
                    {
                        // The retry takes FirstSlash of the parallel folder (FullPFolder), not of
                        // the dependent folder, and matches it exactly against SubFolder.
                        sSlashPath = FirstSlash(sParallelPath);


                        if (bPathID)
                        {
                            sQuery = "SELECT * FROM FullCatalog WHERE LongPathID = " + iPathID +
                                        " AND SetNameID = " + iSetNameID + " AND SubFolder = '" + sSlashPath.Replace("'", "''") +
                                            "' ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            sQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + iSetNameID +
                                            " AND SubFolder = '" + sSlashPath.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                        }

                        dr.Close();

                        cmd.CommandText = sQuery;

                        if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "DFS")
                        {
                            Manager.WriteLog("PopulateRestore1() : Query - " + cmd.CommandText, 3);
                        }

                        dr = cmd.ExecuteReader();
                    }

                    // There is no HasRows check here. If Read finds no row, the base locals keep
                    // their defaults and iMarkType stays 0, so no Patch lookup follows.
                    if (dr.Read())
                    {
                        iBasePathID = 0;

                        iID = dr.GetInt32(dr.GetOrdinal("ID"));

                        // IF FILENAME IS NULL, USE LONG PATH
                        if (dr.GetValue(dr.GetOrdinal("Filename")) == System.DBNull.Value)
                        {
                            iBasePathID = dr.GetInt32(dr.GetOrdinal("LongpathID"));
                        }
                        else
                        {
                            sNetworkPath = dr.GetString(dr.GetOrdinal("Filename"));
                        }

                        sExt = dr.GetString(dr.GetOrdinal("Extension"));
                        iSNID = dr.GetInt32(dr.GetOrdinal("SetNameID"));
                        dtDate = dr.GetDateTime(dr.GetOrdinal("DateStamp"));
                        sAttributes = RBrestoreUI.DecryptString(dr.GetString(dr.GetOrdinal("Attributes")));

                        if (dr.GetValue(dr.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                        {
                            iSMethod = 0;
                        }
                        else
                        {
                            iSMethod = dr.GetInt32(dr.GetOrdinal("StoreMethod"));
                        }

                        if (iSMethod == 0)
                        {
                            sSName = dr.GetString(dr.GetOrdinal("Filename")) + "." + sExtension;
                        }
                        else
                        {
                            sSName = dr.GetString(dr.GetOrdinal("StoreName"));
                        }

                        if (dr.GetValue(dr.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                        {
                            iEMethod = 0;
                        }
                        else
                        {
                            iEMethod = dr.GetInt32(dr.GetOrdinal("EncryptMethod"));
                        }

                        if (dr.GetValue(dr.GetOrdinal("SubFolder")) == System.DBNull.Value)
                        {
                            sSub = "";
                        }
                        else
                        {
                            sSub = dr.GetString(dr.GetOrdinal("SubFolder"));
                        }

                        if (dr["OrigSize"] == null || dr["OrigSize"] == System.DBNull.Value)
                        {
                            dOSize = 0.0;
                        }
                        else
                        {
                            dOSize = Convert.ToDouble(dr["OrigSize"]);
                        }

                        if (dr["PrepSize"] == null || dr["PrepSize"] == System.DBNull.Value)
                        {
                            PSize = 0.0;
                        }
                        else
                        {
                            PSize = Convert.ToDouble(dr["PrepSize"]);
                        }

                        // A NULL Patch column counts as unmarked (0).
                        if (dr.GetValue(dr.GetOrdinal("Patch")) == System.DBNull.Value)
                        {
                            iMarkType = 0;
                        }
                        else
                        {
                            iMarkType = dr.GetInt32(dr.GetOrdinal("Patch"));
                        }

                        // SET FILENAME FOR SQL
                        if (sNetworkPath != null && sNetworkPath.Length > 255)
                        {
                            // The same truncation rule as above. It applies only when a path was
                            // read; a null path leaves sName null.
                            sName = sNetworkPath.Substring(0, 250);
                        }
                        else
                        {
                            sName = sNetworkPath;
                        }
                    }
                    dr.Close();

                    // Only a patch-marked dependent row is looked up in Patch. The lookup is keyed
                    // by the entry's own file name (truncated), but CatalogID is compared with the
                    // dependent row's ID.
                    if (iMarkType == 1)
                    {
                        // SET FILENAME FOR SQL
                        if (cRestCopy.FileName.Length > 255)
                        {
                            sName = cRestCopy.FileName.Substring(0, 250);
                        }
                        else
                        {
                            sName = cRestCopy.FileName;
                        }

                        sQuery = "SELECT * FROM Patch WHERE FileName = '" + sName.Replace("'", "''") + "' AND SetNameID = " + iSetNameID + " AND PatchStatus = 0";
                        cmd.CommandText = sQuery;

                        if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "DFS")
                        {
                            Manager.WriteLog("PopulateRestore1() : Query - " + cmd.CommandText, 3);
                        }

                        OleDbDataReader drP = cmd.ExecuteReader();
                        if (drP.HasRows)
                        {
                            // This loop has no break, so when several rows share the dependent
                            // row's catalog ID, the last one decides bPatchExists. The path goes
                            // into sPatchPath and leaves sAPath unchanged.
                            while (drP.Read())
                            {
                                if (iID == drP.GetInt32(drP.GetOrdinal("CatalogID")))
                                {
                                    sPatchPath = RBrestoreUI.AppendBS(getPatchRefPath()) +
                                                 drP.GetString(drP.GetOrdinal("BasePatchName"));

                                    bPatchExists = File.Exists(sPatchPath);
                                }
                            }
                        }

                        drP.Close();
                    }
                }

                // Plug-in names are compared exactly and are case-sensitive, so "sql server" would
                // match neither branch.
                if (sPlugIn == "Active Directory")
                {
                    sActiveDirectory = Environment.MachineName;

                    if (RBrestoreUI.hasActDir(sActiveDirectory))
                    {
                    }
                }
                else if (sPlugIn == "SQL Server")
                {
                    // STORED USER/PASS
                    sQuery = "SELECT * FROM SetNames WHERE ID = " + iSetNameID;
                    // The set's SetNames row supplies the instance and credentials. NULL columns
                    // become empty strings, and the user and password pass through DecryptString.
                    cmd.CommandText = sQuery;

                    if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "DFS")
                    {
                        Manager.WriteLog("PopulateRestore1() : Query - " + cmd.CommandText, 3);
                    }

                    OleDbDataReader dr = cmd.ExecuteReader();

                    // When the set has no SetNames row, all three values stay at the empty strings
                    // they started with.
                    if (dr.HasRows)
                    {
                        if (dr.Read())
                        {
                            if (dr.GetValue(dr.GetOrdinal("SQLInstance")) == System.DBNull.Value)
                            {
                                SQLInstance = "";
                            }
                            else
                            {
                                SQLInstance = dr.GetString(dr.GetOrdinal("SQLInstance"));
                            }

                            if (dr.GetValue(dr.GetOrdinal("SQLUser")) == System.DBNull.Value)
                            {
                                SQLUser = "";
                            }
                            else
                            {
                                SQLUser = RBrestoreUI.DecryptString(dr.GetString(dr.GetOrdinal("SQLUser")));
                            }

                            if (dr.GetValue(dr.GetOrdinal("SQLPass")) == System.DBNull.Value)
                            {
                                SQLPass = "";
                            }
                            else
                            {
                                SQLPass = RBrestoreUI.DecryptString(dr.GetString(dr.GetOrdinal("SQLPass")));
                            }
                        }
                    }

                    dr.Close();
                }

                // The constructor receives the copy's own values, with sFileName in two positions.
                // It also gets the incoming existence flag and sAPath, which stays null unless a
                // Patch row was matched above.
                cRestResult = new cRestore(iCatalogID,
                                                                    sFileName,
                                                                    sExtension,
                                                                    sSubFolder,
                                                                    iSetNameID,
                                                                    dtDateStamp, 
                                                                    sAttribute,
                                                                    sFileName, 
                                                                    iStoreMethod, 
                                                                    sStoreName,
                                                                    iEncryptMethod,
                                                                    sPlugIn,
                                                                    sAFileName,
                                                                    dOrigSize, 
                                                                    dPrepSize, 
                                                                    iPatch,
                                                                    sPatchRefPath,
                                                                    bBaseExists,
                                                                    sAPath);

                // Credentials are set after construction and stay empty strings for plug-ins other
                // than SQL Server.
                cRestResult.SQLInstance = SQLInstance;
                cRestResult.SQLUser = SQLUser;
                cRestResult.SQLPass = SQLPass;

                // Base information comes from the parent row for type 2 or from the dependent row.
                // If no row was read, it carries the defaults (ID 0, null path, zero sizes)
                // together with the latest bPatchExists. The network path fills two positions.
                if (iPatch == 2 || bHasDependent == true)
                {
                    cRestResult.AddBaseInfo(iID, sNetworkPath, sExt, sSub, iSNID,
                                                        dtDate, sAttributes, sNetworkPath, iSMethod, sSName, iEMethod, dOSize, PSize, bPatchExists);
                }
                else if (iPatch == 1)
                {
                    // For type 1 without a dependent folder, the freshly checked existence
                    // replaces the copy's flag that was given to the constructor.
                    cRestResult.bBaseExists = bPatchExists;
                }

                if (bHasDependent == true)
                {
                    // The dependent folder is recorded on the result only when the dependent
                    // branch ran.
                    cRestResult.HasDependentFile = true;
                    cRestResult.DependentFolder = sDependentFolder;
                }

                if (sPlugIn == "SQL Server")
                {
                }
                else if (sPlugIn == "Active Directory")
                {
                    sActiveDirectory = Environment.MachineName;
                }

                // Status 1 marks a fully populated record; the catch below uses 2.
                cRestResult.HasFullInformation = 1;
            }
            catch (Exception ex)
            {
				// Any exception from a query, a column read or a conversion lands here. In silent
				// mode the message is logged at level 0; otherwise a message box blocks until it
				// is dismissed.
				if (bSilentInterface)
				{
					Manager.WriteLog("ERROR in retrieving file information from the FullCatalog, Error Information: " + ex.Message, 0);
				}
				else
				{
					MessageBox.Show("ERROR in retrieving file information from the FullCatalog, Error Information: " + ex.Message); 
				}
                // The error result is a default-constructed cRestore carrying none of the copy's
                // values. Callers tell it apart by HasFullInformation being 2.
                cRestResult = new cRestore();
                cRestResult.HasFullInformation = 2; // Error in return
            }

            return cRestResult;
        }
    }
}
