// Makes a backup server account for a web restore (WebAccount.cs tells its form), the server stand-in's settings for it
// and the settings the restore window reads, then prints how to start the server and what to give the restore program.
// Run: MONO_REGISTRY_PATH=<registry folder> mono WebRestoreAccount.exe [work folder] [port]
using System;
using System.IO;

namespace DiskRestoreStorage
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string work = Path.GetFullPath(args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "web-restore"));
            int port = args.Length > 1 ? int.Parse(args[1]) : 2121;
            string root = Path.Combine(work, "storage");
            if (Directory.Exists(root))
                Directory.Delete(root, true);
            Directory.CreateDirectory(root);
            WebAccount.Make(root, "127.0.0.1", port);
            string settings = Path.Combine(work, "rbs_server.ini");
            File.WriteAllText(settings, WebAccount.Settings(port, root));
            StorageFolder.WriteSettings(work, Path.Combine(work, "restored"));
            Console.WriteLine("Server:  /usr/bin/python3 stubs/RBSServer/rbs_server.py --config " + settings);
            Console.WriteLine("Login:   " + WebAccount.User + " / " + WebAccount.Password);
            Console.WriteLine("Advanced: Server Address 127.0.0.1, Server Port " + port);
            Console.WriteLine("Encryption Key: " + StorageFolder.Key + " (ASCII)");
            Console.WriteLine("Restored files go to " + Path.Combine(work, "restored"));
            return 0;
        }
    }
}
