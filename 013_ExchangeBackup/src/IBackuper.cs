namespace ExchangeBackup
{
	/// <summary>
	/// BackupMode - When backing up already existing backup items,
	/// this parameter specifies how this agent should handle them.
	/// </summary>
	public enum BackupMode
	{
		Append, Overwrite
	};

	public delegate void BackuperItemFailedEventHandler(object sender, BackuperItemFailedEventArgs e);

	/// <summary>
	/// Interface for backing up the data of a directory into a store path.
	/// </summary>
	public interface IBackuper
	{
		void Backup(IDirectory backupItem, string storePath, BackupMode mode);
		event BackuperItemFailedEventHandler BackupItemFailed;
	}
}
