/*
 * Restores one public folder from a directory of backup files. Init only stores the backup path,
 * folder metadata and session, which every other member reads, so it must run first. Restore opens
 * an ExOLEDB connection to the folder and, in Overwrite mode, rewrites its properties through
 * UpdateDirectory and deletes its items, then saves each *.item.rbexag file as an item, reporting
 * failures through RestoreItemFailed instead of throwing. DirectoryExist and CreateDirectory let a
 * caller check for the folder and build it from the metadata before restoring.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using ADODB;
using CDO;
using System.Net;

namespace ExchangeBackup
{
	public class PublicFolderRestorer : IRestorer
	{
		private Session _session;
		/// <summary>
		/// Its Href locates the folder under the public store path, and its Properties feed
		/// CreateDirectory and UpdateDirectory.
		/// </summary>
		private Metadata _metadata;
		private string _backupPath;
		
		public PublicFolderRestorer() 
		{
		}

		/// <summary>
		/// Raised once for each item that fails, with its file name, and once with the folder URL
		/// if the whole restore fails; with no handlers attached, failures pass silently.
		/// </summary>
		public event RestorerItemFailedEventHandler RestoreItemFailed;
		protected void OnItemFailed(RestorerItemFailedEventArgs e)
		{
			if(RestoreItemFailed != null)
				RestoreItemFailed(this, e);
		}

		public void Init(string backupPath, Metadata metadata, Session session)
		{
			this._backupPath = backupPath;
			this._metadata = metadata;
			this._session = session;
		}

		public void Restore(RestoreMode mode)
		{
			string columnHref;
			// With Href "Sales/Reports" this is PublicStorePath + "/Sales/Reports/";
			// CreateDirectory, UpdateDirectory and DirectoryExist append Href with no slashes
			// added.
			string strUrl = _session.PublicStorePath + "/" + _metadata.Href +"/"; //Path to public folder

			Connection conn = new ConnectionClass();

			try
			{
				// The Exchange OLE DB provider lets ADO open store folders by URL.
				conn.Provider = "ExoleDb.DataSource";
				conn.Open(strUrl, _session.User, _session.Password, 0);

				// Only in Overwrite mode are the folder's properties refreshed, its items deleted
				// and existing items skipped below; in any other mode every file is saved with
				// adCreateOverwrite.
				if(RestoreMode.Overwrite == mode)
				{
					//Update public folder's properties
					UpdateDirectory();

					// Remove all items from public folder before restoring
					Recordset recordset = new RecordsetClass();
					try
					{
						// Select all items in the folder using a recordset. Iterate
						// through the recordset and delete the items.
						string sSQL = "";
						sSQL += " SELECT \"DAV:href\"";
						sSQL += " FROM \"" + strUrl + "\"";

						// Forward-only query returning the DAV:href of each item in the folder,
						// used only to drive the delete loop.
						recordset.Open(sSQL, conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockUnspecified, 0);
						Record recordContainer = new RecordClass();
						// The folder is opened read-write as a Record so each href from the query
						// can be removed through DeleteRecord.
						recordContainer.Open(strUrl, conn, ConnectModeEnum.adModeReadWrite, RecordCreateOptionsEnum.adFailIfNotExists, RecordOpenOptionsEnum.adOpenSource, null, null);

						if (!recordset.EOF)
						{
							recordset.MoveFirst();
							// Delete all relevant rows
							while(!recordset.EOF)
							{
								columnHref = recordset.Fields[0].Value.ToString();
								// The second argument is ADO's Async flag; false deletes the item
								// before the cursor moves on.
								recordContainer.DeleteRecord(columnHref, false);
								recordset.MoveNext();
							}
						} // if
					} 
					catch(Exception)
					{
						//The explicit delete can fail if there aren't items to delete but it isn't a problem
					}
					finally
					{
						// Any error while querying or deleting has already been swallowed above,
						// so the restore goes on with the files.
						Marshal.ReleaseComObject(recordset);
					}
				}

				//Foreach file in backup directory copy to public folder
				foreach(string sFilename in Directory.GetFiles(_backupPath, "*.item.rbexag"))
				{
					// Strips the 12-character ".item.rbexag" suffix: "Memo.EML.item.rbexag"
					// becomes "Memo.EML", the name the item gets in the folder.
					string fileName = Path.GetFileName(sFilename);
					fileName = fileName.Substring(0, fileName.Length - 12);
					//Check if a metadata file
					if(string.Compare(Configuration.MetaDataFileName, fileName, true) != 0)
					{
						CDO.IDataSource objDataSource = null;
						string urlPublicItem = strUrl +"/"+ fileName;
					
						if(RestoreMode.Overwrite == mode)
						{//Skip the item if it already exists
							CDO.IItem objItem = null;
							try
							{
								objItem = new CDO.ItemClass();
								// Opening read-only with adFailIfNotExists succeeds only when the
								// item exists, in which case continue skips the file; any failure
								// falls through to the restore below.
								objItem.DataSource.Open(urlPublicItem, conn, 
									ADODB.ConnectModeEnum.adModeRead, 
									ADODB.RecordCreateOptionsEnum.adFailIfNotExists,
									ADODB.RecordOpenOptionsEnum.adOpenSource,
									null, null); 
								continue;
							}
							catch
							{ //We ignore the exception because the item probably doesn't exist - in which case it is restored below
							}
							finally
							{
								if (objItem != null) Marshal.ReleaseComObject(objItem);
							}
						}
					
						try
						{
							// RestoreManager.RestoreItem turns the backup file stream into a CDO
							// data source, which SaveTo writes at the item URL over the same
							// connection, replacing whatever is there.
							objDataSource = RestoreManager.RestoreItem(File.OpenRead(sFilename));  
							objDataSource.SaveTo(urlPublicItem, conn, 
								ADODB.ConnectModeEnum.adModeWrite, 
								ADODB.RecordCreateOptionsEnum.adCreateOverwrite,
								ADODB.RecordOpenOptionsEnum.adOpenSource,
								null, null);

							// For a mail-enabled group the member list is written afterwards by a
							// WebDAV property patch, using the dlmembers value from the same
							// backup file's metadata.
							if(((CDO.IItem)objDataSource).ContentClass == "urn:content-classes:group") // public mail-enabled group
							{
								// must do a webdavproppatch to set dlmembers
								WebDavProp webdavproppatch = new WebDavProp(urlPublicItem, new NetworkCredential(_session.User, _session.Password, _session.Domain));
								// The backup file is opened a second time here, this time to read
								// its metadata.
								Metadata mds = RestoreManager.GetMetadataFromZip(File.OpenRead(sFilename));
								string dls = mds.GetProperty("http://schemas.microsoft.com/mapi/dlmembers");
								webdavproppatch.SetResponseXml(urlPublicItem, "dlmembers", dls);
							}
						}
						catch(Exception ex)
						{
							// A per-item failure is reported under the stripped file name and the
							// loop moves on to the next file.
							RestorerItemFailedEventArgs e = new RestorerItemFailedEventArgs(fileName, ex);
							OnItemFailed(e);
						}
						finally
						{
							if (objDataSource != null) Marshal.ReleaseComObject(objDataSource);								   
						}	
					}
				}
			} //try
			catch(Exception ex)
			{ //Fatal error
				// Anything escaping the loop, such as a failed connection or UpdateDirectory, ends
				// the restore and is reported under the folder URL instead of being thrown.
				RestorerItemFailedEventArgs e = new RestorerItemFailedEventArgs(strUrl, ex);
				OnItemFailed(e);
			}
			finally
			{
				// Close only when open, since a failed Open leaves the connection closed; the COM
				// object is released either way.
				if(Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == conn.State) conn.Close();
				Marshal.ReleaseComObject(conn);
			}
		}

		public Metadata Metadata
		{
			get
			{
				return _metadata;
			}
		}

		/// <summary>
		/// Opens the folder through the session's shared public-folder connection; a COM error
		/// means false, and its text is kept in the session's SessionError for the caller.
		/// </summary>
		public bool DirectoryExist()
		{
			CDO.Folder folder = new CDO.FolderClass();
			CDO.IDataSource ds = (CDO.IDataSource)folder;
			try
			{
				ds.Open(_session.PublicStorePath + _metadata.Href, _session.PublicFolderConnection,
							ADODB.ConnectModeEnum.adModeRead,
							RecordCreateOptionsEnum.adFailIfNotExists,
							RecordOpenOptionsEnum.adOpenSource,
							null,null);
			}
			catch(System.Runtime.InteropServices.COMException ex)
			{
				_session.SessionError = ex.ToString();
				return false;
			}
			return true;
		}

		/// <summary>
		/// Creates the folder as a collection and copies selected metadata properties onto it; any
		/// failure is rethrown as RestorerCreateDirectoryException carrying the folder URL.
		/// </summary>
		public void CreateDirectory()
		{
			string strUrl = _session.PublicStorePath + _metadata.Href; //Path to public folder
			Connection conn = new ConnectionClass();
			Record recordContainer = new RecordClass();

			try
			{
				conn.Provider = "ExoleDb.DataSource";
				conn.Open(strUrl, _session.User, _session.Password, 0);
				//Create folder and open Record object for folder
				recordContainer.Open(strUrl, conn, ConnectModeEnum.adModeReadWrite, RecordCreateOptionsEnum.adCreateCollection, 
					RecordOpenOptionsEnum.adOpenSource, null, null);

				//Set folder properties
				foreach(MetadataProperty prop in _metadata.Properties)
				{
					// Only six property names are copied; every other metadata property is
					// ignored.
					switch(prop.Name)
					{
						case "DAV:contentclass": recordContainer.Fields["DAV:contentclass"].Value = prop.Value; break;
						case "DAV:comment": recordContainer.Fields["DAV:comment"].Value = prop.Value; break;
						// DAV:ishidden is written only when true, so a false value leaves the new
						// folder's default in place.
						case "DAV:ishidden": if(Convert.ToBoolean(prop.Value)) recordContainer.Fields["DAV:ishidden"].Value = true; break;

						case "http://schemas.microsoft.com/exchange/outlookfolderclass" : recordContainer.Fields[prop.Name].Value = prop.Value; break;
						case "http://schemas.microsoft.com/exchange/adminfolderdescription" : recordContainer.Fields[prop.Name].Value = prop.Value; break;
						case "http://schemas.microsoft.com/exchange/ntsecuritydescriptor" : recordContainer.Fields[prop.Name].Value = prop.Value; break;
					}
				}
				// One Fields.Update call commits every value assigned in the loop to the store.
				recordContainer.Fields.Update();
			}
			catch(Exception ex)
			{
				throw new RestorerCreateDirectoryException("Failed to create public folder", strUrl, ex);
			}
			finally
			{
				if(Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == conn.State) conn.Close();
				if(Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == Convert.ToInt32(recordContainer.State)) recordContainer.Close();
				Marshal.ReleaseComObject(conn);
				Marshal.ReleaseComObject(recordContainer);
			}
		}

		/// <summary>
		/// Same property copy as CreateDirectory, but adFailIfNotExists makes it fail on a missing
		/// folder instead of creating one; Restore calls it in Overwrite mode, where its exception
		/// ends the restore.
		/// </summary>
		public void UpdateDirectory()
		{
			string strUrl = _session.PublicStorePath + _metadata.Href; //Path to public folder
			Connection conn = new ConnectionClass();
			Record recordContainer = new RecordClass();

			try
			{
				conn.Provider = "ExoleDb.DataSource";
				conn.Open(strUrl, _session.User, _session.Password, 0);

				//Opens the existing folder and provides access to record for public folder
				recordContainer.Open(strUrl, conn, ConnectModeEnum.adModeReadWrite, RecordCreateOptionsEnum.adFailIfNotExists, 
				                     RecordOpenOptionsEnum.adOpenSource, _session.User, _session.Password);

				//Set folder properties
				foreach(MetadataProperty prop in _metadata.Properties)
				{
					switch(prop.Name)
					{
						case "DAV:contentclass": recordContainer.Fields["DAV:contentclass"].Value = prop.Value; break;
						case "DAV:comment": recordContainer.Fields["DAV:comment"].Value = prop.Value; break;
						case "DAV:ishidden": if(Convert.ToBoolean(prop.Value)) recordContainer.Fields["DAV:ishidden"].Value = true; break;

						case "http://schemas.microsoft.com/exchange/outlookfolderclass" : recordContainer.Fields[prop.Name].Value = prop.Value; break;
						case "http://schemas.microsoft.com/exchange/adminfolderdescription" : recordContainer.Fields[prop.Name].Value = prop.Value; break;
						case "http://schemas.microsoft.com/exchange/ntsecuritydescriptor" : recordContainer.Fields[prop.Name].Value = prop.Value; break;
					}
				}
				recordContainer.Fields.Update();
			}
			catch(Exception ex)
			{
				throw new RestorerCreateDirectoryException("Failed to update a public folder's properties", strUrl, ex);
			}
			finally
			{
				// Both the connection and the record are closed only if open, then released,
				// whether or not the update succeeded.
				if(Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) ==  conn.State) conn.Close();
				if(Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == Convert.ToInt32(recordContainer.State)) recordContainer.Close();
				Marshal.ReleaseComObject(conn);
				Marshal.ReleaseComObject(recordContainer);
			}
		}
	}
}
