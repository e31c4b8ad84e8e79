// Stands in for the Hyper-V host behind WMI's root\virtualization namespace: the host computer
// system, its management services, virtual machines, settings, snapshots, switches, mounted disks
// and jobs, kept in memory for the process; objects by class and path, queries and associations.
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Management
{
    internal static partial class HyperVHost
    {
        internal const string Namespace = @"root\virtualization";
        private const string Managed = "Caption Description ElementName ";
        private const string Logical = Managed + "InstallDate:datetime *Name OperationalStatus:uint16[] StatusDescriptions:string[] Status HealthState:uint16 EnabledState:uint16 OtherEnabledState RequestedState:uint16 EnabledDefault:uint16 TimeOfLastStateChange:datetime ";
        private const string Service = Logical + "*SystemCreationClassName *SystemName *CreationClassName PrimaryOwnerName PrimaryOwnerContact StartMode Started:boolean";
        private const string System = Logical + "*CreationClassName NameFormat PrimaryOwnerContact PrimaryOwnerName Roles:string[] Dedicated:uint16[] IdentifyingDescriptions:string[] OtherDedicatedDescriptions:string[] OtherIdentifyingInfo:string[] PowerManagementCapabilities:uint16[] ResetCapability:uint16 ";
        private const string Setting = Managed + "*InstanceID SettingType:uint16 SystemName VirtualSystemType:uint16 OtherVirtualSystemType AutoActivate:boolean CreationTime:datetime ";
        private const string ComputerSystem = "Msvm_ComputerSystem", SystemSettings = "Msvm_VirtualSystemSettingData", GlobalSettings = "Msvm_VirtualSystemGlobalSettingData",
            JobClass = "Msvm_ConcreteJob", Switch = "Msvm_VirtualSwitch", MountedImage = "Msvm_MountedStorageImage";

        // class -> its properties ("*" marks a key, ":type" a type other than string)
        private static readonly Dictionary<string, string> Classes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { ComputerSystem, System + "OnTimeInMilliseconds:uint64 ProcessID:uint32 TimeOfLastConfigurationChange:datetime" },
            { Switch, System + "MaxChimneyOffloads:uint32 MaxVMQOffloads:uint32 NumLearnableAddresses:uint32 ScopeOfResidence" },
            { "Msvm_VirtualSystemManagementService", Service },
            { "Msvm_ImageManagementService", Service },
            { "Msvm_VirtualSwitchManagementService", Service },
            { SystemSettings, Setting + "BaseBoardSerialNumber BiosGuid BiosNumLock:boolean BiosSerialNumber BootOrder:uint16[] ChassisAssetTag ChassisSerialNumber Notes NumaNodeList:uint16[] NumaNodesAreRequired:boolean Parent" },
            { GlobalSettings, Setting + "AdditionalRecoveryInformation AllowFullSCSICommandSet:boolean AutomaticRecoveryAction:uint16 AutomaticShutdownAction:uint16 AutomaticStartupAction:uint16 AutomaticStartupActionDelay:datetime DebugChannelId:uint32 ExternalDataRoot ScopeOfResidence SnapshotDataRoot Version" },
            { JobClass, Managed + "*InstanceID Name JobState:uint16 PercentComplete:uint16 ErrorCode:uint16 ErrorDescription TimeSubmitted:datetime" },
            { MountedImage, Managed + "*InstanceID Name Type:uint16" },
            { "Msvm_VirtualHardDiskInfo", "Type:uint16 FileSize:uint64 MaxInternalSize:uint64 InSavedState:boolean InUse:boolean ParentPath" },
            { "Msvm_VirtualSystemImportSettingData", Managed + "*InstanceID GenerateNewId:boolean CreateCopy:boolean Name SourceVmDataRoot SourceSnapshotDataRoot SourceVhdDataRoot TargetVmDataRoot TargetSnapshotDataRoot TargetVhdDataRoot SecurityScope CurrentResourcePaths:string[] SourceResourcePaths:string[] TargetResourcePaths:string[] SourceNetworkConnections:string[] TargetNetworkConnections:string[]" },
        };

        private static readonly object Gate = new object();
        private static readonly List<ManagementBaseObject> Store = new List<ManagementBaseObject>();
        private static readonly List<KeyValuePair<ManagementBaseObject, ManagementBaseObject>> Links = new List<KeyValuePair<ManagementBaseObject, ManagementBaseObject>>();
        private static readonly ManagementBaseObject Host;

        static HyperVHost()
        {
            var machine = Environment.MachineName;
            var started = Now();
            Host = Add(New(ComputerSystem, "CreationClassName", ComputerSystem, "Name", machine, "ElementName", machine, "Caption", "Hosting Computer System",
                "Description", "Microsoft Hosting Computer System", "EnabledState", 2, "RequestedState", 2, "EnabledDefault", 2, "HealthState", 5,
                "OperationalStatus", new[] { 2 }, "InstallDate", started, "TimeOfLastStateChange", started, "TimeOfLastConfigurationChange", started, "OnTimeInMilliseconds", 0));
            foreach (var service in new[] { "Msvm_VirtualSystemManagementService|vmms|Virtual System Management Service", "Msvm_ImageManagementService|vhdsvc|Image Management Service", "Msvm_VirtualSwitchManagementService|nvspwmi|Virtual Switch Management Service" })
            {
                var part = service.Split('|');
                Link(Host, Add(New(part[0], "CreationClassName", part[0], "Name", part[1], "ElementName", part[2], "Caption", part[2], "Description", part[2],
                    "SystemCreationClassName", ComputerSystem, "SystemName", machine, "InstallDate", started, "TimeOfLastStateChange", started,
                    "OperationalStatus", new[] { 2 }, "StatusDescriptions", new[] { "OK" }, "HealthState", 5, "EnabledState", 2, "RequestedState", 12, "EnabledDefault", 2,
                    "PrimaryOwnerName", "Administrators", "PrimaryOwnerContact", machine + @"\Administrators", "StartMode", "Auto", "Started", true)));
            }
        }

        private static string Now() { return ManagementDateTimeConverter.ToDmtfDateTime(DateTime.Now); }

        private static string Canonical(string className)
        {
            var name = Classes.Keys.FirstOrDefault(k => string.Equals(k, className, StringComparison.OrdinalIgnoreCase));
            if (name == null)
                throw new ManagementException("Invalid class: " + className);
            return name;
        }

        private static void CheckNamespace(string namespacePath)
        {
            if (!string.Equals((namespacePath ?? "").Replace('/', '\\').TrimStart('\\'), Namespace, StringComparison.OrdinalIgnoreCase))
                throw new ManagementException("Invalid namespace: " + namespacePath);
        }

        // a new object of the class, every property null, then the given name/value pairs
        internal static ManagementBaseObject New(string className, params object[] values)
        {
            var mo = FromSpec(Canonical(className), Classes[Canonical(className)]);
            Set(mo, values);
            return mo;
        }

        private static ManagementBaseObject FromSpec(string className, string spec)
        {
            var mo = new ManagementBaseObject(className);
            foreach (var item in spec.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var part = item.TrimStart('*').Split(':');
                mo.Props.Add(new PropertyData(part[0], part.Length > 1 ? part[1] : "string", null));
            }
            return mo;
        }

        private static void Set(ManagementBaseObject mo, params object[] values)
        {
            for (var i = 0; i < values.Length; i += 2)
                mo[(string)values[i]] = values[i + 1];
        }

        private static ManagementBaseObject Add(ManagementBaseObject mo)
        {
            Store.Add(mo);
            return mo;
        }

        private static void Link(ManagementBaseObject a, ManagementBaseObject b)
        {
            Links.Add(new KeyValuePair<ManagementBaseObject, ManagementBaseObject>(a, b));
        }

        private static IEnumerable<ManagementBaseObject> Linked(ManagementBaseObject mo)
        {
            return Links.Where(l => l.Key == mo).Select(l => l.Value).Concat(Links.Where(l => l.Value == mo).Select(l => l.Key)).Distinct().ToList();
        }

        private static void Remove(ManagementBaseObject mo)
        {
            Store.Remove(mo);
            Links.RemoveAll(l => l.Key == mo || l.Value == mo);
        }

        private static bool Is(ManagementBaseObject mo, string className)
        {
            return string.Equals(mo.ClassName, className, StringComparison.OrdinalIgnoreCase);
        }

        private static IEnumerable<string> KeyNames(string className)
        {
            return Classes[className].Split(' ').Where(s => s.StartsWith("*", StringComparison.Ordinal)).Select(s => s.Substring(1).Split(':')[0]);
        }

        private static ManagementPath PathOf(ManagementBaseObject mo)
        {
            return new ManagementPath
            {
                Server = Environment.MachineName,
                NamespacePath = Namespace,
                ClassName = mo.ClassName,
                Keys = string.Join(",", KeyNames(mo.ClassName).Select(k => k + "=\"" + ((string)mo[k]).Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"")),
            };
        }

        private static ManagementObject Copy(ManagementBaseObject mo)
        {
            var copy = new ManagementObject(PathOf(mo)) { Loaded = true };
            CopyProperties(mo, copy);
            return copy;
        }

        private static void CopyProperties(ManagementBaseObject from, ManagementBaseObject to)
        {
            to.Props = from.Props.Select(p => new PropertyData(p.Name, p.Type, p.Value)).ToList();
        }

        // the stored object a path names, or null
        private static ManagementBaseObject Resolve(ManagementPath path)
        {
            if (path.Keys == null)
                return null;
            var keys = Regex.Matches(path.Keys, "(\\w+)=\"((?:[^\"\\\\]|\\\\.)*)\"").Cast<Match>()
                .ToDictionary(m => m.Groups[1].Value, m => Regex.Replace(m.Groups[2].Value, @"\\(.)", "$1"), StringComparer.OrdinalIgnoreCase);
            return Store.FirstOrDefault(mo => Is(mo, path.ClassName)
                && KeyNames(mo.ClassName).All(k => keys.ContainsKey(k) && string.Equals((string)mo[k], keys[k], StringComparison.OrdinalIgnoreCase)));
        }

        internal static void Load(ManagementObject target)
        {
            lock (Gate)
            {
                if (target.ObjPath.NamespacePath != null)
                    CheckNamespace(target.ObjPath.NamespacePath);
                var mo = Resolve(target.ObjPath);
                if (mo == null)
                    throw new ManagementException("Not found: " + target.ObjPath.Path);
                target.ClassName = mo.ClassName;
                target.ObjPath = PathOf(mo);
                CopyProperties(mo, target);
                target.Loaded = true;
            }
        }

        internal static ManagementObjectCollection Instances(string namespacePath, string className)
        {
            lock (Gate)
            {
                CheckNamespace(namespacePath);
                Canonical(className);
                return new ManagementObjectCollection(Store.Where(mo => Is(mo, className)).Select(Copy));
            }
        }

        internal static ManagementObject CreateInstance(string namespacePath, string className)
        {
            CheckNamespace(namespacePath);
            var template = New(className);
            var mo = new ManagementObject(new ManagementPath { Server = Environment.MachineName, NamespacePath = Namespace, ClassName = template.ClassName }) { Loaded = true };
            CopyProperties(template, mo);
            return mo;
        }

        // SELECT * FROM Class [WHERE Property = 'value']
        internal static ManagementObjectCollection Query(string namespacePath, string wql)
        {
            var match = Regex.Match(wql, @"^\s*SELECT\s+\*\s+FROM\s+(\w+)(?:\s+WHERE\s+(\w+)\s*=\s*'((?:[^'\\]|\\.)*)')?\s*$", RegexOptions.IgnoreCase);
            if (!match.Success)
                throw new ManagementException("Invalid query: " + wql);
            lock (Gate)
            {
                CheckNamespace(namespacePath);
                var className = Canonical(match.Groups[1].Value);
                var found = Store.Where(mo => Is(mo, className));
                if (match.Groups[2].Success)
                {
                    var property = match.Groups[2].Value;
                    var value = Regex.Replace(match.Groups[3].Value, @"\\(.)", "$1");
                    if (!New(className).Props.Any(p => string.Equals(p.Name, property, StringComparison.OrdinalIgnoreCase)))
                        throw new ManagementException("Invalid query: " + wql);
                    found = found.Where(mo => string.Equals(Convert.ToString(mo[property], Globalization.CultureInfo.InvariantCulture), value, StringComparison.OrdinalIgnoreCase));
                }
                return new ManagementObjectCollection(found.Select(Copy));
            }
        }

        internal static ManagementObjectCollection Related(ManagementObject target, string relatedClass)
        {
            lock (Gate)
            {
                var mo = Resolve(target.ObjPath);
                if (mo == null)
                    throw new ManagementException("Not found: " + target.ObjPath.Path);
                return new ManagementObjectCollection(Linked(mo).Where(r => relatedClass == null || Is(r, relatedClass)).Select(Copy));
            }
        }
    }
}
