namespace ExchangeBackup
{
	/// <summary>
	/// Collection of directories/folders beneath a parent directory.
	/// </summary>
	public interface IDirectories : System.Collections.IEnumerable
	{
		/// <summary>
		/// Directory identified by its path
		/// </summary>
		IDirectory this[string path] { get; }

		/// <summary>
		/// The IDirectory object that holds these directories
		/// </summary>
		IDirectory Parent { get; }
	}
}
