// Part of the System.Management.Automation stand-in: the domain controller of its organisation, answering LDAP
// (what System.DirectoryServices speaks) on the address the setting EXCHANGE_STANDIN_LDAP names (127.0.0.1:port);
// it starts when a remote shell opens. It holds the domain of the accepted account (EXCHANGE_STANDIN_USER) and the
// organizational units of the store's directory.txt, the ones New-ADOrganizationalUnit makes. Simple bind
// (anonymous, or the accepted account), search (base, one level, subtree; every entry in scope, the filter is not
// applied), add of an organizational unit beneath the domain; other requests are refused (unwillingToPerform).
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace System.Management.Automation.StandIn
{
    internal static class DirectoryServer
    {
        internal const string AddressSetting = "EXCHANGE_STANDIN_LDAP";
        private const int Success = 0, NoSuchObject = 32, InvalidCredentials = 49, UnwillingToPerform = 53, EntryAlreadyExists = 68;
        private static TcpListener s_Listener;

        /// <summary>Starts answering once per process, where the setting names an address.</summary>
        internal static void EnsureStarted()
        {
            string address = Environment.GetEnvironmentVariable(AddressSetting);
            if (string.IsNullOrEmpty(address)) return;
            lock (typeof(DirectoryServer))
            {
                if (s_Listener != null) return;
                int colon = address.LastIndexOf(':');
                s_Listener = new TcpListener(IPAddress.Parse(address.Substring(0, colon)), int.Parse(address.Substring(colon + 1)));
                s_Listener.Start();
                new Thread(Accept) { IsBackground = true }.Start();
            }
        }

        private static void Accept()
        {
            while (true)
            {
                TcpClient client = s_Listener.AcceptTcpClient();
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        private static void Serve(TcpClient client)
        {
            using (client)
            using (NetworkStream stream = client.GetStream())
            {
                for (Ber message = Ber.Read(stream); message != null && message.Children.Count >= 2; message = Ber.Read(stream))
                {
                    byte[] id = Ber.Encode(0x02, message.Children[0].Value);
                    Ber op = message.Children[1];
                    if (op.Tag == 0x42) return;                                   // UnbindRequest
                    if (op.Tag == 0x50) continue;                                 // AbandonRequest: no reply
                    List<byte[]> replies = new List<byte[]>();
                    int code;
                    if (op.Tag == 0x60) code = Bind(op);                          // BindRequest
                    else if (op.Tag == 0x63) code = Search(op, replies);          // SearchRequest
                    else if (op.Tag == 0x68) code = Add(op);                      // AddRequest
                    else code = UnwillingToPerform;
                    byte reply = op.Tag == 0x63 ? (byte)0x65 : op.Tag == 0x4A ? (byte)0x6B : op.Tag == 0x77 ? (byte)0x78 : (byte)(op.Tag + 1);
                    byte[] result = Ber.Encode(reply, Ber.Encode(0x0A, (byte)code), Ber.String(0x04, ""), Ber.String(0x04, ""));
                    foreach (byte[] part in replies.Concat(new[] { result }))
                    {
                        byte[] packet = Ber.Encode(0x30, id, part);
                        stream.Write(packet, 0, packet.Length);
                    }
                }
            }
        }

        private static string DomainDn
        {
            get { return MailboxStore.DomainDn(Environment.GetEnvironmentVariable(MailboxStore.UserSetting)); }
        }

        private static string Normal(string dn)
        {
            return string.Join(",", dn.Split(',').Select(p => p.Trim()));
        }

        private static string Parent(string dn)
        {
            int comma = dn.IndexOf(',');
            return comma < 0 ? "" : dn.Substring(comma + 1);
        }

        /// <summary>Every entry: the domain, then its organizational units.</summary>
        private static List<KeyValuePair<string, Dictionary<string, string[]>>> Entries()
        {
            string domain = DomainDn;
            var entries = new List<KeyValuePair<string, Dictionary<string, string[]>>>
            {
                Entry(domain, new[] { "top", "domain", "domainDNS" }, "dc", domain.Split(',')[0].Substring(3)),
            };
            MailboxStore store = MailboxStore.Open();
            if (store != null)
                entries.AddRange(store.DirectoryEntries("OrganizationalUnit").Select(ou => Entry("OU=" + ou + "," + domain, new[] { "top", "organizationalUnit" }, "ou", ou)));
            return entries;
        }

        private static KeyValuePair<string, Dictionary<string, string[]>> Entry(string dn, string[] classes, string naming, string name)
        {
            return new KeyValuePair<string, Dictionary<string, string[]>>(dn, new Dictionary<string, string[]>
            {
                { "objectClass", classes }, { naming, new[] { name } }, { "name", new[] { name } }, { "distinguishedName", new[] { dn } },
            });
        }

        private static int Bind(Ber op)
        {
            string name = op.Children[1].Text;
            string password = op.Children[2].Tag == 0x80 ? op.Children[2].Text : null;
            if (name.Length == 0) return Success;
            string user = Environment.GetEnvironmentVariable(MailboxStore.UserSetting) ?? "";
            string[] parts = user.Split('\\');
            bool known = name.Equals(user, StringComparison.OrdinalIgnoreCase)
                || (parts.Length == 2 && name.Equals(parts[1] + "@" + parts[0], StringComparison.OrdinalIgnoreCase));
            return known && password == Environment.GetEnvironmentVariable(MailboxStore.PasswordSetting) ? Success : InvalidCredentials;
        }

        private static int Search(Ber op, List<byte[]> replies)
        {
            string baseDn = Normal(op.Children[0].Text);
            long scope = op.Children[1].Integer;
            var entries = Entries();
            if (!entries.Any(e => e.Key.Equals(baseDn, StringComparison.OrdinalIgnoreCase))) return NoSuchObject;
            foreach (var e in entries)
            {
                bool inScope = scope == 0 ? e.Key.Equals(baseDn, StringComparison.OrdinalIgnoreCase)
                    : scope == 1 ? Parent(e.Key).Equals(baseDn, StringComparison.OrdinalIgnoreCase)
                    : e.Key.Equals(baseDn, StringComparison.OrdinalIgnoreCase) || e.Key.EndsWith("," + baseDn, StringComparison.OrdinalIgnoreCase);
                if (!inScope) continue;
                byte[] attributes = Ber.Encode(0x30, e.Value.Select(a => Ber.Encode(0x30, Ber.String(0x04, a.Key),
                    Ber.Encode(0x31, a.Value.Select(v => Ber.String(0x04, v)).ToArray()))).ToArray());
                replies.Add(Ber.Encode(0x64, Ber.String(0x04, e.Key), attributes));
            }
            return Success;
        }

        private static int Add(Ber op)
        {
            string dn = Normal(op.Children[0].Text);
            if (!Parent(dn).Equals(DomainDn, StringComparison.OrdinalIgnoreCase)) return NoSuchObject;
            if (!dn.StartsWith("OU=", StringComparison.OrdinalIgnoreCase)) return UnwillingToPerform;
            MailboxStore store = MailboxStore.Open();
            string name = dn.Substring(3, dn.IndexOf(',') - 3);
            if (store == null) return UnwillingToPerform;
            if (store.DirectoryEntries("OrganizationalUnit").Contains(name, StringComparer.OrdinalIgnoreCase)) return EntryAlreadyExists;
            store.AddDirectoryEntry("OrganizationalUnit", name);
            return Success;
        }
    }

    /// <summary>A BER element (tag, contents) as LDAP messages are made of.</summary>
    internal sealed class Ber
    {
        private Ber(byte tag, byte[] value)
        {
            Tag = tag;
            Value = value;
        }

        internal byte Tag { get; }
        internal byte[] Value { get; }

        internal string Text
        {
            get { return Encoding.UTF8.GetString(Value); }
        }

        internal long Integer
        {
            get { return Value.Aggregate(Value.Length > 0 && Value[0] >= 0x80 ? -1L : 0L, (n, b) => (n << 8) | b); }
        }

        internal List<Ber> Children
        {
            get
            {
                List<Ber> children = new List<Ber>();
                using (MemoryStream s = new MemoryStream(Value))
                    for (Ber child = Read(s); child != null; child = Read(s)) children.Add(child);
                return children;
            }
        }

        /// <summary>The next element of a stream, or null at its end.</summary>
        internal static Ber Read(Stream s)
        {
            int tag = s.ReadByte(), first = s.ReadByte();
            if (tag < 0 || first < 0) return null;
            int length = first;
            if (first >= 0x80)
            {
                length = 0;
                for (int i = 0; i < (first & 0x7F); i++) length = (length << 8) | s.ReadByte();
            }
            byte[] value = new byte[length];
            for (int read = 0, n; read < length; read += n)
                if ((n = s.Read(value, read, length - read)) <= 0) return null;
            return new Ber((byte)tag, value);
        }

        internal static byte[] Encode(byte tag, params byte[][] parts)
        {
            byte[] content = parts.SelectMany(p => p).ToArray();
            List<byte> bytes = new List<byte> { tag };
            if (content.Length < 0x80)
                bytes.Add((byte)content.Length);
            else
                bytes.AddRange(new byte[] { 0x84, (byte)(content.Length >> 24), (byte)(content.Length >> 16), (byte)(content.Length >> 8), (byte)content.Length });
            bytes.AddRange(content);
            return bytes.ToArray();
        }

        internal static byte[] Encode(byte tag, byte value)
        {
            return new byte[] { tag, 1, value };
        }

        internal static byte[] String(byte tag, string text)
        {
            return Encode(tag, Encoding.UTF8.GetBytes(text));
        }
    }
}
