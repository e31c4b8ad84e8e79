/*
 * Represents an Exchange mailbox folder, opened read-only through CDO with the session's
 * credentials. The constructor checks the path and the session. Open loads the folder and copies
 * what later callers need into a Metadata object, then releases the COM objects. GetDirectories
 * works only after a successful Open, and it passes this folder to its children as their parent,
 * so each child's metadata links to this one's.
 */
using System;

namespace ExchangeBackup
{
	/// <summary>
	/// Short description of MailBoxFolder.
	/// </summary>
	public class MailBoxFolder : IDirectory
	{
		private string _path;
		private string _name;
		private bool   _isOpened;
		private Session _session;
		
		private CDO.IFolder _folder;
		
		private IDirectory _parent;
		private Metadata _metadata;

						
		public MailBoxFolder(string folderPath, Session session, IDirectory parent)
		{
			if(folderPath == null)
				throw new ArgumentNullException("folderPath");
			if(session == null)
				throw new ArgumentNullException("session");
			if(!session.IsOpened)
				throw new ArgumentException("Session is not opened", "session");
			if("MailBoxFolder" != session.GetResourceTypeByPath(folderPath))
				throw new ArgumentException(folderPath + " is not a MailBox Folder", "folderPath");

			_path = folderPath;
			string[] a = _path.Split('/');
			// The path must end with '/'. For ".../Inbox/", the last split element is empty and
			// the one before it, "Inbox", becomes the name.
			_name = a[a.Length-2];
			_session = session;
			_parent = parent;			
		}

		#region IDirectory Members

		public void Open()
		{	
			_folder = new CDO.FolderClass();
			CDO.IDataSource ds = (CDO.IDataSource)_folder;
		
			_isOpened = false;

			try
			{
				ds.Open(_path, null, ADODB.ConnectModeEnum.adModeRead, ADODB.RecordCreateOptionsEnum.adFailIfNotExists, ADODB.RecordOpenOptionsEnum.adOpenSource, _session.User, _session.Password);
				
				// Metadata must be read here, while the COM folder is still live. The finally
				// block releases it, so _folder cannot be used after Open returns.
				FillMetadata();

				_isOpened = true;
			}
			catch(Exception e)
			{
				throw new DirectoryOpenException("Failed to open mailbox folder", _path, e);
			}
			finally
			{
				System.Runtime.InteropServices.Marshal.ReleaseComObject(_folder);
				System.Runtime.InteropServices.Marshal.ReleaseComObject(ds);
			}
		}

		public IDirectories GetDirectories()
		{
			if(!_isOpened)
				throw new DirectoryNotOpenException("Mailbox folder is not opened", _path);
			return new MailBoxFolders(_path, _session, this);
		}

		public string Path			{ get { return _path; }}
		public string Name			{ get { return _name; }}
		public IDirectory Parent	{ get { return _parent; }}			
		public Session Session		{ get { return _session; }}
		public Metadata Metadata	{ get { return _metadata; }}

		#endregion
		private void FillMetadata()
		{
			_metadata = new Metadata();
			if(_parent != null)
			{
				_metadata.Parent = _parent.Metadata;
			}
			
			_metadata.ContentType = "MailBoxFolder";
			_metadata.DisplayName = _folder.DisplayName;
			string[] a = _path.Split('/');
			if(String.Compare(a[4], _session.Domain, true) != 0)
			{
				a[6] = a[6] + "@" + a[4];
				_metadata.Href = "/" + String.Join("/", a, 6, a.Length-6);				
			}
			else
			{
				_metadata.Href = _path.Substring(_path.IndexOf("/MBX/")+4);
			}

			System.Collections.ArrayList propList = new System.Collections.ArrayList();
			bool write;
			// Only these four fields are kept as properties, each value stored as a string. The
			// folder-class and content-class fields are also copied to their own Metadata members.
			foreach(ADODB.Field rs in _folder.Fields)
			{
				write = false;
				switch(rs.Name)
				{
					case "http://schemas.microsoft.com/exchange/outlookfolderclass":						
						write = true;		
						_metadata.MapiClass = rs.Value.ToString();
						break;
					case "DAV:contentclass":
						write = true;
						_metadata.ContentClass = rs.Value.ToString();
						break;
					case "DAV:ishidden":						
					case "DAV:comment":
						write = true;
						break;					
				}
				if(write)
				{
					propList.Add(new MetadataProperty(rs.Name, rs.Value.ToString()));
				}
			}
			_metadata.Properties = (MetadataProperty[])propList.ToArray(typeof(MetadataProperty));

		}
	}
}
