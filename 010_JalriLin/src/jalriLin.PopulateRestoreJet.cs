/*
 * Builds one restore entry from the current row of a catalog reader opened on an OleDb source. It
 * reads the row's fields, then closes the caller's reader. It then runs more queries on one shared
 * command, depending on the row's Patch value. For Patch = 1 it checks whether the row's base
 * patch file exists on disk. For Patch = 2 it finds the newest Patch = 1 catalog row for the same
 * file and set, reads that row's details, and checks for its base patch file. Plugin rows get
 * extra handling, and the result is a cRestore, with base details attached for Patch = 2 rows.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Net.Sockets;
using Dart.PowerTCP.Ftp;
#region [VisualStyles namespace]


#endregion



using Restore.UIControls;
using Microsoft.Win32;

namespace JalriLin
{
	public partial class jalriLin : System.Windows.Forms.Form
	{
        /// <summary>
        /// Expects oleReader to be on a row already, since it reads without calling Read, and
        /// closes that reader before returning. It returns null only when the Active Directory
        /// check stops the restore. Any exception shows a message box and returns an empty
        /// cRestore, so a caller can't tell a failed lookup from a valid row just by checking for
        /// null.
        /// </summary>
        private cRestore PopulateRestore(OleDbDataReader oleReader)
        {
            Manager.WriteLog("CALLING PopulateRestore(oledb)...");
            string sFileShort = null;
            string sExtension;
            long lCatalogID;
            long lSetNameID;
            DateTime dDateStamp;
            string sAttributes;
            int iStoreMethod;
            string sStoreName;
            int iEncMeth;
            string sSubFolder;
            double dOrigSize;
            double dPrepSize;
            long lPatch;
            string sPlugin;
            string sFPF;
            //Patch information;
            string sPFilename = null;
            // Fields prefixed with P describe the Patch = 1 catalog row found for a Patch = 2
            // entry. lBID is that row's catalog ID, and these values are passed to AddBaseInfo.
            long lPID = 0;
            long lBID = 0;
            DateTime dPDateStamp;
            dPDateStamp = default(DateTime);
            string sPAttributes = null;
            int iPStoreMeth = 0;
            string sPStoreName = null;
            int iPEncMeth = 0;
            string sPSubFolder = null;
            double dPOrgi = 0;
            double dPPrep = 0;
            string sPSSName = null;
            string sPPPath = null;
            string sPatchPath = null;
            string sCommand;

            long lLongPathID = 0;
            // True only when the row has a LongPathID. Later queries then match catalog rows by
            // that ID instead of by Filename.
            bool logLP = false;
            long lBaseLPID = 0;
            // Set only after the file system has been checked. It stays false unless a matching
            // Patch table row names a file that exists under the patch reference path.
            bool bPatchBaseExists = false;

            string sFile;

            // One command object serves every query below. Each query resets CommandText and
            // clears Parameters first, so a query never inherits the previous query's parameters.
            // OleDb binds ? markers by position, not by the "@..." names, so values must be added
            // in the same order as the markers.
            OleDbCommand oCmdb = new OleDbCommand();
            oCmdb.Connection = getConnection();


            OleDbDataReader oRead;
            OleDbDataReader trRead;
            cRestore tempRes;
            try
            {
                lCatalogID = oleReader.GetInt32(oleReader.GetOrdinal("ID"));

                // A null LongPathID leaves lLongPathID at 0 and logLP false, so the Patch = 2
                // queries fall back to Filename matching.
                if (oleReader.GetValue(oleReader.GetOrdinal("LongPathID")) == DBNull.Value)
                {
                    logLP = false;
                }
                else
                {
                    logLP = true;
                    lLongPathID = oleReader.GetInt32(oleReader.GetOrdinal("LongPathID"));
                }
                sFileShort = oleReader.GetString(oleReader.GetOrdinal("OrigName"));
                sFile = oleReader.GetString(oleReader.GetOrdinal("File"));
                sExtension = oleReader.GetString(oleReader.GetOrdinal("Extension"));
                lSetNameID = oleReader.GetInt32(oleReader.GetOrdinal("SetNameID"));
                dDateStamp = oleReader.GetDateTime(oleReader.GetOrdinal("DateStamp"));
                // The Attributes column is stored encrypted and is decrypted here before it goes
                // into the result.
                sAttributes = RBrestoreUI.DecryptString(oleReader.GetString(oleReader.GetOrdinal("Attributes")));

                if (oleReader.GetValue(oleReader.GetOrdinal("StoreMethod")) == DBNull.Value)
                {
                    iStoreMethod = 0;
                }
                else
                {
                    iStoreMethod = oleReader.GetInt32(oleReader.GetOrdinal("StoreMethod"));
                }

                // With StoreMethod 0, or a null StoreMethod, the stored name is Filename plus "."
                // plus Extension: Filename "report" with Extension "doc" gives "report.doc". Any
                // other method uses the StoreName column as it is.
                if (iStoreMethod == 0)
                {
                    sStoreName = oleReader.GetString(oleReader.GetOrdinal("Filename")) + "." + sExtension;
                }
                else
                {
                    sStoreName = oleReader.GetString(oleReader.GetOrdinal("StoreName"));
                }

                if (oleReader.GetValue(oleReader.GetOrdinal("EncryptMethod")) == DBNull.Value)
                {
                    iEncMeth = 0;

                }
                else
                {
                    iEncMeth = oleReader.GetInt32(oleReader.GetOrdinal("EncryptMethod"));
                }


                if (oleReader.GetValue(oleReader.GetOrdinal("SubFolder")) == DBNull.Value)
                {
                    sSubFolder = "";
                }
                else
                {
                    sSubFolder = oleReader.GetString(oleReader.GetOrdinal("SubFolder"));
                }

                if (oleReader["OrigSize"] == null || oleReader["OrigSize"] == DBNull.Value)
                {
                    dOrigSize = 0;
                }
                else
                {
                    dOrigSize = Convert.ToDouble(oleReader["OrigSize"]);
                }


                if (oleReader["PrepSize"] == null || oleReader["PrepSize"] == DBNull.Value)
                {
                    dPrepSize = 0;
                }
                else
                {
                    dPrepSize = Convert.ToDouble(oleReader["PrepSize"]);
                }

                if (oleReader.GetValue(oleReader.GetOrdinal("Patch")) == DBNull.Value)
                {
                    lPatch = 0;
                }
                else
                {
                    lPatch = oleReader.GetInt32(oleReader.GetOrdinal("Patch"));
                }

                if (oleReader.GetValue(oleReader.GetOrdinal("Plugin")) == DBNull.Value)
                {
                    sPlugin = "";
                }
                else
                {
                    sPlugin = oleReader.GetString(oleReader.GetOrdinal("Plugin"));
                }

                if (oleReader.GetValue(oleReader.GetOrdinal("FullPFolder")) == DBNull.Value)
                {
                    sFPF = "";
                }
                else
                {
                    sFPF = oleReader.GetString(oleReader.GetOrdinal("FullPFolder"));
                }
                // The caller's reader is closed here, after all of its fields have been copied
                // into locals. The caller can't read from it again after this call.
                oleReader.Close();

                if (lPatch == 1)
                {
                    string sThisFile;
                    // Names longer than 255 characters are cut to their first 250 before being
                    // used in the Patch table query. A 300-character name is matched on its first
                    // 250 characters, while a name of exactly 255 characters is used whole.
                    if (sFileShort.Length > 255)
                    {
                        sThisFile = sFileShort.Substring(0, 250);
                    }
                    else
                    {
                        sThisFile = sFileShort;
                    }

                    // The SetNameID value is put into the SQL text directly, while FileName goes
                    // in as a positional parameter. Only rows with PatchStatus 0 are considered.
                    sCommand = "SELECT * FROM [Patch] WHERE [FileName] = ? AND SetNameID = " + lSetNameID + " AND PatchStatus = 0";
                    Manager.WriteLog("Query(1) - " + sCommand);
                    oCmdb.CommandText = sCommand;
                    oCmdb.Parameters.Clear();
                    oCmdb.Parameters.AddWithValue("@FileName", sThisFile);
                    oRead = oCmdb.ExecuteReader();

                    if (oRead.HasRows)
                    {
                        while (oRead.Read())
                        {
                            // Several Patch rows can share a file name, so only the row whose
                            // CatalogID equals this entry's ID counts. The loop stops at the first
                            // match, and bPatchBaseExists then reflects whether that row's
                            // BasePatchName file exists. If no row matches, the flag stays false.
                            if (lCatalogID == oRead.GetInt32(oRead.GetOrdinal("CatalogID")))
                            {
                                sPatchPath = RBrestoreUI.AppendBS(getPatchRefPath()) + oRead.GetString(oRead.GetOrdinal("BasePatchName"));

                                if (File.Exists(sPatchPath))
                                {
                                    bPatchBaseExists = true;
                                }
                                else
                                {
                                    bPatchBaseExists = false;
                                }
                                break;
                            }
                            else
                            {
                                bPatchBaseExists = false;
                            }
                        }
                    }
                    else
                    {
                        bPatchBaseExists = false;
                    }
                    oRead.Close();
                }

                // sPSSName and bBaseFnd are passed to the cRestore constructor with these starting
                // values.
                bool bBaseFnd = false;
                sPSSName = "";

                // For Patch = 2 entries, find the Patch = 1 catalog row to pair with. Results are
                // ordered by DateStamp descending, so the first row read is the newest candidate.
                if (lPatch == 2)
                {
                    // With a FullPFolder value, candidates are narrowed by SubFolder LIKE that
                    // value. Without one, only catalog rows with a lower ID than this entry
                    // qualify.
                    if (sFPF != "")
                    {
                        if (logLP == true)
                        {
                            // With a LongPathID, the path ID alone identifies the file, so
                            // Filename is not bound. Only the SubFolder parameter fills the single
                            // ? marker.
                            sCommand = "SELECT * FROM Catalog WHERE LongPathID = " + lLongPathID + " AND SetNameID = " + lSetNameID + " AND SubFolder LIKE ? AND Patch = 1 ORDER BY DateStamp DESC";
                            oCmdb.Parameters.Clear();
                            oCmdb.Parameters.AddWithValue("@SubFolder", sFPF);
                        }
                        else
                        {
                            sCommand = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + lSetNameID + " AND SubFolder LIKE ? AND Patch = 1 ORDER BY DateStamp DESC";
                            oCmdb.Parameters.Clear();
                            oCmdb.Parameters.AddWithValue("@Filename", sFileShort);
                            oCmdb.Parameters.AddWithValue("@SubFolder", sFPF);
                        }
                    }
                    else
                    {
                        if (logLP == true)
                        {
                            sCommand = "SELECT * FROM Catalog WHERE LongPathID = " + lLongPathID + " AND SetNameID = " + lSetNameID + " AND ID < " + lCatalogID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            oCmdb.Parameters.Clear();
                        }
                        else
                        {
                            sCommand = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + lSetNameID + " AND ID < " + lCatalogID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            oCmdb.Parameters.Clear();
                            oCmdb.Parameters.AddWithValue("@Filename", sFileShort);
                        }

                    }
                    Manager.WriteLog("Query(2) - " + sCommand);
                    oCmdb.CommandText = sCommand;
                    oRead = oCmdb.ExecuteReader();

                    // When the first query finds nothing and a FullPFolder is set, the search is
                    // retried with an exact SubFolder match on the value FirstSlash derives from
                    // FullPFolder. With no FullPFolder, the retry repeats the ID-bounded query.
                    if (oRead.HasRows == false)
                    {
                        if (sFPF != "")
                        {
                            string sFolder;
                            sFolder = FirstSlash(sFPF);

                            if (logLP == true)
                            {
                                sCommand = "SELECT * FROM Catalog WHERE LongPathID = " + lLongPathID + " AND SetNameID = " + lSetNameID + " AND SubFolder = ? AND Patch = 1 ORDER BY DateStamp DESC";
                                oCmdb.Parameters.Clear();
                                oCmdb.Parameters.AddWithValue("@SubFolder", sFolder);
                            }
                            else
                            {
                                sCommand = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + lSetNameID + " AND SubFolder = ? AND Patch = 1 ORDER BY DateStamp DESC";
                                oCmdb.Parameters.Clear();
                                oCmdb.Parameters.AddWithValue("@Filename", sFileShort);
                                oCmdb.Parameters.AddWithValue("@SubFolder", sFolder);
                            }
                        }
                        else
                        {
                            if (logLP == true)
                            {
                                sCommand = "SELECT * FROM Catalog WHERE LongPathID = " + lLongPathID + " AND SetNameID = " + lSetNameID + " AND ID < " + lCatalogID + " AND Patch = 1 ORDER BY DateStamp DESC";
                                oCmdb.Parameters.Clear();
                            }
                            else
                            {
                                sCommand = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + lSetNameID + " AND ID < " + lCatalogID + " AND Patch = 1 ORDER BY DateStamp DESC";
                                oCmdb.Parameters.Clear();
                                oCmdb.Parameters.AddWithValue("@Filename", sFileShort);
                            }
                        }

                        // The first reader must be closed before the shared command is executed
                        // again and oRead is reassigned to the retry's reader.
                        oRead.Close();

                        Manager.WriteLog("Query(3) - " + sCommand);
                        oCmdb.CommandText = sCommand;
                        oRead = oCmdb.ExecuteReader();
                    }

                    // Only the first, newest row of whichever query ran is used. Any older Patch =
                    // 1 rows are ignored.
                    if (oRead.HasRows)
                    {
                        if (oRead.Read())
                        {
                            lBID = oRead.GetInt32(oRead.GetOrdinal("ID"));
                            // A null Filename means the matched row keeps its name in LongPaths.
                            // The full name is then fetched by the row's LongpathID and used as
                            // sPFilename.
                            if (oRead.GetValue(oRead.GetOrdinal("Filename")) == DBNull.Value)
                            {
                                lBaseLPID = oRead.GetInt32(oRead.GetOrdinal("LongpathID"));
                                oCmdb.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + lBaseLPID;
                                oCmdb.Parameters.Clear();
                                Manager.WriteLog("Query(4) - " + oCmdb.CommandText);
                                trRead = oCmdb.ExecuteReader();
                                if (trRead.Read())
                                {
                                    sPFilename = trRead.GetString(trRead.GetOrdinal("LongPath"));
                                }
                                trRead.Close();

                            }
                            else
                            {
                                sPFilename = oRead.GetString(oRead.GetOrdinal("Filename"));
                            }
                            // The matched row's Extension column is kept in sPPPath. It is passed
                            // to AddBaseInfo in the same argument position where the cRestore
                            // constructor receives the extension.
                            sPPPath = oRead.GetString(oRead.GetOrdinal("Extension"));
                            lPID = oRead.GetInt32(oRead.GetOrdinal("SetNameID"));
                            dPDateStamp = oRead.GetDateTime(oRead.GetOrdinal("DateStamp"));
                            sPAttributes = RBrestoreUI.DecryptString(oRead.GetString(oRead.GetOrdinal("Attributes")));

                            if (oRead.GetValue(oRead.GetOrdinal("StoreMethod")) == DBNull.Value)
                            {
                                iPStoreMeth = 0;
                            }
                            else
                            {
                                iPStoreMeth = oRead.GetInt32(oRead.GetOrdinal("StoreMethod"));
                            }

                            // This uses the same store-name rule as the main row, but the
                            // extension comes from the current entry's sExtension, not from the
                            // matched row.
                            if (iPStoreMeth == 0)
                            {
                                sPStoreName = oRead.GetString(oRead.GetOrdinal("Filename")) + "." + sExtension;
                            }
                            else
                            {
                                sPStoreName = oRead.GetString(oRead.GetOrdinal("StoreName"));
                            }

                            if (oRead.GetValue(oRead.GetOrdinal("EncryptMethod")) == DBNull.Value)
                            {
                                iPEncMeth = 0;
                            }
                            else
                            {
                                iPEncMeth = oRead.GetInt32(oRead.GetOrdinal("EncryptMethod"));
                            }

                            if (oRead.GetValue(oRead.GetOrdinal("SubFolder")) == DBNull.Value)
                            {
                                sPSubFolder = "";
                            }
                            else
                            {
                                sPSubFolder = oRead.GetString(oRead.GetOrdinal("SubFolder"));
                            }

                            if (oRead["OrigSize"] == null || oRead["OrigSize"] == DBNull.Value)
                            {
                                dPOrgi = 0;
                            }
                            else
                            {
                                dPOrgi = Convert.ToDouble(oRead["OrigSize"]);
                            }

                            if (oRead["PrepSize"] == null || oRead["PrepSize"] == DBNull.Value)
                            {
                                dPPrep = 0;
                            }
                            else
                            {
                                dPPrep = Convert.ToDouble(oRead["PrepSize"]);
                            }
                            // The matched row's file name goes through the same 255/250 truncation
                            // before the Patch table lookup, so it is compared the same way as in
                            // the Patch = 1 branch.
                            string sThisFile;
                            if (sPFilename.Length > 255)
                            {
                                sThisFile = sPFilename.Substring(0, 250);
                            }
                            else
                            {
                                sThisFile = sPFilename;
                            }

                            sCommand = "SELECT * FROM Patch WHERE FileName = ? AND SetNameID = " + lSetNameID + " AND PatchStatus = 0";
                            oCmdb.CommandText = sCommand;
                            oCmdb.Parameters.Clear();
                            oCmdb.Parameters.AddWithValue("@FileName", sThisFile);
                            Manager.WriteLog("Query(5) - " + oCmdb.CommandText);

                            trRead = oCmdb.ExecuteReader();

                            if (trRead.HasRows)
                            {
                                while (trRead.Read())
                                {
                                    // This time the Patch row must point at the matched row's ID
                                    // (lBID), not at the current entry. It decides
                                    // bPatchBaseExists for the pair.
                                    if (lBID == trRead.GetInt32(trRead.GetOrdinal("CatalogID")))
                                    {
                                        sPatchPath = RBrestoreUI.AppendBS(getPatchRefPath()) + trRead.GetString(trRead.GetOrdinal("BasePatchName"));
                                        if (File.Exists(sPatchPath))
                                        {
                                            bPatchBaseExists = true;
                                        }
                                        else
                                        {
                                            bPatchBaseExists = false;
                                        }
                                        break;
                                    }
                                    else
                                    {
                                        bPatchBaseExists = false;
                                    }

                                }
                            }
                            else
                            {
                                bPatchBaseExists = false;
                            }
                            trRead.Close();
                        }
                    }
                    else
                    {
                        // When no Patch = 1 catalog row was found at all, the Patch table is
                        // searched by the current entry's own name instead. No CatalogID check is
                        // made here, and the first returned row decides whether the base file
                        // exists.
                        string sThisFile;
                        if (sFileShort.Length > 255)
                        {
                            sThisFile = sFileShort.Substring(0, 250);
                        }
                        else
                        {
                            sThisFile = sFileShort;
                        }
                        
                        sCommand = "SELECT * FROM Patch WHERE FileName = ? AND SetNameID = " + lSetNameID + " AND PatchStatus = 0";
                        oCmdb.CommandText = sCommand;
                        oCmdb.Parameters.Clear();
                        oCmdb.Parameters.AddWithValue("@FileName", sThisFile);
                        Manager.WriteLog("Query(6) - " + oCmdb.CommandText);

                        trRead = oCmdb.ExecuteReader();

                        if (trRead.HasRows)
                        {
                            if (trRead.Read())
                            {
                                sPatchPath = RBrestoreUI.AppendBS(getPatchRefPath()) + trRead.GetString(trRead.GetOrdinal("BasePatchName"));
                                if (File.Exists(sPatchPath))
                                {
                                    bPatchBaseExists = true;
                                }
                                else
                                {
                                    bPatchBaseExists = false;
                                }
                            }
                            else
                            {
                                bPatchBaseExists = false;
                            }
                        }
                        else
                        {
                            bPatchBaseExists = false;
                        }
                        trRead.Close();
                    }
                    // This closes whichever catalog reader is still open, whether from the first
                    // query or the retry.
                    oRead.Close();
                }

                #region [System DSO]
                // Restoring an Active Directory entry is refused while the local machine reports
                // Active Directory as running. The user is told to restart in Directory Services
                // Repair Mode, and null is returned with no cRestore built.
                if (sPlugin == "Active Directory")
                {
                    string MachineName = System.Environment.MachineName;

                    if (RBrestoreUI.hasActDir(MachineName))
                    {
                        MessageBox.Show("Active Directory is Online, please restart the System in Safe Mode: Directory Services Repair Mode to restore Active Directory");
                        return null;
                    }
                }
                #endregion [System DSO]

                #region [MS SQL Server]
                // For SQL Server plugin entries, the set's SQLInstance, SQLUser and SQLPass
                // columns are read and the two credentials decrypted when they are not null. None
                // of these values is stored in a local or passed to cRestore.
                if (sPlugin == "SQL Server")
                {
                    sCommand = "SELECT * FROM SetNames WHERE ID = " + lSetNameID;
                    oCmdb.CommandText = sCommand;
                    oCmdb.Parameters.Clear();
                    Manager.WriteLog("Query(7) - " + oCmdb.CommandText);

                    trRead = oCmdb.ExecuteReader();

                    if (trRead.HasRows)
                    {
                        if (trRead.Read())
                        {
                            if (trRead.GetValue(trRead.GetOrdinal("SQLInstance")) != DBNull.Value)
                            {
                                trRead.GetString(trRead.GetOrdinal("SQLInstance"));
                            }
                            if (trRead.GetValue(trRead.GetOrdinal("SQLUser")) != DBNull.Value)
                            {
                                RBrestoreUI.DecryptString(trRead.GetString(trRead.GetOrdinal("SQLUser")));
                            }
                            if (trRead.GetValue(trRead.GetOrdinal("SQLPass")) != DBNull.Value)
                            {
                                RBrestoreUI.DecryptString(trRead.GetString(trRead.GetOrdinal("SQLPass")));
                            }
                        }
                    }
                    trRead.Close();
                }
                #endregion [MS SQL Server]

                // sFileShort is passed in two argument positions, both as the short name and as
                // the later name argument. sPatchPath holds the last base patch path built, or
                // null if no Patch row was matched.
                tempRes = new cRestore(lCatalogID, sFileShort, sExtension, sSubFolder, lSetNameID, dDateStamp, sAttributes, sFileShort, iStoreMethod, sStoreName, iEncMeth, sPlugin, sFile, dOrigSize, dPrepSize, lPatch, sPSSName, bBaseFnd, sPatchPath);
                if (lPatch == 2)
                {

                    // Only Patch = 2 entries get the paired row's details. If no pair was found,
                    // these are the defaults set at the top: IDs 0, names null, sizes 0 and
                    // DateTime's default value.
                    tempRes.AddBaseInfo(lBID, sPFilename, sPPPath, sPSubFolder, lPID, dPDateStamp, sPAttributes, sPFilename, iPStoreMeth, sPStoreName, iPEncMeth, dPOrgi, dPPrep, bPatchBaseExists);

                }
                else if (lPatch == 1)
                {
                    // Patch = 1 entries get only the existence flag from their own Patch table
                    // lookup. Entries with any other Patch value keep whatever default cRestore
                    // assigns.
                    tempRes.bBaseExists = bPatchBaseExists;
                }


            }
            catch (Exception ex)
            {

                // Any failure, including a missing column or a null in a column read with
                // GetString, ends here. The user sees the exception message and processing
                // continues with an empty entry instead of an exception.
                MessageBox.Show("ERROR in retriving file information from the catalog, Error Information: " + ex.Message.ToString());
                tempRes = new cRestore();
            }

            return tempRes;

        }//End
    }
}
