/*
 * Exception for a directory-creation failure during restore, carrying the affected item path in
 * ItemPath. The message-and-path constructors set the path, and the parameterless and
 * serialization constructors leave it as the empty string. It sends no session notification.
 */
using System;
using System.Runtime.Serialization;
using Microsoft.ApplicationBlocks.ExceptionManagement;

namespace ExchangeBackup
{


    public class RestorerCreateDirectoryException : BaseApplicationException
    {
        private string _itemPath = "";
        public RestorerCreateDirectoryException()
        {
        }

        public RestorerCreateDirectoryException(string message, string itemPath) : base(message)
        {
            _itemPath = itemPath;
        }

        public RestorerCreateDirectoryException(string message, string itemPath, Exception inner) : base(message, inner)
        {
            _itemPath = itemPath;
        }

        protected RestorerCreateDirectoryException(SerializationInfo info, StreamingContext context) : base(info, context)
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
