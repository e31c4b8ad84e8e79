/*
 * Rebuilds a restore record with the catalog details needed to restore it, and handles two
 * housekeeping jobs for the form. PopulateRestore reads a cRestore copy and makes sure the shared
 * oleDB connection is open. Depending on PatchType and the dependent folders, it queries
 * FullCatalog and Patch to find the base file a patch depends on, and checks whether its base
 * patch file exists under getPatchRefPath(). For the SQL Server plug-in it also reads connection
 * details from SetNames. CreateLongPaths256 issues schema statements one at a time, each guarded
 * on its own, and Dispose deletes the file at _DBPath once the form is disposed.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Data;
using System.Resources;
using Restore.UIControls;
using System.Xml.Xsl;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Data.Odbc;

namespace RBRestoreControl
{
	public partial class rbRestoreControl : System.Windows.Forms.Form
	{
		/// <summary>
		/// Returns a new cRestore built from cRestCopy's values plus base-file data looked up in
		/// the catalog; cRestCopy is only read here. HasFullInformation on the result is 1 when
		/// every step succeeded and 2 when any exception was caught, in which case the returned
		/// object is otherwise empty.
		/// </summary>
		private cRestore PopulateRestore(cRestore cRestCopy)
		{
			Manager.WriteLog("CALLING PopulateRestore(cRestore)...");
			//-----------------------------------------------
			string FileName = null;
			string Ext, SubFolder, StoreName;
			long RcdID, SNID;
			DateTime DateStamp;
			string Attrib;
			int StoreMethod;
			int EncryptMethod;
			double OrigSize, PrepSize;
			long PatchType;
			string PlugIn;
			string schedPatchLoc = null;
			string BasePatchLoc = null;
			string strPatchFileName = null;

			bool bPatchExists = false;
			bool bPathIsID;

			// These hold the base file's catalog row for AddBaseInfo; when no base row is found
			// they keep these defaults and are passed on as such.
			string fileName = null;
			string extension = null;
			long setName_ID = 0;
			long full_ID = 0;
			DateTime date_stamp = default(System.DateTime);
			string attributes = null;
			int storeMethod = 0;
			string storeName = null;
			int encryptMethod = 0;
			string subFolder = null;
			double origSize = 0.0;
			double prepSize = 0.0;
			string short_pf_Name;
			string sFolderName = null;
			string strTmpQuery = null;

			string SQLInstance = "";
			string SQLUser = "";
			string SQLPass = "";

			string MachineName = "";

			string strFullCatalogDependentFolder = "";
			string strBasePatchFolder = null;

			bool bTryAgain = false;
			long longFullPathID = 0;
			long longPatchStatus = 0;

			bool bBasePatchExists = false;
			bool bFullFilePatchExists = false;

			string strBasePatchPath = null;
			string strFullFilePath;

			// Set only when a base row has a null Filename, so its name must be read from
			// LongPaths instead.
			long lngTmpLPathID = 0;

			Manager.WriteLog("Loading PopulateRestore() start...");
			//-----------------------------------------------
			cRestore cRestTemp;
			try
			{
				//use a command to execute a query
				OleDbCommand myOleDbCommand = new OleDbCommand();
				OleDbDataReader myOleDbReader, pOleDbReader;

				//connect to our database
				try
				{
					// The connection is rebuilt when missing or not open; if checking it throws,
					// InitiateConnection is called once more without further checks.
					if (oleDB == null) InitiateConnection();
					if (oleDB.State != ConnectionState.Open) InitiateConnection();
				}
				catch (Exception err)
				{
					InitiateConnection();
				}
				myOleDbCommand.Connection = oleDB;

				RcdID = cRestCopy.RcdID;
				bPathIsID = cRestCopy.bPathID;
				// With bPathID set the file is identified by its LongPathID rather than by
				// Filename, so every later FullCatalog query matches on the value read here for
				// record RcdID. A null scalar (no such row) converts to 0.
				if (bPathIsID)
				{
					OleDbCommand cmdPathID = new OleDbCommand("SELECT LongPathID FROM FullCatalog WHERE ID = ?", oleDB);
					cmdPathID.Parameters.AddWithValue("ID", RcdID);
					longFullPathID = Convert.ToInt64(cmdPathID.ExecuteScalar());
				}
				FileName = cRestCopy.FileName;
				//added to properly handle Patch files and Base Patches
				strFullFilePath = cRestCopy.File;
				Ext = cRestCopy.Ext;
				SNID = cRestCopy.SNID;
				DateStamp = cRestCopy.DateStamp;
				Attrib = cRestCopy.Attrib;
				strPatchFileName = "";
				StoreMethod = cRestCopy.StoreMethod;
				StoreName = cRestCopy.StoreName;
				EncryptMethod = cRestCopy.EncryptMethod;
				SubFolder = cRestCopy.SubFolder;
				OrigSize = cRestCopy.OrigSize;
				PrepSize = cRestCopy.PrepSize;
				PatchType = cRestCopy.PatchType;
				PlugIn = cRestCopy.PlugIn;
				strFullCatalogDependentFolder = cRestCopy.FullPFolder;
				strBasePatchFolder = cRestCopy.DependentFolder;
				bPatchExists = cRestCopy.bPatchExists;

				// PatchType 1: find the Patch row for this file and set that is still at
				// PatchStatus 0 and belongs to this catalog record, then check whether its base
				// patch file is on disk.
				if (PatchType == 1)
				{
					//Diff_Patch file types
					if (FileName.Length > 255)
						short_pf_Name = FileName.Substring(0, 250);
					else
						short_pf_Name = FileName;

					// Single quotes are doubled so a name containing an apostrophe stays inside
					// the SQL string literal.
					strTmpQuery = "SELECT * FROM Patch WHERE FileName = '" +
						short_pf_Name.Replace("'", "''") + "' AND SetNameID = " + SNID + " AND PatchStatus = 0";
					myOleDbCommand.CommandText = strTmpQuery;
					Manager.WriteLog("QUERY 1 - " + myOleDbCommand.CommandText);
					//execute the command
					if (myOleDbCommand.Connection.State != ConnectionState.Open) myOleDbCommand.Connection.Open();
					myOleDbReader = myOleDbCommand.ExecuteReader();
					if (myOleDbReader.HasRows)
					{
						while (myOleDbReader.Read())
						{
							// Only the row whose CatalogID equals RcdID counts. Each non-matching
							// row sets the flag to false, and the loop stops at the first match,
							// so the flag ends up describing only that row's file.
							if (RcdID == myOleDbReader.GetInt32(myOleDbReader.GetOrdinal("CatalogID")))
							{
								// The base patch path is the patch reference folder from
								// getPatchRefPath() passed through AppendBS, followed by the row's
								// BasePatchName.
								BasePatchLoc = RBrestoreUI.AppendBS(getPatchRefPath()) + myOleDbReader.GetString(myOleDbReader.GetOrdinal("BasePatchName"));
								if (System.IO.File.Exists(BasePatchLoc))
									bBasePatchExists = true;
								else
									bBasePatchExists = false;
								break;
							}
							else
								bBasePatchExists = false;
						}
					}
					else
					{
						bBasePatchExists = false;
					}
					myOleDbReader.Close();
				}
				// PatchType 2: find the full-catalog entry this patch was built from. That is the
				// newest (DateStamp DESC) FullCatalog row with Patch = 1 for the same file and
				// set, restricted either to a SubFolder LIKE the dependent folder or, when there
				// is none, to an ID lower than RcdID.
				if (PatchType == 2)
				{
					if (strFullCatalogDependentFolder != "")
					{
						if (bPathIsID)
						{
							strTmpQuery = "SELECT * FROM FullCatalog WHERE LongPathID = " + longFullPathID +
								" AND SetNameID = " + SNID + " AND SubFolder LIKE '" + strFullCatalogDependentFolder.Replace("'", "''") +
								"' AND Patch = 1 ORDER BY DateStamp DESC";
						}
						else
						{
							strTmpQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + FileName.Replace("'", "''") +
								"' AND SetNameID = " + SNID + " AND SubFolder LIKE '" + strFullCatalogDependentFolder.Replace("'", "''") +
								"' AND Patch = 1 ORDER BY DateStamp DESC";
						}
					}
					else
					{
						if (bPathIsID)
						{
							strTmpQuery = "SELECT * FROM FullCatalog WHERE LongPathID = " + longFullPathID +
							" AND SetNameID = " + SNID + " AND ID < " + RcdID +
							" AND Patch = 1 ORDER BY DateStamp DESC";
						}
						else
						{
							strTmpQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + FileName.Replace("'", "''") +
							"' AND SetNameID = " + SNID + " AND ID < " + RcdID +
							" AND Patch = 1 ORDER BY DateStamp DESC";
						}
					}

					myOleDbCommand.CommandText = strTmpQuery;
					Manager.WriteLog("QUERY 2 - " + myOleDbCommand.CommandText);
					//execute the command
					if (myOleDbCommand.Connection.State != ConnectionState.Open) myOleDbCommand.Connection.Open();
					myOleDbReader = myOleDbCommand.ExecuteReader();
					// When the first search finds nothing and a dependent folder is known, the
					// search is repeated with an exact SubFolder match on FirstSlash of that
					// folder.
					if (!myOleDbReader.HasRows)
					{
						if (strFullCatalogDependentFolder != "")
						{
							sFolderName = FirstSlash(strFullCatalogDependentFolder);
							if (bPathIsID)
							{
								strTmpQuery = "SELECT * FROM FullCatalog WHERE LongPathID = " + longFullPathID
									+ " AND SetNameID = " + SNID + " AND SubFolder = '" + sFolderName.Replace("'", "''") + "' AND Patch = 1" +
									" ORDER BY DateStamp DESC";
							}
							else
							{
								strTmpQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + FileName.Replace("'", "''") + "' AND SetNameID = " + SNID
									+ " AND SubFolder = '" + sFolderName.Replace("'", "''") + "' AND Patch = 1" +
									" ORDER BY DateStamp DESC";
							}
						}
						else
						{
							if (bPathIsID)
							{
								strTmpQuery = "SELECT * FROM FullCatalog WHERE LongPathID = " + longFullPathID +
								" AND SetNameID = " + SNID + " AND ID < " + RcdID +
								" AND Patch = 1 ORDER BY DateStamp DESC";
							}
							else
							{
								strTmpQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + FileName.Replace("'", "''") +
								"' AND SetNameID = " + SNID + " AND ID < " + RcdID +
								" AND Patch = 1 ORDER BY DateStamp DESC";
							}
						}
						// The open reader is closed before the command runs again, because the
						// connection cannot start a new command while a reader is still open on
						// it.
						myOleDbReader.Close();
						myOleDbCommand.CommandText = strTmpQuery;
						Manager.WriteLog("QUERY 3 - " + myOleDbCommand.CommandText);
						//execute the command
						if (myOleDbCommand.Connection.State != ConnectionState.Open) myOleDbCommand.Connection.Open();
						myOleDbReader = myOleDbCommand.ExecuteReader();
					}
					if (myOleDbReader.HasRows)
					{
						// Only the first row, which is the newest by the ORDER BY, is taken as the
						// base file.
						if (myOleDbReader.Read())
						{
							lngTmpLPathID = 0;
							full_ID = myOleDbReader.GetInt32(myOleDbReader.GetOrdinal("ID"));
							// A null Filename means the name lives in LongPaths; the LongpathID is
							// kept and resolved after this reader is closed.
							if (myOleDbReader.GetValue(myOleDbReader.GetOrdinal("Filename")) == System.DBNull.Value)
							{
								lngTmpLPathID = myOleDbReader.GetInt32(myOleDbReader.GetOrdinal("LongpathID"));
							}
							else
								fileName = myOleDbReader.GetString(myOleDbReader.GetOrdinal("Filename"));

							extension = myOleDbReader.GetString(myOleDbReader.GetOrdinal("Extension"));
							setName_ID = myOleDbReader.GetInt32(myOleDbReader.GetOrdinal("SetNameID"));
							date_stamp = myOleDbReader.GetDateTime(myOleDbReader.GetOrdinal("DateStamp"));
							// Attributes are stored encrypted and are decrypted with
							// RBrestoreUI.DecryptString before being kept.
							attributes = RBrestoreUI.DecryptString(myOleDbReader.GetString(myOleDbReader.GetOrdinal("Attributes")));

							strPatchFileName = "";

							// A null StoreMethod is treated as 0.
							if (myOleDbReader.GetValue(myOleDbReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
								storeMethod = 0;
							else
								storeMethod = myOleDbReader.GetInt32(myOleDbReader.GetOrdinal("StoreMethod")); ;

							// With store method 0 the store name is the row's Filename, a dot, and
							// Ext. Ext comes from the restore item, not from this row. For
							// example, Filename "report" with Ext "doc" gives "report.doc".
							if (storeMethod == 0)
								storeName = myOleDbReader.GetString(myOleDbReader.GetOrdinal("Filename")) + '.' + Ext;
							else
								storeName = myOleDbReader.GetString(myOleDbReader.GetOrdinal("StoreName"));

							if (myOleDbReader.GetValue(myOleDbReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
								encryptMethod = 0; //turn it off
							else
								encryptMethod = myOleDbReader.GetInt32(myOleDbReader.GetOrdinal("EncryptMethod"));

							if (myOleDbReader.GetValue(myOleDbReader.GetOrdinal("SubFolder")) == System.DBNull.Value)
								subFolder = "";
							else
								subFolder = myOleDbReader.GetString(myOleDbReader.GetOrdinal("SubFolder"));

							// The size columns are read by name. Null or DBNull gives 0; any other
							// value is converted to double, whatever its column type.
							if (myOleDbReader["OrigSize"] == null || myOleDbReader["OrigSize"] == System.DBNull.Value)
								origSize = 0;
							else
								origSize = Convert.ToDouble(myOleDbReader["OrigSize"]);

							if (myOleDbReader["PrepSize"] == null || myOleDbReader["PrepSize"] == System.DBNull.Value)
								prepSize = 0;
							else
								prepSize = Convert.ToDouble(myOleDbReader["PrepSize"]);

							// Closed here so the same command can run the LongPaths and Patch
							// queries below.
							myOleDbReader.Close();

							// Replaces the null Filename with the LongPath text of the matching
							// LongPaths row; if no row matches, fileName keeps its previous value.
							if (lngTmpLPathID > 0)
							{
								myOleDbCommand.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + lngTmpLPathID;
								Manager.WriteLog("QUERY 4 - " + myOleDbCommand.CommandText);
								//execute the command
								if (myOleDbCommand.Connection.State != ConnectionState.Open) myOleDbCommand.Connection.Open();
								pOleDbReader = myOleDbCommand.ExecuteReader();
								if (pOleDbReader.Read())
									fileName = pOleDbReader.GetString(pOleDbReader.GetOrdinal("LongPath"));
								pOleDbReader.Close();
							}

							// The base file's name is shortened with the same 255/250 rule before
							// the Patch lookup.
							if (fileName.Length > 255)
								short_pf_Name = fileName.Substring(0, 250);
							else
								short_pf_Name = fileName;

							strTmpQuery = "SELECT * FROM Patch WHERE FileName = '" +
								short_pf_Name.Replace("'", "''") + "' AND SetNameID = " + SNID + " AND PatchStatus = 0";
							myOleDbCommand.CommandText = strTmpQuery;
							Manager.WriteLog("QUERY 5 - " + myOleDbCommand.CommandText);
							//execute the command
							if (myOleDbCommand.Connection.State != ConnectionState.Open) myOleDbCommand.Connection.Open();
							pOleDbReader = myOleDbCommand.ExecuteReader();
							if (pOleDbReader.HasRows)
							{
								while (pOleDbReader.Read())
								{
									// Matches against full_ID, the base row's ID, rather than
									// RcdID, because this Patch row belongs to the base file.
									if (full_ID == pOleDbReader.GetInt32(pOleDbReader.GetOrdinal("CatalogID")))
									{
										BasePatchLoc = RBrestoreUI.AppendBS(getPatchRefPath()) + pOleDbReader.GetString(pOleDbReader.GetOrdinal("BasePatchName"));
										if (System.IO.File.Exists(BasePatchLoc))
											bBasePatchExists = true;
										else
											bBasePatchExists = false;
										break;
									}
									else
										bBasePatchExists = false;
								}
							}
							else
							{
								bBasePatchExists = false;
							}
							pOleDbReader.Close();
						}
						else
						{
							myOleDbReader.Close();
						}
					}
					else
					{
						// No base full row was found, so the check falls back to the Patch rows
						// for the item's own name. It takes the first PatchStatus 0 row without
						// checking CatalogID.
						myOleDbReader.Close();
						//Diff_Patch file types
						if (FileName.Length > 255)
							short_pf_Name = FileName.Substring(0, 250);
						else
							short_pf_Name = FileName;
						strTmpQuery = "SELECT * FROM Patch WHERE FileName = '" +
							short_pf_Name.Replace("'", "''") + "' AND SetNameID = " + SNID + " AND PatchStatus = 0";
						myOleDbCommand.CommandText = strTmpQuery;
						Manager.WriteLog("QUERY 6 - " + myOleDbCommand.CommandText);
						//execute the command
						if (myOleDbCommand.Connection.State != ConnectionState.Open) myOleDbCommand.Connection.Open();
						pOleDbReader = myOleDbCommand.ExecuteReader();
						if (pOleDbReader.HasRows)
						{
							if (pOleDbReader.Read())
							{
								BasePatchLoc = RBrestoreUI.AppendBS(getPatchRefPath()) + pOleDbReader.GetString(pOleDbReader.GetOrdinal("BasePatchName"));
								if (System.IO.File.Exists(BasePatchLoc))
									bBasePatchExists = true;
								else
									bBasePatchExists = false;
							}
							else
								bBasePatchExists = false;
						}
						else
						{
							bBasePatchExists = false;
						}
						pOleDbReader.Close();
					}
				}
				else
				{
					// Every PatchType except 2 comes here, so a PatchType 1 item passes through
					// both this block and the earlier one. It runs only when DependentFolder is
					// set and is not "Full". bTryAgain later causes base info and the dependent
					// folder to be attached to the result.
					if (strBasePatchFolder != "" && strBasePatchFolder != null && strBasePatchFolder != "Full")
					{
						//Check to be sure that it references a Base File and not a Full FIle
						bTryAgain = true;
						// Like the PatchType 2 search, but without the Patch = 1 filter, so any
						// matching catalog row qualifies.
						if (bPathIsID)
						{
							strTmpQuery = "SELECT * FROM FullCatalog WHERE LongPathID = " + longFullPathID +
							" AND SetNameID = " + SNID + " AND SubFolder LIKE '" + strBasePatchFolder.Replace("'", "''") +
							"' ORDER BY DateStamp DESC";
						}
						else
						{
							strTmpQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + FileName.Replace("'", "''") +
							"' AND SetNameID = " + SNID + " AND SubFolder LIKE '" + strBasePatchFolder.Replace("'", "''") +
							"' ORDER BY DateStamp DESC";
						}

						myOleDbCommand.CommandText = strTmpQuery;
						Manager.WriteLog("QUERY 7 - " + myOleDbCommand.CommandText);
						//execute the command
						if (myOleDbCommand.Connection.State != ConnectionState.Open) myOleDbCommand.Connection.Open();
						myOleDbReader = myOleDbCommand.ExecuteReader();
						// The fallback folder comes from FullPFolder through FirstSlash, not from
						// DependentFolder, and is matched exactly.
						if (!myOleDbReader.HasRows)
						{
							sFolderName = FirstSlash(strFullCatalogDependentFolder);

							if (bPathIsID)
							{
								strTmpQuery = "SELECT * FROM FullCatalog WHERE LongPathID = " + longFullPathID
								+ " AND SetNameID = " + SNID + " AND SubFolder = '" + sFolderName.Replace("'", "''") + "'" +
								" ORDER BY DateStamp DESC";
							}
							else
							{
								strTmpQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + FileName.Replace("'", "''")
								+ "' AND SetNameID = " + SNID + " AND SubFolder = '" + sFolderName.Replace("'", "''") + "'" +
								" ORDER BY DateStamp DESC";
							}

							myOleDbReader.Close();
							myOleDbCommand.CommandText = strTmpQuery;
							Manager.WriteLog("QUERY 8 - " + myOleDbCommand.CommandText);
							//execute the command
							if (myOleDbCommand.Connection.State != ConnectionState.Open) myOleDbCommand.Connection.Open();
							myOleDbReader = myOleDbCommand.ExecuteReader();
						}
						// When no row is read, the base fields keep their defaults and
						// longPatchStatus stays 0, so the Patch lookup below is skipped.
						if (myOleDbReader.Read())
						{
							lngTmpLPathID = 0;
							full_ID = myOleDbReader.GetInt32(myOleDbReader.GetOrdinal("ID"));
							if (myOleDbReader.GetValue(myOleDbReader.GetOrdinal("Filename")) == System.DBNull.Value)
							{
								// The LongpathID is recorded, but this path does not look it up in
								// LongPaths, so fileName stays null for such a row; the null check
								// at the end of this block allows for that.
								lngTmpLPathID = myOleDbReader.GetInt32(myOleDbReader.GetOrdinal("LongpathID"));
							}
							else
								fileName = myOleDbReader.GetString(myOleDbReader.GetOrdinal("Filename"));

							extension = myOleDbReader.GetString(myOleDbReader.GetOrdinal("Extension"));
							setName_ID = myOleDbReader.GetInt32(myOleDbReader.GetOrdinal("SetNameID"));
							date_stamp = myOleDbReader.GetDateTime(myOleDbReader.GetOrdinal("DateStamp"));
							attributes = RBrestoreUI.DecryptString(myOleDbReader.GetString(myOleDbReader.GetOrdinal("Attributes")));

							strPatchFileName = "";

							if (myOleDbReader.GetValue(myOleDbReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
								storeMethod = 0;
							else
								storeMethod = myOleDbReader.GetInt32(myOleDbReader.GetOrdinal("StoreMethod")); ;

							if (storeMethod == 0)
								storeName = myOleDbReader.GetString(myOleDbReader.GetOrdinal("Filename")) + '.' + Ext;
							else
								storeName = myOleDbReader.GetString(myOleDbReader.GetOrdinal("StoreName"));

							if (myOleDbReader.GetValue(myOleDbReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
								encryptMethod = 0; //turn it off
							else
								encryptMethod = myOleDbReader.GetInt32(myOleDbReader.GetOrdinal("EncryptMethod"));

							if (myOleDbReader.GetValue(myOleDbReader.GetOrdinal("SubFolder")) == System.DBNull.Value)
								subFolder = "";
							else
								subFolder = myOleDbReader.GetString(myOleDbReader.GetOrdinal("SubFolder"));

							if (myOleDbReader["OrigSize"] == null || myOleDbReader["OrigSize"] == System.DBNull.Value)
								origSize = 0;
							else
								origSize = Convert.ToDouble(myOleDbReader["OrigSize"]);

							if (myOleDbReader["PrepSize"] == null || myOleDbReader["PrepSize"] == System.DBNull.Value)
								prepSize = 0;
							else
								prepSize = Convert.ToDouble(myOleDbReader["PrepSize"]);

							// The row's Patch column decides whether its own Patch entry is looked
							// up next; null counts as 0.
							if (myOleDbReader.GetValue(myOleDbReader.GetOrdinal("Patch")) == System.DBNull.Value)
								longPatchStatus = 0; //turn it off
							else
								longPatchStatus = myOleDbReader.GetInt32(myOleDbReader.GetOrdinal("Patch"));

							if (fileName != null && fileName.Length > 255)
								short_pf_Name = fileName.Substring(0, 250);
							else
								short_pf_Name = fileName;
						}
						myOleDbReader.Close();

						// When the base row is itself patched, its Patch entry is found by the
						// item's own name and the base row's ID. The result goes to
						// strBasePatchPath and bFullFilePatchExists.
						if (longPatchStatus == 1)
						{
							//Diff_Patch file types
							if (cRestCopy.FileName.Length > 255)
								short_pf_Name = cRestCopy.FileName.Substring(0, 250);
							else
								short_pf_Name = cRestCopy.FileName;
							strTmpQuery = "SELECT * FROM Patch WHERE FileName = '" +
								short_pf_Name.Replace("'", "''") + "' AND SetNameID = " + SNID + " AND PatchStatus = 0";
							myOleDbCommand.CommandText = strTmpQuery;
							Manager.WriteLog("QUERY 9 - " + myOleDbCommand.CommandText);
							//execute the command
							if (myOleDbCommand.Connection.State != ConnectionState.Open) myOleDbCommand.Connection.Open();
							myOleDbReader = myOleDbCommand.ExecuteReader();
							if (myOleDbReader.HasRows)
							{
								while (myOleDbReader.Read())
								{
									if (full_ID == myOleDbReader.GetInt32(myOleDbReader.GetOrdinal("CatalogID")))
									{
										strBasePatchPath = RBrestoreUI.AppendBS(getPatchRefPath()) + myOleDbReader.GetString(myOleDbReader.GetOrdinal("BasePatchName"));
										if (System.IO.File.Exists(strBasePatchPath))
											bFullFilePatchExists = true;
										else
											bFullFilePatchExists = false;
										break;
									}
									else
										bFullFilePatchExists = false;
								}
							}
							else
							{
								bFullFilePatchExists = false;
							}
							myOleDbReader.Close();
						}
					}
				}
				// The plug-in string selects the extra work. For Active Directory the local
				// machine name is passed to RBrestoreUI.hasActDir.
				if (PlugIn == "Active Directory")
				{
					MachineName = System.Environment.MachineName;
					RBrestoreUI.hasActDir(MachineName);
				}
				else if (PlugIn == "SQL Server")
				{
					// For SQL Server the set's row supplies the instance name, and the user and
					// password are decrypted. Any DBNull column, or a missing row, leaves that
					// value as "".
					strTmpQuery = "SELECT * FROM SetNames WHERE ID = " + SNID;
					myOleDbCommand.CommandText = strTmpQuery;
					Manager.WriteLog("QUERY 10 - " + myOleDbCommand.CommandText);
					//execute the command
					if (myOleDbCommand.Connection.State != ConnectionState.Open) myOleDbCommand.Connection.Open();
					pOleDbReader = myOleDbCommand.ExecuteReader();
					//read in our data
					if (pOleDbReader.HasRows)
					{
						if (pOleDbReader.Read())
						{
							if (pOleDbReader.GetValue(pOleDbReader.GetOrdinal("SQLInstance")) == System.DBNull.Value)
								SQLInstance = "";
							else
								SQLInstance = pOleDbReader.GetString(pOleDbReader.GetOrdinal("SQLInstance"));

							if (pOleDbReader.GetValue(pOleDbReader.GetOrdinal("SQLUser")) == System.DBNull.Value)
								SQLUser = "";
							else
								SQLUser = RBrestoreUI.DecryptString(pOleDbReader.GetString(pOleDbReader.GetOrdinal("SQLUser")));

							if (pOleDbReader.GetValue(pOleDbReader.GetOrdinal("SQLPass")) == System.DBNull.Value)
								SQLPass = "";
							else
								SQLPass = RBrestoreUI.DecryptString(pOleDbReader.GetString(pOleDbReader.GetOrdinal("SQLPass")));
						}
					}
					pOleDbReader.Close();
				}

				// FileName is passed in two argument positions. schedPatchLoc is never assigned,
				// so it is always null here. BasePatchLoc is the last base patch path built above,
				// or null if no Patch row matched.
				cRestTemp = new cRestore(RcdID, FileName, Ext, SubFolder, SNID, DateStamp, Attrib, FileName, StoreMethod, StoreName, EncryptMethod, PlugIn, strFullFilePath, OrigSize, PrepSize, PatchType, schedPatchLoc, bPatchExists, BasePatchLoc);
				cRestTemp.SQLInstance = SQLInstance;
				cRestTemp.SQLUser = SQLUser;
				cRestTemp.SQLPass = SQLPass;
				// Base-file details are attached for PatchType 2 and whenever a dependent folder
				// was searched. Otherwise a PatchType 1 item records only whether its base patch
				// file exists.
				if ((PatchType == 2) || (bTryAgain == true))
				{
					cRestTemp.AddBaseInfo(full_ID, fileName, extension, subFolder, setName_ID, date_stamp, attributes, fileName, storeMethod, storeName, encryptMethod, origSize, prepSize, bBasePatchExists);
				}
				else
				{
					if (PatchType == 1)
					{
						cRestTemp.bBaseExists = bBasePatchExists;
					}
				}
				if (bTryAgain == true)
				{
					cRestTemp.HasDependentFile = true;
					cRestTemp.DependentFolder = strBasePatchFolder;
				}
				// 1 marks a completed lookup; the catch below sets 2, so callers can tell the two
				// outcomes apart.
				cRestTemp.HasFullInformation = 1;
			}
			catch (Exception e)
			{
				Manager.WriteLog("Error in PopulateRestore(cRest) - " + e.Message.ToString());
				// Anything gathered before the exception is dropped; the caller gets an empty
				// cRestore marked with 2 and the message is written to the log.
				cRestTemp = new cRestore();
				cRestTemp.HasFullInformation = 2;
			}
			return cRestTemp;
		}

		/// <summary>
		/// Adds the LongPaths256 table and several columns to Catalog and Schedule. Each statement
		/// has its own connection and an empty catch, so a statement that fails, for example
		/// because the table or column already exists, is skipped and the rest still run. That lets
		/// the method be called again without harm.
		/// </summary>
		private void CreateLongPaths256()
		{
			string strSqlStatement = "";
			Manager.WriteLog("calling CreateLongPaths256()...");
			try
			{
				// InitiateConnection is called when _ConnString is null or empty, before any
				// statement uses it.
				if (string.IsNullOrEmpty(_ConnString)) InitiateConnection();
				// Only the Access and SqlServer database types are handled; any other type does
				// nothing.
				if (Manager.DBType == Manager.AccessType.Access)
				{
					try
					{
						// Access DDL: an AUTOINCREMENT primary key and four MEMO columns, all NOT
						// NULL.
						strSqlStatement = "CREATE TABLE [LongPaths256](" +
										"[LPathID] AUTOINCREMENT NOT NULL PRIMARY KEY ," +
										"[SourceFolder] MEMO NOT NULL ," +
										"[SourceFile] MEMO NOT NULL ," +
										"[DestFolder] MEMO NOT NULL ," +
										"[DestFile] MEMO NOT NULL" +
										")";
						Manager.WriteLog("QUERY(1) - " + strSqlStatement);
						// The using block disposes this connection even when ExecuteNonQuery
						// throws, and the exception then falls into the empty catch.
						using (System.Data.OleDb.OleDbConnection ADsource = new System.Data.OleDb.OleDbConnection(_ConnString))
						{
							System.Data.OleDb.OleDbCommand SQLcmd = new System.Data.OleDb.OleDbCommand(strSqlStatement, ADsource);
							ADsource.Open();
							SQLcmd.ExecuteNonQuery();
							ADsource.Close();
							SQLcmd = null;
						}
					}
					catch (Exception exFirst)
					{
					}
					try
					{
						// Adds a LONG column to Catalog; like every statement here, its failure
						// does not stop the following ones.
						strSqlStatement = "ALTER TABLE [Catalog] ADD COLUMN [LPathID] LONG";
						Manager.WriteLog("QUERY(2) - " + strSqlStatement);
						using (System.Data.OleDb.OleDbConnection ADsource = new System.Data.OleDb.OleDbConnection(_ConnString))
						{
							System.Data.OleDb.OleDbCommand SQLcmd = new System.Data.OleDb.OleDbCommand(strSqlStatement, ADsource);
							ADsource.Open();
							SQLcmd.ExecuteNonQuery();
							ADsource.Close();
							SQLcmd = null;
						}
					}
					catch (Exception exSecond)
					{
					}
					try
					{
						strSqlStatement = "ALTER TABLE [Schedule] ADD COLUMN [BackupLocation] TEXT(255)";
						Manager.WriteLog("QUERY(3) - " + strSqlStatement);
						using (System.Data.OleDb.OleDbConnection ADsource = new System.Data.OleDb.OleDbConnection(_ConnString))
						{
							System.Data.OleDb.OleDbCommand SQLcmd = new System.Data.OleDb.OleDbCommand(strSqlStatement, ADsource);
							ADsource.Open();
							SQLcmd.ExecuteNonQuery();
							ADsource.Close();
							SQLcmd = null;
						}
					}
					catch (Exception exThird)
					{
					}
					try
					{
						strSqlStatement = "ALTER TABLE [Schedule] ADD COLUMN [Purge] TEXT(100)";
						Manager.WriteLog("QUERY(4) - " + strSqlStatement);
						using (System.Data.OleDb.OleDbConnection ADsource = new System.Data.OleDb.OleDbConnection(_ConnString))
						{
							System.Data.OleDb.OleDbCommand SQLcmd = new System.Data.OleDb.OleDbCommand(strSqlStatement, ADsource);
							ADsource.Open();
							SQLcmd.ExecuteNonQuery();
							ADsource.Close();
							SQLcmd = null;
						}
					}
					catch (Exception exFourth)
					{
					}
					try
					{
						strSqlStatement = "ALTER TABLE [Catalog] ADD COLUMN [PartialPurge] TEXT(1)";
						Manager.WriteLog("QUERY(5) - " + strSqlStatement);
						using (System.Data.OleDb.OleDbConnection ADsource = new System.Data.OleDb.OleDbConnection(_ConnString))
						{
							System.Data.OleDb.OleDbCommand SQLcmd = new System.Data.OleDb.OleDbCommand(strSqlStatement, ADsource);
							ADsource.Open();
							SQLcmd.ExecuteNonQuery();
							ADsource.Close();
							SQLcmd = null;
						}
					}
					catch (Exception exFifth)
					{
					}
					try
					{
						strSqlStatement = "ALTER TABLE [Catalog] ADD COLUMN [BackupLocation] TEXT(255)";
						Manager.WriteLog("QUERY(6) - " + strSqlStatement);
						using (System.Data.OleDb.OleDbConnection ADsource = new System.Data.OleDb.OleDbConnection(_ConnString))
						{
							System.Data.OleDb.OleDbCommand SQLcmd = new System.Data.OleDb.OleDbCommand(strSqlStatement, ADsource);
							ADsource.Open();
							SQLcmd.ExecuteNonQuery();
							ADsource.Close();
							SQLcmd = null;
						}
					}
					catch (Exception exSixth)
					{
					}
				}
				else if (Manager.DBType == Manager.AccessType.SqlServer)
				{
					try
					{
						strSqlStatement = "CREATE TABLE [LongPaths256](" +
										"[LPathID] AUTOINCREMENT NOT NULL PRIMARY KEY ," +
										"[SourceFolder] MEMO NOT NULL ," +
										"[SourceFile] MEMO NOT NULL ," +
										"[DestFolder] MEMO NOT NULL ," +
										"[DestFile] MEMO NOT NULL" +
										")";
						Manager.WriteLog("QUERY(1) - " + strSqlStatement);
						using (System.Data.SqlClient.SqlConnection ADsource = new System.Data.SqlClient.SqlConnection(_ConnString))
						{
							System.Data.SqlClient.SqlCommand SQLcmd = new System.Data.SqlClient.SqlCommand(strSqlStatement, ADsource);
							ADsource.Open();
							ADsource.Close();
							SQLcmd = null;
						}
					}
					catch (Exception exFirst)
					{
					}
					try
					{
						strSqlStatement = "ALTER TABLE [Catalog] ADD COLUMN [LPathID] LONG";
						Manager.WriteLog("QUERY(2) - " + strSqlStatement);
						using (System.Data.SqlClient.SqlConnection ADsource = new System.Data.SqlClient.SqlConnection(_ConnString))
						{
							System.Data.SqlClient.SqlCommand SQLcmd = new System.Data.SqlClient.SqlCommand(strSqlStatement, ADsource);
							ADsource.Open();
							ADsource.Close();
							SQLcmd = null;
						}
					}
					catch (Exception exSecond)
					{
					}
					try
					{
						strSqlStatement = "ALTER TABLE [Schedule] ADD COLUMN [BackupLocation] TEXT(255)";
						Manager.WriteLog("QUERY(3) - " + strSqlStatement);
						using (System.Data.SqlClient.SqlConnection ADsource = new System.Data.SqlClient.SqlConnection(_ConnString))
						{
							System.Data.SqlClient.SqlCommand SQLcmd = new System.Data.SqlClient.SqlCommand(strSqlStatement, ADsource);
							ADsource.Open();
							ADsource.Close();
							SQLcmd = null;
						}
					}
					catch (Exception exThird)
					{
					}
					try
					{
						strSqlStatement = "ALTER TABLE [Schedule] ADD COLUMN [Purge] TEXT(100)";
						Manager.WriteLog("QUERY(4) - " + strSqlStatement);
						using (System.Data.SqlClient.SqlConnection ADsource = new System.Data.SqlClient.SqlConnection(_ConnString))
						{
							System.Data.SqlClient.SqlCommand SQLcmd = new System.Data.SqlClient.SqlCommand(strSqlStatement, ADsource);
							ADsource.Open();
							ADsource.Close();
							SQLcmd = null;
						}
					}
					catch (Exception exFourth)
					{
					}
					try
					{
						strSqlStatement = "ALTER TABLE [Catalog] ADD COLUMN [PartialPurge] TEXT(1)";
						Manager.WriteLog("QUERY(5) - " + strSqlStatement);
						using (System.Data.SqlClient.SqlConnection ADsource = new System.Data.SqlClient.SqlConnection(_ConnString))
						{
							System.Data.SqlClient.SqlCommand SQLcmd = new System.Data.SqlClient.SqlCommand(strSqlStatement, ADsource);
							ADsource.Open();
							ADsource.Close();
							SQLcmd = null;
						}
					}
					catch (Exception exFifth)
					{
					}
					try
					{
						strSqlStatement = "ALTER TABLE [Catalog] ADD COLUMN [BackupLocation] TEXT(255)";
						Manager.WriteLog("QUERY(6) - " + strSqlStatement);
						using (System.Data.SqlClient.SqlConnection ADsource = new System.Data.SqlClient.SqlConnection(_ConnString))
						{
							System.Data.SqlClient.SqlCommand SQLcmd = new System.Data.SqlClient.SqlCommand(strSqlStatement, ADsource);
							ADsource.Open();
							ADsource.Close();
							SQLcmd = null;
						}
					}
					catch (Exception exSixth)
					{
					}
				}
			}
			catch (Exception err)
			{
			}
		}

		#region Dispose
		/// <summary>
		/// Disposes the designer components only on an explicit Dispose, then disposes the form,
		/// and finally deletes the file at _DBPath. The deletion also runs when disposing is false.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			try
			{
				if (disposing == true && components != null)
				{
					components.Dispose();
				}

				base.Dispose(disposing);
				// File.Delete does nothing when the file is absent. An exception from any step,
				// such as a locked file, is swallowed, so Dispose does not throw. If base.Dispose
				// throws, the file is not deleted.
				File.Delete(_DBPath);
			}
			catch (Exception ex)
			{
				//try to eat the exception
			}
		}
		#endregion
	}
}
