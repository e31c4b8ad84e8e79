// Does the caller's part for 013's ExchangeBackup.Session (what the Exchange Backup Agent and the restore
// control do): opens a session on the stand-in store, lists the nodes, backs up a mailbox, a public folder
// and an address list into a folder, changes the store, then restores each and prints what changed.
// Run: MONO_IOMAP=all mono ExchangeBackupExample.exe [work folder]
using System;
using System.IO;
using System.Threading;
using ADODB.ExOLEDB;
using ExchangeBackup;
using ICSharpCode.SharpZipLib.Zip;
using WebDav;

namespace ExchangeBackupExample
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string work = Path.GetFullPath(args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "exchange-backup-example"));
            if (Directory.Exists(work)) Directory.Delete(work, true);
            SampleStore.Create(Path.Combine(work, "store"));
            string temp = work + "\\backup\\";
            string catalog = Path.Combine(work, "backup.mdb");
            DataStandIn.Catalog.CreateFile(catalog);
            using (WebDavAnswerer webDav = new WebDavAnswerer(SampleStore.Domain))
            {
                Environment.SetEnvironmentVariable(Configuration.WebDavHostVariable, webDav.Host);
                Session session = new Session();
                session.Open("mail.example.com", SampleStore.Domain, "administrator", "secret");
                Console.WriteLine("Opened: " + session.IsOpened + " " + session.SessionError);
                if (!session.IsOpened) return 1;

                foreach (string type in new[] { "MailBoxes", "Public Folders", "Address Lists" })
                {
                    session.GetChildNodes(type, "");
                    Console.WriteLine(type + ": " + string.Join(", ", session.getNodeList));
                }

                string[][] nodes =
                {
                    new[] { "MailBoxes", "jdoe@example.com" },
                    new[] { "Public Folders", "Projects" },
                    new[] { "Address Lists", "All Users" },
                };
                foreach (string[] node in nodes)
                {
                    string target = temp + "Exchange Server\\" + node[0] + "\\" + node[1];
                    session.initiateBackup(node[0], node[1], "", temp, target, true, 1, catalog, "");
                    while (session.isBackupRunning) Thread.Sleep(50);
                    Console.WriteLine("Backup " + node[0] + "\\" + node[1] + ": success " + session.isBackupSuccess
                        + (session.hasBackupErrors ? ", error " + session.BackupErrorMessage : ""));
                    foreach (string file in Directory.GetFiles(target.Replace('\\', '/'), "*.rbexag", SearchOption.AllDirectories))
                    {
                        Console.WriteLine("  archive " + file.Substring(work.Length + 1).Replace('\\', '/'));
                        using (ZipFile zip = new ZipFile(file))
                            foreach (ZipEntry entry in zip)
                                Console.WriteLine("    " + entry.Name);
                    }
                }

                Console.WriteLine("Changing the store: Inbox/Welcome.EML and Projects/Kickoff.EML deleted");
                FolderStore.Delete(FolderStore.Locate(SampleStore.Mailbox + "/Inbox/Welcome.EML"));
                FolderStore.Delete(FolderStore.Locate(SampleStore.PublicStore + "/Projects/Kickoff.EML"));
                Print("before restore");

                foreach (string[] node in nodes)
                {
                    string source = temp + "Exchange Server\\" + node[0] + "\\" + node[1];
                    bool ok = session.startRestore(source, false);
                    Console.WriteLine("Restore " + node[0] + "\\" + node[1] + ": " + ok
                        + (session.hasRestoreErrors ? ", error " + session.RestoreErrorMessage : ""));
                }
                Print("after restore");
            }
            return 0;
        }

        private static void Print(string when)
        {
            Console.WriteLine("Store items " + when + ":");
            foreach (string folder in new[] { SampleStore.Mailbox + "/Inbox", SampleStore.Mailbox + "/Contacts", SampleStore.PublicStore + "/Projects" })
                foreach (StoreLocation item in FolderStore.Children(FolderStore.Locate(folder)))
                {
                    PropertyBag props = FolderStore.ReadAll(item, true);
                    object members = props.Get(FolderStore.DlMembers);
                    Console.WriteLine("  " + item.Url.Substring(FolderStore.UrlPrefix.Length) + "  subject: " + props.Get("urn:schemas:httpmail:subject")
                        + (members is byte[][] ? "  list members: " + ((byte[][])members).Length : ""));
                }
        }
    }
}
