using System;
using System.Collections;
using System.DirectoryServices;

namespace ExchangeBackup
{
	/// <summary>
	/// A user's mailbox: the directory user (found by its e-mail address) and the mailbox's root in
	/// the store (file://./backofficestorage/{domain}/MBX/{alias}/), whose folders are MailBoxFolders.
	/// </summary>
	public class MailBox : IDirectory
	{
		private string _mail;
		private string _path;
		private string _href;
		private bool _isOpened;
		private Session _session;
		private IDirectory _parent;
		private Metadata _metadata;

		public MailBox(string mail, Session session, IDirectory parent)
		{
			if(mail == null) throw new ArgumentNullException("mail");
			if(session == null) throw new ArgumentNullException("session");
			if(!session.IsOpened) throw new ArgumentException("Session is not opened", "session");

			_mail = mail;
			_session = session;
			_parent = parent;
			int at = mail.IndexOf("@");
			string alias = at < 0 ? mail : mail.Substring(0, at);
			string domain = at < 0 ? session.Domain : mail.Substring(at + 1);
			_path = "file://./backofficestorage/" + domain + "/MBX/" + alias + "/";
			// the restorers read a mailbox of the session's domain by its alias, any other by alias@domain
			_href = String.Compare(domain, session.Domain, true) == 0 ? alias : alias + "@" + domain;
		}

		public void Open()
		{
			_isOpened = false;
			CDO.IFolder folder = new CDO.FolderClass();
			try
			{
				DirectorySearcher search = new DirectorySearcher();
				search.SearchRoot = _session.ActiveDirectoryObject;
				search.Filter = string.Format("(&(objectClass=user)(mail={0}))", _mail);
				SearchResult user = search.FindOne();
				if(user == null)
					throw new ArgumentException("No directory user has the address " + _mail);

				folder.DataSource.Open(_path, null, ADODB.ConnectModeEnum.adModeRead, ADODB.RecordCreateOptionsEnum.adFailIfNotExists,
					ADODB.RecordOpenOptionsEnum.adOpenSource, _session.User, _session.Password);

				FillMetadata(user);
				_isOpened = true;
			}
			catch(Exception ex)
			{
				throw new DirectoryOpenException("Failed to open mailbox", _path, ex);
			}
			finally
			{
				System.Runtime.InteropServices.Marshal.ReleaseComObject(folder);
			}
		}

		public IDirectories GetDirectories()
		{
			if(!_isOpened) throw new DirectoryNotOpenException("Mailbox is not opened", _path);
			return new MailBoxFolders(_path, _session, this);
		}

		public string Path { get { return _path; } }
		public string Name { get { return _mail; } }
		public IDirectory Parent { get { return _parent; } }
		public Session Session { get { return _session; } }
		public Metadata Metadata { get { return _metadata; } }

		private void FillMetadata(SearchResult user)
		{
			_metadata = new Metadata();
			if(_parent != null) _metadata.Parent = _parent.Metadata;
			_metadata.ContentType = "MailBox";
			_metadata.Href = _href;

			// the user's attributes that a restore needs to find or re-create the mailbox
			ArrayList props = new ArrayList();
			foreach(string name in new string[] { "name", "displayName", "mail", "mailNickname", "sAMAccountName" })
			{
				if(user.Properties.Contains(name))
					props.Add(new MetadataProperty(name, user.Properties[name][0]));
			}
			if(user.Properties.Contains("displayName"))
				_metadata.DisplayName = user.Properties["displayName"][0].ToString();
			_metadata.Properties = (MetadataProperty[])props.ToArray(typeof(MetadataProperty));
		}
	}
}
