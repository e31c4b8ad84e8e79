using System;
using System.Collections;
using System.Security.Principal;
using System.DirectoryServices;

namespace ExchangeBackup
{
	public class AddressList : IDirectory
	{
		private string _path, _name;
		// True if the object was opened - operations are valid only after the object is opened
		private bool _isOpened;
		private Session _session;
		//This one COULD hold a DirectoryEntry object as long as it still exists - the Open method ensures it gets null in the end
		private DirectoryEntry _addressList;
		private IDirectory _parent;
		private Metadata _metadata;

		public AddressList(string addrPath, Session session, IDirectory parent)
		{
			_path = addrPath;
			_session = session;
			_parent = parent;
			_name = _path.Substring(0, _path.IndexOf(","));
			_name = _name.Substring(10); //Remove the "CN=Global"
		}

		~AddressList() 
		{
			if(_addressList != null) _addressList.Close();
		}

		public void Open()
		{
			_isOpened = false;
			try
			{
				_addressList = new DirectoryEntry(_path, _session.User, _session.Password, AuthenticationTypes.Secure);

				//Fill the metadata
				FillMetadata();

				//Close the DirectoryEntry and clear the reference to it - so the resources are freed
				_addressList.Close();
				_addressList = null;

				_isOpened = true;
			}
			catch(Exception ex)
			{
				throw new DirectoryOpenException("Failed to open AddressList", _path, ex);
			}
		}

		public IDirectories GetDirectories()
		{
			if(!_isOpened) throw new DirectoryNotOpenException("AddressList directory is not opened", _path, null);
			return new AddressLists(_path, _session, this);
		}

		public IDirectory Parent { get { return _parent; } }

		public string Path { get { return _path; } }

		public string Name { get { return _name; } }

		public Session Session { get { return _session; } }

		public Metadata Metadata { get { return _metadata; } }

		private void FillMetadata()
		{
			_metadata = new Metadata();

			if(_parent != null) _metadata.Parent = _parent.Metadata;

			_metadata.ContentType = "AddressList";
			string href = _addressList.Path;
			href = href.Substring(7, href.Length - _session.AdressListStorePath.Length - 1);
			_metadata.Href = href;

			// Iterate through all metadata properties and add them to our own list
			ArrayList props = new ArrayList();
			foreach(String param in _addressList.Properties.PropertyNames)
			{//Copying the needed params from the DirectoryEntry
				switch(param)
				{
					case "displayName":
					case "purportedSearch":
					case "adminDescription":
					case "systemFlags" :
					case "msExchPurportedSearchUI" :
						props.Add(new MetadataProperty(param, _addressList.Properties[param].Value)); break;
				}
			}
			_metadata.Properties = (MetadataProperty[])props.ToArray(typeof(MetadataProperty));
		}
	}
}
