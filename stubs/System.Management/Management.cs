// Stands in for System.Management (WMI), an empty shell on Mono: the types and members that
// System.Management.HyperV (003) calls, answered by the in-memory Hyper-V host (HyperVHost.cs).
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace System.Management
{
    public enum TextFormat { Mof = 0, CimDtd20 = 1, WmiDtd20 = 2 }

    public class ManagementException : Exception
    {
        public ManagementException(string message) : base(message) { }
    }

    public class PropertyData
    {
        private object value;
        internal readonly string Type;

        internal PropertyData(string name, string type, object value)
        {
            Name = name;
            Type = type;
            Value = value;
        }

        public string Name { get; private set; }
        public object Value { get { return value; } set { this.value = CimText.Coerce(Type, value); } }
    }

    public class PropertyDataCollection : IEnumerable
    {
        private readonly ManagementBaseObject owner;
        internal PropertyDataCollection(ManagementBaseObject owner) { this.owner = owner; }

        public int Count { get { return owner.Props.Count; } }
        public PropertyData this[string propertyName] { get { return owner.Find(propertyName); } }
        public IEnumerator GetEnumerator() { return owner.Props.GetEnumerator(); }
    }

    public class ManagementBaseObject : IDisposable
    {
        internal string ClassName;
        internal ManagementPath ObjPath;
        internal List<PropertyData> Props = new List<PropertyData>();

        internal ManagementBaseObject(string className) { ClassName = className; }

        public PropertyDataCollection Properties { get { Bind(); return new PropertyDataCollection(this); } }
        public object this[string propertyName] { get { return Find(propertyName).Value; } set { Find(propertyName).Value = value; } }
        public ManagementPath ClassPath { get { Bind(); return new ManagementPath { Server = ObjPath?.Server, NamespacePath = ObjPath?.NamespacePath, ClassName = ClassName }; } }

        public string GetText(TextFormat format)
        {
            Bind();
            return format == TextFormat.Mof ? CimText.Mof(this, "") : CimText.Xml(this).ToString(Xml.Linq.SaveOptions.DisableFormatting);
        }

        public virtual void Dispose() { }

        internal virtual void Bind() { }

        internal PropertyData Find(string name)
        {
            Bind();
            if (name.StartsWith("__", StringComparison.Ordinal))
                return new PropertyData(name, "object", SystemProperty(name.ToUpperInvariant()));
            var found = Props.FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
            if (found == null)
                throw new ManagementException("Not found: " + ClassName + "." + name);
            return found;
        }

        private object SystemProperty(string name)
        {
            switch (name)
            {
                case "__CLASS": return ClassName;
                case "__GENUS": return this is ManagementClass ? 1 : 2;
                case "__SERVER": return ObjPath?.Server;
                case "__NAMESPACE": return ObjPath?.NamespacePath;
                case "__PATH": return ObjPath?.Keys == null ? null : ObjPath.Path;
                case "__RELPATH": return ObjPath?.Keys == null ? null : ObjPath.RelativePath;
                case "__PROPERTY_COUNT": return Props.Count;
                default: throw new ManagementException("Not found: " + name);
            }
        }
    }

    public class ManagementPath
    {
        internal string Server;
        internal string Keys;

        public ManagementPath() { }
        public ManagementPath(string path) { Path = path; }

        public string NamespacePath { get; set; }
        public string ClassName { get; set; }
        internal string RelativePath { get { return ClassName + (Keys == null ? "" : "." + Keys); } }

        public string Path
        {
            get
            {
                if (NamespacePath == null)
                    return RelativePath;
                return (Server == null ? "" : @"\\" + Server + @"\") + NamespacePath + (ClassName == null ? "" : ":" + RelativePath);
            }
            set
            {
                var rest = value ?? "";
                if (rest.StartsWith(@"\\", StringComparison.Ordinal))
                {
                    var end = rest.IndexOf('\\', 2);
                    Server = rest.Substring(2, end - 2);
                    rest = rest.Substring(end + 1);
                }
                var colon = rest.IndexOf(':');
                if (colon >= 0)
                {
                    NamespacePath = rest.Substring(0, colon);
                    rest = rest.Substring(colon + 1);
                }
                var dot = rest.IndexOf('.');
                ClassName = dot < 0 ? rest : rest.Substring(0, dot);
                Keys = dot < 0 ? null : rest.Substring(dot + 1);
            }
        }

        public override string ToString() { return Path; }
    }

    public class ManagementScope
    {
        internal readonly string NamespacePath;
        internal ManagementScope(string namespacePath) { NamespacePath = namespacePath; }
    }

    public class ObjectGetOptions { }

    public class InvokeMethodOptions
    {
        public TimeSpan Timeout { get; set; }
    }

    public class ObjectQuery
    {
        public ObjectQuery(string query) { QueryString = query; }
        public string QueryString { get; set; }
    }

    public class ManagementObject : ManagementBaseObject
    {
        internal bool Loaded;

        public ManagementObject(string path) : this(new ManagementPath(path)) { }
        internal ManagementObject(ManagementPath path) : base(path.ClassName) { ObjPath = path; }

        public ManagementPath Path { get { return ObjPath; } }
        public ManagementScope Scope { get { return new ManagementScope(ObjPath.NamespacePath ?? HyperVHost.Namespace); } }

        public void Get() { HyperVHost.Load(this); }

        internal override void Bind()
        {
            if (!Loaded)
                Get();
        }

        public ManagementBaseObject GetMethodParameters(string methodName)
        {
            return HyperVHost.MethodOf(ClassName, methodName).InParameters;
        }

        public ManagementBaseObject InvokeMethod(string methodName, ManagementBaseObject inParameters, InvokeMethodOptions options)
        {
            return HyperVHost.Invoke(this, methodName, inParameters);
        }

        public object InvokeMethod(string methodName, object[] args)
        {
            var inParameters = GetMethodParameters(methodName);
            for (var i = 0; i < args.Length; i++)
                inParameters.Props[i].Value = args[i];
            return InvokeMethod(methodName, inParameters, null)["ReturnValue"];
        }

        public ManagementObjectCollection GetRelated() { return GetRelated(null); }
        public ManagementObjectCollection GetRelated(string relatedClass) { return HyperVHost.Related(this, relatedClass); }

        public override string ToString() { return ObjPath.Path; }
    }

    public class ManagementClass : ManagementObject
    {
        public ManagementClass(ManagementPath path) : base(path) { Loaded = true; }

        public ManagementClass(ManagementScope scope, ManagementPath path, ObjectGetOptions options)
            : this(new ManagementPath { NamespacePath = scope.NamespacePath, ClassName = path.ClassName }) { }

        public MethodDataCollection Methods { get { return HyperVHost.Methods(ObjPath.NamespacePath, ClassName); } }
        public ManagementObjectCollection GetInstances() { return HyperVHost.Instances(ObjPath.NamespacePath, ClassName); }
        public ManagementObject CreateInstance() { return HyperVHost.CreateInstance(ObjPath.NamespacePath, ClassName); }
    }

    public class MethodData
    {
        internal MethodData(string name, ManagementBaseObject inParameters, ManagementBaseObject outParameters)
        {
            Name = name;
            InParameters = inParameters;
            OutParameters = outParameters;
        }

        public string Name { get; private set; }
        public ManagementBaseObject InParameters { get; private set; }
        public ManagementBaseObject OutParameters { get; private set; }
    }

    public class MethodDataCollection : IEnumerable
    {
        private readonly List<MethodData> methods;
        internal MethodDataCollection(IEnumerable<MethodData> methods) { this.methods = methods.ToList(); }
        public IEnumerator GetEnumerator() { return methods.GetEnumerator(); }
    }

    public class ManagementObjectCollection : IEnumerable, IDisposable
    {
        private readonly List<ManagementObject> objects;
        internal ManagementObjectCollection(IEnumerable<ManagementObject> objects) { this.objects = objects.ToList(); }

        public int Count { get { return objects.Count; } }
        public ManagementObjectEnumerator GetEnumerator() { return new ManagementObjectEnumerator(objects.GetEnumerator()); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
        public void Dispose() { }

        public class ManagementObjectEnumerator : IEnumerator
        {
            private readonly IEnumerator<ManagementObject> items;
            internal ManagementObjectEnumerator(IEnumerator<ManagementObject> items) { this.items = items; }

            public ManagementBaseObject Current { get { return items.Current; } }
            object IEnumerator.Current { get { return Current; } }
            public bool MoveNext() { return items.MoveNext(); }
            public void Reset() { items.Reset(); }
        }
    }

    public class ManagementObjectSearcher : IDisposable
    {
        private readonly ManagementScope scope;
        private readonly ObjectQuery query;

        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query)
        {
            this.scope = scope;
            this.query = query;
        }

        public ManagementObjectCollection Get() { return HyperVHost.Query(scope.NamespacePath, query.QueryString); }
        public void Dispose() { }
    }

    public static class ManagementDateTimeConverter
    {
        public static DateTime ToDateTime(string dmtfDate)
        {
            var local = DateTime.ParseExact(dmtfDate.Substring(0, 21), "yyyyMMddHHmmss.ffffff", CultureInfo.InvariantCulture);
            var offset = TimeSpan.FromMinutes(int.Parse(dmtfDate.Substring(21), CultureInfo.InvariantCulture));
            return new DateTimeOffset(local, offset).LocalDateTime;
        }

        internal static string ToDmtfDateTime(DateTime date)
        {
            var offset = (int)TimeZoneInfo.Local.GetUtcOffset(date).TotalMinutes;
            return date.ToString("yyyyMMddHHmmss.ffffff", CultureInfo.InvariantCulture) + (offset < 0 ? "-" : "+") + Math.Abs(offset).ToString("000");
        }
    }
}
