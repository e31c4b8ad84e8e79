// Part of the System.Management.Automation stand-in: the Exchange organisation it answers for, kept in folders
// under the folder the setting EXCHANGE_STANDIN_STORE (an environment variable) names:
//   <store>/<Server>/                       an Exchange server; server.txt in it: Version=14.3.123.4
//   <store>/<Server>/<Database>/            a mailbox database on that server
//   <store>/<Server>/<Database>/<Alias>/    a mailbox; mailbox.txt in it: Name=, ProhibitSendQuota=, ...
//   .../<Alias>/<Folder>[/<Subfolder>...]/  its mail folders
//   .../<Folder>/<message file>             a message; its Received time is the file's last write time
//   <store>/directory.txt                   the directory: OrganizationalUnit=<name> and RoleAssignment=<name> lines
// The server accepts one account: EXCHANGE_STANDIN_USER (domain\user) with EXCHANGE_STANDIN_PASSWORD. Its domain's
// directory answers LDAP where EXCHANGE_STANDIN_LDAP says (DirectoryServer.cs).
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace System.Management.Automation.StandIn
{
    internal sealed class MailboxStore
    {
        internal const string StoreSetting = "EXCHANGE_STANDIN_STORE";
        internal const string UserSetting = "EXCHANGE_STANDIN_USER";
        internal const string PasswordSetting = "EXCHANGE_STANDIN_PASSWORD";
        private const string DirectoryFile = "directory.txt";

        private MailboxStore(DirectoryInfo root)
        {
            Root = root;
        }

        internal DirectoryInfo Root { get; }

        /// <summary>The store the setting names, or null where it names none that exists.</summary>
        internal static MailboxStore Open()
        {
            string root = Environment.GetEnvironmentVariable(StoreSetting);
            return string.IsNullOrEmpty(root) || !Directory.Exists(root) ? null : new MailboxStore(new DirectoryInfo(root));
        }

        internal IEnumerable<DirectoryInfo> Servers
        {
            get { return Root.GetDirectories().OrderBy(d => d.Name, StringComparer.OrdinalIgnoreCase); }
        }

        /// <summary>The server of that name or fully qualified name.</summary>
        internal DirectoryInfo FindServer(string name)
        {
            string host = (name ?? "").Split('.')[0];
            return Servers.FirstOrDefault(d => d.Name.Equals(host, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The distinguished name of the domain of an account (example.local\user: DC=example,DC=local).</summary>
        internal static string DomainDn(string account)
        {
            return string.Join(",", (account ?? "").Split('\\')[0].Split('.').Select(p => "DC=" + p));
        }

        internal static IEnumerable<DirectoryInfo> Databases(DirectoryInfo server)
        {
            return server.GetDirectories().OrderBy(d => d.Name, StringComparer.OrdinalIgnoreCase);
        }

        internal IEnumerable<StoredMailbox> Mailboxes(DirectoryInfo server = null)
        {
            return (server == null ? Servers : new[] { server })
                .SelectMany(s => Databases(s).SelectMany(db => db.GetDirectories().OrderBy(d => d.Name, StringComparer.OrdinalIgnoreCase)
                    .Select(d => new StoredMailbox(s, db, d))));
        }

        /// <summary>The mailbox whose alias, name or user principal name is the identity.</summary>
        internal StoredMailbox FindMailbox(string identity)
        {
            return Mailboxes().FirstOrDefault(m => m.Is(identity));
        }

        internal static Dictionary<string, string> ReadProperties(string file)
        {
            Dictionary<string, string> values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (File.Exists(file))
            {
                foreach (string line in File.ReadAllLines(file))
                {
                    int eq = line.IndexOf('=');
                    if (eq > 0) values[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
                }
            }
            return values;
        }

        internal static void WriteProperties(string file, IDictionary<string, string> values)
        {
            File.WriteAllLines(file, values.Select(kv => kv.Key + "=" + kv.Value));
        }

        /// <summary>The directory's entries of one kind (OrganizationalUnit, RoleAssignment).</summary>
        internal List<string> DirectoryEntries(string kind)
        {
            string file = Path.Combine(Root.FullName, DirectoryFile);
            return (File.Exists(file) ? File.ReadAllLines(file) : new string[0])
                .Where(l => l.StartsWith(kind + "=", StringComparison.OrdinalIgnoreCase))
                .Select(l => l.Substring(kind.Length + 1).Trim()).ToList();
        }

        internal void AddDirectoryEntry(string kind, string value)
        {
            File.AppendAllText(Path.Combine(Root.FullName, DirectoryFile), kind + "=" + value + Environment.NewLine);
        }
    }

    internal sealed class StoredMailbox
    {
        internal const string PropertiesFile = "mailbox.txt";

        internal StoredMailbox(DirectoryInfo server, DirectoryInfo database, DirectoryInfo dir)
        {
            Server = server;
            Database = database;
            Dir = dir;
            Properties = MailboxStore.ReadProperties(Path.Combine(dir.FullName, PropertiesFile));
        }

        internal DirectoryInfo Server { get; }
        internal DirectoryInfo Database { get; }
        internal DirectoryInfo Dir { get; }
        internal Dictionary<string, string> Properties { get; }

        internal string Alias
        {
            get { return Dir.Name; }
        }

        internal string Name
        {
            get { return Properties.TryGetValue("Name", out string name) ? name : Alias; }
        }

        internal bool Is(string identity)
        {
            return new[] { Alias, Name, Properties.TryGetValue("UserPrincipalName", out string upn) ? upn : null }
                .Any(n => string.Equals(n, identity, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Every mail folder, by its path from the top ("Inbox/Projects").</summary>
        internal List<KeyValuePair<string, DirectoryInfo>> Folders()
        {
            List<KeyValuePair<string, DirectoryInfo>> folders = new List<KeyValuePair<string, DirectoryInfo>>();
            AddFolders(Dir, "", folders);
            return folders;
        }

        private static void AddFolders(DirectoryInfo dir, string prefix, List<KeyValuePair<string, DirectoryInfo>> folders)
        {
            foreach (DirectoryInfo sub in dir.GetDirectories().OrderBy(d => d.Name, StringComparer.OrdinalIgnoreCase))
            {
                folders.Add(new KeyValuePair<string, DirectoryInfo>(prefix + sub.Name, sub));
                AddFolders(sub, prefix + sub.Name + "/", folders);
            }
        }

        internal PSObject ToPSObject()
        {
            return new PSObject()
                .With("Name", Name)
                .With("Alias", Alias)
                .With("DisplayName", Properties.TryGetValue("DisplayName", out string display) ? display : Name)
                .With("ServerName", Server.Name.ToLowerInvariant())
                .With("Database", Database.Name)
                .With("ProhibitSendQuota", Properties.TryGetValue("ProhibitSendQuota", out string quota) ? quota : "Unlimited")
                .With("UserPrincipalName", Properties.TryGetValue("UserPrincipalName", out string upn) ? upn : null)
                .With("OrganizationalUnit", Properties.TryGetValue("OrganizationalUnit", out string ou) ? ou : null);
        }
    }
}
