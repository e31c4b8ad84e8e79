// The machine 005 runs on, made in one folder for the example and the tests: the registry (MONO_REGISTRY_PATH),
// the client's catalog (backup.mdb, through the database stand-in) with its temp folder, and an Exchange 2010
// organisation for the System.Management.Automation stand-in: its settings (store folder, the accepted account, the
// address of its domain controller on this machine) and a store with server EXCH01, database "Mailbox Database 01" and the mailboxes "John Smith" (jsmith, with
// Inbox and Sent Items) and the discovery mailbox every Exchange organisation holds.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using DataStandIn;
using Microsoft.Win32;
using RBExch2010;

public sealed class SampleSite
{
    public const string Server = "EXCH01";
    public const string Domain = "example.local";
    public const string User = Domain + @"\backupadmin";
    public const string Password = "Exch-2010-pw";
    public const string MailboxName = "John Smith";
    public const string Database = "Mailbox Database 01";
    private int m_Stores;

    /// <param name="root">an empty folder; must be made before anything in this process reads the registry</param>
    public SampleSite(string root)
    {
        Root = root;
        Directory.CreateDirectory(root);
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(root, "registry"));
        Environment.SetEnvironmentVariable("EXCHANGE_STANDIN_USER", User);
        Environment.SetEnvironmentVariable("EXCHANGE_STANDIN_PASSWORD", Password);
        TcpListener free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        Environment.SetEnvironmentVariable("EXCHANGE_STANDIN_LDAP", "127.0.0.1:" + ((IPEndPoint)free.LocalEndpoint).Port);
        free.Stop();

        string client = Path.Combine(root, "client");
        string temp = Path.Combine(root, "temp");
        Directory.CreateDirectory(client);
        Directory.CreateDirectory(Path.Combine(temp, "Exchange Server"));
        CatalogPath = Path.Combine(client, "backup.mdb");
        Catalog.CreateFile(CatalogPath);
        using (Database db = DataStandIn.Database.Open("Data Source=" + CatalogPath))
            db.Execute("UPDATE Preferences SET TempPath = ?", temp);
        Registry.LocalMachine.CreateSubKey(@"SOFTWARE\FennoVik, Inc.\Remote Backup\Settings").SetValue("ClientDB", client);
        Registry.LocalMachine.CreateSubKey(@"SOFTWARE\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server").SetValue("ExcludeItems", "");
        ExchTemp = temp + @"\Exchange Server\";
        NewStore();
    }

    public string Root { get; }
    public string CatalogPath { get; }

    /// <summary>The client's Exchange temp folder, as DBModule.GetTempPath gives it (the share ExchTemp).</summary>
    public string ExchTemp { get; }

    /// <summary>The current store's folder for John Smith's mailbox.</summary>
    public string MailboxFolder { get; private set; }

    /// <summary>A new store (the settings point the stand-in at it) holding the sample organisation.</summary>
    public void NewStore()
    {
        string store = Path.Combine(Root, "store" + (++m_Stores));
        string server = Path.Combine(store, Server);
        Directory.CreateDirectory(server);
        File.WriteAllText(Path.Combine(server, "server.txt"), "Version=14.3.123.4" + Environment.NewLine);
        string discovery = Path.Combine(server, Database, "DiscoverySearchMailbox{D919BA05-46A6-415f-80AD-7E09334BB852}");
        Directory.CreateDirectory(discovery);
        File.WriteAllText(Path.Combine(discovery, "mailbox.txt"), "Name=DiscoverySearchMailbox {D919BA05-46A6-415f-80AD-7E09334BB852}" + Environment.NewLine);
        MailboxFolder = Path.Combine(server, Database, "jsmith");
        Directory.CreateDirectory(MailboxFolder);
        File.WriteAllText(Path.Combine(MailboxFolder, "mailbox.txt"), "Name=" + MailboxName + Environment.NewLine);
        AddMessage("Inbox", "budget.eml", DateTime.Now.AddDays(-20));
        AddMessage("Inbox", "meeting.eml", DateTime.Now.AddDays(-1));
        AddMessage("Sent Items", "reply.eml", DateTime.Now.AddDays(-2));
        Environment.SetEnvironmentVariable("EXCHANGE_STANDIN_STORE", store);
    }

    /// <summary>A message file in a mail folder of John Smith's mailbox, received at that time.</summary>
    public string AddMessage(string folder, string name, DateTime received)
    {
        string path = Path.Combine(MailboxFolder, folder, name);
        Directory.CreateDirectory(Path.GetDirectoryName(path));
        File.WriteAllText(path, "Subject: " + Path.GetFileNameWithoutExtension(name) + "\r\n\r\n" + folder + "\r\n");
        File.SetLastWriteTime(path, received);
        return path;
    }

    /// <summary>A session set up as its COM client sets it, connected (GetExchangeServers opens the remote shell).</summary>
    public session Connect(string password = Password)
    {
        session s = new session
        {
            ExchServerName = Server,
            ExchUsername = User,
            ExchPassword = password,
            SessionLog = Path.Combine(Root, "session.log"),
            BackupLog = Path.Combine(Root, "backup.log"),
            RestoreLog = Path.Combine(Root, "restore.log"),
            LogLevel = 3,
        };
        s.GetExchangeServers();
        return s;
    }

    /// <summary>The backup agent's part after an upload: the file's row in the catalog, which makes the next backup
    /// of that item incremental from this time.</summary>
    public void RecordBackup(string catalogFilename, long setId, DateTime when)
    {
        using (Database db = DataStandIn.Database.Open("Data Source=" + CatalogPath))
            db.Execute("INSERT INTO Catalog (Filename, SetNameID, TrfResult, DateStamp) VALUES (?, ?, 0, ?)", catalogFilename, setId, when);
    }

    /// <summary>Where a backup of an item (mailbox or mailbox\folder) lands on this machine.</summary>
    public string BackupFolder(string item)
    {
        return Path.Combine(ExchTemp.Replace('\\', '/'), "MailBoxes", item.Replace('\\', '/'));
    }
}
