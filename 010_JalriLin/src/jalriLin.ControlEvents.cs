/*
 * Lists backup catalog rows in the restore control and keeps the catalog's marks in step with what
 * the user picks and restores. The search handler runs a catalog query through OLE DB when
 * Manager.DBType is 0, or through SqlClient when it is 1. It turns each row into a cRestore and
 * hands it to RBrestoreUI.DelegateAddItem under a group key, updating a running count in the
 * status line. The check and restore-finished handlers set or clear the [Delete] mark on catalog
 * rows. The restore-started handler reads the transfer settings from Preferences and passes them
 * to the control. Connection state is shared through the form's oleDB and sqlConn fields.
 */
namespace JalriLin
{
    using System;
    using System.Collections;
    using System.Data;
    using System.Data.OleDb;
    using System.Data.SqlClient;
    using System.Drawing;
    using System.IO;
    using System.Windows.Forms;
    using Restore.UIControls;
    using Microsoft.Win32;

    public partial class jalriLin : Form
    {
        /// <summary>
        /// Fills the restore control from a catalog query built from the event's criteria. The OLE
        /// DB and SqlClient branches parse rows the same way. Each ends with
        /// SearchFinishedDelegate, whether the loop completes or throws, so the control is always
        /// told the search is over. If Manager.DBType is neither 0 nor 1, only the loading status
        /// is shown and SearchFinishedDelegate is never called.
        /// </summary>
        private void RBrestoreUI_SearchStarted(object sender, SelectInfoEventArgs e)
        {
            Manager.WriteLog("CALLING RBrestoreUI_SearchStarted()...");
            long fileID;
            string filePath;
            bool hasLongPath;
            // searchAllSets and backupSetID are passed to the query together: an empty BackupSet
            // name means all sets, with the ID left at 0.
            bool searchAllSets = false;
            long backupSetID = 0L;
            long longPathID = 0L;
            string filePlugin = "";
            string plugIn = "";
            // Counts the rows shown so far, for the status line. Rows skipped as repeated
            // virtual-machine plugins are taken back out of the count.
            long fileCount = 0L;
            DateTime dtDateStamp = new DateTime();
            cRestore restoreItem;
            // origName and the patch variables are declared outside the row loop, so they keep
            // their values across rows unless a row assigns them again.
            string origName = null;
            string fileName;
            long setNameID;
            DateTime stamp;
            string attributes;
            int storeMethod;
            string storeName;
            int encryptMethod;
            string subFolder;
            double origSize;
            double prepSize;
            string displayName;
            long patchSet;
            string patchName = null;
            string fullP = null;

            string patchFile = null;
            bool patchExists = false;
            string dependentFolder = null;
            string path;
            RegistryKey registryKey = Registry.LocalMachine;
            registryKey.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");
            // Resolves the language file only when a culture other than the default "English US"
            // is set. bLoadCustom becomes true only if that file exists on disk. When gCulture is
            // null or "English US", bLoadCustom is not touched here and keeps whatever value it
            // already had.
            if(gCulture != null && gCulture != "English US")
            {
                this.langfile = GetLangFilePath(this.gCulture);
                if(langfile != null && File.Exists(langfile))
                {
                    this.bLoadCustom = true;
                }
                else
                {
                    this.bLoadCustom = false;
                }
            }

            // Reads the loading text from the "restore" section of the language file, key
            // "MsgLoading". The literal passed in is the default, and it is also the text used
            // when no custom language file is loaded.
            if(this.bLoadCustom)
            {
                this.sMsg1 = GetIniFileString(langfile, "restore", "MsgLoading", "Loading Please Wait ...");
            }
            else
            {
                this.sMsg1 = "Loading Please Wait ...";
            }

            {
                // Shows the loading message before any query runs and gives the control its
                // temporary path before items are added. The second argument is an empty string.
                this.RBrestoreUI.AddStatus(this.sMsg1);
                this.RBrestoreUI.setTempPathParams(this.getRefPath(), "");
                // An empty set name from the search form means search every set; otherwise the
                // name is turned into its ID for the query.
                if(e.BackupSet != "")
                {
                    backupSetID = this.getBackupSetID(e.BackupSet);
                }
                else
                {
                    searchAllSets = true;
                }
                // Runs before either row loop, because both loops look up long names in
                // dsLongPaths.
                this.GetLongPaths();
                // State carried from row to row. The group and file variables hold the current
                // virtual-machine grouping for each of the two VM set kinds. pluginList records
                // every VM plugin path already listed, for both kinds together. The add flags
                // decide whether the current VM row is shown.
                string vmwareGroup = "";
                string hyperVGroup = "";
                bool addVMware = true;
                ArrayList pluginList = new ArrayList();
                string vmwareFile = "";
                string hyperVFile = "";
                bool addHyperV = true;
                
                Manager.WriteLog("Manager.DBType - " + Manager.DBType.ToString());
                // 0 selects the OLE DB path with the shared oleDB connection; 1 selects SqlClient
                // with the shared sqlConn connection.
                if (Manager.DBType == 0)
                {
                    try
                    {
                        // All search criteria from the event go to RestoreQuery. A null reader
                        // skips the loop, but the final "Select files" status with a count of 0 is
                        // still shown.
                        OleDbDataReader reader = RestoreQuery(backupSetID, e.Latest, e.SearchString, e.DateFrom, e.DateTo, searchAllSets, e.AllDate, e.SearchDate, e.BackupLocation);
                        if(reader != null)
                        {
                            while(reader.Read())
                            {
                                fileID = reader.GetInt32(reader.GetOrdinal("ID"));
                                // A null LongPathID means the name fits in the OrigName column.
                                // Otherwise the full name is held in dsLongPaths, keyed by that
                                // ID.
                                if(reader.GetValue(reader.GetOrdinal("LongPathID")) == DBNull.Value)
                                {
                                    hasLongPath = false;
                                }
                                else
                                {
                                    hasLongPath = true;
                                    longPathID = reader.GetInt32(reader.GetOrdinal("LongPathID"));
                                }
                                if(!hasLongPath)
                                {
                                    origName = reader.GetString(reader.GetOrdinal("OrigName"));
                                }
                                else if((dsLongPaths != null) && (dsLongPaths.Rows.Count > 0))
                                {
                                    // Each row is scanned in full; matching continues after a hit.
                                    for(int i = 0; i < dsLongPaths.Rows.Count; i++)
                                    {
                                        if(longPathID == Convert.ToInt32(dsLongPaths.Rows[i].ItemArray[0]))
                                        {
                                            origName = dsLongPaths.Rows[i].ItemArray[1].ToString();
                                        }
                                    }
                                }
                                else
                                {
                                    origName = reader.GetString(reader.GetOrdinal("OrigName"));
                                }
                                // If the long-path lookup produced an empty name, the row's own
                                // OrigName column is used instead.
                                if(origName == string.Empty)
                                {
                                    origName = reader.GetString(reader.GetOrdinal("OrigName"));
                                }
                                // A null File column falls back to the original name, so filePath
                                // is never null at this point.
                                if(reader.GetValue(reader.GetOrdinal("File")) == DBNull.Value)
                                {
                                    filePath = origName;
                                }
                                else
                                {
                                    filePath = reader.GetString(reader.GetOrdinal("File"));
                                }
                                // Despite its name, fileName holds the Extension column. It is
                                // used to build storeName and is passed to cRestore.
                                fileName = reader.GetString(reader.GetOrdinal("Extension"));
                                setNameID = reader.GetInt32(reader.GetOrdinal("SetNameID"));
                                stamp = reader.GetDateTime(reader.GetOrdinal("DateStamp"));
                                // The Attributes column is stored in encrypted form and decrypted
                                // with the control's DecryptString before it goes into the item.
                                attributes = this.RBrestoreUI.DecryptString(reader.GetString(reader.GetOrdinal("Attributes")));
                                // Nullable numeric columns fall back to 0 here, and nullable text
                                // columns below fall back to "". Each row then builds a complete
                                // cRestore without nulls except PatchName.
                                if(reader.GetValue(reader.GetOrdinal("StoreMethod")) == DBNull.Value)
                                {
                                    storeMethod = 0;
                                }
                                else
                                {
                                    storeMethod = reader.GetInt32(reader.GetOrdinal("StoreMethod"));
                                }
                                // With StoreMethod 0, the stored name is built from the Filename
                                // column plus "." plus the extension. For example, Filename "f001"
                                // with Extension "dat" gives "f001.dat". Any other method takes
                                // StoreName as stored.
                                if(storeMethod == 0)
                                {
                                    storeName = reader.GetString(reader.GetOrdinal("Filename")) + "." + fileName;
                                }
                                else
                                {
                                    storeName = reader.GetString(reader.GetOrdinal("StoreName"));
                                }
                                if(reader.GetValue(reader.GetOrdinal("EncryptMethod")) == DBNull.Value)
                                {
                                    encryptMethod = 0;
                                }
                                else
                                {
                                    encryptMethod = reader.GetInt32(reader.GetOrdinal("EncryptMethod"));
                                }
                                if(reader.GetValue(reader.GetOrdinal("SubFolder")) == DBNull.Value)
                                {
                                    subFolder = "";
                                }
                                else
                                {
                                    subFolder = reader.GetString(reader.GetOrdinal("SubFolder"));
                                }
                                if(reader.GetValue(reader.GetOrdinal("OrigSize")) == DBNull.Value)
                                {
                                    origSize = 0.0;
                                }
                                else
                                {
                                    origSize = reader.GetDouble(reader.GetOrdinal("OrigSize"));
                                }
                                if(reader.GetValue(reader.GetOrdinal("PrepSize")) == DBNull.Value)
                                {
                                    prepSize = 0.0;
                                }
                                else
                                {
                                    prepSize = reader.GetDouble(reader.GetOrdinal("PrepSize"));
                                }
                                // Patch is read as a 32-bit value and widened into the long
                                // patchSet; null means 0.
                                if(reader.GetValue(reader.GetOrdinal("Patch")) == DBNull.Value)
                                {
                                    patchSet = 0L;
                                }
                                else
                                {
                                    patchSet = reader.GetInt32(reader.GetOrdinal("Patch"));
                                }
                                if(reader.GetValue(reader.GetOrdinal("Plugin")) == DBNull.Value)
                                {
                                    filePlugin = "";
                                }
                                else
                                {
                                    filePlugin = reader.GetString(reader.GetOrdinal("Plugin"));
                                }
                                if(reader.GetValue(reader.GetOrdinal("DependentFolder")) == DBNull.Value)
                                {
                                    dependentFolder = "";
                                }
                                else
                                {
                                    dependentFolder = reader.GetString(reader.GetOrdinal("DependentFolder"));
                                }
                                // "Full" in DependentFolder is treated the same as a missing
                                // value: both leave dependentFolder empty.
                                if(dependentFolder == "Full")
                                {
                                    dependentFolder = "";
                                }
                                if(reader.GetValue(reader.GetOrdinal("FullPFolder")) == DBNull.Value)
                                {
                                    fullP = "";
                                }
                                else
                                {
                                    fullP = reader.GetString(reader.GetOrdinal("FullPFolder"));
                                }
                                // A null PatchName leaves patchName null, so patchExists stays
                                // false. Otherwise the patch file name is appended to the patch
                                // reference path through AppendBS.
                                if(reader.GetValue(reader.GetOrdinal("PatchName")) == DBNull.Value)
                                {
                                    patchName = null;
                                }
                                else
                                {
                                    patchFile = reader.GetString(reader.GetOrdinal("PatchName"));
                                    if((patchFile != null) || (patchFile != "") || (patchFile != " "))
                                    {
                                        patchName = this.RBrestoreUI.AppendBS(this.getPatchRefPath()) + patchFile;
                                    }
                                }
                                // patchExists is recomputed for every row and is true only when
                                // the built patch path exists on disk right now.
                                patchExists = false;
                                if((patchName != null) && File.Exists(patchName))
                                {
                                    patchExists = true;
                                }
                                // First virtual-machine set kind. vmwareFile tracks the file path
                                // of the VM currently being listed. On the first row, or when the
                                // Plugin column differs from the tracked path, it is reset to this
                                // row's filePath. filePlugin then becomes that path with the
                                // FileNameOnly part of the tracked file replaced by the
                                // FileNameOnly part of origName. String.Replace swaps every
                                // occurrence of that text.
                                if(reader.GetString(reader.GetOrdinal("SetName")) == "VMware")
                                {
                                    if(vmwareFile == "")
                                    {
                                        vmwareFile = filePath;
                                        filePlugin = vmwareFile.Replace(this.RBrestoreUI.FileNameOnly(vmwareFile), this.RBrestoreUI.FileNameOnly(origName));
                                    }
                                    else if(filePlugin == vmwareFile)
                                    {
                                        filePlugin = vmwareFile.Replace(this.RBrestoreUI.FileNameOnly(vmwareFile), this.RBrestoreUI.FileNameOnly(origName));
                                    }
                                    else
                                    {
                                        vmwareFile = filePath;
                                        filePlugin = vmwareFile.Replace(this.RBrestoreUI.FileNameOnly(vmwareFile), this.RBrestoreUI.FileNameOnly(origName));
                                    }
                                    // Group label: the fixed prefix plus the tracked file's name
                                    // with ".vmx" removed. A tracked file named "web01.vmx" ends
                                    // the label with "web01". All rows of one VM file share a
                                    // group.
                                    vmwareGroup = "VMware - " + this.RBrestoreUI.FileNameOnly(vmwareFile).Replace(".vmx", "");
                                    if(patchName != null)
                                        patchName = patchName.Replace("BitBackup", "VMBackup");
                                    patchName = "VMBackup";
                                    // Only the first row that gives a particular filePlugin is
                                    // shown. Later rows that give the same derived path set
                                    // addVMware to false, and the add step below drops them.
                                    if(pluginList.Count > 0)
                                    {
                                        if(!pluginList.Contains(filePlugin))
                                        {
                                            pluginList.Add(filePlugin);
                                            addVMware = true;
                                        }
                                        else
                                        {
                                            addVMware = false;
                                        }
                                    }
                                    else
                                    {
                                        pluginList.Add(filePlugin);
                                        addVMware = true;
                                    }
                                }
                                else
                                {
                                    // Any row from another set clears the VM tracking, so the next
                                    // VM row starts a new group from its own filePath.
                                    vmwareGroup = "";
                                    vmwareFile = "";
                                }

                                // Second virtual-machine set kind. It follows the same path
                                // tracking and filePlugin rewrite as above, and strips ".vhdx" for
                                // the group label. The same pluginList is used, but addHyperV ends
                                // true on every branch, so these rows are always shown.
                                if(reader.GetString(reader.GetOrdinal("SetName")) == "Hyper-V")
                                {
                                    if(hyperVFile == "")
                                    {
                                        hyperVFile = filePath;
                                        filePlugin = hyperVFile.Replace(this.RBrestoreUI.FileNameOnly(hyperVFile), this.RBrestoreUI.FileNameOnly(origName));
                                    }
                                    else if(filePlugin == hyperVFile)
                                    {
                                        filePlugin = hyperVFile.Replace(this.RBrestoreUI.FileNameOnly(hyperVFile), this.RBrestoreUI.FileNameOnly(origName));
                                    }
                                    else
                                    {
                                        hyperVFile = filePath;
                                        filePlugin = hyperVFile.Replace(this.RBrestoreUI.FileNameOnly(hyperVFile), this.RBrestoreUI.FileNameOnly(origName));
                                    }
                                    hyperVGroup = "Hyper-V - " + this.RBrestoreUI.FileNameOnly(hyperVFile).Replace(".vhdx", "");
                                    if(patchName != null)
                                        patchName = patchName.Replace("BitBackup", "Hyperv");
                                    patchName = "Hyperv";
                                    if(pluginList.Count > 0)
                                    {
                                        if(!pluginList.Contains(filePlugin))
                                        {
                                            pluginList.Add(filePlugin);
                                            addHyperV = true;
                                        }
                                        else
                                        {
                                            addHyperV = true;
                                        }
                                    }
                                    else
                                    {
                                        pluginList.Add(filePlugin);
                                        addHyperV = true;
                                    }
                                }
                                else
                                {
                                    // Clears the second VM kind's tracking for rows from other
                                    // sets, as is done for the first kind.
                                    hyperVGroup = "";
                                    hyperVFile = "";
                                }

                                // The item is built from the row's values. origName is passed in
                                // two positions, and the last three arguments are fixed as "",
                                // false and "". Patch and folder details are set afterwards
                                // through properties.
                                restoreItem = new cRestore(fileID, origName, fileName, subFolder, setNameID, stamp, attributes, origName, storeMethod, storeName, encryptMethod, filePlugin, filePath, origSize, prepSize, patchSet, "", false, "");
                                restoreItem.bPathID = hasLongPath;
                                restoreItem.FullPFolder = fullP;
                                restoreItem.PatchName = patchName;
                                restoreItem.bPatchExists = patchExists;
                                restoreItem.DependentFolder = dependentFolder;
                                // From here, displayName, the date and plugIn are read back from
                                // the built item rather than from the local row variables.
                                displayName = restoreItem.FileName;
                                dtDateStamp = restoreItem.DateStamp;
                                plugIn = restoreItem.PlugIn;
                                // Picks the group key (filePlugin) and the visible label
                                // (displayName) from the item's plugin name. Rows with no plugin
                                // are grouped by the first three characters of their path.
                                if(plugIn != "")
                                {
                                    // These five snapshot-style plugins use the plugin name as
                                    // both group and label. The second pass below turns the label
                                    // into "name\name".
                                    if((((plugIn == "System State") || (plugIn == "Active Directory")) || (plugIn == "Exchange Server(VSS)")) || ((plugIn == "Exchange Server-Database Level") || (plugIn == "Active Directory(VSS)")))
                                    {
                                        filePlugin = plugIn;
                                        displayName = plugIn;
                                    }
                                    else if(plugIn == "SQL Server")
                                    {
                                        filePlugin = plugIn;
                                    }
                                    else if(plugIn == "SharePoint")
                                    {
                                        filePlugin = plugIn;
                                        path = Path.GetDirectoryName(displayName);
                                        string upOneFolderLevel = Manager.GetUpOneFolderLevel(path);
                                        if(upOneFolderLevel == "Site Collections")
                                        {
                                            string website = Path.GetFileNameWithoutExtension(displayName);
                                            displayName = filePlugin + @"\" + Manager.ConvertSPWebsite(website, true);
                                        }
                                        else
                                        {
                                            displayName = filePlugin + @"\" + plugIn + " (Full)";
                                        }
                                    }
                                    else if(plugIn == "Exchange Server")
                                    {
                                        filePlugin = "Exchange Server";
                                        displayName = reader.GetString(reader.GetOrdinal("File"));
                                    }
                                    else if(plugIn == "Full Image Backup")
                                    {
                                        filePlugin = "Full Image Backup";
                                        displayName = reader.GetString(reader.GetOrdinal("File"));
                                    }
                                    else if(plugIn.Length > 15)
                                    {
                                        if(plugIn.Substring(0, 15) == "Exchange Server")
                                        {
                                            filePlugin = "Exchange Server";
                                            displayName = reader.GetString(reader.GetOrdinal("File"));
                                        }
                                        else
                                        {
                                            filePlugin = plugIn;
                                            displayName = plugIn;
                                        }
                                    }
                                    else
                                    {
                                        filePlugin = plugIn;
                                        displayName = plugIn;
                                    }
                                    // Second pass. The plugin checked here gets "<plugin>\<bare
                                    // name>" via OnlyFileName(FileNameOnly(...)). The five
                                    // snapshot-style plugins get "name\name", for example "System
                                    // State\System State".
                                    if(filePlugin == "SQL Server")
                                    {
                                        displayName = Path.Combine(filePlugin, this.RBrestoreUI.OnlyFileName(this.RBrestoreUI.FileNameOnly(displayName)));
                                    }
                                    else if((((plugIn == "System State") || (plugIn == "Active Directory")) || ((plugIn == "Exchange Server(VSS)") || (plugIn == "Exchange Server-Database Level"))) || (plugIn == "Active Directory(VSS)"))
                                    {
                                        plugIn = filePlugin;
                                        displayName = filePlugin + @"\" + plugIn;
                                    }
                                }
                                else
                                {
                                    // No plugin: the first three characters become the group, so
                                    // "C:\Data\a.txt" groups under "C:\". A label shorter than
                                    // three characters throws. That lands in the catch below,
                                    // which logs the error and ends the listing.
                                    filePlugin = displayName.Substring(0, 3);
                                }
                                // Items in this group keep their label as is and are added
                                // directly. All other items get " - " plus the DateStamp text, so
                                // each version shows its own timestamp.
                                if(filePlugin == "Exchange Server")
                                {
                                    this.RBrestoreUI.DelegateAddItem(filePlugin, displayName, restoreItem);
                                }
                                else
                                {
                                    // DateTime.ToString() uses the current culture's format, so
                                    // the label text differs by machine settings.
                                    displayName = displayName + " - " + dtDateStamp.ToString();
                                    if(reader.GetString(reader.GetOrdinal("SetName")) == "VMware")
                                    {
                                        // Repeated VM plugin rows are not added; the decrement
                                        // cancels the increment below, so they are not counted
                                        // either.
                                        if(addVMware)
                                        {
                                            this.RBrestoreUI.DelegateAddItem(vmwareGroup, displayName, restoreItem);
                                        }
                                        else
                                        {
                                            fileCount--;
                                        }
                                    }
                                    else if(reader.GetString(reader.GetOrdinal("SetName")) == "Hyper-V")
                                    {
                                        if(addHyperV)
                                        {
                                            this.RBrestoreUI.DelegateAddItem(hyperVGroup, displayName, restoreItem);
                                        }
                                        else
                                        {
                                            fileCount--;
                                        }
                                    }
                                    else
                                    {
                                        this.RBrestoreUI.DelegateAddItem(filePlugin, displayName, restoreItem);
                                    }
                                }
                                // The count and the loading text are refreshed after every row.
                                // The language file is read again on each row when a custom file
                                // is in use.
                                fileCount += 1L;
                                if(this.bLoadCustom)
                                {
                                    this.sMsg1 = GetIniFileString(langfile, "restore", "MsgLoading", "Loading Please Wait ...");
                                }
                                else
                                {
                                    this.sMsg1 = "Loading Please Wait ...";
                                }

                                RBrestoreUI.AddStatus(sMsg1 + " (" + fileCount + ")");
                            }
                            // The reader is closed only after a full loop; if an exception is
                            // thrown, the catch below closes the connection instead.
                            reader.Close();
                        }

                        // Final status text. bSwitchDelete chooses the "delete" or the "restore"
                        // wording, from the matching section of the language file when one is
                        // loaded.
                        if(this.bLoadCustom)
                        {
                            if(bSwitchDelete)
                            {
                                this.sMsg1 = GetIniFileString(langfile, "delete", "MsMsgRestore", "Select files to delete");
                                // A space is prefixed to the value from the language file. With
                                // the default " Files)", that produces two spaces before "Files)".
                                this.sMsg2 = " " + GetIniFileString(langfile, "delete", "Msg7", " Files)");
                            }
                            else
                            {
                                this.sMsg1 = GetIniFileString(langfile, "restore", "MsMsgRestore", "Select files to restore");
                                this.sMsg2 = " " + GetIniFileString(langfile, "restore", "Msg7", " Files)");
                            }
                        }
                        else
                        {
                            if(bSwitchDelete)
                            {
                                this.sMsg1 = "Select files to delete";
                                this.sMsg2 = " Files)";
                            }
                            else
                            {
                                this.sMsg1 = "Select files to restore";
                                this.sMsg2 = " Files)";
                            }
                        }

                        // For example, 12 rows in restore mode without a language file give
                        // "Select files to restore (12 Files)".
                        RBrestoreUI.AddStatus(sMsg1 + " (" + fileCount + sMsg2);
                        // The shared OLE DB connection is closed before the control is told the
                        // search is over, on both the success path and the error path.
                        oleDB.Close();
                        RBrestoreUI.SearchFinishedDelegate();
                    }
                    catch(Exception exception1)
                    {
                        // Only the message is logged. The items already added stay in the control,
                        // and the search is still reported as finished.
                        Manager.WriteLog("ERROR in RBrestoreUI_SearchStarted() - " + exception1.Message.ToString());
                        oleDB.Close();
                        RBrestoreUI.SearchFinishedDelegate();
                    }
                }
                else if (Manager.DBType == 1)
                {
                    // SqlClient branch. It parses rows the same way as the OLE DB branch above.
                    // Nullable numbers are tested through their string form, and the shared
                    // sqlConn is closed at the end.
                    try
                    {
                        SqlDataReader reader2 = RestoreQuery_SQL(backupSetID, e.Latest, e.SearchString, e.DateFrom, e.DateTo, searchAllSets, e.AllDate, e.SearchDate, e.BackupLocation);
                        if(reader2 != null)
                        {
                            while(reader2.Read())
                            {
                                // DBNull.Value.ToString() returns an empty string, so
                                // IsNullOrEmpty catches a null ID, which then becomes 0.
                                if(string.IsNullOrEmpty(reader2["ID"].ToString()))
                                    fileID = 0L;
                                else
                                    fileID = Convert.ToInt32(reader2["ID"]);

                                // The same null test decides whether the long-name table must be
                                // consulted for this row.
                                if(string.IsNullOrEmpty(reader2["LongPathID"].ToString()))
                                {
                                    hasLongPath = false;
                                }
                                else
                                {
                                    hasLongPath = true;
                                    longPathID = Convert.ToInt32(reader2["LongPathID"]);
                                }
                                if(!hasLongPath)
                                {
                                    origName = reader2.GetString(reader2.GetOrdinal("OrigName"));
                                }
                                else if((dsLongPaths != null) && (dsLongPaths.Rows.Count > 0))
                                {
                                    for(int i = 0; i < dsLongPaths.Rows.Count; i++)
                                    {
                                        if(longPathID == Convert.ToInt32(dsLongPaths.Rows[i].ItemArray[0]))
                                        {
                                            origName = dsLongPaths.Rows[i].ItemArray[1].ToString();
                                        }
                                    }
                                }
                                else
                                {
                                    origName = reader2.GetString(reader2.GetOrdinal("OrigName"));
                                }
                                // If the long-path lookup produced an empty name, the OrigName
                                // column is used, as in the OLE DB branch.
                                if(origName == string.Empty)
                                {
                                    origName = reader2.GetString(reader2.GetOrdinal("OrigName"));
                                }

                                if(reader2.GetValue(reader2.GetOrdinal("File")) == DBNull.Value)
                                {
                                    filePath = origName;
                                }
                                else
                                {
                                    filePath = reader2.GetString(reader2.GetOrdinal("File"));
                                }

                                fileName = reader2.GetString(reader2.GetOrdinal("Extension"));
                                setNameID = reader2.GetInt32(reader2.GetOrdinal("SetNameID"));
                                stamp = reader2.GetDateTime(reader2.GetOrdinal("DateStamp"));
                                attributes = RBrestoreUI.DecryptString(reader2.GetString(reader2.GetOrdinal("Attributes")));
                                // StoreMethod, EncryptMethod, sizes and Patch use Convert on the
                                // boxed value, which accepts any numeric column type the server
                                // returns.
                                if(string.IsNullOrEmpty(reader2["StoreMethod"].ToString()))
                                    storeMethod = 0;
                                else
                                    storeMethod = Convert.ToInt32(reader2["StoreMethod"]);
                                // StoreMethod 0 gives "Filename.Extension"; any other method uses
                                // the StoreName column.
                                if (storeMethod == 0)
                                {
                                    storeName = reader2.GetString(reader2.GetOrdinal("Filename")) + "." + fileName;
                                }
                                else
                                {
                                    storeName = reader2.GetString(reader2.GetOrdinal("StoreName"));
                                }
                                if(string.IsNullOrEmpty(reader2["EncryptMethod"].ToString()))
                                    encryptMethod = 0;
                                else
                                    encryptMethod = Convert.ToInt32(reader2["EncryptMethod"]);
                                if(reader2.GetValue(reader2.GetOrdinal("SubFolder")) == DBNull.Value)
                                {
                                    subFolder = "";
                                }
                                else
                                {
                                    subFolder = reader2.GetString(reader2.GetOrdinal("SubFolder"));
                                }
                                if(string.IsNullOrEmpty(reader2["OrigSize"].ToString()))
                                    origSize = 0.0;
                                else
                                    origSize = Convert.ToDouble(reader2["OrigSize"]);
                                if(string.IsNullOrEmpty(reader2["PrepSize"].ToString()))
                                    prepSize = 0.0;
                                else
                                    prepSize = Convert.ToDouble(reader2["PrepSize"]);

                                if(string.IsNullOrEmpty(reader2["Patch"].ToString()))
                                    patchSet = 0L;
                                else
                                    patchSet = Convert.ToInt32(reader2["Patch"]);
                                if(reader2.GetValue(reader2.GetOrdinal("Plugin")) == DBNull.Value)
                                {
                                    filePlugin = "";
                                }
                                else
                                {
                                    filePlugin = reader2.GetString(reader2.GetOrdinal("Plugin"));
                                }
                                if(reader2.GetValue(reader2.GetOrdinal("DependentFolder")) == DBNull.Value)
                                {
                                    dependentFolder = "";
                                }
                                else
                                {
                                    dependentFolder = reader2.GetString(reader2.GetOrdinal("DependentFolder"));
                                }
                                // "Full" is treated the same as a missing DependentFolder value.
                                if(dependentFolder == "Full")
                                {
                                    dependentFolder = "";
                                }
                                if(reader2.GetValue(reader2.GetOrdinal("FullPFolder")) == DBNull.Value)
                                {
                                    fullP = "";
                                }
                                else
                                {
                                    fullP = reader2.GetString(reader2.GetOrdinal("FullPFolder"));
                                }
                                // In this branch, any non-null PatchName is appended to the patch
                                // reference path without further checks.
                                if(reader2.GetValue(reader2.GetOrdinal("PatchName")) == DBNull.Value)
                                {
                                    patchName = null;
                                }
                                else
                                {
                                    patchFile = reader2.GetString(reader2.GetOrdinal("PatchName"));
                                    patchName = this.RBrestoreUI.AppendBS(this.getPatchRefPath()) + patchFile;
                                }
                                patchExists = false;
                                if((patchName != null) && File.Exists(patchName))
                                {
                                    patchExists = true;
                                }
                                // Same VM path tracking, label and duplicate skipping as in the
                                // OLE DB branch, for the first virtual-machine set kind.
                                if(reader2.GetString(reader2.GetOrdinal("SetName")) == "VMware")
                                {
                                    if(vmwareFile == "")
                                    {
                                        vmwareFile = filePath;
                                        filePlugin = vmwareFile.Replace(this.RBrestoreUI.FileNameOnly(vmwareFile), this.RBrestoreUI.FileNameOnly(origName));
                                    }
                                    else if(filePlugin == vmwareFile)
                                    {
                                        filePlugin = vmwareFile.Replace(this.RBrestoreUI.FileNameOnly(vmwareFile), this.RBrestoreUI.FileNameOnly(origName));
                                    }
                                    else
                                    {
                                        vmwareFile = filePath;
                                        filePlugin = vmwareFile.Replace(this.RBrestoreUI.FileNameOnly(vmwareFile), this.RBrestoreUI.FileNameOnly(origName));
                                    }
                                    vmwareGroup = "VMware - " + this.RBrestoreUI.FileNameOnly(vmwareFile).Replace(".vmx", "");
                                    if(patchName != null)
                                        patchName = patchName.Replace("BitBackup", "VMBackup");
                                    patchName = "VMBackup";
                                    if(pluginList.Count > 0)
                                    {
                                        if(!pluginList.Contains(filePlugin))
                                        {
                                            pluginList.Add(filePlugin);
                                            addVMware = true;
                                        }
                                        else
                                        {
                                            addVMware = false;
                                        }
                                    }
                                    else
                                    {
                                        pluginList.Add(filePlugin);
                                        addVMware = true;
                                    }
                                }
                                else
                                {
                                    vmwareGroup = "";
                                    vmwareFile = "";
                                }

                                // Second VM kind; as in the other branch, addHyperV ends true on
                                // every branch here.
                                if(reader2.GetString(reader2.GetOrdinal("SetName")) == "Hyper-V")
                                {
                                    if(hyperVFile == "")
                                    {
                                        hyperVFile = filePath;
                                        filePlugin = hyperVFile.Replace(this.RBrestoreUI.FileNameOnly(hyperVFile), this.RBrestoreUI.FileNameOnly(origName));
                                    }
                                    else if(filePlugin == hyperVFile)
                                    {
                                        filePlugin = hyperVFile.Replace(this.RBrestoreUI.FileNameOnly(hyperVFile), this.RBrestoreUI.FileNameOnly(origName));
                                    }
                                    else
                                    {
                                        hyperVFile = filePath;
                                        filePlugin = hyperVFile.Replace(this.RBrestoreUI.FileNameOnly(hyperVFile), this.RBrestoreUI.FileNameOnly(origName));
                                    }
                                    hyperVGroup = "Hyper-V - " + this.RBrestoreUI.FileNameOnly(hyperVFile).Replace(".vhdx", "");
                                    if(patchName != null)
                                        patchName = patchName.Replace("BitBackup", "Hyperv");
                                    patchName = "Hyperv";
                                    if(pluginList.Count > 0)
                                    {
                                        if(!pluginList.Contains(filePlugin))
                                        {
                                            pluginList.Add(filePlugin);
                                            addHyperV = true;
                                        }
                                        else
                                        {
                                            addHyperV = true;
                                        }
                                    }
                                    else
                                    {
                                        pluginList.Add(filePlugin);
                                        addHyperV = true;
                                    }
                                }
                                else
                                {
                                    hyperVGroup = "";
                                    hyperVFile = "";
                                }

                                // The item is built exactly as in the OLE DB branch, so items from
                                // both databases behave the same in the control.
                                restoreItem = new cRestore(fileID, origName, fileName, subFolder, setNameID, stamp, attributes, origName, storeMethod, storeName, encryptMethod, filePlugin, filePath, origSize, prepSize, patchSet, "", false, "");
                                restoreItem.bPathID = hasLongPath;
                                restoreItem.FullPFolder = fullP;
                                restoreItem.PatchName = patchName;
                                restoreItem.bPatchExists = patchExists;
                                restoreItem.DependentFolder = dependentFolder;
                                displayName = restoreItem.FileName;
                                dtDateStamp = restoreItem.DateStamp;
                                plugIn = restoreItem.PlugIn;
                                // Same plugin-to-group and label mapping as in the OLE DB branch.
                                if(plugIn != "")
                                {
                                    if((((plugIn == "System State") || (plugIn == "Active Directory")) || (plugIn == "Exchange Server(VSS)")) || ((plugIn == "Exchange Server-Database Level") || (plugIn == "Active Directory(VSS)")))
                                    {
                                        filePlugin = plugIn;
                                        displayName = plugIn;
                                    }
                                    else if(plugIn == "SQL Server")
                                    {
                                        filePlugin = plugIn;
                                    }
                                    else if(plugIn == "SharePoint")
                                    {
                                        filePlugin = plugIn;
                                        path = Path.GetDirectoryName(displayName);
                                        string upOneFolderLevel = Manager.GetUpOneFolderLevel(path);
                                        if(upOneFolderLevel == "Site Collections")
                                        {
                                            string website = Path.GetFileNameWithoutExtension(displayName);
                                            displayName = filePlugin + @"\" + Manager.ConvertSPWebsite(website, true);
                                        }
                                        else
                                        {
                                            displayName = filePlugin + @"\" + plugIn + " (Full)";
                                        }
                                    }
                                    else if(plugIn == "Exchange Server")
                                    {
                                        filePlugin = "Exchange Server";
                                        // The File column is read without a null test, as in the
                                        // other branch.
                                        displayName = reader2.GetString(reader2.GetOrdinal("File"));
                                    }
                                    else if(plugIn == "Full Image Backup")
                                    {
                                        filePlugin = "Full Image Backup";
                                        displayName = reader2.GetString(reader2.GetOrdinal("File"));
                                    }
                                    else if(plugIn.Length > 15)
                                    {
                                        if(plugIn.Substring(0, 15) == "Exchange Server")
                                        {
                                            filePlugin = "Exchange Server";
                                            displayName = reader2.GetString(reader2.GetOrdinal("File"));
                                        }
                                        else
                                        {
                                            filePlugin = plugIn;
                                            displayName = plugIn;
                                        }
                                    }
                                    else
                                    {
                                        filePlugin = plugIn;
                                        displayName = plugIn;
                                    }
                                    if(filePlugin == "SQL Server")
                                    {
                                        displayName = Path.Combine(filePlugin, this.RBrestoreUI.OnlyFileName(this.RBrestoreUI.FileNameOnly(displayName)));
                                    }
                                    else if((((plugIn == "System State") || (plugIn == "Active Directory")) || ((plugIn == "Exchange Server(VSS)") || (plugIn == "Exchange Server-Database Level"))) || (plugIn == "Active Directory(VSS)"))
                                    {
                                        plugIn = filePlugin;
                                        displayName = filePlugin + @"\" + plugIn;
                                    }
                                }
                                else
                                {
                                    // Items with no plugin are grouped by their first three
                                    // characters; shorter labels throw into the catch below.
                                    filePlugin = displayName.Substring(0, 3);
                                }
                                if(filePlugin == "Exchange Server")
                                {
                                    this.RBrestoreUI.DelegateAddItem(filePlugin, displayName, restoreItem);
                                }
                                else
                                {
                                    // Every group except the one handled just above gets the
                                    // date-stamped label.
                                    displayName = displayName + " - " + dtDateStamp.ToString();
                                    if(reader2.GetString(reader2.GetOrdinal("SetName")) == "VMware")
                                    {
                                        if(addVMware)
                                        {
                                            this.RBrestoreUI.DelegateAddItem(vmwareGroup, displayName, restoreItem);
                                        }
                                        else
                                        {
                                            // Keeps skipped VM rows out of the running count.
                                            fileCount--;
                                        }
                                    }
                                    else if(reader2.GetString(reader2.GetOrdinal("SetName")) == "Hyper-V")
                                    {
                                        if(addHyperV)
                                        {
                                            this.RBrestoreUI.DelegateAddItem(hyperVGroup, displayName, restoreItem);
                                        }
                                        else
                                        {
                                            fileCount--;
                                        }
                                    }
                                    else
                                    {
                                        this.RBrestoreUI.DelegateAddItem(filePlugin, displayName, restoreItem);
                                    }
                                }
                                // The running count is refreshed once per row, as in the OLE DB
                                // branch.
                                fileCount += 1L;
                                if(this.bLoadCustom)
                                {
                                    this.sMsg1 = GetIniFileString(langfile, "restore", "MsgLoading", "Loading Please Wait ...");
                                }
                                else
                                {
                                    this.sMsg1 = "Loading Please Wait ...";
                                }

                                RBrestoreUI.AddStatus(sMsg1 + " (" + fileCount + ")");
                            }
                            // Closed only when the loop finishes without an exception.
                            reader2.Close();
                        }

                        if(this.bLoadCustom)
                        {
                            if(bSwitchDelete)
                            {
                                this.sMsg1 = GetIniFileString(langfile, "delete", "MsMsgRestore", "Select files to delete");
                                this.sMsg2 = " " + GetIniFileString(langfile, "delete", "Msg7", " Files)");
                            }
                            else
                            {
                                this.sMsg1 = GetIniFileString(langfile, "restore", "MsMsgRestore", "Select files to restore");
                                this.sMsg2 = " " + GetIniFileString(langfile, "restore", "Msg7", " Files)");
                            }
                        }
                        else
                        {
                            if(bSwitchDelete)
                            {
                                this.sMsg1 = "Select files to delete";
                                this.sMsg2 = " Files)";
                            }
                            else
                            {
                                this.sMsg1 = "Select files to restore";
                                this.sMsg2 = " Files)";
                            }
                        }

                        // Same final status text as the OLE DB branch, then the shared SQL
                        // connection is closed.
                        RBrestoreUI.AddStatus(sMsg1 + " (" + fileCount + sMsg2);
                        sqlConn.Close();
                        RBrestoreUI.SearchFinishedDelegate();
                    }
                    catch(Exception exception2)
                    {
                        // The error is logged, the connection is closed and the control is still
                        // told the search is finished.
                        Manager.WriteLog("ERROR in RBrestoreUI_SearchStarted() - " + exception2.Message.ToString());
                        sqlConn.Close();
                        RBrestoreUI.SearchFinishedDelegate();
                    }
                }
            }
        }

        /// <summary>
        /// Keeps the catalog's [Delete] mark in step with a checkbox in the control. Checking a
        /// positive file ID sets the mark to -1; unchecking clears it through ResetMarkedFile. IDs
        /// of zero or less are ignored. Errors are logged by the inner handlers, and anything
        /// thrown outside them is swallowed.
        /// </summary>
        private void RBrestoreUI_Checked(object sender, FileIDEventArgs e)
        {
            Manager.WriteLog("CALLING RBrestoreUI_Checked()...");
            // Runs before any update, because the UPDATE below writes the [Delete] column.
            this.AddColumnToDB();
            long fileID = 0L;
            String sQuery = "";
            try
            {
                fileID = e.FileID;
                if(fileID > 0L)
                {
                    if(e.Checked)
                    {
                        // The ID is a long, so it is added to the SQL text as digits. The same
                        // statement is used for both database types.
                        sQuery = "UPDATE [Catalog] Set [Delete] = -1 Where [ID] = " + fileID;
                        Manager.WriteLog("QUERY - " + sQuery);
                        if(Manager.DBType == 0)
                        {
                            OleDbCommand command = new OleDbCommand();
                            try
                            {
                                command.Connection = oleDB;
                                // The shared connection is opened only if needed and is left open
                                // after a successful update, for later handlers.
                                if (oleDB.State != ConnectionState.Open) oleDB.Open();
                                command.CommandText = sQuery;
                                command.ExecuteNonQuery();
                                command = null;
                            }
                            catch(Exception exception)
                            {
                                // On failure the shared connection is closed; the next handler
                                // that needs it opens it again.
                                Manager.WriteLog("ERROR in RBrestoreUI_Checked() - " + exception.Message.ToString());
                                oleDB.Close();
                                command = null;
                            }
                        }
                        else if(Manager.DBType == 1)
                        {
                            SqlCommand command2 = new SqlCommand();
                            try
                            {
                                command2.Connection = this.sqlConn;
                                // Same open-if-needed rule as above, for the shared SQL
                                // connection.
                                if (sqlConn.State != ConnectionState.Open) sqlConn.Open();
                                command2.CommandText = sQuery;
                                command2.ExecuteNonQuery();
                                command2 = null;
                            }
                            catch(Exception exception2)
                            {
                                Manager.WriteLog("ERROR in RBrestoreUI_Checked() - " + exception2.Message.ToString());
                                sqlConn.Close();
                                command2 = null;
                            }
                        }
                    }
                    else
                    {
                        // Unchecking clears the mark on this row.
                        ResetMarkedFile(fileID);
                    }
                }
            }
            catch(Exception)
            {
            }
        }

        /// <summary>
        /// Gives the control the transfer settings it needs before a restore starts.
        /// GetLocalBackupPath fills localBackupFolder through ref and returns whether a local path
        /// is set. The Preferences row then supplies login, password, server, port and
        /// authentication. Every value except the port is decrypted before FTPParameters is called
        /// once for each row read. If Preferences has no rows, FTPParameters is not called.
        /// </summary>
        private void RBrestoreUI_RestoreStarted(object sender, EventArgs e)
        {
            Manager.WriteLog("CALLING RBrestoreUI_RestoreStarted()...");
            string ftpLogin;
            string ftpPassword;
            string serverURL;
            string ftpPort;
            string patchPath;
            string authentication;
            string sQuery = "";
            bool hasLocalPath = false;
            string localBackupFolder = "";
            // The "LocalTransfer" setting decides whether a local backup folder is passed along
            // with the remote settings.
            hasLocalPath = GetLocalBackupPath(ref localBackupFolder, "LocalTransfer");
            sQuery = "SELECT FTPLogin, FTPPassword, ServerURL, FTPPort, Authentication FROM Preferences";
            Manager.WriteLog("QUERY - " + sQuery);
            if(Manager.DBType == 0)
            {
                try
                {
                    // Uses its own connection from _ConnString rather than the shared oleDB, so
                    // the using block disposes it even on errors.
                    using(OleDbConnection connection = new OleDbConnection(this._ConnString))
                    {
                        OleDbCommand command = new OleDbCommand(sQuery, connection);
                        connection.Open();
                        OleDbDataReader reader = command.ExecuteReader();
                        while(reader.Read())
                        {
                            ftpLogin = this.RBrestoreUI.DecryptString(reader.GetString(0));
                            ftpPassword = this.RBrestoreUI.DecryptString(reader.GetString(1));
                            serverURL = this.RBrestoreUI.DecryptString(reader.GetString(2));
                            // The port column is read as plain text; the other four columns are
                            // decrypted with the control's DecryptString.
                            ftpPort = reader.GetString(3);
                            authentication = this.RBrestoreUI.DecryptString(reader.GetString(4));
                            patchPath = getPatchRefPath();
                            string tempPath = this.getRefPath();
                            this.RBrestoreUI.FTPParameters(ftpLogin, ftpPassword, serverURL, ftpPort, authentication, tempPath, patchPath, hasLocalPath, localBackupFolder);
                        }
                        reader.Close();
                        connection.Close();
                        reader = null;
                        command = null;
                    }
                }
                catch(Exception exception)
                {
                    // Errors are only logged, so the restore proceeds with whatever settings the
                    // control already holds.
                    Manager.WriteLog("ERROR in RBrestoreUI_RestoreStarted() - " + exception.Message.ToString());
                }
            }
            else if(Manager.DBType == 1)
            {
                try
                {
                    // Also uses its own connection rather than the shared sqlConn. It is closed
                    // only after the loop finishes, because there is no using block here.
                    SqlConnection connection2 = new SqlConnection(this._ConnString);
                    SqlCommand command2 = new SqlCommand(sQuery, connection2);
                    connection2.Open();
                    SqlDataReader reader2 = command2.ExecuteReader();
                    while(reader2.Read())
                    {
                        ftpLogin = this.RBrestoreUI.DecryptString(reader2.GetString(0));
                        ftpPassword = this.RBrestoreUI.DecryptString(reader2.GetString(1));
                        serverURL = this.RBrestoreUI.DecryptString(reader2.GetString(2));
                        ftpPort = reader2.GetString(3);
                        authentication = this.RBrestoreUI.DecryptString(reader2.GetString(4));
                        patchPath = this.getPatchRefPath();
                        string tempPath = this.getRefPath();
                        this.RBrestoreUI.FTPParameters(ftpLogin, ftpPassword, serverURL, ftpPort, authentication, tempPath, patchPath, hasLocalPath, localBackupFolder);
                    }
                    reader2.Close();
                    connection2.Close();
                    reader2 = null;
                    command2 = null;
                }
                catch(Exception exception2)
                {
                    Manager.WriteLog("ERROR in RBrestoreUI_RestoreStarted() - " + exception2.Message.ToString());
                }
            }
        }

        /// <summary>
        /// Clears the catalog mark for each file the control reports as restored, as long as its ID
        /// is positive. Errors are logged and do not stop the restore.
        /// </summary>
        private void RBrestoreUI_FileRestoreFinished(object sender, FileIDEventArgs e)
        {
            long fileID = 0L;
            try
            {
                fileID = e.FileID;
                if(fileID > 0L)
                {
                    ResetMarkedFile(fileID);
                }
            }
            catch(Exception exception)
            {
                Manager.WriteLog("ERROR in RBrestoreUI_FileRestoreFinished() - " + exception.Message.ToString());
            }
        }

        /// <summary>
        /// Sets bRestoreFinished when the whole restore ends. In silent mode, all catalog marks are
        /// first cleared through ResetMarkedFiles. If that call throws, the flag stays unset and
        /// the error is logged.
        /// </summary>
        private void RBrestoreUI_RestoreFinished(object sender, EventArgs e)
        {
            try
            {
                if(bSilentInterface)
                {
                    ResetMarkedFiles();
                }
                bRestoreFinished = true;
            }
            catch(Exception exception)
            {
                Manager.WriteLog("ERROR in RBrestoreUI_RestoreFinished() - " + exception.Message.ToString());
            }
        }
    }
}
