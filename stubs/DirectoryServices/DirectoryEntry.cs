// Stand-in for System.DirectoryServices.DirectoryEntry and its collections (the members the
// Exchange backup calls), over the directory kept in folders (DirectoryStore.cs).
using System;
using System.Collections;
using System.Collections.Generic;
using ADODB.ExOLEDB;

namespace System.DirectoryServices
{
    [Flags]
    public enum AuthenticationTypes { None = 0, Secure = 1, Encryption = 2, SecureSocketsLayer = 2, ReadonlyServer = 4, Anonymous = 16, FastBind = 32, Signing = 64, Sealing = 128, Delegation = 256, ServerBind = 512 }

    public class DirectoryEntry : IDisposable
    {
        private PropertyCollection _properties;

        public DirectoryEntry() { }
        public DirectoryEntry(string path) { Path = path; }
        public DirectoryEntry(string path, string username, string password) : this(path) { Username = username; Password = password; }
        public DirectoryEntry(string path, string username, string password, AuthenticationTypes authenticationType) : this(path, username, password) { AuthenticationType = authenticationType; }

        public string Path { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }
        public AuthenticationTypes AuthenticationType { get; set; }

        internal string Dn { get { return DirectoryStore.DnOf(Path); } }
        /// <summary>Set by Children.Add until CommitChanges writes the new object.</summary>
        internal bool IsNew { get; set; }

        public string Name { get { return DirectoryStore.Rdns(Dn)[0]; } }

        public PropertyCollection Properties
        {
            get
            {
                if (_properties == null)
                    _properties = new PropertyCollection(IsNew ? new PropertyBag() : DirectoryStore.Read(Dn));
                return _properties;
            }
        }

        /// <summary>The most specific object class.</summary>
        public string SchemaClassName
        {
            get
            {
                List<object> classes = DirectoryStore.Values(Properties.Bag, "objectClass");
                return classes.Count == 0 ? null : (string)classes[classes.Count - 1];
            }
        }

        public DirectoryEntries Children { get { return new DirectoryEntries(this); } }

        /// <summary>The ADSI object: for a user, what CDOEXM offers (IMailboxStore).</summary>
        public object NativeObject
        {
            get
            {
                if (!IsNew && !DirectoryStore.Exists(Dn)) throw DirectoryStore.NoSuchObject(Dn);
                return new MailboxStore(this);
            }
        }

        public void CommitChanges()
        {
            DirectoryStore.Write(Dn, Properties.Bag);
            IsNew = false;
        }

        public void Close() { }
        public void Dispose() { Close(); }

        public static bool Exists(string path)
        {
            return DirectoryStore.Exists(DirectoryStore.DnOf(path));
        }

        internal DirectoryEntry Relative(string dn)
        {
            return new DirectoryEntry("LDAP://" + dn, Username, Password, AuthenticationType);
        }
    }

    public class DirectoryEntries : IEnumerable
    {
        private readonly DirectoryEntry _parent;

        internal DirectoryEntries(DirectoryEntry parent) { _parent = parent; }

        public IEnumerator GetEnumerator()
        {
            List<DirectoryEntry> list = new List<DirectoryEntry>();
            foreach (string dn in DirectoryStore.Children(_parent.Dn))
                list.Add(_parent.Relative(dn));
            return list.GetEnumerator();
        }

        public DirectoryEntry Find(string name)
        {
            string dn = name + "," + _parent.Dn;
            if (!DirectoryStore.Exists(dn)) throw DirectoryStore.NoSuchObject(dn);
            return _parent.Relative(dn);
        }

        /// <summary>A new object beneath the parent, written by its CommitChanges.</summary>
        public DirectoryEntry Add(string name, string schemaClassName)
        {
            DirectoryEntry e = _parent.Relative(name + "," + _parent.Dn);
            e.IsNew = true;
            e.Properties.Bag.Set("objectClass", new string[] { "top", schemaClassName });
            int eq = name.IndexOf('=');
            e.Properties.Bag.Set(eq > 0 ? name.Substring(0, eq).ToLowerInvariant() : "cn", eq > 0 ? name.Substring(eq + 1) : name);
            return e;
        }
    }

    public class PropertyCollection
    {
        internal PropertyCollection(PropertyBag bag) { Bag = bag; }

        internal PropertyBag Bag { get; private set; }

        public PropertyValueCollection this[string propertyName] { get { return new PropertyValueCollection(Bag, propertyName); } }

        public ICollection PropertyNames
        {
            get
            {
                List<string> names = new List<string>();
                foreach (KeyValuePair<string, object> kv in Bag) names.Add(kv.Key);
                return names;
            }
        }

        public bool Contains(string propertyName) { return Bag.Contains(propertyName); }
    }

    public class PropertyValueCollection : IEnumerable
    {
        private readonly PropertyBag _bag;
        private readonly string _name;

        internal PropertyValueCollection(PropertyBag bag, string name) { _bag = bag; _name = name; }

        public string PropertyName { get { return _name; } }
        public int Count { get { return DirectoryStore.Values(_bag, _name).Count; } }
        public object this[int index] { get { return DirectoryStore.Values(_bag, _name)[index]; } }

        /// <summary>null when unset, the value when there is one, an object[] when there are several.</summary>
        public object Value
        {
            get
            {
                List<object> values = DirectoryStore.Values(_bag, _name);
                if (values.Count == 0) return null;
                return values.Count == 1 ? values[0] : values.ToArray();
            }
            set
            {
                object[] many = value as object[];
                _bag.Set(_name, many == null ? value : Array.ConvertAll(many, o => Convert.ToString(o)));
            }
        }

        public IEnumerator GetEnumerator() { return DirectoryStore.Values(_bag, _name).GetEnumerator(); }
    }
}
