namespace ExchangeBackup
{
	/// <summary>
	/// Modes for Automatic Recovery
	/// </summary>
	public enum RestoreMode
	{
		Append, Overwrite
	};

	public delegate void RestorerItemFailedEventHandler(object sender, RestorerItemFailedEventArgs e);

	/// <summary>
	/// Interface for restoring data in a content store
	/// The inteface will have multiple implementations, 
	/// eg. for restoring directories and files.
	/// </summary>
	public interface IRestorer
	{
		event RestorerItemFailedEventHandler RestoreItemFailed;
		void Restore(RestoreMode mode);
		void Init(string backupPath, Metadata metadata, Session session);
		bool DirectoryExist();
		void CreateDirectory();
		Metadata Metadata { get ;}
	}
}
