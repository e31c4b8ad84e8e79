// Part of the System.Management.Automation stand-in: the Exchange server (and its Windows host) at the far end of
// a remote runspace. It takes the account in its settings (MailboxStore.cs), and answers the command text 015
// sends from the mailbox store: the Exchange shell's cmdlets on the Microsoft.Exchange endpoint, the host's
// (Get-ChildItem, modules, snap-ins, the AD module, WMI Win32_Share) on the Microsoft.PowerShell endpoint, where
// Exchange's cmdlets come with the Exchange snap-in. Errors go to the error stream as PowerShell writes them.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Management.Automation.Remoting;
using System.Management.Automation.Runspaces;
using System.Runtime.InteropServices;
using System.Security;
using System.Text.RegularExpressions;

namespace System.Management.Automation.StandIn
{
    internal sealed class ExchangeHost
    {
        private const string ExchangeSnapIn = "Microsoft.Exchange.Management.PowerShell.E2010";
        private const string ActiveDirectoryModule = "ActiveDirectory";
        private const string OrganizationalUnit = "OrganizationalUnit";
        private const string RoleAssignment = "RoleAssignment";
        private static readonly Regex s_WmiCall = new Regex(@"^\(\[WMICLASS\]\s*[""'](\w+)[""']\)\.(\w+)\((.*)\)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex s_Assignment = new Regex(@"^\$(\w+)\s*=\s*(.+)$", RegexOptions.Singleline);
        private static readonly Regex s_Member = new Regex(@"^\((.+)\)\.(\w+)$", RegexOptions.Singleline);
        private static readonly Regex s_NameFilter = new Regex(@"^\s*Name\s+-(like|eq)\s+[""'](.*)[""']\s*$", RegexOptions.IgnoreCase);

        private readonly MailboxStore m_Store;
        private readonly string m_ComputerName;
        private readonly string m_DomainDn;
        private readonly bool m_ExchangeShell;
        private bool m_SnapIn;
        private readonly HashSet<string> m_Modules = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, object> m_Variables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        private readonly Cmdlet[] m_Cmdlets;

        private ExchangeHost(MailboxStore store, WSManConnectionInfo info)
        {
            m_Store = store;
            m_ComputerName = info.ComputerName;
            m_ExchangeShell = (info.ShellUri ?? "").EndsWith("Microsoft.Exchange", StringComparison.OrdinalIgnoreCase);
            m_DomainDn = MailboxStore.DomainDn(info.Credential.UserName);
            m_Cmdlets = new[]
            {
                new Cmdlet("Get-ExchangeServer", true, "Identity", "", "", b => GetExchangeServer(b["Identity"])),
                new Cmdlet("Get-MailboxDatabase", true, "Identity", "Server", "", b => GetMailboxDatabase(b["Identity"], b["Server"])),
                new Cmdlet("Get-Mailbox", true, "Identity", "Server ResultSize", "", b => GetMailbox(b["Identity"], b["Server"])),
                new Cmdlet("Get-MailboxFolderStatistics", true, "Identity", "", "", b => GetMailboxFolderStatistics(b["Identity"])),
                new Cmdlet("New-MailboxExportRequest", true, "", "Mailbox FilePath IncludeFolders ExcludeFolders ContentFilter Name", "", b => MailboxRequest.Create(true, m_Store, b)),
                new Cmdlet("Get-MailboxExportRequest", true, "Identity", "", "", b => MailboxRequest.Get(true, b["Identity"])),
                new Cmdlet("Remove-MailboxExportRequest", true, "Identity", "", "Confirm", b => MailboxRequest.Remove(true, b["Identity"])),
                new Cmdlet("New-MailboxImportRequest", true, "", "Mailbox FilePath Name", "", b => MailboxRequest.Create(false, m_Store, b)),
                new Cmdlet("Get-MailboxImportRequest", true, "Identity", "", "", b => MailboxRequest.Get(false, b["Identity"])),
                new Cmdlet("Remove-MailboxImportRequest", true, "Identity", "", "Confirm", b => MailboxRequest.Remove(false, b["Identity"])),
                new Cmdlet("Get-ManagementRoleAssignment", true, "Identity", "", "", b => GetManagementRoleAssignment(b["Identity"])),
                new Cmdlet("New-ManagementRoleAssignment", true, "", "Role User", "", b => NewManagementRoleAssignment(b["Role"], b["User"])),
                new Cmdlet("New-Mailbox", true, "", "UserPrincipalName Alias Database Name OrganizationalUnit Password FirstName LastName DisplayName ResetPasswordOnNextLogon", "", NewMailbox),
                new Cmdlet("Get-ChildItem", false, "Path", "", "", b => GetChildItem(b["Path"])),
                new Cmdlet("ImportSystemModules", false, "", "", "", b => ImportModule(ActiveDirectoryModule)),
                new Cmdlet("Import-Module", false, "Name", "", "", b => ImportModule(b["Name"])),
                new Cmdlet("Get-Module", false, "Name", "", "ListAvailable", b => m_Modules.Where(n => b["Name"] == null || n.Equals(b["Name"], StringComparison.OrdinalIgnoreCase)).Select(n => new PSObject().With("Name", n)).ToList()),
                new Cmdlet("Add-PSSnapin", false, "Name", "", "", b => AddSnapIn(b["Name"])),
                new Cmdlet("ConvertTo-SecureString", false, "String", "", "AsPlainText Force", b => new[] { new PSObject(Secure(b["String"] ?? "")) }),
                new Cmdlet("Get-ADOrganizationalUnit", false, "", "Filter SearchScope SearchBase", "", b => GetOrganizationalUnit(b["Filter"])),
                new Cmdlet("New-ADOrganizationalUnit", false, "Name", "Path", "", b => NewOrganizationalUnit(b["Name"])),
            };
        }

        internal static ExchangeHost Connect(WSManConnectionInfo info)
        {
            string failed = "Connecting to remote server " + info.ComputerName + " failed with the following error message : ";
            MailboxStore store = MailboxStore.Open();
            if (store == null || store.FindServer(info.ComputerName) == null)
                throw new PSRemotingTransportException(failed + "The WinRM client cannot process the request because the server name cannot be resolved.");
            string user = Environment.GetEnvironmentVariable(MailboxStore.UserSetting);
            string password = Environment.GetEnvironmentVariable(MailboxStore.PasswordSetting);
            if (info.Credential == null || string.IsNullOrEmpty(user) || !user.Equals(info.Credential.UserName, StringComparison.OrdinalIgnoreCase)
                || Plain(info.Credential.Password) != (password ?? ""))
                throw new PSRemotingTransportException(failed + "Access is denied.");
            DirectoryServer.EnsureStarted();
            return new ExchangeHost(store, info);
        }

        private static string Plain(SecureString secure)
        {
            IntPtr p = Marshal.SecureStringToGlobalAllocUnicode(secure);
            try { return Marshal.PtrToStringUni(p); }
            finally { Marshal.ZeroFreeGlobalAllocUnicode(p); }
        }

        private static SecureString Secure(string plain)
        {
            SecureString secure = new SecureString();
            foreach (char c in plain) secure.AppendChar(c);
            return secure;
        }

        internal void Run(string script, Collection<PSObject> output, PSDataCollection<ErrorRecord> errors)
        {
            try
            {
                foreach (PSObject o in Evaluate(script.Trim())) output.Add(o);
            }
            catch (CmdletException ex)
            {
                errors.Add(new ErrorRecord(ex, ex.Reason, ex.Category, script));
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
            {
                errors.Add(new ErrorRecord(ex, ex.GetType().Name, ErrorCategory.WriteError, script));
            }
        }

        private object Variable(string name)
        {
            return m_Variables.TryGetValue(name, out object value) ? value : null;
        }

        private List<PSObject> Evaluate(string text)
        {
            Match m = s_WmiCall.Match(text);
            if (m.Success) return WmiMethod(m.Groups[1].Value, m.Groups[2].Value, CommandLine.Arguments(m.Groups[3].Value, Variable));
            m = s_Assignment.Match(text);
            if (m.Success)
            {
                List<PSObject> value = Evaluate(m.Groups[2].Value.Trim());
                m_Variables[m.Groups[1].Value] = value.Count == 1 ? value[0] : (object)value.ToArray();
                return new List<PSObject>();
            }
            m = s_Member.Match(text);
            if (m.Success)
            {
                string member = m.Groups[2].Value;
                return Evaluate(m.Groups[1].Value).Select(o => o.Members[member]?.Value).Where(v => v != null)
                    .Select(v => v as PSObject ?? new PSObject(v)).ToList();
            }
            List<Token> tokens = CommandLine.Tokenize(text, Variable, out string name);
            Cmdlet cmdlet = m_Cmdlets.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)
                && (c.Exchange ? m_ExchangeShell || m_SnapIn : !m_ExchangeShell));
            if (cmdlet == null)
                throw new CmdletException("The term '" + name + "' is not recognized as the name of a cmdlet, function, script file, or operable program.",
                    "CommandNotFoundException", ErrorCategory.ObjectNotFound);
            return cmdlet.Run(cmdlet.Bind(tokens)).ToList();
        }

        private DirectoryInfo Server(string identity)
        {
            DirectoryInfo server = m_Store.FindServer(identity);
            if (server == null) throw CmdletException.NotFound(identity, m_ComputerName);
            return server;
        }

        private IEnumerable<PSObject> GetExchangeServer(string identity)
        {
            foreach (DirectoryInfo server in identity == null ? m_Store.Servers : new[] { Server(identity) })
            {
                string version;
                MailboxStore.ReadProperties(Path.Combine(server.FullName, "server.txt")).TryGetValue("Version", out version);
                int[] v = (version ?? "").Split('.').Select(p => int.TryParse(p, out int n) ? n : 0).Concat(new int[4]).Take(4).ToArray();
                PSObject versionObject = version == null ? null : new PSObject("Version " + v[0] + "." + v[1] + " (Build " + v[2] + "." + v[3] + ")")
                    .With("Major", v[0]).With("Minor", v[1]).With("Build", v[2]).With("Revision", v[3]);
                yield return new PSObject().With("Name", server.Name).With("Fqdn", server.Name.ToLowerInvariant() + "." + m_DomainDn.Replace("DC=", "").Replace(",", "."))
                    .With("AdminDisplayVersion", versionObject);
            }
        }

        private IEnumerable<PSObject> GetMailboxDatabase(string identity, string server)
        {
            List<PSObject> found = (server == null ? m_Store.Servers : new[] { Server(server) })
                .SelectMany(s => MailboxStore.Databases(s).Select(db => new PSObject().With("Name", db.Name).With("Server", s.Name)))
                .Where(db => identity == null || identity.Equals((string)db.Members["Name"].Value, StringComparison.OrdinalIgnoreCase)).ToList();
            if (identity != null && found.Count == 0) throw CmdletException.NotFound(identity, m_ComputerName);
            return found;
        }

        private StoredMailbox Mailbox(string identity)
        {
            StoredMailbox mailbox = m_Store.FindMailbox(identity);
            if (mailbox == null) throw CmdletException.NotFound(identity, m_ComputerName);
            return mailbox;
        }

        private IEnumerable<PSObject> GetMailbox(string identity, string server)
        {
            if (identity != null) return new[] { Mailbox(identity).ToPSObject() };
            return m_Store.Mailboxes(server == null ? null : Server(server)).Select(mb => mb.ToPSObject()).ToList();
        }

        private IEnumerable<PSObject> GetMailboxFolderStatistics(string identity)
        {
            StoredMailbox mailbox = Mailbox(identity);
            return mailbox.Folders().Select(f =>
            {
                FileInfo[] items = f.Value.GetFiles();
                long size = items.Sum(i => i.Exists ? i.Length : 0);
                return new PSObject().With("Name", f.Value.Name).With("FolderPath", "/" + f.Key).With("Identity", mailbox.Alias + "\\" + f.Key)
                    .With("ItemsInFolder", items.Length.ToString(CultureInfo.InvariantCulture))
                    .With("FolderSize", size + " B (" + size.ToString("N0", CultureInfo.InvariantCulture) + " bytes)");
            }).ToList();
        }

        private IEnumerable<PSObject> GetManagementRoleAssignment(string identity)
        {
            List<string> found = m_Store.DirectoryEntries(RoleAssignment).Where(n => identity == null || n.Equals(identity, StringComparison.OrdinalIgnoreCase)).ToList();
            if (identity != null && found.Count == 0) throw CmdletException.NotFound(identity, m_ComputerName);
            return found.Select(RoleAssignmentObject).ToList();
        }

        private static PSObject RoleAssignmentObject(string name)
        {
            int dash = name.LastIndexOf('-');
            return new PSObject().With("Name", name).With("Identity", name)
                .With("Role", dash > 0 ? name.Substring(0, dash) : name).With("RoleAssigneeName", dash > 0 ? name.Substring(dash + 1) : null);
        }

        private IEnumerable<PSObject> NewManagementRoleAssignment(string role, string user)
        {
            if (string.IsNullOrEmpty(role) || string.IsNullOrEmpty(user)) throw CmdletException.Invalid("The Role and User parameters are required.");
            string name = role + "-" + user.Substring(user.LastIndexOf('\\') + 1);
            if (m_Store.DirectoryEntries(RoleAssignment).Contains(name, StringComparer.OrdinalIgnoreCase))
                throw new CmdletException("The role assignment '" + name + "' already exists.", "ADObjectAlreadyExistsException", ErrorCategory.ResourceExists);
            m_Store.AddDirectoryEntry(RoleAssignment, name);
            return new[] { RoleAssignmentObject(name) };
        }

        private IEnumerable<PSObject> NewMailbox(Bound b)
        {
            if (!(b.Raw("Password") is PSObject password && password.BaseObject is SecureString))
                throw new CmdletException("Cannot bind parameter 'Password'. The value is not a SecureString.", "ParameterBindingException", ErrorCategory.InvalidArgument);
            string name = b["Name"], alias = b["Alias"] ?? name, ou = b["OrganizationalUnit"];
            DirectoryInfo database = m_Store.Servers.SelectMany(MailboxStore.Databases)
                .FirstOrDefault(db => db.Name.Equals(b["Database"] ?? "", StringComparison.OrdinalIgnoreCase));
            if (database == null) throw CmdletException.NotFound(b["Database"], m_ComputerName);
            if (ou != null && !m_Store.DirectoryEntries(OrganizationalUnit).Contains(ou, StringComparer.OrdinalIgnoreCase))
                throw CmdletException.NotFound(ou, m_ComputerName);
            if (string.IsNullOrEmpty(alias) || m_Store.FindMailbox(alias) != null || m_Store.FindMailbox(name) != null)
                throw new CmdletException("The name '" + alias + "' is already being used. Please try another name.", "ADObjectAlreadyExistsException", ErrorCategory.ResourceExists);
            DirectoryInfo dir = database.CreateSubdirectory(alias);
            Dictionary<string, string> properties = new Dictionary<string, string>
            {
                { "Name", name }, { "DisplayName", b["DisplayName"] ?? name }, { "UserPrincipalName", b["UserPrincipalName"] }, { "OrganizationalUnit", ou },
            };
            MailboxStore.WriteProperties(Path.Combine(dir.FullName, StoredMailbox.PropertiesFile), properties);
            return new[] { new StoredMailbox(database.Parent, database, dir).ToPSObject() };
        }

        private IEnumerable<PSObject> GetChildItem(string path)
        {
            if (File.Exists(path)) return new[] { ItemObject(new FileInfo(path)) };
            if (!Directory.Exists(path))
                throw new CmdletException("Cannot find path '" + path + "' because it does not exist.", "ItemNotFoundException", ErrorCategory.ObjectNotFound);
            return new DirectoryInfo(path).GetFileSystemInfos().OrderBy(i => i.Name, StringComparer.OrdinalIgnoreCase).Select(ItemObject).ToList();
        }

        private static PSObject ItemObject(FileSystemInfo item)
        {
            return new PSObject(item.FullName).With("Name", item.Name).With("FullName", item.FullName);
        }

        private IEnumerable<PSObject> ImportModule(string name)
        {
            if (!ActiveDirectoryModule.Equals(name, StringComparison.OrdinalIgnoreCase))
                throw new CmdletException("The specified module '" + name + "' was not loaded because no valid module file was found in any module directory.",
                    "FileNotFoundException", ErrorCategory.ResourceExists);
            m_Modules.Add(ActiveDirectoryModule);
            return new PSObject[0];
        }

        private IEnumerable<PSObject> AddSnapIn(string name)
        {
            if (!ExchangeSnapIn.Equals(name, StringComparison.OrdinalIgnoreCase))
                throw CmdletException.Invalid("The Windows PowerShell snap-in '" + name + "' is not installed on this computer.");
            m_SnapIn = true;
            return new PSObject[0];
        }

        private IEnumerable<PSObject> GetOrganizationalUnit(string filter)
        {
            Match m = s_NameFilter.Match(filter ?? "");
            if (filter != "*" && !m.Success) throw CmdletException.Invalid("The filter '" + filter + "' isn't supported: only Name -like \"pattern\".");
            Regex pattern = new Regex("^" + Regex.Escape(filter == "*" ? "*" : m.Groups[2].Value).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.IgnoreCase);
            return m_Store.DirectoryEntries(OrganizationalUnit).Where(n => pattern.IsMatch(n))
                .Select(n => new PSObject().With("Name", n).With("DistinguishedName", "OU=" + n + "," + m_DomainDn)).ToList();
        }

        private IEnumerable<PSObject> NewOrganizationalUnit(string name)
        {
            if (string.IsNullOrEmpty(name)) throw CmdletException.Invalid("The Name parameter is required.");
            if (m_Store.DirectoryEntries(OrganizationalUnit).Contains(name, StringComparer.OrdinalIgnoreCase))
                throw new CmdletException("An attempt was made to add an object to the directory with a name that is already in use",
                    "ADException", ErrorCategory.ResourceExists);
            m_Store.AddDirectoryEntry(OrganizationalUnit, name);
            return new PSObject[0];
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct ShareInfo2
        {
            public string Name;
            public uint Type;
            public string Remark;
            public int Permissions, MaxUses, CurrentUses;
            public string Path;
            public string Password;
        }

        [DllImport("Netapi32.dll", CharSet = CharSet.Unicode)]
        private static extern int NetShareAdd(string server, int level, ref ShareInfo2 info, IntPtr parmErr);

        /// <summary>([WMICLASS]"Win32_Share").Create(path, name, type): shares a folder of this host, through netapi32.</summary>
        private List<PSObject> WmiMethod(string wmiClass, string method, List<object> args)
        {
            if (!wmiClass.Equals("Win32_Share", StringComparison.OrdinalIgnoreCase) || !method.Equals("Create", StringComparison.OrdinalIgnoreCase) || args.Count < 3)
                throw new CmdletException("Method invocation failed because [" + wmiClass + "] does not contain a method named '" + method + "'.",
                    "RuntimeException", ErrorCategory.InvalidOperation);
            ShareInfo2 info = new ShareInfo2 { Path = Convert.ToString(args[0]), Name = Convert.ToString(args[1]), Type = Convert.ToUInt32(args[2]), MaxUses = -1 };
            int error = NetShareAdd(m_ComputerName, 2, ref info, IntPtr.Zero);
            uint returnValue = error == 0 ? 0u : error == 2118 ? 22u : error == 2116 ? 24u : error == 87 ? 21u : error == 5 ? 2u : 8u;
            return new List<PSObject> { new PSObject().With("ReturnValue", returnValue) };
        }
    }
}
