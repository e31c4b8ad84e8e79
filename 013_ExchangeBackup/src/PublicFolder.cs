using System;
using System.Security.Principal;
using CDO;
using ADODB;

namespace ExchangeBackup
{
	public class PublicFolder : IDirectory
	{
		private string _path;
		private string _name;
		//True if the object was opened - operations are valid only after the object is opened
		private bool _isOpened;
		private Session _session;
		//This one holds null until the Open method is called
		private CDO.IFolder _folder;
		private IDirectory _parent;
		private Metadata _metadata;

		public PublicFolder(string folderPath, Session session, IDirectory parent)
		{
			if(folderPath == null) throw new ArgumentNullException("folderPath");
			if(session == null) throw new ArgumentNullException("session");
			if(!session.IsOpened) throw new ArgumentException("Session is not opened", "session");
			if("PublicFolder" != session.GetResourceTypeByPath(folderPath)) throw new ArgumentException(folderPath + " is not a Public Folder", "folderPath");

			_path = folderPath;
			_name = _path.Split('/')[_path.Split('/').Length - 2];
			_session = session;
			_parent = parent;
		}

		public void Open()
		{
			_folder = new CDO.FolderClass();
			CDO.IDataSource ds = (CDO.IDataSource)_folder;
			try
			{
				//Note that you need to read the properties as well - because the properties doesn't exist in the DataSource.property collection unless you do a read
				_isOpened = false;
				ds.Open(_path, null, 
									ADODB.ConnectModeEnum.adModeRead,
									ADODB.RecordCreateOptionsEnum.adFailIfNotExists,
									ADODB.RecordOpenOptionsEnum.adOpenSource, 
									_session.User, _session.Password);
				FillMetadata();
				_isOpened = true;
			}
			catch(Exception ex)
			{
				throw new DirectoryOpenException("Failed to open public folder", _path, ex);
			}
			finally
			{//Release the object still - the info we need in this class should have been copied by now
				System.Runtime.InteropServices.Marshal.ReleaseComObject(_folder);
				System.Runtime.InteropServices.Marshal.ReleaseComObject(ds);
			}
		}

		public IDirectories GetDirectories()
		{
			if(!_isOpened) throw new DirectoryNotOpenException("Public folder is not opened", _path);
			return new PublicFolders(_path, _session, this);
		}

		public string Path { get { return _path; } }

		public string Name { get { return _name; } }

		public IDirectory Parent { get { return _parent; } }

		public Metadata Metadata { get { return _metadata; } }

		public Session Session { get { return _session; } }

		private void FillMetadata()
		{
			_metadata = new Metadata();

			//Parent
			if(_parent != null) _metadata.Parent = _parent.Metadata;

			//ContentType and Href
			_metadata.ContentType = "PublicFolder";
			_metadata.Href = _path.Substring(_path.ToLower().IndexOf("/public folders/") + 15); //Note that the index of "/public folders/" is increased with 15 - this is considered a bit hard coded - but is used in both here and at the restore

			//Properties
			System.Collections.ArrayList properties = new System.Collections.ArrayList();
			foreach(ADODB.Field field in _folder.Fields)
			{
				properties.Add(new MetadataProperty(field.Name, field.Value));
			}
			_metadata.Properties = (MetadataProperty[])properties.ToArray(typeof(MetadataProperty));
		}
	}
}
