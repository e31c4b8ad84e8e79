/*
 * Drives the restore control's search, login and restore steps, and keeps its WinForms views in
 * step with them. A search packs the filter controls into a SelectInfoEventArgs and calls
 * onSearchStarted, either on a pool thread or inline. Each result comes back through
 * DelegateAddItem, which marshals onto the window's thread so AddItem can grow the selection tree.
 * SearchFinished then re-enables the buttons and closes the loading dialog. DoLogin walks a
 * ';'-separated server list through CurrentServer, whose failover index is shared state reset at
 * each login, while UpdateProgressItem mirrors each restore item's RestoreStatus into the progress
 * grid and copies failed items into the error grid.
 */
using System;
using System.Data;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;

using GlacialComponents.Controls;

namespace Restore.UIControls
{
	public partial class RestoreUIControl : System.Windows.Forms.UserControl	{

		/// <summary>
		/// Update status on the grid
		/// </summary>
		private void UpdateProgressItem(cRestore cRest, GLItem currentItem)
		{
			// With a silent interface no row is created or updated, so a silent run leaves both
			// grids empty.
			if (!bSilentInterface)
			{
				bool bFound=false;
                int intTotCompletion = 0;
				int intCompletion = 0;

				int intFindIndex = 0;

				GLItem cItem = null;
				// Without a given row, the row is found by reference equality between its Tag and
				// cRest, so each cRestore gets at most one row from this method; a miss appends a
				// new row.
				if (currentItem == null)
				{
					foreach (GLItem cTempItem in ProgressGLList.Items)
					{
						cRestore cTempEntry = (cRestore) cTempItem.Tag;
						if (cTempEntry == cRest)
						{
							bFound = true;
							cItem = cTempItem;
							break;
						}
					}
					
					if (!bFound)
					{
						// The new row shows the file name and folder, and its Tag links back to
						// cRest so later calls find the same row.
						cItem = ProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
						cItem.SubItems[1].Text = FilePath(cRest.FileName);
						cItem.Tag = cRest;
					}
				}
				else
				{

					// With a row given, its index is looked up and the row is read back from the
					// list, so the item must still belong to ProgressGLList.
					intFindIndex = ProgressGLList.Items.FindItemIndex(currentItem);
					cItem = ProgressGLList.Items[intFindIndex];
				}

				// Columns are name, folder, original size, phase (column 3) and detail (column 4);
				// phase text comes from the language file when bLoadCustom is set, with the
				// English word as the fallback.
				cItem.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);
				if (cRest.Status == RestoreStatus.Idle)
				{
					if (bLoadCustom)
					{
						cItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Initializing", "Initializing");
					}
					else
					{
						cItem.SubItems[3].Text = "Initializing";
					}
				}
				else if (cRest.Status == RestoreStatus.DownloadPatch || cRest.Status == RestoreStatus.DownloadPatchFinish)
				{
					if (bLoadCustom)
					{
						cItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Download", "Download");
					}
					else
					{
						cItem.SubItems[3].Text = "Download";
					}
				}
				else if (cRest.Status == RestoreStatus.ExtractPatch || cRest.Status == RestoreStatus.ExtractPatchFinish)
				{
					if (bLoadCustom)
					{
						cItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Extract", "Extract");
					}
					else
					{
						cItem.SubItems[3].Text = "Extract";
					}
				}
				else if (cRest.Status == RestoreStatus.Error || cRest.Status == RestoreStatus.ClientError)
				{
					// Both error kinds also copy the item into the error grid, so a failed file
					// appears in both lists.
					cItem.SubItems[3].Text = "Error in process";
					UpdateErrorProgressItem(cRest);
				}
        
				// Percent is derived per phase: download progress against the prepared sizes of
				// the file and its base, and extraction against all four sizes; finished phases
				// and Error count as 100. When a size guard fails but some amount has already
				// moved, the value stays 0, as it does for ClientError.
				if (cRest.Status == RestoreStatus.Idle)
					intTotCompletion = 0;
				else if (cRest.Status == RestoreStatus.DownloadPatch)
				{
					if ((cRest.PrepSize+ cRest.bPrepSize) > 0)
						intTotCompletion = Convert.ToInt32(((cRest.TotalDownload / (cRest.PrepSize + cRest.bPrepSize)) * (double) 100));
					else if (cRest.TotalDownload <= 0)
						intTotCompletion = 100;
				}
				else if (cRest.Status == RestoreStatus.ExtractPatch)
				{
                    // The computed branch runs only when the original sizes sum above zero, though
                    // the divisor adds the prepared sizes as well.
                    if ((cRest.OrigSize + cRest.bOrigSize) > 0)
                    {
                        intTotCompletion = Convert.ToInt32(((cRest.TotalExtract / (cRest.PrepSize + cRest.bPrepSize+cRest.OrigSize+cRest.bOrigSize))) * (double)100);
                    }
					else if (cRest.TotalExtract <= 0)
						intTotCompletion = 100;
				}
				else if (cRest.Status == RestoreStatus.DownloadPatchFinish || cRest.Status == RestoreStatus.ExtractPatchFinish || cRest.Status == RestoreStatus.Error)
					intTotCompletion = 100;

				// Clamp into 0 to 100 for display: a computed 130 shows as 100, and -5 shows as 0.
				if (intTotCompletion > 100)
					intCompletion = 100;
				else if (intTotCompletion < 0)
					intCompletion = 0;
				else
					intCompletion = intTotCompletion;

				// Active phases show the clamped percent ahead of the worker's SubStatus, as
				// "(42%) " followed by it; finished phases show a completion message; every other
				// status shows SubStatus alone.
				if (cRest.Status == RestoreStatus.DownloadPatch || cRest.Status == RestoreStatus.ExtractPatch)
					cItem.SubItems[4].Text = "(" + intCompletion + "%) " + cRest.SubStatus;
				else if (cRest.Status == RestoreStatus.DownloadPatchFinish || cRest.Status == RestoreStatus.ExtractPatchFinish)
				{
					if (cRest.Status == RestoreStatus.DownloadPatchFinish)
					{
						if (bLoadCustom)
						{
							cItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "DownloadCompleted", "Download Completed");
						}
						else
						{
							cItem.SubItems[4].Text = "Download Completed.";
						}
					}
					else
					{
						if (bLoadCustom)
						{
							cItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Completed");
						}
						else
						{
							cItem.SubItems[4].Text = "Restore Completed.";
						}
					}
				}
				else
					cItem.SubItems[4].Text = cRest.SubStatus;
			}
		}

		/// <summary>
		/// Mirrors a failed item into EProgressGLList with the same reference lookup and column
		/// layout as the main grid, but without a percent. Only ClientError sets the error phase
		/// text here; for Error the phase column keeps its previous text.
		/// </summary>
		private void UpdateErrorProgressItem(cRestore cRest)
		{
			if (!bSilentInterface)
			{
				bool bFound = false;

				GLItem cItem = null;

				foreach (GLItem cTempItem in EProgressGLList.Items)
				{
					cRestore cTempEntry = (cRestore)cTempItem.Tag;
					if (cTempEntry == cRest)
					{
						bFound = true;
						cItem = cTempItem;
						break;
					}
				}

				if (!bFound)
				{
					cItem = EProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
					cItem.SubItems[1].Text = FilePath(cRest.FileName);
					cItem.Tag = cRest;
				}

				cItem.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);
				if (cRest.Status == RestoreStatus.Idle)
				{
					if (bLoadCustom)
					{
						cItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Initializing", "Initializing");
					}
					else
					{
						cItem.SubItems[3].Text = "Initializing";
					}
				}
				else if (cRest.Status == RestoreStatus.DownloadPatch || cRest.Status == RestoreStatus.DownloadPatchFinish)
				{
					if (bLoadCustom)
					{
						cItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Download", "Download");
					}
					else
					{
						cItem.SubItems[3].Text = "Download";
					}
				}
				else if (cRest.Status == RestoreStatus.ExtractPatch || cRest.Status == RestoreStatus.ExtractPatchFinish)
				{
					if (bLoadCustom)
					{
						cItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Extract", "Extract");
					}
					else
					{
						cItem.SubItems[3].Text = "Extract";
					}

				}
				else if (cRest.Status == RestoreStatus.ClientError)
				{
					cItem.SubItems[3].Text = "Error in process";

				}

				if (cRest.Status == RestoreStatus.DownloadPatch || cRest.Status == RestoreStatus.ExtractPatch)
					cItem.SubItems[4].Text = cRest.SubStatus;
				else if (cRest.Status == RestoreStatus.DownloadPatchFinish || cRest.Status == RestoreStatus.ExtractPatchFinish)
				{
					if (cRest.Status == RestoreStatus.DownloadPatchFinish)
					{
						if (bLoadCustom)
						{
							cItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "DownloadCompleted", "Download Completed");
						}
						else
						{
							cItem.SubItems[4].Text = "Download Completed.";
						}
					}
					else
					{
						if (bLoadCustom)
						{
							cItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Completed");
						}
						else
						{
							cItem.SubItems[4].Text = "Restore Completed.";
						}
					}
				}
				else
					cItem.SubItems[4].Text = cRest.SubStatus;
			}
		}
		/// <summary>
		/// Set the FTP connection parameters
		/// </summary>
		public void FTPParameters(string sUser, string sPass, string sURL, string sPort, string sAccount, string sRefpath, string sPatchRefPath, bool bLocalTransfer, string sLocalTransferPath)
		{

			// Credentials go straight to the restore list, while the address list and port are
			// kept in fields that CurrentServer and DoLogin read at login time; the reference
			// paths go to both the list and the static Manager settings.
			cRestoreList.FTPUser = sUser;
			cRestoreList.FTPPass = sPass;
			cRestoreList.FTPAccount = sAccount;
			strFTPURL = sURL;
			strFTPPort = sPort;
			strRefpath = sRefpath;
			strPatchRefPath = sPatchRefPath;
			cRestoreList.RefPath = sRefpath;
			cRestoreList.PatchRefPath = sPatchRefPath;

			bool bCS = false;
			string sCSPath = "";
			// sCSPath is filled by reference, and the lookup's result becomes the static backup
			// flag and directory on Manager.
			bCS = GetLocalBackupPath(ref  sCSPath, "CS");
                   
			cRestoreList.LocalBackup = bLocalTransfer;
			cRestoreList.LocalBackupDir = sLocalTransferPath;

			Manager.RefPath = sRefpath;
			Manager.PatchRefPath = sPatchRefPath;
			Manager.CSBackup = bCS;
			Manager.CSBackupDir = sCSPath;
		}

		/// <summary>
		/// Picks the server entry to try from strFTPURL. A plain call at index zero splits the list
		/// and records its length; a failover call advances the shared index and returns null once
		/// the list is exhausted. Example with two entries: the plain call gives the first, a
		/// failover call gives the second, and the next failover call returns null. A failover call
		/// relies on mIPArray having been filled by an earlier plain call.
		/// </summary>
		private string CurrentServer(bool bFailsafe)
		{
			string sRetVal = null;


			// A null or empty address list yields null, which DoLogin passes on as the host.
			if (strFTPURL != null && strFTPURL != "")
			{
				if ((miFailsafeIX == 0) && !bFailsafe)
				{
					mIPArray = strFTPURL.Split(';');
					miFailsafeCount = mIPArray.Length;
					// Without any ';' the whole string is the single server, matching the
					// one-element array stored above.
					if (strFTPURL.IndexOf(";") > 0)//split at ';' find how many to expect
						sRetVal = mIPArray.GetValue(miFailsafeIX).ToString();
					else
						sRetVal = strFTPURL;
				}
				else //According to the index specified in the failsafe
				{
					// A plain call at a nonzero index returns the current entry again, so a retry
					// stays on the same server.
					if (bFailsafe)
					{
						miFailsafeIX++;

						//increment and get the index

						if (miFailsafeIX >= miFailsafeCount)
						{
							// Wrapping to zero lets the next plain call split the list afresh and
							// start from the first server.
							miFailsafeIX = 0;
							sRetVal = null;
						}
						else
							sRetVal = mIPArray.GetValue(miFailsafeIX).ToString();
					}
					else
						sRetVal = mIPArray.GetValue(miFailsafeIX).ToString();

				}

			}

			return sRetVal;

		}

		/// <summary>
		/// Logs into the FTP server
		/// </summary>
		/// <param name="bPrompt">If true show prompts when the connection fails, <p> False would not show prompts </p>
		/// </param>
		public bool DoLogin(bool bPrompt)
		{
			string strIP = null;
			string strPort = null;
			string strPrompt = null;
			string strCurrIP, strReturnIP;
			bool bSuccess = false;
			// The failover position is shared with CurrentServer; resetting it here makes every
			// login start from the first listed server.
			miFailsafeIX = 0;

			// FTP properties are applied to the restore list before any connect attempt in the
			// loop below.
			cRestoreList.SetFtpProperties();
			AddStatus("Connecting to server...");

			strCurrIP = CurrentServer(false);

			while (!bSuccess)
			{

				if (strCurrIP != null && strCurrIP != "")
				{
					// An entry of the form host:port overrides the configured port, so
					// "host1:2121" connects to host1 on 2121; otherwise strFTPPort is used.
					if (strCurrIP.IndexOf(":") > 0)
					{
						string[] strValues = strCurrIP.Split(':');
						if (strValues.Length > 0)
						{
							strIP = strValues.GetValue(0).ToString();
							strPort = strValues.GetValue(1).ToString();
						}
					}
					else
					{
						strIP = strCurrIP;
						strPort = strFTPPort;
					}
				}
				else
				{
					strIP = strCurrIP;
					strPort = strFTPPort;
				}

				AddStatus("Connecting to server..." + strIP);
				Manager.WriteLog("Connecting to Server, Address: " + strIP + " ,Port: " + strPort, 0);
				// The port text goes through Convert.ToInt32, so non-numeric text throws out of
				// DoLogin instead of counting as a failed attempt.
				bSuccess = cRestoreList.ConnectToServer(strIP, Convert.ToInt32(strPort));
				Manager.WriteLog("Connected to server, Result: " + bSuccess, 0);

				if (!bSuccess)
				{

					// The failover index advances on every failure, before the reply is inspected,
					// so a later failure moves on from wherever this call left it.
					strReturnIP = CurrentServer(true);

					// FTP reply code 530 means the login was refused; repeating it with the same
					// credentials cannot succeed, so the loop ends whether or not a prompt is
					// shown.
					if (cRestoreList.FtpError.Substring(0, 3) == "530")
					{
						if (bPrompt)
						{
							MessageBox.Show(cRestoreList.FtpError, "Connection Failed");
							break;
						}
						else
							AddStatus(cRestoreList.FtpError);

						break;
					}

					// While another server remains, prompting lets the user pick Yes to switch, No
					// to retry the current address, or Cancel to stop and clear
					// Manager.bSReConnect. Without prompts the error goes to the status strip and
					// the next server is tried.
					if (strReturnIP != null)
					{

						strPrompt = "Failed to establish connection to the server, Error: " + cRestoreList.FtpError + "\n";
						strPrompt += "Would you like to connect to the next configured server? \n\n";
						strPrompt += "Select Yes to connect to the next configured server, \n";
						strPrompt += "Select No to try the connection again to the current server\n";
						strPrompt += "Select Cancel to stop connecting to the server";

						if (bPrompt)
						{
							DialogResult drAnswer = MessageBox.Show(strPrompt, "Connection Failed", MessageBoxButtons.YesNoCancel);
							if (drAnswer == DialogResult.Yes)
							{
								strCurrIP = strReturnIP;
							}
							else if (drAnswer == DialogResult.Cancel)
							{
								Manager.bSReConnect = false;
								break;
							}
						}
						else
						{
							AddStatus(cRestoreList.FtpError);
							strCurrIP = strReturnIP;
						}
					}
					else if (bLoadCustom)
					{
						// Once the list is exhausted, a plain retry of the current address is
						// offered, with localized text when available. Without prompts the attempt
						// ends here, so an unattended login tries each listed server once.
						strPrompt = GetIniFileString(langfile, "restore", "Msg0", "Failed to establish connection to the server, Error: ") + cRestoreList.FtpError + "\n";
						strPrompt += GetIniFileString(langfile, "restore", "Msg1", "Would you like to try the connection again? \n");

						if (bPrompt)
						{
							if (MessageBox.Show(strPrompt, "Connection Failed", MessageBoxButtons.YesNo) == DialogResult.No)
							{
								Manager.bSReConnect = false;
								break;
							}
						}
						else
						{
							AddStatus(cRestoreList.FtpError);
							break;
						}

					}
					else
					{
						strPrompt = "Failed to establish connection to the server, Error: " + cRestoreList.FtpError + "\n";
						strPrompt += "Would you like to try the connection again? \n";

						if (bPrompt)
						{
							if (MessageBox.Show(strPrompt, "Connection Failed", MessageBoxButtons.YesNo) == DialogResult.No)
							{
								Manager.bSReConnect = false;
								break;
							}
						}
						else
						{
							AddStatus(cRestoreList.FtpError);
							break;
						}
					}
				}
			}
			if (bSuccess)
			{
				AddStatus("Connected to server");
			}
			else
			{
				AddStatus("Failed to connect to server");
			}
			return bSuccess;
		}

		/// <summary>
		/// Disables the four action buttons while a search runs and signals the loading form;
		/// SearchFinished is the counterpart that re-enables them.
		/// </summary>
		public void SearchStart()
		{
			btnAdd.Enabled = false;
			btnList.Enabled = false;
			btnSearch.Enabled = false;
			btnRestore.Enabled = false;
			fLoading.SearchBegun();
		}
		/// <summary>
		/// Start the restore process
		/// </summary>
		public void Restore_Start()
		{
			// Only a non-empty restore list raises RestoreStarted and starts ticking; the retry
			// count is pushed to the list first so the first tick already sees it. Any exception
			// is logged and not rethrown.
			Manager.WriteLog("Restore_Start()", 0);
			bool bLogin = true;
			EventArgs e = new EventArgs();
			try
			{
				if (cRestoreList.Count > 0)
				{
					OnRestoreStarted(e);
					cRestoreList.DownloadRetryCount = intDownloadRetryCount;
					if (bLogin)
					{
						// hasExchangeRestoreErrors is cleared before the first tick so errors from
						// an earlier run do not carry over.
						hasExchangeRestoreErrors = false;
						Restore_Tick();
					}

				}
				else
				{
					Manager.WriteLog("No files marked for restore, Please mark the files in the database and try the restore again", 0);
				}
			}
			catch(Exception Ex)
			{
				Manager.WriteLog("Error in Restore_Start, Error:" +Ex.Message, 0);
			}
		}

		/// <summary>
		/// Parameterless delegate used to marshal SearchFinished onto the window's thread.
		/// </summary>
		private delegate void DelSearchFinished();

		public void SearchFinishedDelegate()
		{
			// Invoke blocks the calling thread until SearchFinished has run on the window's
			// thread.
			Invoke(new DelSearchFinished(SearchFinished));

		}
		/// <summary>
		/// Closing fLoading ends the modal ShowDialog call in SearchFiles, letting that method
		/// return.
		/// </summary>
		public void SearchFinished()
		{
			btnAdd.Enabled = true;
			btnList.Enabled = true;
			btnSearch.Enabled = true;
			btnRestore.Enabled = true;
			fLoading.Close();
		}

		/// <summary>
		/// Walks the tree depth-first and adds each checked node whose cRestore has RealRestore set
		/// and a file name. Recursion also continues below unchecked nodes, so a checked file under
		/// an unchecked folder is still collected. Each checked node's Tag must be a cRestore for
		/// the cast to succeed.
		/// </summary>
		private void SelectedNodes(TreeNode tNode)
		{
			TreeNodeCollection coll = tNode.Nodes;
			cRestore tmpRest;
			foreach (TreeNode tn in coll)
			{
				if (tn.Checked)
				{
					tmpRest = (cRestore)tn.Tag;
					if (tmpRest.RealRestore)
					{
						if (tmpRest.FileName!=null)
							cRestoreList.Add(tmpRest);
					}
				}
				SelectedNodes(tn);
			}
		}

		public void SearchFiles(string strMask, int intFast)
		{
			// Dates are formatted and parsed back with one fixed en-US culture, so the round trip
			// keeps the same day whatever the machine's regional settings; only each picker's date
			// part is kept.
			System.Globalization.CultureInfo ci = new System.Globalization.CultureInfo("en-US");
			
			string dtInputDate1;
			string dtInputDate2;

			DateTime dtFilesFromDate;
			DateTime dtFilesToDate;

			SelectInfoEventArgs cSel;
			System.DateTime dtDt = dtpFrom.Value;
			dtInputDate1 = dtDt.Date.ToString(ci);
			dtInputDate2 = dtpTo.Value.Date.ToString(ci);

			dtFilesFromDate = Convert.ToDateTime(dtInputDate1, ci.DateTimeFormat);
			dtFilesToDate = Convert.ToDateTime(dtInputDate2, ci.DateTimeFormat);

            // All filter controls are read here into one SelectInfoEventArgs, which StartSearch
            // later passes to the search handler through cSelect.
            cSel = new SelectInfoEventArgs(strMask, cmbBackupset.Text, cmbDate.Text, dtFilesFromDate,
                dtFilesToDate, chkLatest.Checked, cmbBackupLocation.Text, chkRestorePermissionFile.Checked, chkShowPermission.Checked);

			// Mode 0 runs the search on a pool thread while the loading dialog blocks here
			// modally; cSelect is stored before the worker starts, so StartSearch reads the new
			// filter. Any other value runs the search on this thread.
			if (intFast == 0)
			{
				IdleDelegate del = new IdleDelegate(StartSearch);
				object[] args = null;
				SearchStart();
				cSelect = cSel;
				// BeginInvoke on the delegate queues StartSearch on the thread pool; the callback
				// does nothing, so completion is signalled only by SearchFinished closing the
				// dialog.
				del.BeginInvoke(new AsyncCallback(DoNothingCallBack), args);

				fLoading.ShowDialog();
			}
			else
			{
				SearchStart();
				cSelect = cSel;
				// SearchFinished is still posted from StartSearch, and it re-enables the buttons
				// when the window's thread processes it.
				StartSearch();
			}
		}
		private void StartSearch()
		{
			try
			{
				// The finally block posts SearchFinished even when the handler throws, so the
				// buttons come back and the dialog closes after a failed search too.
				onSearchStarted(cSelect);
			}
			finally
			{
				// Not waited for: the host may have reported the end already, and its window may be closed by now.
				BeginInvoke(new DelSearchFinished(SearchFinished));
			}
		}

		/// <summary>
		/// Takes the next item ready for extraction and hands it to a new Manager on a pool thread.
		/// Status and ExtractinProgress are set before queuing, so the grid refresh below shows the
		/// extract phase at once. A null result means nothing is ready, and the call does nothing.
		/// </summary>
		private void StartRestore()
		{
			try
			{
				object objTemp = null;

				cRestore cNext = cRestoreList.getNextExtract();

				if (cNext != null)
				{
					Manager mgrRest = new Manager();
					mgrRest.cRestoreList = cRestoreList;
					mgrRest.CRestoreClass = cNext;
					mgrRest.DestPath = strRedirect;
					
					cNext.Status = RestoreStatus.ExtractPatch;
					cNext.ExtractinProgress = true;

					ThreadPool.QueueUserWorkItem(new WaitCallback(mgrRest.ProcessRestore), objTemp);

					UpdateProgressItem(cNext);
				}

			}
			catch (System.Exception Ex)
			{
				Manager.WriteLog("Error in StartRestore() - " + Ex.Message.ToString());
			}
		}

		/// <summary>
		/// Update the Restore Location selection on event
		/// </summary>
		private void UpdateRestoreLocation()
		{
                // Toggles the redirect: an empty target opens the folder picker and stores the
                // chosen path, and a set target is cleared back to the original location. Either
                // way the value is written to RestoreFolder under the settings key in HKLM.
                // OpenSubKey returns null for a missing key, and any exception from SetValue is
                // swallowed. Cancelling the picker leaves the redirect empty.
                RegistryKey rkHKLMAccess;
                if (strRedirect == "")
                {
                    if (fldrRestore.ShowDialog() == DialogResult.OK)
                    {
                        strRedirect = fldrRestore.SelectedPath;
                        Manager.strVMBackupPath = strRedirect;
                        Manager.RestoreLocation = fldrRestore.SelectedPath;
                        rkHKLMAccess = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings", true);

                        try
                        {
                            rkHKLMAccess.SetValue("RestoreFolder", strRedirect);
                        }
                        catch (System.Exception)
                        {

                        }
                    }
                }
                else
                {
                    strRedirect = "";
                    rkHKLMAccess = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings", true);

                    try
                    {
                        rkHKLMAccess.SetValue("RestoreFolder", strRedirect);
                    }
                    catch (System.Exception)
                    {

                    }
                }

			// Labels follow strRedirect. An empty value means the original location. A path over
			// 40 characters is cut in the label to its first 19 characters, with the full path in
			// the tooltip and text box, so a 50-character path shows only 19 after "Restore to: ".
			if (strRedirect == "")
			{
				if (bLoadCustom)
				{
					string strHere = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
					lblRedirect.Text = strHere;
					txtRedirectLocation.Text = GetIniFileString(langfile, "restore", "txtRedirectLocation", "Original Location");
				}
				else
				{
					lblRedirect.Text = "Restore to: Original Location";
					txtRedirectLocation.Text = "Original Location";
				}
			}
			else
			{
				// Manager.sDPathNew is set only for a non-empty redirect, so clearing the redirect
				// keeps its previous value.
				Manager.sDPathNew = strRedirect;

				if (strRedirect.Length > 40)
				{
					if (bLoadCustom)
					{
						lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect.Substring(0, 19);
						lblRedirect.ToolTipText = strRedirect;
						txtRedirectLocation.Text = strRedirect;
					}
					else
					{
						lblRedirect.Text = "Restore to: " + strRedirect.Substring(0, 19);
						lblRedirect.ToolTipText = strRedirect;
						txtRedirectLocation.Text = strRedirect;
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

		/// <summary>
		/// The search receives these option texts through cmbDate.Text, so the strings here are
		/// exactly what it compares against.
		/// </summary>
		private void BindDateSearch()
		{
			cmbDate.Items.Clear();

			cmbDate.Items.Add("All");
			cmbDate.Items.Add("On Date");
			cmbDate.Items.Add("Before Date");
			cmbDate.Items.Add("After Date");
			cmbDate.Items.Add("Between Dates");

		}

		/// <summary>
		/// Bind backup location combo box		
		/// </summary>
		private void BindBackupLocation()
		{
			// As with the date modes, the chosen text reaches the search unchanged through
			// cmbBackupLocation.Text.
			cmbBackupLocation.Items.Clear();

            cmbBackupLocation.Items.Add("All");
            cmbBackupLocation.Items.Add("Local");
            cmbBackupLocation.Items.Add("Cloud");
            cmbBackupLocation.Items.Add("Server");
            cmbBackupLocation.Items.Add("Have a Disk");
		}
        /// <summary>
        /// clean up the comboboxes and clear the main grid
        /// </summary>
        private void CleanUp()
        {
            // Combos are reset to "All" and the tree is emptied; any exception from the controls
            // is swallowed.
            try
            {

                cmbBackupset.Text = string.Empty;
                cmbDate.Text = string.Empty;
                cmbBackupset.Text = "All";
                cmbDate.Text = "All";
                cmbBackupLocation.Text = "All";
                tvwSelection.Nodes.Clear();
            }
            catch (System.Exception)
            {
            }
        }
		/// <summary>
		/// Add backupset selection combo box
		/// </summary>
		public void AddBackupset(string strBackupset)
		{
			cmbBackupset.Items.Add(strBackupset);
		}

		/// <summary>
		/// Date will set the FromDate/ToDate property initially
		/// </summary>
		public void FromDate(DateTime dtFrom, bool bLeast)
		{
			// bLeast chooses the bound: true sets MinDate and false sets MaxDate. DateTimePicker
			// throws when a MinDate would exceed MaxDate or the reverse, so bounds must be set in
			// a compatible order.
			if(bLeast)
				dtpFrom.MinDate = dtFrom;
			else
				dtpFrom.MaxDate = dtFrom;
		}

		public void ToDate(DateTime dtTo, bool bLeast)
		{
			if(bLeast)
				dtpTo.MinDate = dtTo;
			else
				dtpTo.MaxDate = dtTo;
		}

		/// <summary>
		/// Add status to status strip
		/// </summary>
		public void AddStatus(string strStatus)
		{
			if (!bSilentInterface)
			{
				// Hosts report from their search's worker thread too: the label is changed on the window's thread.
				if (InvokeRequired)
				{
					BeginInvoke(new Action<string>(AddStatus), strStatus);
					return;
				}
				string strUpdate;
				// Text over 60 characters is cut to 60, with the full text in the tooltip; a
				// shorter message leaves the previous tooltip in place.
				if (strStatus.Length > 60)
				{
					strUpdate = strStatus.Substring(0, 60);
					lblStatus.ToolTipText = strStatus;
				}
				else
					strUpdate = strStatus;

				lblStatus.Text = strUpdate;
			}
		}

		/// <summary>
		/// Simply forwards, because AddStatus already marshals to the window's thread.
		/// </summary>
		public void AddThreadStatus(string strStatus)
		{
			AddStatus(strStatus);
		}

		/// <summary>
		/// Add item to the main selection grid
		/// </summary>
		public void DelegateAddItem(string strRootNode, string strNode, cRestore cRest)
		{
			// Invoke runs AddItem on the window's thread and blocks the search worker until the
			// node is placed, so results land in the order they are reported.
			AddItemDelegate aItem = new AddItemDelegate(AddItem);
			object[] objArgs = new object[3];
			objArgs[0] = strRootNode;
			objArgs[1] = strNode;
			objArgs[2] = cRest;
			Invoke(aItem, objArgs);
		}

        /// <summary>
        /// Places one search result in the selection tree. strRootNode picks or creates a top-level
        /// node, and strNode is split at backslashes into nested children keyed by their
        /// accumulated path, reusing a node only when its full path matches. The deepest node
        /// receives cRest in its Tag, or for icons 6 to 11 gets cRest appended to its colRestore.
        /// </summary>
        public void AddItem(string strRootNode, string strNode, cRestore cRest)
		{
			string strFirstNode = "";
			string strSecondNode = "";

			string strPathNode, strFString;

			string strChild;

			string strPath = "";

			int strIndex, strLen;

			int iCheck = 0;

            TreeNode trnNode;

			TreeNode trnCurrNode = null;
			// One placeholder cRestore and one colRestore are shared by every intermediate node
			// this call creates.
			cRestore objNull = new cRestore(false);
            colRestore tmpcol = new colRestore();
            try
            {

                // Permission-file entries get nodes only while chkShowPermission is checked;
                // otherwise, when chkRestorePermissionFile is checked, they are collected into
                // cTmpColRest with no node.
                if (!strNode.Contains(@"Permission Files:\p@") || chkShowPermission.Checked)
                {
                    // A trailing backslash is trimmed, so "Root\" and "Root" name the same node.
                    if (strRootNode.EndsWith(@"\")) strFirstNode = strRootNode.Substring(0, strRootNode.Length - 1);
                    else strFirstNode = strRootNode ;


                    if (strNode.EndsWith(@"\")) strSecondNode = strNode.Substring(0, strNode.Length - 1);
                    else strSecondNode = strNode;


                    //only add if node does not exist
                    trnNode = FindByText(strFirstNode, strRootNode, true, null);

                    // Node keys are the path so far plus a trailing backslash, starting from the
                    // root text.
                    strPath = strFirstNode + @"\";
                    if (trnNode == null)
                    {

                        
                        // The specially named roots get fixed image indexes 3, 4, 5, 14 and 6, the
                        // same values CustomIcon returns for them; the icon-6 root starts with the
                        // shared colRestore as its Tag.
                        if (strFirstNode == "System State")
                            trnNode = tvwSelection.Nodes.Add(strPath, strFirstNode, 3, 3);

                        else if (strFirstNode == "Active Directory")
                            trnNode = tvwSelection.Nodes.Add(strPath, strFirstNode, 4, 4);

                        else if (strFirstNode == "SQL Server")
                            trnNode = tvwSelection.Nodes.Add(strPath, strFirstNode, 5, 5);

                        else if (strFirstNode == "SharePoint")
                            trnNode = tvwSelection.Nodes.Add(strPath, strFirstNode, 14, 14);

                        else if (strFirstNode == "Exchange Server")
                            trnNode = tvwSelection.Nodes.Add(strPath, strFirstNode, 6, 6);
                        else
                            trnNode = tvwSelection.Nodes.Add(strPath, strFirstNode);

                        if (strFirstNode == "Exchange Server") trnNode.Tag = tmpcol;
                        else trnNode.Tag = objNull;
                    }

                    // Roots expand as results arrive, except the two root texts tested below,
                    // which are collapsed.
                    trnNode.Expand();
					if (strFirstNode.Contains("VMware"))
						trnNode.Collapse();
					else if (strFirstNode.Contains("Hyper-V"))
						trnNode.Collapse();

                    strLen = strFirstNode.Length;
                    strFString = strSecondNode;


                    // Walks each backslash of the trimmed node text, and the segment before the
                    // first one is not added. Trace for "C:\Data\a.txt": the first backslash is at
                    // 2 and GetChild gives "Data"; the next is at 7 and gives "a.txt"; no further
                    // backslash ends the loop, leaving the key "<root>\Data\a.txt\".
                    strIndex = strFString.IndexOf(@"\");
                    if (strIndex > 0)
                    {
                        while (strIndex > 0)
                        {
                            strLen = strIndex;
                            // Starting one position before the backslash makes GetChild find that
                            // same backslash and return the segment after it.
                            strChild = GetChild(strFString, strIndex - 1);
                            if (strChild != null)
                            {
                                strPath = strPath + strChild + @"\";
                                // A match for this key is reused only when its FullPath, with the
                                // tree's backslash separator, equals the key without its trailing
                                // backslash; otherwise a new node goes under the current one.
                                trnCurrNode = FindByText(strChild, strPath, false, trnNode);

                                if (trnCurrNode == null)
                                {
                                    iCheck = CustomIcon(strFirstNode, strChild, strPath);
                                    if (iCheck == 1)
                                    {
                                        trnCurrNode = trnNode.Nodes.Add(strPath, strChild, 1, 2);
                                    }
                                    else if (iCheck == 12)
                                    {
                                        trnCurrNode = trnNode.Nodes.Add(strPath, strChild, "ini");
                                    }
                                    else
                                    {
                                        trnCurrNode = trnNode.Nodes.Add(strPath, strChild, iCheck, iCheck);
                                    }
                                    // Icons 7 to 11 mark mailbox-store contents, whose nodes share
                                    // the colRestore; other nodes hold the placeholder cRestore.
                                    // The current parent's Tag is overwritten as well.
                                    if (iCheck > 6 && iCheck < 12)
                                    {
                                        trnNode.Tag = tmpcol;
                                        trnCurrNode.Tag = tmpcol;
                                    }
                                    else
                                    {
                                        trnNode.Tag = objNull;
                                        trnCurrNode.Tag = objNull;
                                    }
                                    trnNode = trnCurrNode;

                                }
                                else if (trnCurrNode.FullPath == Manager.UnAppendBS(strPath))
                                {
                                    trnNode = trnCurrNode;
                                }

                                else
                                {
                                    iCheck = CustomIcon(strFirstNode, strChild, strPath);
                                    if (iCheck == 1)
                                    {
                                        trnNode = trnNode.Nodes.Add(strPath, strChild, 1, 2);
                                    }
                                    else if (iCheck == 12)
                                    {
                                        trnNode = trnNode.Nodes.Add(strPath, strChild, "ini");
                                    }
                                    else
                                    {
                                        trnNode = trnNode.Nodes.Add(strPath, strChild, iCheck, iCheck);
                                    }

                                    if (iCheck > 6 && iCheck < 12)
                                    {
                                        trnNode.Tag = tmpcol;
                                    }
                                    else
                                    {
                                        trnNode.Tag = objNull;
                                    }
                                }
                            }


                            // strLen holds the position of the backslash just handled, so the
                            // search resumes past it.
                            strIndex = strFString.IndexOf(@"\", strLen + 1);
                        }
                    }
                    else
                    {
                        {
                            // Without any backslash, the whole node text becomes a single child of
                            // the root.
                            strChild = strNode;

                            strPath = strPath + strChild + @"\";
                            trnCurrNode = FindByText(strChild, strPath, false, trnNode);

                            if (trnCurrNode == null)
                            {
                                iCheck = CustomIcon(strFirstNode, strChild, strPath);
                                if (iCheck == 1)
                                {
                                    trnCurrNode = trnNode.Nodes.Add(strPath, strChild, 1, 2);
                                }
                                else if (iCheck == 12)
                                {
                                    trnCurrNode = trnNode.Nodes.Add(strPath, strChild, "ini");
                                }
                                else
                                {
                                    trnCurrNode = trnNode.Nodes.Add(strPath, strChild, iCheck, iCheck);
                                }
                                if (iCheck > 6 && iCheck < 12)
                                {
                                    trnCurrNode.Tag = tmpcol;
                                }
                                else
                                {
                                    trnCurrNode.Tag = objNull;
                                }
                                trnNode = trnCurrNode;
                            }
                            else
                            {
                                // When a node with this key already exists, a new node is still
                                // added under the current one, tagged with its key string unless
                                // its icon is in the 7 to 11 range.
                                iCheck = CustomIcon(strFirstNode, strChild, strPath);
                                if (iCheck == 1)
                                {
                                    trnNode = trnNode.Nodes.Add(strPath, strChild, 1, 2);
                                }
                                else if (iCheck == 12)
                                {
                                    trnNode = trnNode.Nodes.Add(strPath, strChild, "ini");
                                }
                                else
                                {
                                    trnNode = trnNode.Nodes.Add(strPath, strChild, iCheck, iCheck);
                                }

                                if (iCheck > 6 && iCheck < 12)
                                {
                                    trnNode.Tag = tmpcol;
                                }
                                else
                                {
                                    trnNode.Tag = strPath;
                                }
                            }
                        }
                    }

                    // The deepest node gets the final Tag. A leaf with CustomIcon 1 switches to
                    // image 12, icons 6 to 11 append cRest to the node's colRestore, and anything
                    // else holds cRest itself. A Tag that is not a colRestore fails the cast,
                    // which is logged, and the item is skipped.
                    if (trnNode != null)
                    {
                        iCheck = CustomIcon(strFirstNode, trnNode.Text, strPath);
                        if (iCheck == 1)
                        {
                            trnNode.ImageIndex = 12;
                            trnNode.SelectedImageIndex = 12;
                        }

                        if (iCheck >= 6 && iCheck < 12)
                        {
                            try
                            {
                                tmpcol = (colRestore)trnNode.Tag;
                                if (tmpcol == null)
                                    tmpcol = new colRestore();
                                tmpcol.Add(cRest);
                                trnNode.Tag = tmpcol;
                            }
                            catch (Exception Ex)
                            {
                                Manager.WriteLog("Exchange Entry couldn't be added to the TreeView List, Item: " + strNode + " Error: " + Ex.Message, 0);
                            }
                        }
                        else
                            trnNode.Tag = cRest;
                    }


                    // colRestore.SChecked is static state; when it is set, each added leaf is
                    // checked and the selected-file count label is refreshed from cRestoreList.
                    if (colRestore.SChecked)
                    {
                        trnNode.Checked = true;
                    }

                    if (colRestore.SChecked)
                        lblFilesSelected.Text = cRestoreList.FileCount.ToString();
                }

                else if (chkRestorePermissionFile.Checked)
                {
                    if (tmpcol == null)
                        tmpcol = new colRestore();
                    tmpcol.Add(cRest);
                    cTmpColRest.Add(cRest);
                    Manager.WriteLog("Search Query - " + cRest.FileName + ", cTmpColRest count - " + cTmpColRest.Count, 3);
                }
            }
            catch (Exception Ex)
            {
                // Any failure while adding is shown in a message box, and the item is dropped.
                MessageBox.Show(Ex.Message + "in loading items");
            }
		}

		/// <summary>
		/// Updates file information with FTP XML as it would contain extra information than the DB
		/// </summary>
		public void UpdateFileDelegate(cRestore cRest)
		{
			// Invoke applies the update on the window's thread and blocks the caller until it is
			// done.
			UpdateFileInfo aItem = new UpdateFileInfo(UpdateFileInformation);
			object[] objArgs = new object[1];
			objArgs[0] = cRest;
			Invoke(aItem, objArgs);
		}

        public void DelegateFileFinishRestore(long lngFileID)
        {
            // Marshals the notification so OnFileRestoreFinished is raised on the window's thread,
            // blocking the caller until handlers return.
            FileFinishRestore aItem = new FileFinishRestore(MarkFileRestored);
            object[] objArgs = new object[1];
            objArgs[0] = lngFileID;
            Invoke(aItem, objArgs);
        }

        private void MarkFileRestored(long lngFileID)
        {
            FileIDEventArgs e = new FileIDEventArgs();
            e.FileID = lngFileID;
            this.OnFileRestoreFinished(e);
        }

		/// <summary>
		/// Update File Information
		/// </summary>
		public void UpdateFileInformation(cRestore cRest)
		{
			cRestore t1 = null;        
			// The matching entry is found by StoreName; with no match the extra information is
			// discarded. Only base-file details, SQL details and dependency data are copied, and
			// the entry's own status and sizes stay as they are.
			t1 = cRestoreList.EntryByStoreName(cRest.StoreName);

			if (t1 != null)
			{
				t1.HasFullInformation = cRest.HasFullInformation;
				t1.BasePatchName = cRest.BasePatchName;

				t1.SQLInstance = cRest.SQLInstance;
				t1.SQLUser = cRest.SQLUser;
				t1.SQLPass = cRest.SQLPass;
				t1.AddBaseInfo(cRest.bRcdID,
										cRest.bFileName,
										cRest.bExt,
										cRest.bSubFolder,
										cRest.bSNID,
										cRest.bDateStamp,
										cRest.bAttrib,
										cRest.bFileName,
										cRest.bStoreMethod,
										cRest.bStoreName,
										cRest.bEncryptMethod,
										cRest.bOrigSize,
										cRest.bPrepSize,
										cRest.bBaseExists);

				t1.HasDependentFile = cRest.HasDependentFile;
				t1.DependentFolder = cRest.DependentFolder;
			}

		}

		/// <summary>
		/// A Custom Icon with array can handle all the icons the tree
		/// </summary>
		private int CustomIcon(string strRootNode, string strNodeText, string strFullText)
		{
			// Maps a node to an image index from its root text; under the icon-6 root the node
			// text is tested first, then the full path. Example: node text User1 with a full path
			// holding MailBoxes after the root returns 11. The path starts with the root text, so
			// a match is never at index 0. Roots not listed give 1, and an exception gives 0.
			int iRetVal = 0;
			try
			{
                if (strRootNode == "System State")
                    iRetVal = 3;
                else if (strRootNode == "Active Directory")
                    iRetVal = 4;
                else if (strRootNode == "SQL Server")
                    iRetVal = 5;
                else if (strRootNode == "SharePoint")
                    iRetVal = 14;
                else if (strRootNode == "Exchange Server")
                {
                    if (strNodeText == "Exchange Server")
                        iRetVal = 6;
                    else if (strNodeText == "Public Folders")
                        iRetVal = 7;
                    else if (strNodeText == "Address Lists")
                        iRetVal = 9;
                    else if (strNodeText == "MailBoxes")
                        iRetVal = 10;
                    else if (strFullText.IndexOf("Public Folders") > 0)
                        iRetVal = 8;
                    else if (strFullText.IndexOf("Address Lists") > 0)
                        iRetVal = 9;
                    else if (strFullText.IndexOf("MailBoxes") > 0)
                        iRetVal = 11;
                    else
                        iRetVal = 2;

                }

                else
                    iRetVal = 1;
			}
			catch (System.Exception)
			{

			}
			

			return iRetVal;
		}


		/// <summary>
		/// Gets the next sub directory from the given text
		/// </summary>
		private string GetChild(string sText, int intStartIndex)
		{
			// Returns the text between the first backslash at or after intStartIndex and the next
			// backslash, or the string's end. A backslash only at position 0, no backslash, or an
			// empty segment such as the middle of "a\\b" gives null.
			int pos = 0;
			int epos = 0;
			string sRetVal = null;

			pos = sText.IndexOf(@"\", intStartIndex);

			if (pos > 0)
				epos = sText.IndexOf(@"\", pos + 1);

			if (epos <= 0)
				epos = sText.Length;

			if (pos > 0)
                sRetVal = sText.Substring(pos + 1, epos - pos - 1);

			if (sRetVal == "")
				sRetVal = null;

			return sRetVal;
		}

		public void AddItemToRestore(cRestore cRest)
		{
			// Adds straight to the restore list without touching the tree or its check marks.
			cRestoreList.Add(cRest);
		}

		/// <summary>
		/// Recomputes the parent's check mark after nodeSource changed, then climbs until the
		/// parent is a root, which is updated but not climbed from. A root or parentless nodeSource
		/// is left alone.
		/// </summary>
		private void CheckParent(TreeNode nodeSource)
		{
			int iCount;
			bool bRootNode = false;
			TreeNodeCollection tcRootNodes = tvwSelection.Nodes;
			TreeNode ChildNodes;

			try
			{


				// If source is root node return, do nothing
				foreach (TreeNode tn in tcRootNodes)
				{
					if (tn == nodeSource) return;
				}

				//If source parent is root node return, do nothing
				if (nodeSource.Parent == null) return;

				// A checked node with children sets its parent by whether any of those children is
				// checked, so none checked unchecks the parent; a checked leaf always checks its
				// parent.
				iCount = 0;
				//Process the child node(First Level child)
				if (nodeSource.Checked)
				{
					//Parent node is selected , then Process the child nodes of this Parent
					ChildNodes = nodeSource.FirstNode;
					if (ChildNodes != null)
					{
						while (ChildNodes != null)
						{
							if (ChildNodes.Checked)
								iCount = iCount + 1;

							ChildNodes = ChildNodes.NextNode;
						}

						if (iCount > 0)
							nodeSource.Parent.Checked = true;


						else
							nodeSource.Parent.Checked = false;
					}
					else if (nodeSource.Checked)
						nodeSource.Parent.Checked = true;
				}
				else
				{
					//Child is deselected , need to process the sibling nodes
					foreach (TreeNode tn in nodeSource.Parent.Nodes)
					{
						// An unchecked node leaves the parent checked only if some sibling still
						// is; with two siblings, unchecking one while the other stays checked
						// keeps the parent checked.
						if (tn.Checked)
							iCount = iCount + 1;
					}

					if (iCount > 0)
						nodeSource.Parent.Checked = true;
					else
						nodeSource.Parent.Checked = false;
				}




				//check if the source parent is ROot Node,Do nothing return 
				foreach (TreeNode tn in tcRootNodes)
				{
					// Recursion stops once the parent is one of the roots.
					if (nodeSource.Parent == tn)
						bRootNode = true;
				}

				if (!bRootNode)
					CheckParent(nodeSource.Parent);

			}
			catch (System.Exception Ex)
			{
				// Errors are reported in a message box rather than passed to the caller.
				MessageBox.Show("Error in making selection (parent node), Error Information: " + Ex.Message);
			}
		}

	}
}
