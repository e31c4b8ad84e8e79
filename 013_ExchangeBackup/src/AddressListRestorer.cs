/*
 * Restores an address-list directory object from backup metadata into an LDAP directory, using the
 * session's credentials. Init must run first, because every other member reads the session and
 * metadata it stores. CreateDirectory adds the object as a new addressBookContainer. Restore finds
 * an existing object and overwrites its attributes. Both split Href into the object's name and its
 * parent path in the same way, and wrap any failure in RestorerCreateDirectoryException.
 */
using System;
using System.DirectoryServices;
namespace ExchangeBackup
{
	/// <summary>
	/// Summary description for AddressListRestorer.
	/// </summary>
	public class AddressListRestorer : IRestorer
	{
		private Session _session;
		private Metadata _metadata;
		private string _BackupPath;


		public AddressListRestorer()
		{
		}

		public event RestorerItemFailedEventHandler RestoreItemFailed;

		public void Restore(RestoreMode mode)
		{
			string cn = "";
			string AddressListStorePath = "";
			DirectoryEntry BackupStore;
			DirectoryEntry BackupAddressList;
			try
			{				
				if (_metadata.Href.IndexOf(",")>0)
				{
					cn = _metadata.Href.Substring(0,_metadata.Href.IndexOf(","));
					AddressListStorePath = _metadata.Href.Substring(_metadata.Href.IndexOf(",")+1);
					AddressListStorePath = "LDAP://" + AddressListStorePath + "," + _session.AdressListStorePath.Substring(7);
				}
				else
				{
					cn = _metadata.Href;
					AddressListStorePath = _session.AdressListStorePath;
				}
				
				BackupStore = new DirectoryEntry(AddressListStorePath, _session.User, _session.Password);
				// Find throws when the child does not exist, so a missing object ends in the catch
				// block.
				BackupAddressList = BackupStore.Children.Find(cn);
				
				// Only these four attributes are written back; any other stored property is
				// ignored.
				foreach(MetadataProperty property in _metadata.Properties)
				{
					switch(property.Name)
					{
						case "displayName":
						case "purportedSearch":
						case "adminDescription":
						case "msExchPurportedSearchUI":
						BackupAddressList.Properties[property.Name].Value = property.Value;
						break;
					}
				}
				BackupAddressList.CommitChanges();
				BackupAddressList.Close();
			}
			catch(Exception e)
			{
				throw new RestorerCreateDirectoryException("Failed to create AddressList", _metadata.Href, e);
			}
		}

		public void Init(string backupPath, Metadata metadata, Session session)
		{
			_session = session;
			_metadata = metadata;
			_BackupPath = backupPath;
		}

		public bool DirectoryExist()
		{			
			// The whole Href is joined to the session store path without its seven-character
			// prefix, so no split is needed here.
			string path = String.Format("LDAP://{0},{1}", _metadata.Href, _session.AdressListStorePath.Substring(7));
			return DirectoryEntry.Exists(path);
		}

		public void CreateDirectory()
		{
			string cn = "";
			string AddressListStorePath = "";
			DirectoryEntry BackupStore;
			DirectoryEntry BackupAddressList;
			try
			{				
				if (_metadata.Href.IndexOf(",")>0)
				{
					cn = _metadata.Href.Substring(0,_metadata.Href.IndexOf(","));
					AddressListStorePath = _metadata.Href.Substring(_metadata.Href.IndexOf(",")+1);
					AddressListStorePath = "LDAP://" + AddressListStorePath + "," + _session.AdressListStorePath.Substring(7);
				}
				else
				{
					cn = _metadata.Href;
					AddressListStorePath = _session.AdressListStorePath;
				}
				
				BackupStore = new DirectoryEntry(AddressListStorePath, _session.User, _session.Password);
				BackupAddressList = BackupStore.Children.Add(cn, "addressBookContainer");
				
				foreach(MetadataProperty property in _metadata.Properties)
				{
					switch(property.Name)
					{
						case "displayName":
						case "purportedSearch":
						case "adminDescription":
						// Unlike Restore, systemFlags is also written when the object is first
						// created.
						case "systemFlags":
						case "msExchPurportedSearchUI":
						BackupAddressList.Properties[property.Name].Value = property.Value;
						break;
					}
				}
				BackupAddressList.CommitChanges();
				BackupAddressList.Close();
				BackupStore.Close();
			}
			catch(Exception e)
			{
				throw new RestorerCreateDirectoryException("Failed to create AddressList", _metadata.Href, e);
			}
		}

		#region IRestorer Members

		public Metadata Metadata
		{
			get
			{
				return _metadata;
			}
		}

		
		#endregion
	}
}
