namespace RBRestoreControl
{
	/// <summary>The backup server address and port the wizard and its Advanced dialog (frmServer) hand each other.</summary>
	public static class General
	{
		public static string FTPURL;
		public static string FTPPort;
	}
}
