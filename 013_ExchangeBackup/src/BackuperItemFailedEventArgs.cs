/*
 * Event data pairing an item's path with the exception raised for it; both are set once and
 * read-only.
 */
using System;

namespace ExchangeBackup
{
	public class BackuperItemFailedEventArgs : EventArgs
	{
		private string _itemPath;
		private Exception _ex;

		public BackuperItemFailedEventArgs(string itemPath, Exception ex)
		{
			_itemPath = itemPath;
			_ex = ex;
		}

		public string ItemPath { get { return _itemPath; } }

		public Exception Exception { get { return _ex; } }
	}
}
