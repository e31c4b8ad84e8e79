/*
 * Prepares the backup folder for an address-list item and stores only the item's metadata there;
 * no contents are copied. The folder is created if missing, or deleted and recreated in Overwrite
 * mode. backupItem.Metadata is then serialized with the shared BinaryFormatter unless the metadata
 * file already exists and the mode is not Overwrite. Null arguments and invalid paths are thrown
 * to the caller. Later failures are raised as BackupItemFailed instead.
 */
using System;
using System.IO;
using Stream = System.IO.Stream;
using ADODB;
using CDO;


namespace ExchangeBackup
{
    public class AddressListBackuper : IBackuper
    {
        public event BackuperItemFailedEventHandler BackupItemFailed;
        protected void OnItemFailed(BackuperItemFailedEventArgs e)
        {
            if (BackupItemFailed != null)
                BackupItemFailed(this, e);
        }

        public void Backup(IDirectory backupItem, string storePath, BackupMode mode)
        {
            if (backupItem == null)
                throw new ArgumentNullException("backupItem");

            if (storePath == null)
                throw new ArgumentNullException("storePath");

            DirectoryInfo di;
            try
            {
                di = new DirectoryInfo(storePath);
            }
            catch (Exception exc)
            {
                // An invalid path is rethrown as ArgumentException and reaches the caller, because
                // it is raised before the try block that converts errors into events.
                throw new ArgumentException(storePath + " is not valid directory path", "storePath", exc);
            }

            try
            {
                // initialize this directory
                if (!(di.Exists))
                {
                    di.Create();
                }
                else if (mode == BackupMode.Overwrite)
                {
                    di.Delete(true);
                    di.Create();
                }

                // The file name is Configuration.MetaDataFileName plus ".rbexag", appended
                // directly to di.FullName. An append run keeps the metadata file written by the
                // first run.
                if (!File.Exists(di.FullName + Configuration.MetaDataFileName + ".rbexag") || mode == BackupMode.Overwrite)
                {
                    // save metadata
                    using (Stream fs = File.Create(di.FullName + Configuration.MetaDataFileName + ".rbexag"))
                    {
                        Metadata.MetadataSerializer.Serialize(fs, backupItem.Metadata);
                    }
                }

            }
            catch (Exception exc)
            {
                BackuperItemFailedEventArgs arg1 = new BackuperItemFailedEventArgs(backupItem.Path, exc);
                OnItemFailed(arg1);
            }
       }

    }
}
