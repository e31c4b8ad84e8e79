// Makes a backup storage folder for the restore program's disk restore (StorageFolder.cs tells its form) and the
// settings the restore window reads, then prints what to give the restore program.
// Run: MONO_REGISTRY_PATH=<registry folder> mono DiskRestoreStorage.exe [work folder]
using System;
using System.IO;

namespace DiskRestoreStorage
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string work = Path.GetFullPath(args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "disk-restore"));
            string root = Path.Combine(work, "storage");
            if (Directory.Exists(root))
                Directory.Delete(root, true);
            Directory.CreateDirectory(root);
            foreach (StorageFolder.Item item in StorageFolder.Make(root))
                Console.WriteLine("{0}  {1}  {2}  {3}\\{4}{5}", item.Stamp.ToString("yyyy-MM-dd"), StorageFolder.Sets[item.SetID - 1], item.Path,
                    item.SubFolder, item.StoreName, item.Patch == 2 ? "  (patch)" : "");
            StorageFolder.WriteSettings(work, Path.Combine(work, "restored"));
            Console.WriteLine("User Root Folder: " + root);
            Console.WriteLine("Encryption Key:   " + StorageFolder.Key + " (ASCII)");
            Console.WriteLine("Restored files go to " + Path.Combine(work, "restored"));
            return 0;
        }
    }
}
