// Makes the inputs of the restore program's disaster recovery ("RBRestoreControl.exe DR") and of its batch form
// ("RBRestoreControl.exe <key> true <catalog> <ini>"): a storage folder holding the client's catalog as Access
// catalogs and as SQL Server sets (SqlSets.cs), served by the backup server stand-in to an account
// (examples/WebRestoreAccount), the SQL Server stand-in's folder with its master database, the client's own catalog
// for the batch form, the key file that leads the disaster recovery to the server, and the settings the restore window
// reads; then prints what to give the program.
// Run: MONO_REGISTRY_PATH=<registry folder> mono DisasterRecoverySet.exe [work folder] [server port]
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using DataStandIn;
using DiskRestoreStorage;

namespace DisasterRecoverySet
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string work = Path.GetFullPath(args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "disaster-recovery"));
            int port = args.Length > 1 ? int.Parse(args[1]) : 2121;
            string root = Path.Combine(work, "storage"), sqlServer = Path.Combine(work, "sqlserver");
            if (Directory.Exists(root))
                Directory.Delete(root, true);
            Directory.CreateDirectory(root);
            WebAccount.Make(root, "127.0.0.1", port);
            SqlSets.Make(root);
            StorageFolder.WriteSettings(work, Path.Combine(work, "restored"));
            string settings = Path.Combine(work, "rbs_server.ini");
            File.WriteAllText(settings, WebAccount.Settings(port, root));

            Environment.SetEnvironmentVariable(Target.SqlServerFolderVariable, sqlServer);
            Database.Create("Server=(local);Database=master", true).Dispose();

            string catalog = Path.Combine(Directory.CreateDirectory(Path.Combine(work, "client")).FullName, "backup.mdb");
            File.WriteAllBytes(catalog, SqlSets.FirstCatalog(root));

            string keyFile = Directory.CreateDirectory(Path.Combine(work, "keyfile")).FullName;
            KeyFile(keyFile, port);

            Console.WriteLine("User Root Folder: " + root);
            Console.WriteLine("Encryption Key:   " + StorageFolder.Key + " (ASCII), hex " + Hex(StorageFolder.Key));
            Console.WriteLine("Server:           /usr/bin/python3 stubs/RBSServer/rbs_server.py --config " + settings);
            Console.WriteLine("Login:            " + WebAccount.User + " / " + WebAccount.Password + ", group " + WebAccount.Group + ", 127.0.0.1 port " + port);
            Console.WriteLine("Key file folder:  " + keyFile + " (recovery.dat: that server, login and key)");
            Console.WriteLine("SQL Server:       " + Target.SqlServerFolderVariable + "=" + sqlServer);
            Console.WriteLine("Batch catalog:    " + catalog);
            Console.WriteLine("Restored files go to " + Path.Combine(work, "restored"));
            return 0;
        }

        private static string Hex(string text)
        {
            return BitConverter.ToString(Encoding.ASCII.GetBytes(text)).Replace("-", "");
        }

        // recovery.dat: the server, login, key (hex) and method, encrypted as the restore program reads it without its
        // helper program (the older DES, keyed with the placeholder password the code holds).
        private static void KeyFile(string folder, int port)
        {
            byte[] settings = Encoding.ASCII.GetBytes("ServerURL=127.0.0.1\rFTPPort=" + port + "\rAuth=" + WebAccount.Group + "\rUsername=" + WebAccount.User +
                "\rPassword=" + WebAccount.Password + "\rEncryptpw=" + Hex(StorageFolder.Key) + "\rEncryptMethod=" + StorageFolder.Method);
            using (DES des = DES.Create())
            {
                des.Mode = CipherMode.ECB;
                des.Key = Encoding.ASCII.GetBytes("KEY_FILE");
                File.WriteAllBytes(Path.Combine(folder, "recovery.dat"), des.CreateEncryptor().TransformFinalBlock(settings, 0, settings.Length));
            }
        }
    }
}
