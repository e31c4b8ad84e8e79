namespace ExchangeBackup
{
	/// <summary>
	/// Represents a directory/folder in a store.
	/// </summary>
	public interface IDirectory
	{
		/// <summary>
		/// Opens a folder in the store.
		/// </summary>
		void Open();

		/// <summary>
		/// Retrives all directories/folders beneath this folder
		/// </summary>
		/// <returns>A collection of IDirectory objects.</returns>
		IDirectories GetDirectories();

		/// <summary>
		/// The IDirectory object for the parent directory maybe null
		/// </summary>
		IDirectory Parent	{ get; }

		/// <summary>
		/// Path, or "URL" for the folder
		/// </summary>
		string		Path	{ get; }

		/// <summary>
		/// Simple name of the directory
		/// </summary>
		string      Name	{ get; }

		/// <summary>
		/// Session object 
		/// </summary>
		Session		Session	{ get; }

		/// <summary>
		/// Metadata
		/// </summary>
		Metadata	Metadata{ get; }
	}
}
