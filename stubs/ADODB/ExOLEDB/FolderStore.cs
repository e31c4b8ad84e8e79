// Part of the ADODB stand-in: the Exchange 2000/2003 store that ExOLEDB, CDO and WebDAV reach,
// kept in folders on disk. Root: the environment variable EXCHANGE_STORE_ROOT, else the folder
// "ExchangeStore" beside the program. Store URLs map to it as
//   file://./backofficestorage/{domain}/MBX/{mailbox}/{folder}/.../{item}  ->  {root}/{domain}/MBX/{mailbox}/{folder}/.../{item}
//   file://./backofficestorage/{domain}/public folders/{folder}/...        ->  {root}/{domain}/public folders/{folder}/...
// A folder is a directory (its properties in ".folder.props"); an item is a file holding the item's
// stream (MIME text for a message), its properties in "{item}.props". Names match case-insensitively.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;

namespace ADODB.ExOLEDB
{
    public static class FolderStore
    {
        public const string RootVariable = "EXCHANGE_STORE_ROOT";
        public const string UrlPrefix = "file://./backofficestorage/";
        /// <summary>Distribution-list members: reached over WebDAV only, as on the server.</summary>
        public const string DlMembers = "http://schemas.microsoft.com/mapi/dlmembers";
        private const string FolderPropsFile = ".folder.props";
        private const string PropsSuffix = ".props";

        private static readonly string[] Computed =
        {
            "DAV:href", "DAV:displayname", "DAV:isfolder", "DAV:iscollection", "DAV:parentname",
            "DAV:getcontentlength", "DAV:getlastmodified", "DAV:visiblecount", "DAV:hassubs"
        };

        public static string Root
        {
            get
            {
                string root = Environment.GetEnvironmentVariable(RootVariable);
                if (string.IsNullOrEmpty(root))
                    root = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExchangeStore");
                return root;
            }
        }

        internal static COMException NotFound(string url)
        {
            return new COMException("The object " + url + " does not exist.", unchecked((int)0x80070002));
        }

        public static bool IsComputed(string name)
        {
            return Array.Exists(Computed, c => string.Equals(c, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Where a store URL points on disk.</summary>
        public static StoreLocation Locate(string url)
        {
            if (url == null)
                throw NotFound("(null)");
            int at = url.IndexOf("backofficestorage/", StringComparison.OrdinalIgnoreCase);
            if (!url.StartsWith("file:", StringComparison.OrdinalIgnoreCase) || at < 0)
                throw new COMException("Invalid URL for the Exchange store: " + url, unchecked((int)0x80040E73));
            List<string> segments = new List<string>();
            string disk = Root;
            foreach (string raw in url.Substring(at + "backofficestorage/".Length).Split('/'))
            {
                if (raw.Length == 0 || raw == ".")
                    continue;
                string name = FindEntry(disk, Uri.UnescapeDataString(raw));
                segments.Add(name);
                disk = Path.Combine(disk, name);
            }
            if (segments.Count < 2)
                throw new COMException("Invalid URL for the Exchange store: " + url, unchecked((int)0x80040E73));
            return new StoreLocation(segments.ToArray(), disk);
        }

        private static string FindEntry(string folder, string name)
        {
            if (Directory.Exists(folder))
                foreach (string entry in Directory.GetFileSystemEntries(folder))
                {
                    string n = Path.GetFileName(entry);
                    if (string.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                        return n;
                }
            return name;
        }

        private static string PropsFile(StoreLocation loc)
        {
            return loc.IsFolder ? Path.Combine(loc.DiskPath, FolderPropsFile) : loc.DiskPath + PropsSuffix;
        }

        /// <summary>The properties kept for a folder or item, WebDAV-only ones included.</summary>
        public static PropertyBag ReadStored(StoreLocation loc)
        {
            if (!loc.Exists) throw NotFound(loc.Url);
            return PropertyBag.Load(PropsFile(loc));
        }

        public static void WriteStored(StoreLocation loc, PropertyBag bag)
        {
            if (!loc.Exists) throw NotFound(loc.Url);
            bag.Save(PropsFile(loc));
        }

        /// <summary>The properties ExOLEDB shows (and, withWebDavOnly, those WebDAV alone shows): the computed DAV: ones, then the kept ones.</summary>
        public static PropertyBag ReadAll(StoreLocation loc, bool withWebDavOnly = false)
        {
            PropertyBag stored = ReadStored(loc);
            PropertyBag all = new PropertyBag();
            all.Set("DAV:href", loc.Url);
            all.Set("DAV:displayname", loc.Name);
            all.Set("DAV:isfolder", loc.IsFolder);
            all.Set("DAV:iscollection", loc.IsFolder);
            all.Set("DAV:ishidden", false);
            all.Set("DAV:contentclass", loc.IsFolder ? "urn:content-classes:folder" : "urn:content-classes:message");
            all.Set("DAV:parentname", loc.ParentUrl + "/");
            if (loc.IsFolder)
            {
                int visible = 0;
                bool subs = false;
                foreach (StoreLocation child in Children(loc))
                {
                    if (child.IsFolder) subs = true;
                    else
                    {
                        object hidden = ReadStored(child).Get("DAV:ishidden");
                        if (hidden is DBNull || !Convert.ToBoolean(hidden)) visible++;
                    }
                }
                all.Set("DAV:visiblecount", visible);
                all.Set("DAV:hassubs", subs);
            }
            else
            {
                FileInfo fi = new FileInfo(loc.DiskPath);
                all.Set("DAV:getcontentlength", (int)fi.Length);
                all.Set("DAV:getlastmodified", fi.LastWriteTimeUtc);
            }
            foreach (KeyValuePair<string, object> kv in stored)
                if (withWebDavOnly || !string.Equals(kv.Key, DlMembers, StringComparison.OrdinalIgnoreCase))
                    all.Set(kv.Key, kv.Value);
            return all;
        }

        /// <summary>Sets the given properties (computed and WebDAV-only ones are left alone).</summary>
        public static void Update(StoreLocation loc, PropertyBag changes)
        {
            PropertyBag stored = ReadStored(loc);
            foreach (KeyValuePair<string, object> kv in changes)
                if (!IsComputed(kv.Key) && !string.Equals(kv.Key, DlMembers, StringComparison.OrdinalIgnoreCase))
                    stored.Set(kv.Key, kv.Value);
            WriteStored(loc, stored);
        }

        public static IList<StoreLocation> Children(StoreLocation folder)
        {
            List<StoreLocation> list = new List<StoreLocation>();
            if (!folder.IsFolder)
                return list;
            List<string> entries = new List<string>(Directory.GetFileSystemEntries(folder.DiskPath));
            entries.Sort(StringComparer.OrdinalIgnoreCase);
            foreach (string entry in entries)
            {
                string name = Path.GetFileName(entry);
                if (name == FolderPropsFile || (name.EndsWith(PropsSuffix, StringComparison.Ordinal) && File.Exists(entry)))
                    continue;
                list.Add(folder.Child(name));
            }
            return list;
        }

        public static void CreateFolder(StoreLocation loc)
        {
            if (loc.Exists)
                throw new COMException("The object " + loc.Url + " already exists.", unchecked((int)0x800700B7));
            if (!Directory.Exists(Path.GetDirectoryName(loc.DiskPath)))
                throw NotFound(loc.ParentUrl);
            Directory.CreateDirectory(loc.DiskPath);
            new PropertyBag().Save(PropsFile(loc));
        }

        public static void SaveItem(StoreLocation loc, byte[] content, PropertyBag props, bool overwrite)
        {
            if (!Directory.Exists(Path.GetDirectoryName(loc.DiskPath)))
                throw NotFound(loc.ParentUrl);
            if (loc.IsFolder || (loc.Exists && !overwrite))
                throw new COMException("The object " + loc.Url + " already exists.", unchecked((int)0x800700B7));
            File.WriteAllBytes(loc.DiskPath, content ?? new byte[0]);
            new PropertyBag().Save(PropsFile(loc));
            Update(loc, props);
        }

        public static byte[] ReadContent(StoreLocation loc)
        {
            if (!loc.Exists) throw NotFound(loc.Url);
            return loc.IsFolder ? new byte[0] : File.ReadAllBytes(loc.DiskPath);
        }

        public static void Delete(StoreLocation loc)
        {
            if (!loc.Exists) throw NotFound(loc.Url);
            if (loc.IsFolder)
                Directory.Delete(loc.DiskPath, true);
            else
            {
                File.Delete(loc.DiskPath);
                File.Delete(loc.DiskPath + PropsSuffix);
            }
        }
    }

    /// <summary>A folder or item of the store, by URL and disk path.</summary>
    public sealed class StoreLocation
    {
        private readonly string[] _segments;

        internal StoreLocation(string[] segments, string diskPath)
        {
            _segments = segments;
            DiskPath = diskPath;
        }

        public string DiskPath { get; private set; }
        public string Domain { get { return _segments[0]; } }
        public string Name { get { return _segments[_segments.Length - 1]; } }
        public string Url { get { return FolderStore.UrlPrefix + string.Join("/", _segments); } }
        public string ParentUrl { get { return FolderStore.UrlPrefix + string.Join("/", _segments, 0, _segments.Length - 1); } }
        public bool IsFolder { get { return Directory.Exists(DiskPath); } }
        public bool Exists { get { return IsFolder || File.Exists(DiskPath); } }

        /// <summary>The mailbox ({domain}/MBX/{mailbox}) or public store ({domain}/public folders) holding this location.</summary>
        public bool StoreExists
        {
            get
            {
                int depth = string.Equals(_segments[1], "MBX", StringComparison.OrdinalIgnoreCase) ? 3 : 2;
                if (_segments.Length < depth)
                    return false;
                string disk = FolderStore.Root;
                for (int i = 0; i < depth; i++) disk = Path.Combine(disk, _segments[i]);
                return Directory.Exists(disk);
            }
        }

        public StoreLocation Child(string name)
        {
            string[] s = new string[_segments.Length + 1];
            _segments.CopyTo(s, 0);
            s[_segments.Length] = name;
            return new StoreLocation(s, Path.Combine(DiskPath, name));
        }
    }
}
