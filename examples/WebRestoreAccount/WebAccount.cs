// Makes a backup server account for the restore program's web restore: the storage folder (StorageFolder.cs) whose
// catalog's Preferences hold the login and the server list the restore window connects to, and the settings of the
// backup server stand-in (stubs/RBSServer/rbs_server.py) serving it to the account's login.
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

namespace DiskRestoreStorage
{
    public static class WebAccount
    {
        public const string User = "ann", Password = "pw-0ne", Group = "Group1";

        /// <summary>The server stand-in's settings: listening on 127.0.0.1:port (0: a free port), the login on root.</summary>
        public static string Settings(int port, string root)
        {
            return "[server]\nhost = 127.0.0.1\nport = " + port + "\n\n[account:" + User + "]\npassword = " + Password + "\ngroup = " + Group + "\nroot = " + root + "\n";
        }

        /// <summary>Writes the storage folder under root; servers is the restore window's list ("host:port;host:port", or a host with port).</summary>
        public static List<StorageFolder.Item> Make(string root, string servers, int port)
        {
            return StorageFolder.Make(root, db => db.Execute("UPDATE Preferences SET FTPLogin = ?, FTPPassword = ?, Authentication = ?, ServerURL = ?, FTPPort = ?",
                Hidden(User), Hidden(Password), Hidden(Group), Hidden(servers), port.ToString()));
        }

        // A Preferences value as the client keeps it: the hex of its DES-ECB encryption, with the key the code holds.
        private static string Hidden(string value)
        {
            using (DES des = DES.Create())
            {
                des.Mode = CipherMode.ECB;
                des.Padding = PaddingMode.PKCS7;
                des.Key = Encoding.ASCII.GetBytes("YOUR_KEY");
                byte[] plain = Encoding.ASCII.GetBytes(value);
                return BitConverter.ToString(des.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).Replace("-", "");
            }
        }
    }
}
