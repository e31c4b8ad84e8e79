/*
 * Runs a restore job by polling counters on cRestoreList and updating the progress lists on this
 * control as work moves forward. On each pass, if no download is running, one file is handed to a
 * thread-pool worker, with all base downloads taken before ordinary ones; the DownloadinProgress
 * flag stops a second download from starting while it stays set. If more downloads have settled
 * than restores, one extraction is started through StartRestore. Once every download and restore
 * has settled, a pending Exchange restore runs first, then the job is finished and reported. The
 * same steps run either from tmrRestore ticks, which also refresh the UI, or from the Restore_Tick
 * loops, which poll every 100 ms and write results to the log.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using System.Threading;
using GlacialComponents.Controls;
namespace Restore.UIControls
{
public partial class RestoreUIControl : UserControl
{
    /// <summary>
    /// Timer-driven step of the restore: each tick does at most one dispatch step and one
    /// extraction step, then refreshes the lists, so the job advances only while tmrRestore stays
    /// enabled.
    /// </summary>
    private void tmrRestore_Tick(object sender, System.EventArgs e)
    {
        // While bFirstRun is set, leftover permission files are deleted before any other work on
        // the tick.
        if (bFirstRun)
        {
            DeleteOldPermissionFiles();
        }
        // bOperationinProgress makes a tick that arrives while an earlier tick's work is still
        // running (for example while the message box below is open) return without doing anything;
        // every path through this block clears it again before returning.
        if (!bOperationinProgress)
        {
            bOperationinProgress = true;
            // The login result is kept in bLoginStatus, so DoLogin(true) is called again only
            // while no login has succeeded; no login is tried at all when
            // cRestoreList.bSkipServerAuth is set.
            if (!bLoginStatus && !cRestoreList.bSkipServerAuth)
            {
                bLoginStatus = DoLogin(true);
            }
            cRestoreList.FTPConnected();
            // If Manager.bSReConnect is false after the connection check, the job is torn down
            // here: log out, release the FTP component, show the last counts and stop the timer,
            // so no further tick runs until something enables tmrRestore again.
            if (!Manager.bSReConnect)
            {
                AddStatus("Failed to connect to server");
                cRestoreList.Logout();
                cRestoreList.ReleaseFTPComponent();
                UpdateAllItems();
                tmrRestore.Enabled = false;
                bOperationinProgress = false;
                return;
            }
            try
            {
                // Cancelling logs out, allows the host to close through Manager.CanClose, releases
                // the FTP component and raises the Cancelled event; the timer is not stopped here,
                // so later ticks repeat this branch while ProcessCancelled stays true.
                if (Manager.ProcessCancelled)
                {
                    cRestoreList.Logout();
                    Manager.CanClose = true;
                    cRestoreList.ReleaseFTPComponent();
                    this.OnCancelled(e);
                }
                else if (cRestoreList.Count > 0)
                {
                    // A dispatch is needed while the downloads settled (done plus failed) are
                    // fewer than Count, or the base downloads settled are fewer than BaseCount;
                    // for example Count 5 with 3 done and 1 failed gives 4 < 5, so another
                    // download is due.
                    if ((cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount < cRestoreList.Count) || (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount))
                    {
                        // Only one download runs at a time: a worker is queued only when
                        // DownloadinProgress is clear, and the flag is set before queueing.
                        if (!cRestoreList.DownloadinProgress)
                        {
                            // getNextFile only supplies the item for the FileInfoRequested event;
                            // cRestItem is overwritten below by the item that is actually
                            // downloaded.
                            cRestItem = cRestoreList.getNextFile();
                            if (cRestItem != null)
                            {
                                fArgs = new FileEventArgs(cRestItem);
                                OnFileInfoRequested(fArgs);
                            }
                            // With bLoadCustom set, status texts are read from the "restore"
                            // section of langfile, and the English text is the default when the
                            // key is missing.
                            if (bLoadCustom)
                                AddStatus(GetIniFileString(langfile, "restore", "Msg2", "Restore in Progress..."));
                            else
                                AddStatus("Restore in Progress...");
                            // Base downloads take priority: ordinary downloads through
                            // getNextDownload start only once every base download has finished or
                            // failed.
                            if (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
                            {
                                cRestItem = cRestoreList.getNextBaseDownload();
                                if (cRestItem != null)
                                {
                                    // DownloadinProgress, RestoreClass and the locations from
                                    // UpdateLocations are all set before the worker is queued,
                                    // because RestoreBaseFTP runs on a pool thread and reads its
                                    // work from cRestoreList rather than from an argument.
                                    cRestoreList.DownloadinProgress = true;
                                    cRestoreList.RestoreClass = cRestItem;
                                    cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);
                                    // Local and cloud sources are queued at once with no server
                                    // login; other sources need a login and a live FTP connection
                                    // unless bSkipServerAuth is set.
                                    if (cRestoreList.bLocal || cRestoreList.bCloud)
                                    {
                                        ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreBaseFTP), state);
                                    }
                                    else if (!cRestoreList.bSkipServerAuth)
                                    {
                                        if (!bLoginStatus)
                                        {
                                            bLoginStatus = DoLogin(true);
                                        }
                                        // FTPConnected is checked just before queueing so the
                                        // worker is not started on a dropped connection.
                                        if (cRestoreList.FTPConnected())
                                        {
                                            ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreBaseFTP), state);
                                        }
                                        else
                                        {
                                            // When the connection is down, DownloadinProgress is
                                            // cleared so a later tick may dispatch again, and the
                                            // session is reset by logging out with DoLogin(false)
                                            // and back in with DoLogin(true).
                                            AddStatus("Unable to connect to server..");
                                            cRestoreList.DownloadinProgress = false;
                                            DoLogin(false);
                                            DoLogin(true);
                                            cRestoreList.FTPConnected();
                                        }
                                    }
                                    // The row for the dispatched item is added or refreshed on
                                    // this thread straight after queueing, so it shows in the list
                                    // before the worker reports any progress.
                                    UpdateProgressItem(cRestItem);
                                }
                            }
                            else
                            {
                                // Same dispatch as for base items above, except that RestoreFTP is
                                // queued instead of RestoreBaseFTP.
                                cRestItem = cRestoreList.getNextDownload();
                                if (cRestItem != null)
                                {
                                    cRestoreList.DownloadinProgress = true;
                                    cRestoreList.RestoreClass = cRestItem;
                                    cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);
                                    if (cRestoreList.bLocal || cRestoreList.bCloud)
                                    {
                                        ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreFTP), state);
                                    }
                                    else if (!cRestoreList.bSkipServerAuth)
                                    {
                                        if (!bLoginStatus)
                                        {
                                            bLoginStatus = DoLogin(true);
                                        }
                                        if (cRestoreList.FTPConnected())
                                        {
                                            ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreFTP), state);
                                        }
                                        else
                                        {
                                            AddStatus("Unable to connect to server..");
                                            cRestoreList.DownloadinProgress = false;
                                            DoLogin(false);
                                            DoLogin(true);
                                            cRestoreList.FTPConnected();
                                        }
                                    }
                                    UpdateProgressItem(cRestItem);
                                }
                            }
                        }
                    }
                    // Extraction trails downloading: if fewer items have settled their restore
                    // than have settled their download, one more restore is started. Otherwise the
                    // job finishes only when at least one restore has settled, restores settled
                    // equal downloads settled, and downloads settled reach Count; for example
                    // Count 4 with 3 downloads done, 1 failed and 4 restores settled meets all
                    // three.
                    if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount)
                    {
                        try
                        {
                            // While Manager.bBlockingDecryption is set, no extraction starts and
                            // the next tick checks again; the extract count is raised before
                            // StartRestore is called.
                            if (!Manager.bBlockingDecryption)
                            {
                                cRestoreList.IncrementExtractCount();
                                StartRestore();
                            }
                        }
                        catch (Exception ex)
                        {
                        }
                    }
                    else if ((cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > 0) && ((cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount) && (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)))
                    {
                        // Exchange items get their own phase once all files are restored:
                        // bExchRestoreinProgress is set before ExchangeRestore is called, so it is
                        // started once, and the finish below waits until that flag is clear and no
                        // Exchange items remain.
                        Manager.WriteLog("Step 2");
                        if (cRestoreList.ExchRestoreCount() > 0 && !bExchRestoreinProgress)
                        {
                            bExchRestoreinProgress = true;
                            ExchangeRestore();
                        }
                        else if ((cRestoreList.ExchRestoreCount() == 0) && (!bExchRestoreinProgress && cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count))
                        {
                            // Final counts are shown first, then the Finished event is raised,
                            // then the overall result is reported.
                            UpdateAllItems();
                            if (!bSilentInterface)
                            {
                                tabRestoreProgress.Show();
                            }
                            OnRestoreFinished();
                            // The job counts as having errors if any file restore failed or the
                            // Exchange phase set hasExchangeRestoreErrors; failed downloads alone
                            // do not select this message.
                            if ((cRestoreList.RestoreErrorCount > 0) || hasExchangeRestoreErrors)
                            {
                                if (bLoadCustom)
                                    AddStatus(GetIniFileString(langfile, "restore", "Msg3", "Restore Completed With Errors."));
                                else
                                    AddStatus("Restore Completed With Errors.");
                            }
                            else
                            {
                                if (bLoadCustom)
                                    AddStatus(GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Complete."));
                                else
                                    AddStatus("Restore Complete.");

                                // Permission files are restored only after an error-free restore.
                                RestorePermissionFiles();
                            }
                            // Stopping the timer ends the loop; the List and Restore buttons are
                            // re-enabled so the user can start another job.
                            tmrRestore.Enabled = false;
                            if (!bSilentInterface)
                            {
                                btnList.Enabled = true;
                                btnRestore.Enabled = true;
                            }
                            // The system-state restart notice goes to the log in silent mode and
                            // to a message box otherwise; the flag is cleared afterwards so the
                            // notice appears once per job.
                            if (Manager.bSysStateRestoreCompleted)
                            {
                                if (bSilentInterface)
                                {
                                    Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0);
                                }
                                else
                                {
                                    MessageBox.Show("The Machine has to be restarted for the System State Restore to take effect.", "System State Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                }
                                Manager.bSysStateRestoreCompleted = false;
                            }
                        }
                    }
                    UpdateAllItems();
                }
                // The lists are also refreshed when the restore list is empty or the job was
                // cancelled.
                UpdateAllItems();
            }
            catch (Exception ex)
            {
                // Any exception ends this tick with a log entry; the next tick starts over from
                // the shared counters.
                Manager.WriteLog("Error in Timer_Event, Error: " + ex.Message, 0);
            }
            bOperationinProgress = false;
        }
    }
    
    private void tableLayoutRight_Paint(object sender, PaintEventArgs e)
    {
    }
    
    private void tableLayoutLeftBottom_Paint(object sender, PaintEventArgs e)
    {
    }
    
    /// <summary>
    /// Timer step that logs in on demand: if the FTP link is down it calls DoLogin(false), and it
    /// dispatches a download only while FTPConnected is true, with no local, cloud or
    /// UpdateLocations handling.
    /// </summary>
    private void tmrRestore_Tick_old(object sender, System.EventArgs e)
    {
        Manager.WriteLog("tmrRestore_Tick_old()...", 0);
        if (!bOperationinProgress)
        {
            bOperationinProgress = true;
            try
            {
                if (Manager.ProcessCancelled)
                {
                    cRestoreList.Logout();
                    Manager.CanClose = true;
                    cRestoreList.ReleaseFTPComponent();
                    this.OnCancelled(e);
                }
                else if (cRestoreList.Count > 0)
                {
                    // bSkipLogout marks ticks that tried to dispatch; only on ticks that did not
                    // try, and with no download running, an open FTP connection is logged out.
                    bool bSkipLogout = false;
                    if ((cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount < cRestoreList.Count) || (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount))
                    {
                        if (!cRestoreList.DownloadinProgress)
                        {
                            bSkipLogout = true;
                            cRestItem = cRestoreList.getNextFile();
                            if (cRestItem != null)
                            {
                                fArgs = new FileEventArgs(cRestItem);
                                OnFileInfoRequested(fArgs);
                            }
                            if (!cRestoreList.FTPConnected())
                            {
                                DoLogin(false);
                            }
                            if (cRestoreList.FTPConnected())
                            {
                                if (bLoadCustom)
                                    AddStatus(GetIniFileString(langfile, "restore", "Msg2", "Restore in Progress..."));
                                else
                                    AddStatus("Restore in Progress...");
                                if (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
                                {
                                    cRestItem = cRestoreList.getNextBaseDownload();
                                    if (cRestItem != null)
                                    {
                                        cRestoreList.DownloadinProgress = true;
                                        cRestoreList.RestoreClass = cRestItem;
                                        ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreBaseFTP), state);
                                        UpdateProgressItem(cRestItem);
                                    }
                                }
                                else
                                {
                                    cRestItem = cRestoreList.getNextDownload();
                                    if (cRestItem != null)
                                    {
                                        cRestoreList.DownloadinProgress = true;
                                        cRestoreList.RestoreClass = cRestItem;
                                        ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreFTP), state);
                                        UpdateProgressItem(cRestItem);
                                    }
                                }
                            }
                        }
                    }
                    // Between downloads the connection is therefore closed, and the next
                    // dispatching tick logs in again through DoLogin(false).
                    if (!bSkipLogout && cRestoreList.FTPConnected() && !cRestoreList.DownloadinProgress)
                        cRestoreList.Logout();
                    // From here on the steps match tmrRestore_Tick: one extraction when downloads
                    // are ahead of restores, then the Exchange phase and finish, except that
                    // permission files are not restored on success.
                    Manager.WriteLog("Extracting code...");
                    if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount)
                    {
                        try
                        {
                            if (!Manager.bBlockingDecryption)
                            {
                                cRestoreList.IncrementExtractCount();
                                StartRestore();
                            }
                        }
                        catch (Exception ex)
                        {
                        }
                    }
                    else if ((cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > 0) && ((cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount) && (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)))
                    {
                        Manager.WriteLog("Step 2");
                        if (cRestoreList.ExchRestoreCount() > 0 && !bExchRestoreinProgress)
                        {
                            bExchRestoreinProgress = true;
                            ExchangeRestore();
                        }
                        else if ((cRestoreList.ExchRestoreCount() == 0) && (!bExchRestoreinProgress && cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count))
                        {
                            UpdateAllItems();
                            if (!bSilentInterface)
                            {
                                tabRestoreProgress.Show();
                            }
                            OnRestoreFinished();
                            if ((cRestoreList.RestoreErrorCount > 0) || hasExchangeRestoreErrors)
                            {
                                if (bLoadCustom)
                                    AddStatus(GetIniFileString(langfile, "restore", "Msg3", "Restore Completed With Errors."));
                                else
                                    AddStatus("Restore Completed With Errors.");
                            }
                            else if (bLoadCustom)
                                AddStatus(GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Complete."));
                            else
                                AddStatus("Restore Complete.");
                            tmrRestore.Enabled = false;
                            if (!bSilentInterface)
                            {
                                btnList.Enabled = true;
                                btnRestore.Enabled = true;
                            }
                            if (Manager.bSysStateRestoreCompleted)
                            {
                                if (bSilentInterface)
                                {
                                    Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0);
                                }
                                else
                                {
                                    MessageBox.Show("The Machine has to be restarted for the System State Restore to take effect.", "System State Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                }
                                Manager.bSysStateRestoreCompleted = false;
                            }
                        }
                    }
                    UpdateAllItems();
                }
                UpdateAllItems();
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in Timer_Event, Error: " + ex.Message, 0);
            }
            bOperationinProgress = false;
        }
    }
    
    /// <summary>
    /// Polling loop that follows the same steps as tmrRestore_Tick_old but without the UI: it
    /// writes the result to the log instead of AddStatus and returns once the restore is finished.
    /// </summary>
    private void Restore_Tick_old()
    {
        Manager.WriteLog("Restore_Tick_old()", 0);
        bool bRestoreComplete = false;
        EventArgs e = new EventArgs();
        try
        {
            // Each pass does at most one dispatch and one extraction step, then sleeps 100 ms, so
            // the state is checked about ten times per second until bRestoreComplete is set.
            while (!bRestoreComplete)
            {
                if (Manager.ProcessCancelled)
                {
                    cRestoreList.Logout();
                    Manager.CanClose = true;
                    cRestoreList.ReleaseFTPComponent();
                    this.OnCancelled(e);
                }
                else
                {
                    if (cRestoreList.Count > 0)
                    {
                        bool bSkipLogout = false;
                        if ((cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount < cRestoreList.Count) || (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount))
                        {
                            if (!cRestoreList.DownloadinProgress)
                            {
                                bSkipLogout = true;
                                cRestItem = cRestoreList.getNextFile();
                                if (cRestItem != null)
                                {
                                    fArgs = new FileEventArgs(cRestItem);
                                    OnFileInfoRequested(fArgs);
                                }
                                if (!cRestoreList.FTPConnected())
                                {
                                    DoLogin(false);
                                }
                                if (cRestoreList.FTPConnected())
                                {
                                    if (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
                                    {
                                        cRestItem = cRestoreList.getNextBaseDownload();
                                        if (cRestItem != null)
                                        {
                                            cRestoreList.DownloadinProgress = true;
                                            cRestoreList.RestoreClass = cRestItem;
                                            ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreBaseFTP), state);
                                        }
                                    }
                                    else
                                    {
                                        cRestItem = cRestoreList.getNextDownload();
                                        if (cRestItem != null)
                                        {
                                            cRestoreList.DownloadinProgress = true;
                                            cRestoreList.RestoreClass = cRestItem;
                                            ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreFTP), state);
                                        }
                                    }
                                }
                             }
                         }
                        if (!bSkipLogout && cRestoreList.FTPConnected() && !cRestoreList.DownloadinProgress)
                            cRestoreList.Logout();
                        // Extraction here starts when the restores settled are fewer than the
                        // successful downloads alone.
                        if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount)
                        {
                            try
                            {
                                if (!Manager.bBlockingDecryption)
                                {
                                    cRestoreList.IncrementExtractCount();
                                    StartRestore();
                                }
                            }
                            catch (Exception ex)
                            {
                            }
                        }
                        else if ((cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > 0) && ((cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount) && (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)))
                        {
                            if (cRestoreList.ExchRestoreCount() > 0 && !bExchRestoreinProgress)
                            {
                                bExchRestoreinProgress = true;
                                ExchangeRestore();
                            }
                            else if ((cRestoreList.ExchRestoreCount() == 0) && (!bExchRestoreinProgress && cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count))
                            {
                                OnRestoreFinished();
                                if (cRestoreList.RestoreErrorCount > 0 || hasExchangeRestoreErrors)
                                {
                                    Manager.WriteLog("Restore Completed With Errors.", 0);
                                }
                                else
                                {
                                    Manager.WriteLog("Restore Complete.", 0);
                                }
                                // Setting bRestoreComplete ends the while loop and skips the sleep
                                // below.
                                bRestoreComplete = true;
                                if (Manager.bSysStateRestoreCompleted)
                                {
                                    Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0);
                                    Manager.bSysStateRestoreCompleted = false;
                                }
                            }
                        }
                    }
                }
                // The 100 ms sleep stops the loop from spinning while a worker thread is still
                // downloading.
                if (!bRestoreComplete)
                {
                	Thread.Sleep(100);
                }
            }
        }
        catch (Exception ex)
        {
            // An exception leaves the loop and the method, so polling does not resume after an
            // error.
            Manager.WriteLog("Error in Restore_Tick, Error: " + ex.Message, 0);
        }
    }
    
    /// <summary>
    /// Polling loop with the same dispatch as tmrRestore_Tick, including UpdateLocations, local and
    /// cloud sources and connection recovery. It writes the outcome to the log and does not refresh
    /// the progress lists, restore permission files or stop the timer.
    /// </summary>
    private void Restore_Tick()
    {
        Manager.WriteLog("Restore_Tick()", 3);
        bool bRestoreComplete = false;
        EventArgs e = new EventArgs();
        try
        {
            while (!bRestoreComplete)
            {
                if (Manager.ProcessCancelled)
                {
                    cRestoreList.Logout();
                    Manager.CanClose = true;
                    cRestoreList.ReleaseFTPComponent();
                    this.OnCancelled(e);
                    // The break ends the loop after one cancel, so the Cancelled event is raised
                    // only once.
                    break;
                }
                else
                {
                    if (cRestoreList.Count > 0)
                    {
                        if ((cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount < cRestoreList.Count) || (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount))
                        {
                            if (!cRestoreList.DownloadinProgress)
                            {
                                cRestItem = cRestoreList.getNextFile();
                                if (cRestItem != null)
                                {
                                    fArgs = new FileEventArgs(cRestItem);
                                    OnFileInfoRequested(fArgs);
                                }
                                
                                if (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
                                {
                                    cRestItem = cRestoreList.getNextBaseDownload();
                                    if (cRestItem != null)
                                    {
                                        cRestoreList.DownloadinProgress = true;
                                        cRestoreList.RestoreClass = cRestItem;
                                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);
                                        if (cRestoreList.bLocal || cRestoreList.bCloud)
                                        {
                                            ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreBaseFTP), state);
                                        }
                                        else if (!cRestoreList.bSkipServerAuth)
                                        {
                                            if (!bLoginStatus)
                                            {
                                                bLoginStatus = DoLogin(true);
                                            }
                                            if (cRestoreList.FTPConnected())
                                            {
                                                ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreBaseFTP), state);
                                            }
                                            else
                                            {
                                                AddStatus("Unable to connect to server..");
                                                cRestoreList.DownloadinProgress = false;
                                                DoLogin(false);
                                                DoLogin(true);
                                                cRestoreList.FTPConnected();
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    cRestItem = cRestoreList.getNextDownload();
                                    if (cRestItem != null)
                                    {
                                        cRestoreList.DownloadinProgress = true;
                                        cRestoreList.RestoreClass = cRestItem;
                                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);
                                        if (cRestoreList.bLocal || cRestoreList.bCloud)
                                        {
                                            ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreFTP), state);
                                        }
                                        else if (!cRestoreList.bSkipServerAuth)
                                        {
                                            if (!bLoginStatus)
                                            {
                                                bLoginStatus = DoLogin(true);
                                            }
                                            if (cRestoreList.FTPConnected())
                                            {
                                                ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreFTP), state);
                                            }
                                            else
                                            {
                                                AddStatus("Unable to connect to server..");
                                                cRestoreList.DownloadinProgress = false;
                                                DoLogin(false);
                                                DoLogin(true);
                                                cRestoreList.FTPConnected();
                                            }
                                        }
                                    }
                                }
                                
                             }
                         }
                        // Extraction and completion follow the same counter rules as in
                        // tmrRestore_Tick.
                        if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount)
                        {
                            try
                            {
                                if (!Manager.bBlockingDecryption)
                                {
                                    cRestoreList.IncrementExtractCount();
                                    StartRestore();
                                }
                            }
                            catch (Exception ex)
                            {
                            }
                        }
                        else if ((cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > 0) && ((cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount) && (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)))
                        {
                            if (cRestoreList.ExchRestoreCount() > 0 && !bExchRestoreinProgress)
                            {
                                bExchRestoreinProgress = true;
                                ExchangeRestore();
                            }
                            else if ((cRestoreList.ExchRestoreCount() == 0) && (!bExchRestoreinProgress && cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count))
                            {
                                OnRestoreFinished();
                                if (cRestoreList.RestoreErrorCount > 0 || hasExchangeRestoreErrors)
                                {
                                    Manager.WriteLog("Restore Completed With Errors.", 0);
                                }
                                else
                                {
                                    Manager.WriteLog("Restore Complete.", 0);
                                }
                                // This is the only normal exit besides cancellation and an
                                // exception.
                                bRestoreComplete = true;
                                if (Manager.bSysStateRestoreCompleted)
                                {
                                    Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0);
                                    Manager.bSysStateRestoreCompleted = false;
                                }
                            }
                        }
                    }
                }
                // Polling interval between passes while work remains.
                if (!bRestoreComplete)
                {
                	Thread.Sleep(100);
                }
            }
        }
        catch (Exception ex)
        {
            // Any exception stops the loop; the job does not resume from here.
            Manager.WriteLog("Error in Restore_Tick, Error: " + ex.Message, 0);
        }
    }
    
    /// <summary>
    /// Refreshes every per-file row, removes rows whose items have reached
    /// RestoreStatus.ExtractPatchFinish, and writes the Files and Bytes totals into
    /// RProgressGLList; in silent mode it does nothing.
    /// </summary>
    private void UpdateAllItems()
    {
        if (!bSilentInterface)
        {
            GLItem gi = null;
            cRestore cRestoreTemp;
            ArrayList ToDelete = new ArrayList();
            // bUpdateAllItemRunning makes a nested call, for example one reached while a row
            // update is running, return at once instead of walking the lists a second time.
            if (!bUpdateAllItemRunning)
            {
                bUpdateAllItemRunning = true;
               foreach (GLItem gi_loopVariable in ProgressGLList.Items)
               {
                   gi = gi_loopVariable;
                   cRestoreTemp = (cRestore) (gi.Tag);
                   UpdateProgressItem(cRestoreTemp, gi);
                   // Items that reached ExtractPatchFinish are marked restored by record id and
                   // queued for removal; the row still receives a final UpdateProgressItem call
                   // before it goes.
                   if (cRestoreTemp.Status == RestoreStatus.ExtractPatchFinish)
                   {
                       MarkFileRestored(cRestoreTemp.RcdID);
                       ToDelete.Add(gi);
                   }
               }
                // Rows are removed after the loop so the list is not changed while it is being
                // enumerated.
                if (ToDelete.Count > 0)
                {
                    foreach (GLItem i in ToDelete)
                    {
                        ProgressGLList.Items.Remove(i);
                    }
                }
	           // The summary rows are found by their "Files" and "Bytes" text, so those labels
	           // must not change; column 1 holds the total, column 2 the restored amount and
	           // column 3 the error or not-restored amount.
	           if (RProgressGLList.Items.Count > 0)
	           {
	               foreach (GLItem gi_loopVariable in RProgressGLList.Items)
	               {
	                   gi = gi_loopVariable;
	                   if (gi.Text == "Files")
	                   {
	                       gi.SubItems[1].Text = cRestoreList.FileCount.ToString();
	                       gi.SubItems[2].Text = cRestoreList.RestoreDoneCount.ToString();
	                       gi.SubItems[3].Text = cRestoreList.RestoreErrorCount.ToString();
	                   }
	                   else if (gi.Text == "Bytes")
	                   {
	                       gi.SubItems[1].Text = Manager.FileSize(cRestoreList.RestoreSize);
	                       gi.SubItems[2].Text = Manager.FileSize(cRestoreList.RestoredSize);
	                       gi.SubItems[3].Text = Manager.FileSize(cRestoreList.NotRestoredSize);
	                   }
	               }
	           }
	           else
	           {
                   // The first call creates both summary rows without column 3; later calls take
                   // the branch above and fill it in.
                   gi = RProgressGLList.Items.Add("Files");
                   gi.SubItems[1].Text = cRestoreList.FileCount.ToString();
                   gi.SubItems[2].Text = cRestoreList.RestoreDoneCount.ToString();
                   gi = RProgressGLList.Items.Add("Bytes");
                   gi.SubItems[1].Text = Manager.FileSize(cRestoreList.RestoreSize);
                   gi.SubItems[2].Text = Manager.FileSize(cRestoreList.RestoredSize);
	           }
                bUpdateAllItemRunning = false;
            }
         }
    }
    
    /// <summary>
    /// Adds or updates the row for one restore item: column 2 shows its original size, column 3 the
    /// phase text and column 4 a clamped percentage or its sub-status; cRest must not be null,
    /// because FileName and Status are read without a check.
    /// </summary>
    private void UpdateProgressItem(cRestore cRest)
    {
        if (!bSilentInterface)
        {
            bool itemFound = false;
            int perc = 0;
            int perc2 = 0;
            GLItem gl = null;
            cRestore cCurr; 
                // The existing row is the one whose Tag compares equal to cRest; if none does, gl
                // is set again below to a new row.
                foreach (GLItem gl_loopVariable in ProgressGLList.Items)
                {
                    gl = gl_loopVariable;
                    cCurr = (cRestore) (gl.Tag);
                    if (cCurr == cRest)
                    {
                        itemFound = true;
                        break;
                    }
                }
            // A new row takes the bare file name as its text and the path in column 1, and is
            // tagged with the item so later calls and UpdateAllItems can find it.
            if (!itemFound)
            {
                gl = ProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
                gl.SubItems[1].Text = FilePath(cRest.FileName);
                gl.Tag = cRest;
            }
            gl.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);
            // Status 0 shows Initializing, 1 and 2 Download, 3 and 4 Extract, and 5 and 7 an error
            // text; any other status keeps the text already in column 3.
            if (cRest.Status == 0)
            {
                if (bLoadCustom)
                    gl.SubItems[3].Text = GetIniFileString(langfile, "restore", "Initializing", "Initializing");
                else
                    gl.SubItems[3].Text = "Initializing";
            }
            else if ((cRest.Status == 1) || (cRest.Status == 2))
            {
                if (bLoadCustom)
                    gl.SubItems[3].Text = GetIniFileString(langfile, "restore", "Download", "Download");
                else
                    gl.SubItems[3].Text = "Download";
            }
            else if ((cRest.Status == 3) || (cRest.Status == 4))
            {
                if (bLoadCustom)
                    gl.SubItems[3].Text = GetIniFileString(langfile, "restore", "Extract", "Extract");
                else
                    gl.SubItems[3].Text = "Extract";
            }
            else if ((cRest.Status == 5) || cRest.Status == 7)
            {
                // Error rows are also passed to UpdateErrorProgressItem.
                gl.SubItems[3].Text = "Error in process";
                this.UpdateErrorProgressItem(cRest);
            }
            
            if (cRest.Status == 0)
            {
                perc = 0;
            }
            else if (cRest.Status == 1)
            {
                // Download progress is TotalDownload as a share of the combined sizes PrepSize and
                // bPrepSize. If those sizes add up to zero, the row shows 100 only when nothing
                // has been downloaded, and 0 otherwise.
                if (cRest.PrepSize + cRest.bPrepSize > 0)
                {
                    perc = System.Convert.ToInt32((cRest.TotalDownload / (cRest.PrepSize + cRest.bPrepSize) * 100));
                }
                else if (cRest.TotalDownload <= 0)
                {
                    perc = 100;
                }
            }
            else if (cRest.Status == 3)
            {
                // Extract progress divides TotalExtract by the sum of all four sizes, PrepSize,
                // bPrepSize, OrigSize and bOrigSize, and is computed only when OrigSize plus
                // bOrigSize is above zero.
                if (cRest.OrigSize + cRest.bOrigSize > 0)
                {
                    perc = System.Convert.ToInt32((cRest.TotalExtract / (cRest.PrepSize + cRest.bPrepSize + cRest.OrigSize + cRest.bOrigSize) * 100));
                }
                else if (cRest.TotalExtract <= 0)
                {
                    perc = 100;
                }
            }
            else if ((cRest.Status == 2) || (cRest.Status == 4) || (cRest.Status == 5))
            {
                // Statuses 2, 4 and 5 count as complete; a status with no case here, such as 7,
                // keeps perc at 0.
                perc = 100;
            }
            // The shown value is clamped to 0 to 100, so a computed 130 shows as 100 and -5 shows
            // as 0.
            if (perc > 100)
                perc2 = 100;
            else if (perc < 0)
                perc2 = 0;
            else
                perc2 = perc;
            // Only the running phases 1 and 3 show a percentage; 2 and 4 show a completion text,
            // and every other status shows SubStatus by itself.
            if ((cRest.Status == 1) || (cRest.Status == 3))
                gl.SubItems[4].Text = "(" + perc2 + "%) " + cRest.SubStatus;
            else if ((cRest.Status == 2) || (cRest.Status == 4))
            {
                if (cRest.Status == 2)
                {
                    if (bLoadCustom)
                        gl.SubItems[4].Text = GetIniFileString(langfile, "restore", "DownloadCompleted", "Download Completed");
                    else
                        gl.SubItems[4].Text = "Download Completed.";
                }
                else
                {
                    if (bLoadCustom)
                        gl.SubItems[4].Text = GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Completed");
                    else
                        gl.SubItems[4].Text = "Restore Completed.";
                }
            }
            else
                gl.SubItems[4].Text = cRest.SubStatus;
        }
    }
}

}
