using System;
using System.IO;
using ADODB;
using CDO;
using Exchange2000.MAPI;

namespace ExchangeBackup
{
	/// <summary>
	/// Backups Exchange mailbox
	/// </summary>
	public class MailBoxBackuper : IBackuper
	{
		#region IBackuperItemFailedEvent implementation

		private BackuperItemFailedEventHandler h;

		public event BackuperItemFailedEventHandler BackupItemFailed
		{
			add
			{
				h += value;
			}
			remove
			{
				h -= value;
			}
		}

		protected void OnItemFailed(BackuperItemFailedEventArgs e)
		{
			if(h != null)
				h(this, e);
		}


		#endregion
        public MailBoxBackuper()
		{
			
		}
		/// <summary>
		/// Backup this MailBox
		/// </summary>
		/// <param name="backupItem">the source IDirectory that was returned from Exchange Server DataStore connected.</param>
		/// <param name="storePath">Store path (the destination directory), e.g. c:\public storage group, will not end with \ char</param>
		/// <param name="mode">Overwrite or Skip the backud file if it already existed in destination folder.</param>
		public void Backup(IDirectory backupItem, string storePath, BackupMode mode)
		{
			if(backupItem == null)
				throw new ArgumentNullException("backupItem");
			if (storePath == null)
				throw new ArgumentNullException("storePath");

			DirectoryInfo targetPath;
			try
			{
				targetPath = new DirectoryInfo(storePath);
			}
			catch (Exception ex)
			{
				throw new ArgumentException(storePath + " is not valid directory path", "storePath", ex);
			}
			
			try
			{
				if (!targetPath.Exists)
				{
					targetPath.Create();
				}
				else if (mode == BackupMode.Overwrite)
				{
					targetPath.Delete(true);
					targetPath.Create();
				}

				if (!File.Exists(Path.Combine(targetPath.FullName, Configuration.MetaDataFileName + ".rbexag")) || mode == BackupMode.Overwrite)
				{
					using(System.IO.Stream metadataStream = File.Create(Path.Combine(targetPath.FullName, Configuration.MetaDataFileName + ".rbexag")))
					{
						Metadata.MetadataSerializer.Serialize(metadataStream, backupItem.Metadata);
					}
				}
			}
			catch (Exception ex)
			{
				BackuperItemFailedEventArgs e = new BackuperItemFailedEventArgs(targetPath.FullName + Configuration.MetaDataFileName, ex);
				OnItemFailed(e);
			}
		}
	}
}
