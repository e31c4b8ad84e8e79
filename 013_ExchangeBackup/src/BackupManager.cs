using System;
using System.Collections;
using System.IO;
using System.Web;
using CDO;
using Exchange2000.MAPI;
using ADODB;
using ICSharpCode.SharpZipLib.Checksum;
using ICSharpCode.SharpZipLib.Tar;
using ICSharpCode.SharpZipLib.Zip;
using Xceed.FileSystem;
using Xceed.Zip;
namespace ExchangeBackup
{
	/// <summary>
	/// Summary description for BackupManager.
	/// </summary>
	public class BackupManager
	{
		#region Backuper Event Firing
		
		private BackuperItemFailedEventHandler itemFailedHandler;
        static Xceed.Zip.ZipEvents ze = new Xceed.Zip.ZipEvents();
		public BackupManager()
		{
			itemFailedHandler = new BackuperItemFailedEventHandler(backuper_BackupItemFailed);
			ze.ItemException += new ItemExceptionEventHandler(ze_ItemException);
			ze.ByteProgression += new ByteProgressionEventHandler(ze_ByteProgression);
		}
		#endregion

		#region Global variable
		public static string bkTime
		{
			set
			{
				_bkTime = value;
			}
			get
			{
				return _bkTime;
			}
		}
		private BackuperItemFailedEventHandler backupItemFailed;
		public event BackuperItemFailedEventHandler BackupItemFailed
		{
			add
			{
				backupItemFailed += value;
			}
			remove
			{
				backupItemFailed -= value;
			}
		}
		private bool userCancel;

		public static string TempPath
		{
			set
			{
				_TempPath = value;
			}
			get
			{
				return _TempPath;
			}
		}
		public static long SetID
		{
			set
			{
				_SetID = value;
			}
			get
			{
				return _SetID;
			}
		}
		public static  int ZipMaxLimit
		{
			set
			{
				ZipLimit = value;
			}
			get
			{
				return ZipLimit;
			}
		}

		private DateTime queryDtTime;

		private string _vdObjectStr = "";

		public static string ClientDB
		{
			set
			{
				_ClientDB = value;
			}
			get
			{
				return _ClientDB;
			}
		}

		public static string ExcludeList
		{
			set
			{
				_excludeList = value;
			}
			get
			{
				return _excludeList;
			}
		} 
		public static  int IncrementScanLimit
		{
			set
			{
				IncLimit = value;
			}
			get
			{
				return IncLimit;
			}
		}
		public static string BackupInfo
		{
			get
			{
				return _bInformation;
			}
			set
			{
				_bInformation = value;
			}
		}
		
		#endregion 

		#region Methods



		/// <summary>
		/// recursively backs up backupİtem
		/// </summary>
		/// <param name="backupPath">first level root path ,e.g. c:\public storage group</param>
		/// <param name="backupItem">object item to backup</param>
		public void Backup(string backupPath, IDirectory backupItem, BackupMode mode, string BackupType)
		{
			this.userCancel = false;
			BackupRecursiveProc(backupPath, backupItem, mode,BackupType);
		}
		private void BackupRecursiveProc(string currentLevelPath, IDirectory backupItem, BackupMode mode, string BackupType)
		{
			try
			{
				string newLevelPath = currentLevelPath + backupItem.Name + @"\";
				//backupPath  root target path,e.g. root target path:test backup,test backup\testbackup\public storage group

				backupItem.Open();
				IBackuper backuper = GetBackuper(backupItem.Metadata);
				backuper.BackupItemFailed += this.itemFailedHandler;
				backuper.Backup(backupItem, newLevelPath, mode);
				backuper.BackupItemFailed -= this.itemFailedHandler;

				if(BackupType == "All")
				{
					
					IDirectories subDirs = backupItem.GetDirectories();
					foreach(IDirectory subDir in subDirs)
					{
						BackupRecursiveProc(newLevelPath, subDir, mode,BackupType);
					}
				}
			}
			catch(Exception exp)
			{
				OnItemFailed(new BackuperItemFailedEventArgs(currentLevelPath + backupItem.Name, exp));
			}
		}

		/// <summary>
		/// recursively backs up backupİtem
		/// not using Metadata to detect if sub-folder are to be added.
		/// </summary>
		/// <param name="backupPath">first level root path ,e.g. c:\public storage group</param>
		/// <param name="backupItem">object item to backup</param>
		public void ExBackup(string backupPath, IDirectory backupItem, BackupMode mode)
		{
			string rootPath = "";
			this.userCancel = false;		//reset flag
			rootPath = backupItem.Name ;     //initialize the ProgressbarRoot
			ExBackupRecursiveProc(backupPath, backupItem, mode,rootPath,"");
		}
		private void ExBackupRecursiveProc(string currentLevelPath, IDirectory backupItem, BackupMode mode,string rootPath ,string SubPath)
		{
            try
            {
			//if not excluded

			    int count = 1;	

			    if(!isExcluded(backupItem) )
			    {
				    //assign to update the progressbar's text
				    backupItem.Session.CBackupObject = rootPath;
				    
				    //assign to SubObjectCount for progressbar
				    backupItem.Session.SubObjectCount = 1d;		//always have 1 sub-folder under current obj
				    backupItem.Session.SubObjectDoneCount = 0d;
				    backupItem.Session.LongItemCount = 0;
				    

				    //Assign next Level's path
				    string newLevelPath = AppendBS(currentLevelPath);

				    backupItem.Open();

				    //Retrieve the number of subfolder within object
				    IDirectories subDirs = backupItem.GetDirectories();
				    IEnumerator dirsEnumerator = subDirs.GetEnumerator();
				    //If progressBar has not been initialized yet
				    if (backupItem.Session.ObjectSet == 0)
				    {
					    while(dirsEnumerator.MoveNext())
					    {
						    count++;
					    }

					    //reset the counter
					    dirsEnumerator.Reset();

					    //accumulate toatl number of objects.
					    backupItem.Session.ObjectCount = backupItem.Session.ObjectCount + (double)(count );

					    //prevent this condition from being called again
					    backupItem.Session.ObjectSet = 2;
				    }  
				    
				    IBackuper backuper = GetBackuper(backupItem.Metadata);
				    backuper.BackupItemFailed += this.itemFailedHandler;
                    backuper.Backup(backupItem, newLevelPath, mode);
				    backuper.BackupItemFailed -= this.itemFailedHandler;

				    CommitZipFile(newLevelPath, backupItem.Name , true, 1 );

				    //SubObjectDoneCount = 1 because after this object is finished executing this methods
				    //its DONE with a subobject's tasks
				    if(backupItem.Session.SubObjectDoneCount == 0)
					    backupItem.Session.SubObjectDoneCount = 1;

				    //if the running object is the same with previoius, dont update
				    if(backupItem.Session.ObjectSet == 2)
				    {
					    if (backupItem.Session.ObjectDoneCount == 0)
						    backupItem.Session.ObjectDoneCount = backupItem.Session.ObjectDoneCount+1;

					    if(!(_vdObjectStr.IndexOf(SubPath) >= 0))
					    {
						    backupItem.Session.ObjectDoneCount = backupItem.Session.ObjectDoneCount+1;
						    _vdObjectStr = SubPath;
					    }
				    }

				    //Now call on its sub-folders, when call comes around, 
				    //SubObjectDoneCount is reset to zero because it needs to read
				    //its sub-folders.
				    //Before finishing, the SubObjectDoneCount =1 to say that its done with
				    //its children with all of their own subfolder.
				    while(dirsEnumerator.MoveNext())
				    {
					    backupItem.Session.LongItemCount = 0;
					    IDirectory subDir	= dirsEnumerator.Current as IDirectory;
					    ExBackupRecursiveProc(AppendBS(newLevelPath) + subDir.Name, subDir, mode,AppendBS(rootPath) + subDir.Name ,AppendBS(SubPath) + subDir.Name);
				    }
			    }
            }catch(System.Exception exp){
                                BackuperItemFailedEventArgs ex1 = new BackuperItemFailedEventArgs(rootPath, exp);
                                OnItemFailed(ex1);
			}
		}
		protected void OnItemFailed(BackuperItemFailedEventArgs e)
		{
			if (backupItemFailed != null)
				backupItemFailed(this, e);
		}

		private void backuper_BackupItemFailed(object sender, BackuperItemFailedEventArgs e)
		{
			OnItemFailed(e);
		}
		#endregion

		#region Static methods

		private static IBackuper GetBackuper(Metadata metadata)
		{
			IBackuper backuper = null;
			switch(metadata.ContentType)
			{
				case "PublicFolder":
					backuper = new PublicFolderBackuper();
					break;
				case "MailBox":
					backuper = new MailBoxBackuper();
					break;
				case "MailBoxFolder":
					backuper = new MailBoxFolderBackuper();
					break;
				case "AddressList":
					backuper = new AddressListBackuper();
					break;
			}

			return backuper;
		}

		/// <summary>
		/// Backup an item into destination stream, the output is in .zip format which contains the encoded item itself and
		/// the metadata of that item.
		/// </summary>
		/// <param name="item">item to backup</param>
		/// <param name="contentClass">e.g. urn:content-classes:mailmessage</param>
		/// <param name="mapiClass">e.g. IPM.Note.SMIME</param>
		/// <param name="itemFields">if null, will retrieve all http fields.</param>
		/// <param name="destination">Destination stream. Will not close the stream</param>
		public static void BackupItem(CDO.IItem item, string contentClass, string mapiClass, ADODB.Fields itemFields, System.IO.Stream destination, Session session)
		{
			if(item == null)
				throw new ArgumentNullException("item");

			if(item.IsCollection)
				throw new ArgumentException("Cannot be a collection",  "item");

			if(destination == null)
				throw new ArgumentNullException("destination");

			string href = item.DataSource.SourceURL;
			string displayName = item.DisplayName;
			ZipConstants.DefaultCodePage=866;
			try
			{
				Metadata metadata = new Metadata();//Set up the properties list
				ArrayList MetadataPropertyArray = new ArrayList();
				DateTime ModifiedDate = DateTime.Now;

				metadata.ContentClass = contentClass;
				metadata.MapiClass = mapiClass;

				if(itemFields != null)
				{
					int c = 0;
					foreach(Field field in itemFields)
					{
						if(c++ < 2)			// skip DAV:href and outlookmessageclass
							continue;

						if(field.Value != DBNull.Value)
                        {
                            MetadataPropertyArray.Add(new MetadataProperty(field.Name, field.Value));
                        }
                    }

                    //If minimal fetch
                    //Get the remaining properties
                    if (c == 2)
                    {
                        foreach (Field field in item.Fields)
                        {
							if (field.Name != "http://schemas.microsoft.com/exchange/outlookmessageclass" &&
								field.Name != "DAV:contentclass")
								MetadataPropertyArray.Add(new MetadataProperty(field.Name, field.Value));
						}
					}
				}
				else
				{
					ArrayList FieldList;
					FieldList = GetItemFields(item, contentClass);
					MetadataPropertyArray.AddRange(FieldList);
				}

				if (contentClass == "urn:content-classes:group") 
				{
					//Use WebDavClient
					System.Net.NetworkCredential cred = new System.Net.NetworkCredential(session.User,session.Password,session.Domain);
					WebDavProp WebDav = new WebDavProp("",cred);
					string dlmembers = WebDav.GetResponseXml(item.DisplayName,item.ParentURL,"dlmembers");
					MetadataPropertyArray.Add(new MetadataProperty("http://schemas.microsoft.com/mapi/dlmembers",dlmembers));
				}

				metadata.Properties = (MetadataProperty[])MetadataPropertyArray.ToArray(typeof(MetadataProperty));

				MemoryStream ms = new MemoryStream();

				//Write the metadata into the Memory Stream
    			Metadata.MetadataSerializer.Serialize(ms,metadata);
				ms.Capacity = Convert.ToInt32(ms.Length);

				//SharpZipLib zipstream to return
				ZipOutputStream zos = new ZipOutputStream(destination);
				zos.IsStreamOwner = false;
				zos.SetLevel(6);

				//Create and copy the source item into the new stream
				ADODB.Stream itemStream = (ADODB.Stream)item.GetStream();
				byte[] buffer = (byte[])itemStream.Read(itemStream.Size);
				Crc32 crc = new Crc32();
				ZipEntry entry = new ZipEntry(displayName);		//All we really need to create a ZipEntry

				entry.DateTime = ModifiedDate;
				entry.Size = (long)buffer.Length;
				crc.Reset();
				crc.Update(buffer);
				entry.Crc = crc.Value;
				zos.PutNextEntry(entry);
				zos.Write(buffer,0,buffer.Length);

				//Write the Metadata
				entry = new ZipEntry(Configuration.MetaDataFileName);
				buffer = ms.GetBuffer();
				entry.DateTime = DateTime.Now;
				entry.Size = (long)buffer.Length;
				crc.Reset();
				crc.Update(buffer);
				entry.Crc = crc.Value;
				zos.PutNextEntry(entry);
				zos.Write(buffer,0,buffer.Length);
				zos.Finish();
				zos.Close();
			}
			catch(Exception ex)
			{
				throw new BackupOperationException("Failed to backup item:" + ex.Message, href, ex);
			}
		}
		public static bool initiateDBConn()
		{
			//This method would initiate new Connection to database
			bool retValue;
			
			string strCon;
			strCon = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + ClientDB;
			try 
			{
				aConnection.Open(strCon,"","",0);	//Open New Connection
				retValue = true;
			}
			catch(Exception)
			{
				retValue = false;
			}
			return (retValue);
		}
		public static bool closeDBConn()
		{
			bool retValue;

			try 
			{
				if (aConnection.State != ((int) ObjectStateEnum.adStateClosed))
				{
					aConnection.Close();	//Close current connection
				}
				retValue = true;
			}

			catch(Exception)
			{
				retValue = false;
			}
			return (retValue);
		}
		public static string unAppendBS(string strName)
		{
			//Check if last character is '\\', remove it if it is
			string retStr;
			if (strName.LastIndexOf(@"\") == (strName.Length - 1))
				retStr =  strName.Substring(0,strName.Length - 1);
			else
				retStr = strName;
			return retStr;
		}

		public static string AppendBS(string strName)
		{
			//Check if last character is '\\', Append if it is not
			string retStr;
			if (strName.LastIndexOf(@"\") == (strName.Length - 1))
				retStr =  strName;
			else
				retStr = strName + @"\";
			return retStr;
		}
		public static string verifyItem(string itemName)
		{
			//search for the itemname from db, if exist, return the last backup datetime, if not, return null.
			string searchInfo =null;
			string tempInfo = "";
			int counter = 0;
			int nLimit = 0;
			ADODB.Recordset rstSet = new Recordset();
			string strChkName = "";
			string strSQL = "";

			nLimit = IncrementScanLimit;
		
			strChkName = unAppendBS(itemName.Replace(_TempPath,""));

			tempInfo = "Search for previous records: " + strChkName;
            try
            {
                BackupManager.initiateDBConn();
                strSQL = "select * from [Catalog] where File=\"" + strChkName.Replace("\"", "\"\"") + "\" AND SetNameID=" + _SetID + " AND TrfResult=0 AND Filename NOT LIKE '%.EML.item.rbexag' ORDER BY DateStamp DESC";
                rstSet.Open(strSQL, aConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockUnspecified, 0);
                while (!rstSet.EOF)	//if its empty, move on to methods that prepare for full backup of the file...
                {
                    counter++;
                    if (nLimit == counter)
                        break;
                    string tmp = GetDateFromFile(rstSet.Fields[8].Value.ToString());
                    if (tmp != null)
                    {
                        searchInfo = tmp;	//get the last backup date time stamp
                        break;
                    }
                    else
                    {
                        rstSet.MoveNext();
                    }
                }
                rstSet.Close();		//closing the connection,
                aConnection.Close();
            }

            catch (System.Exception exp)
            {
                searchInfo = null;
                upSess.backupErrorNotify(strChkName, "Failed to read last successful backup datetime stamp, " + exp.Message);
            }
			if (searchInfo == null) 
			{
				tempInfo += " BType: Full";
			}
			else
			{
				tempInfo += " BType: Incremental(email/items after " + searchInfo + ")";
			}

			_bInformation = tempInfo;
			return (searchInfo);
        }
	

		
		private static ArrayList GetItemFields(CDO.IItem item, string contentClass)
		{
			string[] MapiProps = null;
			switch(contentClass)
			{
				case "urn:content-classes:activity":
					MapiProps = MAPIProperties.Journal.Properties;
					break;
				case "urn:content-classes:task":
					MapiProps = MAPIProperties.Task.Properties;
					break;
				case "urn:content-classes:note":
					MapiProps = MAPIProperties.Note.Properties;
					break;
				default:
				ArrayList propertyCollection;
				propertyCollection = new ArrayList();

                foreach (Field field in item.Fields)
                {
									
							propertyCollection.Add(new MetadataProperty( field.Name, field.Value));
						}

						return propertyCollection;
			}

			return GetMapiItemProperties(item, MapiProps);
		}

	
		private static ArrayList GetMapiItemProperties(CDO.IItem item, string[] MapiProps)
		{
			ADODB.Recordset aRs = new Recordset();
			string strSQL = "";
			ArrayList propertyCollection;

			propertyCollection = new ArrayList();

			strSQL += "SELECT ";
			strSQL += "\"" + string.Join(@""", """, MapiProps) + @"""";

			strSQL += " FROM \"" + item.ParentURL + "\"";
			strSQL += " WHERE \"DAV:displayname\"='" + item.DisplayName.Replace("'", "''") + "'";

			aRs.Open(strSQL, item.DataSource.ActiveConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, 0);

			aRs.MoveFirst();
			if(!aRs.EOF)
			{
				foreach(Field field in aRs.Fields)
				{
					if(field.Value != DBNull.Value)
						propertyCollection.Add(new MetadataProperty(field.Name, field.Value));
				}
			}
			aRs.Close();
			System.Runtime.InteropServices.Marshal.ReleaseComObject(aRs);
			return propertyCollection;
		}


		/// <summary>
		/// Return the query string used to get the message properties inside a folder for backup
		/// </summary>
		/// <param name="folderPath"></param>
		/// <param name="contentClass"></param>
		/// <param name="minMessage">If true will get the minumum properties (href,outlookmessageclass,msg stream) about message,
		/// otherwise get more about it for meta-data.</param>
		/// <returns>String that represent the SQL statement.</returns>
		public static string GetFolderQuery(string folderPath, string contentClass, bool minMessage, string strQryTime)
		{
			string[] MapiProps =  MAPIProperties.GetPropertiesByContentClass(contentClass, minMessage);
			string strSQL = "";

			strSQL += " SELECT \"DAV:href\", \"http://schemas.microsoft.com/exchange/outlookmessageclass\"";

			if(MapiProps != null)
				strSQL += ", \"" + String.Join(@""", """, MapiProps) + "\"";

			strSQL += " FROM \"" + folderPath + "\"";

			strSQL += " WHERE \"DAV:isfolder\" = False AND \"DAV:ishidden\" = False";

			if(strQryTime != null)
				strSQL += " AND \"urn:schemas:httpmail:datereceived\" >= CAST(\"" + strQryTime + "\" as 'dateTime')";

			strSQL += " AND \"DAV:contentclass\" = '" + contentClass + "'";

			if(contentClass == "urn:content-classes:appointment")
				strSQL += " AND \"urn:schemas:calendar:instancetype\" < 2";
			return strSQL;
			
		}
		#endregion

		static string  MakeISODate(DateTime dt)
		{
			string isoDate;
			// Pattern = 2003-12-08T01:00:13.000Z
			isoDate = dt.ToString("s");
			isoDate += "Z";
			return isoDate;
		}
		private static string  MakeISODate(string dt)
		{
            string isoDate = dt;
            isoDate += "Z";
            return isoDate;
        }

		/// <summary>
		/// This function would search  the exclution list, to see if the folder in question is to be excluded.
		/// </summary>
		/// <param name="backupItem"></param>
		/// <returns></returns>
		private bool isExcluded(IDirectory backupItem)
		{
			bool retVal = false;
			if(backupItem.ToString() == "ExchangeBackup.MailBoxFolder")
			{
				if(backupItem.Parent.ToString() == "ExchangeBackup.MailBox")
				{
					foreach (string x in _excludeList.Split((char) ':'))
					{
						if (x == backupItem.Name) {
							retVal = true;
							break;
						}
					}
				}
			}
			else if((backupItem.ToString() == "ExchangeBackup.MailBox") || (backupItem.ToString() == "ExchangeBackup.PublicFolder"))
			{
				foreach (string x in _excludeList.Split((char) ':'))
				{
					if (x == backupItem.Name) {
						retVal = true;
						break;
					}
				}
			}
			if (!retVal)
			{
				string strExPath = null;
				try
				{
					if (backupItem.Path != null) 
					{
						if (backupItem.Path.IndexOf("MBX",0)>0)
						{
							strExPath = backupItem.Path.Substring(backupItem.Path.IndexOf("MBX",0),backupItem.Path.Length - backupItem.Path.IndexOf("MBX",0)-1);
						} 
						else if (backupItem.Path.IndexOf("public folders",0)>0) 
						{
							strExPath = backupItem.Path.Substring(backupItem.Path.IndexOf("public folders",0),backupItem.Path.Length - backupItem.Path.IndexOf("public folders",0)-1);
						}
						if (strExPath !=null) 
						{
							foreach (string strExUPath in _excludeList.Split((char) ':'))
							{
								if (strExUPath.ToLower() == strExPath.ToLower()) {
									retVal = true;
									break;
								}
							}
						}
					}
				} // End of Try
				catch(Exception)
				{
					
				}

			}
			return retVal;
		}
		/// <summary>
		/// This function would compress all the .rbexag in the defined folder, then compress archives from these small .rbexag archives to a
		/// larger archive. Each files is deleted after it was added to the larger archive.
		/// A maximum size of archive created was set to prevent out of memory.
		/// </summary>
		/// <param name="strPath">String containing the output folder</param>
		/// <param name="addDate">Boolen to indicate if date is to be added to the filename.</param>
		private static void CommitZipFile(string strPath, string strItem,bool addDate, int Count)
		{
			string strZipFile = "";
			int cnt = 0;
			bool Continue = false;

			if (addDate) 
			{
				if (_bkTime == null) 
				{
					_bkTime = DateTime.Now.ToString();
				}
				strZipFile = strZipFile + "@" + MakeISODate(Convert.ToDateTime(_bkTime)).Replace("-","&#45");

				DateTime tempdt = Convert.ToDateTime(MakeISODate(Convert.ToDateTime(_bkTime)));
				strZipFile = strZipFile.Replace(":","&#58");
			}

			string archiveFilePath = strPath + strItem + Count + strZipFile +".rbexag";
			DiskFile archiveFile = new DiskFile(strPath + strItem + Count + strZipFile +".rbexag");
			Xceed.Zip.ZipArchive zipArchive = new ZipArchive(archiveFile);
			try
			{
				zipArchive.BeginUpdate(ze, null);
				ArrayList copiedFiles = new ArrayList();
				string[] itemList = Directory.GetFiles(strPath,"*.rbexag");
				foreach(string itemPath in itemList)
				{
					try
					{
						if (cnt < ZipLimit) 
						{
							if (!(itemPath.IndexOf(strZipFile) >= 0)) 
							{
								DiskFile itemFile = new DiskFile(itemPath);
								itemFile.CopyTo(ze, null, zipArchive, true);
								cnt = cnt + 1;
								copiedFiles.Add(itemPath);
							} 

						}
						else
						{
							Continue = true;
							break;
						}
					}
					catch(Exception exp)
					{
						upSess.backupErrorNotify(itemPath,"Failed to Update item to the backuplist :" + exp.Message);
					}
				}
				zipArchive.EndUpdate(ze, null);
				foreach(string copiedPath in copiedFiles)
				{
					try
					{
						new DiskFile(copiedPath).Delete();
					}
					catch(Exception exp)
					{
						upSess.backupErrorNotify(copiedPath,"Failed to remove item after archiving :" + exp.Message);
					}
				}
				if (Continue) 
				{
					CommitZipFile(strPath, strItem, addDate, Count + 1);
				}
			}
			catch(Exception exp)
			{
				upSess.backupErrorNotify(zipArchive.Name,"Error in updating ZipFile: " + exp.Message);
				File.Delete(archiveFilePath);
			}
			_bkTime = null;
		}
		public static string GetDateFromFile(string strFile)
		{
			string strRetString = null;
			string strTemp = strFile.Substring(strFile.LastIndexOf("\\")+1);
			string strTemp2 = strTemp.Substring(strTemp.LastIndexOf("@") + 1);
			string strTemp3 = strTemp2.Replace(".rbexag","");
			if (strTemp3.IndexOf("&#45") >= 0 & strTemp3.IndexOf("&#58") >= 0)
			{
				string strTemp4 = strTemp3.Replace("&#45","-");
				strRetString = strTemp4.Replace("&#58",":");
				try
				{
					System.DateTime dt = Convert.ToDateTime(strRetString);
				}
				catch(Exception)
				{
					strRetString = null;
				}
			}
			else 
			{
				strRetString = null;
			}
			return strRetString;
		}


		private static string _ClientDB = "";
		private static string _TempPath = "";
		private static string _excludeList = "";
		private static string _bInformation = "";
		private static int ZipLimit = 1000;
		private static int IncLimit = 0;

		private static Session upSess = new Session();
		//for query result
		private static Connection aConnection = new Connection();
		private static string _bkTime;
		private static long _SetID;

		#region Events
		private static void ze_ItemException(object sender, ItemExceptionEventArgs e)
		{
			upSess.backupErrorNotify(e.CurrentItem.Name.ToString(), e.Exception.Message);
		}
		private static void ze_ByteProgression(object sender, ByteProgressionEventArgs e)
		{
		}
		#endregion



	}
}
