using System;
using System.Collections;
using System.Runtime.InteropServices;

using CDO;
using ADODB;

namespace ExchangeBackup
{
	/// <summary>
	/// Class to represent a Exchange PublicFolders
	/// </summary>
	public class PublicFolders : IDirectories
	{
		private ArrayList _items;
		// folder path
		private string _path;
		// backup session object
		private Session _session;
		// parent
		private IDirectory _parent;

		/// <summary>
		/// Create new instance of PublicFolders
		/// </summary>
		/// <param name="path">Path of folder</param>
		/// <param name="session">Backup session</param>
		public PublicFolders(string path, Session session, IDirectory parent)
		{
			_path = path;
			_session = session;
			_parent = parent;
		}
		// facts count
		public int Count
		{
			get { return 0; }
		}
		//accessor for folder
		public IDirectory this[string path]
		{
			get 
			{
			    string p = _path + path;
				if (!p.EndsWith("/"))
				{
					p += "/";
				}
				// instance item
				IItem item = new ItemClass();
				IDataSource ds = (IDataSource)item;
				// open item
				ds.Open(p, _session.PublicFolderConnection, ADODB.ConnectModeEnum.adModeRead, ADODB.RecordCreateOptionsEnum.adFailIfNotExists, ADODB.RecordOpenOptionsEnum.adOpenSource, null, null);
				if (item.IsCollection)
				{
					return new PublicFolder(p, _session,_parent);
				}
				else
				{
					throw new InvalidCastException(p + " is not a folder");
				}
			}
		}

		public IDirectory Parent
		{
			get { return _parent; }
		}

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
			string href = _path;
			// check for / at end
			if (href.EndsWith("/"))
			{
				href = href.Substring(0, href.Length-1);
			}
			// declare connection
			ADODB.Connection connection = new ADODB.ConnectionClass(); 
			// declare recordset
			ADODB.Recordset recordset = new ADODB.RecordsetClass();
            
			try
			{
				_items = new ArrayList();
                
				// open connection
				connection.Provider = "ExoleDb.DataSource"; 
				connection.Open(href, _session.User, _session.Password, 0);
     
				// create sql string
				string sql = "";
				sql += " SELECT \"DAV:href\"";
				// add home from parameter
				sql += " FROM \"" + _path + "\"";
				sql += " WHERE \"DAV:isfolder\" = true";

				// exequte
				recordset.Open(sql, connection, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockUnspecified, 0);
				if (!recordset.EOF)
				{
					recordset.MoveFirst();
					while (!recordset.EOF)
					{
						PublicFolder folder =  new PublicFolder(recordset.Fields[0].Value.ToString() + "/" , _session, _parent);
						_items.Add(folder);
						recordset.MoveNext();
					}
				}
			}
			catch (Exception)
			{
				_items.Clear();
				throw;
			}
			finally
			{
				// close connection
				if (Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == connection.State)
					connection.Close();
				// close recordset
				if (Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == recordset.State)
					recordset.Close();
				// release connection
				Marshal.ReleaseComObject(connection);
				// release recordset
				Marshal.ReleaseComObject(recordset);
			}
		}

		#endregion
	}
}
