namespace ExchangeBackup
{
	using System.Collections;
	using System.DirectoryServices;

	/// <summary>
	/// Class to represent a Exchage AddressLists structure
	/// </summary>
	public class AddressLists : IDirectories
	{
		private ArrayList _items;
		private string _path;
		private Session _session;
		private IDirectory _parent;

		/// <summary>
		/// Create new instance of AddressLists class
		/// </summary>
		/// <param name="path">Exchange AdressLists object path</param>
		/// <param name="session">Backup session object</param>
		/// <param name="parent">parent storage object</param>
		public AddressLists(string path, Session session, IDirectory parent)
		{
			_path = path;
			_session = session;
			_parent = parent;
		}

		#region IDirectories Members

		public IDirectory this[string path]
		{
			get { return null;}
		}

		public IDirectory Parent
		{
			get { return _parent; }
		}

		#endregion

		#region IEnumerable Members

		public System.Collections.IEnumerator GetEnumerator()
		{
			FillFolders();
			return _items.GetEnumerator();
		}

		#endregion

		#region private methods

		private void FillFolders()
		{
			_items = new ArrayList();
			DirectoryEntry entry = new DirectoryEntry(_path, _session.User, _session.Password, AuthenticationTypes.Secure);

			// iterate over children of the path
			foreach (DirectoryEntry directory in entry.Children)
			{
				if ("addressBookContainer" == directory.SchemaClassName)
				{
					// only address book containers are address lists
					_items.Add(new AddressList(directory.Path, _session, _parent));
				}
			}
			entry.Close();
		}

		#endregion
	}
}
