// Example: the caller's part of the COM client that 005 was made for (the backup agent's Exchange 2010/2013
// plugin), against the Exchange stand-in on a sample site made in a folder (the argument, else a new temp folder):
// connect, list servers, mailboxes and a mailbox's folders, back up the whole mailbox and one folder (full, then
// incremental), restore a backup file into the mailbox and show what the store then holds. Then 015's jobs that
// 005 does not call: the prerequisites check with its role assignment, sharing and listing a folder on the
// server, and the bulk creation of users in an organizational unit.
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading;
using Exchange.Mailbox.Backup;
using RBExch2010;

internal static class Program
{
    private static int Main(string[] args)
    {
        string root = Path.GetFullPath(args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "RBExch2010Example." + DateTime.Now.Ticks));
        SampleSite site = new SampleSite(root);
        Console.WriteLine("Sample site: " + root);

        session s = site.Connect();
        Console.WriteLine("Exchange server: " + s.GetExchangeServers());
        Console.WriteLine("Mailboxes: " + string.Join(", ", s.GetMailBoxes("MailBoxes", "")));
        Console.WriteLine("Folders of " + SampleSite.MailboxName + ": " + string.Join(", ", s.GetMailBoxes("MailBoxes", SampleSite.MailboxName)));

        string fullBackup = null;
        foreach (string item in new[] { SampleSite.MailboxName, SampleSite.MailboxName + @"\Sent Items" })
        {
            string file = Backup(site, s, item);
            fullBackup = fullBackup ?? file;
            // The agent uploads the file and records it in the catalog: the next backup of the item is incremental.
            site.RecordBackup(@"Exchange Server\MailBoxes\" + item + @"\" + Path.GetFileName(file), s.SetID, DateTime.Now);
            site.AddMessage(item.Contains(@"\") ? "Sent Items" : "Inbox", "new-" + DateTime.Now.Ticks + ".eml", DateTime.Now);
            Thread.Sleep(1000);
            Backup(site, s, item);
        }
        if (fullBackup == null) return 1;

        Directory.Delete(Path.Combine(site.MailboxFolder, "Inbox"), true);
        Console.WriteLine("Deleted the Inbox; restoring " + Path.GetFileName(fullBackup));
        session r = site.Connect();
        r.IsRestore = true;
        r.ExchTemp = site.ExchTemp;
        string restoreItem = site.ExchTemp + @"MailBoxes\" + SampleSite.MailboxName;
        r.StartRestore(restoreItem, restoreItem, Path.GetFileName(fullBackup));
        while (r.isRestoreRunning()) Thread.Sleep(250);
        Console.WriteLine("Restore " + (r.isRestoreSucessful() ? "completed" : "failed: " + r.sessionerror()));
        foreach (string message in Directory.GetFiles(site.MailboxFolder, "*.eml", SearchOption.AllDirectories).OrderBy(m => m))
            Console.WriteLine("  in the store: " + message.Substring(site.MailboxFolder.Length + 1));

        Console.WriteLine();
        Console.WriteLine("015's own jobs:");
        RemoteExec exec = new RemoteExec(SampleSite.Server, SampleSite.User, SampleSite.Password);
        Console.WriteLine("Prerequisites met: " + exec.CheckEchangePrerequisites(Console.Out));
        string shared = Path.Combine(root, "shared");
        Directory.CreateDirectory(shared);
        File.WriteAllText(Path.Combine(shared, "readme.txt"), "shared folder");
        Console.WriteLine("ShareFolder returned " + exec.ShareFolder(shared, "Backups"));
        string unc = @"\\" + SampleSite.Server + "." + SampleSite.Domain + @"\Backups";
        foreach (BackupFile f in exec.GetDirBackupFolder(unc))
            Console.WriteLine("  " + unc + ": " + f.Name);
        UserBulkCreator bulk = new UserBulkCreator(exec);
        try
        {
            bulk.CreateOUPS("Staff", SampleSite.Domain, 2, Console.Out);
            bulk.CreateUsers("Staff", SampleSite.Domain, 2, Console.Out);
        }
        catch (Exception ex)
        {
            Console.WriteLine("Bulk creation failed: " + ex.Message);
        }
        Console.WriteLine("Mailboxes now: " + string.Join(", ", exec.GetMailboxes(SampleSite.Server).Select(m => m.Name)));
        return r.isRestoreSucessful() ? 0 : 1;
    }

    /// <summary>Backs an item up, polling the session until it is done, and shows the file it wrote.</summary>
    private static string Backup(SampleSite site, session s, string item)
    {
        string folder = site.BackupFolder(item);
        string[] before = Directory.Exists(folder) ? Directory.GetFiles(folder) : new string[0];
        s.StartBackup(item, @"Exchange Server\MailBoxes\" + item);
        while (s.isBackupRunning()) Thread.Sleep(250);
        if (!s.isBackupSuccess() || s.hasBackupErrors)
        {
            Console.WriteLine("Backup of " + item + " failed: " + s.sessionerror());
            return null;
        }
        string file = Directory.GetFiles(folder).Except(before).Single();
        Console.WriteLine("Backup of " + item + ": " + file);
        using (ZipArchive zip = new ZipArchive(File.OpenRead(file)))
            foreach (ZipArchiveEntry e in zip.Entries.Where(e => !e.FullName.EndsWith("/")))
                Console.WriteLine("  " + e.FullName + "  (received " + e.LastWriteTime.LocalDateTime + ")");
        return file;
    }
}
