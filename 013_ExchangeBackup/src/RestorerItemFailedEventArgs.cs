using System;

namespace ExchangeBackup
{

    public class RestorerItemFailedEventArgs : EventArgs
    {
        private string _itemPath;
        private Exception _ex;
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="itemPath">Backup path of failed item</param>
        /// <param name="ex">Exception thrown</param>
        public RestorerItemFailedEventArgs(string itemPath, Exception ex)
        {
            _itemPath = itemPath;
            _ex = ex;
        }

        /// <summary>
        /// Failed item path
        /// </summary>
        public string ItemPath
        {
            get
            {
                return _itemPath;
            }
        }

        public Exception Exception
        {
            get
            {
                return _ex;
            }
        }

    }
}
