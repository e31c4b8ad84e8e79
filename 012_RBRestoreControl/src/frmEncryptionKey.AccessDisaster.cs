/*
 * Restores an Access backup catalog from an FTP server. DoDisaster_Access logs in through
 * DoLogin_DR, finds the newest catalog file with one of the two GetServerLatestFolderForAccess
 * searches, downloads it, decrypts it through rbManager and unpacks it with DecompressFileDR. When
 * the catalog is a patch, a session info file names its base catalog. The base goes through the
 * same download, decrypt and unpack steps, and then ApplyBitbackup merges base and patch into
 * backup.mdb. The methods pass state through form fields: the FTP client and credentials set
 * before login, cmbMethod.SelectedIndex read by both the decrypt loop and DecompressFileDR, and
 * strDecompFile and sUnZipFile written by DecompressFileDR and read afterwards by
 * DoDisaster_Access.
 */
using System;
using System.IO;
using System.Data;
using Dart.PowerTCP.Ftp;
using Xceed.Zip;
using Xceed.FileSystem;
using ADODB;
using System.Windows.Forms;
using System.Timers;
using System.Threading;
using Microsoft.Experimental.IO;
using Restore.UIControls;
using RBSysLibNet82;

namespace RBRestoreControl
{
	public partial class frmEncryptionKey: Form
	{
		/// <summary>
		/// Returns the path of the restored catalog or the literal "Error". Every failure path,
		/// exceptions included, yields "Error", and the specific cause appears only in the log and
		/// the message box shown to the user.
		/// </summary>
		public String DoDisaster_Access(string sTemPath,string sRootFolder,String sEncrypKey,bool chkTextKey,int cmbMethodIndex,String FTPTimeout,bool bForcePassie,String FTPUrl,String Port, 
			String Username, String Password, String AccGroup)
		{
			String strLatestFolder = null;
			String strBaseMDB = null;
			String strLatestMDB=null;
			String destination = "";
			String strDecryptLatest = null;
			Boolean bIsPatch = false;
			String destFinalpath=null;
			int intMethod = 0;
			String strDecryptBase=null;
			String strUnZipePath=null;
			Boolean bTriedAllMethods=false;
			Boolean bContinue = false;
			int intMeth = 0;
			Boolean bOKToRun=false;
			//
			frmEncryptionKey frmMyServer1 = new frmEncryptionKey();
			ProgressMax = 100;
			// The temp path is put in the form's text box because the downloads below build their
			// local paths from txtTempLocation.Text rather than from sTemPath.
			frmMyServer.txtTempLocation.Text = sTemPath;
			destination = frmMyServer.txtTempLocation.Text;
			try
			{
			destination=sTemPath;
			// The chosen method is placed on the combo box so that both the decrypt step and
			// DecompressFileDR read it from cmbMethod.SelectedIndex.
			frmMyServer.cmbMethod.SelectedIndex=cmbMethodIndex;
			rbManager.WriteLog("Calling DoDisaster_Access()...", 0);
			// A new FTP client is created for each restore, and DoLogin_DR sets its passive mode
			// and timeout. The fields assigned next are the connection details the login step
			// reads, with strFTPPort used there as the fallback port.
			ftpClient = new Dart.PowerTCP.Ftp.Ftp();
			strFTPURL = FTPUrl;
			strFTPPort =Port;
			sUsername=Username;
			sPassword = Password;
			sAccount = AccGroup;


			// bPrompt is true here, so DoLogin_DR stops after the first failed connection instead
			// of moving on to another server. bOKToRun is filled in by the connection attempt and
			// tells a refused connection apart from a server that is not authorized to run the
			// restore.
			bContinue = DoLogin_DR(true,ref bOKToRun,FTPTimeout,bForcePassie);	  
			IncrementProgress(10);
			//
			if (Restore.UIControls.Manager.bsDRLog)
			{
				rbManager.WriteLog("Login - " + bContinue.ToString(),0);
			}
			if(bContinue)
			{
				if (bOKToRun) 
				{
					// With no override root, every server folder is scanned for the newest
					// catalog. With an override, only that folder is searched, and the file name
					// still comes back through strLatestMDB.
					if ((rbManager.strOverrideRoot == null) || (rbManager.strOverrideRoot == "")) 
					{
						strLatestFolder = GetServerLatestFolderForAccess(ref strLatestMDB);
					} 
					else 
					{
						strLatestFolder = rbManager.strOverrideRoot;
						strLatestFolder = GetServerLatestFolderForAccessNew(ref strLatestMDB,strLatestFolder);
					}
					IncrementProgress(20);
					if (strLatestFolder != null) 
					{
							
						//
						rbManager.WriteLog("strLatestMDB - " + strLatestMDB,0);
						rbManager.WriteLog("Calling DoDisaster_Access()..." + destination,0);
						rbManager.WriteLog("strTempPath - " + destination,0);
						rbManager.WriteLog("strLatestFolder - " + strLatestFolder,0);
						rbManager.WriteLog("Step 1 - " + bCancelled.ToString(),0);
						rbManager.WriteLog("Downloading Latest Catalog",0);
						// The catalog is saved in the temp folder under its server file name.
						// strLatestMDB holds only that name until it becomes a full local path
						// after a successful download.
						bContinue = DlFile(Path.Combine(frmMyServer.txtTempLocation.Text, strLatestMDB), strLatestMDB, strLatestFolder);
						//
						rbManager.WriteLog("Downloading Latest Catalog - rtn - " + bContinue.ToString(),0);
						if(bContinue)
						{
							IncrementProgress(30);
							strLatestMDB =Path.Combine(frmMyServer.txtTempLocation.Text, strLatestMDB);
							rbManager.WriteLog("Step 3 - Latest MDB : " + strLatestMDB,0);

							// A patch catalog is later merged with a base catalog, whose server
							// location is read from the %session$info.ini file kept in the same
							// server folder.
							if (isPatch(strLatestMDB)) 
							{
								bIsPatch = true;
								rbManager.WriteLog("Downloading Session File...",0);
								bContinue = DlFile(Path.Combine(frmMyServer.txtTempLocation.Text, "%session$info.ini"), "%session$info.ini", strLatestFolder);
								rbManager.WriteLog("Downloading Session Info - rtn - " + bContinue.ToString(),0);
								if (bContinue) 
								{
									rbManager.WriteLog("Calling ReadBaseInfo()...",0);
									strBaseMDB = ReadBaseInfo(Path.Combine(frmMyServer.txtTempLocation.Text, "%session$info.ini"));
									if (Restore.UIControls.Manager.bsDRLog)
									{
										rbManager.WriteLog("strBaseMDB : " + strBaseMDB.ToString(),0);
									}
									// The session file is deleted as soon as it has been read, so
									// it does not stay in the temp folder.
									if (File.Exists(Path.Combine(frmMyServer.txtTempLocation.Text, "%session$info.ini")))File.Delete(Path.Combine(frmMyServer.txtTempLocation.Text, "%session$info.ini"));
									// The base entry is split on '/' into a server folder and a
									// file name. For example, "F/B.mdb" gives folder "F" and file
									// "B.mdb", and that file is then downloaded into the temp
									// folder.
									string[] tempPath=strBaseMDB.Split('/');
									if (tempPath.Length>0)
									{
										strUnZipePath=tempPath[0];
										strDecryptBase=tempPath[1];
									}
									rbManager.WriteLog("Downloading Base Catalog...",0);
									bContinue=DlFile(Path.Combine(frmMyServer.txtTempLocation.Text, strDecryptBase),strDecryptBase,strUnZipePath);
									// strBaseMDB now holds the local path. If this download
									// failed, the File.Exists check on strBaseMDB further down
									// leads to the "Base Catalog File not found" branch.
									strBaseMDB = Path.Combine(frmMyServer.txtTempLocation.Text, strDecryptBase);
								}
							}

							String strDestinationPath=null;
							String strBasePath=null;

							// The decrypted latest catalog goes to dec1backup.mdb, while the base
							// uses dec2backup.mdb, so the two intermediate files never share a
							// name.
							strDecryptLatest = Path.Combine(destination, "dec1backup.mdb");
							IncrementProgress(40);
							if (Restore.UIControls.Manager.bsDRLog)
							{
								rbManager.WriteLog("Step 4 - Decrypted File" + strDecryptLatest,0);
							}
							Boolean decryptSuccess=false,compSuccess;

							int chkMethIndex=frmMyServer.cmbMethod.SelectedIndex;
							rbManager.WriteLog("Decrypting Catalog...",0);
							rbManager.WriteLog("Step 5 - " + chkMethIndex.ToString(),0);
							// Index 0 means try every method. Combo indexes 1 to Count-1 are tried
							// in order, with index 1 mapped to method 0 and every other index used
							// as is. For example, with four items, methods 0, 2 and 3 are tried
							// and the first that decrypts wins.
							if (chkMethIndex == 0) 
							{
								int intMethodIx = 1;
								while (intMethodIx <= frmMyServer.cmbMethod.Items.Count - 1) 
								{
									if (intMethodIx == 1) intMeth = 0; else intMeth = intMethodIx;
									decryptSuccess = rbManager.DecryptFile(strLatestMDB, strDecryptLatest, sEncrypKey, intMeth,chkTextKey,true);
									if(decryptSuccess)
									{
										rbManager.WriteLog("Decryption successful",0);
										// Selecting the working index lets DecompressFileDR, which
										// reads cmbMethod.SelectedIndex, derive the same method
										// when it prepares the key.
										frmMyServer.cmbMethod.SelectedIndex = intMethodIx;
										intMethod=intMeth;
										break;
									}
									++intMethodIx;
								}
								// This is set even when no method succeeded. That skips the
								// single-method attempt below and leaves decryptSuccess false, so
								// the decryption error is reported.
								bTriedAllMethods = true;
							} 
							else 
							{
								// Same mapping as the loop: index 1 becomes method 0, and higher
								// indexes are used as they are.
								if (chkMethIndex == 1) intMethod = 0; else intMethod = chkMethIndex;
							}
							if (!bTriedAllMethods)
							{
								decryptSuccess = rbManager.DecryptFile(strLatestMDB, strDecryptLatest, sEncrypKey, intMethod,chkTextKey,false);
								rbManager.WriteLog("Decryption successful.",0);
							}
							IncrementProgress(50);
							if (Restore.UIControls.Manager.bsDRLog)
							{
								rbManager.WriteLog("Step 6 - Decryption : " + decryptSuccess.ToString(),0);
							}
							if(decryptSuccess)
							{
								//Delete encrypted file
								if (File.Exists(strLatestMDB)) File.Delete(strLatestMDB);
								// Removing a backup.mdb left by an earlier run keeps the
								// File.Exists success check in DecompressFileDR from accepting
								// stale output.
								strDestinationPath= Path.Combine(destination, "backup.mdb");
								//Delete destination File
								if (File.Exists(strDestinationPath)) File.Delete(strDestinationPath);
								rbManager.WriteLog("Decompressing Catalog...",0);
								// When rbManager.DecompressFile does the work, the destination
								// passed here only fixes the folder. The real output name comes
								// back in strDecompFile, which is why the patch branch renames
								// strDecompFile rather than strDestinationPath.
								compSuccess = DecompressFileDR( strDecryptLatest,strDestinationPath, sEncrypKey,chkTextKey,false);
								IncrementProgress(60);
								if (compSuccess)
								{
									if(bIsPatch)
									{
										// The unpacked patch is renamed to backup-patch.mdb, which
										// frees the backup.mdb name for the base catalog and later
										// for the merged result.
										strDestinationPath = File_Rename(strDecompFile, Path.Combine(destination, "backup-patch.mdb"));
										
										// When the session file gave no base path, the path falls
										// back to the archive comment that DecompressFileDR stored
										// in sUnZipFile.
										if (strBaseMDB == null) strBaseMDB = sUnZipFile;
										if (File.Exists(strBaseMDB)) 
										{
											rbManager.WriteLog("Decrypting Base Catalog...",0);
											strDecryptBase = Path.Combine(destination, "dec2backup.mdb");

											// The base catalog is decrypted with the same key and
											// method that worked for the latest catalog; no method
											// search is done for it.
											decryptSuccess = rbManager.DecryptFile(strBaseMDB, strDecryptBase, sEncrypKey,intMethod,chkTextKey,false);
											if(decryptSuccess)
											{
												if (File.Exists(strBaseMDB)) File.Delete(strBaseMDB);
												rbManager.WriteLog("Decrypting base file successful.",0);
												strBasePath=Path.Combine(destination, "backup.mdb");
												rbManager.WriteLog("Decompressing Base Catalog...",0);
												if (File.Exists(strBasePath)) File.Delete(strBasePath);
												// bBase is true only for the base catalog. Inside
												// DecompressFileDR it is used only on the Xceed
												// branch, where it is handed to CopyTo.
												compSuccess = DecompressFileDR(strDecryptBase,strBasePath,sEncrypKey,chkTextKey,true);
												//
												IncrementProgress(70);
												if (compSuccess) 
												{
													// Renaming to backup-base.mdb and deleting any
													// backup.mdb leaves the final name free for
													// ApplyBitbackup to write the merge into.
													strBasePath= File_Rename(strBasePath, Path.Combine(destination, "backup-base.mdb"));
													string strFinalPath=Path.Combine(destination, "backup.mdb");
													if (File.Exists(strFinalPath)) File.Delete(strFinalPath);
													rbManager.WriteLog("Applying BitBackup...",0);

													// The arguments are the base path first, the patch
													// path second and the output path third.
													compSuccess = ApplyBitbackup(strBasePath, strDestinationPath, strFinalPath);
													if (compSuccess)	
													{
														IncrementProgress(90);
														destFinalpath = strFinalPath;
													}
													else 
													{
														destFinalpath = "Error";
														ShowDisplay(true);
														rbManager.WriteLog("Error in integrating catalog file, delete files in your temp path and try again",0);
														MessageBox.Show("Error in integrating catalog file, delete files in your temp path and try again","BitBackup", MessageBoxButtons.OK, MessageBoxIcon.Error);
													}
												} 
												else 
												{
													destFinalpath = "Error";
													ShowDisplay(true);
													rbManager.WriteLog("Error in decompressing base catalog file, delete files in your temp path and try again",0);
													MessageBox.Show("Error in decompressing base catalog file, delete files in your temp path and try again","Decompression", MessageBoxButtons.OK, MessageBoxIcon.Error);
												}
											}
											else
											{
												destFinalpath = "Error";
												ShowDisplay(true);
												rbManager.WriteLog("Error in decrypting base catalog file, Please enter the correct Encryption Key and Method",0);
												MessageBox.Show("Error in decrypting base catalog file, Please enter the correct Encryption Key and Method","Decryption", MessageBoxButtons.OK, MessageBoxIcon.Error);
											}
										} 
										else 
										{
											// This branch leaves destFinalpath null, and the check
											// after the try turns that into "Error".
											rbManager.WriteLog("Base catalog file doesn't exists",0);
											MessageBox.Show("Base Catalog File not found", "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error);
											ShowDisplay(true);
										}
									}
					
									else
									{
										// A catalog that is not a patch is complete after
										// decompression, so the result is the backup.mdb path in
										// the temp folder.
										IncrementProgress(90);
										destFinalpath = strDestinationPath;
									}
								}
								else 
								{
									destFinalpath = "Error";
									rbManager.WriteLog("Error in decompressing catalog file, delete files in your temp path and try again",0);
									MessageBox.Show("Error in decompressing catalog file, delete files in your temp path and try again","Decompression", MessageBoxButtons.OK, MessageBoxIcon.Error);
									ShowDisplay(true);
								}
							}
							else 
							{
								destFinalpath = "Error";
								rbManager.WriteLog("Error in decrypting catalog file, Please enter the correct Encryption Key and Method",0);
								MessageBox.Show("Error in decrypting catalog file, Please enter the correct Encryption Key and Method","Decryption", MessageBoxButtons.OK, MessageBoxIcon.Error);
								ShowDisplay(true);
							}
						}
					}
					else 
					{
						destFinalpath = "Error";
						ShowDisplay(true);
						rbManager.WriteLog("Unable to get latest folder",0);
						MessageBox.Show("Unable to get latest folder.","Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
						setDisplayText("Unable to get latest folder.");
					}
				} 
				else 
				{
					destFinalpath = "Error";
					ShowDisplay(true);
					rbManager.WriteLog("The server is not authrorized to run the Restore Agent, Please contact your provider.",0);
					MessageBox.Show("The server is not authrorized to run the Restore Agent, Please contact your provider.","Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
					rbManager.WriteLog("Logging out...",0);
					Logout();
				}
			}
			else 
			{
				// The wording depends on bWebRestoreInitialStage. During the initial web-restore
				// stage the user is asked for another key file; otherwise they are asked to check
				// the address and port.
				if (bWebRestoreInitialStage)MessageBox.Show("Connection to Server could not be Established, Please try a different key file.","No Connection", MessageBoxButtons.OK, MessageBoxIcon.Error);
				else MessageBox.Show("Connection to Server could not be Established, Please check the Server Address and Port by clicking on the Advanced button.","No Connection", MessageBoxButtons.OK, MessageBoxIcon.Error);
				destFinalpath = "Error";
				ShowDisplay(true);
			}
			}
			catch(Exception ex)
			{
				// Any exception, such as a failed parse or file operation, ends the restore with
				// "Error", and the message box shows only ex.Message.
				destFinalpath = "Error";
				rbManager.WriteLog("Error in DoDisaster_Access() - " + ex.Message.ToString(),0);
				MessageBox.Show("Error: " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
				ShowDisplay(true);

			}
			IncrementProgress(100);
			// Branches that report an error without setting destFinalpath, such as a failed
			// download, leave it null. Normalizing it here means callers get either a path or
			// "Error".
			if(destFinalpath == null)
			{
				destFinalpath = "Error";
			}
			return destFinalpath;
		}

		/// <summary>
		/// Returns true once ConnectToServer succeeds, and ConnectToServer also sets bOKToRun. Any
		/// exception, such as a non-numeric FTPTimeout or port passed to Convert.ToInt32, is logged
		/// and ends the attempt with false.
		/// </summary>
		public bool DoLogin_DR(bool bPrompt,ref bool bOKToRun,String FTPTimeout,bool bForcePassie)
		{
		
			String strIPAdd = null;
			String strPortNo = null;
			String strServer;
			bool bConnected = false;
			try
			{
				miFailsafeIX = 0;
				if (bForcePassie) ftpClient.Passive = true;
				ftpClient.Timeout = Convert.ToInt32(FTPTimeout);
				rbManager.WriteLog("Connecting to server...",0);
				strServer = CurrentServer(false);
				while (!bConnected)
				{
					// A server entry of the form host:port supplies its own port. For example,
					// "h:2121" gives address "h" and port 2121. An entry with no colon, or with
					// the colon as its first character, uses strFTPPort instead.
					if ((strServer!=null) && (strServer!="") && (strServer.IndexOf(":") > 0)) 
					{
						string[] strSvrArr = strServer.Split(':');
						if (strSvrArr.Length > 0) 
						{
							strIPAdd = strSvrArr.GetValue(0).ToString();
							strPortNo = strSvrArr.GetValue(1).ToString();
						}
					} 
					else 
					{
						strIPAdd = strServer;
						strPortNo = strFTPPort;
					}
					if (Restore.UIControls.Manager.bsDRLog)
					{
						rbManager.WriteLog("Connecting to server..." + strIPAdd,0);
						rbManager.WriteLog("Connecting to Server, Address: " + strIPAdd + " ,Port: " + strPortNo,0);
					}
					
					bConnected = ConnectToServer(strIPAdd, Convert.ToInt32(strPortNo),ref bOKToRun);
					if (Restore.UIControls.Manager.bsDRLog)
					{
						rbManager.WriteLog("Connected to server, Result: " + bConnected,0);
					}
					
					//
					if (!bConnected) 
					{
						string strNextServer = CurrentServer(true);
						// A reply starting with 530, the FTP code for a rejected login, stops the
						// loop whatever the value of bPrompt.
						if (sFTPError.Substring(0, 3) == "530") 
						{
							if (bPrompt) rbManager.WriteLog("Connection Failed",0); else rbManager.WriteLog(sFTPError,0);
							break;
						} 
						else if (strNextServer != null) 
						{
							// With bPrompt, the first failure ends the loop; otherwise the next
							// server returned by CurrentServer(true) is tried.
							if (bPrompt) 
							{
								rbManager.WriteLog("Connection Failed",0);
								break;
							} 
							else 
							{
								rbManager.WriteLog(sFTPError,0);
								strServer = strNextServer;
							}
						} 
						else 
						{
							// When there is no next server and bPrompt is false, the loop repeats
							// with the same strServer.
							if (bPrompt) 
							{
								rbManager.WriteLog("Connection Failed",0);
								break;
							} 
							else 
							{
								rbManager.WriteLog(sFTPError,0);
							}
						}
					}
				}
			}
			catch(Exception ex)
			{
				rbManager.WriteLog("DoLogin() - " + ex.Message.ToString(),0);
			}
			//
			if (bConnected) rbManager.WriteLog("Connected to server",0); else rbManager.WriteLog("Failed to connect to server",0);
			return bConnected;
		}

		#region FTP functions

		/// <summary>
		/// Lists every entry in the current FTP directory, then, for each directory, lists the
		/// files matching the backup!mdb pattern ending in that directory's name. It keeps the file
		/// with the latest timestamp and sets strLatestMDB to its name. Returns that file's folder,
		/// the empty string if nothing matched, or null if cancelled.
		/// </summary>
		public String GetServerLatestFolderForAccess(ref String strLatestMDB) 
		{
			
			Listing lstEntries=null;
			Listing subDirFiles=null;
			DateTime LatestFileTime = DateTime.MinValue;
			DateTime currTime = DateTime.MinValue;
			string foldName = null;
			string[] tempTime;
			string timefrom = null;

			
			rbManager.WriteLog( "Searching for latest catalog on Server(For access)...",0);

			try
			{
				// Starting from the empty string means an empty listing or a caught error returns
				// "" rather than null. Only cancellation returns null.
				foldName = ""; //set to blank

				lstEntries = DoFTPListing("*");
				if (lstEntries!=null)
				{
					rbManager.WriteLog("lstEntries - " + lstEntries.Count,0);
					if(lstEntries.Count>0)
					{
						foreach(ListEntry lE in lstEntries)
						{
							if (lE.Type == EntryType.Directory) 
							{
								subDirFiles=DoFTPListing(rbManager.AppendFS(sFTPDirectory,lE.Name) + "backup!mdb*." + lE.Name);
								if (subDirFiles!=null) 
								{
									foreach (ListEntry subFile in subDirFiles) 
									{
										if (subFile.TimeStamp == "") currTime = DateTime.MinValue; 
										else 
										{
											try 
											{
												// A timestamp with a colon after its first character
												// is split on spaces, and its first three parts are
												// rebuilt by ListingTimeStamp; any other stamp is
												// parsed directly. An empty or unparseable stamp
												// counts as DateTime.MinValue.
												if (subFile.TimeStamp.IndexOf(":") > 0)
												{
													tempTime = subFile.TimeStamp.Split(' ');
													if (tempTime.Length >= 2) 
														timefrom = ListingTimeStamp(tempTime[0], tempTime[1], tempTime[2]);
													else timefrom = "Jan 01 1990 12:00";
												} 
												else timefrom = subFile.TimeStamp;

												currTime = Convert.ToDateTime(timefrom);
											} 
											catch (Exception ex) 
											{
												currTime = DateTime.MinValue;
											}
										}
										// Because the test is >=, a file with an equal timestamp
										// listed later replaces the earlier pick. A file dated
										// DateTime.MinValue is still chosen when nothing newer
										// exists. For example, two files both stamped 10:00 leave
										// the second one selected.
										if (currTime >= LatestFileTime) 
										{
											LatestFileTime = currTime;
											foldName = lE.Name;
											strLatestMDB=subFile.Name;
										}
										// Cancellation is checked after each file and after each
										// directory, and it returns null, discarding the best
										// match found so far.
										if(bCancelled)return null;
									}
								}
							}
							if(bCancelled)return null;
						}
						
					}
				}
			}
			catch(Exception exp)
			{
				rbManager.WriteLog("Error in searching for latest folder, Error: " + exp.Message,0);
			}
			if (foldName == null)rbManager.WriteLog("No Catalog found on the Server",0);
			return foldName;
		}

		/// <summary>
		/// Runs the same timestamp search as GetServerLatestFolderForAccess but only inside the
		/// folder strLatestFold. The top-level listing is still fetched, and the file search runs
		/// only when it is non-empty.
		/// </summary>
		public String GetServerLatestFolderForAccessNew(ref String strLatestMDB,String strLatestFold) 
		{
			
			Listing lstEntries=null;
			Listing subDirFiles=null;
			DateTime LatestFileTime = DateTime.MinValue;
			DateTime currTime = DateTime.MinValue;
			string foldName = null;
			string[] tempTime;
			string timefrom = null;

			
			rbManager.WriteLog( "Searching for latest catalog on Server(For access)...",0);

			try
			{
				foldName = ""; //set to blank

				lstEntries = DoFTPListing("*");
				if (lstEntries!=null)
				{
					rbManager.WriteLog("lstEntries - " + lstEntries.Count,0);
					if(lstEntries.Count>0)
					{

						subDirFiles=DoFTPListing(rbManager.AppendFS(sFTPDirectory,strLatestFold) + "backup!mdb*." + strLatestFold);
						if (subDirFiles!=null) 
						{
							foreach (ListEntry subFile in subDirFiles) 
							{
								if (subFile.TimeStamp == "") currTime = DateTime.MinValue; 
								else 
								{
									try 
									{
										if (subFile.TimeStamp.IndexOf(":") > 0)
										{
											tempTime = subFile.TimeStamp.Split(' ');
											if (tempTime.Length >= 2) 
												timefrom = ListingTimeStamp(tempTime[0], tempTime[1], tempTime[2]);
											else timefrom = "Jan 01 1990 12:00";
										} 
										else timefrom = subFile.TimeStamp;

										currTime = Convert.ToDateTime(timefrom);
									} 
									catch (Exception ex) 
									{
										currTime = DateTime.MinValue;
									}
								}
								// Any matching file makes strLatestFold the return value; if none
								// match, "" is returned.
								if (currTime >= LatestFileTime) 
								{
									LatestFileTime = currTime;
									foldName = strLatestFold;
									strLatestMDB=subFile.Name;
								}
								if(bCancelled)return null;
							}

							if(bCancelled)return null;
						}
						
					}
				}
			}
			catch(Exception exp)
			{
				rbManager.WriteLog("Error in searching for latest folder, Error: " + exp.Message,0);
			}
			if (foldName == null)rbManager.WriteLog("No Catalog found on the Server",0);
			return foldName;
		}

		#endregion

		#region Decompress For DR
		/// <summary>
		/// Unpacks strSource into the folder of strDest and deletes strSource on success. The key
		/// is prepared first: a key with bTextFormat false is converted by ConvertKeytoText, and a
		/// text key is passed through CheckandAddKeyLength with the method derived from
		/// cmbMethod.SelectedIndex. It also sets the strDecompFile and sUnZipFile fields that
		/// DoDisaster_Access reads afterwards.
		/// </summary>
		private Boolean DecompressFileDR(String strSource,String strDest,String strKey,bool bTextFormat,bool bBase)
		{
			Boolean functionReturnValue = false;
			ZipArchive zipped;
			DiskFolder destinationFolder;
			var events = new FileSystemEvents();
			string sZipFile = null;
			string strSpecialChar = null;
			String sComment = null;
			String strTempKey = strKey;
			char cSpecialChar = 'Û';
			String strErr=null;
			
			string destinationDirectory = Path.GetDirectoryName(strDest);
			Boolean bReturnVal=false;
			int intMethod = 0;
			int intMethodIx = 0;
			String sEncryptedKEY =null;
			try
			{
				rbManager.WriteLog("Calling DecompressFile()..." + bTextFormat,0);
				if(!bTextFormat)
				{
					strKey=rbManager.ConvertKeytoText(strTempKey);
				}
				else
				{
					
					intMethodIx= frmMyServer.cmbMethod.SelectedIndex;
					// Index 1 maps to method 0, as in DoDisaster_Access, so the combo must already
					// show the method that decrypted the file.
					if (intMethodIx == 1) intMethod = 0; else intMethod = intMethodIx;
					
				
					sEncryptedKEY =rbManager.CheckandAddKeyLength(strTempKey,intMethod );
					strKey=sEncryptedKEY;
				}
				strSpecialChar=cSpecialChar.ToString();
				if (Restore.UIControls.Manager.bsDRLog)
				{
					// The key itself is written to the log only as asterisks.
					rbManager.WriteLog("strKey - ********",0);
					rbManager.WriteLog("strSpecialChar - " + strSpecialChar,0);
				}
				if(strKey.EndsWith(strSpecialChar) || rbManager.HasUnicodeChar(strKey) || !rbManager.HasUnicodeChar(strKey))
				{
					try
					{
						rbManager.WriteLog("Key with unicode chars, Decompress with old method",0);
						// rbManager.DecompressFile reports the extracted file's name in sZipFile
						// and the archive comment in sComment. That name replaces strDest, so the
						// existence check below looks at the real output file.
						bReturnVal = rbManager.DecompressFile(strSource, destinationDirectory, strKey, ref sZipFile, ref sComment, ref strErr);
						//
						strDest = rbManager.AppendBS(destinationDirectory)  + sZipFile;
						strDecompFile= strDest;
						// The archive comment is kept in sUnZipFile, which DoDisaster_Access uses
						// as the base catalog path when the session file supplied none.
						sUnZipFile=sComment;
						//
						functionReturnValue = bReturnVal;
						if(!bReturnVal)
						{
							if (Restore.UIControls.Manager.bsDRLog)
							{
								rbManager.WriteLog("Error in decompressing file, File: " + strSource +  " Error: " + strErr ,0);
							}
							return false;
						}
					}
					catch(Exception winzipex)
					{
						if (Restore.UIControls.Manager.bsDRLog)
						{
							rbManager.WriteLog("Error in decompressing file,  File: " + strSource +  "Error: " + strErr +": "+ winzipex.Message.ToString() ,0);
						}
						
						functionReturnValue = false;
						return false;
					}
				}
				else
				{
					// On the Xceed path, byte progress, item progress and per-item errors are
					// reported through the handlers attached to these events.
					events.ByteProgression += zEvents_ByteProgression;
					events.ItemProgression += zEvents_ItemProgression;
					events.ItemException += zEvents_ItemException;
					var avAkey = bBase;
					try
					{
						
						zipped = new ZipArchive(new DiskFile(strSource));
						zipped.DefaultDecryptionPassword = strKey;
						destinationFolder = new DiskFolder(destinationDirectory);
						sComment = zipped.Comment;
						// Every file in the archive, including subfolders, is copied into the
						// destination folder with replacement of existing files. sUnZipFile ends
						// up with the comment of the last file copied. strDest is not changed on
						// this path, so success depends on the passed name existing.
						foreach (AbstractFile zhf in zipped.GetFiles(true)) 
						{
							zhf.CopyTo(events, avAkey, destinationFolder, true);
							sUnZipFile = ((ZippedFile)(zhf)).Comment;
						}
					}
					catch(Exception windecompressex)
					{
						if (Restore.UIControls.Manager.bsDRLog)
						{
							rbManager.WriteLog("Error in decompressing file,  File: " + strSource +  "Error: " + windecompressex.Message.ToString() ,0);
						}
						functionReturnValue = false;
						return false;
					}

				}
				// Success is judged by whether the output file exists. Only then is the source
				// removed, so a failed unpack keeps the decrypted input on disk.
				if (File.Exists(strDest))
				{
					if (File.Exists(strSource))File.Delete(strSource);
					if (Restore.UIControls.Manager.bsDRLog)
					{
						rbManager.WriteLog("File Successfully Decrypted, " + strDest,0);
					}
					functionReturnValue = true;
					return true;
				}
				else
				{
					if (Restore.UIControls.Manager.bsDRLog)
					{
						rbManager.WriteLog("Error in Decompressing file , " + strDest,0);
					}
					functionReturnValue = false;
				}
			}
			catch(Exception e_x)
			{
				rbManager.WriteLog("Error in DecompressFile() - " + e_x.Message.ToString(),0);
				functionReturnValue = false;
			}
			
			return functionReturnValue;
		}
		#endregion
	}
}
