// Does the COM client's part for 007's clients against a running Exchange Backup Agent (default channels: ipc port
// 9999 and tcp localhost:9989): ExchangeClient opens the stand-in Exchange store, browses it, backs up a public
// folder and restores it; VssClient checks a file writer, runs a full then a differential backup and restores both.
// The agent must see the same work folder: start it with EXCHANGE_STORE_ROOT=<work>/store and
// VSS_WRITERS=<work>/VssWriters.ini (README). Run: MONO_IOMAP=all mono RemoteExchClientExample.exe [work folder]
using System;
using System.IO;
using System.Linq;
using System.Threading;
using ADODB.ExOLEDB;
using ExchangeBackupExample;
using RemoteExchClient;

namespace RemoteExchClientExample
{
    public static class Program
    {
        private const string WriterId = "5c3b0f1e-8d0a-4c57-9a4e-2f4c6d7e8a90";

        public static int Main(string[] args)
        {
            string work = Path.GetFullPath(args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "remote-exch-example"));
            SampleStore.Create(Path.Combine(work, "store"));
            string catalog = Path.Combine(work, "Backup.mdb");
            if (!File.Exists(catalog))
                DataStandIn.Catalog.CreateFile(catalog);
            return Exchange(work, catalog) && Vss(work) ? 0 : 1;
        }

        private static bool Exchange(string work, string catalog)
        {
            var exch = new ExchangeClient();
            Console.WriteLine("Exchange session connected: " + exch.CreateConn() + " " + exch.SessionError);
            exch.Open("mail.example.com", SampleStore.Domain, "administrator", "secret");
            Console.WriteLine("Opened: " + exch.isOpened + " " + exch.SessionError);
            if (!exch.isOpened)
                return false;
            foreach (string type in new[] { "MailBoxes", "Public Folders", "Address Lists" })
            {
                exch.GetChildNodes(type, "");
                Console.WriteLine("  " + type + ": " + string.Join(", ", exch.getNodeList()));
            }
            string temp = work + "\\backup\\", node = temp + "Exchange Server\\Public Folders\\Projects";
            exch.initiateBackup("Public Folders", "Projects", "", temp, node, true, 1, catalog, "");
            while (exch.isBackupRunning)
                Thread.Sleep(50);
            Console.WriteLine("Backup Public Folders\\Projects: success " + exch.isBackupSuccess + (exch.hasBackupErrors ? ", error " + exch.BackupErrorMessage : ""));
            foreach (string file in Directory.GetFiles(node.Replace('\\', '/'), "*.rbexag"))
                Console.WriteLine("  archive " + file.Substring(work.Length + 1));
            string kickoff = SampleStore.PublicStore + "/Projects/Kickoff.EML";
            FolderStore.Delete(FolderStore.Locate(kickoff));
            Console.WriteLine("Deleted Projects/Kickoff.EML; restore: " + exch.startRestore(node, false) + " " + exch.RestoreErrorMessage);
            Console.WriteLine("  Projects now holds: " + string.Join(", ", FolderStore.Children(FolderStore.Locate(SampleStore.PublicStore + "/Projects")).Select(i => i.Name)));
            return exch.isBackupSuccess && exch.isRestoreSuccess;
        }

        private static bool Vss(string work)
        {
            string data = Path.Combine(work, "data"), full = Path.Combine(work, "vss-full"), diff = Path.Combine(work, "vss-diff");
            foreach (string folder in new[] { data, full, diff })
            {
                if (Directory.Exists(folder))
                    Directory.Delete(folder, true);
                Directory.CreateDirectory(folder);
            }
            File.WriteAllText(Path.Combine(work, "VssWriters.ini"), "[" + WriterId + "]\nName=Example File Writer\nComponent=Files|Documents|" + data + "|*.txt\n");
            File.WriteAllText(Path.Combine(data, "report.txt"), "first report");
            File.WriteAllText(Path.Combine(data, "notes.txt"), "notes");

            var vss = new VssClient();
            Console.WriteLine("VSS writer " + WriterId + " available: " + vss.CheckAvailability(WriterId));
            if (!Backup(vss, full, "Full", ""))
                return false;
            File.WriteAllText(Path.Combine(data, "report.txt"), "second report");
            Console.WriteLine("Changed report.txt");
            if (!Backup(vss, diff, "Differential", vss.FullBackupStamp))
                return false;

            foreach (string file in Directory.GetFiles(data))
                File.Delete(file);
            Console.WriteLine("Deleted the writer's files; restoring the full and the differential backup");
            vss.InitializeRestore();
            vss.AddtoRestoreList(full, "Full", true, true);
            vss.AddtoRestoreList(diff, "Differential", false, true);
            bool restored = vss.PerformRestore(WriterId, new string[0]);
            Console.WriteLine("Restore: " + restored + (restored ? "" : " " + vss.GetSessionError()));
            foreach (string file in Directory.GetFiles(data))
                Console.WriteLine("  " + Path.GetFileName(file) + ": " + File.ReadAllText(file));
            return restored;
        }

        private static bool Backup(VssClient vss, string root, string type, string stamp)
        {
            vss.PerformBackup(root, type, WriterId, "", "", stamp);
            while (vss.isBackupRunning)
                Thread.Sleep(50);
            Console.WriteLine(type + " backup: success " + vss.BackupSuccess + (!vss.BackupSuccess ? " " + vss.GetSessionError() : type == "Full" ? ", stamp " + vss.FullBackupStamp : ""));
            foreach (string file in Directory.GetFiles(root))
                Console.WriteLine("  copied " + Path.GetFileName(file));
            return vss.BackupSuccess;
        }
    }
}
