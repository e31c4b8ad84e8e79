/*
 * Defines the exception raised for backup failures. Besides the message and an optional inner
 * exception, it carries the path of the item being processed.
 */
using System;
using Microsoft.ApplicationBlocks.ExceptionManagement;

namespace ExchangeBackup
{
	#region Backup Operation Exceptions

	/// <summary>
	/// Short description of BackupOperationException.
	/// </summary>
	public class BackupOperationException : Microsoft.ApplicationBlocks.ExceptionManagement.BaseApplicationException
	{
		private string _itemPath = "";
		public BackupOperationException()
		{			
		}

		public BackupOperationException(string message, string itemPath) : base(message)
		{
			_itemPath = itemPath;
		}

		public BackupOperationException(string message, string itemPath, Exception inner) : base(message, inner)
		{
			_itemPath = itemPath;
		}

		/// <summary>
		/// An exception built by this constructor or the parameterless one reports an empty
		/// ItemPath, because _itemPath keeps its default.
		/// </summary>
		protected BackupOperationException(System.Runtime.Serialization.SerializationInfo info, 
		   System.Runtime.Serialization.StreamingContext context) : base (info, context)
		{
		}

		public string	ItemPath	{ get { return _itemPath; }}
	}
	#endregion

}
