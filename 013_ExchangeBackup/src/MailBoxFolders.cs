using System;
using System.Collections;
using CDO;
using ADODB;

namespace ExchangeBackup
{
	public class MailBoxFolders : IDirectories, System.Collections.IEnumerable
	{
		private ArrayList _items;
		private string _path;
		private Session _session;
		private IDirectory _parent;

		public MailBoxFolders(string path, Session session, IDirectory parent)
		{
			_path = path; 
			_session = session;
			_parent = parent;
		}

		public int Count
		{
			get
			{
				return 0;
			}
		}

		public IDirectory this[string path]
		{
			get
			{
				string strUrl = _path + path;
				Item itm = new ItemClass(); // create new item object
				IDataSource ds = (IDataSource) itm;
				ds.Open(strUrl, null, 
					ADODB.ConnectModeEnum.adModeRead, 
					RecordCreateOptionsEnum.adOpenIfExists,
					RecordOpenOptionsEnum.adOpenSource,
					_session.User, _session.Password); 

				//Validate the URL by calling the IsCollection property directly.
				if(itm.IsCollection == true) return new PublicFolder(strUrl, _session, _parent);
				else throw new InvalidCastException(strUrl + " is not a folder");

			}
		}

		public IDirectory Parent
		{
			get
			{
				return _parent;
			}
		}

		public System.Collections.IEnumerator GetEnumerator()
		{//Returning MailBoxFolder objects
			FillFolders();
			return _items.GetEnumerator();
		}

		private void FillFolders()
		{//This method uses ADO to enumerate through all folders in the given folder
			// create a connection
			string strPath = _path;
			// Remove the trailing "/" - otherwise ADO exception - Invalid URL format
			if(strPath.EndsWith("/")) strPath = strPath.Substring(0, strPath.Length - 1);
			
			Connection conn = new ConnectionClass();
			Recordset recordset = new RecordsetClass();
			try
			{
				conn.Provider = "ExoleDb.DataSource";
				conn.Open(strPath, _session.User, _session.Password, 0);
			
				_items = new ArrayList();

				string sSQL = "";
				sSQL += " SELECT \"DAV:href\"";
				sSQL += " FROM \"" + _path + "\"";
				sSQL += " WHERE \"DAV:isfolder\" = true";

				// use the recordset yo open with the SQL above
				recordset.Open(sSQL, conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockUnspecified, 0);

				// loop through recordset for children
				if (!recordset.EOF)
				{
					recordset.MoveFirst();
					while (!recordset.EOF)
					{
						MailBoxFolder folder = new MailBoxFolder(recordset.Fields[0].Value.ToString() + "/", _session, _parent);
						_items.Add(folder);
						recordset.MoveNext();
					}
				}
			} // try
			catch(Exception ex)
			{
				_items.Clear();
				throw new Exception(ex.ToString());
			}
			finally
			{
				if(Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == conn.State) conn.Close();
				if(Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == recordset.State) recordset.Close();
				System.Runtime.InteropServices.Marshal.ReleaseComObject(conn);
				System.Runtime.InteropServices.Marshal.ReleaseComObject(recordset);
			}
		}

	}
}
