/*
 * Ticking nodes in the selection tree builds cRestoreList and sets flags for image, Exchange,
 * plugin, VMBackup and Hyperv entries, and the restore button reads those flags to decide which
 * questions to ask. btnRestore_Click asks in a fixed order: first a VMware redirect, then the
 * override load, then image-as-VHD or volume restore with a format confirmation, or else a plain
 * redirect, then the plugin warning and the Exchange PST offer. Only after all of that does it
 * raise OnRestoreStarted and enable tmrRestore. The chosen folder is kept in strRedirect, copied
 * into Manager fields and written as RestoreFolder under the settings key in HKLM. Unticking
 * removes entries, and ClearUnselectedKinds lowers any flag whose kind is gone; bLoading keeps the
 * tree's child and parent propagation from cascading endlessly.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using GlacialComponents.Controls;
using System.Runtime.InteropServices;
using System.IO;
using Microsoft.Win32;

using dalriRo;
using Restore;
using Restore.UIControls;

namespace Restore.UIControls
{
    public partial class RestoreUIControl : UserControl
    {
        /// <summary>
        /// Runs a chain of prompts before a restore. A No or Cancel at any deciding prompt returns
        /// without starting anything, and the restore itself only begins once tmrRestore is enabled
        /// at the very end.
        /// </summary>
        private void btnRestore_Click(object sender, System.EventArgs e)
        {
            string msg;
            string sTitle;
            bool bDoRestore = true;
            // This is set on every click, even when the selection is empty and nothing else
            // happens.
            Manager.bSReConnect = true;
            // With nothing selected, every prompt is skipped and the click has no other effect.
            if (this.cRestoreList.Count > 0)
            {
                string sRedirFolder = "";
                try
                {
                    // Finds the override folder at the root of the drive that holds the
                    // application folder. For example, "D:\Program Files\App" gives Substring(0,
                    // 2) = "D:", so the folder is "D:\RestoreControloverride". If the key or the
                    // value is missing, the null result makes the next call throw, and the catch
                    // falls back to C:.
                    RegistryKey key = Registry.LocalMachine;
                    RegistryKey regkey = key.OpenSubKey("Software\\FennoVik, Inc.\\Remote Backup\\Settings");
                    sRedirFolder = regkey.GetValue("ApplicationFolder").ToString();

                    if (!(String.IsNullOrEmpty(sRedirFolder)))
                    {
                        // A value shorter than two characters makes Substring throw; that is
                        // caught and gives the C: fallback. An empty value skips this block, so
                        // sRedirFolder stays "".
                        sRedirFolder = sRedirFolder.Substring(0, 2) + "\\RestoreControloverride";
                        if (System.IO.Directory.Exists(sRedirFolder) == false)
                        {
                            // The C: fallback is used without checking whether that folder exists.
                            sRedirFolder = "C:\\RestoreControloverride";
                        }

                    }
                }
                catch (Exception f)
                {
                    sRedirFolder = "C:\\RestoreControloverride";
                }

                // A VMware set may not go back to its original location, so a redirect is forced
                // when none is set. The combo text is compared exactly, so "vmware" would not
                // match.
                if (strRedirect == "" && cmbBackupset.Text == "VMware")
                {
                    string msgText="";
                    string TitleText="";
                    // bLoadCustom selects text from the language file. The else branch repeats the
                    // same English strings that are passed as the last argument.
                    if (bLoadCustom)
                    {
                        msgText = GetIniFileString(langfile, "restore", "VMBackupMessage1", "VMware cannot be restored to original location. Please redirect the restore to another location");
                        TitleText = GetIniFileString(langfile, "restore", "Redirect\u00A0",  "Redirect") +" VM "+GetIniFileString(langfile, "restore", "Restore", "Restore");
                    }
                    else
                    {
                        msgText = "VMware cannot be restored to original location. Please redirect the restore to another location";
                        TitleText = "Redirect VM Restore";
                    }
                    // Cancelling either the message or the folder dialog returns with strRedirect
                    // still empty, so the next click asks again.
                    if (System.Windows.Forms.DialogResult.OK == System.Windows.Forms.MessageBox.Show(msgText, TitleText, MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk))
                    {
                        if (System.Windows.Forms.DialogResult.OK == fldrRestore.ShowDialog())
                        {
                            // The same path goes to strRedirect, which the later prompts in this
                            // handler read, and also to Manager.strVMBackupPath and
                            // Manager.sDPathNew.
                            strRedirect = fldrRestore.SelectedPath;
                            Manager.strVMBackupPath = strRedirect;
                            Manager.sDPathNew=strRedirect;
                            RegistryKey key = Registry.LocalMachine;
                            // The key is opened writable. Any failure in SetValue, including a
                            // null regkey, is swallowed, so the restore goes on with the in-memory
                            // path only.
                            RegistryKey regkey = key.OpenSubKey("Software\\FennoVik, Inc.\\Remote Backup\\Settings", true);
                            try
                            {
                                regkey.SetValue("RestoreFolder", strRedirect);
                            }
                            catch (Exception e1)
                            {
                            }
                            // Long paths are shortened for display. For a 45-character path the
                            // label shows "Restore to: " plus the first 19 characters and "...",
                            // the text box shows 29 characters plus "...", and the tooltip holds
                            // the full path. The 40-character threshold keeps both Substring calls
                            // in range.
                            if (strRedirect == "")
                            {
                                if (bLoadCustom)
                                {
                                    lblRedirect.Text = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location"); 
                                }
                                else
                                {
                                    lblRedirect.Text = "Restore to: Original Location";
                                }
                            }
                            else if (strRedirect.Length > 40)
                            {
                                if (bLoadCustom)
                                {
                                    lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect.Substring(0, 19) + "...";
                                    lblRedirect.ToolTipText = strRedirect;
                                    txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                }
                                else
                                {
                                    lblRedirect.Text = "Restore to: " + strRedirect.Substring(0, 19) + "...";
                                    lblRedirect.ToolTipText = strRedirect;
                                    txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                }
                            }
                            else
                            {
                                if (bLoadCustom)
                                {
                                    lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect;
                                }
                                else
                                {
                                    lblRedirect.Text = "Restore to: " + strRedirect;
                                }
                                txtRedirectLocation.Text = strRedirect ;
                            }
                        }
                        else
                        {
                            return;
                        }
                    }
                    else
                    {
                        return;
                    }
                }//Redirext Restore 

                // Loads Override.ini from the folder chosen above into cRestoreList. This runs for
                // every non-empty selection that gets this far, whether sRedirFolder is the found
                // folder, the C: fallback or "".
                cRestoreList.GetOverrideVaues(sRedirFolder, "Override.ini");

                // AfterCheck sets bBMRItemSelected when a "Full Image Backup" entry is ticked, and
                // ClearUnselectedKinds clears it once none is left.
                if (bBMRItemSelected == true)
                {
                    if (bLoadCustom)
                    {
                        // The minimum free space shown here is lblBytesSelected, which AfterCheck
                        // fills from cRestoreList.RestoreSize after every change.
                        msg = GetIniFileString(langfile, "restore", "VHDMessage1", "Full Image Backups can be restored to a VHD file instead of restoring  back to the original or a different volume.") + "\n" +
                            GetIniFileString(langfile, "restore", "VHDMessage2", "Select 'Yes' to restore the selected volume as a VHD file.") + "\n" +
                            GetIniFileString(langfile, "restore", "VHDMessage3", "Select 'No' to restore as a Volume.") + "\n\n" +
                            GetIniFileString(langfile, "restore", "VHDMessage4", "Warning :  Volume Restore will format the destination (target) volume before restoring the data.") +
                            GetIniFileString(langfile, "restore", "VHDMessage5", "All existing data will be over-written with the data in the backup file.") + "\n" +
                            GetIniFileString(langfile, "restore", "VHDMessage6", "Note : Minimum free space required for restore is ") + lblBytesSelected.Text.ToString();
                        sTitle = "Full Image Backup - " + GetIniFileString(langfile, "restore", "Restore", "Restore") +
                          " " + GetIniFileString(langfile, "restore", "to", "to") + " VHD " + GetIniFileString(langfile, "restore", "file", "file") + "?";
                    }
                    else
                    {
                        msg = "Full Image Backups can be restored to a VHD file instead of restoring  back to the original or a different volume." + "\n" +
                        "Select 'Yes' to restore the selected volume as a VHD file." + "\n" +
                        "Select 'No' to restore as a Volume." + "\n\n" +
                        "Warning :  Volume Restore will format the destination (target) volume before restoring the data. " +
                        "All existing data will be over-written with the data in the backup file." + "\n" +
                        "Note : Minimum free space required for restore is " + lblBytesSelected.Text.ToString();

                        sTitle = "Full Image Backup - Restore to VHD file?";
                    }
                    // Yes means a VHD restore. The target comes from strRedirect if one is set;
                    // otherwise a folder dialog asks for it, and cancelling that dialog returns.
                    if (System.Windows.Forms.DialogResult.Yes == System.Windows.Forms.MessageBox.Show(msg, sTitle, System.Windows.Forms.MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                    {
                        if (strRedirect == "" || strRedirect == null)
                        {
                            Manager.WriteLog("VHD Backup: strRedirect=Null", 0);
                            if (System.Windows.Forms.DialogResult.OK == fldrRestore.ShowDialog())
                            {
                                // BmrRestoreLocation and RestoreLocation always receive the same
                                // path in this handler.
                                Manager.BmrRestoreLocation = fldrRestore.SelectedPath;
                                Manager.RestoreLocation = fldrRestore.SelectedPath;
                                Manager.IsVhdRestore = true;
                            }
                            else
                                return;
                        }
                        else
                        {
                            Manager.BmrRestoreLocation = strRedirect;
                            Manager.RestoreLocation = strRedirect;
                            Manager.IsVhdRestore = true;
                        }

                        if (Manager.BmrRestoreLocation != "" || Manager.BmrRestoreLocation != null)
                        {
                            Manager.IsVhdRestore = true;
                        }
                    }
                    else //Volume Restore
                    {
                        // A volume restore allows only one selected file. The count is parsed from
                        // lblFilesSelected: "2" shows the message and returns, while "1" or an
                        // empty label passes. A non-numeric label makes Convert.ToInt32 throw, the
                        // empty catch absorbs it, and the check counts as passed.
                        int iFileCount = 0; //check file seletion
                        try
                        {
                            if (string.IsNullOrEmpty(lblFilesSelected.Text.ToString()))
                            {
                                iFileCount = 0;
                            }
                            else
                            {
                                iFileCount = Convert.ToInt32(lblFilesSelected.Text.ToString());
                            }
                            if (iFileCount > 1)
                            {
                                if (bLoadCustom)
                                {
                                    System.Windows.Forms.MessageBox.Show((GetIniFileString(langfile, "restore", "VHDMessage7", "You cannot restore multiple volume at the same time.")), "Full Image Backup - " + GetIniFileString(langfile, "restore", "Restore", "Restore"), (System.Windows.Forms.MessageBoxButtons.OK), MessageBoxIcon.Information);
                                }
                                else
                                {
                                    System.Windows.Forms.MessageBox.Show("You cannot restore multiple volume at the same time.", "Full Image Backup - Restore", (System.Windows.Forms.MessageBoxButtons.OK), MessageBoxIcon.Information);
                                }
                                return;
                            }
                        }
                        catch (System.Exception e1)
                        {
                        }
                        // With no redirect set, the user chooses. Yes picks a folder (cancelling
                        // returns), and No clears both locations so the volume goes back to where
                        // it came from.
                        if (strRedirect == "" || strRedirect == null)
                        {
                            string sMsg = "";
                            string sTitle1 ="";
                            if (bLoadCustom)
                            {
                                sMsg = GetIniFileString(langfile, "restore", "VHDMessage8", "Warning, your program is set to restore files to their original location.") + "\n" +
                              GetIniFileString(langfile, "restore", "VHDMessage9", "Do you wish to redirect the restore to another location?");
                                sTitle1 = GetIniFileString(langfile, "restore", "Redirect", "Redirect") + " " + GetIniFileString(langfile, "restore", "Restore", "Restore");
                            }
                            else
                            {
                                sMsg = "Warning, your program is set to restore files to their original location." + "\n" +
                             "Do you wish to redirect the restore to another location?";
                                sTitle1 = "Redirect Restore";
                            }
                            if (System.Windows.Forms.DialogResult.Yes == System.Windows.Forms.MessageBox.Show(sMsg,sTitle1, System.Windows.Forms.MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                            {


                                Manager.WriteLog("BMR Restore: Restore to Redirected Volume", 0);
                                if (System.Windows.Forms.DialogResult.OK == fldrRestore.ShowDialog())
                                {
                                    Manager.BmrRestoreLocation = fldrRestore.SelectedPath;
                                    Manager.RestoreLocation = fldrRestore.SelectedPath;
                                    Manager.IsVhdRestore = false;
                                }
                                else
                                    return;
                            }
                            else
                            {
                                // These empty locations make sDrive "" below, so the format prompt
                                // names the original volume.
                                Manager.BmrRestoreLocation = "";
                                Manager.RestoreLocation = "";
                                Manager.IsVhdRestore = false;
                            }
                        }
                        else
                        {
                            Manager.BmrRestoreLocation = strRedirect;
                            Manager.RestoreLocation = strRedirect;
                            Manager.IsVhdRestore = false;
                        }

                        // The drive root of the target goes into the format prompt. For example,
                        // "E:\Restore\Vol" gives "E:\", and the message asks about "E:\".
                        string sDrive;
                        if (string.IsNullOrEmpty(Manager.RestoreLocation))
                        {
                            sDrive = "";
                        }
                        else
                        {
                            sDrive = System.IO.Path.GetPathRoot(Manager.RestoreLocation);
                        }
                        string sFormatMsg = string.Empty;
                        // sDrive is "" only when RestoreLocation is empty, which happens on the No
                        // branch above.
                        if (sDrive == "")
                        {
                            if (bLoadCustom)
                            {
                                sFormatMsg = GetIniFileString(langfile, "restore", "VHDMessage10", "Would you like to format the Orginal volume?");
                            }
                            else
                            {
                                sFormatMsg = "Would you like to format the Orginal volume?";
                            }
                        }
                        else
                        {
                            if (bLoadCustom)
                            {
                                sFormatMsg = GetIniFileString(langfile, "restore", "VHDMessage11", "Would you like to format the target volume \"") + sDrive + "\"?";
                            }
                            else
                            {
                                sFormatMsg = "Would you like to format the target volume \"" + sDrive + "\"?";
                            }

                        }
                        string sTitle11 = "";
                        if (bLoadCustom)
                        {
                            sTitle11 = GetIniFileString(langfile, "restore", "FormatConfirmation", "Format Confirmation");
                        }
                        else
                        {
                            sTitle11 = "Format Confirmation";
                        }
                        // Only No stops the restore. Yes just lets it continue; nothing is
                        // formatted in this handler.
                        if (System.Windows.Forms.DialogResult.No == System.Windows.Forms.MessageBox.Show(sFormatMsg,sTitle11, System.Windows.Forms.MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {
                            return;
                        }

                        // Every volume branch ends with IsVhdRestore false, whichever location
                        // branch ran.
                        Manager.IsVhdRestore = false;

                    }
                }
                else
                {
                    //---------------------Not a BMR Restore-------------
                    if (strRedirect == "")
                    {
                        // The plain restore path only asks about redirecting when strRedirect is
                        // empty; an existing redirect is used without a prompt.
                        if (bLoadCustom)
                        {
                            msg = GetIniFileString(langfile, "restore", "sMsg", "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?");
                            sTitle = GetIniFileString(langfile, "restore", "sMsgTitle", "Redirect Restore");
                        }
                        else
                        {
                            msg = "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?";
                            sTitle = "Redirect Restore";
                        }
                        

                        // If chkRestorePermissionFile is ticked, this prompt is skipped and the
                        // files go to their original location. Otherwise Yes opens the folder
                        // dialog, No keeps the original location and Cancel returns. Cancelling
                        // the folder dialog after Yes leaves strRedirect empty and continues.
                        if (chkRestorePermissionFile.Checked == false)
                        {
                            System.Windows.Forms.DialogResult result = System.Windows.Forms.MessageBox.Show(msg, sTitle, System.Windows.Forms.MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
                            if (System.Windows.Forms.DialogResult.Yes == result)
                            {
                                if (System.Windows.Forms.DialogResult.OK == fldrRestore.ShowDialog())
                                {
                                    strRedirect = fldrRestore.SelectedPath;
                                    Manager.strVMBackupPath = strRedirect;
                                    Manager.sDPathNew = strRedirect;
                                    RegistryKey key = Registry.LocalMachine;
                                    // As in the VMware branch, the chosen folder is saved as
                                    // RestoreFolder, and a failed write is ignored.
                                    RegistryKey regkey = key.OpenSubKey("Software\\FennoVik, Inc.\\Remote Backup\\Settings", true);
                                    try
                                    {
                                        regkey.SetValue("RestoreFolder", strRedirect);
                                    }
                                    catch (Exception e1)
                                    {
                                    }
                                    if (strRedirect == "")
                                    {
                                        if (bLoadCustom)
                                        {
                                            lblRedirect.Text = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
                                        }
                                        else
                                        {
                                            lblRedirect.Text = "Restore to: Original Location";
                                        }
                                    }
                                    else if (strRedirect.Length > 40)
                                    {
                                        if (bLoadCustom)
                                        {
                                            lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect.Substring(0, 19) + "...";
                                            lblRedirect.ToolTipText = strRedirect;
                                            txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                        }
                                        else
                                        {
                                            lblRedirect.Text = "Restore to: " + strRedirect.Substring(0, 19) + "...";
                                            lblRedirect.ToolTipText = strRedirect;
                                            txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                        }
                                    }
                                    else
                                    {
                                        if (bLoadCustom)
                                        {
                                            lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect;
                                        }
                                        else
                                        {
                                            lblRedirect.Text = "Restore to: " + strRedirect;
                                        }
                                        txtRedirectLocation.Text = strRedirect;   
                                    }

                                }
                            }
                            else if (System.Windows.Forms.DialogResult.Cancel == result)
                            {
                                return;
                            }
                        }
    
                    }
                }

                // This warning appears only when a redirect is set, intPluginFiles is positive,
                // and no image, VMBackup or Hyperv entry is selected. For example, two SQL Server
                // items with "E:\Out" as the redirect show it, and No returns.
                if (sVM == false && sHV == false && strRedirect != "" && strRedirect != null && intPluginFiles > 0 && bBMRItemSelected == false)
                {
                    if (System.Windows.Forms.DialogResult.No == System.Windows.Forms.MessageBox.Show("Plugin Files(System State, Active Directory, SQL Server, Exchange Server, SharePoint) will always be restored to the Original Location. Do you wish to continue?.", "Plugin Restore", System.Windows.Forms.MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                    {
                        return;
                    }
                }

                // Both the 2010 and 2013 checks set the same flag, and only sVersion differs in
                // the message. 2010 is tested first, so if both report true the message says
                // "2010".
                bool bEx2010Serv = false;
                string sVersion = "";
                if (isExch2010())
                {
                    bEx2010Serv = true;
                    sVersion = "2010";
                }
                else if (isExch2013())
                {
                    bEx2010Serv = true;
                    sVersion = "2013";
                }

                // The PST offer needs both a ticked Exchange entry and a 2010 or 2013 server. If
                // no location is obtained (no redirect and a cancelled dialog), bExch2010Redirect
                // becomes false and the restore goes on instead of stopping.
                if (bExchItemSelected == true)
                {
                    if (bEx2010Serv == true)
                    {
                        string msg11 = "Exchange Server " + sVersion + " data can be restored to PST file format, instead of restoring back to Exchange Server." + "\n" +
                            "Select 'Yes' to restore selected mailboxes to PST format?" + "\n" + "Select 'No' to restore to Exchange Server";
                        string sTitle11 = "Restore to PST file?";
                        if (System.Windows.Forms.DialogResult.Yes == System.Windows.Forms.MessageBox.Show(msg11, sTitle11, System.Windows.Forms.MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {

                            if (strRedirect == "" || strRedirect == null)
                            {
                                if (System.Windows.Forms.DialogResult.OK == fldrRestore.ShowDialog())
                                {
                                    Exch2010RedirectLocation = fldrRestore.SelectedPath;

                                }
                                else
                                    Exch2010RedirectLocation = "";

                            }
                            else
                            {
                                Exch2010RedirectLocation = strRedirect;
                            }
                            // bExch2010Redirect is true only when a non-empty location was
                            // obtained. Exch2010RedirectLocation keeps whatever value was assigned
                            // above.
                            if (!string.IsNullOrEmpty(Exch2010RedirectLocation))
                            {
                                Manager.WriteLog("Exchange Redirect Location: " + Exch2010RedirectLocation, 0);
                                bExch2010Redirect = true;
                            }
                            else
                            {
                                bExch2010Redirect = false;
                            }
                        }
                        else
                        {
                            bExch2010Redirect = false;
                        }
                    }
                }

                // Subscribers are notified before the count is checked again and before the timer
                // starts.
                OnRestoreStarted(e);

                // cRestoreList.Count is tested again after OnRestoreStarted. bDoRestore is
                // assigned true just before it is tested.
                if (cRestoreList.Count > 0)
                {
                    cRestoreList.DownloadRetryCount = intDownloadRetryCount;
                   
                        bDoRestore = true;
                    

                    if (bDoRestore)
                    {
                        // Progress is reset and Exchange errors are cleared before the timer
                        // starts. Restore and List are disabled so another click cannot start a
                        // second run while tmrRestore is enabled.
                        InitializeProgress();
                        hasExchangeRestoreErrors = false;

                        btnRestore.Enabled = false;
                        btnList.Enabled = false;

                        tmrRestore.Enabled = true;
                    }

                }
            }
        }
        /// <summary>
        /// Selecting a node does nothing; only ticking a node changes the selection.
        /// </summary>
        private void tvwSelection_AfterSelect(object sender, TreeViewEventArgs e)
        {
            
        }
        /// <summary>
        /// Mirrors a tick or untick onto cRestoreList. Nodes with an ImageIndex from 6 to 11 carry
        /// a colRestore group in their Tag, and all entries of that group are added or removed. Any
        /// other node carries a single cRestore, which goes through the SharePoint, plugin, VM and
        /// NTFS handling. The wait cursor is set first, and each early return puts the saved cursor
        /// back.
        /// </summary>
        private void tvwSelection_AfterCheck(object sender, TreeViewEventArgs e)
        {
            int iNodeIndx = 0;
            int i = 0;
            System.Windows.Forms.Cursor oCursor = this.Cursor;
            this.Cursor = System.Windows.Forms.Cursors.WaitCursor;
            string sTemp = "0";
            DialogResult result;
            iNodeIndx = e.Node.ImageIndex;
            // For example, ImageIndex 8 takes the group path, while 5 or 12 takes the single-entry
            // path.
            if (iNodeIndx >= 6 && iNodeIndx < 12)
            {
                this.cColRest = (colRestore)e.Node.Tag;
                if (this.cColRest != null)
                {
                    for (i = 0; i < this.cColRest.Count; i++)
                    {
                        this.cRest = this.cColRest.EntryByIndex(i);
                        // Entries with no file name, or with RealRestore false, are skipped in
                        // both directions.
                        if (this.cRest.FileName != null && this.cRest.RealRestore == true)
                        {
                            string fn;
                            fn = this.cRest.FileName;
                            if (e.Node.Checked)
                            {
                                if (this.cRest.FileName != null)
                                {
                                    // The group path sets only the Exchange and image flags. It
                                    // does not change intPluginFiles, sVM or sHV, and it does not
                                    // run the NTFS matching.
                                    this.cRestoreList.Add(cRest);
                                    if (this.cRest.PlugIn == "Exchange Server")
                                    {
                                        bExchItemSelected = true;
                                    }
                                    if (this.cRest.PlugIn == "Full Image Backup")
                                    {
                                        bBMRItemSelected = true;
                                    }
                                    // FileCount and RestoreSize are read again after each add, so
                                    // the labels show running totals while the group loads.
                                    sTemp = this.cRestoreList.FileCount.ToString();
                                    AddStatus("Updating File Selection (" + sTemp + " Files)");
                                    this.lblFilesSelected.Text = sTemp;
                                    this.lblBytesSelected.Text = Manager.FileSize(this.cRestoreList.RestoreSize); 
                                    // fCheckArgs carries the entry's RcdID and the new state to
                                    // OnChecked subscribers, once for each entry.
                                    fCheckArgs.SetSelection(this.cRest.RcdID, true);
                                    OnChecked(fCheckArgs);
                                }
                            }

                            else
                            {
                                if (this.cRest.FileName != null)
                                {
                                    this.cRestoreList.Remove(this.cRest);
                                    // Flags are recomputed right after the removal, so
                                    // btnRestore_Click stops asking about kinds that are no longer
                                    // selected.
                                    ClearUnselectedKinds();
                                    sTemp = this.cRestoreList.FileCount.ToString();
                                    if (bLoadCustom)
                                    {
                                        sMsg1 = GetIniFileString(langfile, "restore", "Msg8", "Updating File Selection (");
                                        sMsg2 = " " + GetIniFileString(langfile, "restore", "Msg7", " Files)");
                                    }
                                    else
                                    {
                                        sMsg1 = "Updating File Selection (";
                                        sMsg2 = " Files)";

                                    }
                                    AddStatus(sMsg1 +sTemp + sMsg2);
                                    this.lblFilesSelected.Text = sTemp;
                                    this.lblBytesSelected.Text = Manager.FileSize(this.cRestoreList.RestoreSize); 
                                    fCheckArgs.SetSelection(this.cRest.RcdID, false);
                                    OnChecked(fCheckArgs);
                                }
                            }
                        }
                    }
                }
            }
            else
            {

                // The Tag is cast directly, so nodes outside the 6 to 11 range must carry a
                // cRestore.
                this.cRest = (cRestore)e.Node.Tag;
                if (this.cRest.FileName != null && this.cRest.RealRestore == true)
                {
                    string fn;
                    fn = this.cRest.FileName;
                    if (e.Node.Checked)
                    {
                        if (this.cRest.FileName != null)
                        {
                            // A SharePoint entry needs StsAdm.exe. If Manager reports that
                            // SharePoint is not installed, the user picks a folder, and StsAdmTool
                            // is set only if that folder contains StsAdm.exe. If StsAdmTool is
                            // still empty afterwards, the node is unticked and the handler
                            // returns.
                            if (this.cRest.PlugIn == "SharePoint")
                            {
                                if (Manager.isSharePointInstalled() == false)
                                {
                                    System.Windows.Forms.MessageBox.Show("SharePoint has to be installed on the local machine for this restore to work, Please click on ok and select the folder that has the StsAdm tool", "SharePoint", System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Stop);
                                    this.fldrRestore.ShowDialog();

                                    string sTempStsAdmToolPath = this.fldrRestore.SelectedPath;
                                    if (File.Exists(Manager.AppendBS(sTempStsAdmToolPath) + "StsAdm.exe") == true)
                                        Manager.StsAdmTool = Manager.AppendBS(sTempStsAdmToolPath) + "StsAdm.exe";
                                    else
                                        System.Windows.Forms.MessageBox.Show("Selected Folder doesn't have the StsAdm tool", "SharePoint", System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Stop);
                                }
                                if (Manager.StsAdmTool != null && Manager.StsAdmTool != "")
                                {

                                    //For Site Collection
                                    string sInstanceFolder = System.IO.Path.GetDirectoryName(cRest.FileName);
                                    // When the folder name returned for the file's directory is
                                    // "Site Collections", the entry is counted as a plugin file
                                    // without further questions. Any other SharePoint entry gets
                                    // the overwrite-or-new prompt.
                                    string sType = Manager.GetUpOneFolderLevel(sInstanceFolder);
                                    if (sType == "Site Collections")
                                    {
                                        intPluginFiles++;
                                    }
                                    else
                                    {
                                        result = System.Windows.Forms.MessageBox.Show("Do you wish to restore the contents and settings of SharePoint to their original location? \r\n " +
                                                                                        "Select Yes to Overwrite. \r\n " +
                                                                                        "Select No to restore the contents and settings to a new server.",
                                                                                        "SharePoint Restore - Overwrite or New",
                                                                                        MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
                                        // No opens SpRedirectRestore, and cancelling that dialog
                                        // unticks the node. Yes keeps SPNewRestore false and
                                        // counts the entry, while Cancel unticks the node and
                                        // returns.
                                        if (result == DialogResult.No)
                                        {
                                            SpRedirectRestore newSPRestoreDlg = new SpRedirectRestore();
                                            newSPRestoreDlg.ShowDialog();
                                            if (newSPRestoreDlg.bCancalled == true)
                                            {
                                                Manager.SPNewRestore = false;
                                                // Setting Checked to false raises AfterCheck again
                                                // for the unchecked state before this call returns.
                                                e.Node.Checked = false;
                                                this.Cursor = oCursor;
                                                return;
                                            }
                                            else
                                                intPluginFiles++;

                                        }
                                        else if (result == DialogResult.Cancel)
                                        {
                                            Manager.SPNewRestore = false;
                                            e.Node.Checked = false;
                                            this.Cursor = oCursor;
                                            return;
                                        }
                                        else
                                        {
                                            Manager.SPNewRestore = false;
                                            intPluginFiles++;

                                        }
                                    }
                                }
                                else
                                {
                                    // The node is unticked because no StsAdm tool path is
                                    // available.
                                    e.Node.Checked = false;
                                    this.Cursor = oCursor;
                                    return;
                                }
                            }
                            else
                            {
                                // Any non-empty PlugIn counts toward intPluginFiles. The untick
                                // path subtracts one for the same condition, so the count follows
                                // the plugin entries selected one node at a time.
                                if (this.cRest.PlugIn != null && this.cRest.PlugIn != "")
                                    intPluginFiles++;


                            }
                            // This comparison ignores case, while the group path requires the
                            // exact text "Full Image Backup".
                            if (this.cRest.PlugIn != null && this.cRest.PlugIn.ToUpper() == "FULL IMAGE BACKUP")
                            {
                                bBMRItemSelected = true;
                            }
                            // VMBackup and Hyperv entries set sVM and sHV, and either one
                            // suppresses the plugin warning in btnRestore_Click.
                            if (this.cRest.PatchName == "VMBackup")
                            {
                                sVM = true;
                            }
                            else if (this.cRest.PatchName == "Hyperv")
                            {
                                sHV = true;
                            }

                            this.cRestoreList.Add(cRest);
                            sTemp = this.cRestoreList.FileCount.ToString();
                            if (cTmpColRest != null && cTmpColRest.Count > 0)
                            {
                                #region NTFS Restoration
                                String tempp1 = "";
                                for (int j = 0; j < cTmpColRest.Count; j++)
                                {

                                    Manager.WriteLog("Count after check3 - " + cTmpColRest.Count, 3);
                                    this.cNTFSRest = cTmpColRest.EntryByIndex(j);
                                    tempp1 = this.cNTFSRest.FileName;
                                    Manager.WriteLog("sTemp - " + tempp1, 7);
                                    tempp1 = tempp1.Substring(tempp1.LastIndexOf("p@") + 2);
                                    tempp1 = tempp1.Replace("_", "\\");
                                    tempp1 = tempp1.Replace("@", ":");
                                    tempp1 = tempp1.Replace(".txt", "");
                                    string sTest = this.cRest.FileName;
                                    Manager.WriteLog("sTest => " + sTest, 7);
                                    sTest = sTest.Substring(0, sTest.LastIndexOf("\\"));
                                    if (sTest == tempp1)
                                    {
                                        // With chkShowPermission unticked, a path match also needs
                                        // an equal SubFolder. With it ticked, every path match is
                                        // taken.
                                        if (!chkShowPermission.Checked)
                                        {
                                            if (this.cRest.SubFolder == this.cNTFSRest.SubFolder)
                                            {
                                                this.cRestoreList.Add(this.cNTFSRest);
                                                Manager.WriteLog("File included - " + this.cNTFSRest.FileName + "-" + this.cNTFSRest.DateStamp, 3);
                                                // Matched entries move out of cTmpColRest, so the
                                                // same entry is not added twice on a later tick.
                                                cTmpColRest.Remove(this.cNTFSRest);
                                                // Remove shifts the later entries down by one, so j
                                                // is stepped back to visit the entry that now sits
                                                // at the same index.
                                                j--;
                                            }
                                        }
                                        else
                                        {
                                            this.cRestoreList.Add(this.cNTFSRest);
                                            Manager.WriteLog("File included - " + this.cNTFSRest.FileName + "-" + this.cNTFSRest.DateStamp, 3);
                                            cTmpColRest.Remove(this.cNTFSRest);
                                            j--;
                                        }
                                    }

                                }
                                #endregion
                            }

                            if (bLoadCustom)
                            {
                                sMsg1 = GetIniFileString(langfile, "restore", "Msg8", "Updating File Selection (");
                                sMsg2 = " " + GetIniFileString(langfile, "restore", "Msg7", " Files)");
                            }
                            else
                            {
                                sMsg1 = "Updating File Selection (";
                                sMsg2 = " Files)";

                            }
                            // sTemp was read right after adding the ticked file, so the matched
                            // entries added since are not in this status line but do appear in the
                            // final one.
                            AddStatus(sMsg1 + sTemp + sMsg2);
                            this.lblFilesSelected.Text = sTemp;
                            this.lblBytesSelected.Text = Manager.FileSize(this.cRestoreList.RestoreSize); 
                            fCheckArgs.SetSelection(this.cRest.RcdID, true);
                            OnChecked(fCheckArgs);

                        }

                    }
                    else
                    {
                        // The untick path removes the entry, recomputes the kind flags and takes
                        // one off intPluginFiles for a plugin entry.
                        if (this.cRest.FileName != null)
                        {
                            this.cRestoreList.Remove(this.cRest);
                            ClearUnselectedKinds();
                            sTemp = this.cRestoreList.FileCount.ToString();
                            if (bLoadCustom)
                            {
                                sMsg1 = GetIniFileString(langfile, "restore", "Msg8", "Updating File Selection (");
                                sMsg2 = " " + GetIniFileString(langfile, "restore", "Msg7", " Files)");
                            }
                            else
                            {
                                sMsg1 = "Updating File Selection (";
                                sMsg2 = " Files)";

                            }
                            AddStatus(sMsg1 + sTemp + sMsg2);
                            this.lblFilesSelected.Text = sTemp;
                            this.lblBytesSelected.Text = Manager.FileSize(this.cRestoreList.RestoreSize); 
                            AddStatus(sMsg1 + this.cRestoreList.FileCount.ToString() + sMsg2);
                            if (this.cRest.PlugIn != null && this.cRest.PlugIn != "")
                                intPluginFiles -= 1;
                            fCheckArgs.SetSelection(this.cRest.RcdID, false);
                            OnChecked(fCheckArgs);
                        }
                    }
                }

            }
            // CheckChildren and CheckParent change the Checked state of other nodes, which raises
            // AfterCheck for them. While bLoading is true those nested calls still update
            // cRestoreList for their own node but do not spread any further. Both branches call
            // the same pair.
            if (bLoading == false)
            {
                bLoading = true;
                if (e.Node.Checked)
                {
                    CheckChildren(e.Node);
                    CheckParent(e.Node);
                }
                else
                {
                    CheckChildren(e.Node);
                    CheckParent(e.Node);
                }
                bLoading = false;
            }

            // The saved cursor is put back before the closing status line, which reports the final
            // FileCount.
            this.Cursor = oCursor;
            if (bLoadCustom)
            {
                sMsg1 = GetIniFileString(langfile, "restore", "Msg6", "File Selection Complete (");
                sMsg2 = " " + GetIniFileString(langfile, "restore", "Msg7", " Files)");
            }
            else
            {
                sMsg1 = "File Selection Complete (";
                sMsg2 = " Files)";

            }
            AddStatus(sMsg1 + this.cRestoreList.FileCount.ToString() + sMsg2);
        }

        // Clears the flags that btnRestore_Click reads for image, Exchange, VMware and Hyper-V items once no item
        // of that kind is left in the selection.
        private void ClearUnselectedKinds()
        {
            // &= can only lower a flag, never raise one. For example, if bExchItemSelected is true
            // and no remaining entry has PlugIn "Exchange Server", bExch stays false and the flag
            // drops; if one remains, the flag is left as it was. The image check ignores case, as
            // in AfterCheck.
            bool bBMR = false, bExch = false, bVMware = false, bHyperV = false;
            for (int k = 0; k < this.cRestoreList.Count; k++)
            {
                cRestore c = this.cRestoreList.EntryByIndex(k);
                bBMR |= c.PlugIn != null && c.PlugIn.ToUpper() == "FULL IMAGE BACKUP";
                bExch |= c.PlugIn == "Exchange Server";
                bVMware |= c.PatchName == "VMBackup";
                bHyperV |= c.PatchName == "Hyperv";
            }
            bBMRItemSelected &= bBMR;
            bExchItemSelected &= bExch;
            sVM &= bVMware;
            sHV &= bHyperV;
        }

        /// <summary>
        /// Clears the tree, the selection, both labels and both progress lists. strRedirect, the
        /// kind flags and intPluginFiles are left as they are.
        /// </summary>
        private void btnAdd_Click(object sender, System.EventArgs e)
        {
            tvwSelection.Nodes.Clear();
            cRestoreList.Clear();
            lblFilesSelected.Text = "";
            lblBytesSelected.Text = "";
            EProgressGLList.Items.Clear();
            RProgressGLList.Items.Clear();

        }

        /// <summary>
        /// Sets only the shared cancel flag in Manager; the restore timer is not touched here.
        /// </summary>
        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            Manager.ProcessCancelled = true;
        }

        /// <summary>
        /// The label, the action label and btnChange all lead to the same UpdateRestoreLocation.
        /// </summary>
        private void lblRedirect_Click(object sender, System.EventArgs e)
        {
            UpdateRestoreLocation();
        }

        private void lblRedirectAction_Click(object sender, System.EventArgs e)
        {
            UpdateRestoreLocation();
        }

        /// <summary>
        /// Clicking the progress list does nothing.
        /// </summary>
        private void ProgressGLList_Click(object sender, System.EventArgs e)
        {
        }

       

        private void btnChange_Click(object sender, System.EventArgs e)
        {
            UpdateRestoreLocation();
        }

    }
}
