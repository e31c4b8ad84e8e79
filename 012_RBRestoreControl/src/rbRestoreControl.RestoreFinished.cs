/*
 * Runs after a restore finishes: it moves restored files from their temporary locations to their
 * final long paths, then relocates any restored VMware files. The restore-finished handler first
 * loads the long-path rows into Manager.objds256, then picks one of two mover methods depending on
 * whether Manager.sDPathNew names a new target root. After that it queries the catalog for VM file
 * names and rebuilds their folders under Manager.strVMBackupPath. Catalog queries use parameter
 * placeholders: positional "?" for OleDb when DBType is 0, named "@pN" for SQL Server when DBType
 * is 1. A schema helper creates the LongPaths256 table and adds several catalog and schedule
 * columns in an Access database.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using System.IO;
using System.Data.OleDb;
using System.Data.SqlClient;
using Microsoft.Experimental.IO;
using Microsoft.Win32;
using Restore.UIControls;
using RBSysLibNet82;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Cryptography;

namespace RBRestoreControl
{
	public partial class rbRestoreControl : System.Windows.Forms.Form
	{
		#region Methods
		/// <summary>
		/// Creates LongPaths256 (an autoincrement key plus four MEMO path columns) and adds
		/// LPathID, PartialPurge and BackupLocation to Catalog and BackupLocation and Purge to
		/// Schedule. Each statement has its own OleDbException catch, so an existing table or
		/// column only logs a message and the next statement still runs.
		/// </summary>
		private void CreateLongPaths256_Old()
		{
			string conStr = null;
			string DBpath = null;
			if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "SREST")
				Manager.WriteLog("Loading CreateLongPaths256() start...", 3);
			RegistryKey lmRegOp = Registry.LocalMachine;
			RegistryKey subKeyOpReg = lmRegOp.OpenSubKey("Software\\FennoVik, Inc.\\Remote Backup\\Settings");
			try {
				string strSPath = subKeyOpReg.GetValue("ClientDB").ToString();
				bDevLog = Convert.ToBoolean(subKeyOpReg.GetValue("DevLog"));
				DBpath = Path.Combine(strSPath, "backup.mdb");
				// DBpath is overwritten here and again at the default step, so the connection
				// always targets backup.mdb in the current user's temp folder, whatever the
				// registry holds.
				DBpath = Path.GetTempPath() + "backup.mdb";
			}
			catch (Exception ex)
			{
				// A missing registry key leaves subKeyOpReg null, so GetValue throws here and the
				// method goes on with DBpath still null.
				if (RBrestoreUI.bDevLog)
					Manager.WriteLog("Error in CreateLongPaths256() : " + ex.Message.ToString() + " - State1", 3);
			}
			// This line logs whether or not developer logging is on; it records the bDevLog value
			// just read from the registry.
			Manager.WriteLog("DEVELOPMENT LOG(control page) - " + bDevLog.ToString(), 3);
			if (conStr == null)
			{
				//set defaults if no reg entry is available
				if (DBpath == null)
					DBpath = "C:\\Program Files\\Remote Backup\\backup.mdb";
				// DBpath = Path.GetTempPath() + "backup.mdb" (e.g.
				// "C:\Users\x\AppData\Local\Temp\backup.mdb"); Jet 4.0 is the OleDb provider for
				// .mdb files.
				DBpath = Path.GetTempPath() + "backup.mdb";
				conStr = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + DBpath;
			}
			string strConnection = conStr;
			OleDbConnection myConnection = new OleDbConnection(strConnection);
			OleDbCommand myQuery = new OleDbCommand();
			OleDbDataAdapter objAdapter1 = new OleDbDataAdapter();
			try {
				myConnection.Open();
				myQuery.Connection = myConnection;
				// The first ExecuteNonQuery reuses this one command object, and each later step
				// resets CommandText, so the statements run strictly in this order.
				myQuery.CommandText = "CREATE TABLE [LongPaths256]([LPathID] AUTOINCREMENT NOT NULL PRIMARY KEY ,[SourceFolder] MEMO NOT NULL ,[SourceFile] MEMO NOT NULL ,[DestFolder] MEMO NOT NULL ,[DestFile] MEMO NOT NULL)";
				// Each step checks the connection state on its own, so a statement that fails
				// without closing the connection does not stop the steps after it.
				if ((myConnection.State == System.Data.ConnectionState.Open)) {
					try {
						if (RBrestoreUI.bDevLog)
							Manager.WriteLog("CreateLongPaths256() Query(1) - " + myQuery.CommandText, 3);
						myQuery.ExecuteNonQuery();
					}
					catch (System.Data.OleDb.OleDbException exOle) {
						if (RBrestoreUI.bDevLog) {
							Manager.WriteLog(exOle.Message.ToString() + "Error in CreateLongPaths256() - State2", 3);
						}
					}
				} else {
					if (RBrestoreUI.bDevLog) {
						Manager.WriteLog("Error in Column on CreateLongPaths256()! - State2", 3);
					}
				}
				if ((myConnection.State == System.Data.ConnectionState.Open)) {
					try {
						string strCol = string.Empty;
						myQuery.Connection = myConnection;
						strCol = "ALTER TABLE [Catalog] ADD COLUMN [LPathID] LONG";
						myQuery.CommandText = strCol;
						if (RBrestoreUI.bDevLog)
							Manager.WriteLog("CreateLongPaths256() Query(2) - " + myQuery.CommandText, 3);
						myQuery.ExecuteNonQuery();
					}
					catch (System.Data.OleDb.OleDbException exOle) {
						if (RBrestoreUI.bDevLog) {
							Manager.WriteLog(exOle.Message.ToString() + "Error in CreateLongPaths256() - State3", 3);
						}
					}
				} else {
					if (RBrestoreUI.bDevLog) {
						Manager.WriteLog("Error in Column on CreateLongPaths256() - State3", 3);
					}
				}
				if ((myConnection.State == System.Data.ConnectionState.Open)) {
					try {
						string strCol = string.Empty;
						myQuery.Connection = myConnection;
						// Unlike the other steps, this catch logs only a fixed text, not the
						// exception message.
						strCol = "ALTER TABLE [Schedule] ADD COLUMN [BackupLocation] TEXT(255)";
						myQuery.CommandText = strCol;
						if (RBrestoreUI.bDevLog)
							Manager.WriteLog("CreateLongPaths256() Query(3) - " + myQuery.CommandText, 3);
						myQuery.ExecuteNonQuery();
					}
					catch (System.Data.OleDb.OleDbException exOle) {
						if (RBrestoreUI.bDevLog) {
							Manager.WriteLog("Error in Column on CreateLongPaths256() - State4", 3);
						}
					}
				}
				if ((myConnection.State == System.Data.ConnectionState.Open)) {
					try {
						string strCol = string.Empty;
						myQuery.Connection = myConnection;
						strCol = "ALTER TABLE [Schedule] ADD COLUMN [Purge] TEXT(100)";
						myQuery.CommandText = strCol;
						if (RBrestoreUI.bDevLog)
							Manager.WriteLog("CreateLongPaths256() Query(4) - " + myQuery.CommandText, 3);
						myQuery.ExecuteNonQuery();
					}
					catch (System.Data.OleDb.OleDbException exOle) {
						if (RBrestoreUI.bDevLog) {
							Manager.WriteLog("Error in Column on CreateLongPaths256() - " + exOle.ToString(), 3);
						}
					}
				}
				if ((myConnection.State == System.Data.ConnectionState.Open)) {
					try {
						string strCol = string.Empty;
						myQuery.Connection = myConnection;
						strCol = "ALTER TABLE [Catalog] ADD COLUMN [PartialPurge] TEXT(1)";
						myQuery.CommandText = strCol;
						if (RBrestoreUI.bDevLog)
							Manager.WriteLog("CreateLongPaths256() Query(5) - " + myQuery.CommandText, 3);
						myQuery.ExecuteNonQuery();
					}
					catch (System.Data.OleDb.OleDbException exOle) {
						if (RBrestoreUI.bDevLog) {
							Manager.WriteLog("Error in Column on CreateLongPaths256() - " + exOle.ToString(), 3);
						}
					}
				}
				if ((myConnection.State == System.Data.ConnectionState.Open)) {
					try {
						string strCol = String.Empty;
						myQuery.Connection = myConnection;
						strCol = "ALTER TABLE [Catalog] ADD COLUMN [BackupLocation] TEXT(255)";
						myQuery.CommandText = strCol;
						if (RBrestoreUI.bDevLog)
							Manager.WriteLog("CreateLongPaths256() Query(6) - " + myQuery.CommandText, 3);
						myQuery.ExecuteNonQuery();
					}
					catch (System.Data.OleDb.OleDbException exOle) {
						if (RBrestoreUI.bDevLog) {
							Manager.WriteLog("Error in Column on CreateLongPaths256() - " + exOle.ToString(), 3);
						}
					}
				}
			}
			catch (Exception ex) {
				// This block is reached only by a non-OleDb exception inside the try, for example
				// one from Open or from ExecuteNonQuery. If the connection is still open, it runs
				// the five ALTER statements again, but not CREATE TABLE.
				if (RBrestoreUI.bDevLog)
					Manager.WriteLog("Error in Column on CreateLongPaths256() - " + ex.ToString(), 3);
				if ((myConnection.State == System.Data.ConnectionState.Open)) {
					try {
						string strCol = string.Empty;
						myQuery.Connection = myConnection;
						strCol = "ALTER TABLE [Catalog] ADD COLUMN [LPathID] LONG";
						myQuery.CommandText = strCol;
						if (RBrestoreUI.bDevLog)
							Manager.WriteLog("CreateLongPaths256() Query(7) - " + myQuery.CommandText, 3);
						myQuery.ExecuteNonQuery();
					}
					catch (System.Data.OleDb.OleDbException exOle) {
						if (RBrestoreUI.bDevLog) {
							Manager.WriteLog("Error in Column on CreateLongPaths256() - " + exOle.ToString(), 3);
						}
					}
				}
				if ((myConnection.State == System.Data.ConnectionState.Open)) {
					try {
						string strCol = string.Empty;
						myQuery.Connection = myConnection;
						strCol = "ALTER TABLE [Schedule] ADD COLUMN [BackupLocation] TEXT(255)";
						myQuery.CommandText = strCol;
						if (RBrestoreUI.bDevLog)
							Manager.WriteLog("CreateLongPaths256() Query(8) - " + myQuery.CommandText, 3);
						myQuery.ExecuteNonQuery();
					}
					catch (System.Data.OleDb.OleDbException exOle) {
						if (RBrestoreUI.bDevLog) {
							Manager.WriteLog("Error in Column on CreateLongPaths256() - " + exOle.ToString(), 3);
						}
					}
				}
				if ((myConnection.State == System.Data.ConnectionState.Open)) {
					try {
						string strCol = string.Empty;
						myQuery.Connection = myConnection;
						strCol = "ALTER TABLE [Schedule] ADD COLUMN [Purge] TEXT(100)";
						myQuery.CommandText = strCol;
						if (RBrestoreUI.bDevLog)
							Manager.WriteLog("CreateLongPaths256() Query(9) - " + myQuery.CommandText, 3);
						myQuery.ExecuteNonQuery();
					}
					catch (System.Data.OleDb.OleDbException exOle) {
						if (RBrestoreUI.bDevLog) {
							Manager.WriteLog("Error in Column on CreateLongPaths256() - " + exOle.ToString(), 3);
						}
					}
				}
				if ((myConnection.State == System.Data.ConnectionState.Open)) {
					try {
						string strCol = string.Empty;
						myQuery.Connection = myConnection;
						strCol = "ALTER TABLE [Catalog] ADD COLUMN [PartialPurge] TEXT(1)";
						myQuery.CommandText = strCol;
						if (RBrestoreUI.bDevLog)
							Manager.WriteLog("CreateLongPaths256() Query(10) - " + myQuery.CommandText, 3);
						myQuery.ExecuteNonQuery();
					}
					catch (System.Data.OleDb.OleDbException exOle) {
						if (RBrestoreUI.bDevLog) {
							Manager.WriteLog("Error in Column on CreateLongPaths256() - " + exOle.ToString(), 3);
						}
					}
				}
				if ((myConnection.State == System.Data.ConnectionState.Open)) {
					try {
						string strCol = String.Empty;
						myQuery.Connection = myConnection;
						strCol = "ALTER TABLE [Catalog] ADD COLUMN [BackupLocation] TEXT(255)";
						myQuery.CommandText = strCol;
						if (RBrestoreUI.bDevLog)
							Manager.WriteLog("CreateLongPaths256() Query(11) - " + myQuery.CommandText, 3);
						myQuery.ExecuteNonQuery();
					}
					catch (System.Data.OleDb.OleDbException exOle) {
						if (RBrestoreUI.bDevLog) {
							Manager.WriteLog("Error in Column on CreateLongPaths256() - " + exOle.ToString(), 3);
						}
					}
				}
			}
			finally {
				// Runs even when Open failed; the connection is closed and disposed before the
				// method returns.
				myConnection.Close();
				myConnection.Dispose();
				myConnection = null;
			}
		}

		/// <summary>
		/// Handles the restore control's per-file completion event. Only a positive FileID is
		/// passed on to ResetMarkedFile; zero or a negative ID is ignored. Any exception is
		/// swallowed and logged only when bDevLog is set.
		/// </summary>
		private void RBrestoreUI_FileRestoreFinished(object sender, Restore.UIControls.FileIDEventArgs e)
		{
			if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "SREST")
				Manager.WriteLog("Loading RBrestoreUI_FileRestoreFinished() start...", 3);
			long lngFileID = 0;
			try {
				lngFileID = e.FileID;
				if (lngFileID > 0)
					ResetMarkedFile(lngFileID);
			}
			catch (Exception ex) {
				if (RBrestoreUI.bDevLog)
					Manager.WriteLog("Error in RBrestoreUI_FileRestoreFinished() - " + ex.Message.ToString(), 3);
			}
		}

		/// <summary>
		/// Order matters here. GetLongPaths256 must run before dsLPaths256 is copied into
		/// Manager.objds256, because both mover methods read their rows from objds256. Any
		/// exception aborts the rest of the handler, including the VMware step, and is logged only
		/// when bDevLog is set.
		/// </summary>
		private void RBrestoreUI_RestoreFinished(System.Object sender, System.EventArgs e)
		{
			Manager.WriteLog("Loading RBrestoreUI_RestoreFinished() start...");
			try {
				// The shared OleDb connection is closed before the long-path rows and VM files are
				// read.
				if (oleDB != null) oleDB.Close();
				GetLongPaths256(Manager.strLPID, Manager.strLPBSID);
				Manager.objds256 = dsLPaths256;
				// An empty Manager.sDPathNew means files go back to their original folders;
				// otherwise they are placed under that new root.
				if (Manager.sDPathNew == "") {
					MoveFilesToOrgLocation();
				} else {
					MoveFilesToOrgLocation_ChnLoc();
				}
				Manager.WriteLog("VMware - " + Manager.bSIsVMBackup.ToString());
				// VM handling runs only for VMware backups with a non-empty VM backup path. Files
				// are first restored flat under that path and then moved into folders rebuilt from
				// each catalog file name.
				if (Manager.bSIsVMBackup) {
					//*** VMWare Part started
					//*** Purpose - The VMWare Files will be restored to a Temp folder underneath in Restore Path and moved to a respective location.
					if (Manager.strVMBackupPath != "") {
						DataTable dtVMFiles = new DataTable();
						dtVMFiles = GetVMFiles(Manager.strLPBSID);
						string strSPath = "";
						string strDPath = "";
						if (dtVMFiles != null && dtVMFiles.Rows.Count > 0) {
							for (int I = 0; I <= dtVMFiles.Rows.Count - 1; I++) {
								strSPath = "";
								strDPath = "";
								strSPath = dtVMFiles.Rows[I].ItemArray[0].ToString();
								// Strips the drive root and then the file-name part. Afterwards
								// strSPath is the original folder relative to its root, prefixed
								// with the VM backup path.
								strSPath = strSPath.Replace(Path.GetPathRoot(strSPath), "");
								strSPath = strSPath.Replace("\\" + RBrestoreUI.FileNameOnly(strSPath), "");
								strSPath = Manager.AppendBS(Manager.strVMBackupPath) + strSPath;
								// Keeps only the last two folder levels of strSPath. With
								// strVMBackupPath "D:\R" and strSPath "D:\R\a\b\Guest": the last
								// segment is "\Guest", the parent without it is "D:\R\a\b", whose
								// last segment is "\b", so strDPath becomes "D:\R\b\Guest".
								strDPath = (Manager.strVMBackupPath
                                    + strSPath.Substring(strSPath.Replace("\\" + strSPath.Substring(strSPath.LastIndexOf("\\"),
                                    strSPath.Length - strSPath.LastIndexOf("\\")).Replace("\\", ""), "").LastIndexOf("\\"),
                                    strSPath.Replace("\\" + strSPath.Substring(strSPath.LastIndexOf("\\"),
                                    strSPath.Length - strSPath.LastIndexOf("\\")).Replace("\\", ""), "").Length
                                    - strSPath.Replace("\\" + strSPath.Substring(strSPath.LastIndexOf("\\"),
                                    strSPath.Length - strSPath.LastIndexOf("\\")).Replace("\\", ""), "").LastIndexOf("\\"))
                                    + strSPath.Substring(strSPath.LastIndexOf("\\"), strSPath.Length - strSPath.LastIndexOf("\\")));
								// Rows whose rebuilt source folder does not exist are skipped
								// entirely, so no file is moved for them.
								if (Directory.Exists(strSPath)) {
									if (!Directory.Exists(strDPath)) {
										Manager.WriteLog("UI-RF-Create Dir - " + strDPath);
										Directory.CreateDirectory(strDPath);
									}
                                    Manager.WriteLog("UI-RF-FileMove - " + Manager.AppendBS(strSPath) + RBrestoreUI.FileNameOnly(dtVMFiles.Rows[I].ItemArray[0].ToString()));
                                    // A file that is still flat in the VM backup root is moved
                                    // into its rebuilt folder. This must happen before
                                    // DirectoryCopy, which then moves the whole folder's contents
                                    // to strDPath.
                                    if (File.Exists(Manager.AppendBS(Manager.strVMBackupPath) + RBrestoreUI.FileNameOnly(dtVMFiles.Rows[I].ItemArray[0].ToString()))) {
                                        File.Move(Manager.AppendBS(Manager.strVMBackupPath) + RBrestoreUI.FileNameOnly(dtVMFiles.Rows[I].ItemArray[0].ToString()), Manager.AppendBS(strSPath) + RBrestoreUI.FileNameOnly(dtVMFiles.Rows[I].ItemArray[0].ToString()));
                                    }
									if (Directory.Exists(strDPath)) {
										DirectoryCopy(strSPath, strDPath, true);
									}
								}
							}
							//Delete source folder(if its empty) under Manager.strVMBackupPath & "Temp"
							if (Directory.Exists(Manager.AppendBS(Manager.strVMBackupPath) + "Temp")) {
								// The search covers all subdirectories, so the Temp folder is
								// deleted only when no file remains anywhere beneath it; empty
								// subfolders alone do not prevent the delete.
								string[] AryfileLst = Directory.GetFiles(Manager.AppendBS(Manager.strVMBackupPath) + "Temp", "*", SearchOption.AllDirectories);
								if (AryfileLst.Length <= 0) {
									Directory.Delete(Manager.AppendBS(Manager.strVMBackupPath) + "Temp", true);
								}
							}
						}
					}
				}
				//*** VMWare Part ended
			}
			catch (Exception ex) {
				if (RBrestoreUI.bDevLog)
					Manager.WriteLog("Error in RBrestoreUI_RestoreFinished() - " + ex.Message.ToString(), 3);
			}
		}

		/// <summary>
		/// Turns a comma-separated ID list into trimmed values, removing surrounding spaces and
		/// then single quotes, and drops empty entries. Example: "'12', '15',," gives ["12","15"].
		/// A null input gives an empty array.
		/// </summary>
		private static string[] SplitIDs(string strID)
		{
			List<string> lstIDs = new List<string>();
			if (strID != null) {
				foreach (string sID in strID.Split(',')) {
					string sTrim = sID.Trim().Trim('\'');
					if (sTrim != "")
						lstIDs.Add(sTrim);
				}
			}
			return lstIDs.ToArray();
		}

		private static string IDParamList(string[] aryIDs, bool bNamed)
		{
			string[] aryMarks = new string[aryIDs.Length];
			for (int p = 0; p < aryIDs.Length; p++)
				aryMarks[p] = bNamed ? "@p" + p : "?";
			return string.Join(",", aryMarks);
		}

		/// <summary>
		/// A numeric ID is bound as a long ("42" becomes 42L) so it compares as a number; any other
		/// text is bound as a string.
		/// </summary>
		private static object IDParamValue(string sID)
		{
			long lngID;
			return long.TryParse(sID, out lngID) ? (object)lngID : sID;
		}

		/// <summary>
		/// Returns the Filename column for the catalog rows whose IDs are in strID, read through
		/// OleDb when DBType is 0 or SQL Server when DBType is 1. It never returns null. For any
		/// other DBType, or on an error, the table comes back empty, or partly filled if Fill
		/// failed midway.
		/// </summary>
		private DataTable GetVMFiles(string strID)
		{
			Manager.WriteLog("CALLING GetVMFiles()...");
			// The connection string is built lazily on first use.
			if (_ConnString == null) {
				InitiateConnection();
			}
			string strQry = "";
			DataTable dsVMs = new DataTable();
			try {
				string[] aryIDs = SplitIDs(strID);
				// The SQL text holds only placeholders; every ID value is bound as a parameter.
				strQry = "Select [Filename] from [Catalog] Where [ID] in (" + IDParamList(aryIDs, Manager.DBType == 1) + ")";
				Manager.WriteLog("QUERY - " + strQry);
				if (Manager.DBType == 0) {
					try {
						using (OleDbConnection myConnection = new OleDbConnection(_ConnString)) {
							OleDbCommand myQuery = new OleDbCommand(strQry, myConnection);
							for (int p = 0; p < aryIDs.Length; p++)
								myQuery.Parameters.AddWithValue("@p" + p, IDParamValue(aryIDs[p]));
							myConnection.Open();
							OleDbDataAdapter objAdapter1 = new OleDbDataAdapter();
							objAdapter1.SelectCommand = myQuery;
							objAdapter1.Fill(dsVMs);
							myConnection.Close();
							objAdapter1 = null;
							myQuery = null;
						}
					}
					catch (System.Exception ex) {
						Manager.WriteLog("Error in GetVMFiles() - " + ex.Message.ToString());
					}
				} else if (Manager.DBType == 1) {
					try {
						using (SqlConnection myConnection = new SqlConnection(_ConnString)) {
							SqlCommand myQuery = new SqlCommand(strQry, myConnection);
							for (int p = 0; p < aryIDs.Length; p++)
								myQuery.Parameters.AddWithValue("@p" + p, IDParamValue(aryIDs[p]));
							myConnection.Open();
							SqlDataAdapter objAdapter1 = new SqlDataAdapter();
							objAdapter1.SelectCommand = myQuery;
							objAdapter1.Fill(dsVMs);
							myConnection.Close();
							objAdapter1 = null;
							myQuery = null;
						}
					}
					catch (System.Exception ex) {
						Manager.WriteLog("Error in GetVMFiles() - " + ex.Message.ToString());
					}
				}
			}
			catch (Exception ex) {
				Manager.WriteLog("Error in GetVMFiles() - " + ex.Message.ToString());
			}
			return dsVMs;
		}

		/// <summary>
		/// Same query as GetVMFiles, but always against Access. It reads the database folder from
		/// the registry's ClientDB value and falls back to a fixed Program Files path when the key
		/// or value is missing, because that failure is caught silently.
		/// </summary>
		private DataTable GetVMFiles_OLD(string strID)
		{
			string conStr = null;
			string DBpath = null;
			RegistryKey lmRegOp = Registry.LocalMachine;
			RegistryKey subKeyOpReg = lmRegOp.OpenSubKey("Software\\FennoVik, Inc.\\Remote Backup\\Settings");
			try {
				string strSPath = subKeyOpReg.GetValue("ClientDB").ToString();
				DBpath = Path.Combine(strSPath, "backup.mdb");
			}
			catch (Exception ex) {
			}
			if (conStr == null) {
				if (DBpath == null)
					DBpath = "C:\\Program Files\\Remote Backup\\backup.mdb";
				conStr = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + DBpath;
			}
			string strConnection = conStr;
			OleDbConnection myConnection = new OleDbConnection(strConnection);
			OleDbCommand myQuery = new OleDbCommand();
			OleDbDataAdapter objAdapter1 = new OleDbDataAdapter();
			string strQry = "";
			try {
                // dsVMs is not declared in this method, so the class-level field is filled and
                // returned.
                dsVMs = new DataTable();
				myConnection.Open();
				string[] aryIDs = SplitIDs(strID);
				// "?" markers are always used here, since this path only ever uses OleDb.
				strQry = "Select [Filename] from [Catalog] Where [ID] in (" + IDParamList(aryIDs, false) + ")";
				myQuery = new OleDbCommand(strQry, myConnection);
				for (int p = 0; p < aryIDs.Length; p++)
					myQuery.Parameters.AddWithValue("@p" + p, IDParamValue(aryIDs[p]));
				objAdapter1.SelectCommand = myQuery;
				objAdapter1.Fill(dsVMs);
			}
			catch (Exception ex) {
				if (RBrestoreUI.bDevLog)
					Manager.WriteLog("Error in GetVMFiles() - " + ex.Message.ToString(), 3);
			}
			finally {
				// The connection is disposed in finally, so it is released even when Open or Fill
				// throws.
				myConnection.Dispose();
				myConnection = null;
			}
			return dsVMs;
		}

		/// <summary>
		/// Despite its name, it moves each file with FileInfo.MoveTo rather than copying, then
		/// recurses into subfolders when copySubDirs is true. Source folders are left behind,
		/// emptied of their files.
		/// </summary>
		private static void DirectoryCopy(string sourceDirName, string destDirName, bool copySubDirs)
		{
			try {
				Manager.WriteLog("CALLING DirectoryCopy()...");
				Manager.WriteLog("sourceDirName - " + sourceDirName);
				Manager.WriteLog("destDirName - " + destDirName);
				// Get the subdirectories for the specified directory.
				DirectoryInfo dir = new DirectoryInfo(sourceDirName);
				// GetDirectories runs before the Exists check, so a missing source throws here;
				// either way the outer catch logs it.
				DirectoryInfo[] dirs = dir.GetDirectories();
				if (!dir.Exists) {
					throw new DirectoryNotFoundException("Source directory does not exist or could not be found: " + sourceDirName);
				}
				// If the destination directory doesn't exist, create it.
				if (!Directory.Exists(destDirName)) {
					Directory.CreateDirectory(destDirName);
					Manager.WriteLog("DC-Create Dir - " + destDirName);
				}
				// Get the files in the directory and move them to the new location.
				FileInfo[] files = dir.GetFiles();
				foreach (FileInfo file in files) {
					string temppath = Path.Combine(destDirName, file.Name);
					// MoveTo throws when a file of that name already exists in the destination.
					// That aborts the remaining files and subfolders at this level.
					file.MoveTo(temppath);
				}
				// If copying subdirectories, copy them and their contents to new location.
				if (copySubDirs) {
					// Each recursive call has its own catch, so one failing subfolder does not
					// stop its sibling subfolders.
					foreach (DirectoryInfo subdir in dirs) {
						string temppath = Path.Combine(destDirName, subdir.Name);
						DirectoryCopy(subdir.FullName, temppath, copySubDirs);
					}
				}
			}
			catch (Exception ex) {
				// Errors are always logged here, not only when bDevLog is set, and are never
				// rethrown to the caller.
				Manager.WriteLog("Error in DirectoryCopy() - " + ex.Message.ToString(), 3);
			}
		}

		/// <summary>
		/// Moves files from the temp restore folder (Manager.sDPathTemps) to the new root
		/// Manager.sDPathNew, rebuilding each original folder path beneath it. LongPathFile and
		/// LongPathDirectory handle paths longer than the classic Windows limit.
		/// </summary>
		private void MoveFilesToOrgLocation_ChnLoc()
		{
			try {
				Manager.WriteLog("Loading MoveFilesToOrgLocation_ChnLoc() start...");
				string sourcePath = "";
				string destinationPath = "";
				sourcePath = Manager.sDPathTemps;
				destinationPath = Manager.sDPathNew;
				// The temp-path table is refreshed here, although only MoveFilesToOrgLocation
				// reads it.
				Manager.objdsTempPath = GetTempPath();
				// Returns at once when there are no long-path rows.
				if (Manager.objds256 == null || !(Manager.objds256.Rows.Count > 0))
					return;

				for (int I = 0; I <= Manager.objds256.Rows.Count - 1; I++) {
					string filePath = Manager.objds256.Rows[I].ItemArray[1].ToString();
					// Column 1 is the original folder. For "C:\Data\Deep" and new root "E:\New",
					// LPPath is "E:\New" joined by AppendBS with "Data\Deep".
					string LPPath = (Manager.AppendBS(destinationPath) + GetFolderNamewithoutRootName(filePath));
					// Column 4 is the name the file has in the temp folder; column 2 is the final
					// file name used for the destination.
					string str2 = (Manager.AppendBS(sourcePath) + Manager.objds256.Rows[I].ItemArray[4].ToString());

					//Path To Check
					string destinationFilePath = (Manager.AppendBS(LPPath)
                        + Manager.objds256.Rows[I].ItemArray[2].ToString());
					Manager.WriteLog("str2 - " + str2);
					Manager.WriteLog("destinationPath - " + destinationFilePath);
					// A row is processed only if its temp file exists. Copy with overwrite happens
					// first and the delete only afterwards, so the temp file is removed only after
					// a copy that did not throw.
					if (LongPathFile.Exists(str2) && destinationFilePath != "") {
						//Path To Check
						if (LongPathDirectory.Exists(LPPath)) {
							LongPathFile.Copy(str2, destinationFilePath, true);
							LongPathFile.Delete(str2);
						} else {
							// If CreateNewDir reports failure, the temp file is left where it is
							// and the loop moves on.
							if ((CreateNewDir(LPPath))) {
								LongPathFile.Copy(str2, destinationFilePath, true);
								LongPathFile.Delete(str2);
							}
						}
					}
				}
			}
			catch (Exception ex) {
				if (RBrestoreUI.bDevLog)
					Manager.WriteLog("Error in MoveFilesToOrgLocation_ChnLoc() - " + ex.Message.ToString(), 3);
			}
		}

		/// <summary>
		/// Splits the path on the directory separator, drops the first segment (the drive or root)
		/// and any empty segments, and joins the rest with AppendBS. Example: "C:\Data\Deep\" gives
		/// "Data\Deep". Input with no separator gives "".
		/// </summary>
		private string GetFolderNamewithoutRootName(string sPat)
		{
			try {
				string retPath = "";
				string[] strFReplce = sPat.Split(System.IO.Path.DirectorySeparatorChar);
				// Split never returns null or an empty array, so in practice this check returns ""
				// only when there is a single segment.
				if (strFReplce == null || strFReplce.Length <= 0 || strFReplce.Length == 1)
					return retPath;
				for (int I = 0; I <= strFReplce.Length - 1; I++) {
					if (strFReplce[I] != "" && I > 0)
						retPath = retPath != "" ? (Manager.AppendBS(retPath) + strFReplce[I].ToString()) : strFReplce[I].ToString();
				}
				return retPath;
			}
			catch (Exception ex) {
				// Any exception, including one from a null sPat, gives an empty string instead of
				// propagating.
				return "";
			}
		}

		/// <summary>
		/// Puts each file from the temp restore folder back at its original long path: row columns
		/// 3 and 4 give the temp file, columns 1 and 2 give the target. When the target folder
		/// cannot be created, the file is parked under the temp path in "LongFileName_Restore"
		/// instead.
		/// </summary>
		private void MoveFilesToOrgLocation()
		{
			try {
				if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "SREST")
					Manager.WriteLog("Loading MoveFilesToOrgLocation() start...", 3);
				string tempPath = "";
				string tempFile = "";
				tempPath = Manager.sDPathNew;
				Manager.objdsTempPath = GetTempPath();
				if (!(Manager.objds256 == null) && Manager.objds256.Rows.Count > 0) {
					string destinationPath = "";
					string filePath = "";
					string str2 = "";
					for (int I = 0; I <= Manager.objds256.Rows.Count - 1; I++) {
						// The folder and file name are concatenated with no separator added, so
						// column 1 must already end with a backslash for this to form a valid file
						// path.
						filePath = Manager.objds256.Rows[I].ItemArray[1].ToString()
                            + Manager.objds256.Rows[I].ItemArray[2].ToString();
						destinationPath = (Manager.objds256.Rows[I].ItemArray[1].ToString());
						// The temp file path, column 3 joined by AppendBS with column 4, is the
						// file checked, copied and then deleted below.
						str2 = (Manager.AppendBS(Manager.objds256.Rows[I].ItemArray[3].ToString())
                            + Manager.objds256.Rows[I].ItemArray[4].ToString());
						if (LongPathFile.Exists(str2)) {
							if (filePath != "") {
								// When the target folder already exists, the file is copied with
								// overwrite.
								if (LongPathDirectory.Exists(destinationPath)) {
									LongPathFile.Copy(str2, filePath, true);
								} else {
									if ((CreateNewDir(destinationPath))) {
										LongPathFile.Copy(str2, filePath, true);
										LongPathFile.Delete(str2);
									} else {
										// This fallback needs at least one temp-path row; only the
										// first row's path is used. Without one, the file stays in
										// its temp location.
										if (!(Manager.objdsTempPath == null) && Manager.objdsTempPath.Rows.Count > 0) {
											string strTPath = Manager.objdsTempPath.Rows[0].ItemArray[0].ToString();
                                            tempFile = strTPath;
											// The parking folder is created on demand the first
											// time a file needs it.
											strTPath = Manager.AppendBS(strTPath) + "LongFileName_Restore";
											if (!Directory.Exists(strTPath)) {
												Manager.WriteLog("MFTOL-Create Dir - " + strTPath);
												Directory.CreateDirectory(strTPath);
											}
											string strNName = "";
                                            strFleName = Manager.objds256.Rows[I].ItemArray[2].ToString();
                                            // strFleName and intFleCNT are shared fields read
                                            // around FileNameCreation, so the name is set before
                                            // the call and the counter is reset to 0 after each
                                            // call.
                                            strNName = FileNameCreation(strTPath, Manager.objds256.Rows[I].ItemArray[2].ToString());
                                            intFleCNT = 0;
											LongPathFile.Copy((Manager.AppendBS(Manager.objds256.Rows[I].ItemArray[3].ToString())
                                                + Manager.objds256.Rows[I].ItemArray[4].ToString()), (Manager.AppendBS(strTPath) + strNName), true);
											LongPathFile.Delete(Manager.AppendBS(Manager.objds256.Rows[I].ItemArray[3].ToString())
                                                + Manager.objds256.Rows[I].ItemArray[4].ToString());
										}
									}
								}
							}
						}
					}
					// tempFile is set only when the fallback ran, so this cleanup runs only then.
					// It deletes only files directly inside that folder; the LongFileName_Restore
					// subfolder and its contents are kept.
					if (Directory.Exists(tempFile)) {
						Array.ForEach(Directory.GetFiles(tempFile), System.IO.File.Delete);
					}
				}
			}
			catch (Exception ex) {
				if (RBrestoreUI.bDevLog)
					Manager.WriteLog("Error in MoveFilesToOrgLocation() - " + ex.Message.ToString(), 3);
			}
		}
		#endregion
	}
}
