/*
 * Builds the mailbox list from an Active Directory search under the session's directory entry,
 * wrapping each matching user's mail address in a MailBox. Every enumeration reruns the search and
 * replaces the list.
 */
using System;
using System.DirectoryServices;
using System.Collections;

namespace ExchangeBackup
{
	public class MailBoxes : IDirectories, System.Collections.IEnumerable
	{
		private ArrayList _items;
		private string _path;
		Session _session;
		private IDirectory _parent;

		public MailBoxes( Session session)
		{
			_session = session;
		}

		public IDirectory this[string path]
		{
			get
			{
				return null;
			}
		}

		public IDirectory Parent
		{
			get
			{
				return null;
			}
		}

		public System.Collections.IEnumerator GetEnumerator()
		{
			FillMailBoxes();
			return _items.GetEnumerator();
		}

		private void FillMailBoxes()
		{
			_items = new ArrayList();
			ArrayList paths = new ArrayList();

			DirectoryEntry adEntry = _session.ActiveDirectoryObject;
			DirectorySearcher adSearcher = new System.DirectoryServices.DirectorySearcher();
			adSearcher.SearchRoot = adEntry;
			// An LDAP presence test: any user object with some homeMDB value matches.
			adSearcher.Filter = "(&(objectClass=user)(homeMDB=*))";
			SearchResultCollection results = adSearcher.FindAll();	

			foreach (SearchResult sr in results)  
			{
				string path = GetProperty(sr ,"mail");
				_items.Add(new MailBox(path, _session, null));
			}
		}
		/// <summary>
		/// Returns the first value of the named attribute, or string.Empty when the result lacks
		/// it, so a user without mail still yields a MailBox with an empty path.
		/// </summary>
		private static string GetProperty( SearchResult searchResult, string PropertyName)
		{
			if ( searchResult.Properties.Contains( PropertyName ) )
			{
				return searchResult.Properties[PropertyName][0].ToString() ;
			}
			else
			{
				return string.Empty;
			}
		}


	}
}
