/*
 * Restores the Exchange items queued in cRestoreList from a staging folder under Manager.RefPath
 * back to an Exchange server, reporting progress through AddThreadStatus on the UI thread. Both
 * RestoreExchange overloads read connection and option values from one registry key, open an
 * ExchangeBackup.Session if it is not already open, then take queued items one at a time until
 * ExchangeList yields none. Paths under Exchange Server\Public Folders go through the blocking
 * startRestore; all other paths go through initiateRestore followed by polling. Each item gets a
 * status line, a result in cRestoreList and removal from the queue, and the staging folders of
 * fully restored items are deleted at the end. Both overloads share the fields
 * hasExchangeRestoreErrors and bExchRestoreinProgress: the first is set from a local psBlocked
 * flag, and the second is cleared on both the normal and the cancel exit.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Collections;
using System.IO;
using System.Threading;
using Microsoft.Win32;
using System.Management;
using System.ServiceProcess;
using System.Security.Principal;
namespace Restore.UIControls
{
    public partial class RestoreUIControl : System.Windows.Forms.UserControl
    {
        #region Restore Exchange Objects

        /// <summary>
        /// Creates its own session for this run and never reads the state argument. Unlike the
        /// other overload, it reads an optional 64Bit value; when that value is true, a successful
        /// restore counts as success even if RestoreRecoverableError is set. On login failure it
        /// records item names for deletion and then waits ten seconds.
        /// </summary>
        private void RestoreExchange(Object state)
        {
            ArrayList list;
            // Collects the paths to delete at the end. It is seeded with a single space so it is
            // never empty, and the deletion loop skips that entry.
            ArrayList delList = new ArrayList();
            string Domain = null;
            string fqdn = null;
            string User = null;
            string Password = null;
            // These values are the defaults kept when a registry read fails: method "1" selects
            // StringDecrypt, and overwrite stays false.
            string method = "1";
            string strOverwrite = "false";
            bool overwrite = false;    
            bool psBlocked = false;
            bool bUpdateFailure = false;
            bool bIs64Bit = false;
            // The session is new for each call, so whether it opens depends only on the Open call
            // below.
            ExchangeBackup.Session rbexch = new ExchangeBackup.Session();

            delList.Add(" ");
            // With nothing queued, the registry read, session and deletion work are all skipped.
            // psBlocked stays false, so hasExchangeRestoreErrors ends false.
            if (cRestoreList.ExchRestoreCount() > 0)
            {
                RegistryKey remoteHive = Registry.LocalMachine;
                // OpenSubKey returns null when the key is absent. The first GetValue then throws,
                // and the empty catch leaves every setting at its default, so Open receives null
                // server, domain and credentials.
                RegistryKey subKey = remoteHive.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server");
                // Values are read in order, and one throw ends all later reads, because GetValue
                // returns null for a missing name and ToString on null throws. For example, a
                // missing EncryptionMethod leaves User and Password null and overwrite false, even
                // when RestoreOverwrite is set.
                try
                {
                    Domain = subKey.GetValue("Domain").ToString();
                    fqdn = subKey.GetValue("FQDN").ToString();
                    method = subKey.GetValue("EncryptionMethod").ToString();
                    // EncryptionMethod "1" selects StringDecrypt; any other value selects
                    // DecryptString, for both the user name and the password.
                    if (method == "1")
                    {
                        User = StringDecrypt(subKey.GetValue("Username").ToString());
                        Password = StringDecrypt(subKey.GetValue("Password").ToString());
                    }
                    else
                    {
                        User = DecryptString(subKey.GetValue("Username").ToString());
                        Password = DecryptString(subKey.GetValue("Password").ToString());
                    }
                    // The 64Bit value has its own try, so a missing or unreadable entry only
                    // leaves bIs64Bit false and does not stop RestoreOverwrite from being read.
                    try
                    {
                        string is64Bit = subKey.GetValue("64Bit").ToString();
                        // The comparison ignores case, so "True" and "TRUE" both count; any other
                        // text leaves the flag false.
                        if (is64Bit.ToLower() == "true")
                        {
                            bIs64Bit = true;
                        }
                    }
                    catch (Exception Exp)
                    {
                    }

                    strOverwrite = subKey.GetValue("RestoreOverwrite").ToString();
                    // Only the text "true", in any case, turns overwrite on. The flag is passed
                    // unchanged to the restore call for every item.
                    if (strOverwrite.ToLower() == "true")
                    {
                        overwrite = true;
                    }
                }
                catch (Exception Exp)
                {
                }
                try
                {
                    // Open runs only when the session is not already open, and its status line is
                    // shown first.
                    if (!rbexch.IsOpened)
                    {
                        UpdateStatus updateDelegate1 = new UpdateStatus(AddThreadStatus);
                        // Control.Invoke runs AddThreadStatus on the thread that owns this control
                        // and blocks until it returns, so the status display is only touched from
                        // that thread.
                        this.Invoke(updateDelegate1, new object[] { "Connecting to Exchange Server" });
                        rbexch.Open(fqdn, Domain, User, Password);
                    }
                }
                catch (Exception e)
                {
                    // A throw from Open is logged and shown but not rethrown. If the session is
                    // still not open, the IsOpened check below sends every queued item to the
                    // login-failure branch, which shows a second error line.
                    Manager.WriteLog("\n Error: " + e.Message, 0);
                    UpdateStatus updateDelegate1 = new UpdateStatus(AddThreadStatus);
                    this.Invoke(updateDelegate1, new object[] { "Error: " + e.Message });
                    hasExchangeRestoreErrors = true;
                    psBlocked = true;
                }
                // Whether the session is open decides the path: an open session restores the queue
                // item by item, otherwise every queued item is failed together.
                if (rbexch.IsOpened)
                {
                    list = cRestoreList.ExchangeList;
                    // The enumerator is rebuilt after each item because the loop body removes that
                    // item from the list, which would invalidate an enumerator over it. Each pass
                    // therefore takes the first remaining item. The loop ends only when
                    // ExchangeList yields nothing, which is why every outcome below calls
                    // RemoveExchangeItem.
                    IEnumerator listEnumerator = list.GetEnumerator();
                    while (listEnumerator.MoveNext())
                    {
                        string restoreItem = (string)listEnumerator.Current;
                        Manager.WriteLog("Restore Exchange Item " + restoreItem, 0);
                        // If restoreItem is a rooted path, Path.Combine returns it unchanged and
                        // the RefPath prefix is dropped.
                        string itemRestorePath = System.IO.Path.Combine(Manager.AppendBS(Manager.RefPath) + "Exchange Server", restoreItem);
                        {
                            Manager.WriteLog("Restoring Exchange Objects: " + restoreItem, 0);
                            UpdateStatus updateDelegate1 = new UpdateStatus(AddThreadStatus);
                            this.Invoke(updateDelegate1, new object[] { "Updating " + restoreItem });
                            try
                            {
                                // This case-sensitive substring test chooses how the item is
                                // restored: paths under Exchange Server\Public Folders use the
                                // blocking startRestore, all others the background initiateRestore
                                // with polling. A differently cased folder name takes the polling
                                // branch.
                                if (itemRestorePath.Contains(@"Exchange Server\Public Folders"))
                                {

                                    // A false return is a hard failure. The item is logged, shown
                                    // and removed, but no result is written through
                                    // UpdateExchItems, and the session's error fields are left as
                                    // they are.
                                    if (!rbexch.startRestore(itemRestorePath, overwrite))
                                    {
                                        UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                        this.Invoke(updateDelegate, new object[] { "Update Failed, " + restoreItem });
                                        Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + rbexch.RestoreErrorMessage, 0);
                                        cRestoreList.RemoveExchangeItem(restoreItem);
                                        psBlocked = true;
                                        hasExchangeRestoreErrors = true;
                                    }
                                    else if (rbexch.hasRestoreErrors)
                                    {
                                        // startRestore returned true but the session flagged an
                                        // error. This file pairs status 5 with failure texts and
                                        // status 4 with success texts.
                                        UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                        this.Invoke(updateDelegate, new object[] { "Update Failed, " + restoreItem });
                                        cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + rbexch.RestoreErrorMessage, 5);
                                        cRestoreList.RemoveExchangeItem(restoreItem);
                                        Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + rbexch.RestoreErrorMessage, 0);
                                        psBlocked = true;
                                        // Resetting the message and flag on the shared session
                                        // keeps this error from being reported again for the next
                                        // item.
                                        rbexch.RestoreErrorMessage = "";
                                        rbexch.hasRestoreErrors = false;
                                        hasExchangeRestoreErrors = true;
                                    }
                                    else
                                    {
                                        // On a 64-bit setup the recoverable error is not checked
                                        // and the item counts as restored. Otherwise a non-empty
                                        // RestoreRecoverableError fails the item.
                                        if (!bIs64Bit)
                                        {
                                            if ((rbexch.RestoreRecoverableError != null) && (rbexch.RestoreRecoverableError != ""))
                                            {
                                                UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                                this.Invoke(updateDelegate, new object[] { "Update Failed, " + restoreItem });
                                                cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + rbexch.RestoreErrorMessage, 5);
                                                cRestoreList.RemoveExchangeItem(restoreItem);
                                                Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + rbexch.RestoreErrorMessage, 0);
                                                psBlocked = true;
                                                rbexch.RestoreErrorMessage = "";
                                                rbexch.hasRestoreErrors = false;
                                                // The recoverable error is cleared along with the
                                                // hard error so the next item, which uses the same
                                                // session, does not inherit it.
                                                rbexch.RestoreRecoverableError = null;
                                                hasExchangeRestoreErrors = true;
                                            }
                                            else
                                            {
                                                UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                                this.Invoke(updateDelegate, new object[] { "Update Successful, " + restoreItem });
                                                // On success the item is removed before its result
                                                // is written, and its staging folder is then queued
                                                // for deletion.
                                                cRestoreList.RemoveExchangeItem(restoreItem);
                                                cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Finished Successfully.", 4);
                                                try
                                                {
                                                    // Contains keeps each path in delList only once,
                                                    // even if the same item is restored again later in
                                                    // the run.
                                                    if (delList.Count > 0)
                                                    {
                                                        if (!delList.Contains(itemRestorePath))
                                                        {
                                                            delList.Add(itemRestorePath);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        delList.Add(itemRestorePath);
                                                    }
                                                }
                                                catch (Exception Exp)
                                                {
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // This is the 64-bit success path. It is reached
                                            // whenever startRestore returned true and no hard
                                            // error was flagged.
                                            UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                            this.Invoke(updateDelegate, new object[] { "Update Successful, " + restoreItem });
                                            cRestoreList.RemoveExchangeItem(restoreItem);
                                            cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Finished Successfully.", 4);
                                            try
                                            {
                                                if (delList.Count > 0)
                                                {
                                                    if (!delList.Contains(itemRestorePath))
                                                    {
                                                        delList.Add(itemRestorePath);
                                                    }
                                                }
                                                else
                                                {
                                                    delList.Add(itemRestorePath);
                                                }
                                            }
                                            catch (Exception Exp)
                                            {
                                            }
                                        }
                                    }

                                }
                                else
                                {
                                    // bUpdateFailure is reset for each item. It records that a
                                    // failure was already reported while polling, so the check
                                    // after the loop does not report it again.
                                    bUpdateFailure = false;
                                    // initiateRestore only starts the work. The outcome is read
                                    // afterwards from isRestoreRunning, hasRestoreErrors and
                                    // isRestoreSuccess.
                                    rbexch.initiateRestore(itemRestorePath, overwrite);
                                    
                                    // This polling loop has no sleep. Each pass checks for a
                                    // cancel request and for a newly flagged error until the
                                    // session reports that the restore has stopped.
                                    while (rbexch.isRestoreRunning)
                                    {
                                        // On cancel the method returns at once. The current item
                                        // is not removed here, no folders are deleted and
                                        // hasExchangeRestoreErrors is not recomputed, but
                                        // bExchRestoreinProgress is still cleared.
                                        if (Manager.ProcessCancelled)
                                        {
                                            updateDelegate1 = new UpdateStatus(AddThreadStatus);
                                            this.Invoke(updateDelegate1, new object[] { "Restore Cancelled" });
                                            bExchRestoreinProgress = false;
                                            return;
                                        }
                                        // An error flagged during the restore is reported as soon
                                        // as it is seen. The flag and message are reset so the
                                        // next poll does not report it again, while the loop keeps
                                        // waiting for the restore to stop.
                                        if (rbexch.hasRestoreErrors == true)
                                        {
                                            cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + rbexch.RestoreErrorMessage, 5);
                                            UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                            this.Invoke(updateDelegate, new object[] { "Update Failed, " + restoreItem });
                                            cRestoreList.RemoveExchangeItem(restoreItem);
                                            Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + rbexch.RestoreErrorMessage, 0);
                                            psBlocked = true;
                                            rbexch.RestoreErrorMessage = "";
                                            rbexch.hasRestoreErrors = false;
                                            bUpdateFailure = true;
                                            hasExchangeRestoreErrors = true;
                                        }
                                    }
                                    // After the restore stops, isRestoreSuccess decides the
                                    // result. It can be true even after an error was reported
                                    // during polling; the item then also receives a success or
                                    // partial-failure result after its failure.
                                    if (rbexch.isRestoreSuccess == true)
                                    {
                                        if (!bIs64Bit)
                                        {
                                            // On a non-64-bit setup, a non-empty recoverable error
                                            // turns success into a partial failure. It is written
                                            // with the recoverable error text and status 5, and
                                            // the staging folder is kept.
                                            if ((rbexch.RestoreRecoverableError != null) && (rbexch.RestoreRecoverableError != ""))
                                            {
                                                cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Partially Failed, Path(" + restoreItem + ") Reason: " + rbexch.RestoreRecoverableError, 5);
                                                UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                                this.Invoke(updateDelegate, new object[] { "Update Failed, " + restoreItem });
                                                cRestoreList.RemoveExchangeItem(restoreItem);
                                                Manager.WriteLog("Exchange Server Folder Restore Partially Failed, Path(" + restoreItem + ") Reason: " + rbexch.RestoreRecoverableError, 0);
                                                psBlocked = true;
                                                rbexch.RestoreErrorMessage = "";
                                                rbexch.hasRestoreErrors = false;
                                                rbexch.RestoreRecoverableError = null;
                                                bUpdateFailure = true;
                                                hasExchangeRestoreErrors = true;
                                            }
                                            else
                                            {
                                                // Only a clean success queues the staging folder for
                                                // deletion, so partially failed and failed items
                                                // keep their staged data.
                                                UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                                this.Invoke(updateDelegate, new object[] { "Update Successful, " + restoreItem });
                                                cRestoreList.RemoveExchangeItem(restoreItem);
                                                cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Finished Successfully.", 4);
                                                try
                                                {
                                                    if (delList.Count > 0)
                                                    {
                                                        if (!delList.Contains(itemRestorePath))
                                                        {
                                                            delList.Add(itemRestorePath);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        delList.Add(itemRestorePath);
                                                    }
                                                }
                                                catch (Exception Exp)
                                                {
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // 64-bit setups skip the recoverable-error check here
                                            // as well.
                                            UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                            this.Invoke(updateDelegate, new object[] { "Update Successful, " + restoreItem });
                                            cRestoreList.RemoveExchangeItem(restoreItem);
                                            cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Finished Successfully.", 4);
                                            try
                                            {
                                                if (delList.Count > 0)
                                                {
                                                    if (!delList.Contains(itemRestorePath))
                                                    {
                                                        delList.Add(itemRestorePath);
                                                    }
                                                }
                                                else
                                                {
                                                    delList.Add(itemRestorePath);
                                                }
                                            }
                                            catch (Exception Exp)
                                            {
                                            }
                                        }
                                       
                                    }
                                    else
                                    {
                                        // This branch covers a failed restore where nothing was
                                        // flagged during polling. It still gets a failure result,
                                        // logged as Not Reported, so a silent failure is not lost.
                                        if (bUpdateFailure == false)
                                        {
                                            cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + rbexch.RestoreErrorMessage, 5);
                                            UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                            this.Invoke(updateDelegate, new object[] { "Update Failed, " + restoreItem });
                                            cRestoreList.RemoveExchangeItem(restoreItem);
                                            Manager.WriteLog("Exchange Server Folder Restore Failed(Not Reported), Path(" + restoreItem + ") Reason: " + rbexch.RestoreErrorMessage, 0);
                                            psBlocked = true;
                                            rbexch.RestoreErrorMessage = "";
                                            rbexch.hasRestoreErrors = false;
                                            hasExchangeRestoreErrors = true;
                                        }
                                    }
                                }
                            }
                            catch (Exception Exceps)
                            {
                                // An exception from any restore or status call is handled per
                                // item. The item is removed so the queue still shrinks, and the
                                // loop moves on to the next item.
                                cRestoreList.RemoveExchangeItem(restoreItem);
                                updateDelegate1 = new UpdateStatus(AddThreadStatus);
                                this.Invoke(updateDelegate1, new object[] { "Error in Updating Exchange Objects,Error: " + Exceps.Message });
                                psBlocked = true;
                                hasExchangeRestoreErrors = true;
                            }
                        }

                        // The list and enumerator are fetched again so the next MoveNext starts at
                        // the head of the items that remain.
                        list = cRestoreList.ExchangeList;
                        listEnumerator = list.GetEnumerator();
                    }

                }
                else
                {
                     // The session is not open, so the whole queue is failed with a login-failure
                     // result. SessionError is shown here; if Open threw, its message was already
                     // shown above.
                     Manager.WriteLog("\n Error: " + rbexch.SessionError, 0);
                    UpdateStatus updateDelegate1 = new UpdateStatus(AddThreadStatus);
                    this.Invoke(updateDelegate1, new object[] { "Error: " + rbexch.SessionError });
                    psBlocked = true;
                    
                    list = cRestoreList.ExchangeList;
                    // Each remaining entry gets status 5 and is removed. Its item name, rather
                    // than a full staging path, is added to delList.
                    IEnumerator failedEnumerator = list.GetEnumerator();
                    while (failedEnumerator.MoveNext())
                    {
                        string lst = (string)failedEnumerator.Current;
                        cRestoreList.UpdateExchItems(lst, "Exchange Server Login Failed", 5);
                        cRestoreList.RemoveExchangeItem(lst);
                        if (delList.Count > 0)
                        {
                            if (!delList.Contains(lst))
                            {
                                delList.Add(lst);
                            }
                        }
                        else
                        {
                            delList.Add(lst);
                        }
                    }
                    // The method waits ten seconds after a login failure before it deletes folders
                    // and returns.
                    Thread.Sleep(10000);
                }
                // Directory.Delete without the recursive flag removes only an empty directory. A
                // non-empty or missing one throws, and the empty catch skips it, so one failed
                // delete does not stop the rest.
                foreach (string Path in delList)
                {
                    try
                    {
                        Manager.WriteLog("Delete Item: " + Path, 0);
                        // This skips the seed entry. A relative entry, such as a bare item name,
                        // is resolved against the process's current directory.
                        if (Path != " ")
                            Directory.Delete(Path);
                    }
                    catch (Exception Exp)
                    {
                    }

                }
            }
            // The final error flag comes only from psBlocked and replaces any value set earlier in
            // this call. Every branch that sets hasExchangeRestoreErrors to true also sets
            // psBlocked, so the two agree.
            if(psBlocked==true)
            {
                hasExchangeRestoreErrors = true;
            }
            else
            {
                hasExchangeRestoreErrors = false;
            }
           
            // This flag is cleared last, after the deletions and after the error flag is set.
            bExchRestoreinProgress = false;
        }
        /// <summary>
        /// Follows the same flow as the other overload, but on a session the caller supplies; this
        /// method does not close it. It reads no 64Bit value, so the recoverable-error check always
        /// applies. It also clears RestoreRecoverableError whenever it resets the session's other
        /// error fields. On login failure it fails the whole queue with bulk calls and does not
        /// wait.
        /// </summary>
        private void RestoreExchange(ExchangeBackup.Session exchBackup)
        {
            ArrayList list;
            ArrayList delList = new ArrayList();
            string Domain = null;
            string fqdn = null;
            string User = null;
            string Password = null;
            string method = "1";
            string strOverwrite = "false";
            bool overwrite = false;
            bool psBlocked = false;
            bool bUpdateFailure = false;

            // The space seed works as in the other overload, and the deletion loop skips it.
            delList.Add(" ");
            if (cRestoreList.ExchRestoreCount() > 0)
            {
                RegistryKey remoteHive = Registry.LocalMachine;
                // Same registry key and read order as the other overload: a missing value stops
                // the later reads and leaves their defaults in place.
                RegistryKey subKey = remoteHive.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server");
                try
                {
                    Domain = subKey.GetValue("Domain").ToString();
                    fqdn = subKey.GetValue("FQDN").ToString();
                    method = subKey.GetValue("EncryptionMethod").ToString();
                    if (method == "1")
                    {
                        User = StringDecrypt(subKey.GetValue("Username").ToString());
                        Password = StringDecrypt(subKey.GetValue("Password").ToString());
                    }
                    else
                    {
                        User = DecryptString(subKey.GetValue("Username").ToString());
                        Password = DecryptString(subKey.GetValue("Password").ToString());
                    }

                    strOverwrite = subKey.GetValue("RestoreOverwrite").ToString();
                    if (strOverwrite.ToLower() == "true")
                    {
                        overwrite = true;
                    }
                }
                catch (Exception Exp)
                {
                }
                try
                {
                    // A session the caller has already opened is reused as it is, with no
                    // reconnect and without the credentials just read.
                    if (!exchBackup.IsOpened)
                    {
                        UpdateStatus updateDelegate1 = new UpdateStatus(AddThreadStatus);
                        this.Invoke(updateDelegate1, new object[] { "Connecting to Exchange Server" });
                        exchBackup.Open(fqdn, Domain, User, Password);
                    }
                }
                catch (Exception e)
                {
                    // The failure is logged and shown, and psBlocked marks the run as failed. The
                    // login-failure branch below then handles the queue if the session is still
                    // closed.
                    Manager.WriteLog("\n Error: " + e.Message, 0);
                    UpdateStatus updateDelegate1 = new UpdateStatus(AddThreadStatus);
                    this.Invoke(updateDelegate1, new object[] { "Error: " + e.Message });
                    hasExchangeRestoreErrors = true;
                    psBlocked = true;
                }
                if (exchBackup.IsOpened)
                {
                    list = cRestoreList.ExchangeList;
                    // The enumerator is rebuilt after each item, as in the other overload, so each
                    // pass takes the first remaining item. The loop depends on every outcome
                    // removing that item.
                    IEnumerator listEnumerator = list.GetEnumerator();
                    while (listEnumerator.MoveNext())
                    {
                        string restoreItem = (string)listEnumerator.Current;
                        Manager.WriteLog("Restore Exchange Item " + restoreItem, 0);
                        // If restoreItem is rooted, Path.Combine returns it unchanged and drops
                        // the RefPath prefix.
                        string itemRestorePath = System.IO.Path.Combine(Manager.AppendBS(Manager.RefPath) + "Exchange Server", restoreItem);
                        {
                            Manager.WriteLog("Restoring Exchange Objects: " + restoreItem, 0);
                            UpdateStatus updateDelegate1 = new UpdateStatus(AddThreadStatus);
                            this.Invoke(updateDelegate1, new object[] { "Updating " + restoreItem });
                            try
                            {
                                {

                                    // The same case-sensitive test chooses between the blocking
                                    // restore and the polled restore.
                                    if (itemRestorePath.Contains(@"Exchange Server\Public Folders"))
                                    {

                                        // A false return is logged, shown and the item removed,
                                        // without a result written through UpdateExchItems.
                                        if (!exchBackup.startRestore(itemRestorePath, overwrite))
                                        {
                                            UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                            this.Invoke(updateDelegate, new object[] { "Update Failed, " + restoreItem });
                                            Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                            cRestoreList.RemoveExchangeItem(restoreItem);
                                            psBlocked = true;
                                            hasExchangeRestoreErrors = true;
                                        }
                                        else if (exchBackup.hasRestoreErrors)
                                        {
                                            UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                            this.Invoke(updateDelegate, new object[] { "Update Failed, " + restoreItem });
                                            cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + exchBackup.RestoreErrorMessage, 5);
                                            cRestoreList.RemoveExchangeItem(restoreItem);
                                            Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                            psBlocked = true;
                                            // All three error fields are reset, including the
                                            // recoverable one, so stale values cannot fail the
                                            // next item on the shared session.
                                            exchBackup.RestoreErrorMessage = "";
                                            exchBackup.hasRestoreErrors = false;
                                            exchBackup.RestoreRecoverableError = null;
                                            hasExchangeRestoreErrors = true;
                                        }
                                        else
                                        {
                                            // There is no 64-bit exemption here: any non-empty
                                            // recoverable error fails a Public Folders item even
                                            // though startRestore succeeded.
                                            if ((exchBackup.RestoreRecoverableError != null) && (exchBackup.RestoreRecoverableError != ""))
                                            {
                                                UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                                this.Invoke(updateDelegate, new object[] { "Update Failed, " + restoreItem });
                                                cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + exchBackup.RestoreErrorMessage, 5);
                                                cRestoreList.RemoveExchangeItem(restoreItem);
                                                Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                                psBlocked = true;
                                                exchBackup.RestoreErrorMessage = "";
                                                exchBackup.hasRestoreErrors = false;
                                                exchBackup.RestoreRecoverableError = null;
                                                hasExchangeRestoreErrors = true;
                                            }
                                            else
                                            {
                                                // A clean success removes the item, writes status 4
                                                // and queues the staging folder for deletion.
                                                UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                                this.Invoke(updateDelegate, new object[] { "Update Successful, " + restoreItem });
                                                cRestoreList.RemoveExchangeItem(restoreItem);
                                                cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Finished Successfully.", 4);
                                                try
                                                {
                                                    if (delList.Count > 0)
                                                    {
                                                        if (!delList.Contains(itemRestorePath))
                                                        {
                                                            delList.Add(itemRestorePath);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        delList.Add(itemRestorePath);
                                                    }
                                                }
                                                catch (Exception Exp)
                                                {
                                                }
                                            }
                                        }

                                    }
                                    else
                                    {
                                        // Reset for each item. It is set when a failure is
                                        // reported while polling, so the check after the loop does
                                        // not repeat that report.
                                        bUpdateFailure = false;
                                        exchBackup.initiateRestore(itemRestorePath, overwrite);
                                        // Busy-waits without sleeping until the session reports
                                        // that the restore has stopped.
                                        while (exchBackup.isRestoreRunning)
                                        {
                                            // Cancel does not remove the current item, skips
                                            // folder deletion and the final error-flag assignment,
                                            // and clears only bExchRestoreinProgress.
                                            if (Manager.ProcessCancelled)
                                            {
                                                updateDelegate1 = new UpdateStatus(AddThreadStatus);
                                                this.Invoke(updateDelegate1, new object[] { "Restore Cancelled" });
                                                bExchRestoreinProgress = false;
                                                return;
                                            }
                                            // A mid-run error is reported once, and then all three
                                            // session error fields are reset so the next poll
                                            // starts clean.
                                            if (exchBackup.hasRestoreErrors == true)
                                            {
                                                cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + exchBackup.RestoreErrorMessage, 5);
                                                UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                                this.Invoke(updateDelegate, new object[] { "Update Failed, " + restoreItem });
                                                cRestoreList.RemoveExchangeItem(restoreItem);
                                                Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                                psBlocked = true;
                                                exchBackup.RestoreErrorMessage = "";
                                                exchBackup.hasRestoreErrors = false;
                                                exchBackup.RestoreRecoverableError = null;
                                                bUpdateFailure = true;
                                                hasExchangeRestoreErrors = true;
                                            }
                                        }
                                        // After polling, success with a recoverable error counts
                                        // as a partial failure. Success without one queues the
                                        // folder for deletion.
                                        if (exchBackup.isRestoreSuccess == true)
                                        {
                                            if ((exchBackup.RestoreRecoverableError != null) && (exchBackup.RestoreRecoverableError != ""))
                                            {
                                                cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Partially Failed, Path(" + restoreItem + ") Reason: " + exchBackup.RestoreRecoverableError, 5);
                                                UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                                this.Invoke(updateDelegate, new object[] { "Update Failed, " + restoreItem });
                                                cRestoreList.RemoveExchangeItem(restoreItem);
                                                Manager.WriteLog("Exchange Server Folder Restore Partially Failed, Path(" + restoreItem + ") Reason: " + exchBackup.RestoreRecoverableError, 0);
                                                psBlocked = true;
                                                exchBackup.RestoreErrorMessage = "";
                                                exchBackup.hasRestoreErrors = false;
                                                exchBackup.RestoreRecoverableError = null;
                                                bUpdateFailure = true;
                                                hasExchangeRestoreErrors = true;
                                            }
                                            else
                                            {
                                                UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                                this.Invoke(updateDelegate, new object[] { "Update Successful, " + restoreItem });
                                                cRestoreList.RemoveExchangeItem(restoreItem);
                                                cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Finished Successfully.", 4);
                                                try
                                                {
                                                    if (delList.Count > 0)
                                                    {
                                                        if (!delList.Contains(itemRestorePath))
                                                        {
                                                            delList.Add(itemRestorePath);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        delList.Add(itemRestorePath);
                                                    }
                                                }
                                                catch (Exception Exp)
                                                {
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // Only a failure that was not already reported while
                                            // polling is written here, logged as Not Reported.
                                            if (bUpdateFailure == false)
                                            {
                                                cRestoreList.UpdateExchItems(restoreItem, "Exchange Server Folder Restore Failed, Path(" + restoreItem + ") Reason: " + exchBackup.RestoreErrorMessage, 5);
                                                UpdateStatus updateDelegate = new UpdateStatus(AddThreadStatus);
                                                this.Invoke(updateDelegate, new object[] { "Update Failed, " + restoreItem });
                                                cRestoreList.RemoveExchangeItem(restoreItem);
                                                Manager.WriteLog("Exchange Server Folder Restore Failed(Not Reported), Path(" + restoreItem + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                                psBlocked = true;
                                                exchBackup.RestoreErrorMessage = "";
                                                exchBackup.hasRestoreErrors = false;
                                                exchBackup.RestoreRecoverableError = null;
                                                hasExchangeRestoreErrors = true;
                                            }
                                        }
                                    }
                                }
                            }
                            catch (Exception Exceps)
                            {
                                // The item is removed even after an exception so the queue keeps
                                // shrinking and the outer loop can finish.
                                cRestoreList.RemoveExchangeItem(restoreItem);
                                updateDelegate1 = new UpdateStatus(AddThreadStatus);
                                this.Invoke(updateDelegate1, new object[] { "Error in Updating Exchange Objects,Error: " + Exceps.Message });
                                psBlocked = true;
                                hasExchangeRestoreErrors = true;
                            }
                        }

                        // The list is fetched again so the next pass starts from the first item
                        // still queued.
                        list = cRestoreList.ExchangeList;
                        listEnumerator = list.GetEnumerator();
                    }

                }
                else
                {
                    // Login failure without a wait: the whole queue is failed through the bulk
                    // calls below instead of item by item.
                    Manager.WriteLog("\n Error: " + exchBackup.SessionError, 0);
                    UpdateStatus updateDelegate1 = new UpdateStatus(AddThreadStatus);
                    this.Invoke(updateDelegate1, new object[] { "Error: " + exchBackup.SessionError });
                    psBlocked = true;

                    list = cRestoreList.ExchangeList;
                    // delList now refers to the list object that ExchangeList returned, not a
                    // copy. The seed entry is dropped, and the deletion loop walks whatever that
                    // object holds after RemoveAllExchangeItems runs.
                    delList = list;
                    {
                        // Every queued item gets the login-failure result with status 5 before the
                        // queue is emptied.
                        cRestoreList.UpdateAllExchItems("Exchange Server Login Failed", 5);
                        cRestoreList.RemoveAllExchangeItems();
                    }
                }
                // Uses the same non-recursive delete as the other overload: failures are swallowed
                // one entry at a time.
                foreach (string Path in delList)
                {
                    try
                    {
                        Manager.WriteLog("Delete Item: " + Path, 0);
                        if (Path != " ")
                            Directory.Delete(Path);
                    }
                    catch (Exception Exp)
                    {
                    }

                }
            }
            // As in the other overload, psBlocked alone decides the final error flag.
            if (psBlocked == true)
            {
                hasExchangeRestoreErrors = true;
            }
            else
            {
                hasExchangeRestoreErrors = false;
            }

            // Cleared last, after the deletions and after the error flag is set.
            bExchRestoreinProgress = false;
        }
        #endregion
    }
}
