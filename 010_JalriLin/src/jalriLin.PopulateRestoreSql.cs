/*
 * Turns the current row of a catalog reader into a cRestore object, first reading every column and
 * putting defaults in place of database nulls, then closing that reader. A Patch value of 1 looks
 * up the record's own base file in the Patch table. A Patch value of 2 finds the newest earlier
 * Patch = 1 catalog entry in the same set, reads that entry's details and checks whether its base
 * patch file exists on disk. The plugin name can stop the restore by returning null. Any exception
 * instead shows a message and returns an empty cRestore.
 */
using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Text;
using Restore.UIControls;

using Dart.PowerTCP.Ftp;
using System.Security.Cryptography;

namespace JalriLin
{
	public partial class jalriLin : System.Windows.Forms.Form
	{
	    /// <summary>
	    /// The caller must have already moved sqlReader onto a row, and this method closes it, so
	    /// the caller cannot read further rows from it. The method returns null when the plugin
	    /// check refuses the restore and a parameterless cRestore when an exception occurs.
	    /// </summary>
	    private cRestore PopulateRestore(SqlDataReader sqlReader)
        {
            Manager.WriteLog("CALLING PopulateRestore(sqldb)...");

            string crOrigName = null;
            string crExtension;
            long rRecordID;
            long crSetNameID;
			DateTime crDateStamp;
			string crAttributes;
			int crStoreMethod;
			string crStoreName;
			int crEncryptMethod;
			string crSubFolder;
			double crOrigSize;
			double crPrepSize;
			long crPatch;
			string crPlugin;
            // Set only when the base catalog row has a null Filename, in which case the base name
            // is looked up in LongPaths by this ID.
            long lPathID = 0;

            string strBExtension = null;
            string strBAttributes = null;
            long nBaseCatalogID = 0;
            long nBaseSetID = 0;
            DateTime dtBase;
			// Stays MinValue when no base row is found, and is passed to AddBaseInfo as it stands
			// in that case.
			dtBase = DateTime.MinValue;
			string strBSubFolder = null;
			int nBStoreMethod = 0;
            string strBStoreName = null;
            int nBEncryptMethod = 0;
            // Filled from the record's FullPFolder column; an empty value makes the Patch = 2
            // search use an ID range instead of a folder match.
            string strbFullPFolder = null;
			double dbOrigSize = 0;
			double dbPrepSize = 0;
		    string strPresetVal = null;
		    string strbFullPath = null;
			
			string strLongPath = null;

            string strCmd;
            // Set by both patch branches and copied onto the result; it stays false whenever no
            // matching Patch row or base file is found.
            bool bBaseExists = false;
            
            bool bBaseFirst;
            long lLongPathID = 0;

            bool bLongPath = false;

            string strLongPath2;
            string crOrigNamePatch;
            // A single command is reused for every follow-up query, so Parameters.Clear() runs
            // before each one; otherwise AddWithValue would add a second parameter with the same
            // name.
            SqlCommand sqlCmd = new SqlCommand();
            sqlCmd.Connection = getSQLConnection();
            
            SqlDataReader readBase;
            SqlDataReader readSets;

			try
			{
                rRecordID = sqlReader.GetInt32(sqlReader.GetOrdinal("ID"));
                
                // A non-null LongPathID makes the Patch = 2 searches match on LongPathID instead
                // of on Filename.
                if (sqlReader.GetValue(sqlReader.GetOrdinal("LongPathID")) == System.DBNull.Value)
                {
                    bLongPath = false;
                }
                else
                {
                    bLongPath = true;
                    lLongPathID = sqlReader.GetInt32(sqlReader.GetOrdinal("LongPathID"));
                }

                crOrigName = sqlReader.GetString(sqlReader.GetOrdinal("OrigName"));
                // The File column is passed unchanged to the cRestore constructor.
                strLongPath2 = sqlReader.GetString(sqlReader.GetOrdinal("File"));
                crExtension = sqlReader.GetString(sqlReader.GetOrdinal("Extension"));
                crSetNameID = sqlReader.GetInt32(sqlReader.GetOrdinal("SetNameID"));
	            crDateStamp = sqlReader.GetDateTime(sqlReader.GetOrdinal("DateStamp"));
	            // Attributes are kept encrypted in the catalog and are decrypted here before they
	            // are stored on the restore object.
	            crAttributes = RBrestoreUI.DecryptString(sqlReader.GetString(sqlReader.GetOrdinal("Attributes")));
                
                if (sqlReader.GetValue(sqlReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
	            {
                    crStoreMethod = 0;
                }
                else
                {
		            crStoreMethod = sqlReader.GetInt32(sqlReader.GetOrdinal("StoreMethod"));
                }
                
                // A StoreMethod of 0, including a null one already turned into 0, builds the
                // stored name from Filename and the extension; for example "report" and "doc" give
                // "report.doc". Any other value reads the StoreName column instead.
                if (crStoreMethod == 0)
                {
		            crStoreName = sqlReader.GetString(sqlReader.GetOrdinal("Filename")) + "." + crExtension;
                }
                else 
                {
		            crStoreName = sqlReader.GetString(sqlReader.GetOrdinal("StoreName"));
                }

                if (sqlReader.GetValue(sqlReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                {
                    crEncryptMethod = 0;
                }
                else
                {
		            crEncryptMethod = sqlReader.GetInt32(sqlReader.GetOrdinal("EncryptMethod"));
                }

                if (sqlReader.GetValue(sqlReader.GetOrdinal("SubFolder")) == System.DBNull.Value)
                {
                    crSubFolder = "";
                }
                else
                {
		            crSubFolder = sqlReader.GetString(sqlReader.GetOrdinal("SubFolder"));
                }

                if (sqlReader["OrigSize"] == null || sqlReader["OrigSize"] == System.DBNull.Value)
                {
		            crOrigSize = 0;
                }
                else 
                {
		            crOrigSize = Convert.ToDouble(sqlReader["OrigSize"]);
                }
        
                if (sqlReader["PrepSize"] == null || sqlReader["PrepSize"] == System.DBNull.Value)
	            {
		            crPrepSize = 0;
                }
                else
                {
		            crPrepSize = Convert.ToDouble(sqlReader["PrepSize"]);
                }
            	
                if (sqlReader.GetValue(sqlReader.GetOrdinal("Patch")) == System.DBNull.Value)
                {
		            crPatch = 0;
                }
                else
                {
		            crPatch = sqlReader.GetInt32(sqlReader.GetOrdinal("Patch"));
                }

                if (sqlReader.GetValue(sqlReader.GetOrdinal("Plugin")) == System.DBNull.Value)
                {
		            crPlugin = "";
                }
                else
                {
		            crPlugin = sqlReader.GetString(sqlReader.GetOrdinal("Plugin"));
                }

                if (sqlReader.GetValue(sqlReader.GetOrdinal("FullPFolder")) == System.DBNull.Value)
                {
                    strbFullPFolder = "";
                }
                else
                {
                    strbFullPFolder = sqlReader.GetString(sqlReader.GetOrdinal("FullPFolder"));
                }
                
                // The reader is closed before any follow-up query runs on sqlCmd, so the original
                // row can no longer be read after this point.
                sqlReader.Close();

				// IS THIS A PATCH?
				if (crPatch == 1)
				{

				    //DATABASE PATCH
				    if (crOrigName.Length > 255)
				    {
				        // Names longer than 255 characters are cut to their first 250 before being
				        // matched against Patch.FileName; a 300-character name is compared by its
				        // first 250. A name of exactly 255 characters is used whole.
				        crOrigNamePatch = crOrigName.Substring(0, 250);
				    }
				    else
				    {
				        crOrigNamePatch = crOrigName;
				    }
				    strCmd = "SELECT * FROM [Patch] WHERE [FileName] = @FileName AND SetNameID = " + crSetNameID + " AND PatchStatus = 0";
				    Manager.WriteLog("Query(1) - " + strCmd);
					sqlCmd.Parameters.Clear();
					sqlCmd.Parameters.AddWithValue("@FileName", crOrigNamePatch);
					sqlCmd.CommandText = strCmd;
					readBase = sqlCmd.ExecuteReader();

				    // The loop scans the matching Patch rows for one whose CatalogID equals this
				    // record's ID. A non-matching row resets the flag, so the flag stays false if
				    // no row matches.
				    if (readBase.HasRows)
				    {
				        while (readBase.Read())
				        {
				            if (rRecordID == readBase.GetInt32(readBase.GetOrdinal("CatalogID")))
				            {
				                // The base file path is the patch reference folder plus
				                // BasePatchName; bBaseExists records whether that file is actually
				                // present.
				                strbFullPath = RBrestoreUI.AppendBS(getPatchRefPath()) + readBase.GetString(readBase.GetOrdinal("BasePatchName"));
				                if (File.Exists(strbFullPath))
				                {
				                    bBaseExists = true;
				                }
				                else
				                {
				                    bBaseExists = false;
				                }
                       
				                break;
				            }
				            else
                            {
				                bBaseExists = false;
				            }
				        }
				    }
				    else
				    {
				        bBaseExists = false;
				    }
                    readBase.Close();
                    
				}

				// Both values are fixed here and passed to the constructor as they are.
				bBaseFirst = false;
				strPresetVal = "";
				
				// PATCH - AFTER
				if (crPatch == 2)
				{
					// With a FullPFolder the search matches SubFolder with LIKE; without one it
					// limits the search to catalog IDs lower than this record's. Every variant
					// sorts by DateStamp descending, so the first row returned is the newest
					// earlier Patch = 1 entry.
					if (strbFullPFolder != "")
					{
					    if (bLongPath)
                        {
                            strCmd = "SELECT * FROM Catalog WHERE LongPathID = " + lLongPathID + " AND SetNameID = " + crSetNameID + " AND SubFolder LIKE @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            strCmd = "SELECT * FROM Catalog WHERE Filename = @FileName AND SetNameID = " + crSetNameID + " AND SubFolder LIKE @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";   
                        }
					}
					else if (bLongPath)
					{
					    strCmd = "SELECT * FROM Catalog WHERE LongPathID = " + lLongPathID + " AND SetNameID = " + crSetNameID +
					        " AND ID < " + rRecordID + " AND Patch = 1 ORDER BY DateStamp DESC";
					}
					else
					{
					    strCmd = "SELECT * FROM Catalog WHERE Filename = @FileName AND SetNameID = " + crSetNameID +
					        " AND ID < " + rRecordID + " AND Patch = 1 ORDER BY DateStamp DESC";
					}
					    
				    Manager.WriteLog("Query(2) - " + strCmd);
				    sqlCmd.Parameters.Clear();
				    sqlCmd.Parameters.AddWithValue("@FileName", crOrigName);
				    sqlCmd.Parameters.AddWithValue("@SubFolder", strbFullPFolder);
				    sqlCmd.CommandText = strCmd;
				    readSets = sqlCmd.ExecuteReader();
                    // When the first search returns nothing, a second query is built. With a
                    // folder it tries an exact SubFolder match on the value returned by
                    // FirstSlash; without a folder it repeats the same ID-range query. The first
                    // reader is closed before the second one is opened on the same command.
                    if (!readSets.HasRows)
                    {
                        sqlCmd.Parameters.Clear();
                        sqlCmd.Parameters.AddWithValue("@FileName", crOrigName);
                        if (strbFullPFolder != "")
                        {
                            String strRevFolder = FirstSlash(strbFullPFolder);
                            sqlCmd.Parameters.AddWithValue("@SubFolder", strRevFolder);
                            if (bLongPath)
                            {
                                strCmd = "SELECT * FROM Catalog WHERE LongPathID = " + lLongPathID + " AND SetNameID = " + crSetNameID +
                                    " AND SubFolder = @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                strCmd = "SELECT * FROM Catalog WHERE Filename = @FileName AND SetNameID = " + crSetNameID +
                                    " AND SubFolder = @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                        }
                        else
                        {
                            if (bLongPath)
                            {
                                strCmd = "SELECT * FROM Catalog WHERE LongPathID = " + lLongPathID + " AND SetNameID = " + crSetNameID +
                                    " AND ID < " + rRecordID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                strCmd = "SELECT * FROM Catalog WHERE Filename = @FileName AND SetNameID = " + crSetNameID +
                                    " AND ID < " + rRecordID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }

                        }
                        readSets.Close();
                        Manager.WriteLog("Query(3) - " + strCmd);
                        sqlCmd.CommandText = strCmd;
                        readSets = sqlCmd.ExecuteReader();
                    }
					if (readSets.HasRows)
					{
						// Only the first row, which is the newest by DateStamp, is taken as the
						// base entry.
						if (readSets.Read())
						{
							nBaseCatalogID = readSets.GetInt32(readSets.GetOrdinal("ID"));
						    // A null Filename means the base name is held in LongPaths, so it is
						    // fetched by the row's LongpathID. A non-null Filename is used
						    // directly as the base name.
						    if (readSets.GetValue(readSets.GetOrdinal("Filename")) == System.DBNull.Value)
						    {
						        lPathID = readSets.GetInt32(readSets.GetOrdinal("LongpathID"));
						        sqlCmd.Parameters.Clear();
						        sqlCmd.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + lPathID;
						        Manager.WriteLog("Query(4) - " + sqlCmd.CommandText);
						        SqlDataReader readLpath = sqlCmd.ExecuteReader();
						        if (readLpath.Read())
						        {
						            strLongPath = readLpath.GetString(readLpath.GetOrdinal("LongPath"));
						        }
                                readLpath.Close();
						    }
						    else
						    {
                                strLongPath = readSets.GetString(readSets.GetOrdinal("Filename"));
						    }

							strBExtension = readSets.GetString(readSets.GetOrdinal("Extension"));
							nBaseSetID = readSets.GetInt32(readSets.GetOrdinal("SetNameID"));
							dtBase = readSets.GetDateTime(readSets.GetOrdinal("DateStamp"));
                            strBAttributes = RBrestoreUI.DecryptString(readSets.GetString(readSets.GetOrdinal("Attributes")));
                            // The base row's store method, encryption method, subfolder and sizes
                            // follow the same null-to-default rules as the record itself.
                            if (readSets.GetValue(readSets.GetOrdinal("StoreMethod")) == System.DBNull.Value)
							{
								nBStoreMethod = 0;
							}
							else 
							{
								nBStoreMethod = readSets.GetInt32(readSets.GetOrdinal("StoreMethod"));
							}
							if (nBStoreMethod == 0)
							{
                                strBStoreName = readSets.GetString(readSets.GetOrdinal("Filename")) + "." + crExtension;
							}
							else 
							{
                                strBStoreName = readSets.GetString(readSets.GetOrdinal("StoreName"));
							}
							if (readSets.GetValue(readSets.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
							{
								nBEncryptMethod = 0;
							}
							else
							{
                                nBEncryptMethod = readSets.GetInt32(readSets.GetOrdinal("EncryptMethod"));
							}
                            if (readSets.GetValue(readSets.GetOrdinal("SubFolder")) == System.DBNull.Value)
							{
								strBSubFolder = "";
							}
							else
							{
                                strBSubFolder = readSets.GetString(readSets.GetOrdinal("SubFolder"));
							}
                            if (readSets["OrigSize"] == null || readSets["OrigSize"] == System.DBNull.Value)
							{
								dbOrigSize = 0;
							}
							else 
							{
								dbOrigSize = Convert.ToDouble(readSets["OrigSize"]);
							}
                            if (readSets["PrepSize"] == null || readSets["PrepSize"] == System.DBNull.Value)
							{
								dbPrepSize =0;
							}
							else 
							{
								dbPrepSize = Convert.ToDouble(readSets["PrepSize"]);
							}

                            // The base name gets the same 250-character cut before it is matched
                            // against Patch.FileName.
                            if (strLongPath.Length > 255)
                            {
                                crOrigNamePatch = strLongPath.Substring(0, 250);
                            }
                            else
                            {
                                crOrigNamePatch = strLongPath;
                            }
                            // This time the Patch rows are matched against the base entry's
                            // catalog ID rather than this record's ID, to locate the base file the
                            // patch was built from.
                            strCmd = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = " + crSetNameID + " AND PatchStatus = 0";
							
							sqlCmd.Parameters.Clear();
							sqlCmd.Parameters.AddWithValue("@FileName", crOrigNamePatch);
							sqlCmd.CommandText = strCmd;
							Manager.WriteLog("Query(5) - " + sqlCmd.CommandText);
							readBase = sqlCmd.ExecuteReader();

							if (readBase.HasRows)
							{
								while (readBase.Read())
								{
                                    if (nBaseCatalogID == readBase.GetInt32(readBase.GetOrdinal("CatalogID")))
									{
                                        strbFullPath = RBrestoreUI.AppendBS(getPatchRefPath()) + readBase.GetString(readBase.GetOrdinal("BasePatchName"));
										if (File.Exists(strbFullPath))
										{
											bBaseExists = true;
										}
										else
										{
										    bBaseExists = false;
										}
										break;
									}
									else
									{
									    bBaseExists = false;
									}
								}
							}
							else
							{
								bBaseExists = false;
							}
							readBase.Close();
						}
					}
					else
					{

						// When no earlier Patch = 1 catalog entry exists, the Patch table is
						// searched by this record's own name, and the first row found decides
						// bBaseExists without its CatalogID being checked.
						if (crOrigName.Length > 255)
						{
							crOrigNamePatch = crOrigName.Substring(0,250);
						}
						else
						{
							crOrigNamePatch = crOrigName;
						}
						strCmd = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = " + crSetNameID + " AND PatchStatus = 0";
						sqlCmd.Parameters.Clear();
						sqlCmd.Parameters.AddWithValue("@FileName", crOrigNamePatch);
						sqlCmd.CommandText = strCmd;
						Manager.WriteLog("Query(6) - " + sqlCmd.CommandText);
						readBase = sqlCmd.ExecuteReader();
		
						if (readBase.HasRows)
						{
							if (readBase.Read())
							{
                                strbFullPath = RBrestoreUI.AppendBS(getPatchRefPath()) + readBase.GetString(readBase.GetOrdinal("BasePatchName"));
								if (File.Exists(strbFullPath))
								{
									bBaseExists = true;
								}
								else
								{
								    bBaseExists = false;
								}
                            }
                            else
                            {
								bBaseExists = false;
							}
						}
						else
						{
							bBaseExists = false;
						}

						readBase.Close();
					}
                    
					// Closes the catalog search reader for both outcomes, whether or not a base
					// row was found.
					readSets.Close();


				}
				
                // PLUGIN INFO
                if (crPlugin == "Active Directory")
                {
                    String strADComp = System.Environment.MachineName;
                    // If hasActDir reports the directory service running on this machine, the user
                    // is told to restart in repair mode, and null is returned so that no restore
                    // object is produced.
                    if (RBrestoreUI.hasActDir(strADComp))
                    {
                        MessageBox.Show("Active Directory is Online, please restart the System in Safe Mode: Directory Services Repair Mode to restore Active Directory");
                        return null;
                    }
                }
                else if (crPlugin == "SQL Server")
                {
                    string strSQLInstance = null;
                    string strSQLUser = null;
                    string strSQLPass = null;
                    // The set's SetNames row is read, and SQLUser and SQLPass are decrypted only
                    // when they are not null; SQLInstance is taken as stored.
                    strCmd = "SELECT * FROM SetNames WHERE ID = " + crSetNameID;
                    sqlCmd.Parameters.Clear();
                    sqlCmd.CommandText = strCmd;
                    Manager.WriteLog("Query(7) - " + sqlCmd.CommandText);
                    readSets = sqlCmd.ExecuteReader();

                    if (readSets.HasRows)
                    {
                        if (readSets.Read())
                        {
                            if (readSets.GetValue(readSets.GetOrdinal("SQLInstance")) != System.DBNull.Value)
                            {
                                strSQLInstance = readSets.GetString(readSets.GetOrdinal("SQLInstance"));
                            }
                            if (readSets.GetValue(readSets.GetOrdinal("SQLUser")) != System.DBNull.Value)
                            {
                                strSQLUser = RBrestoreUI.DecryptString(readSets.GetString(readSets.GetOrdinal("SQLUser")));
                            }
                            if (readSets.GetValue(readSets.GetOrdinal("SQLPass")) != System.DBNull.Value)
                            {
                                strSQLPass = RBrestoreUI.DecryptString(readSets.GetString(readSets.GetOrdinal("SQLPass")));
                            }
                        }
                    }
                    readSets.Close();
                }
                


				// CREATE THE RESTORE OBJECT
                cRestore objRestore = new cRestore(rRecordID, crOrigName, crExtension, crSubFolder, crSetNameID, crDateStamp, crAttributes,
                    crOrigName, crStoreMethod, crStoreName, crEncryptMethod, crPlugin, strLongPath2, crOrigSize, crPrepSize, crPatch, strPresetVal, bBaseFirst, strbFullPath);
                // Full base details are attached only for Patch = 2; a Patch = 1 record gets just
                // the existence flag, and any other Patch value gets neither.
                if (crPatch == 2)
                {
                    objRestore.AddBaseInfo(nBaseCatalogID, strLongPath, strBExtension, strBSubFolder, nBaseSetID, dtBase, strBAttributes,
                    strLongPath, nBStoreMethod, strBStoreName, nBEncryptMethod, dbOrigSize, dbPrepSize, bBaseExists);
                }
                else if (crPatch == 1)
                {
                    objRestore.bBaseExists = bBaseExists;
                }
                
				
				return objRestore;

			}
			catch (Exception  catalogErr)
			{
				// Any failure, including a missing column from GetOrdinal or a type mismatch in a
				// Get call, ends up here. The caller gets a default cRestore, which differs from
				// the null returned by the plugin check.
				MessageBox.Show("ERROR in retriving file information from the catalog, Error Information: " + catalogErr.Message.ToString());
                return new cRestore();
			}
		}

    }
}
