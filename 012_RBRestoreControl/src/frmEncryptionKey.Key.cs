using Restore.UIControls;

namespace RBRestoreControl
{
	public partial class frmEncryptionKey
	{
		/// <summary>The key that opened the catalog goes on to the restore engine, which decrypts each file with it;
		/// a disk restore's root goes to the window, which restores from it.</summary>
		private static void HandOnKey(string strKey, bool bTextKey, string strRoot)
		{
			Manager.EncryptionKey = strKey;
			Manager.TextKey = bTextKey;
			Manager.UserRootFolder = strRoot;
		}
	}
}
