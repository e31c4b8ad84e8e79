/*
 * Finds the newest backup catalog, either in folders on an FTP listing or in subfolders of a local
 * path, and returns that folder plus the catalog file name through a ref parameter. The finders
 * share one pattern: a catalog is a file named "backup!mdf*." or "backup!mdb*." followed by its
 * own folder's name, and the newest timestamp wins. The "New" variants search only a folder the
 * caller names. The FTP finders read the form's bCancelled flag between entries and return null
 * once it is set. All finders log failures and return null rather than throwing. The same partial
 * class also reads override settings from an INI file, keeps check boxes in step with radio
 * buttons, pads keys, decrypts strings and files through the RBSysLibNet82 crypto class, and
 * writes SQL settings to the registry.
 */
using System;
using System.Windows.Forms;
using Dart.PowerTCP.Ftp;

using System.IO;
using RBSysLibNet82;
using System.Security.Cryptography;
using Restore.UIControls;
using RBRestoreControl;
using System.Data.OleDb;
using System.Data.SqlClient;
using Microsoft.Experimental.IO;
using System.Net.Mail;
using Xceed.Zip;
using ADODB;

namespace RBRestoreControl
{
	public partial class frmEncryptionKey : System.Windows.Forms.Form
	{
		/// <summary>
		/// Walks every directory in the FTP root listing, lists the catalog files inside it and
		/// keeps the directory and file whose parsed timestamp is newest. strLatestMDB gets the
		/// bare entry name, not a path. When no catalog is found it stays unchanged and the method
		/// returns null.
		/// </summary>
		public string GetServerLatestFolderDR(ref string strLatestMDB)
		{
			Listing FTPListing = null;
			Listing mFTPListing = null;

			DateTime LatestTime = DateTime.MinValue;
			DateTime LatestTime1 = DateTime.MinValue;
				
			string strLatestFolder = null;
			string[] arrTimeStamp;
			string strTimestamp = null;

			rbManager.WriteLog("Searching for latest catalog on Server(DR)...",0);
		
			try
			{
				FTPListing = this.DoFTPListing("*");

				if (FTPListing.Count > 0)
				{
					foreach (ListEntry entry in FTPListing)
					{
						if (entry.Type == EntryType.Directory)
						{
							// The pattern ties a catalog to its folder: for a directory named X,
							// only files named "backup!mdf<anything>.X" are matched.
							mFTPListing = this.DoFTPListing(rbManager.AppendFS(this.sFTPDirectory, entry.Name) + "backup!mdf*." + entry.Name);

							if (mFTPListing != null)
							{
								foreach (ListEntry mEntry in mFTPListing) 
								{
									if (mEntry.TimeStamp == "")
										LatestTime1 = System.DateTime.MinValue;
									else
									{
										try
										{
											// A stamp containing a colon is read as month, day and
											// time with no year, and ListingTimeStamp supplies the
											// year. A stamp without a colon is expected to carry
											// its year and is parsed as it is.
											if (mEntry.TimeStamp.IndexOf(":") > 0)
											{
												arrTimeStamp = mEntry.TimeStamp.Split(' ');

												if (arrTimeStamp.Length >= 2)
													strTimestamp = ListingTimeStamp(arrTimeStamp[0], arrTimeStamp[1], arrTimeStamp[2]);
												else
													strTimestamp = "Jan 01" + " " + "1990" + " " + "12:00";
											}
											else
												strTimestamp = mEntry.TimeStamp;

											LatestTime1 = Convert.ToDateTime(strTimestamp);
										}
										catch(Exception e)
										{
											// An unparseable stamp counts as the oldest possible
											// time, so one bad entry does not abort the whole
											// search.
											LatestTime1 = System.DateTime.MinValue;
										}
									}

									// Because the test is >=, an entry with the same time as the
									// current best replaces it. An entry whose stamp is empty or
									// unparseable is still picked when nothing newer has been
									// seen, so a listing made only of such entries still yields a
									// folder.
									if (LatestTime1 >= LatestTime)
									{
										LatestTime = LatestTime1;
										strLatestFolder = entry.Name;
										strLatestMDB = mEntry.Name;
									}
																			
									// Cancellation is checked after each file and again after each
									// directory. Once bCancelled is set, the caller gets null even
									// if a catalog was already found.
									if (this.bCancelled == true)
									{										
										return null;
									}
								}
							}
						}

						if (this.bCancelled == true)
						{										
							return null;
						}
					}
				}
			} 
			catch (Exception e) 
			{
				rbManager.WriteLog("Error in searching for latest folder, Error: " + e.Message,0);		
			}

			if (strLatestFolder == null)
				rbManager.WriteLog("No Catalog found on the Server",0);
	
			return strLatestFolder;
		}

		/// <summary>
		/// Uses the same timestamp rules as GetServerLatestFolderDR but searches only the folder
		/// strLatestFold. The root listing serves only to check that the server returned at least
		/// one entry. The result is strLatestFold when at least one catalog file is listed in it,
		/// otherwise null.
		/// </summary>
		public string GetServerLatestFolderDRNew(ref string strLatestMDB,string strLatestFold)
		{
			Listing FTPListing = null;
			Listing mFTPListing = null;

			DateTime LatestTime = DateTime.MinValue;
			DateTime LatestTime1 = DateTime.MinValue;
							
			string strLatestFolder = null;
			string[] arrTimeStamp;
			string strTimestamp = null;

			rbManager.WriteLog("Searching for latest catalog on Server(DR)...",0);
		
			try
			{
				FTPListing = this.DoFTPListing("*");

				if (FTPListing.Count > 0)
				{
					mFTPListing = this.DoFTPListing(rbManager.AppendFS(this.sFTPDirectory, strLatestFold) + "backup!mdf*." + strLatestFold);

					if (mFTPListing != null)
					{
						foreach (ListEntry mEntry in mFTPListing) 
						{
							if (mEntry.TimeStamp == "")
								LatestTime1 = System.DateTime.MinValue;
							else
							{
								try
								{
									if (mEntry.TimeStamp.IndexOf(":") > 0)
									{
										arrTimeStamp = mEntry.TimeStamp.Split(' ');

										if (arrTimeStamp.Length >= 2)
											strTimestamp = ListingTimeStamp(arrTimeStamp[0], arrTimeStamp[1], arrTimeStamp[2]);
										else
											strTimestamp = "Jan 01" + " " + "1990" + " " + "12:00";
									}
									else
										strTimestamp = mEntry.TimeStamp;

									LatestTime1 = Convert.ToDateTime(strTimestamp);
								}
								catch(Exception e)
								{
									LatestTime1 = System.DateTime.MinValue;
								}
							}

							if (LatestTime1 >= LatestTime)
							{
								LatestTime = LatestTime1;
								strLatestFolder = strLatestFold;
								strLatestMDB = mEntry.Name;
							}
																	
							if (this.bCancelled == true)
							{										
								return null;
							}
						}
					}
				}

				// This cancel check also covers the case where the named folder listed no files at
				// all.
				if (this.bCancelled == true)
				{										
					return null;
				}
			} 
			catch (Exception e) 
			{
				rbManager.WriteLog("Error in searching for latest folder, Error: " + e.Message,0);		
			}

			if (strLatestFolder == null)
				rbManager.WriteLog("No Catalog found on the Server",0);
	
			return strLatestFolder;
		}
		
		/// <summary>
		/// Scans each immediate subfolder of strPath for its catalog files and keeps the one with
		/// the latest LastWriteTime. Here both the returned folder and strLatestMDB are full local
		/// paths. Because the test is strict &gt;, the first of several equal times is kept. Each
		/// empty outcome (missing root, no subfolders, no catalog) logs its own message and returns
		/// null.
		/// </summary>
		private string GetLatestFolderSQL(string strPath, ref string strLatestMDB)
		{		
			DirectoryInfo   di;
			DirectoryInfo[] arrDirectories;
			FileInfo[] arrFiles;

			DateTime LatestTime = DateTime.MinValue;
			string strLatestFolder = null;

			try
			{					
				di = new DirectoryInfo(strPath);

				if (di.Exists)
				{
					arrDirectories = di.GetDirectories();

					if (arrDirectories.Length > 0)
					{
						rbManager.WriteLog("Scanning Root Folder...", 0);
						
						foreach (DirectoryInfo diMain in arrDirectories)
						{
							// TopDirectoryOnly means catalogs nested deeper than the subfolder
							// itself are not found.
							arrFiles = diMain.GetFiles("backup!mdf*." + diMain.Name, SearchOption.TopDirectoryOnly);

							foreach (FileInfo fi in arrFiles)
							{
								if (fi.LastWriteTime > LatestTime)
								{
									LatestTime = fi.LastWriteTime;
									strLatestFolder = diMain.FullName;
									strLatestMDB = fi.FullName;
								}
							}				
						}

						if (strLatestFolder == null)
							rbManager.WriteLog("Selected Folder doesn't have any Catalog File, Please select a different folder", 0);
					}
					else
						rbManager.WriteLog("User Root Folder doesn't have any data in it, Please select a different folder",0);
				}
				else
					rbManager.WriteLog("User Root Folder doesn't exist, Please select a different folder",0);
			}
			catch (Exception e)
			{
				rbManager.WriteLog("Error in retrieving latest folder, Error: "+e.Message.ToString(),0);
			}

			return strLatestFolder;
		}

		/// <summary>
		/// Works like GetLatestFolderSQL but checks only strLatestFold under strPath. The root must
		/// still contain at least one subfolder, although that list is not otherwise used. If the
		/// named folder is missing, GetFiles throws; this is logged and the method returns null.
		/// </summary>
		private string GetLatestFolderSQLNew(string strPath, ref string strLatestMDB,string strLatestFold)
		{		
			DirectoryInfo   di;
			DirectoryInfo[] arrDirectories;
			FileInfo[] arrFiles;

			DateTime LatestTime = DateTime.MinValue;
			string strLatestFolder = null;

			try
			{					
				di = new DirectoryInfo(strPath);

				if (di.Exists)
				{
					arrDirectories = di.GetDirectories();

					if (arrDirectories.Length > 0)
					{
						rbManager.WriteLog("Scanning Root Folder...", 0);
						
						DirectoryInfo  diMain = new DirectoryInfo(rbManager.AppendBS(strPath) + strLatestFold);
						arrFiles = diMain.GetFiles("backup!mdf*." + diMain.Name, SearchOption.TopDirectoryOnly);

						foreach (FileInfo fi in arrFiles)
						{
							if (fi.LastWriteTime > LatestTime)
							{
								LatestTime = fi.LastWriteTime;
								strLatestFolder = diMain.FullName;
								strLatestMDB = fi.FullName;
							}
						}				

						if (strLatestFolder == null)
							rbManager.WriteLog("Selected Folder doesn't have any Catalog File, Please select a different folder", 0);
					}
					else
						rbManager.WriteLog("User Root Folder doesn't have any data in it, Please select a different folder",0);
				}
				else
					rbManager.WriteLog("User Root Folder doesn't exist, Please select a different folder",0);
			}
			catch (Exception e)
			{
				rbManager.WriteLog("Error in retrieving latest folder, Error: "+e.Message.ToString(),0);
			}

			return strLatestFolder;
		}

		/// <summary>
		/// Applies overrides from the INI file's "Override" section. A non-empty ServerURL or
		/// ServerPort replaces the text in the matching FTP box, and an empty one leaves the box as
		/// it is. OverrideSet, by contrast, is always copied (trimmed) into
		/// rbManager.strOverrideRoot, even when empty. Returns false only when reading throws.
		/// </summary>
		public bool ReadOverrideDR(string inipath)
		{
			try
			{
				IniFile iUtility = new IniFile(inipath);

				string strOver = iUtility.IniReadValue("Override", "ServerURL");
				if (strOver != "")
				{
					txtFTPURL.Text = strOver.Trim();
				}
				strOver = iUtility.IniReadValue("Override", "ServerPort");
				if (strOver != "")
				{
					txtFTPPort.Text = strOver.Trim();
				}

				rbManager.strOverrideRoot = iUtility.IniReadValue("Override", "OverrideSet").Trim();	
				
				return true;
			}
			catch(Exception er)
			{	
				rbManager.WriteLog("Error in reading OverrideDR.INI(). Err : " + er.Message.ToString(), 0);
				return false;
			}
		}

		/// <summary>
		/// The hex/ASCII radio pair drives chkText: it is checked for ASCII and cleared for hex.
		/// Both handlers set it, so it follows whichever button changed.
		/// </summary>
		private void rbHex_CheckedChanged(object sender, System.EventArgs e)
		{
			if (rbHex.Checked) 
			{
				chkText.Checked = false;
			}
			else
			{
				chkText.Checked = true;
			}
		}

		private void rbAscii_CheckedChanged(object sender, System.EventArgs e)
		{
			if (rbAscii.Checked) 
			{
				chkText.Checked = true;
			}
			else 
			{
				chkText.Checked = false;
			}
		}

		/// <summary>
		/// In the same way, chkAscii tracks the rbAsciiFormat/rbHexFormat pair: checked for the
		/// ASCII format, cleared for hex.
		/// </summary>
		private void rbAsciiFormat_CheckedChanged(object sender, System.EventArgs e)
		{
			if (rbAsciiFormat.Checked)
			{
				chkAscii.Checked = true;
			}
			else 
			{
				chkAscii.Checked = false;
			}
		}

		private void rbHexFormat_CheckedChanged(object sender, System.EventArgs e)
		{
			if (rbHexFormat.Checked)
			{
				chkAscii.Checked = false;
			}
			else
			{
				chkAscii.Checked = true;
			}
		}

		/// <summary>
		/// Performs the same search as GetLatestFolderSQL but for "backup!mdb*" catalogs, and
		/// likewise returns full paths.
		/// </summary>
		public string GetLatestFolder_Access(string strPath, ref string strLatestMDB)
		{		
			DirectoryInfo   di;
			DirectoryInfo[] arrDirectories;
			FileInfo[] arrFiles;

			DateTime LatestTime = DateTime.MinValue;
			string strLatestFolder = null;

			try
			{					
				di = new DirectoryInfo(strPath);

				if (di.Exists)
				{
					arrDirectories = di.GetDirectories();

					if (arrDirectories.Length > 0)
					{
						rbManager.WriteLog("Scanning Root Folder...", 0);
						
						foreach (DirectoryInfo diMain in arrDirectories)
						{
							arrFiles = diMain.GetFiles("backup!mdb*." + diMain.Name, SearchOption.TopDirectoryOnly);

							foreach (FileInfo fi in arrFiles)
							{
								if (fi.LastWriteTime > LatestTime)
								{
									LatestTime = fi.LastWriteTime;
									strLatestFolder = diMain.FullName;
									strLatestMDB = fi.FullName;
								}
							}				
						}

						if (strLatestFolder == null)
							rbManager.WriteLog("Selected Folder doesn't have any Catalog File, Please select a different folder", 0);
					}
					else
						rbManager.WriteLog("User Root Folder doesn't have any data in it, Please select a different folder",0);
				}
				else
					rbManager.WriteLog("User Root Folder doesn't exist, Please select a different folder",0);
			}
			catch (Exception e)
			{
				rbManager.WriteLog("Error in retrieving latest folder, Error: "+e.Message.ToString(),0);
			}

			return strLatestFolder;
		}

		/// <summary>
		/// Single-folder form of GetLatestFolder_Access, following the same rules as
		/// GetLatestFolderSQLNew.
		/// </summary>
		public string GetLatestFolder_AccessNew(string strPath, ref string strLatestMDB,string strLatestFold)
		{		
			DirectoryInfo   di;
			DirectoryInfo[] arrDirectories;
			FileInfo[] arrFiles;

			DateTime LatestTime = DateTime.MinValue;
			string strLatestFolder = null;

			try
			{					
				di = new DirectoryInfo(strPath);

				if (di.Exists)
				{
					arrDirectories = di.GetDirectories();

					if (arrDirectories.Length > 0)
					{
						rbManager.WriteLog("Scanning Root Folder...", 0);
						
						DirectoryInfo diMain  = new DirectoryInfo(rbManager.AppendBS(strPath) + strLatestFold);
						arrFiles = diMain.GetFiles("backup!mdb*." + diMain.Name, SearchOption.TopDirectoryOnly);

						foreach (FileInfo fi in arrFiles)
						{
							if (fi.LastWriteTime > LatestTime)
							{
								LatestTime = fi.LastWriteTime;
								strLatestFolder = diMain.FullName;
								strLatestMDB = fi.FullName;
							}
						}				

						if (strLatestFolder == null)
							rbManager.WriteLog("Selected Folder doesn't have any Catalog File, Please select a different folder", 0);
					}
					else
						rbManager.WriteLog("User Root Folder doesn't have any data in it, Please select a different folder",0);
				}
				else
					rbManager.WriteLog("User Root Folder doesn't exist, Please select a different folder",0);
			}
			catch (Exception e)
			{
				rbManager.WriteLog("Error in retrieving latest folder, Error: "+e.Message.ToString(),0);
			}

			return strLatestFolder;
		}

		/// <summary>
		/// Passes strInput and strKey to the crypto library's DxxDecrypt and returns its result. On
		/// an exception the result is an empty string, so callers cannot tell a failure from an
		/// empty result. When Manager.bsDRLog is set, the input is logged while the key and the
		/// result are masked.
		/// </summary>
		public string DxStringEncrypt(string strInput, string strKey)
		{
			RBSysLibNet82.cCryptoSys myCrypto = new cCryptoSys();
			myCrypto = null;
			myCrypto = new RBSysLibNet82.cCryptoSys();

			rbManager.WriteLog("Calling DxStringEncrypt()...", 0);
						
			string strRet= null;
			try
			{			
				if (Restore.UIControls.Manager.bsDRLog == true)
				{
					rbManager.WriteLog("strInput : " + strInput, 0);
					rbManager.WriteLog("strKey : [hidden]", 0);
				}

				strRet = myCrypto.DxxDecrypt(strInput, strKey);
				
				if (Restore.UIControls.Manager.bsDRLog == true)
				{
					rbManager.WriteLog("strRet : [hidden]", 0);									
				}
                 
				myCrypto = null;
			}
			catch(Exception ex)
			{
				strRet = "";
				rbManager.WriteLog("Error in DxStringEncrypt() - " + ex.Message.ToString(), 0);
			}

			return strRet;
		}

		/// <summary>
		/// Returns true only when the file is non-empty and the chosen method succeeds; sOutput is
		/// filled by the library call through its ref parameter. A missing file makes fi.Length
		/// throw, which is logged and gives false. A zero-length file also gives false, as does any
		/// iEncryptMethod without a case.
		/// </summary>
		public static bool DecryptFileinMemory(string EncryptFN, ref string sOutput,string sKey, int iEncryptMethod, bool bTextKey )
		{
			System.IO.FileInfo fi;
			string inbuff = null;

			int testret;

			string thekey = null;

			bool goodOutput = false;
				
			RBSysLibNet82.cCryptoSys library = new RBSysLibNet82.cCryptoSys();

			try
			{			
				fi = new System.IO.FileInfo(EncryptFN);

				if (fi.Length != 0) 
				{		
					switch (iEncryptMethod)
					{
						case 0:		// 'DES_ECB 
							try
							{
								// A text key is padded to the length the algorithm needs.
								// Otherwise sKey is read as a hex string and converted by the
								// library.
								if (bTextKey == true)
									thekey = CheckandAddKeyLength(sKey, iEncryptMethod);
								else
									thekey = library.HexToString(ref sKey);

								testret = library.carrickDecryptDES_Str(EncryptFN, ref sOutput, thekey, 1 );

								library = null;

								// The library reports success as 0, and any other code is logged.
								if (testret == 0) 
								{
									goodOutput = true;
								}
								else
								{
									rbManager.WriteLog("*** Decryption failed - Error Code: " + testret.ToString() + " Error: " + inbuff, 0);
								}
							}
							catch(Exception ex) 
							{
								rbManager.WriteLog("Error in Decrypting file, File:" + EncryptFN  + " Error=" + ex.Message, 0);
							}
							break;
						case 1:
							try
							{
								goodOutput = true;
							}
							catch(Exception ex) 
							{
								rbManager.WriteLog("Error in decrypting file, File:" + EncryptFN  + " Error=" + ex.Message, 0);
							}
							break;
					}
				}
			}
			catch(Exception ex) 
			{
				rbManager.WriteLog("Error in Decrypting file, Error:" + ex.Message, 0);
			}

			return goodOutput;
		}
		
		/// <summary>
		/// Pads strKey with the 'Û' character until it reaches the length for intType: 8 for types
		/// 0 and 2, 24 for types 3 and 6, 16 for type 5 and 32 for type 7. For example, "abc" with
		/// type 0 becomes "abc" followed by five pad characters. Longer keys are not cut, and any
		/// other type returns the key unchanged.
		/// </summary>
		public static string CheckandAddKeyLength(string strKey, int intType)
		{		
			int LKeySize = 0;
			string strkeytoreturn = strKey;

			try
			{
				switch (intType)
				{
					case 0:		// 'DES_ECB 
						LKeySize = 8;
						break;
					case 2:		// 'DES_CBC 
						LKeySize = 8;
						break;
					case 3:		//'3Des 
						LKeySize = 24;
						break;
					case 5:		//'Rijndael_128_ECB 
						LKeySize = 16;
						break;
					case 6:		//'Rijndael_192_ECB 
						LKeySize = 24;
						break;
					case 7:		//'Aes 
						LKeySize = 32;
						break;
				}

				if (LKeySize > 0)
				{
					while (strkeytoreturn.Length < LKeySize)
					{
						strkeytoreturn = strkeytoreturn + 'Û';
					}
				}
			}
			catch(Exception ex2)
			{
				rbManager.WriteLog("Error in CheckandAddKeyLength()..." + ex2.Message.ToString(), 0);
			}
			
			return strkeytoreturn;
		}

		/// <summary>
		/// Writes the SQL connection settings from the form's text boxes under one settings key in
		/// HKEY_LOCAL_MACHINE, with DBType fixed to "1". Each value goes through the overload
		/// below, which logs and swallows its own errors, so one failed value does not stop the
		/// rest.
		/// </summary>
		private void WriteRegistry()
		{
			try
			{
				rbManager.WriteLog("CALLING WriteRegistry() . . . - ", 0);

				WriteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\\FennoVik, Inc.\\Remote Backup\\Settings", "DBType", "1");
				WriteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\\FennoVik, Inc.\\Remote Backup\\Settings", "DBName", txtSQLDatabase.Text);
				WriteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\\FennoVik, Inc.\\Remote Backup\\Settings", "DBServer", txtSQLServerName.Text);
				WriteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\\FennoVik, Inc.\\Remote Backup\\Settings", "DBUser", txtSQLUsername.Text);
				WriteRegistry(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\\FennoVik, Inc.\\Remote Backup\\Settings", "DBPass", txtSQLPassword.Text);
					
				rbManager.WriteLog("WriteRegistry() end . . . - ", 0);
			}
			catch (Exception ex)
			{
				rbManager.WriteLog("Error in WriteRegistry() - " + ex.Message.ToString(), 0);
			}
		}

		/// <summary>
		/// CreateSubKey opens the key, creating it and any missing parent keys if needed, and
		/// SetValue stores nodevalue as a string value. Errors such as lacking write rights on the
		/// hive are logged, not thrown.
		/// </summary>
		public void WriteRegistry(Microsoft.Win32.RegistryKey node, string nodepath, string keyname, string nodevalue)
		{
			try
			{
				Microsoft.Win32.RegistryKey key1 = node.CreateSubKey(nodepath);
				key1.SetValue(keyname, nodevalue);
			}
			catch (Exception ex)
			{
				rbManager.WriteLog("Error in WriteRegistry() - " + ex.Message.ToString(), 0);
			}
		}

		// A listing gives the time and no year for a file of the last months: the year is this one, or the last one where the date would lie ahead.
		private static string ListingTimeStamp(string strMonth, string strDay, string strTime)
		{
			int intYear = System.DateTime.Now.Year;
			// The date is first built with the current year. If that puts it more than one day
			// ahead of now, it is taken as last year. For example, in early January an entry for
			// Dec 30 would land almost a year ahead, so the year drops by one, while a stamp at
			// most one day ahead keeps the current year.
			if (Convert.ToDateTime(strMonth + " " + strDay + " " + intYear.ToString() + " " + strTime) > System.DateTime.Now.AddDays(1))
				intYear--;
			return strMonth + " " + strDay + " " + intYear.ToString() + " " + strTime;
		}
	}
}
