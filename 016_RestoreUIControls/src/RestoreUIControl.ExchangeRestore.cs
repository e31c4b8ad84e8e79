/*
 * Holds the restore control's tree-selection helpers, progress-list setup, registry lookups and
 * the background Exchange restore. ExchangeRestore sets bExchRestoreinProgress and queues
 * RestoreExch on the thread pool. RestoreExch reads version flags from the Exchange plugin
 * registry key and passes the work to RestoreExch2010 or to RestoreExchange with one of two client
 * objects. RestoreExch2010 either restores each queued item through an RBExch2010 session or
 * copies its files as .pst files into Exch2010RedirectLocation. It reports to the UI through
 * Invoke and cRestoreList status updates, then deletes the temporary folders it recorded.
 * setTempPathParams has to run first, because item folders are found under Manager.RefPath and
 * strRefpath.
 */
using System;
using System.IO;
using System.Runtime;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using System.Collections;
using Microsoft.Win32;
using VssLibrary;

using RBSysLibNet82;


namespace Restore.UIControls 
{
	public partial class RestoreUIControl : System.Windows.Forms.UserControl 
	{
		/// <summary>
		/// Public wrapper that exposes the private hasActiveDirectory check under a shorter name.
		/// </summary>
		public bool hasActDir(string sServer)
		{
			return hasActiveDirectory(sServer);
		}

		/// <summary>
		/// Recursively copies the parent's Checked state to every descendant, depth first, so
		/// checking one node checks its whole subtree. Any exception is shown in a message box
		/// rather than thrown to the caller.
		/// </summary>
		private void CheckChildren(TreeNode nodeSource) 
		{
			try
			{
				foreach( TreeNode nodeDest in nodeSource.Nodes ) 
				{   //Change the state of the contact node.
					nodeDest.Checked = nodeSource.Checked;
					CheckChildren(nodeDest);
				}
			}
			catch(Exception vException)
			{
				MessageBox.Show("Error in making selection (child nodes), Error Information: " +vException.Message);
			}
		}

	/// <summary>
	/// Finds a node in tvwSelection by display text. The first backslash-separated segment of
	/// sNodeTag picks the root; with bRoot false the search then goes down one level per further
	/// backslash. When cNode is given, the root search is skipped and only cNode's direct children
	/// are matched against sNodeName.
	/// </summary>
	private TreeNode FindByText(string sNodeName, string sNodeTag, Boolean bRoot, TreeNode cNode)
	{
		TreeNode FoundNode = null;
		TreeNode childNode = null;

		TreeNodeCollection nodes = tvwSelection.Nodes;
		int npos = 0;
		string tag = sNodeTag;
		// For "A\B\C" npos is 1, so the root text searched for is "A". When npos is 0 (a leading
		// backslash), the whole string is used as the root text.
		npos = sNodeTag.IndexOf("\\");
		if (npos >0)
		{
			tag = sNodeTag.Substring(0, npos);
		}


		if (cNode == null)
		{
			foreach (TreeNode node in nodes)
			{
				if (node.Text == tag)
				{
					FoundNode = node;
					break;
				}
			}
		}
		else
		{
			FoundNode = cNode;
		}

		if (!bRoot)
		{
			if (cNode == null)
			{
				// Searching from npos finds the same first backslash again, so GetChild is called
				// once per backslash position: with "A\B\C" it gets 1, then 3.
				npos = sNodeTag.IndexOf("\\", npos);
				while (npos > 0)
				{
					tag = GetChild(sNodeTag, npos);
					if (tag != null)
					{
						childNode = null;
						foreach (TreeNode node in FoundNode.Nodes)
						{
							if (node.Text == tag)
							{
								childNode = node;
								break;
							}
						}
						// If no child matches at a level, FoundNode stays where it is and the walk
						// continues from that node.
						if (childNode != null)
						{
							FoundNode = childNode;
						}

					}
					npos = sNodeTag.IndexOf("\\", npos+1);
				}
			}
			else
			{
				foreach (TreeNode node in FoundNode.Nodes)
				{
					if (node.Text == sNodeName)
					{
						childNode = node;
						break;
					}
				}
				if (childNode != null)
				{
					FoundNode = childNode;
				}
			}
		}

		return FoundNode;
	}

	/// <summary>
	/// Same walk as FindByText, but it matches on each node's Tag string instead of its Text. Root
	/// tags are compared with a trailing backslash.
	/// </summary>
	private TreeNode FindByTag(string sNodeName, string sNodeTag, Boolean bRoot, TreeNode cNode)
	{
		TreeNode FoundNode = null;
		TreeNode childNode = null;

		TreeNode currentNode;

		TreeNodeCollection nodes = tvwSelection.Nodes;
		int npos = 0;
		string tag = sNodeTag;
		npos = sNodeTag.IndexOf("\\");
		if (npos >0)
		{
			tag = sNodeTag.Substring(0, npos);
		}

		// Root tags are stored with a trailing separator, so "A\B" is matched against a root whose
		// Tag is "A\".
		if (!(tag.EndsWith("\\")))
		{
			tag = tag + "\\";
		}
		

		if (cNode == null)
		{
			foreach (TreeNode node in nodes)
			{
				if (node.Tag.ToString() == tag)
				{
					FoundNode = node;
					break;
				}
			}
		}
		else
		{
			FoundNode = cNode;
		}

		if (!bRoot)
		{
			if (cNode == null)
			{
				// Starts after the first backslash, so unlike FindByText the first separator is
				// not passed to GetChild: for "A\B\C" only position 3 is used.
				npos = sNodeTag.IndexOf("\\", npos+1);
				while (npos > 0)
				{
					tag = GetChild(sNodeTag, npos);
					if (tag != null)
					{
						currentNode = FoundNode.FirstNode;
						
						while (currentNode != null)
						{
							if (currentNode.Tag.ToString() == tag)
							{
								childNode = currentNode;
								break;
							}
							currentNode = currentNode.NextNode;
						}
						if (childNode != null)
						{
							FoundNode = childNode;
						}

					}
					npos = sNodeTag.IndexOf("\\", npos+1);
				}
			}
			else
			{
				// With a starting node, a child matches only when its Tag equals the full
				// sNodeTag, not just the last segment.
				foreach (TreeNode node in FoundNode.Nodes)
				{
					if (node.Tag.ToString() == sNodeTag)
					{
						childNode = node;
						break;
					}
				}
				if (childNode != null)
				{
					FoundNode = childNode;
				}
			}
		}

		return FoundNode;
	}
	/// <summary>
	/// Prepares the three progress list views. The file progress list and the summary list have
	/// their rows cleared. Columns are added only while a list has none, so repeated calls do not
	/// duplicate headers.
	/// </summary>
	private void InitializeProgress()
	{
		ProgressGLList.Items.Clear();
		if (ProgressGLList.Columns.Count <= 0)
		{
			// When bLoadCustom is set, headers come from the language file's "restore" section.
			// The last argument matches the English text used otherwise.
			if (bLoadCustom)
			{
				ProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "FileName", "FileName"), 100);
				ProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Path", "Path"), 100);
				ProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Size", "Size"), 80);
				ProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Process", "Process"), 80);
				ProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Status", "Status"), 100);
			}
			else
			{
				ProgressGLList.Columns.Add("FileName", 100);
				ProgressGLList.Columns.Add("Path", 100);
				ProgressGLList.Columns.Add("Size", 80);
				ProgressGLList.Columns.Add("Process", 80);
				ProgressGLList.Columns.Add("Status", 100);
			}
		}

		RProgressGLList.Items.Clear();
		if (RProgressGLList.Columns.Count <= 0)
		{

			if (bLoadCustom)
			{
				// The first summary column has an empty header.
				RProgressGLList.Columns.Add("", 100);
				RProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Selected", "Selected"), 100);
				RProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Restored", "Restored"), 100);
				RProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "NotRestored", "Not Restored"), 100);
			}
			else
			{
				RProgressGLList.Columns.Add("", 100);
				RProgressGLList.Columns.Add("Selected", 100);
				RProgressGLList.Columns.Add("Restored", 100);
				RProgressGLList.Columns.Add("Not Restored", 100);
			}
		}

		if (EProgressGLList.Columns.Count <= 0)
		{
			if (bLoadCustom)
			{
				EProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "FileName", "Filename"), 100);
				EProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Path", "Path"), 100);
				EProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Size", "Size"), 80);
				EProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Process", "Process"), 80);
				EProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Error", "Error"), 100);
			}
			else
			{
				EProgressGLList.Columns.Add("FileName", 100);
				EProgressGLList.Columns.Add("Path", 100);
				EProgressGLList.Columns.Add("Size", 80);
				EProgressGLList.Columns.Add("Process", 80);
				EProgressGLList.Columns.Add("Error", 100);
			}
		}
	}


	/// <summary>
	/// Reads the flag named strKey from the backup settings registry key and the path stored under
	/// strKey + "Path". For strKey "X" it reads "X" and "XPath". The method returns true only if
	/// the flag's text equals "true", ignoring case.
	/// </summary>
	private bool GetLocalBackupPath(ref string strPath, string strKey)
	{
		bool bRetVal = false;
		string strValue = null;

		try
		{
			RegistryKey OurKey = Microsoft.Win32.Registry.LocalMachine;
			RegistryKey OurKey2 = OurKey.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");
			try
			{

				// A missing key or value makes OpenSubKey or GetValue return null. The resulting
				// exception lands in the inner catch, which returns false and sets strPath to "".
				strValue = OurKey2.GetValue(strKey).ToString();
				if (strValue.ToLower() == "true")
				{
					bRetVal = true;
				}
				else
				{
					bRetVal = false;
				}

				strPath = OurKey2.GetValue(strKey + "Path").ToString();
			}
			catch(Exception ex)
			{
				bRetVal = false;
				strPath = "";
			}
		}
		catch(Exception ex)
		{
			// Reached only if opening the key itself throws. In that case strPath keeps the
			// caller's value and false is returned.
			;
		}
		return bRetVal; 
	}

	/// <summary>
	/// Returns the registry value as text. An empty or unreadable value gives "0", and null is
	/// returned only when opening the key throws.
	/// </summary>
	private string GetRestoreOverrideStatus(string strKey)
	{
		string strKeyVal = null;

		try
		{
			RegistryKey OurKey = Microsoft.Win32.Registry.LocalMachine;
			RegistryKey OurKey2 = OurKey.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");
			try
			{	
				strKeyVal = OurKey2.GetValue(strKey).ToString();
				if (strKeyVal == "")
				{
					strKeyVal = "0";
				}
			}
			catch(Exception ex)
			{
				strKeyVal = "0";
			}

		}
		catch(Exception Ex)
		{
			;
		}

		return strKeyVal;
	}

	/// <summary>
	/// The same two paths are stored in cRestoreList, in this control and in Manager.
	/// RestoreExch2010 reads strRefpath for the session temp folder and Manager.RefPath for the
	/// item folders, so all copies must match.
	/// </summary>
	public void setTempPathParams(string sRefpath, string sPatchRefPath)
	{
		cRestoreList.RefPath = sRefpath;
		cRestoreList.PatchRefPath = sPatchRefPath;
		strRefpath = sRefpath;
		strPatchRefPath = sPatchRefPath;
		Manager.RefPath = sRefpath;
		Manager.PatchRefPath = sPatchRefPath;
	}

	/// <summary>
	/// Any non-empty "exch2010" value counts as present. A missing key or value throws and gives
	/// false.
	/// </summary>
	public bool isExch2010()
	{
		try
		{
			RegistryKey OurKey = Microsoft.Win32.Registry.LocalMachine;
			RegistryKey OurKey2 = OurKey.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server");


			string strValue = OurKey2.GetValue("exch2010").ToString();
			if (strValue != "")
			{
				return true;
			}
			else
			{
				return false;
			}

		}
		catch (Exception ex)
		{
			return false;
		}
	}

    /// <summary>
    /// Same check as isExch2010 for the "exch2013" value.
    /// </summary>
    public bool isExch2013()
    {
        try
        {
            RegistryKey OurKey = Microsoft.Win32.Registry.LocalMachine;
            RegistryKey OurKey2 = OurKey.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server");


            string strValue = OurKey2.GetValue("exch2013").ToString();
            if (strValue != "")
            {
                return true;
            }
            else
            {
                return false;
            }

        }
        catch (Exception ex)
        {
            return false;
        }
    }
	/// <summary>
	/// The flag is set before queuing, so it is already true when this returns. RestoreExch2010 and
	/// the failure handler in RestoreExch clear it.
	/// </summary>
	private void ExchangeRestore()
	{
		//	ThreadPool to restore an Exchange backup in a seperate thread
		object state = null;
		bExchRestoreinProgress = true;
		ThreadPool.QueueUserWorkItem(new WaitCallback(RestoreExch),state);
	}

	/// <summary>
	/// Runs on a thread-pool thread and picks the restore path from registry flags, with 2013
	/// first, then 2010, then "64Bit", then the default session.
	/// </summary>
	private void RestoreExch(object state)
	{
		bool bExchange2007 = false;
		bool bExchange2010 = false;
		bool bExchange2013 = false;

		// With no queued Exchange items nothing runs, and the in-progress flag is not touched
		// here.
		if (cRestoreList.ExchRestoreCount() > 0)
		{
			//Exchange2010 restore starts
			try
			{
				try
				{
					
					RegistryKey OurKey = Microsoft.Win32.Registry.LocalMachine;
					RegistryKey OurKey2 = OurKey.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server");

					// All three reads share one try block. If "64Bit" is missing, the exception
					// skips the 2010 and 2013 reads, and the default session path is taken even
					// when those values exist.
					string is64Bit = OurKey2.GetValue("64Bit").ToString();
					if (is64Bit.ToLower() == "true")
					{
						bExchange2007 = true;
					}

					string exch2010 = OurKey2.GetValue("exch2010").ToString();
					if (exch2010 != "")
					{
						bExchange2010 = true;
                        bExchange2013 = false;
					}

                    string exch2013 = OurKey2.GetValue("exch2013").ToString();
                    if (exch2013 != "")
                    {
                        // 2013 sets both flags, so both versions go through RestoreExch2010, with
                        // only the version label differing.
                        bExchange2013 = true;
                        bExchange2010 = true;
                    }

				}
				catch(Exception ex)
                {
				}

				if (bExchange2013)
				{
					Manager.WriteLog("Exchange 2013 detected", 0);
					RestoreExch2010("2013");
				}
				else if (bExchange2010)
				{
					Manager.WriteLog("Exchange 2010 detected", 0);
					RestoreExch2010("2010");
				}
				else if (bExchange2007)
				{
					Manager.WriteLog("Exchange 2007 detected", 0);
					RemoteExchClient.ExchangeClient rExch2007 = new RemoteExchClient.ExchangeClient();
					RestoreExchange(rExch2007);
				}
				else
				{
					// Used when no version flag was found, including when the registry reads
					// failed.
					ExchangeBackup.Session rExch = new ExchangeBackup.Session();
					RestoreExchange(rExch);
				}



			}
			catch (Exception ex)
			{
                Manager.WriteLog("Error in Exchange Restore: " + ex.Message, 0);
				// Status 5 is used with failure text and 4 with success text in every
				// UpdateExchItems call. Here every queued Exchange item is marked failed and
				// removed.
				cRestoreList.UpdateAllExchItems("Exchange Server Restore Failed, Reason: " + ex.Message, 5);
				cRestoreList.RemoveAllExchangeItems();
				hasExchangeRestoreErrors = true;
				bExchRestoreinProgress = false;
			}
		}
	}

	/// <summary>
	/// Restores the queued Exchange items on the worker thread. In direct mode each item's backup
	/// files are fed through an RBExch2010 session; in redirect mode they are copied as .pst files.
	/// exchList collects the temporary folders to delete at the end.
	/// </summary>
	private void RestoreExch2010(string strExch)
	{
		ArrayList itemList;
		ArrayList exchList = new ArrayList();
		string strServerName = null;
		string strUsername = null;
		string strPassword = null;
		string strVersion = "1";
		bool bItemFailed = false;

		//begin Exchange 2010 only stuff

		if (!bExch2010Redirect )
		{
			try
			{
				// The session is stored in the rExch2010 field and created anew on each call in
				// direct mode.
				rExch2010 = new RBExch2010.session();

				rExch2010.IsRestore = true;
				rExch2010.RestoreLog = Manager.LogFile;
			}
			catch(Exception ex2)
			{
                Manager.WriteLog("Error in creating Exchange Session: " + ex2.Message, 0);
				this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Error: " + ex2.Message});
				hasExchangeRestoreErrors = true;
				bItemFailed = true;
			}
        
			// Placeholder entry, skipped by the delete loop because it equals " ".
			exchList.Add(" ");

			if (cRestoreList.ExchRestoreCount()> 0)
			{
				//fill in the registry stuff for exch2010
				RegistryKey OurKey = Microsoft.Win32.Registry.LocalMachine;
				RegistryKey OurKey2 = OurKey.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server");
			
				try
				{
					// Credentials are decoded with StringDecrypt because strVersion is set to "1"
					// above. A failed read is only logged and leaves the values null.
					strServerName = OurKey2.GetValue("ServerName").ToString();
					if (strVersion == "1")
					{
						strUsername = StringDecrypt(OurKey2.GetValue("Username").ToString());
						strPassword = StringDecrypt(OurKey2.GetValue("Password").ToString());
					}
					else
					{
						strUsername = DecryptString(OurKey2.GetValue("Username").ToString());
						strPassword = DecryptString(OurKey2.GetValue("Password").ToString());
					}
				}
				catch(Exception Ex3)
				{
                    Manager.WriteLog("Error in reading Exchange Server Connection parameters: " + Ex3.Message, 0);
				}

				//connect to the exchange server and create a session object
				try
				{
					// gExch2010Connected is kept beyond this call, so the connect step runs only
					// while it is false. A non-empty result from GetExchangeServers counts as a
					// successful connection.
					if (!gExch2010Connected)
					{

						this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Connecting to Exchange Server"});

						rExch2010.ExchServerName = strServerName;
						rExch2010.ExchUsername = strUsername;
						rExch2010.ExchPassword = strPassword;
						// The session's temp folder is the "Exchange Server" folder under
						// strRefpath, which setTempPathParams provides.
						string exchTempPath = AppendBS(strRefpath) + "Exchange Server";
						rExch2010.ExchTemp = AppendBS(exchTempPath);
						rExch2010.LogLevel = 2;

						rExch2010.Version = "V11.3.0";
						String sConnectStatus = rExch2010.GetExchangeServers();

						if (sConnectStatus != "")
						{
							gExch2010Connected = true;
						}
						else
						{
							gExch2010Connected = false;
                            Manager.WriteLog("\n Error connecting to Exchange " + strExch + ": " + rExch2010.Messages(), 0);
							this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Error connecting to Exchange Server"});
							hasExchangeRestoreErrors = true;
							bItemFailed = true;
						}
					}
				}
				catch(Exception Ex4)
				{
                    Manager.WriteLog("\n Error: " + Ex4.Message, 0);
					this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Error: " + Ex4.Message});
					hasExchangeRestoreErrors = true;
					bItemFailed = true;
				}

				if (gExch2010Connected)
				{
						
					// Items are removed from cRestoreList as they finish, so the enumerator is
					// fetched again at the end of each pass (see below).
					itemList = cRestoreList.ExchangeList;
					IEnumerator itemEnum = itemList.GetEnumerator();
					while (itemEnum.MoveNext())
					{
						string exchItem = (string)itemEnum.Current;
						Manager.WriteLog("Restore Exchange Item " + exchItem, 0);

						// Each item's backup files are expected in RefPath\Exchange Server\<item>.
						string item = Path.Combine(Manager.AppendBS(Manager.RefPath) + "Exchange Server", exchItem);

						Manager.WriteLog("Item path: " + item, 0);
						this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Updating " + exchItem});

						try
						{
					
							string[] exchFiles = Directory.GetFiles(item);

							foreach (string fExchFile in exchFiles)
							{
								// Files are restored one at a time. The loop polls
								// isRestoreRunning until the session finishes, with no sleep
								// between checks.
								rExch2010.StartRestore(exchItem, item, Path.GetFileName(fExchFile));
								while (rExch2010.isRestoreRunning())
								{
									// Cancelling returns at once, which skips deleting the
									// temporary folders and the final error-flag update.
									// bExchRestoreinProgress is still cleared.
									if (Manager.ProcessCancelled)
									{
										this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Restore Cancelled"});
										bExchRestoreinProgress=false;
										return;
									}
									// Errors reported mid-restore fail and remove the item.
									// hasRestoreErrors is reset so the same error is not handled
									// again on the next poll.
									if ((rExch2010.hasRestoreErrors))
									{
										cRestoreList.UpdateExchItems(exchItem, "Exchange Server Folder Restore Failed, Path(" + exchItem + ") Reason: " + rExch2010.sessionerror(),5);
										this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Update Failed, " + exchItem});
										cRestoreList.RemoveExchangeItem(exchItem);
										Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + exchItem + ") Reason: " + rExch2010.sessionerror(), 0);
										bItemFailed = true;
										rExch2010.hasRestoreErrors = false;
										hasExchangeRestoreErrors = true;
									}
								}
							}
							// Success is judged once after all of the item's files have been
							// processed. Only successful items have their folder recorded for
							// deletion.
							if (rExch2010.isRestoreSucessful())
							{
								cRestoreList.UpdateExchItems(exchItem, "Exchange Server Folder Restore Finished Successfully.",4);
								this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Update Successful, " + exchItem});
								cRestoreList.RemoveExchangeItem(exchItem);
								rExch2010.hasRestoreErrors = false;
								hasExchangeRestoreErrors = true;

								try
								{
									if (exchList.Count > 0)
									{
										if (!exchList.Contains(item))
										{
											exchList.Add(item);
										}
									}
									else
									{
										exchList.Add(item);
									}
								}
								catch(Exception exDel1)
								{
								}
							}
							else
							{
								cRestoreList.UpdateExchItems(exchItem, "Exchange Server Folder Restore Failed, Path(" + exchItem + ") Reason: " + rExch2010.sessionerror(),5);
								this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Update Failed, " + exchItem});
								cRestoreList.RemoveExchangeItem(exchItem);
								Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + exchItem + ") Reason: " + rExch2010.sessionerror(), 0);
								bItemFailed = true;
								rExch2010.hasRestoreErrors = false;
								hasExchangeRestoreErrors = true;
							}
						}
						catch(Exception Ex5)
						{
							// An exception such as a missing item folder drops the item without a
							// status update.
							cRestoreList.RemoveExchangeItem(exchItem);
							this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Error in Updating Exchange Objects,Error: " + Ex5.Message});
							hasExchangeRestoreErrors = true;
						}
						// Fetching a fresh enumerator restarts the walk over whatever items
						// remain, since the ones just handled have been removed.
						itemList = cRestoreList.ExchangeList;
						itemEnum = itemList.GetEnumerator();
					}
				}
				else
				{
                    Manager.WriteLog("\n Error: Error connecting to Exchange Server", 0);
					this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Error: Error connecting to Exchange Server"});

					bItemFailed = true;

					// Without a connection, every queued item is marked failed and removed, and
					// its name is recorded in exchList.
					itemList = cRestoreList.ExchangeList;
					foreach (string exchItem in itemList)
					{
						cRestoreList.UpdateExchItems(exchItem, "Exchange Server Login Failed", 5);
						cRestoreList.RemoveExchangeItem(exchItem);
										
						if (exchList.Count > 0)
						{
							if (!exchList.Contains(exchItem))
							{
								exchList.Add(exchItem);
							}
						}
						else
						{
							exchList.Add(exchItem);
						}
					}
					// Waits 10 seconds (10000 ms) on the worker thread before the cleanup step.
					Thread.Sleep(10000);
				}

				//now delete our temp directories
				foreach (string delItem in exchList)
				{
					// Deletes each recorded folder recursively. Errors are ignored, so a folder
					// that is locked or already gone does not stop the rest.
					try
					{
						Manager.WriteLog("Delete Item: " + delItem,0);
						if (delItem != " ")
						{
							Directory.Delete(delItem,true);
						}
					}
					catch(Exception Ex10)
					{
						;
					}
				}
			}
		}
		else
		{
			//do the redirect thing for Exchange 2010
			exchList.Add(" ");

			if (cRestoreList.ExchRestoreCount()> 0)
			{
				//write a message to the message window
				try
				{
					// Redirect mode: instead of contacting the server, each backup file is copied
					// into Exch2010RedirectLocation.
					this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Restoring Exchange data to PST format"});
					//loop through the list of backups

					itemList = cRestoreList.ExchangeList;

					foreach (string exchItem in itemList)
					{
						bool bCurItemFailed = false;

						Manager.WriteLog("Restore Exchange Item " + exchItem, 0);

						string item = Path.Combine(Manager.AppendBS(Manager.RefPath) + "Exchange Server", exchItem);

						Manager.WriteLog("Item path: " + item, 0);

						try
						{

							string[] exchFiles = Directory.GetFiles(item);
					
							foreach (string fExchFile in exchFiles)
							{
								//copy files from the result of the backup.

								//parse the parts of the Exchange item
								string chkFile = Path.GetFileName(fExchFile);
								// Splits the file name on every "." and keeps only the first part
								// for the output name.
								string[] parts = Microsoft.VisualBasic.Strings.Split(chkFile, ".", -1, Microsoft.VisualBasic.CompareMethod.Text);
				
								//construct a source and destination location for the restore
								//just make extension .pst for now

								string srcPath = Path.Combine(Manager.AppendBS(item), chkFile);

								// Example: item "Box1" with file "mail.edb.001" goes to
								// <redirect>\Box1\mail.pst. Files sharing a first part overwrite
								// each other, because the copy overwrites.
								string destPath = AppendBS(Path.Combine(AppendBS(Exch2010RedirectLocation), exchItem)) + parts[0] + ".pst";
								Manager.WriteLog("Complete path: " + srcPath, 0);
								Manager.WriteLog("Destination path: " + destPath, 0);
					      
								this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Updating " + exchItem});

								//copy the file to the Redirect location.
								if (Directory.Exists(Exch2010RedirectLocation))
								{
									// The redirect root must already exist; only the per-item
									// subfolder is created here.
									if (!Directory.Exists(Path.Combine(AppendBS(Exch2010RedirectLocation), exchItem)))
									{
										Directory.CreateDirectory(Path.Combine(AppendBS(Exch2010RedirectLocation), exchItem));
									}
									File.Copy(srcPath, destPath, true);

									// The source folder is recorded for deletion only after a copy
									// is confirmed on disk.
									if (File.Exists(destPath))
									{
										try
										{
											if (exchList.Count > 0)
											{
												if (!exchList.Contains(item))
												{
													exchList.Add(item);
												}
											}
											else
											{
												exchList.Add(item);
											}
										}
										catch(Exception exDel1)
										{
										}
					
									}
									else
									{
										this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Copy Failed, " + exchItem});
										cRestoreList.UpdateExchItems(exchItem, "Exchange Item Copy Failed.", 5);
										cRestoreList.RemoveExchangeItem(exchItem);
										bItemFailed = true;
										bCurItemFailed = true;
										hasExchangeRestoreErrors = true;
									}
								}
								else
								{
									cRestoreList.UpdateExchItems(exchItem, "Exchange Item restore failed. Redirected path does not exist.", 5);
                                    Manager.WriteLog("Exchange Redirected path does not exist.", 0);
									cRestoreList.RemoveExchangeItem(exchItem);
									bItemFailed = true;
									bCurItemFailed = true;
									hasExchangeRestoreErrors = true;
								}

							}

							// An item counts as successful only if none of its files failed; an
							// item folder with no files therefore counts as successful.
							if (!bCurItemFailed)
							{
								cRestoreList.UpdateExchItems(exchItem, "Exchange Server Folder Restore Finished Successfully.",4);
								this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Copy Successful, " + exchItem});
								cRestoreList.RemoveExchangeItem(exchItem);
							}
				
						}					
						catch(Exception Ex5)
						{
							// An exception fails and removes this item, and the loop moves on to
							// the next one.
							cRestoreList.UpdateExchItems(exchItem, "Exchange Item Restore Failed, Path(" + exchItem + ") Reason: " + Ex5.Message,5);
							cRestoreList.RemoveExchangeItem(exchItem);
							Manager.WriteLog("Error in Restoring Exchange Objects,Error: " + Ex5.Message, 0);
							this.Invoke(new UpdateStatus(AddThreadStatus), new object[] {"Error in Restoring Exchange Objects,Error: " + Ex5.Message});
							hasExchangeRestoreErrors = true;
						}
					}
				}
				catch(Exception Ex11)
				{
				}
			
				//now delete our temp directories
				foreach (string delItem in exchList)
				{
					try
					{
						Manager.WriteLog("Delete Item: " + delItem,0);
						if (delItem != " ")
						{
							Directory.Delete(delItem,true);
						}
					}
					catch(Exception Ex10)
					{
						;
					}
				}
			}
		}
		//end Exchange 2010 stuff
		//A lot of variables are set in the Restore option (doesn't always start this) so....reset them.
		if (bItemFailed)
		{
			// The final value of hasExchangeRestoreErrors is set here from bItemFailed alone,
			// replacing whatever was set above.
			hasExchangeRestoreErrors = true;

		}
		else
		{
			hasExchangeRestoreErrors = false;
		}
		

		// Clears the flag set by ExchangeRestore so the rest of the control can tell the
		// background restore has ended.
		bExchRestoreinProgress=false;
	}
	}
}
