/*
 * Backs up one Exchange public folder to disk through the ExOLEDB provider and CDO items. Backup
 * first prepares the store directory and writes the folder metadata. It then asks
 * GetFolderContentClasses which content classes the folder holds and queries the items of each
 * class. Each item is written to its own ".rbexag" file through BackupManager.BackupItem. When a
 * class query returns nothing, or memory runs out, SecBackup repeats the work for that class with
 * the alternate query form on the same open connection. Per-item failures are logged and raised
 * through BackupItemFailed, and the loop goes on to the next item.
 */
using System;
using System.Collections;
using System.IO;
using Stream = System.IO.Stream;
using System.DirectoryServices;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using CDO;
using ADODB;
using static ExchangeBackup.Metadata;

namespace ExchangeBackup
{
	/// <summary>
	/// Class to represent a Exchage Public Folders structure and backup Public Folders
	/// </summary>
	public class PublicFolderBackuper : IBackuper
	{
		public event BackuperItemFailedEventHandler BackupItemFailed; 

		protected void OnItemFailed(BackuperItemFailedEventArgs e)
		{
			// With no subscribers the failure is only logged by the caller; nothing is raised.
			if (BackupItemFailed != null)
				BackupItemFailed(this, e);
		}

		/// <summary>
		/// File names are built by concatenating onto di.FullName, so storePath is expected to end
		/// with a directory separator. This method owns the connection and recordset and releases
		/// both in the finally block.
		/// </summary>
		public void Backup(IDirectory backupItem, string storePath, BackupMode mode)
		{
			// setup PublicFolders connection
			Connection connection = new ADODB.ConnectionClass(); 

			// setup public folders recordset
			Recordset recordset = new ADODB.RecordsetClass();

			// start counters
			double counter = 0;
			double conCount = 0;
			double curConCount = 0;

			string contentClass = "";

			DirectoryInfo di = null;

			try
			{
				// create folder info
				di = new DirectoryInfo(storePath);
				if (!di.Exists)
				{
					di.Create();
				}
				else if (mode == BackupMode.Overwrite)
				{
					// A recursive delete empties the folder, including any earlier metadata file,
					// which is why the metadata check below also rewrites on Overwrite.
					di.Delete(true);
                    di.Create();
				}
				//Backup the metadata
				if (!File.Exists(di.FullName + Configuration.MetaDataFileName + ".rbexag") || mode == BackupMode.Overwrite)
				{
					using (Stream s = File.Create(di.FullName + Configuration.MetaDataFileName + ".rbexag"))
					{
						MetadataSerializer.Serialize(s, backupItem.Metadata);
					}
				}

				// open connection to save public folders
				connection.Provider = "ExoleDb.DataSource"; 
				// The folder path is the connection URL, and the session's credentials are used.
				// SecBackup later reuses this open connection.
				connection.Open(backupItem.Path, backupItem.Session.User, backupItem.Session.Password, 0);

				// get content classes of all available public folders content
				string[] cCM = GetFolderContentClasses(connection, backupItem.Path);
				// An empty folder gives zero classes, so SubObjectCount becomes 0 and the loop
				// below does nothing.
				conCount = cCM.Length;

				backupItem.Session.SubObjectCount = conCount;

				// Computed once per folder and passed to every class query.
				string verifiedItem = BackupManager.verifyItem(storePath);
								
				// iterate on content classes to get all content
				foreach (string cC in cCM)
				{
									
					// get data for content class
					string folderQuery = BackupManager.GetFolderQuery(backupItem.Path, cC, false, verifiedItem); 
					
					// save contentclass for error output
					contentClass = cC;

					// get data of recordset
					recordset.Open(folderQuery, connection, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockUnspecified, 0);
					// Shared static state on BackupManager, refreshed after each class query
					// opens.
					BackupManager.bkTime =  DateTime.UtcNow.ToString();

					// check for folder have no data
					if (recordset.EOF)
					{
						recordset.Close();							
						// Falls back to the alternate query (flag true) for the same class,
						// reusing the open connection. SecBackup reports its own errors and does
						// not rethrow.
						SecBackup(backupItem, mode, connection, contentClass, curConCount, conCount, di);
							
					}
					else
					{						
						recordset.MoveFirst();
						// iterate on all folder items
						while (!recordset.EOF)
						{
							// get href from recordset
							string href = recordset.Fields[0].Value.ToString(); 
							// get uri
							string url = recordset.Fields[1].Value.ToString(); 
							// create filename
							string externalFileName = di.FullName + href.Substring(href.LastIndexOf("/") + 1);

							// For example, href ".../Inbox/Msg.EML" gives "Msg.EML.item", stored
							// as "Msg.EML.item.rbexag". An href without "/" gives index -1 + 1 =
							// 0, so the whole href is kept.
							externalFileName += ".item";

							// declare cdo item
							CDO.IItem item = null;
							
							try
							{
								// check for overwrite----------------------------------------------------------								
								if (mode == BackupMode.Overwrite || !File.Exists(externalFileName + ".rbexag"))
								{
									// create new cdo item instance
									item = new CDO.ItemClass();
									// open item
									item.DataSource.Open(href, 
										connection, 
										ADODB.ConnectModeEnum.adModeRead,
										ADODB.RecordCreateOptionsEnum.adFailIfNotExists,
										ADODB.RecordOpenOptionsEnum.adOpenSource,
										null, 
										null);
									// short fileName
									if (externalFileName.Length > 248)
									{
										// For example, with LongItemCount 3 the file becomes
										// "longitem3.EML.item.rbexag" and the counter moves to 4.
										// The counter lives on the session, so successive long
										// names within it differ.
										externalFileName = di.FullName + "longitem" + backupItem.Session.LongItemCount + ".EML.item";
										backupItem.Session.LongItemCount =  backupItem.Session.LongItemCount + 1;
									}
									// create file stream
									FileStream fs = File.Create(externalFileName + ".rbexag");
									try
									{
										BackupManager.BackupItem(item, contentClass, url, recordset.Fields, fs, backupItem.Session);
										counter++;
									}
									finally
									{
										// The stream is disposed before the outer catch runs, so a
										// partial file is already closed when the catch deletes
										// it.
										if (fs != null)
											fs.Dispose();
									}
								}
							}							
							catch (Exception err)
							{
								Configuration.AppendItemLog("\r\n Error in First Internal Exception - PublicFolderFolder.backup" + err.ToString());
								// delete exported file
								if (File.Exists(externalFileName + ".rbexag"))
								{
									File.Delete(externalFileName + ".rbexag");
								}
								// fire item failed event
								BackuperItemFailedEventArgs ea = new BackuperItemFailedEventArgs(href, err);
								OnItemFailed(ea);
								Configuration.AppendItemLog("\r\n Error in First Internal Exception - PublicFolderFolder.backup - Done");
							}
							finally
							{
								if (item != null)
									Marshal.ReleaseComObject(item);
								// Advancing in finally moves the cursor past a failed item too, so
								// one bad item cannot stall the loop.
								recordset.MoveNext();
							}
						}
						recordset.Close();
						counter = 0;
						// Counts the classes whose items were processed. The per-class item
						// counter is reset above.
						curConCount++;								
					}
				}
			}
			catch(System.OutOfMemoryException)
			{
				Configuration.AppendItemLog("\r\n OPutofmemoryexception - PublicFolderFolder.backup");				
				backupItem.Session.hasBackupWarning = true;
				string hwarnmsg = "System.Memory.OutofMemoryException in backing up " + backupItem.Path;
				hwarnmsg += "retrying backup with minimized objects.";
				backupItem.Session.BackupWarningMessage = hwarnmsg;
				// contentClass still holds the class being processed when memory ran out. Only
				// that class is retried. The foreach has already been left, so later classes are
				// not visited in this call.
				SecBackup(backupItem, mode, connection, contentClass, curConCount, conCount, di);
				counter = 0;
				curConCount++;
				Configuration.AppendItemLog("\r\n OPutofmemoryexception - PublicFolderFolder.backup - done");
			}
			catch (Exception err)
			{
				Configuration.AppendItemLog("\r\n Error in First Enternal Exception - PublicFolderFolder.backup" + err.ToString());
				BackuperItemFailedEventArgs ea = new BackuperItemFailedEventArgs(backupItem.Path, err);
				OnItemFailed(ea);
				// Any other failure stops the whole folder. It is reported once with the folder
				// path and then rethrown wrapped in BackupException.
				throw new BackupException("Failed to backup " + backupItem.Path, err);
			}
			finally
			{
				// Cleanup errors are swallowed so they don't replace the exception already in
				// flight.
				try
				{
					 // check for open connection
					if (Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == connection.State)
						 connection.Close();

					 // check for open recordset
					if (Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == recordset.State)
						 recordset.Close();

				     // release connection
					 Marshal.ReleaseComObject(connection);
				     // release recordset
					 Marshal.ReleaseComObject(recordset);
				}
				catch (Exception)
				{    //Ignore
			    }
			}
		}

		/// <summary>
		/// Same per-item loop as Backup, but it uses the alternate query and a recordset of its
		/// own. The connection stays owned by the caller, and errors are reported without being
		/// rethrown.
		/// </summary>
		public void SecBackup(IDirectory backupItem, BackupMode mode, ADODB.Connection connection, string contentClass, double curConCount, double conLength, DirectoryInfo di)
		{
			double counter = 0;
			ADODB.Recordset recordset = new ADODB.RecordsetClass(); 
			try
			{	
				// Takes the directory's full name, not the raw storePath that Backup passes.
				string verifiedItem = BackupManager.verifyItem(di.FullName);

				// get data for content class
				string folderQuery = BackupManager.GetFolderQuery(backupItem.Path,contentClass, true, verifiedItem);

				// get data of recordset
				recordset.Open(folderQuery, connection, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockUnspecified, 0);
				BackupManager.bkTime = DateTime.UtcNow.ToString();

				// check for folder have no data
				if (recordset.EOF)
				{
					recordset.Close();
					// Returning here still runs the finally block, which releases the recordset.
					return;
				}
				else
				{
					// iterate on all folder items
					recordset.MoveFirst();
					while (!recordset.EOF)
					{
						// get href from recordset
						string href = recordset.Fields[0].Value.ToString(); 
						// get uri
						string url = recordset.Fields[1].Value.ToString(); 
						// create filename
						string externalFileName = di.FullName + href.Substring(href.LastIndexOf("/") + 1);

						externalFileName += ".item";

						// declare cdo item
						CDO.IItem item = null;
							
						try
						{
							// check for overwrite----------------------------------------------------------								
							if (mode == BackupMode.Overwrite || !File.Exists(externalFileName + ".rbexag"))
							{
								// create new cdo item instance
								item = new CDO.ItemClass();
								// open item
								item.DataSource.Open(href, 
									connection, 
									ADODB.ConnectModeEnum.adModeRead,
									ADODB.RecordCreateOptionsEnum.adFailIfNotExists,
									ADODB.RecordOpenOptionsEnum.adOpenSource,
									null, 
									null);
								// short fileName
								if (externalFileName.Length > 248)
								{
									// Same long-name rule as in Backup, sharing the session
									// counter.
									externalFileName = di.FullName + "longitem" + backupItem.Session.LongItemCount + ".EML.item";
									backupItem.Session.LongItemCount =  backupItem.Session.LongItemCount + 1;
								}

								// create file stream
								FileStream fs = File.Create(externalFileName + ".rbexag");
								try
								{
									BackupManager.BackupItem(item, contentClass, url, recordset.Fields, fs, backupItem.Session);
									counter++;
								}
								finally
								{
									if (fs != null)
										fs.Dispose();
								}
							}
						}							
						catch (Exception err)
						{
							Configuration.AppendItemLog("\r\n Error in First Internal Exception - PublicFolderFolder.secbackup" + err.ToString());
							// delete exported file
							if (File.Exists(externalFileName + ".rbexag"))
							{
								File.Delete(externalFileName + ".rbexag");
							}
							// fire item failed event
							BackuperItemFailedEventArgs ea = new BackuperItemFailedEventArgs(href, err);
							OnItemFailed(ea);
							Configuration.AppendItemLog("\r\n Error in First Internal Exception - PublicFolderFolder.secbackup - Done");
						}
						finally
						{
							if (item != null)
								Marshal.ReleaseComObject(item);
							// Advances even after a failed item, as in Backup.
							recordset.MoveNext();
						}
					}
					recordset.Close();
				}								
			}			 
			catch (Exception err)
			{
				// Not rethrown, so Backup's loop carries on with the next content class.
				Configuration.AppendItemLog("\r\n Error in First External Exception - PublicFolderFolder.secbackup" + err.ToString());
				// fire item failed event
				BackuperItemFailedEventArgs ea = new BackuperItemFailedEventArgs(backupItem.Path, err);
				OnItemFailed(ea);
				Configuration.AppendItemLog("\r\n Error in First External Exception - PublicFolderFolder.secbackup - Done");
			}
			finally
			{
				try
				{
					// check for open recordset
					if (Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == recordset.State)
						recordset.Close();
					// release recordset
					Marshal.ReleaseComObject(recordset);
				}
				catch (Exception)
				{   //Ignore
				}
			}
		}
		
		/// <summary>
		/// Gets the public folders structure
		/// </summary>
		/// <param name="connection"></param>
		/// <param name="backupPath"></param>
		/// <returns></returns>
		private string[] GetFolderContentClasses(ADODB.Connection connection, string backupPath)
		{
			// create query for detect public folder structure
			string sql = "";
			// Field 1, the content class, is the only column read back. Grouping by it yields one
			// row per distinct class.
			sql += " SELECT \"DAV:visiblecount\", \"DAV:contentclass\"";
			sql += " FROM \"" + backupPath + "\"";
			// Only visible non-folder items count. Subfolders are listed separately by
			// PublicFolders.
			sql += " WHERE \"DAV:isfolder\" = False AND \"DAV:ishidden\" = False";
			sql += " GROUP BY \"DAV:contentclass\"";

			ArrayList results = new ArrayList();

			ADODB.Recordset recordset = new ADODB.RecordsetClass();
			recordset.Open(sql, connection, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockUnspecified, 0);
			// No rows gives an empty array rather than null.
			if (!recordset.EOF)
			{
				recordset.MoveFirst();
				while (!recordset.EOF)
				{
					results.Add(recordset.Fields[1].Value.ToString());
					recordset.MoveNext();
				}
			}

			// close recordset
			recordset.Close();
			Marshal.ReleaseComObject(recordset);

			// The typed ToArray lets the ArrayList be cast to string[].
			return (string[])results.ToArray(typeof(string));
		}
	}
}
