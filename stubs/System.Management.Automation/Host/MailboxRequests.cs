// Part of the System.Management.Automation stand-in: Exchange's mailbox export and import requests
// (New-/Get-/Remove-MailboxExportRequest and -MailboxImportRequest). A request is named MailboxExport,
// MailboxExport1 ... MailboxExport9 per mailbox, as Exchange names them, and runs on its own thread: Queued,
// InProgress, then Completed or Failed. The export file (what Exchange writes as a PST) is a zip archive of
// <folder path>/<message file> entries dated with each message's Received time; an import puts its entries back.
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;

namespace System.Management.Automation.StandIn
{
    internal sealed class MailboxRequest
    {
        private const int StepMilliseconds = 300;
        private static readonly List<MailboxRequest> s_Requests = new List<MailboxRequest>();
        private static readonly Regex s_Condition = new Regex(@"\(\s*(\w+)\s+-(gt|ge|lt|le|eq)\s+[""']([^""']*)[""']\s*\)", RegexOptions.IgnoreCase);

        private readonly bool m_Export;
        private readonly StoredMailbox m_Mailbox;
        private readonly string m_FilePath;
        private readonly string[] m_Include;
        private readonly string[] m_Exclude;
        private readonly List<Func<DateTime, bool>> m_Filter;
        private readonly string m_Name;
        private volatile string m_Status = "Queued";
        private string m_Message;

        private MailboxRequest(bool export, string name, StoredMailbox mailbox, Bound b)
        {
            m_Export = export;
            m_Name = name;
            m_Mailbox = mailbox;
            m_FilePath = b["FilePath"];
            m_Include = b.List("IncludeFolders");
            m_Exclude = b.List("ExcludeFolders");
            m_Filter = ParseFilter(b["ContentFilter"]);
            RequestGuid = Guid.NewGuid();
        }

        internal Guid RequestGuid { get; }

        private static string Kind(bool export)
        {
            return export ? "MailboxExport" : "MailboxImport";
        }

        /// <summary>New-MailboxExportRequest / New-MailboxImportRequest.</summary>
        internal static IEnumerable<PSObject> Create(bool export, MailboxStore store, Bound b)
        {
            string identity = b["Mailbox"];
            StoredMailbox mailbox = store.FindMailbox(identity);
            if (mailbox == null) throw CmdletException.NotFound(identity, Environment.MachineName);
            if (string.IsNullOrEmpty(b["FilePath"])) throw CmdletException.Invalid("The FilePath parameter is required.");
            lock (s_Requests)
            {
                List<string> taken = s_Requests.Where(r => r.m_Export == export && r.m_Mailbox.Alias == mailbox.Alias).Select(r => r.m_Name).ToList();
                string name = b["Name"] ?? new[] { "" }.Concat(Enumerable.Range(1, 9).Select(n => n.ToString()))
                    .Select(n => Kind(export) + n).FirstOrDefault(n => !taken.Contains(n));
                if (name == null || taken.Contains(name))
                    throw new CmdletException("The name must be unique per mailbox. There isn't a default name available for a new request owned by this mailbox. Use the -Name parameter.",
                        "RequestAlreadyExistsException", ErrorCategory.ResourceExists);
                MailboxRequest request = new MailboxRequest(export, name, mailbox, b);
                s_Requests.Add(request);
                new Thread(request.Run) { IsBackground = true }.Start();
                return new[] { request.ToPSObject() };
            }
        }

        /// <summary>Get-MailboxExportRequest / Get-MailboxImportRequest.</summary>
        internal static IEnumerable<PSObject> Get(bool export, string identity)
        {
            lock (s_Requests)
                return Matching(export, identity).Select(r => r.ToPSObject()).ToList();
        }

        /// <summary>Remove-MailboxExportRequest / Remove-MailboxImportRequest.</summary>
        internal static IEnumerable<PSObject> Remove(bool export, string identity)
        {
            lock (s_Requests)
            {
                List<MailboxRequest> found = Matching(export, identity).ToList();
                if (found.Count == 0) throw CmdletException.NotFound(identity, Environment.MachineName);
                s_Requests.RemoveAll(found.Contains);
            }
            return new PSObject[0];
        }

        private static IEnumerable<MailboxRequest> Matching(bool export, string identity)
        {
            return s_Requests.Where(r => r.m_Export == export && (identity == null
                || (Guid.TryParse(identity, out Guid g) && g == r.RequestGuid)
                || identity.Equals(r.m_Mailbox.Alias + "\\" + r.m_Name, StringComparison.OrdinalIgnoreCase)));
        }

        private PSObject ToPSObject()
        {
            return new PSObject()
                .With("Name", m_Name)
                .With("Identity", m_Mailbox.Alias + "\\" + m_Name)
                .With("Mailbox", m_Mailbox.Alias)
                .With("FilePath", m_FilePath)
                .With("Status", m_Status)
                .With("RequestGuid", RequestGuid)
                .With("Message", m_Message);
        }

        /// <summary>The { (Received -gt "date") -and (Received -lt "date") } of a content filter.</summary>
        private static List<Func<DateTime, bool>> ParseFilter(string text)
        {
            List<Func<DateTime, bool>> conditions = new List<Func<DateTime, bool>>();
            if (string.IsNullOrWhiteSpace(text)) return conditions;
            if (s_Condition.Replace(text, "").Replace("-and", "").Trim().Length > 0)
                throw CmdletException.Invalid("The filter '" + text + "' isn't supported: only (Received -op \"date\") joined by -and.");
            foreach (Match m in s_Condition.Matches(text))
            {
                if (!m.Groups[1].Value.Equals("Received", StringComparison.OrdinalIgnoreCase))
                    throw CmdletException.Invalid("The property '" + m.Groups[1].Value + "' isn't supported in a content filter.");
                if (!DateTime.TryParse(m.Groups[3].Value, CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.None, out DateTime when)
                    && !DateTime.TryParse(m.Groups[3].Value, out when))
                    throw CmdletException.Invalid("'" + m.Groups[3].Value + "' isn't a valid date.");
                switch (m.Groups[2].Value.ToLowerInvariant())
                {
                    case "gt": conditions.Add(d => d > when); break;
                    case "ge": conditions.Add(d => d >= when); break;
                    case "lt": conditions.Add(d => d < when); break;
                    case "le": conditions.Add(d => d <= when); break;
                    default: conditions.Add(d => d == when); break;
                }
            }
            return conditions;
        }

        private static bool Matches(string folder, string pattern)
        {
            pattern = pattern.Trim().Trim('/', '\\').Replace('\\', '/');
            if (pattern.EndsWith("/*"))
            {
                string top = pattern.Substring(0, pattern.Length - 2);
                return folder.Equals(top, StringComparison.OrdinalIgnoreCase) || folder.StartsWith(top + "/", StringComparison.OrdinalIgnoreCase);
            }
            return folder.Equals(pattern, StringComparison.OrdinalIgnoreCase);
        }

        private void Run()
        {
            Thread.Sleep(StepMilliseconds);
            m_Status = "InProgress";
            try
            {
                if (m_Export) Export();
                else Import();
                Thread.Sleep(StepMilliseconds);
                m_Status = "Completed";
            }
            catch (Exception ex)
            {
                m_Message = ex.Message;
                m_Status = "Failed";
            }
        }

        private void Export()
        {
            using (FileStream file = new FileStream(m_FilePath, FileMode.Create, FileAccess.Write))
            using (ZipArchive zip = new ZipArchive(file, ZipArchiveMode.Create))
            {
                foreach (KeyValuePair<string, DirectoryInfo> folder in m_Mailbox.Folders())
                {
                    if ((m_Include.Length > 0 && !m_Include.Any(p => Matches(folder.Key, p))) || m_Exclude.Any(p => Matches(folder.Key, p)))
                        continue;
                    zip.CreateEntry(folder.Key + "/");
                    foreach (FileInfo message in folder.Value.GetFiles().OrderBy(f => f.Name, StringComparer.Ordinal))
                    {
                        DateTime received = message.LastWriteTime;
                        if (!m_Filter.All(f => f(received))) continue;
                        byte[] data = File.ReadAllBytes(message.FullName);
                        ZipArchiveEntry entry = zip.CreateEntry(folder.Key + "/" + message.Name);
                        entry.LastWriteTime = received;
                        using (Stream s = entry.Open()) s.Write(data, 0, data.Length);
                    }
                }
            }
        }

        private void Import()
        {
            string top = Path.GetFullPath(m_Mailbox.Dir.FullName) + Path.DirectorySeparatorChar;
            using (ZipArchive zip = new ZipArchive(new FileStream(m_FilePath, FileMode.Open, FileAccess.Read), ZipArchiveMode.Read))
            {
                foreach (ZipArchiveEntry entry in zip.Entries)
                {
                    string target = Path.GetFullPath(Path.Combine(top, entry.FullName.Replace('/', Path.DirectorySeparatorChar)));
                    if (!target.StartsWith(top)) throw new InvalidDataException("The file " + m_FilePath + " holds an entry outside the mailbox: " + entry.FullName);
                    Directory.CreateDirectory(Path.GetDirectoryName(target));
                    if (entry.FullName.EndsWith("/")) continue;
                    using (Stream from = entry.Open())
                    using (FileStream to = new FileStream(target, FileMode.Create, FileAccess.Write))
                        from.CopyTo(to);
                    File.SetLastWriteTime(target, entry.LastWriteTime.LocalDateTime);
                }
            }
        }
    }
}
