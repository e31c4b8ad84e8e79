/*
 * Handles the restore dialog's search event. It makes sure the connection that matches
 * Manager.DBType is open, turns the chosen backup set name into an ID and loads the long-path
 * tables. It then runs a restore query through OLE DB (type 0) or the SQL client (type 1) and
 * turns each row into a cRestore record with a group label and a display name, which it passes to
 * RBrestoreUI.DelegateAddItem. State is shared through Manager fields: the comma list of row IDs,
 * the long-path table and the VMware and Hyper-V markers. Progress goes out through AddStatus, and
 * each branch ends with SearchFinishedDelegate so the control leaves its loading state.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.IO;
using System.Text;
using System.Resources;
using Restore.UIControls;
using System.Linq;

namespace RBRestoreControl
{
    /// <summary>
    /// Summary description for rbRestoreControl.
    /// All main code for component
    /// </summary>
    public partial class rbRestoreControl : System.Windows.Forms.Form
    {
        #region RestoreUIControl_SearchStarted
        /// <summary>
        /// Fires when the user begins a search in the RestoreUIControl.
        /// </summary>
        /// <param name="sender">object</param>
        /// <param name="e">SelectInfoEventArgs</param>
        private void RBrestoreUI_SearchStarted(object sender, SelectInfoEventArgs e)
        {
            // The locals declared below live for the whole handler and are reused across rows.
            // sFileName, sPlugIn and sBackupSetType are overwritten for each row, so a row never
            // depends on values left by an earlier one. longPathID is only read after the same row
            // has set bLPath to true.
            Manager.WriteLog("CALLING RBrestoreUI_SearchStarted()...");
            OleDbDataReader myReader;
            SqlDataReader myReader_SQL;
            Boolean bStandAlone = false;
            long lBackupSet = 0;
            string sPlugIn = "";
            string sBackupSetType = "";
            string sFileName = "";
            string sFilType = null;
            // i counts the rows processed, and the status line shows it. VMware and Hyper-V rows
            // that are filtered out as duplicates decrement it first, so the later increment
            // leaves those rows uncounted.
            long i = 0;
            DateTime myDate;
            bool bLPath = false;
            long longPathID = 0;
            Manager.WriteLog("Loading RBrestoreUI_SearchStarted() start...");
            // The status text is set before any database work, so it shows while the connection is
            // opened and the query runs.
            RBrestoreUI.AddStatus("Loading Please Wait ...");
            try
            { 
                // DBType 0 uses the OleDbConnection in oleDB and DBType 1 uses the SqlConnection
                // in sqlConn. In each case InitiateConnection is called when the connection object
                // is null or not open. A connection that is already open is reused as it is.
                if (Manager.DBType == 0)
                {
                    if (oleDB == null)
                        InitiateConnection();
                    if (oleDB.State != ConnectionState.Open)
                    { InitiateConnection(); }
                }
                else if (Manager.DBType == 1)
                {
                    if (sqlConn == null)
                        InitiateConnection();

                    if (sqlConn.State != ConnectionState.Open)
                    { InitiateConnection(); }
                }
            }
            catch (Exception ex)
            {
                // A failure to connect is only logged here and the handler carries on. Any later
                // failure in the query or the reads is caught by the catch of the chosen branch,
                // which still reports a count and signals that the search has finished.
                Manager.WriteLog("Error in RBrestoreUI_SearchStarted(1) - " + ex.Message.ToString());
            }

            // An empty backup set name means the search covers stand-alone files. lBackupSet then
            // stays 0, and later checks on lBackupSet == 0 hide VMware, Hyper-V and Full Image
            // Backup rows.
            if (e.BackupSet != "")
                lBackupSet = getBackupSetID(e.BackupSet);
            else
                bStandAlone = true;
            // strLPBSID is cleared before the loop rebuilds it from the IDs of the rows read.
            // Without this, IDs from an earlier search would stay at the front of the list.
            Manager.strLPBSID = "";
            Manager.strLPID = lBackupSet.ToString();
            // The long-path table for this backup set ID is loaded into dsLPaths256 before any row
            // is read, because the loop looks up file IDs in it. The same table is then published
            // through Manager.objds256. For a stand-alone search the ID passed is "0".
            GetLongPaths256(Manager.strLPID, "");
            Manager.objds256 = dsLPaths256;
            string strHVBSName = "";
            string strVMBSName = "";
            bool bHVBSName = true;
            string strvmBSNames = "";
            string strFlPath = "";
            bool bvmBSNames = true;
            try
            {
                // Collects the computed plug-in paths of VMware and Hyper-V rows during this one
                // search. VMware rows use it to spot a path already seen, and those repeated rows
                // are left out of the list.
                ArrayList vmFilePath = new ArrayList();
                // GetLongPaths runs before the query. The loop then resolves rows that carry a
                // LongPathID by looking them up in dsLongPaths.
                GetLongPaths();
                Manager.WriteLog("Manager.DBType - " + Manager.DBType.ToString());
                if (Manager.DBType == 0)
                {
                    try
                    {
                        // Passes the search criteria from the event arguments and the stand-alone
                        // flag to the OLE DB query, with "All" as the last argument. A null reader
                        // skips the loop and goes straight to the final status and finish calls.
                        myReader = this.RestoreQuery(lBackupSet, e.Latest, e.SearchString, e.DateFrom, e.DateTo, bStandAlone, e.AllDate, e.SearchDate, "All");
                        if (myReader != null)
                        {
                            while (myReader.Read())
                            {
                                long lFileID = myReader.GetInt32(myReader.GetOrdinal("ID"));
                                string sFullPath = "";
                                sFilType = "";
                                // Builds a comma-separated list of every row ID in read order. For
                                // example, rows with IDs 12, 15 and 20 leave strLPBSID as
                                // "12,15,20".
                                if (Manager.strLPBSID == "")
                                {
                                    Manager.strLPBSID = lFileID.ToString();
                                }
                                else
                                {
                                    Manager.strLPBSID = Manager.strLPBSID + "," + lFileID.ToString();
                                }
                                // A null LongPathID marks a row whose name comes from its own
                                // columns and the 256 table. A value marks a row whose name is
                                // stored in dsLongPaths under that ID.
                                if (myReader.GetValue(myReader.GetOrdinal("LongPathID")) == DBNull.Value)
                                    bLPath = false;
                                else
                                {
                                    bLPath = true;
                                    longPathID = (long)myReader.GetInt32(myReader.GetOrdinal("LongPathID"));
                                }
                                // For rows without a LongPathID, the display name starts as
                                // OrigName. Every row of dsLPaths256 whose column at index 8
                                // equals the file ID sets sFullPath to column 1 (with a trailing
                                // backslash added) followed by column 2. The loop does not stop at
                                // the first match, so the last matching row wins.
                                if (!bLPath)
                                {
                                    sFilType = myReader.GetString(myReader.GetOrdinal("OrigName"));
                                    if ((dsLPaths256 != null) && (dsLPaths256.Rows.Count > 0))
                                    {
                                        for (int t = 0; t < dsLPaths256.Rows.Count; t++)
                                        {
                                            if (lFileID == Convert.ToInt32(dsLPaths256.Rows[t].ItemArray[8]))
                                            {
                                                sFilType = myReader.GetString(myReader.GetOrdinal("OrigName"));
                                                sFullPath = Manager.AppendBS(dsLPaths256.Rows[t].ItemArray[1].ToString()) + dsLPaths256.Rows[t].ItemArray[2].ToString();
                                            }
                                        }
                                        // OrigName was already read before the loop, so this
                                        // refill only changes anything when OrigName itself was an
                                        // empty string.
                                        if (sFilType == "")
                                            sFilType = myReader.GetString(myReader.GetOrdinal("OrigName"));
                                    }
                                    else
                                        sFilType = myReader.GetString(myReader.GetOrdinal("OrigName"));
                                }
                                else
                                {
                                    // Searches dsLongPaths for the row whose column 0 equals
                                    // longPathID and takes its column 1 as the name. If no row
                                    // matches, sFilType stays empty and the check below falls back
                                    // to OrigName.
                                    if ((dsLongPaths != null) && (dsLongPaths.Rows.Count > 0))
                                    {
                                        for (int t = 0; t < dsLongPaths.Rows.Count; t++)
                                        {
                                            if (longPathID == Convert.ToInt32(dsLongPaths.Rows[t].ItemArray[0]))
                                                sFilType = dsLongPaths.Rows[t].ItemArray[1].ToString();
                                        }
                                    }
                                    else
                                        sFilType = myReader.GetString(myReader.GetOrdinal("OrigName"));
                                }

                                // Whatever path was taken above, an empty name is replaced by
                                // OrigName, so later code gets a name whenever OrigName has one.
                                if (sFilType == string.Empty)
                                    sFilType = myReader.GetString(myReader.GetOrdinal("OrigName"));

                                string strFilName;
                                // A null File column falls back to the resolved name. strFilName
                                // later becomes the base path for the VMware and Hyper-V grouping.
                                if (myReader.GetValue(myReader.GetOrdinal("File")) == DBNull.Value)
                                    strFilName = sFilType;
                                else
                                    strFilName = myReader.GetString(myReader.GetOrdinal("File"));

                                string sExtension = myReader.GetString(myReader.GetOrdinal("Extension"));
                                long lSetNoID = myReader.GetInt32(myReader.GetOrdinal("SetNameID"));
                                DateTime dStamp = myReader.GetDateTime(myReader.GetOrdinal("DateStamp"));
                                // Attributes are stored encrypted and are decrypted through
                                // RBrestoreUI before being placed on the restore record. GetString
                                // here expects a value that is not null.
                                string sAttribute = RBrestoreUI.DecryptString(myReader.GetString(myReader.GetOrdinal("Attributes")));
                                int iStoreMethod;
                                if (myReader.GetValue(myReader.GetOrdinal("StoreMethod")) == DBNull.Value)
                                    iStoreMethod = 0;
                                else
                                    iStoreMethod = myReader.GetInt32(myReader.GetOrdinal("StoreMethod"));
                                string sStorePath;
                                // With StoreMethod 0 (also the value used when the column is
                                // null), the stored path is built from Filename plus the
                                // extension. For example, Filename "data01" and Extension "bak"
                                // give "data01.bak". Any other method uses the StoreName column as
                                // it is.
                                if (iStoreMethod == 0)
                                    sStorePath = myReader.GetString(myReader.GetOrdinal("Filename")) + "." + sExtension;
                                else
                                    sStorePath = myReader.GetString(myReader.GetOrdinal("StoreName"));
                                int iEncryptMethod;
                                // A null EncryptMethod becomes 0, in the same way as a null
                                // StoreMethod above.
                                if (myReader.GetValue(myReader.GetOrdinal("EncryptMethod")) == DBNull.Value)
                                    iEncryptMethod = 0;
                                else
                                    iEncryptMethod = myReader.GetInt32(myReader.GetOrdinal("EncryptMethod"));

                                string sSubFolder;
                                if (myReader.GetValue(myReader.GetOrdinal("SubFolder")) == DBNull.Value)
                                    sSubFolder = "";
                                else
                                    sSubFolder = myReader.GetString(myReader.GetOrdinal("SubFolder"));

                                double dblOrigSize;
                                if ((myReader["OrigSize"] == null) || ((myReader["OrigSize"] == (object)DBNull.Value)))
                                    dblOrigSize = 0.0;
                                else
                                    dblOrigSize = Convert.ToDouble(myReader["OrigSize"]);

                                double dblPrepSize;
                                if ((myReader["PrepSize"] == null) || ((myReader["PrepSize"] == (object)DBNull.Value)))
                                    dblPrepSize = 0.0;
                                else
                                    dblPrepSize = Convert.ToDouble(myReader["PrepSize"]);

                                long lPatch;
                                // A null Patch becomes 0, and Plugin, DependentFolder and
                                // FullPFolder below become empty strings when null.
                                if (myReader.GetValue(myReader.GetOrdinal("Patch")) == DBNull.Value)
                                    lPatch = 0;
                                else
                                    lPatch = (long)myReader.GetInt32(myReader.GetOrdinal("Patch"));

                                string sFilePlugIn;
                                if (myReader.GetValue(myReader.GetOrdinal("Plugin")) == DBNull.Value)
                                    sFilePlugIn = "";
                                else
                                    sFilePlugIn = myReader.GetString(myReader.GetOrdinal("Plugin"));

                                string sFType;
                                if (myReader.GetValue(myReader.GetOrdinal("DependentFolder")) == DBNull.Value)
                                    sFType = "";
                                else
                                    sFType = myReader.GetString(myReader.GetOrdinal("DependentFolder"));

                                string strPatchPath;
                                if (myReader.GetValue(myReader.GetOrdinal("FullPFolder")) == DBNull.Value)
                                    strPatchPath = "";
                                else
                                    strPatchPath = myReader.GetString(myReader.GetOrdinal("FullPFolder"));

                                string strPatchName;
                                // When PatchName is present, it is joined to the folder returned
                                // by getPatchRefPath, with a backslash added between them. The
                                // file system is then checked for that file, and the result is
                                // stored as bPatchExists. A null PatchName leaves strPatchName
                                // null and the flag false.
                                if (myReader.GetValue(myReader.GetOrdinal("PatchName")) == DBNull.Value)
                                    strPatchName = null;
                                else
                                {
                                    string sPatchFile = myReader.GetString(myReader.GetOrdinal("PatchName"));
                                    strPatchName = RBrestoreUI.AppendBS(getPatchRefPath()) + sPatchFile;
                                }

                                bool blnPatchExists = false;
                                if (strPatchName != null)
                                {
                                    if (File.Exists(strPatchName))
                                        blnPatchExists = true;
                                }

                                // VMware rows are grouped by machine. strvmBSNames holds the File
                                // value of the current machine, and sFilePlugIn is rewritten as
                                // that path with its file-name part replaced by the file-name part
                                // of the resolved name. Any row from another set clears
                                // strvmBSNames, so a group only spans VMware rows that come one
                                // after another.
                                if (myReader.GetString(myReader.GetOrdinal("SetName")) == "VMware")
                                {
                                    Manager.WriteLog("BSName - " + myReader.GetString(myReader.GetOrdinal("SetName")));
                                    // The first VMware row in a run starts a new group from its
                                    // own File value. For example, if FileNameOnly returns the
                                    // last segment, File "D:\VM\web\web.vmx" and name
                                    // "D:\VM\web\disk1.vmdk" give sFilePlugIn
                                    // "D:\VM\web\disk1.vmdk".
                                    if (strvmBSNames == "")
                                    {
                                        strvmBSNames = strFilName;
                                        sFilePlugIn = strvmBSNames.Replace(RBrestoreUI.FileNameOnly(strvmBSNames), RBrestoreUI.FileNameOnly(sFilType));
                                    }
                                    else
                                    {
                                        // Here sFilePlugIn still holds this row's Plugin column.
                                        // If it equals the tracked machine path, the row stays in
                                        // the current group. If not, the tracked path switches to
                                        // this row's File value before the plug-in path is
                                        // rebuilt.
                                        if (sFilePlugIn == strvmBSNames)
                                        {
                                            sFilePlugIn = strvmBSNames.Replace(RBrestoreUI.FileNameOnly(strvmBSNames), RBrestoreUI.FileNameOnly(sFilType));
                                        }
                                        else
                                        {
                                            strvmBSNames = strFilName;
                                            sFilePlugIn = strvmBSNames.Replace(RBrestoreUI.FileNameOnly(strvmBSNames), RBrestoreUI.FileNameOnly(sFilType));
                                        }
                                    }
                                    // The group label is "VMware - " plus the file-name part of
                                    // the tracked path with ".vmx" removed. If FileNameOnly
                                    // returns "web.vmx", the label is "VMware - web".
                                    strVMBSName = "VMware - " + RBrestoreUI.FileNameOnly(strvmBSNames).Replace(".vmx", "");
                                    if (strPatchName != null)
                                        strPatchName = strPatchName.Replace("BitBackup", "VMBackup");
                                    // Whatever value the Replace above produced, VMware rows end
                                    // with PatchName set to the literal "VMBackup".
                                    strPatchName = "VMBackup";

                                    //duplicate check start
                                    if (vmFilePath.Count > 0)
                                    {
                                        // A VMware row whose computed plug-in path is already in
                                        // vmFilePath gets bvmBSNames false, and it is not added to
                                        // the list further down. A new path is recorded and marks
                                        // the row to be shown.
                                        if (!vmFilePath.Contains(sFilePlugIn))
                                        {
                                            vmFilePath.Add(sFilePlugIn);
                                            bvmBSNames = true;
                                        }
                                        else
                                        {
                                            bvmBSNames = false;
                                        }
                                    }
                                    else
                                    {
                                        vmFilePath.Add(sFilePlugIn);
                                        bvmBSNames = true;
                                    }
                                    //duplicate check End

                                    Manager.strVMFilePath = sFilType;
                                    // Manager keeps the last VMware name and a flag that this
                                    // search returned VMware rows. The flag is only ever set to
                                    // true here, never reset.
                                    Manager.bSIsVMBackup = true;
                                }
                                else
                                {
                                    // A row from any other set ends the current VMware run, so the
                                    // next VMware row starts a new group.
                                    strVMBSName = "";
                                    strvmBSNames = "";
                                }
                                // Hyper-V rows use the same grouping scheme as VMware, with
                                // strFlPath as the tracked path of the current machine.
                                if (myReader.GetString(myReader.GetOrdinal("SetName")) == "Hyper-V")
                                {
                                    if (strFlPath == "")
                                    {
                                        strFlPath = strFilName;
                                        sFilePlugIn = strFlPath.Replace(RBrestoreUI.FileNameOnly(strFlPath), RBrestoreUI.FileNameOnly(sFilType));
                                    }
                                    else
                                    {
                                        if (sFilePlugIn == strFlPath)
                                        {
                                            sFilePlugIn = strFlPath.Replace(RBrestoreUI.FileNameOnly(strFlPath), RBrestoreUI.FileNameOnly(sFilType));
                                        }
                                        else
                                        {
                                            strFlPath = strFilName;
                                            sFilePlugIn = strFlPath.Replace(RBrestoreUI.FileNameOnly(strFlPath), RBrestoreUI.FileNameOnly(sFilType));
                                        }
                                    }
                                    // The Hyper-V label removes ".vhdx" from the file-name part of
                                    // the tracked path. For example, "host1.vhdx" gives "Hyper-V -
                                    // host1". PatchName then ends as the literal "Hyperv".
                                    strHVBSName = "Hyper-V - " + RBrestoreUI.FileNameOnly(strFlPath).Replace(".vhdx", "");
                                    if (strPatchName != null)
                                        strPatchName = strPatchName.Replace("BitBackup", "Hyperv");
                                    strPatchName = "Hyperv";
                                    //duplicate check start
                                    if (vmFilePath.Count > 0)
                                    {
                                        // New Hyper-V plug-in paths are recorded in vmFilePath.
                                        // bHVBSName ends true in every case, so each Hyper-V row
                                        // is shown when a backup set was chosen.
                                        if (!vmFilePath.Contains(sFilePlugIn))
                                        {
                                            vmFilePath.Add(sFilePlugIn);
                                            bHVBSName = true;
                                        }
                                        else
                                        {
                                            bHVBSName = true;
                                        }
                                    }
                                    else
                                    {
                                        vmFilePath.Add(sFilePlugIn);
                                        bHVBSName = true;
                                    }
                                    //duplicate check End

                                    Manager.strHVFilePath = sFilType;
                                    // Records the last Hyper-V name and sets the Hyper-V flag on
                                    // Manager. As with the VMware flag, nothing in this handler
                                    // resets it.
                                    Manager.bSIsHVBackup = true;
                                }
                                else
                                {
                                    // A non-Hyper-V row clears the Hyper-V label and the tracked
                                    // path, so the next Hyper-V row starts a new group.
                                    strHVBSName = "";
                                    strFlPath = "";
                                }

                                // Builds the restore record from the values gathered above. The
                                // long-path flag, patch folder, patch name, patch-exists flag and
                                // dependent folder are then set on it as properties.
                                cRestore sRestore = new cRestore(lFileID, sFilType, sExtension, sSubFolder, lSetNoID, dStamp, sAttribute, sFilType, iStoreMethod, sStorePath, iEncryptMethod, sFilePlugIn, strFilName, dblOrigSize, dblPrepSize, lPatch, "", false, "");
                                sRestore.bPathID = bLPath;
                                sRestore.FullPFolder = strPatchPath;
                                sRestore.PatchName = strPatchName;
                                sRestore.bPatchExists = blnPatchExists;
                                sRestore.DependentFolder = sFType;

                                //
                                // Strip out paths if we are using a Backup and not standalone files
                                //
                                sFileName = sRestore.FileName;
                                // The name, date and plug-in are read back from the record, and
                                // the grouping below works on these values.
                                myDate = sRestore.DateStamp;
                                sPlugIn = sRestore.PlugIn;

                                // A non-empty plug-in decides the group. "System State" and
                                // "Active Directory" replace the name with the plug-in. "SQL
                                // Server" keeps the name for now. Exchange and Full Image Backup
                                // take the File column as the name. Any other plug-in becomes both
                                // the group and the name.
                                if (sPlugIn != "")
                                {
                                    if ((sPlugIn == "System State") || (sPlugIn == "Active Directory"))
                                    {
                                        sBackupSetType = sPlugIn;
                                        sFileName = sPlugIn;
                                    }
                                    else if (sPlugIn == "SQL Server")
                                    {
                                        sBackupSetType = sPlugIn;
                                    }
                                    else if (sPlugIn == "Exchange Server")
                                    {
                                        sBackupSetType = "Exchange Server";
                                        sFileName = myReader.GetString(myReader.GetOrdinal("File"));
                                    }
                                    else if (sPlugIn.ToUpper() == "FULL IMAGE BACKUP")
                                    {
                                        sBackupSetType = "Full Image Backup";
                                        sFileName = myReader.GetString(myReader.GetOrdinal("File"));
                                    }
                                    else
                                    {
                                        // A plug-in longer than 15 characters is checked at
                                        // positions 1 to 15, which skips the first character. For
                                        // example, "#Exchange Server/Mailbox" matches, so it is
                                        // grouped under "Exchange Server" and named from the File
                                        // column.
                                        if (sPlugIn.Length > 15)
                                        {
                                            if (sPlugIn.Substring(1, 15) == "Exchange Server")
                                            {
                                                sBackupSetType = "Exchange Server";
                                                sFileName = myReader.GetString(myReader.GetOrdinal("File"));
                                            }
                                            else
                                            {
                                                sBackupSetType = sPlugIn;
                                                sFileName = sPlugIn;
                                            }
                                        }
                                        else
                                        {
                                            sBackupSetType = sPlugIn;
                                            sFileName = sPlugIn;
                                        }
                                    }
                                    // SQL Server entries are shown under a "SQL Server" folder.
                                    // The name is passed through FileNameOnly and then
                                    // OnlyFileName before Path.Combine joins it as "SQL
                                    // Server\<name>".
                                    if (sBackupSetType == "SQL Server")
                                    {
                                        sFileName = System.IO.Path.Combine(sBackupSetType, RBrestoreUI.OnlyFileName(RBrestoreUI.FileNameOnly(sFileName)));
                                    }
                                    else if ((sPlugIn == "System State") || (sPlugIn == "Active Directory"))
                                    {
                                        // System State and Active Directory entries get a
                                        // two-level name of the plug-in twice. For example,
                                        // "System State" becomes "System State\System State".
                                        sPlugIn = sBackupSetType;
                                        sFileName = sBackupSetType + @"\" + sPlugIn;
                                    }

                                }
                                else
                                {
                                    // Without a plug-in, the group is the first three characters
                                    // of the full path, or of the name when no full path was
                                    // found. For example, "C:\Docs\a.txt" gives "C:\". A name
                                    // shorter than three characters makes Substring throw, and the
                                    // branch catch below handles it.
                                    if (sFullPath == "")
                                    {
                                        sBackupSetType = sFileName.Substring(0, 3);
                                    }
                                    else
                                    {
                                        sBackupSetType = sFullPath.Substring(0, 3);
                                    }
                                }
                                // Exchange entries are added under their name only, without the
                                // date suffix that every other entry gets.
                                if (sBackupSetType == "Exchange Server")
                                {
                                    RBrestoreUI.DelegateAddItem(sBackupSetType, sFileName, sRestore);
                                }
                                else
                                {
                                    // Other entries show the full path when one was found,
                                    // otherwise the name, followed by " - " and the record's date.
                                    // For example, "C:\Docs\a.txt - " plus the date string.
                                    if (sFullPath == "")
                                    {
                                        sFileName = sFileName + " - " + myDate.ToString();
                                    }
                                    else
                                    {
                                        sFileName = sFullPath + " - " + myDate.ToString();
                                    }
                                    // VMware rows are only listed when a backup set was chosen. A
                                    // repeated VMware path decrements i, so with the increment
                                    // below it does not raise the count.
                                    if (myReader.GetString(myReader.GetOrdinal("SetName")) == "VMware")
                                    {
                                        if (lBackupSet == 0)
                                        {
                                        }
                                        else
                                        {
                                            if (bvmBSNames)
                                            {
                                                RBrestoreUI.DelegateAddItem(strVMBSName, sFileName, sRestore);
                                            }
                                            else
                                            {
                                                i--;
                                            }
                                        }
                                    }
                                    else if (myReader.GetString(myReader.GetOrdinal("SetName")) == "Hyper-V")
                                    {
                                        if (lBackupSet == 0)
                                        {
                                        }
                                        else
                                        {
                                            if (bHVBSName)
                                            {
                                                RBrestoreUI.DelegateAddItem(strHVBSName, sFileName, sRestore);
                                            }
                                            else
                                            {
                                                i--;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // In a stand-alone search, rows from a set named "Full
                                        // Image Backup" are not listed. Rows from all other sets
                                        // are added under their group. When a backup set was
                                        // chosen, every such row is added.
                                        if (lBackupSet == 0)
                                        {
                                            if (myReader.GetString(myReader.GetOrdinal("SetName")) == "Full Image Backup")
                                            {
                                            }
                                            else
                                                RBrestoreUI.DelegateAddItem(sBackupSetType, sFileName, sRestore);
                                        }
                                        else
                                            RBrestoreUI.DelegateAddItem(sBackupSetType, sFileName, sRestore);
                                    }
                                }
                                // Runs for every row read, including rows that were not listed.
                                // The status line shows the running total.
                                i++;
                                RBrestoreUI.AddStatus("Loading Please Wait ... (" + i + ")");
                            }

                            // The reader is closed before the connection, and only when it was
                            // returned as non-null.
                            myReader.Close();
                        }
                        RBrestoreUI.AddStatus("Select files to restore (" + i + " Files)");
                        // The connection is closed after the search, so the next search call opens
                        // it again through InitiateConnection.
                        oleDB.Close();
                        RBrestoreUI.SearchFinishedDelegate();
                    }
                    catch (Exception ex)
                    {
                        // Any exception in the query or the row loop stops processing at that row.
                        // The count reached so far is reported, the connection is closed and the
                        // finish signal is still sent.
                        Manager.WriteLog("Error in RBrestoreUI_SearchStarted() - " + ex.Message.ToString());
                        RBrestoreUI.AddStatus("Select files to restore (" + i + " Files)");
                        oleDB.Close();
                        RBrestoreUI.SearchFinishedDelegate();
                    }
                }
                else if (Manager.DBType == 1)
                {
                    try
                    {
                        // The SQL Server branch repeats the OLE DB logic. It reads columns through
                        // the indexer and treats both DBNull and empty text as missing, so most
                        // null columns get defaults instead of throwing.
                        myReader_SQL = this.RestoreQuery_SQL(lBackupSet, e.Latest, e.SearchString, e.DateFrom, e.DateTo, bStandAlone, e.AllDate, e.SearchDate, "All");
                        if (myReader_SQL != null)
                        {
                            while (myReader_SQL.Read())
                            {
                                long lFileID;
                                // A missing ID becomes 0. That 0 still enters strLPBSID and is
                                // compared against the 256 table.
                                if ((myReader_SQL["ID"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["ID"]) == ""))
                                    lFileID = 0;
                                else
                                    lFileID = Convert.ToInt32(myReader_SQL["ID"]);
                                string sFullPath = "";
                                sFilType = "";
                                if (Manager.strLPBSID == "")
                                {
                                    Manager.strLPBSID = lFileID.ToString();
                                }
                                else
                                {
                                    Manager.strLPBSID = Manager.strLPBSID + "," + lFileID.ToString();
                                }
                                // The long-path flag is set the same way as in the OLE DB branch.
                                // An empty LongPathID is treated the same as a null one.
                                if ((myReader_SQL["LongPathID"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["LongPathID"]) == ""))
                                    bLPath = false;
                                else
                                {
                                    bLPath = true;
                                    longPathID = Convert.ToInt32(myReader_SQL["LongPathID"]);
                                }
                                if (!bLPath)
                                {
                                    // Only matching rows of the 256 table set the name from
                                    // OrigName and build sFullPath from columns 1 and 2. Unlike
                                    // the OLE DB branch, the name is not filled in before this
                                    // loop, so the check after it supplies OrigName when nothing
                                    // matched.
                                    if ((dsLPaths256 != null) && (dsLPaths256.Rows.Count > 0))
                                    {
                                        for (int t = 0; t < dsLPaths256.Rows.Count; t++)
                                        {
                                            if (lFileID == Convert.ToInt32(dsLPaths256.Rows[t].ItemArray[8]))
                                            {
                                                if ((myReader_SQL["OrigName"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["OrigName"]) == ""))
                                                    sFilType = "";
                                                else
                                                    sFilType = Convert.ToString(myReader_SQL["OrigName"]);
                                                sFullPath = Manager.AppendBS(dsLPaths256.Rows[t].ItemArray[1].ToString()) + dsLPaths256.Rows[t].ItemArray[2].ToString();
                                            }
                                        }
                                        if (sFilType == "")
                                        {
                                            if ((myReader_SQL["OrigName"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["OrigName"]) == ""))
                                                sFilType = "";
                                            else
                                                sFilType = Convert.ToString(myReader_SQL["OrigName"]);
                                        }
                                    }
                                    else
                                    {
                                        if ((myReader_SQL["OrigName"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["OrigName"]) == ""))
                                            sFilType = "";
                                        else
                                            sFilType = Convert.ToString(myReader_SQL["OrigName"]);
                                    }
                                }
                                else
                                {
                                    // Looks up the long-path name in dsLongPaths by column 0. When
                                    // the table is empty or missing, OrigName is used, or an empty
                                    // string when that is blank.
                                    if ((dsLongPaths != null) && (dsLongPaths.Rows.Count > 0))
                                    {
                                        for (int t = 0; t < dsLongPaths.Rows.Count; t++)
                                        {
                                            if (longPathID == Convert.ToInt32(dsLongPaths.Rows[t].ItemArray[0]))
                                                sFilType = dsLongPaths.Rows[t].ItemArray[1].ToString();
                                        }
                                    }
                                    else
                                    {
                                        if ((myReader_SQL["OrigName"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["OrigName"]) == ""))
                                            sFilType = "";
                                        else
                                            sFilType = Convert.ToString(myReader_SQL["OrigName"]);
                                    }
                                }

                                // An empty name falls back to OrigName. If OrigName is blank too,
                                // the name stays empty.
                                if (sFilType == string.Empty)
                                {
                                    if ((myReader_SQL["OrigName"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["OrigName"]) == ""))
                                        sFilType = "";
                                    else
                                        sFilType = Convert.ToString(myReader_SQL["OrigName"]);
                                }

                string strFilName;
                                // A blank File column falls back to the resolved name, which
                                // becomes the base path for VMware and Hyper-V grouping.
                                if ((myReader_SQL["File"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["File"]) == ""))
                                    strFilName = sFilType;
                                else
                                    strFilName = Convert.ToString(myReader_SQL["File"]);
                                if ((myReader_SQL["File"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["File"]) == ""))
                                    strFilName = sFilType;
                                else
                                    strFilName = Convert.ToString(myReader_SQL["File"]);

                                string sExtension;
                                if ((myReader_SQL["Extension"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["Extension"]) == ""))
                                    sExtension = "";
                                else
                                    sExtension = Convert.ToString(myReader_SQL["Extension"]);

                                long lSetNoID;
                                if ((myReader_SQL["SetNameID"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["SetNameID"]) == ""))
                                    lSetNoID = 0;
                                else
                                    lSetNoID = Convert.ToInt32(myReader_SQL["SetNameID"]);
                                DateTime dStamp;
                                // A missing DateStamp becomes the current time, so such rows show
                                // the moment of the search as their date.
                                if ((myReader_SQL["DateStamp"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["DateStamp"]) == ""))
                                    dStamp = DateTime.Now;
                                else
                                    dStamp = Convert.ToDateTime(myReader_SQL["DateStamp"]);
                                string sAttribute;
                                // A blank Attributes value becomes an empty string and is not
                                // passed to DecryptString.
                                if ((myReader_SQL["Attributes"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["Attributes"]) == ""))
                                    sAttribute = "";
                                else
                                    sAttribute = RBrestoreUI.DecryptString(Convert.ToString(myReader_SQL["Attributes"]));
                                int iStoreMethod;
                                // StoreMethod and EncryptMethod are converted as 16-bit values and
                                // then widened to int. Missing values become 0.
                                if ((myReader_SQL["StoreMethod"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["StoreMethod"]) == ""))
                                    iStoreMethod = 0;
                                else
                                    iStoreMethod = Convert.ToInt16(myReader_SQL["StoreMethod"]);
                                string sStorePath;
                                // With StoreMethod 0 the stored path is Filename plus "." plus the
                                // extension. Otherwise StoreName is used. A blank source column
                                // gives an empty path here, rather than a lone ".ext".
                                if (iStoreMethod == 0)
                                {
                                    if ((myReader_SQL["Filename"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["Filename"]) == ""))
                                        sStorePath = "";
                                    else
                                        sStorePath = Convert.ToString(myReader_SQL["Filename"]) + "." + sExtension;
                                }
                                else
                                {
                                    if ((myReader_SQL["StoreName"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["StoreName"]) == ""))
                                        sStorePath = "";
                                    else
                                        sStorePath = Convert.ToString(myReader_SQL["StoreName"]);
                                }
                                int iEncryptMethod;
                                if ((myReader_SQL["EncryptMethod"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["EncryptMethod"]) == ""))
                                    iEncryptMethod = 0;
                                else
                                    iEncryptMethod = Convert.ToInt16(myReader_SQL["EncryptMethod"]);

                                string sSubFolder;
                                if ((myReader_SQL["SubFolder"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["SubFolder"]) == ""))
                                    sSubFolder = "";
                                else
                                    sSubFolder = Convert.ToString(myReader_SQL["SubFolder"]);
                                double dblOrigSize;
                                if ((myReader_SQL["OrigSize"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["OrigSize"]) == ""))
                                    dblOrigSize = 0.0;
                                else
                                    dblOrigSize = Convert.ToDouble(myReader_SQL["OrigSize"]);

                                double dblPrepSize;
                                if ((myReader_SQL["PrepSize"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["PrepSize"]) == ""))
                                    dblPrepSize = 0.0;
                                else
                                    dblPrepSize = Convert.ToDouble(myReader_SQL["PrepSize"]);

                                long lPatch;
                                if ((myReader_SQL["Patch"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["Patch"]) == ""))
                                    lPatch = 0;
                                else
                                    lPatch = Convert.ToInt32(myReader_SQL["Patch"]);

                                string sFilePlugIn;
                                if ((myReader_SQL["Plugin"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["Plugin"]) == ""))
                                    sFilePlugIn = "";
                                else
                                    sFilePlugIn = Convert.ToString(myReader_SQL["Plugin"]);

                                string sFType;
                                if ((myReader_SQL["DependentFolder"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["DependentFolder"]) == ""))
                                    sFType = "";
                                else
                                    sFType = Convert.ToString(myReader_SQL["DependentFolder"]);
                                // A DependentFolder of "Full" is stored as an empty string on the
                                // record. Only this SQL branch does this.
                                if (sFType == "Full")
                                    sFType = "";

                                string strPatchPath;
                                if ((myReader_SQL["FullPFolder"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["FullPFolder"]) == ""))
                                    strPatchPath = "";
                                else
                                    strPatchPath = Convert.ToString(myReader_SQL["FullPFolder"]);

                                string strPatchName;
                                // As in the OLE DB branch, a present PatchName is joined to the
                                // patch folder and checked on disk.
                                if ((myReader_SQL["PatchName"].Equals(DBNull.Value)) || (Convert.ToString(myReader_SQL["PatchName"]) == ""))
                                    strPatchName = null;
                                else
                                {
                                    string sPatchFile = Convert.ToString(myReader_SQL["PatchName"]);
                                    strPatchName = RBrestoreUI.AppendBS(getPatchRefPath()) + sPatchFile;
                                }

                                bool blnPatchExists = false;
                                if (strPatchName != null)
                                {
                                    if (File.Exists(strPatchName))
                                        blnPatchExists = true;
                                }

                                // SetName is checked against DBNull before it is compared. A null
                                // set name then falls through to the reset branches below.
                                if ((!myReader_SQL["SetName"].Equals(DBNull.Value)) && (Convert.ToString(myReader_SQL["SetName"]) == "VMware"))
                                {
                                    Manager.WriteLog("BSName - " + Convert.ToString(myReader_SQL["SetName"]));
                                    // Same VMware grouping as above: start or switch the tracked
                                    // machine path, then rebuild the plug-in path from it and the
                                    // file-name part of the resolved name.
                                    if (strvmBSNames == "")
                                    {
                                        strvmBSNames = strFilName;
                                        sFilePlugIn = strvmBSNames.Replace(RBrestoreUI.FileNameOnly(strvmBSNames), RBrestoreUI.FileNameOnly(sFilType));
                                    }
                                    else
                                    {
                                        if (sFilePlugIn == strvmBSNames)
                                        {
                                            sFilePlugIn = strvmBSNames.Replace(RBrestoreUI.FileNameOnly(strvmBSNames), RBrestoreUI.FileNameOnly(sFilType));
                                        }
                                        else
                                        {
                                            strvmBSNames = strFilName;
                                            sFilePlugIn = strvmBSNames.Replace(RBrestoreUI.FileNameOnly(strvmBSNames), RBrestoreUI.FileNameOnly(sFilType));
                                        }
                                    }
                                    // The label drops ".vmx", and PatchName ends as "VMBackup"
                                    // whatever the Replace produced.
                                    strVMBSName = "VMware - " + RBrestoreUI.FileNameOnly(strvmBSNames).Replace(".vmx", "");
                                    if (strPatchName != null)
                                        strPatchName = strPatchName.Replace("BitBackup", "VMBackup");
                                    strPatchName = "VMBackup";

                                    //duplicate check start
                                    if (vmFilePath.Count > 0)
                                    {
                                        // A repeated VMware plug-in path clears bvmBSNames, and
                                        // the row is then left out of the list below.
                                        if (!vmFilePath.Contains(sFilePlugIn))
                                        {
                                            vmFilePath.Add(sFilePlugIn);
                                            bvmBSNames = true;
                                        }
                                        else
                                        {
                                            bvmBSNames = false;
                                        }
                                    }
                                    else
                                    {
                                        vmFilePath.Add(sFilePlugIn);
                                        bvmBSNames = true;
                                    }
                                    //duplicate check End

                                    Manager.strVMFilePath = sFilType;
                                    Manager.bSIsVMBackup = true;
                                }
                                else
                                {
                                    strVMBSName = "";
                                    strvmBSNames = "";
                                }
                                // Hyper-V rows use the same grouping. Here new plug-in paths are
                                // recorded without the count check used above, and bHVBSName is
                                // set true for every row.
                                if ((!myReader_SQL["SetName"].Equals(DBNull.Value)) && (Convert.ToString(myReader_SQL["SetName"]) == "Hyper-V"))
                                {
                                    if (strFlPath == "")
                                    {
                                        strFlPath = strFilName;
                                        sFilePlugIn = strFlPath.Replace(RBrestoreUI.FileNameOnly(strFlPath), RBrestoreUI.FileNameOnly(sFilType));
                                    }
                                    else
                                    {
                                        if (sFilePlugIn == strFlPath)
                                        {
                                            sFilePlugIn = strFlPath.Replace(RBrestoreUI.FileNameOnly(strFlPath), RBrestoreUI.FileNameOnly(sFilType));
                                        }
                                        else
                                        {
                                            strFlPath = strFilName;
                                            sFilePlugIn = strFlPath.Replace(RBrestoreUI.FileNameOnly(strFlPath), RBrestoreUI.FileNameOnly(sFilType));
                                        }
                                    }
                                    strHVBSName = "Hyper-V - " + RBrestoreUI.FileNameOnly(strFlPath).Replace(".vhdx", "");
                                    if (strPatchName != null)
                                        strPatchName = strPatchName.Replace("BitBackup", "Hyperv");
                                    strPatchName = "Hyperv";
                                    //duplicate check start
                                    if (!vmFilePath.Contains(sFilePlugIn))
                                        vmFilePath.Add(sFilePlugIn);
                                    bHVBSName = true;
                                    //duplicate check End

                                    Manager.strHVFilePath = sFilType;
                                    Manager.bSIsHVBackup = true;
                                }
                                else
                                {
                                    strHVBSName = "";
                                    strFlPath = "";
                                }

                                // Builds the record with the same arguments and properties as the
                                // OLE DB branch.
                                cRestore sRestore = new cRestore(lFileID, sFilType, sExtension, sSubFolder, lSetNoID, dStamp, sAttribute, sFilType, iStoreMethod, sStorePath, iEncryptMethod, sFilePlugIn, strFilName, dblOrigSize, dblPrepSize, lPatch, "", false, "");
                                sRestore.bPathID = bLPath;
                                sRestore.FullPFolder = strPatchPath;
                                sRestore.PatchName = strPatchName;
                                sRestore.bPatchExists = blnPatchExists;
                                sRestore.DependentFolder = sFType;

                                //
                                // Strip out paths if we are using a Backup and not standalone files
                                //
                                sFileName = sRestore.FileName;
                                myDate = sRestore.DateStamp;
                                sPlugIn = sRestore.PlugIn;

                                // Plug-in classification is the same as in the OLE DB branch.
                                if (sPlugIn != "")
                                {
                                    if ((sPlugIn == "System State") || (sPlugIn == "Active Directory"))
                                    {
                                        sBackupSetType = sPlugIn;
                                        sFileName = sPlugIn;
                                    }
                                    else if (sPlugIn == "SQL Server")
                                    {
                                        sBackupSetType = sPlugIn;
                                    }
                                    else if (sPlugIn == "Exchange Server")
                                    {
                                        sBackupSetType = "Exchange Server";
                                        // Exchange and Full Image Backup names come from GetString
                                        // on the File column, which expects a non-null string
                                        // value.
                                        sFileName = myReader_SQL.GetString(myReader_SQL.GetOrdinal("File"));
                                    }
                                    else if (sPlugIn.ToUpper() == "FULL IMAGE BACKUP")
                                    {
                                        sBackupSetType = "Full Image Backup";
                                        sFileName = myReader_SQL.GetString(myReader_SQL.GetOrdinal("File"));
                                    }
                                    else
                                    {
                                        // Same rule as above: characters 1 to 15 of a longer
                                        // plug-in name are compared with "Exchange Server".
                                        if (sPlugIn.Length > 15)
                                        {
                                            if (sPlugIn.Substring(1, 15) == "Exchange Server")
                                            {
                                                sBackupSetType = "Exchange Server";
                                                sFileName = myReader_SQL.GetString(myReader_SQL.GetOrdinal("File"));
                                            }
                                            else
                                            {
                                                sBackupSetType = sPlugIn;
                                                sFileName = sPlugIn;
                                            }
                                        }
                                        else
                                        {
                                            sBackupSetType = sPlugIn;
                                            sFileName = sPlugIn;
                                        }
                                    }
                                    if (sBackupSetType == "SQL Server")
                                    {
                                        sFileName = System.IO.Path.Combine(sBackupSetType, RBrestoreUI.OnlyFileName(RBrestoreUI.FileNameOnly(sFileName)));
                                    }
                                    else if ((sPlugIn == "System State") || (sPlugIn == "Active Directory"))
                                    {
                                        sPlugIn = sBackupSetType;
                                        sFileName = sBackupSetType + @"\" + sPlugIn;
                                    }

                                }
                                else
                                {
                                    // The group for rows without a plug-in is the first three
                                    // characters of the full path or of the name. A name shorter
                                    // than three characters throws, and the catch below handles
                                    // it.
                                    if (sFullPath == "")
                                    {
                                        sBackupSetType = sFileName.Substring(0, 3);
                                    }
                                    else
                                    {
                                        sBackupSetType = sFullPath.Substring(0, 3);
                                    }
                                }
                                // Exchange entries are added without a date suffix. Every other
                                // entry gets " - " and the date appended.
                                if (sBackupSetType == "Exchange Server")
                                {
                                    RBrestoreUI.DelegateAddItem(sBackupSetType, sFileName, sRestore);
                                }
                                else
                                {
                                    if (sFullPath == "")
                                    {
                                        sFileName = sFileName + " - " + myDate.ToString();
                                    }
                                    else
                                    {
                                        sFileName = sFullPath + " - " + myDate.ToString();
                                    }
                                    // SetName is read with GetString here, which expects a
                                    // non-null value. As in the OLE DB branch, VMware and Hyper-V
                                    // rows are only listed when a backup set was chosen.
                                    if (myReader_SQL.GetString(myReader_SQL.GetOrdinal("SetName")) == "VMware")
                                    {
                                        if (lBackupSet == 0)
                                        {
                                        }
                                        else
                                        {
                                            if (bvmBSNames)
                                            {
                                                RBrestoreUI.DelegateAddItem(strVMBSName, sFileName, sRestore);
                                            }
                                            else
                                            {
                                                i--;
                                            }
                                        }
                                    }
                                    else if (myReader_SQL.GetString(myReader_SQL.GetOrdinal("SetName")) == "Hyper-V")
                                    {
                                        if (lBackupSet == 0)
                                        {
                                        }
                                        else
                                        {
                                            if (bHVBSName)
                                            {
                                                RBrestoreUI.DelegateAddItem(strHVBSName, sFileName, sRestore);
                                            }
                                            else
                                            {
                                                i--;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // In a stand-alone search, rows from the "Full Image
                                        // Backup" set are skipped. With a backup set chosen, every
                                        // remaining row is added under its group.
                                        if (lBackupSet == 0)
                                        {
                                            if (myReader_SQL.GetString(myReader_SQL.GetOrdinal("SetName")) == "Full Image Backup")
                                            {
                                            }
                                            else
                                                RBrestoreUI.DelegateAddItem(sBackupSetType, sFileName, sRestore);
                                        }
                                        else
                                            RBrestoreUI.DelegateAddItem(sBackupSetType, sFileName, sRestore);
                                    }
                                }
                                // Counts each row read, repeated VMware rows excluded.
                                i++;
                                RBrestoreUI.AddStatus("Loading Please Wait ... (" + i + ")");
                            }
                            // In this branch the final count is posted before the reader is
                            // closed, and only when a reader was returned.
                            RBrestoreUI.AddStatus("Select files to restore (" + i + " Files)");
                            myReader_SQL.Close();
                        }
                        // Closing the connection here means the next search reopens it through
                        // InitiateConnection.
                        sqlConn.Close();
                        RBrestoreUI.SearchFinishedDelegate();
                    }

                    catch (Exception ex)
                    {
                        // An exception stops the SQL loop at the current row. The partial count is
                        // posted, the connection is closed and the finish signal is still raised
                        // for the UI.
                        Manager.WriteLog("Error in RBrestoreUI_SearchStarted() - " + ex.Message.ToString());
                        RBrestoreUI.AddStatus("Select files to restore (" + i + " Files)");
                        sqlConn.Close();
                        RBrestoreUI.SearchFinishedDelegate();
                    }
                }
            }
            catch (Exception ex) { Manager.WriteLog("Error in RBrestoreUI_SearchStarted() " + ex.Message.ToString(), 3); }
        }
        #endregion
    }
}
