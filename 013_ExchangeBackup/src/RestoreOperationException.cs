/*
 * Restore-failure exception carrying the failed item's path in ItemPath. The message-and-path
 * constructors also pass path and message to restoreErrorNotify on a Session created for each
 * instance. The other constructors leave ItemPath empty.
 */
using System;
using System.Runtime.Serialization;
using Microsoft.ApplicationBlocks.ExceptionManagement;

namespace ExchangeBackup
{


	public class RestoreOperationException : BaseApplicationException
	{
        private Session sess = new Session();
        private string _itemPath = "";

        public RestoreOperationException()
		{
		}

        public RestoreOperationException(string message, string itemPath) : base(message)
	    {
            _itemPath = itemPath;
            // Notification happens during construction, so creating the exception reports the
            // error even if it is never thrown.
            sess.restoreErrorNotify(itemPath, message);
        }

        public RestoreOperationException(string message, string itemPath, Exception inner) : base(message, inner)
        {
            _itemPath = itemPath;
            sess.restoreErrorNotify(itemPath, message);
        }

        protected RestoreOperationException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }

        public new string ItemPath
        {
            get
            {
                return _itemPath;
            }
        }


    }
}
