/*
 * Restores Exchange items, NTFS permission files, localized control text and the control's
 * database connection. RestoreExchange reads credentials and the overwrite flag from the registry
 * and opens an Exchange session. It restores each queued Exchange item, records a status for it
 * and removes it from the restore list, then tries to delete the staged folders it restored. For
 * permissions, DeleteOldPermissionFiles empties the NTFS staging folder of p@*.txt files, can drop
 * permission entries from the selection list, and may rewrite the shared sClientTempPath field
 * that RestorePermissionFiles reads later. RestorePermissionFiles maps each staged file name back
 * to a folder and starts icacls /restore for it on a background thread. The other helpers read
 * registry and INI values, decrypt stored strings, and open either an OLE DB or a SQL Server
 * connection.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using CryptoSysAPI;
using Xceed.Zip;
using GlacialComponents.Controls;
using System.Text.RegularExpressions;
using static RestoreGenWindows.Utility;

namespace Restore.UIControls
{
	public partial class RestoreUIControl : System.Windows.Forms.UserControl
	{
		/// <summary>
		/// Status text goes through Invoke, so AddThreadStatus runs on the control's UI thread. On
		/// a normal exit the method clears bExchRestoreinProgress and sets hasExchangeRestoreErrors
		/// from isFailed. A cancel returns early, skips the folder cleanup and leaves
		/// hasExchangeRestoreErrors as it was.
		/// </summary>
		private void RestoreExchange(RemoteExchClient.ExchangeClient exchBackup)
		{
			ArrayList aRestExch;
			ArrayList aExchangeTemp = new ArrayList();
			string sDomain = null;
			string sFQDN = null;
			string sUser = null;
			string sPassword = null;
			// These defaults stay in place when a registry value is missing. The empty catch below
			// then leaves the credentials null and overwrite off.
			string decryptMethod = "1";
			string strOverWrite = "false";
			bool bOverWrite = false;
			bool hasFailed = false;
			bool isFailed = false;
			// This single-space placeholder keeps aExchangeTemp non-empty. The delete loop at the
			// end skips it.
			aExchangeTemp.Add(" ");
			if (cRestoreList.ExchRestoreCount() > 0L)
			{
				var basekey = Registry.LocalMachine;
				// OpenSubKey returns null when the key is absent. GetValue then throws, and the
				// catch below absorbs the error.
				RegistryKey subKey = basekey.OpenSubKey("Software\\FennoVik, Inc.\\Remote Backup\\Plugins\\Exchange Server");
				try
				{
					sDomain = subKey.GetValue("Domain").ToString();
					sFQDN = subKey.GetValue("FQDN").ToString();
					decryptMethod = subKey.GetValue("EncryptionMethod").ToString();
					// EncryptionMethod "1" selects StringDecrypt. Any other stored value selects
					// DecryptString, which handles both the hex and the DES formats.
					if (decryptMethod == "1")
					{
						sUser = StringDecrypt(subKey.GetValue("Username").ToString());
						sPassword = StringDecrypt(subKey.GetValue("Password").ToString());
					}
					else
					{
						sUser = DecryptString(subKey.GetValue("Username").ToString());
						sPassword = DecryptString(subKey.GetValue("Password").ToString());
					}
					strOverWrite = subKey.GetValue("RestoreOverwrite").ToString();
					// The comparison ignores case, so "True" and "TRUE" also enable overwrite.
					if (strOverWrite.ToLower() == "true")
					{
						bOverWrite = true;
					}
				}
				catch (Exception)
				{
				}
				try
				{

					// CreateConn must succeed before Open is tried. Open is skipped when a session
					// is already open, so repeated calls reuse that session.
					if (exchBackup.CreateConn())
					{
						if (!exchBackup.isOpened)
						{
							Invoke(new UpdateStatus(AddThreadStatus), "Connecting to Exchange Server");
							Manager.WriteLog("\n Login to Exchange Server(FQDN:" + sFQDN + ",Domain: " + sDomain, 0);
							exchBackup.Open(sFQDN, sDomain, sUser, sPassword);
						}
					}
					else
					{

						Manager.WriteLog("CreateConnection Failed", 0);

					}
				}
				catch (Exception ex)
				{

					Manager.WriteLog("\n Error: " + ex.Message, 0);
					Invoke(new UpdateStatus(AddThreadStatus), "Error: " + ex.Message);
					hasExchangeRestoreErrors = true;
					isFailed = true;

				}
				// This checks the outcome of the connection attempt above. If no session is open,
				// every queued item is marked as a login failure instead.
				if (exchBackup.isOpened)
				{
					aRestExch = cRestoreList.ExchangeList;
					// Each branch below calls RemoveExchangeItem for the current item, and the
					// enumerator is fetched again after every pass. The loop relies on that
					// removal to move on to the next entry.
					IEnumerator enumerator = aRestExch.GetEnumerator();
					while (enumerator.MoveNext())
					{
						string sItem = (string)enumerator.Current;

						Manager.WriteLog("Restore Exchange Item " + sItem, 0);
						// The item name is joined under the "Exchange Server" folder of
						// Manager.RefPath. The resulting folder is what gets restored and, on
						// success, queued for deletion.
						string sItemPath = Path.Combine(Manager.AppendBS(Manager.RefPath) + "Exchange Server", sItem);
						Manager.WriteLog("Restoring Exchange Objects: " + sItem, 0);
						Invoke(new UpdateStatus(AddThreadStatus), "Updating " + sItem);
						try
						{
							// Public Folders items use the blocking startRestore, which returns a
							// result. All other items start with initiateRestore and are polled
							// until finished.
							if (sItemPath.Contains("Exchange Server\\Public Folders"))
							{
								if (!exchBackup.startRestore(sItemPath, bOverWrite))
								{
									Invoke(new UpdateStatus(AddThreadStatus), "Update Failed, " + sItem);
									// The last argument is the status code: 5 marks a failed item
									// and 4 a finished one.
									cRestoreList.UpdateExchItems(sItem, "Exchange Server Folder Restore Failed, Path(" + sItem + ") Reason: " + exchBackup.RestoreErrorMessage, 5);
									cRestoreList.RemoveExchangeItem(sItem);
									Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + sItem + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
									isFailed = true;
									hasExchangeRestoreErrors = true;
								}
								else if (exchBackup.hasRestoreErrors)
								{
									Invoke(new UpdateStatus(AddThreadStatus), "Update Failed, " + sItem);
									cRestoreList.UpdateExchItems(sItem, "Exchange Server Folder Restore Failed, Path(" + sItem + ") Reason: " + exchBackup.RestoreErrorMessage, 5);
									cRestoreList.RemoveExchangeItem(sItem);
									Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + sItem + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
									isFailed = true;
									// The error text and flag are cleared here so that the next
									// item does not inherit this failure.
									exchBackup.RestoreErrorMessage = "";
									exchBackup.hasRestoreErrors = false;
									hasExchangeRestoreErrors = true;
								}
								else
								{
									Invoke(new UpdateStatus(AddThreadStatus), "Update Successful, " + sItem);
									cRestoreList.RemoveExchangeItem(sItem);
									cRestoreList.UpdateExchItems(sItem, "Exchange Server Folder Restore Finished Successfully.", 4);
									try
									{
										// Duplicates are skipped, so each restored folder is
										// queued for deletion only once.
										if (aExchangeTemp.Count > 0)
										{
											if (!aExchangeTemp.Contains(sItemPath))
											{
												aExchangeTemp.Add(sItemPath);
											}
										}
										else
										{
											aExchangeTemp.Add(sItemPath);
										}
									}
									catch
									{
									}
								}
							}
							else
							{
								// hasFailed is reset for each item. A failure reported while
								// polling then suppresses the second "Not Reported" record written
								// after the loop.
								hasFailed = false;
								exchBackup.initiateRestore(sItemPath, bOverWrite);
								// The loop checks for cancellation and newly reported errors on
								// every pass and does not pause between checks.
								while (exchBackup.isRestoreRunning)
								{
									if (Manager.ProcessCancelled)
									{
										Invoke(new UpdateStatus(AddThreadStatus), "Restore Cancelled");
										bExchRestoreinProgress = false;
										return;
									}
									if (exchBackup.hasRestoreErrors)
									{
										cRestoreList.UpdateExchItems(sItem, "Exchange Server Folder Restore Failed, Path(" + sItem + ") Reason: " + exchBackup.RestoreErrorMessage, 5);
										Invoke(new UpdateStatus(AddThreadStatus), "Update Failed, " + sItem);
										cRestoreList.RemoveExchangeItem(sItem);
										Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + sItem + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
										isFailed = true;
										exchBackup.RestoreErrorMessage = "";
										exchBackup.hasRestoreErrors = false;
										hasFailed = true;
										hasExchangeRestoreErrors = true;
									}
								}
								// Once the restore stops, isRestoreSuccess decides the outcome. A
								// run that ends unsuccessfully without reporting an error is
								// logged as "(Not Reported)".
								if (exchBackup.isRestoreSuccess)
								{
									Invoke(new UpdateStatus(AddThreadStatus), "Update Successful, " + sItem);
									cRestoreList.RemoveExchangeItem(sItem);
									cRestoreList.UpdateExchItems(sItem, "Exchange Server Folder Restore Finished Successfully.", 4);
									try
									{
										if (aExchangeTemp.Count > 0)
										{
											if (!aExchangeTemp.Contains(sItemPath))
											{
												aExchangeTemp.Add(sItemPath);
											}
										}
										else
										{
											aExchangeTemp.Add(sItemPath);
										}
									}
									catch
									{
									}
								}
								else if (!hasFailed)
								{
									cRestoreList.UpdateExchItems(sItem, "Exchange Server Folder Restore Failed, Path(" + sItem + ") Reason: " + exchBackup.RestoreErrorMessage, 5);
									Invoke(new UpdateStatus(AddThreadStatus), "Update Failed, " + sItem);
									cRestoreList.RemoveExchangeItem(sItem);
									Manager.WriteLog("Exchange Server Folder Restore Failed(Not Reported), Path(" + sItem + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
									isFailed = true;
									exchBackup.RestoreErrorMessage = "";
									exchBackup.hasRestoreErrors = false;
									hasExchangeRestoreErrors = true;
								}
							}
						}
						catch (Exception e)
						{
							// When an exception is thrown, the item is removed without an
							// UpdateExchItems status, so only the status line shows the error.
							cRestoreList.RemoveExchangeItem(sItem);
							Invoke(new UpdateStatus(AddThreadStatus), "Error in Updating Exchange Objects,Error: " + e.Message);
							hasExchangeRestoreErrors = true;
						}
						aRestExch = cRestoreList.ExchangeList;
						enumerator = aRestExch.GetEnumerator();
					}
				}
				else
				{

					Manager.WriteLog("\n Error: " + exchBackup.SessionError, 0);
					Invoke(new UpdateStatus(AddThreadStatus), "Error: " + exchBackup.SessionError);
					isFailed = true;
					// After a login failure, all remaining items get status 5 and are removed in a
					// single pass.
					var x = cRestoreList.ExchangeList;
					aExchangeTemp = x;
					cRestoreList.UpdateAllExchItems("Exchange Server Login Failed", 5);
					cRestoreList.RemoveAllExchangeItems();
				}

				foreach (string sDeletePath in aExchangeTemp)
				{
					try
					{
						if (sDeletePath != " ")
						{
							Manager.WriteLog("Delete Item: " + sDeletePath, 0);
							// Directory.Delete without the recursive flag removes only empty
							// folders. For a non-empty folder it throws an IOException, which the
							// empty catch ignores.
							Directory.Delete(sDeletePath);
						}
					}
					catch (Exception)
					{
					}
				}
			}
			// This final assignment overwrites any value set for hasExchangeRestoreErrors while
			// the items were processed.
			if (isFailed)
			{
				hasExchangeRestoreErrors = true;
			}
			else
			{
				hasExchangeRestoreErrors = false;
			}
			bExchRestoreinProgress = false;
		}

		/// <summary>
		/// Example: a system root of "C:\Windows" gives "C:\Windows\Temp", then "C:\Temp", then
		/// "C:\Temp\NTFS". A non-empty sClientTempPath field overrides this result.
		/// </summary>
		private void RestorePermissionFiles()
		{
			string sFile = "";
			string sClientTempPath = "";
			string sSystemPath;
			string sPath = "";
			string sCmd = "";
			int nRet = 0;

			try
			{
				sSystemPath = GetSysRoot();
				sClientTempPath = sSystemPath + "\\Temp";
				sClientTempPath = sClientTempPath.Replace("\\Windows", "") + "\\NTFS";
				if (!String.IsNullOrEmpty(this.sClientTempPath))
					sClientTempPath = this.sClientTempPath;

				// The "C:" fallback from GetSysRoot has no Windows folder in it, so
				// "\Windows\system32\" is added. "C:\Windows" becomes "C:\Windows\system32\".
				if (!sSystemPath.Contains("Windows"))
					sSystemPath = sSystemPath + "\\Windows\\system32\\";
				else
					sSystemPath = sSystemPath + "\\system32\\";

				DirectoryInfo diClientTemp = new DirectoryInfo(Manager.SystemPath(sClientTempPath));
				FileInfo[] fis = diClientTemp.GetFiles("p@*.txt");
				Manager.WriteLog("Checking NTFS Permissions Files...", 3);
				foreach (FileInfo fi in fis)
				{
					 sFile = fi.Name;

					// Only files whose decoded name is an existing folder are processed.
					if (!String.IsNullOrEmpty(sFile) && CheckPermissionFileExist(sFile))
					{
						Manager.WriteLog("Permission Filename - " + sFile, 3);

						sPath = sFile;
						sPath = sPath.Replace("p@", "");
						sPath = sPath.Replace("@", ":\\");
						sPath = sPath.Replace("_", "\\");
						sPath = sPath.Replace(".txt", "");
						sPath = sPath.Replace(@"\\", @"\");

						// icacls /restore applies the saved entries relative to the folder it is
						// given, so the parent is used. "C:\Data\Docs" has its last separator at
						// index 7 and becomes "C:\Data".
						if (sPath.Contains("\\"))
						{
							nRet = sPath.LastIndexOf("\\");
							if (nRet != 3)
								sPath = sPath.Substring(0, nRet);
						}

						// Longer paths lose any trailing separator, while a bare drive such as
						// "C:" becomes "C:\". Only paths longer than three characters are quoted
						// in the command.
						if (sPath.Length > 3)
							sPath = sPath.TrimEnd('\\');
						else if (!sPath.EndsWith("\\"))
							sPath = sPath + "\\";

						Manager.WriteLog("Permission File Path - " + sPath, 3);

						if (sPath.Length > 3)
							sCmd = sSystemPath + "icacls \"" + sPath + "\" /restore \"" + sClientTempPath + "\\" + sFile + "\"";
						else
							sCmd = sSystemPath + "icacls " + sPath + " /restore \"" + sClientTempPath + "\\" + sFile + "\"";

						Manager.WriteLog("sCmd - " + sCmd, 3);
						// The command runs on a background thread, so the next log line means only
						// that icacls was launched, not that it finished.
						ExecuteCommandAsync(sCmd);
						Manager.WriteLog("Permission restored.", 3);
					}
				}
			}
			catch (Exception ex)
			{
				Manager.WriteLog("Error in restoring Permission file. " + ex.Message.ToString(), 3);
			}
		}

		private void DeleteOldPermissionFiles()
		{
			string sSysRoot = "";
			string sNTFSPath = "";

			try
			{
                // If the field is still empty, GetClientTempPath is called to fill it.
                if (string.IsNullOrEmpty(sClientTempPath))
                    GetClientTempPath();

                if (!string.IsNullOrEmpty(sClientTempPath))
                {
                    // This rewrites the shared field that RestorePermissionFiles later reads. For
                    // example, "C:\Temp\rbackup" becomes "C:\Temp\NTFS".
                    sClientTempPath = sClientTempPath.Replace("rbackup", "NTFS");
                    if (!Directory.Exists(Manager.SystemPath(sClientTempPath)))
                        Directory.CreateDirectory(Manager.SystemPath(sClientTempPath));
                    sNTFSPath = sClientTempPath;
                }
                // When the client path is still unusable, the staging folder falls back to the one
                // built from the system root, just as in RestorePermissionFiles.
                if (!Directory.Exists(Manager.SystemPath(sClientTempPath)))
				{
					sSysRoot = GetSysRoot();
					sNTFSPath = sSysRoot + "\\Temp";
					sNTFSPath = sNTFSPath.Replace("\\Windows", "");
					sNTFSPath = sNTFSPath + "\\NTFS";
					if (!Directory.Exists(Manager.SystemPath(sNTFSPath)))
						Directory.CreateDirectory(Manager.SystemPath(sNTFSPath));
				}

				DirectoryInfo diClientTemp = new DirectoryInfo(Manager.SystemPath(sNTFSPath));
				// Every staged permission file is deleted so that files from an earlier run are
				// not restored again.
				FileInfo[] fis = diClientTemp.GetFiles("p@*.txt");
				foreach (FileInfo fi in fis)
				{
					fi.Delete();
				}

				bFirstRun = false;

				// Remove Permission records from Selection List...
				if (chkRestorePermissionFile.Checked == false)
				{
					if (cRestoreList != null)
					{
						string v = "";
						for (int x = 0; x < cRestoreList.Count; x++)
						{
							cNTFSRest = cRestoreList.EntryByIndex(x);
							v = cNTFSRest.FileName;
							if (v.Contains(@"\Temp\NTFS\p@"))
							{
								v = v.Substring(v.LastIndexOf(@"\p@") + 1);
								if (v.Substring(3, 2) == @"@_")
								{
									Manager.WriteLog("File removed - " + v, 3);
									cRestoreList.Remove(cNTFSRest);
									// x is decremented because Remove shifts the later entries
									// down one index. Without it, the entry that follows a removed
									// one would be skipped.
									x--;
								}
							}
						}
					}
				}
			}
			catch (Exception) { } // Folder doesn't exist
		}

		public bool CheckPermissionFileExist(string sFile)
		{
			bool bRet = false;
			string sPath = "";

			try
			{
				sPath = sFile;
				if (sFile.StartsWith("p@") && sFile.Substring(3,2) == @"@_" && sFile.Contains(".txt"))
				{
					sPath = sPath.Replace("p@", "");
					sPath = sPath.Replace("@", ":\\");
					sPath = sPath.Replace("_", "\\");
					sPath = sPath.Replace(".txt", "");

					Manager.WriteLog("CheckPermissionFileExist() - " + sPath, 3);

					if (Directory.Exists(Manager.SystemPath(sPath)))
						bRet = true;
					else
						bRet = false;
				}
				else
					bRet = false;

				return bRet;
			}
			catch (Exception)
			{
				// Any exception returns true. For example, Substring on a "p@" name shorter than
				// five characters counts as an existing folder.
				bRet = true;
				return bRet;
			}
		}

		/// <summary>
		/// The search starts at index 1, and nLoc ends up one past the last backslash. For
		/// "C:\a\b.txt" it finds 2, then 4, and returns "b.txt". Input with no backslash is
		/// returned unchanged.
		/// </summary>
		public static string FileNameOnly_OLd(string sIn)
		{
			int nFound;
			int nLoc = 0;
			string sOut = "";

			nFound = 1;
			if (sIn.Length > 0)
			{
				while (nFound > 0)
				{
					nFound = sIn.IndexOf(@"\", nFound);
					if (nFound > 0)
					{
						nFound++;
						nLoc = nFound;
					}
				}
			}
			if (nLoc > 0)
				sOut = sIn.Substring(nLoc, sIn.Length - nLoc);
			else
				sOut = sIn;

			return sOut;
		}

		/// <summary>
		/// Reads SystemRoot from the Windows NT CurrentVersion key. A missing key or value, or an
		/// empty value, yields "C:".
		/// </summary>
		public static string GetSysRoot()
		{
			string sRoot = null;

			try
			{
				var basekey = Registry.LocalMachine;
				RegistryKey subKey = basekey.OpenSubKey("SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion");
				try
				{
					sRoot = subKey.GetValue("SystemRoot").ToString();
				}
				catch (Exception)
				{
					sRoot = "";
				}
			}
			catch (Exception)
			{
				sRoot = "";
			}

			if (String.IsNullOrEmpty(sRoot))
			{
				sRoot = "C:";
			}

			return sRoot;
		}

		public static string GetSysRoot_old()
		{
			string sRoot = null;

			try
			{
				var basekey = Registry.LocalMachine;
				RegistryKey subKey = basekey.OpenSubKey("SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion");
				try
				{
					sRoot = subKey.GetValue("SystemRoot").ToString();
				}
				catch (Exception)
				{
					sRoot = "";
				}
			}
			catch (Exception)
			{
				sRoot = "";
			}

			if (!String.IsNullOrEmpty(sRoot))
			{
				sRoot = @"C:\Windows";
			}
			sRoot = sRoot + @"\system32\";

			return sRoot;
		}

		/// <summary>
		/// The parameter is typed object so that the method matches ParameterizedThreadStart.
		/// Redirecting standard output requires UseShellExecute to be false. ReadToEnd blocks until
		/// the command closes its output, and the text goes only to the console.
		/// </summary>
		public void ExecuteCommandSync(object command)
		{
			try
			{
				ProcessStartInfo procStartInfo = new ProcessStartInfo("cmd", "/c " + command);
				procStartInfo.RedirectStandardOutput = true;
				procStartInfo.UseShellExecute = false;
				procStartInfo.CreateNoWindow = true;

				Process process = new Process();
				process.StartInfo = procStartInfo;
				process.Start();
				string result = process.StandardOutput.ReadToEnd();

				Console.WriteLine(result);
			}
			catch (Exception ex1)
			{
				Manager.WriteLog("CALLING CheckPermissionFileExist().. - " + ex1.ToString(), 3);
			}
		}

		public void ExecuteCommandAsync(string command)
		{
			try
			{
				var threadStart = new ParameterizedThreadStart(ExecuteCommandSync);
				Thread t;
				t = new Thread(threadStart);
				// As a background thread it does not keep the process alive at exit. The method
				// returns without waiting for the command.
				t.IsBackground = true;
				t.Priority = ThreadPriority.AboveNormal;
				t.Start(command);
			}
			catch (ThreadStartException ex1)
			{
				Manager.WriteLog("CALLING ExecuteCommandAsync().. - " + ex1.ToString(), 3);
			}
			catch (ThreadAbortException ex2)
			{
				Manager.WriteLog("CALLING ExecuteCommandAsync().. - " + ex2.ToString(), 3);
			}
			catch (Exception ex)
			{
				Manager.WriteLog("CALLING ExecuteCommandAsync().. - " + ex.ToString(), 3);
			}
		}

		private void DoNothingCallBack(IAsyncResult ar)
		{

		}

		/// <summary>
		/// These instance methods forward to Manager's static path helpers.
		/// </summary>
		public string AppendBS(string strA)
		{
			return Manager.AppendBS(strA);
		}

		public string OnlyFileName(string sIn)
		{
			return Manager.OnlyFileName(sIn);
		}

		public string FileNameOnly(string sIn)
		{
			return Manager.FileNameOnly(sIn);
		}

		public string FilePath(string sIn)
		{
			return Manager.FilePath(sIn);
		}

		public string DecryptString(string sIn)
		{
            string sEnString;
			string decryptedString = "";
			char[] charsToTrim = new char[2] { ' ', '\0' };


			try
			{
				// One Static value, 8 chars, 64 bit
				string key = "YOUR_KEY";
				string sResult;

				// Empty input returns an empty string without attempting decryption.
				if (sIn == "") return decryptedString;

				// Check if encrypted with newer encryption library
				if (OnlyHexInString(sIn))
				{

					decryptedString = desNEW.DecryptBYTES(ref sIn);
					
				}
				else
				{

					sEnString = sIn;

					// convert strings to binary

					var inputEncBin = CryptoSysAPI.Cnv.ToHex(sEnString);
					var keyBin = CryptoSysAPI.Cnv.ToHex(key);

					sResult = new String(' ', inputEncBin.Length);

					sResult = Des.Decrypt(inputEncBin, keyBin, CryptoSysAPI.Mode.ECB, null);

					string res2 = CryptoSysAPI.Cnv.StringFromHex(sResult);
					// Trailing spaces and NUL characters left by block padding are trimmed.
					decryptedString = res2.TrimEnd(charsToTrim);

				}


			}
			catch (Exception ex)
			{
				// An error is reported only when nothing has been decrypted yet. The report goes
				// to the log in silent mode and to a message box otherwise.
				if (decryptedString == null || decryptedString == "")
				{
					// This happens, its not a big deal, but shouldn't clutter Silent Interface log.
					if (bSilentInterface)
						Manager.WriteLog("Erron in decryption, Error Information: " + ex.Message, 0);
					else
						MessageBox.Show("Erron in decryption, Error Information: ", ex.Message);
				}
			}

			return decryptedString;
		}

		public bool OnlyHexInString(string test)
		{
			// The anchors require the whole string to consist of hex digits. Empty input does not
			// match.
			return System.Text.RegularExpressions.Regex.IsMatch(test, @"\A\b[0-9a-fA-F]+\b\Z");
		}

		public string StringDecrypt(string sIn)
		{
			string sOut = "";

			try
			{
				// Empty input skips the decryption call. A failure is logged and returns an empty
				// string.
				if (sIn == "")
					sOut = "";
				else
					sOut = disys.stringDecrypt(sIn, "");
			}
			catch (Exception ex)
			{
				// This happens, its not a big deal, but shouldn't clutter Silent Interface log.
				if (sOut == null || sOut == "")
				{
					Manager.WriteLog("Error in decryption, Error Information: " + ex.Message.ToString(), 0);
				}
			}

			return sOut;
		}

        public string GetCultureCode(string s)
        {
            try
            {
                var basekey = Registry.LocalMachine;
                RegistryKey subKey = basekey.OpenSubKey("Software\\FennoVik, Inc.\\Remote Backup\\Settings");
                // The INI file is read from the ClientDB folder named in the registry.
                // FileInfo.FullName produces an absolute path, because GetPrivateProfileString
                // looks in the Windows folder when given a bare file name.
                var sPath = subKey.GetValue("ClientDB").ToString();
                string langfile = AppendBS(sPath) + "cinfo.ini";
                FileInfo culture = new FileInfo(langfile);
                // The value comes from the "Culture Info" section under the key s. Any failure,
                // including a missing registry key, returns "".
                var culturecode = GetIniFileString(culture.FullName, "Culture Info", s, "");

                return culturecode;
            }
            catch (Exception)
            {
                return "";
            }
        }

        private static string GetIniFileString(string iniFile, string category, string key, string defaultValue)
        {
            const int maxValueSize = 1024;
            string tempValue;

            try
            {
                // The native call writes into this 1024-character buffer. Only the text before the
                // first NUL is returned, so longer values are cut short. A missing key yields
                // defaultValue.
                tempValue = new string(' ', maxValueSize);
                GetPrivateProfileString(category, key, defaultValue, tempValue, maxValueSize, iniFile);
                return tempValue.Split('\0')[0];
            }
            catch (Exception) { }
            return "";
        }

        public string GetLangFilePath(string lang)
        {
            string file = null;

            try
            {
                var basekey = Registry.LocalMachine;
                RegistryKey subKey = basekey.OpenSubKey("Software\\FennoVik, Inc.\\Remote Backup\\Settings");
                var sPath = subKey.GetValue("ClientDB").ToString();
                // The result has the form <ClientDB>\Culture\<lang>\<lang>.ini.
                string langfile = AppendBS(AppendBS(sPath) + @"Culture\" + lang) + lang + ".ini";

                // A missing file returns null, but an exception returns "", so callers must handle
                // both.
                if (File.Exists(langfile))
                {
                    file = langfile;
                }
            }
            catch (Exception)
            {
                return "";
            }

            return file;
        }

        public bool LoadCustomizedText()
        {
            try
            {
                // Every entry comes from the "restore" section of langfile, with the English text
                // as the fallback. Some keys differ from the control names, such as Title,
                // tooltiprestore, BackupLocation and Havedisk.
                this.Text = GetIniFileString(langfile, "restore", "Title", "Select Files To Restore");
                label2.Text = GetIniFileString(langfile, "restore", "label2", "Select Files To Restore");
                lblSearch.Text = GetIniFileString(langfile, "restore", "lblSearch", "All or part of filename:");
                lblbackupset.Text = GetIniFileString(langfile, "restore", "lblbackupset", "Backup Set:");
                lblDate.Text = GetIniFileString(langfile, "restore", "lblDate", "Date Search:");
                lblDtFrom.Text = GetIniFileString(langfile, "restore", "lblDtFrom", "Date From:");
                lblDtTo.Text = GetIniFileString(langfile, "restore", "lblDtTo", "Date To:");
                chkLatest.Text = GetIniFileString(langfile, "restore", "chkLatest", "Only Most Recent Version");
                btnAdd.Text = GetIniFileString(langfile, "restore", "btnAdd", "Clear Search");
                btnSearch.Text = GetIniFileString(langfile, "restore", "btnSearch", "Search");
                label1.Text = GetIniFileString(langfile, "restore", "label1", "Restore Location:");
                btnChange.Text = GetIniFileString(langfile, "restore", "btnChange", "Change Location");
                lblDFilesSelected.Text = GetIniFileString(langfile, "restore", "lblDFilesSelected", "Files Selected for Restore:");
                lblDBytesSelected.Text = GetIniFileString(langfile, "restore", "lblDBytesSelected", "Bytes Selected for Restore:");
                btnList.Text = GetIniFileString(langfile, "restore", "btnList", "Clear Search");
                btnRestore.Text = GetIniFileString(langfile, "restore", "btnRestore", "Start Restore");
                tabFileProgress.Text = GetIniFileString(langfile, "restore", "tabFileProgress", "File Progress");
                tabRestoreProgress.Text = GetIniFileString(langfile, "restore", "tabRestoreProgress", "Restore Progress");
                tabErrorProgress.Text = GetIniFileString(langfile, "restore", "tabErrorProgress", "Errors");
                lblRedirect.Text = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
                txtRedirectLocation.Text = GetIniFileString(langfile, "restore", "txtRedirectLocation", "Original Location");
                toolTip1.SetToolTip(btnRestore, GetIniFileString(langfile, "restore", "tooltiprestore", "Click to start restoring files."));
                lblBackupLocation.Text = GetIniFileString(langfile, "restore", "BackupLocation", "Backup Location :");
                chkRestorePermissionFile.Text = GetIniFileString(langfile, "restore", "chkRestorePermissionFile", "Restore NTFS Permissions");
                chkShowPermission.Text = GetIniFileString(langfile, "restore", "chkShowPermission", "Show Permission File(s)");
                lblHaveDiskLocation.Text = GetIniFileString(langfile, "restore", "Havedisk", "Have a disk Location:");

                // An exception returns false and leaves every control after the failing one with
                // its previous text.
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

		private DataTable GetNTFSPermissionFileInfo()
		{
            Manager.WriteLog("CALLING GetNTFSPermissionFileInfo()...");
            string DBName = null;
			string ConnString = null;

			var basekey = Registry.LocalMachine;
			RegistryKey subKey = basekey.OpenSubKey("Software\\FennoVik, Inc.\\Remote Backup\\Settings");
			string sPath;
            try
            {
				// If the settings key or the ClientDB value is missing, DBName stays null and the
				// fixed default path below is used.
				sPath = subKey.GetValue("ClientDB").ToString();
                DBName = System.IO.Path.Combine(sPath, "backup.mdb");
            }
            catch (Exception e)
			{
                Manager.WriteLog("Error in GetNTFSPermissionFileInfo() - " + e.Message.ToString());
            }
			
			if (ConnString == null)
			{
				
				if (DBName == null)
				{
					DBName = @"C:\Program Files\Remote Backup\backup.mdb";
				}
				ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + DBName;
			}

            string strQuery = "";

			try
			{
                // Only backup-set rows with a non-empty NTFSFileName are selected.
                strQuery = "SELECT * FROM [BackupSet] WHERE NTFSFileName <> ''";
                Manager.WriteLog("QUERY - " + strQuery);
			
            // DBType 0 reads through OLE DB and DBType 1 through SqlConnection. Both use the same
            // connection string built above.
            if (Manager.DBType == 0) 
                { 
				OleDbConnection Conn = new OleDbConnection(ConnString);

				try
				{
					OleDbCommand DBCommand = new OleDbCommand();
					OleDbDataAdapter objDataAdapter = new OleDbDataAdapter();
					Conn.Open();
					DBCommand = new OleDbCommand(strQuery, Conn);

					objDataAdapter.SelectCommand = DBCommand;
					// Incase brand new, no backups run yet, don't treat just means 0 records found.
					objDataAdapter.Fill(dtNTFSPermission);
				}
				catch (Exception e)
				{
                    Manager.WriteLog("Error in GetNTFSPermissionFileInfo() - " + e.Message.ToString());
                    Conn.Dispose();
					Conn = null;
				}
                }
                else if (Manager.DBType == 1)
                {
                    SqlConnection Conn = new SqlConnection(ConnString);

                    try
                    {
                        SqlCommand DBCommand;
                        SqlDataAdapter objDataAdapter = new SqlDataAdapter();
                        Conn.Open();
                        DBCommand = new SqlCommand(strQuery, Conn);

                        objDataAdapter.SelectCommand = DBCommand;
                        // Incase brand new, no backups run yet, don't treat just means 0 records found.
                        objDataAdapter.Fill(dtNTFSPermission);
                    }
                    catch (Exception e)
                    {
                        Manager.WriteLog("Error in GetNTFSPermissionFileInfo() - " + e.Message.ToString());
                        Conn.Dispose();
                    }
                }
			}
			catch (Exception e)
			{
                Manager.WriteLog("Error in GetNTFSPermissionFileInfo() - " + e.Message.ToString());
                return dtNTFSPermission;
            }


			return dtNTFSPermission;
		}

		private void InitiateConnection()
		{
			try
			{
                Manager.WriteLog("CALLING InitiateConnection(UI)...");

                try
                {

                // The connection settings are copied from Manager into this control's fields
                // before the connection string is built.
                intDBType = Manager.DBType; // Might need to do a direct query to get DB type.
				sDBServer = Manager.DBServer;
				sDBDatabase = Manager.DBName;
				sDBUser = Manager.DBUser;
				sDBPass = Manager.DBPass;
				_DBPath = Manager.DBPath;
				if (Manager.DBType == (int)DatabaseType.MSSQLServer)
				{
					Manager.WriteLog("STEP 1");
					// Integrated security is used unless DBUser is set. For example, server "SRV",
					// database "RB", user "u" and password "p" give "Data Source=SRV;user
					// id=u;password=p;Initial Catalog=RB;".
					_ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";" + "Integrated Security=SSPI;";
					if (!String.IsNullOrEmpty(sDBUser))
						_ConnString = "Data Source=" + sDBServer + ";user id=" + sDBUser + ";password=" + sDBPass + ";Initial Catalog=" + sDBDatabase + ";";
				}
				else
				{

						Manager.WriteLog("STEP 2");
					if (_DBPath == null)
					{
						_DBPath = "C:\\Program Files\\Remote Backup\\backup.mdb";
					}

					if (intDBType == (int)DatabaseType.Access)
					{
                        _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    }
                }
                }
                catch (Exception ex)
                {
                    Manager.WriteLog("STEP 3");
                    Manager.WriteLog("Error - " + ex.Message.ToString());
                }

                Manager.WriteLog("STEP 4 - DBType - " + Manager.DBType.ToString());
            // This repeats the Access fallback for the case where the block above threw before
            // assigning the connection string.
            if (_ConnString == null)
                {

                    if (_DBPath == null)
                    {
                        _DBPath = "C:\\Program Files\\Remote Backup\\backup.mdb";
                    }

                    if (intDBType == (int)DatabaseType.Access)
                    {
                        _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    }
           
                }
                // The password is masked by replacing every occurrence of sDBPass with "****". A
                // null connection string throws here, and the outer catch reports it.
                Manager.WriteLog("STEP 4 - ConnString - " + (String.IsNullOrEmpty(sDBPass) ? _ConnString.ToString() : _ConnString.Replace(sDBPass, "****")));

                // Only the Access and MSSQLServer types open a connection. For any other type,
                // neither oleDB nor sqlConn is assigned.
                if (Manager.DBType == (int)DatabaseType.Access)
				{
					oleDB = new OleDbConnection(_ConnString);
					oleDB.Open();
                    Manager.WriteLog("STEP 5 OLEDB Opened.");
                }
				else if (Manager.DBType == (int)DatabaseType.MSSQLServer)
				{
					sqlConn = new SqlConnection(_ConnString);
					sqlConn.Open();
                    Manager.WriteLog("STEP 5 SQLDB Opened.");
                }
			}
			catch (Exception ex)
			{

                Manager.WriteLog("Error --- " + ex.Message.ToString());

                // Connection errors go to the log in silent mode and to a message box otherwise.
                if (bSilentInterface)
					Manager.WriteLog("Error in establishing connection to the database " + ex.Message, 0);
				else
					MessageBox.Show("Error in establishing connection to the database " + ex.Message);
			}
		}
	}

}
