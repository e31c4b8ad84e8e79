/*
 * Restore-form helpers unpack archives, move files, look up key=value settings and load the key
 * file that fills in the restore form. DecompressFile unpacks an archive with either the Manager
 * routine or an Xceed ZipArchive, depending on the key. ReadString and ReadStringFromVar do the
 * same key lookup over a file or a string. ReadKeyFile either takes values from a Recover.ini
 * written by a helper executable or decrypts recovery.dat in memory. It then reads the settings
 * with ReadStringFromVar, writes them into the form's controls and fields, and locks those
 * controls.
 */
using System;
using System.IO;
using System.Text;
using System.Diagnostics;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using Xceed.Zip;
using Xceed.FileSystem;
namespace RBRestoreControl
{
	public partial class frmEncryptionKey : System.Windows.Forms.Form
	{
		/// <summary>
		/// Unpacks strSource into the folder that holds strDest, then judges the result by whether
		/// strDest exists afterward. Keys ending in the special character, or containing Unicode
		/// characters, go through Manager.DecompressFile; all other keys go through an Xceed
		/// ZipArchive. It returns false on cancellation, on any caught exception, or when strDest
		/// is missing, and deletes strSource only on success.
		/// </summary>
		private bool DecompressFile(string strSource, string strDest, string strKey, bool bTextFormat, bool bBase)
		{
			bool success = false;
			ZipArchive zipFile;
			DiskFolder zipFolder;			
			FileSystemEvents zEvents = new FileSystemEvents();
			string strDecOutput = null;
			string strSpecialChar = null;
			string strOutput = null;
			string strComment = null;
			string strError = null;
			string strSrcKey = strKey;
			char chSpecialChar = (Convert.ToChar(219));
			string strPath = System.IO.Path.GetDirectoryName(strDest);
			int iMethod = 0;
			string strEKey = null;
			try
			{
				if (Restore.UIControls.Manager.DevLog.ToUpper() == "TRUE" || Restore.UIControls.Manager.DevLog.ToUpper() == "SREST")
					Restore.UIControls.Manager.WriteLog("Calling DecompressFile()..." + bTextFormat.ToString(), 3); 

				// A key that is not in text format is converted by ConvertKeytoText; a text key is
				// instead padded or checked against the chosen method by CheckandAddKeyLength.
				if (!bTextFormat)
					strKey = Restore.UIControls.Manager.ConvertKeytoText(strSrcKey);
				else
				{
					// Combo index 1 maps to method 0 and other indexes pass through unchanged, for
					// example index 2 stays 2. This is the reverse of ReadKeyFile, which selects
					// index 1 when EncryptMethod is 0.
					int iCombo = frmMyServer.cmbMethod.SelectedIndex;
					if (iCombo == 1)
						iMethod = 0;
					else
						iMethod = iCombo;
					strEKey = Restore.UIControls.Manager.CheckandAddKeyLength(strSrcKey, iMethod);
					strKey = strEKey;
				}
				
				strSpecialChar = chSpecialChar.ToString();
				if (Restore.UIControls.Manager.DevLog.ToUpper() == "TRUE" || Restore.UIControls.Manager.DevLog.ToUpper() == "SREST")
				{
					Restore.UIControls.Manager.WriteLog("strKey length - " + (strKey == null ? 0 : strKey.Length), 3);
					Restore.UIControls.Manager.WriteLog("strSpecialChar - " + strSpecialChar, 3);
				}

				if (strKey.EndsWith(strSpecialChar) || Restore.UIControls.Manager.HasUnicodeChar(strKey))
				{
					try
					{
						if (Restore.UIControls.Manager.DevLog.ToUpper() == "TRUE" || Restore.UIControls.Manager.DevLog.ToUpper() == "SREST")
							Restore.UIControls.Manager.WriteLog("Key with unicode chars, Decompress with old method", 3); 

						// On this path the Manager routine reports its output file name through
						// strDecOutput and error text through strError, both passed by ref.
						success = Restore.UIControls.Manager.DecompressFile(strSource, strPath, strKey, ref strOutput, ref strDecOutput, ref strError);

						// bCancelled is a form field checked only after the call returns, so
						// cancellation does not interrupt the Manager routine itself.
						if (bCancelled)
							return false;

						// sUnZipFile takes the output name reported by the Manager routine.
						sUnZipFile = strDecOutput;
						strDecOutput = strDest;

						if (!success)
						{
							if (Restore.UIControls.Manager.DevLog.ToUpper() == "TRUE" || Restore.UIControls.Manager.DevLog.ToUpper() == "SREST")
								Restore.UIControls.Manager.WriteLog("Error in decompressing file, File: " + strSource + " Error: " + strError, 3); 
							return false;
						}
					}
					catch(Exception ex)
					{
						if (Restore.UIControls.Manager.DevLog.ToUpper() == "TRUE" || Restore.UIControls.Manager.DevLog.ToUpper() == "SREST")
							Restore.UIControls.Manager.WriteLog("Error in decompressing file,  File: " + strSource + "Error: " + strError + ": " + ex.Message, 3);
						return false;
					}
				}
				else
				{
					
					// The handlers go on the event object that is passed to every CopyTo below, so
					// byte progress, item progress and per-item errors from this extraction reach
					// the form's handlers.
					zEvents.ByteProgression  +=new ByteProgressionEventHandler(zEvents_ByteProgression);
					zEvents.ItemProgression +=new ItemProgressionEventHandler(zEvents_ItemProgression);
					zEvents.ItemException +=new ItemExceptionEventHandler(zEvents_ItemException);
					// bBase is boxed once and passed as the user-data argument of each CopyTo, so
					// the event handlers receive it.
					object oBase = bBase;

					try
					{
						zipFile = new ZipArchive(new DiskFile(strSource));
						// The default decryption password applies to every encrypted entry read
						// from this archive.
						zipFile.DefaultDecryptionPassword = strKey;
						zipFolder = new DiskFolder(strPath);// specify the destination directory
						strComment = zipFile.Comment;
					
						// GetFiles(true) lists entries recursively, and each one is copied into
						// the folder with overwrite set to true. sUnZipFile ends up holding the
						// comment of the last entry copied, and cancellation is checked between
						// entries.
						foreach(ZippedFile zFile in zipFile.GetFiles(true))
						{
							zFile.CopyTo(zEvents, oBase, zipFolder, true); 
							sUnZipFile = zFile.Comment;
							if (bCancelled)
								return false;
						}
					}
					catch(Exception ex)
					{
						if (Restore.UIControls.Manager.DevLog.ToUpper() == "TRUE" || Restore.UIControls.Manager.DevLog.ToUpper() == "SREST")
							Restore.UIControls.Manager.WriteLog("Error in decompressing file,  File: " + strSource + "Error: " + ex.Message, 3);
						return false;
					}
				}

				// Both paths end here, and success depends only on strDest existing. For example,
				// an archive whose entry has a different name than strDest returns false even
				// though extraction ran.
				if (File.Exists(strDest))
				{
					if (File.Exists(strSource))
						File.Delete(strSource);
					if (Restore.UIControls.Manager.DevLog.ToUpper() == "TRUE" || Restore.UIControls.Manager.DevLog.ToUpper() == "SREST")
						Restore.UIControls.Manager.WriteLog("File Successfully Decrypted, " + strDest , 3);
					return true;
				}
				else
				{
					if (Restore.UIControls.Manager.DevLog.ToUpper() == "TRUE" || Restore.UIControls.Manager.DevLog.ToUpper() == "SREST")
						Restore.UIControls.Manager.WriteLog("Error in Decompressing file , " + strDest, 3);
					return false;
				}
			}
			catch(Exception e)
			{
				if (Restore.UIControls.Manager.DevLog.ToUpper() == "TRUE" || Restore.UIControls.Manager.DevLog.ToUpper() == "SREST")
					Restore.UIControls.Manager.WriteLog("Error in DecompressFile() - " + e.Message.ToString(), 3);
			}
			// This line is reached only when the outer catch has handled an exception.
			return false;
		}

		/// <summary>
		/// Moves strSource to strDest, deleting any existing strDest first. It returns strDest
		/// after a move, and null when the source is missing or any I/O exception is swallowed.
		/// </summary>
		private string File_Rename(string strSource, string strDest)
		{
			try
			{
				FileInfo   	fileDataLog = new FileInfo(strSource);
				if (fileDataLog.Exists)
				{
					if (System.IO.File.Exists(strDest))
						System.IO.File.Delete(strDest);
					fileDataLog.MoveTo(strDest);
					return strDest;
				}	
			}
			catch(Exception)
			{
			}
			return null;
		}

		#region Regular File
		/// <summary>
		/// Returns the text after "key=" on the first line of sFile that starts with it, or null
		/// when no line matches or reading fails. The match is on the key alone, case-sensitive and
		/// anywhere in the file. For example, key "FTPPort" with line "FTPPort=21" gives org 8 and
		/// returns "21".
		/// </summary>
		public string ReadString(string sSection, string sKey, string sFile)
		{
			int org=0;
			string strOutput = null;
			string str = null;
			try
			{
				StreamReader objFile = new StreamReader(sFile);

				while (!objFile.EndOfStream)
				{
					str = objFile.ReadLine();

					// Including '=' in the prefix keeps key "Auth" from matching a line such as
					// "Authentication=x"; a line written "Auth =x" does not match either.
					if (str.StartsWith((sKey+"=")))
					{ 
						org = sKey.Length + 1;
						strOutput = str.Substring(org,(str.Length - org));
						break;
					}
				}

				objFile.Close();

			} 
			catch (Exception)
			{
				strOutput = null;
			}
			return strOutput;
		}
		#endregion
		#region String In memory
		/// <summary>
		/// Does the same lookup over an in-memory string. StringReader.ReadLine splits on \r, \n or
		/// \r\n, which is why the \r-joined text that ReadKeyFile builds from Recover.ini parses
		/// here.
		/// </summary>
		public string ReadStringFromVar(string sSection, string sKey, string sStr)
		{
			int org=0;
			string strOutput = null;
			string str = null;
            
			StringReader objFile = new StringReader(sStr);
			try
			{
				// For an empty string the first ReadLine returns null, so StartsWith throws; the
				// catch turns that into a null result.
				str = objFile.ReadLine();
				do
				{
					if (str.StartsWith((sKey+"=")))
					{ 
						org = sKey.Length + 1;
						strOutput = str.Substring(org, (str.Length - org));
						break;
					}
					str = objFile.ReadLine();
				}
				while (str != null);
				
				objFile.Close();
			} 
			catch (Exception)
			{
				strOutput = null;
			}
			return strOutput;
		}
		#endregion

		/// <summary>
		/// Reads [Session] from the session INI through GetPrivateProfileString into a
		/// 255-character buffer. It returns the BaseMDB value only when PatchMDB is exactly "True"
		/// (case-sensitive), and null otherwise or on error.
		/// </summary>
		public string ReadBaseInfo(string strSessionFile)
		{
			string strFilePath = null;
			int intChars = 0;
			StringBuilder objIndicatePatch = new StringBuilder(255);

			rbManager.WriteLog("ReadBaseInfo Begin...");
			try
			{
				// determine whether patch
				intChars = GetPrivateProfileString("Session", "PatchMDB", "", objIndicatePatch, 255, strSessionFile);
				if (objIndicatePatch.ToString() == "True")
				{
					// The same buffer is reused; GetPrivateProfileString overwrites its contents,
					// so only the BaseMDB value remains.
					intChars = GetPrivateProfileString("Session", "BaseMDB", "", objIndicatePatch, 255, strSessionFile);
					strFilePath = objIndicatePatch.ToString();
				}
			}
			catch (Exception exc)
			{
				rbManager.WriteLog("Error in ReadBaseInfo(). Err-- " + exc.Message.ToString(),0);
			}

			return strFilePath;
		}

		#region ReadKeyFile
		/// <summary>
		/// Loads recovery.dat from strPath and fills the encryption-key, method and FTP controls.
		/// It returns true only when every required value was found. Each validation failure shows
		/// a message box and returns false; exceptions end in false, and for one specific message
		/// the helper executable is relaunched.
		/// </summary>
		private bool ReadKeyFile(string strPath)
		{
			bool bSuccess = false;
			string strFile = null;
			string strKeyFile = null;
			bool bRes = false;
			string strEncryptPW = null;
			string strMethod = null;
			string strAccountGrp = null;
			string strFTPUser = null;
			string strFTPPassw = null;
			int iMethod = 0;
			string strURL = null;
			string strFTPPort = null;
			rbManager.WriteLog("ReadKeyFile()...");

			try
			{
				if(Restore.UIControls.Manager.bsDRLog)
				{
					rbManager.WriteLog("strPath : "+strPath);
				}
				strFile = Path.Combine(strPath, "recovery.dat");  
				if(Restore.UIControls.Manager.bsDRLog)
				{
					rbManager.WriteLog("strFile : "+strFile);
				}
				if (File.Exists(strFile))
				{
					// Whether the helper executable sits next to the application decides if it is
					// launched and if the code waits for Recover.ini.
					bool bHelper = File.Exists(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "RBRecovery.exe"));
					if(bHelper && Restore.UIControls.Manager.sCommArg=="DR")
					{
						if(Restore.UIControls.Manager.bsDRLog)
						{
							rbManager.WriteLog("Process.Start().");
						}
						// In DR mode the path and mode are joined with "$$$" into one quoted
						// argument, for example "C:\k\recovery.dat$$$DR".
						Process.Start("RBRecovery.exe", "\"" + strFile+"$$$"+Restore.UIControls.Manager.sCommArg + "\"");
					}
					else if (bHelper)
					{
						if(Restore.UIControls.Manager.bsDRLog)
						{
							rbManager.WriteLog("Process.Start()...");
						}
						try
						{
							// Here the helper is started by bare name; on a Win32Exception it is
							// started again with the full path beside the application, keeping the
							// DR argument form.
							Process.Start("RBRecovery.exe", "\"" + strFile + "\"");
						}
						catch (Exception pex)
						{
							if (pex is System.ComponentModel.Win32Exception)
							{
								string appPathExe = Path.GetDirectoryName(Application.ExecutablePath);						
								appPathExe = rbManager.AppendBS(appPathExe) + @"RBRecovery.exe";
								if(Restore.UIControls.Manager.sCommArg=="DR")
								{
									if(Restore.UIControls.Manager.bsDRLog)
									{
										rbManager.WriteLog("Process.Start().");
									}
									Process.Start(appPathExe, "\"" + strFile+"$$$"+Restore.UIControls.Manager.sCommArg + "\"");
								}
								else
								{
									if(Restore.UIControls.Manager.bsDRLog)
									{
										rbManager.WriteLog("Process.Start()...");
									}
									Process.Start(appPathExe, "\"" + strFile + "\"");
								}
								if(Restore.UIControls.Manager.bsDRLog)
								{
									rbManager.WriteLog("Process.End().");
								}
							}
						}
					}					
					if(Restore.UIControls.Manager.bsDRLog)
					{
						rbManager.WriteLog("Process.End().");
					}
					this.btnNext.Enabled = false;
					// The 4-second wait runs on the calling thread and gives the helper time to
					// write Recover.ini before it is checked.
					if (bHelper) System.Threading.Thread.Sleep(4000);
					this.btnNext.Enabled = true;
		
					string appPath = Path.GetDirectoryName(Application.ExecutablePath);
					if(Restore.UIControls.Manager.bsDRLog)
					{
						rbManager.WriteLog("appPath : "+appPath);
					}
					if (File.Exists(rbManager.AppendBS(appPath) + "Recover.ini"))
					{	
						if(Restore.UIControls.Manager.bsDRLog)
						{
							rbManager.WriteLog("Recover.ini is exists.");
						}
					}
					else if (bHelper)
					{
						if(Restore.UIControls.Manager.bsDRLog)
						{
							rbManager.WriteLog("Recover.ini is not exists.");
						}
						this.btnNext.Enabled = false;
						System.Threading.Thread.Sleep(3000);
						this.btnNext.Enabled = true;
					}
					if (!bHelper || File.Exists(rbManager.AppendBS(appPath) + "Recover.ini"))
					{	
						appPath =  rbManager.AppendBS(appPath) + @"Recover.ini"; 
						if(Restore.UIControls.Manager.bsDRLog)
						{
							rbManager.WriteLog("ini Path : "+appPath);
						}
						if (File.Exists(appPath))
						{
							// The [Login] values are joined as key=value lines separated by \r,
							// the same shape that decryption yields. The INI is deleted after
							// reading, so a later call finds it only if the helper writes it
							// again.
							IniFile objIni = new IniFile(appPath);
							strKeyFile = "ServerURL=" + objIni.IniReadValue("Login", "ServerURL");
							strKeyFile = strKeyFile + "\rFTPPort=" + objIni.IniReadValue("Login", "FTPPort");
							strKeyFile = strKeyFile + "\rAuth=" + objIni.IniReadValue("Login", "Auth");
							strKeyFile = strKeyFile + "\rUsername=" + objIni.IniReadValue("Login", "Username");
							strKeyFile = strKeyFile + "\rPassword=" + objIni.IniReadValue("Login", "Password");
							strKeyFile = strKeyFile + "\rEncryptpw=" + objIni.IniReadValue("Login", "Encryptpw");
							strKeyFile = strKeyFile + "\rEncryptMethod=" + objIni.IniReadValue("Login", "EncryptMethod");
							
							bRes = true;
							if (File.Exists(appPath))
							{
								File.Delete(appPath);
							}

						}						
						rbManager.WriteLog("strFile exist");
						if (!bRes)
							bRes = DecryptFileinMemory(strFile, ref strKeyFile, "KEY_FILE_PASSWORD_PLACEHOLDER", 0, true);
						rbManager.WriteLog("DecryptFileinMemory : "+bRes.ToString());

						if (bRes)
						{
							if (strKeyFile != null && strKeyFile != "")
							{
								if(Restore.UIControls.Manager.bsDRLog)
								{
									rbManager.WriteLog("strDecOutput length : "+strKeyFile.Length);
								}
									// Encryptpw is required on both restore paths, and an empty
									// value rejects the key file.
									strEncryptPW = ReadStringFromVar("", "Encryptpw", strKeyFile);
								if (strEncryptPW == null || strEncryptPW == "")
								{
									MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Stop);
									return false;
								}
								// bLocalRestore picks which set of controls receives the key. Both
								// branches show the key, lock it to hex format and disable the
								// format toggles.
								if (bLocalRestore)
								{
									txtEncryptionKey.Enabled = false;
									txtEncryptionKey.Text = strEncryptPW;
									chkText.Enabled = false;
									chkText.Checked = false;
									txtEnKey.Visible = true;
									txtEncryptionKey.Visible = false;
									rbHex.Checked  = true;
									rbHex.Enabled = false;
									rbAscii.Enabled = false;
								}
								else
								{
									txtKey.Enabled = false;
									txtKey.Text = strEncryptPW;
									chkAscii.Enabled = false;
									chkAscii.Checked = false;
									txtKey.Visible = false;
									txtEKey.Visible = true;
									rbHexFormat.Checked  = true;
									rbHexFormat.Enabled = false;
									rbAsciiFormat.Enabled = false;
								}

								strMethod = ReadStringFromVar("", "EncryptMethod", strKeyFile);
								rbManager.WriteLog("strMethod : "+strMethod); 
								if(strMethod == null || strMethod == "")
								{
									MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Stop);
									return false;
								}
								// A non-numeric EncryptMethod throws here, and the outer catch
								// returns false without this method's validation message.
								iMethod = Convert.ToInt32(strMethod);
								// A positive value is used directly as the combo index and 0
								// selects index 1. A negative value leaves the combo unchanged and
								// enabled.
								if (iMethod > 0)
								{
									frmMyServer.cmbMethod.SelectedIndex = iMethod;
									frmMyServer.cmbMethod.Enabled = false;
								}
								else
								{
									if (iMethod == 0)
									{
										frmMyServer.cmbMethod.SelectedIndex = 1;
										frmMyServer.cmbMethod.Enabled = false;
									}
								}	
								rbManager.WriteLog("bLocalRestore : "+ bLocalRestore.ToString());
								// FTP credentials are read only for remote restore. Each has a
								// fallback key: Username or FTPLogin, Password or FTPPassword,
								// Auth or Authentication.
								if (!bLocalRestore)
								{

									strFTPUser = strAccountGrp = ReadStringFromVar("", "Username", strKeyFile);
									if (strFTPUser == null || strFTPUser == "")
									{
										strFTPUser = strAccountGrp = ReadStringFromVar("", "FTPLogin", strKeyFile);
										if (strFTPUser == null || strFTPUser == "")
										{
											MessageBox.Show("Key File does not have Login Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Stop);
											return false;
										}
										else
										{
											txtFTPUser.Text = strFTPUser;
											txtFTPUser.Enabled = false;
										}
									}
									else
									{
										txtFTPUser.Text = strFTPUser;
										txtFTPUser.Enabled = false;
									}

									strFTPPassw = strAccountGrp = ReadStringFromVar("", "Password", strKeyFile);
									if (strFTPPassw == null || strFTPPassw == "")
									{
										strFTPPassw = strAccountGrp = ReadStringFromVar("", "FTPPassword", strKeyFile);
										if (strFTPPassw == null || strFTPPassw == "")
										{
											MessageBox.Show("Key File does not have Password Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Stop);
											return false;
										}
										else
										{
											txtFTPPassword.Text = strFTPPassw;
											txtFTPPassword.Enabled = false;
										}
									}
									else
									{
										txtFTPPassword.Text = strFTPPassw;
										txtFTPPassword.Enabled = false;
									}

									// A value found under Auth is shown in txtFTPAccountGroup; one
									// found only under Authentication is stored in sAccount
									// without being shown.
									strAccountGrp = strAccountGrp = ReadStringFromVar("", "Auth", strKeyFile);
									if (strAccountGrp == null || strAccountGrp == "")
									{
										strAccountGrp = strAccountGrp = ReadStringFromVar("", "Authentication", strKeyFile);
										if (strAccountGrp == null || strAccountGrp == "")
										{
											MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Stop);
											return false;
										}
										else
											this.sAccount = strAccountGrp;
									}
									else
									{
										txtFTPAccountGroup.Text = strAccountGrp;
										this.sAccount = strAccountGrp;
									}

									// ServerURL sets sFTPurl, and also fills txtFTPURL when it is
									// found on the first read.
									strURL = strAccountGrp = ReadStringFromVar("", "ServerURL", strKeyFile);
									if (strURL == null || strURL == "")
									{
										strURL = strAccountGrp = ReadStringFromVar("", "ServerURL", strKeyFile);
										if (strURL == null || strURL == "")
										{
											MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Stop);
											return false;
										}
										else
											this.sFTPurl = strURL;
									}
									else
									{
										txtFTPURL.Text = strURL;
										this.sFTPurl = strURL;
									}
								}
								// FTPPort is required for both local and remote restore, and is
								// stored in sFTPport for later use.
								strFTPPort = strAccountGrp = ReadStringFromVar("", "FTPPort", strKeyFile);
								if (strFTPPort == null || strFTPPort == "")
								{
									strFTPPort = strAccountGrp = ReadStringFromVar("", "FTPPort", strKeyFile);
									if (strFTPPort == null || strFTPPort == "")
									{
										MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Stop);
										return false;
									}
									else
										this.sFTPport = strFTPPort;
								}
								else
								{
									txtFTPPort.Text = strFTPPort;
									this.sFTPport = strFTPPort;
								}
								// bSuccess becomes true only after every required value above has
								// been read.
								bSuccess = true;
							}
							else
							{
								MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Stop);
								bSuccess = false;
							}
						}
						else
						{
							MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Stop);
							bSuccess = false;
						}
					}
					else
					{
						MessageBox.Show("Error in reading Key File, Please reinstall the application and try again.", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Stop);
					}
				}
				else
				{
					MessageBox.Show("Key File(recovery.dat)  doesn't exist in this location, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Stop);
					bSuccess = false;
				}
			}
			catch (Exception e)
			{
				string strMsg = e.Message;
				if(Restore.UIControls.Manager.bsDRLog)
				{
					rbManager.WriteLog("Error in ReadKeyFile(). Err -- " + strMsg);
				}
				try
				{
					// The helper is relaunched by full path only when the exception message equals
					// this exact text. The method still returns false.
					if (strMsg == "The system cannot find the file specified")
					{
						string appPathExe = Path.GetDirectoryName(Application.ExecutablePath);						
						appPathExe = rbManager.AppendBS(appPathExe) + @"RBRecovery.exe";
						if(Restore.UIControls.Manager.sCommArg=="DR")
						{
							if(Restore.UIControls.Manager.bsDRLog)
							{
								rbManager.WriteLog("Process.Start().");
							}
							Process.Start(appPathExe, "\"" + strFile+"$$$"+Restore.UIControls.Manager.sCommArg + "\"");
						}
						else
						{
							if(Restore.UIControls.Manager.bsDRLog)
							{
								rbManager.WriteLog("Process.Start()...");
							}
							Process.Start(appPathExe, "\"" + strFile + "\"");
						}
						if(Restore.UIControls.Manager.bsDRLog)
						{
							rbManager.WriteLog("Process.End().");
						}
					}
				}
				catch (Exception ex2)
				{
					if(Restore.UIControls.Manager.bsDRLog)
					{
						// This message and log entry appear only when bsDRLog is set; otherwise a
						// failed relaunch is silent.
						MessageBox.Show("Error in reading Key File, Please reinstall the application and try again.", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Stop);
						rbManager.WriteLog("Error in ReadKeyFile()... Err -- " + ex2.Message.ToString());
					}
				}
			}
			return bSuccess;
		}
		#endregion 
	}
}
