/*
 * Chooses how the restore tool starts from its command-line arguments. With no key, or a key
 * without a second argument, or a second argument of "false", it runs the key-entry form.
 * Otherwise it needs at least four arguments. It stores the key on Restore.UIControls.Manager and
 * shows the restore dialog for the file named in the third argument.
 */
using System;
using System.Windows.Forms;
using System.IO;

namespace RBRestoreControl
{
	static class Program
	{
		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		
		[STAThread]
		static void Main(string[] args)
		{
			string strEncryptionKey = null;
			bool bRun = true;
			string strPath = null;
			string strIni = null;
			int intKeyExists = 0;
			string strKeyPath = null;

			Application.EnableVisualStyles();
			Application.SetCompatibleTextRenderingDefault(false);

			strKeyPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServerConfig.ini");
			// The 1/0 flag tells frmEncryptionKey whether ServerConfig.ini sits beside the
			// executable.
			if (File.Exists(strKeyPath)) {intKeyExists = 1;} else {intKeyExists=0;}
			
			if (args.Length > 0) {
				strEncryptionKey = args[0];
				if (args.Length > 1) {
					// The comparison ignores case, so "FALSE" also selects the key form, and any
					// other value keeps batch mode.
					if(args[1].ToLower() == "false") bRun = false;
					if (bRun) {
						if(args.Length >= 4){
							strPath = args[2];
							strIni = args[3];
							// If the file does not exist, the program ends without any message.
							if(File.Exists(strPath)){
								Restore.UIControls.Manager.EncryptionKey = strEncryptionKey;
								// The path is made absolute first, so a relative path such as
								// "x\a.dat" yields its full containing folder.
								rbRestoreControl batch = new rbRestoreControl(false, strPath, Path.GetDirectoryName(Path.GetFullPath(strPath)));
								batch.ShowDialog();
							}
						}
						else{
							System.Windows.Forms.MessageBox.Show("Missing Input Parameters");
						}
					} else{
						Application.Run(new frmEncryptionKey(intKeyExists, strEncryptionKey));
					}
				} else{
					Application.Run(new frmEncryptionKey(intKeyExists, strEncryptionKey));
				}
			} else{
				Application.Run(new frmEncryptionKey(intKeyExists));
			}
		}
	}
}
