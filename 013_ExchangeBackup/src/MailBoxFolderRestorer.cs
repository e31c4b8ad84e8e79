using System;
using System.IO;
using System.Runtime.InteropServices;
using ADODB;
using CDO;
using System.Net;

namespace ExchangeBackup
{
	public class MailBoxFolderRestorer : IRestorer
	{
		private Session _session;
		private Metadata _metadata;
		private string _backupPath;
		private string _folderPath;

		public MailBoxFolderRestorer() { }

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

			// Requested mailbox - find the right domain and create the id
			// some other domains may have different storage group names
			_folderPath = "";
			string href = _metadata.Href;
			string [] parts = href.Split('/');
			if (parts[1].IndexOf("@") > 0)
			{
				string domain = parts[1].Substring(parts[1].IndexOf("@") + 1);
				parts[1] = parts[1].Substring(0, parts[1].IndexOf("@"));
				_folderPath = string.Format("file://./backofficestorage/{0}/MBX/{1}", 
					domain,  string.Join("/", parts, 1, parts.Length - 1));
			}
			else
			{
				_folderPath = _session.MailBoxStorePath + _metadata.Href;
			}
		}
		
		public void Restore(RestoreMode mode)
		{
			//CDO saveto doesn't handle subfolders so we must take one folder at a time and end with the inbox
			Connection conn = new ConnectionClass();

			try
			{
				conn.Provider = "ExoleDb.DataSource";
				conn.Open(_folderPath, _session.User, _session.Password, 0);

				if(RestoreMode.Overwrite == mode)
				{
					// Remove all items from mailbox before restoring
					Recordset rs = new RecordsetClass();
					try
					{
						string sSQL = "";
						sSQL += " SELECT \"DAV:href\"";
						sSQL += " FROM \"" + _folderPath + "\"";
						sSQL += " WHERE \"DAV:ishidden\" = False";

						rs.Open(sSQL, conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, 0);
						Record rec = new RecordClass();
						rec.Open(_folderPath, conn, ConnectModeEnum.adModeReadWrite, RecordCreateOptionsEnum.adFailIfNotExists, RecordOpenOptionsEnum.adOpenSource, null, null);

						if (!rs.EOF)
						{
							rs.MoveFirst();
							// Delete all relevant rows.
							while (!rs.EOF)
							{
								rs.Delete(AffectEnum.adAffectCurrent);
								rs.MoveNext();
							}
						} // if
					} 
					catch(Exception) 
					{
						//Ignore the exception - there wasn't files to delete - not a problem
					}
					finally
					{
						System.Runtime.InteropServices.Marshal.ReleaseComObject(rs);
					}
				} //if


				// SORT the file by name to make sure the order is always modified, read, unread rather than whatever it was (a load of different orders are all picked up by the same error check a few lines later!!)
				CDO.Folder objFolder = new CDO.FolderClass();
				string[] backupFiles = Directory.GetFiles(_backupPath, "*.item.rbexag");
				Array.Sort(backupFiles);

				foreach(string sFilename in backupFiles)
				{
					string fileName = Path.GetFileName(sFilename);
					fileName = fileName.Substring(0, fileName.Length - 12);
					//Check if a metadata file
					if(string.Compare(Configuration.MetaDataFileName, fileName, true) != 0)
					{
						CDO.IDataSource objDataSource = null;
						string mailBoxItem = _folderPath + "/" + fileName;
						
						if(RestoreMode.Overwrite == mode)
						{//Skip the item if it already exists
							CDO.IItem objItem = null; // CDO Item
							try
							{
								objItem = new CDO.ItemClass();
								objItem.DataSource.Open(mailBoxItem, conn, 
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
								if (objItem != null) System.Runtime.InteropServices.Marshal.ReleaseComObject(objItem);
							}
						}
					
						try
						{
							objDataSource = RestoreManager.RestoreItem(File.OpenRead(sFilename));
							objDataSource.SaveTo( mailBoxItem, conn, ConnectModeEnum.adModeWrite, 
								RecordCreateOptionsEnum.adCreateOverwrite, RecordOpenOptionsEnum.adOpenSource, 
								null, null);

							if(((CDO.IItem)objDataSource).ContentClass == "urn:content-classes:group") // public mail-enabled group
							{
								// must do a webdavproppatch to set dlmembers
								WebDavProp webdavproppatch = new WebDavProp(mailBoxItem, new NetworkCredential(_session.User, _session.Password, _session.Domain));
								Metadata mds = RestoreManager.GetMetadataFromZip(File.OpenRead(sFilename));
								string dls = mds.GetProperty("http://schemas.microsoft.com/mapi/dlmembers");
								webdavproppatch.SetResponseXml(mailBoxItem, "dlmembers", dls);
							}
						}
						catch(Exception ex)
						{
							RestorerItemFailedEventArgs e = new RestorerItemFailedEventArgs(fileName, ex);
							OnItemFailed(e);
						}
						finally
						{
							if (objDataSource != null) System.Runtime.InteropServices.Marshal.ReleaseComObject(objDataSource);								   
						}
					}
				}
			}
			catch(Exception ex)
			{ //Fatal error
				RestorerItemFailedEventArgs e = new RestorerItemFailedEventArgs(_folderPath, ex);
				OnItemFailed(e);
			}
			finally
			{
				if(Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == conn.State) conn.Close();
				System.Runtime.InteropServices.Marshal.ReleaseComObject(conn);
			}
		}
		
		public Metadata Metadata
		{
			get
			{
				return _metadata;
			}
		}

		public bool DirectoryExist()
		{
			CDO.Folder folder = new CDO.FolderClass();
			try
			{
				folder.DataSource.Open(_folderPath, null, 
					ADODB.ConnectModeEnum.adModeRead,
					RecordCreateOptionsEnum.adFailIfNotExists,
					RecordOpenOptionsEnum.adOpenSource,
					_session.User, _session.Password);
			}
			catch(System.Runtime.InteropServices.COMException)
			{
				return false;
			}
			catch(UnauthorizedAccessException uaex)
			{
				throw new DirectoryOpenException("Failed to open directory: AccessDenied", _folderPath, uaex);
			}
			finally
			{
				System.Runtime.InteropServices.Marshal.ReleaseComObject(folder);
			}
			return true;
		}

		public void CreateDirectory()
		{
			Connection conn = new ConnectionClass();
			Record recordContainer = new RecordClass();
			
			try
			{
				conn.Provider = "ExoleDb.DataSource";
				conn.Open(_folderPath, _session.User, _session.Password, 0);

				//Open or create folder in a record object
				recordContainer.Open(_folderPath, conn, ConnectModeEnum.adModeReadWrite, 
						RecordCreateOptionsEnum.adCreateCollection,
						RecordOpenOptionsEnum.adOpenSource, null, null);
				
				//Set folder properties
				foreach(MetadataProperty prop in _metadata.Properties)
				{
					switch(prop.Name)
					{
						case "DAV:contentclass" : recordContainer.Fields["DAV:contentclass"].Value = prop.Value; break;
						case "DAV:comment" : recordContainer.Fields["DAV:comment"].Value = prop.Value; break;
						case "DAV:ishidden" : if(Convert.ToBoolean(prop.Value)) recordContainer.Fields["DAV:ishidden"].Value = true; break;
						case "http://schemas.microsoft.com/exchange/outlookfolderclass" : recordContainer.Fields[prop.Name].Value = prop.Value; break;
					}
				}
				recordContainer.Fields.Update();
			}
			catch(Exception ex)
			{
				throw new RestorerCreateDirectoryException("Failed to create MailBoxFolder", _folderPath, ex);
			}
			finally
			{
				if(Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == conn.State) conn.Close();
				if(Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == Convert.ToInt32(recordContainer.State)) recordContainer.Close();
				Marshal.ReleaseComObject(conn);
				Marshal.ReleaseComObject(recordContainer);
			}
		}
	}
}
