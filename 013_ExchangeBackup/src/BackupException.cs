/*
 * Application exception type deriving from the Exception Management Application Block base, with
 * the usual four constructors, the protected one used for deserialization.
 */
using System;
using System.Runtime.Serialization;

namespace ExchangeBackup
{
	public class BackupException : Microsoft.ApplicationBlocks.ExceptionManagement.BaseApplicationException
	{
		public BackupException() : base() { }
		public BackupException(string message) : base(message) { }
		public BackupException(string message, Exception inner) : base(message, inner) { }
		protected BackupException(SerializationInfo info, StreamingContext context) : base(info, context) { }	
	}
}
