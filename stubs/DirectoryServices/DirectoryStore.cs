// Part of the System.DirectoryServices stand-in: Active Directory kept in folders, beside the
// Exchange store (ADODB.ExOLEDB.FolderStore.Root) in "{root}/directory". An object with the
// distinguished name "CN=John,CN=Users,DC=example,DC=com" is the folder
// "{root}/directory/DC=com/DC=example/CN=Users/CN=John"; its attributes are in ".entry" there
// (single values, or a list for multi-valued ones such as objectClass).
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using ADODB.ExOLEDB;

namespace System.DirectoryServices
{
    internal static class DirectoryStore
    {
        private const string EntryFile = ".entry";

        public static string Root { get { return Path.Combine(FolderStore.Root, "directory"); } }

        public static COMException NoSuchObject(string dn)
        {
            return new COMException("There is no such object on the server. (" + dn + ")", unchecked((int)0x80072030));
        }

        /// <summary>The distinguished name in an ADsPath ("LDAP://[server/]DN").</summary>
        public static string DnOf(string path)
        {
            string dn = path ?? "";
            if (dn.StartsWith("LDAP://", StringComparison.OrdinalIgnoreCase)) dn = dn.Substring(7);
            int slash = dn.IndexOf('/');
            if (slash >= 0) dn = dn.Substring(slash + 1);
            return dn;
        }

        public static string[] Rdns(string dn)
        {
            List<string> parts = new List<string>();
            foreach (string p in dn.Split(','))
                if (p.Trim().Length > 0) parts.Add(p.Trim());
            return parts.ToArray();
        }

        public static string FolderOf(string dn)
        {
            string[] rdns = Rdns(dn);
            string folder = Root;
            for (int i = rdns.Length - 1; i >= 0; i--)
            {
                string name = rdns[i];
                if (Directory.Exists(folder))
                    foreach (string d in Directory.GetDirectories(folder))
                        if (string.Equals(Path.GetFileName(d), name, StringComparison.OrdinalIgnoreCase)) { name = Path.GetFileName(d); break; }
                folder = Path.Combine(folder, name);
            }
            return folder;
        }

        public static bool Exists(string dn)
        {
            return Rdns(dn).Length > 0 && File.Exists(Path.Combine(FolderOf(dn), EntryFile));
        }

        public static PropertyBag Read(string dn)
        {
            if (!Exists(dn)) throw NoSuchObject(dn);
            PropertyBag bag = PropertyBag.Load(Path.Combine(FolderOf(dn), EntryFile));
            bag.Set("distinguishedName", dn);
            return bag;
        }

        public static void Write(string dn, PropertyBag attributes)
        {
            string folder = FolderOf(dn);
            if (!Directory.Exists(Path.GetDirectoryName(folder))) throw NoSuchObject(dn);
            Directory.CreateDirectory(folder);
            attributes.Remove("distinguishedName");
            attributes.Save(Path.Combine(folder, EntryFile));
        }

        /// <summary>The distinguished names of the objects right beneath dn.</summary>
        public static List<string> Children(string dn)
        {
            List<string> list = new List<string>();
            string folder = FolderOf(dn);
            if (Directory.Exists(folder))
                foreach (string d in Directory.GetDirectories(folder))
                    if (File.Exists(Path.Combine(d, EntryFile)))
                        list.Add(Path.GetFileName(d) + "," + dn);
            list.Sort(StringComparer.OrdinalIgnoreCase);
            return list;
        }

        /// <summary>The values of an attribute as a list (a multi-valued one gives all of its values).</summary>
        public static List<object> Values(PropertyBag bag, string name)
        {
            List<object> list = new List<object>();
            object v = bag.Get(name);
            if (v is string[]) list.AddRange((string[])v);
            else if (!(v is DBNull)) list.Add(v);
            return list;
        }
    }
}
