// Stands in for the methods of Hyper-V's WMI services (virtual system, image and switch management)
// and of a mounted storage image: each changes the in-memory host, the long ones through a job that
// ends Completed or Exception with its error; disks and exports are files written where the call says.
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace System.Management
{
    internal static partial class HyperVHost
    {
        private delegate uint Body(ManagementBaseObject target, ManagementBaseObject inParameters, ManagementBaseObject outParameters);

        private sealed class Method
        {
            internal readonly string In, Out;
            internal readonly Body Run;
            internal Method(string inSpec, string outSpec, Body run) { In = inSpec; Out = outSpec; Run = run; }
        }

        private const string Vsms = "Msvm_VirtualSystemManagementService.", Ims = "Msvm_ImageManagementService.";
        private static readonly string[] SnapshotIdentity = { "Caption", "ElementName", "InstanceID", "SettingType", "CreationTime", "Parent" };
        private static readonly Dictionary<ManagementBaseObject, ManagementBaseObject> SnapshotParent = new Dictionary<ManagementBaseObject, ManagementBaseObject>();
        private static readonly Dictionary<ManagementBaseObject, ManagementBaseObject> LastSnapshot = new Dictionary<ManagementBaseObject, ManagementBaseObject>();

        private static readonly Dictionary<string, Method> MethodTable = new Dictionary<string, Method>(StringComparer.OrdinalIgnoreCase)
        {
            { Vsms + "DefineVirtualSystem", new Method("SystemSettingData ResourceSettingData:string[] SourceSetting:ref", "DefinedSystem:ref Job:ref", DefineVirtualSystem) },
            { Vsms + "DestroyVirtualSystem", new Method("ComputerSystem:ref", "Job:ref", DestroyVirtualSystem) },
            { Vsms + "CreateVirtualSystemSnapshot", new Method("SourceSystem:ref", "SnapshotSettingData:ref Job:ref", CreateVirtualSystemSnapshot) },
            { Vsms + "ApplyVirtualSystemSnapshot", new Method("ComputerSystem:ref SnapshotSettingData:ref", "Job:ref", ApplyVirtualSystemSnapshot) },
            { Vsms + "RemoveVirtualSystemSnapshot", new Method("SnapshotSettingData:ref", "Job:ref", (t, i, o) => RemoveSnapshots(i, o, false)) },
            { Vsms + "RemoveVirtualSystemSnapshotTree", new Method("SnapshotSettingData:ref", "Job:ref", (t, i, o) => RemoveSnapshots(i, o, true)) },
            { Vsms + "ExportVirtualSystemEx", new Method("ComputerSystem:ref ExportDirectory ExportSettingData", "Job:ref", ExportVirtualSystemEx) },
            { Vsms + "GetVirtualSystemImportSettingData", new Method("ImportDirectory", "ImportSettingData:object Job:ref", GetVirtualSystemImportSettingData) },
            { Ims + "CreateFixedVirtualHardDisk", new Method("Path MaxInternalSize:uint64", "Job:ref", (t, i, o) => CreateDisk(i, o, Vhd.Fixed)) },
            { Ims + "CreateDynamicVirtualHardDisk", new Method("Path MaxInternalSize:uint64", "Job:ref", (t, i, o) => CreateDisk(i, o, Vhd.Dynamic)) },
            { Ims + "CreateDifferencingVirtualHardDisk", new Method("Path ParentPath", "Job:ref", (t, i, o) => CreateDisk(i, o, Vhd.Differencing)) },
            { Ims + "GetVirtualHardDiskInfo", new Method("Path", "Info Job:ref", GetVirtualHardDiskInfo) },
            { Ims + "Mount", new Method("Path", "Job:ref", Mount) },
            { Ims + "Unmount", new Method("Path", "Job:ref", (t, i, o) => Unmount(Text(i, "Path"), o)) },
            { MountedImage + ".Unmount", new Method("", "", (t, i, o) => { Remove(t); return 0; }) },
            { "Msvm_VirtualSwitchManagementService.CreateSwitch", new Method("FriendlyName Name NumLearnableAddresses:uint32 ScopeofResidence", "CreatedVirtualSwitch:ref", CreateSwitch) },
        };

        internal static MethodData MethodOf(string className, string methodName)
        {
            var key = MethodTable.Keys.FirstOrDefault(k => string.Equals(k, Canonical(className) + "." + methodName, StringComparison.OrdinalIgnoreCase));
            if (key == null)
                throw new ManagementException("Invalid method: " + className + "." + methodName);
            var method = MethodTable[key];
            return new MethodData(key.Substring(key.IndexOf('.') + 1), method.In.Length == 0 ? null : FromSpec("__PARAMETERS", method.In), FromSpec("__PARAMETERS", method.Out + " ReturnValue:uint32"));
        }

        internal static MethodDataCollection Methods(string namespacePath, string className)
        {
            lock (Gate)
            {
                CheckNamespace(namespacePath);
                var prefix = Canonical(className) + ".";
                return new MethodDataCollection(MethodTable.Keys.Where(k => k.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).Select(k => MethodOf(className, k.Substring(prefix.Length))));
            }
        }

        // the return value: 0 done, 4096 a job was started, 32773 a parameter is wrong, 32768 failed
        internal static ManagementBaseObject Invoke(ManagementObject target, string methodName, ManagementBaseObject inParameters)
        {
            lock (Gate)
            {
                var mo = Resolve(target.ObjPath);
                if (mo == null)
                    throw new ManagementException("Not found: " + target.ObjPath.Path);
                var method = MethodOf(mo.ClassName, methodName);
                var outParameters = method.OutParameters;
                uint result;
                try
                {
                    result = MethodTable[mo.ClassName + "." + method.Name].Run(mo, inParameters ?? method.InParameters, outParameters);
                }
                catch (ArgumentException)
                {
                    result = 32773;
                }
                catch (Exception)
                {
                    result = 32768;
                }
                outParameters["ReturnValue"] = result;
                return outParameters;
            }
        }

        private static uint RunJob(ManagementBaseObject outParameters, string caption, Action<ManagementBaseObject> work)
        {
            var job = Add(New(JobClass, "InstanceID", Guid.NewGuid().ToString().ToUpperInvariant(), "Caption", caption, "Description", caption, "ElementName", caption,
                "JobState", 4, "PercentComplete", 0, "TimeSubmitted", Now()));
            try
            {
                work(job);
                Set(job, "JobState", 7, "PercentComplete", 100, "ErrorCode", 0);
            }
            catch (Exception e)
            {
                Set(job, "JobState", 10, "ErrorCode", 32768, "ErrorDescription", e.Message);
            }
            outParameters["Job"] = PathOf(job).Path;
            return 4096;
        }

        private static string Text(ManagementBaseObject inParameters, string name)
        {
            var value = (string)inParameters[name];
            if (string.IsNullOrEmpty(value))
                throw new ArgumentException(name);
            return value;
        }

        private static ManagementBaseObject Ref(ManagementBaseObject inParameters, string name, string className)
        {
            var mo = Resolve(new ManagementPath(Text(inParameters, name)));
            if (mo == null || !Is(mo, className))
                throw new ArgumentException(name);
            return mo;
        }

        private static ManagementBaseObject Vm(ManagementBaseObject inParameters, string name)
        {
            var vm = Ref(inParameters, name, ComputerSystem);
            if (vm == Host)
                throw new ArgumentException(name);
            return vm;
        }

        private static bool IsSnapshot(ManagementBaseObject mo)
        {
            return Is(mo, SystemSettings) && (ushort)mo["SettingType"] == 5;
        }

        private static IEnumerable<ManagementBaseObject> Settings(ManagementBaseObject vm)
        {
            return Linked(vm).Where(r => Is(r, SystemSettings) || Is(r, GlobalSettings));
        }

        private static uint DefineVirtualSystem(ManagementBaseObject target, ManagementBaseObject inParameters, ManagementBaseObject outParameters)
        {
            var global = New(GlobalSettings);
            foreach (var p in CimText.Read((string)inParameters["SystemSettingData"] ?? "<INSTANCE/>").First().Props.Where(p => p.Value != null))
                global[p.Name] = p.Value;
            var id = Guid.NewGuid().ToString().ToUpperInvariant();
            var name = (string)global["ElementName"] ?? "New Virtual Machine";
            var now = Now();
            var vm = Add(New(ComputerSystem, "CreationClassName", ComputerSystem, "Name", id, "ElementName", name, "Caption", "Virtual Machine", "Description", "Microsoft Virtual Machine",
                "EnabledState", 3, "RequestedState", 3, "EnabledDefault", 2, "HealthState", 5, "OperationalStatus", new[] { 2 },
                "InstallDate", now, "TimeOfLastStateChange", now, "TimeOfLastConfigurationChange", now, "OnTimeInMilliseconds", 0));
            Set(global, "InstanceID", "Microsoft:" + id, "SystemName", id, "ElementName", name, "Caption", "Virtual System Global Setting Data", "SettingType", 3, "CreationTime", now);
            Link(vm, Add(global));
            Link(vm, Add(New(SystemSettings, "InstanceID", "Microsoft:" + id, "SystemName", id, "ElementName", name, "Caption", "Virtual System Setting Data", "SettingType", 3,
                "CreationTime", now, "BiosGuid", Guid.NewGuid().ToString("B").ToUpperInvariant(), "BiosNumLock", false, "BootOrder", new[] { 1, 2, 3, 0 }, "NumaNodesAreRequired", false)));
            Link(Host, vm);
            outParameters["DefinedSystem"] = PathOf(vm).Path;
            return 0;
        }

        private static uint DestroyVirtualSystem(ManagementBaseObject target, ManagementBaseObject inParameters, ManagementBaseObject outParameters)
        {
            var vm = Vm(inParameters, "ComputerSystem");
            return RunJob(outParameters, "Destroy virtual machine", job =>
            {
                foreach (var settings in Settings(vm))
                {
                    Remove(settings);
                    SnapshotParent.Remove(settings);
                }
                Remove(vm);
                LastSnapshot.Remove(vm);
            });
        }

        private static uint CreateVirtualSystemSnapshot(ManagementBaseObject target, ManagementBaseObject inParameters, ManagementBaseObject outParameters)
        {
            var vm = Vm(inParameters, "SourceSystem");
            return RunJob(outParameters, "Create virtual system snapshot", job =>
            {
                var snapshot = Add(New(SystemSettings));
                CopyProperties(Settings(vm).First(s => Is(s, SystemSettings) && !IsSnapshot(s)), snapshot);
                var now = DateTime.Now;
                Set(snapshot, "InstanceID", "Microsoft:" + Guid.NewGuid().ToString().ToUpperInvariant(), "SettingType", 5, "Caption", "Snapshot Setting Data",
                    "CreationTime", ManagementDateTimeConverter.ToDmtfDateTime(now), "ElementName", string.Format(CultureInfo.InvariantCulture, "{0} - ({1:M/d/yyyy - h:mm:ss tt})", vm["ElementName"], now));
                ManagementBaseObject last;
                SnapshotParent[snapshot] = LastSnapshot.TryGetValue(vm, out last) ? last : null;
                snapshot["Parent"] = ParentPath(last);
                LastSnapshot[vm] = snapshot;
                Link(vm, snapshot);
                Link(job, vm);
                Link(job, snapshot);
                outParameters["SnapshotSettingData"] = PathOf(snapshot).Path;
            });
        }

        private static ManagementBaseObject Snapshot(ManagementBaseObject inParameters)
        {
            var snapshot = Ref(inParameters, "SnapshotSettingData", SystemSettings);
            if (!IsSnapshot(snapshot))
                throw new ArgumentException("SnapshotSettingData");
            return snapshot;
        }

        private static uint ApplyVirtualSystemSnapshot(ManagementBaseObject target, ManagementBaseObject inParameters, ManagementBaseObject outParameters)
        {
            var vm = Vm(inParameters, "ComputerSystem");
            var snapshot = Snapshot(inParameters);
            if (!Settings(vm).Contains(snapshot))
                throw new ArgumentException("SnapshotSettingData");
            return RunJob(outParameters, "Apply virtual system snapshot", job =>
            {
                var current = Settings(vm).First(s => Is(s, SystemSettings) && !IsSnapshot(s));
                foreach (var p in snapshot.Props.Where(p => !SnapshotIdentity.Contains(p.Name)))
                    current[p.Name] = p.Value;
                LastSnapshot[vm] = snapshot;
                Link(job, vm);
            });
        }

        // one snapshot (its children move up to its parent) or the snapshot and all taken after it
        private static uint RemoveSnapshots(ManagementBaseObject inParameters, ManagementBaseObject outParameters, bool tree)
        {
            var snapshot = Snapshot(inParameters);
            return RunJob(outParameters, tree ? "Remove virtual system snapshot tree" : "Remove virtual system snapshot", job =>
            {
                var removed = tree ? Tree(snapshot) : new List<ManagementBaseObject> { snapshot };
                var parent = SnapshotParent[snapshot];
                foreach (var child in SnapshotParent.Where(p => p.Value == snapshot && !removed.Contains(p.Key)).Select(p => p.Key).ToList())
                {
                    SnapshotParent[child] = parent;
                    child["Parent"] = ParentPath(parent);
                }
                var vm = Linked(snapshot).First(r => Is(r, ComputerSystem));
                ManagementBaseObject last;
                if (LastSnapshot.TryGetValue(vm, out last) && removed.Contains(last))
                    LastSnapshot[vm] = parent;
                foreach (var mo in removed)
                {
                    Remove(mo);
                    SnapshotParent.Remove(mo);
                }
            });
        }

        // a snapshot's Parent: the object path of the snapshot it was taken after, none for the first
        private static string ParentPath(ManagementBaseObject parent)
        {
            return parent == null ? null : PathOf(parent).Path;
        }

        private static List<ManagementBaseObject> Tree(ManagementBaseObject snapshot)
        {
            return new[] { snapshot }.Concat(SnapshotParent.Where(p => p.Value == snapshot).SelectMany(p => Tree(p.Key))).ToList();
        }

        // <ExportDirectory>\<name>\Virtual Machines\<id>.exp, Snapshots\<id>.exp and Virtual Hard Disks\
        private static uint ExportVirtualSystemEx(ManagementBaseObject target, ManagementBaseObject inParameters, ManagementBaseObject outParameters)
        {
            var vm = Vm(inParameters, "ComputerSystem");
            var directory = Text(inParameters, "ExportDirectory");
            return RunJob(outParameters, "Export virtual machine", job =>
            {
                Link(job, vm);
                var root = Path.Combine(directory, (string)vm["ElementName"]);
                if (Directory.Exists(root))
                    throw new IOException("The export folder '" + root + "' already exists.");
                Directory.CreateDirectory(Path.Combine(root, "Virtual Hard Disks"));
                var settings = Settings(vm).ToList();
                WriteExport(Path.Combine(root, "Virtual Machines", vm["Name"] + ".exp"), new[] { vm }.Concat(settings.Where(s => !IsSnapshot(s))));
                foreach (var snapshot in settings.Where(IsSnapshot))
                    WriteExport(Path.Combine(root, "Snapshots", ((string)snapshot["InstanceID"]).Split(':').Last() + ".exp"), new[] { snapshot });
            });
        }

        private static void WriteExport(string file, IEnumerable<ManagementBaseObject> objects)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            new XElement("DECLGROUP", objects.Select(o => new XElement("VALUE.OBJECT", CimText.Xml(o)))).Save(file);
        }

        private static uint GetVirtualSystemImportSettingData(ManagementBaseObject target, ManagementBaseObject inParameters, ManagementBaseObject outParameters)
        {
            var directory = Text(inParameters, "ImportDirectory");
            var machines = Path.Combine(directory, "Virtual Machines");
            var exported = Directory.Exists(machines) ? Directory.GetFiles(machines, "*.exp") : new string[0];
            if (exported.Length != 1)
                throw new IOException("No exported virtual machine in '" + directory + "'.");
            var vm = CimText.Read(File.ReadAllText(exported[0])).First(o => Is(o, ComputerSystem));
            var disks = Path.Combine(directory, "Virtual Hard Disks");
            outParameters["ImportSettingData"] = New("Msvm_VirtualSystemImportSettingData", "InstanceID", "Microsoft:" + vm["Name"], "Caption", "Virtual System Import Setting Data",
                "ElementName", "Import Setting Data", "Name", vm["ElementName"], "GenerateNewId", false, "CreateCopy", false, "SourceVmDataRoot", directory,
                "SourceSnapshotDataRoot", Path.Combine(directory, "Snapshots"), "SourceVhdDataRoot", disks,
                "CurrentResourcePaths", Directory.Exists(disks) ? Directory.GetFiles(disks) : new string[0], "SourceNetworkConnections", new string[0]);
            return 0;
        }

        private static uint CreateDisk(ManagementBaseObject inParameters, ManagementBaseObject outParameters, ushort type)
        {
            var path = Text(inParameters, "Path");
            var parent = type == Vhd.Differencing ? Text(inParameters, "ParentPath") : null;
            var size = parent == null ? Convert.ToUInt64(inParameters["MaxInternalSize"]) : 0;
            if (parent == null && size == 0)
                throw new ArgumentException("MaxInternalSize");
            return RunJob(outParameters, "Create virtual hard disk", job => Vhd.Create(path, type, size, parent));
        }

        private static ManagementBaseObject Mounted(string path)
        {
            return Store.FirstOrDefault(r => Is(r, MountedImage) && Path.GetFullPath((string)r["Name"]) == Path.GetFullPath(path));
        }

        private static ManagementBaseObject MountedOrFail(string path)
        {
            var mounted = Mounted(path);
            if (mounted == null)
                throw new InvalidOperationException("The disk '" + path + "' is not mounted.");
            return mounted;
        }

        private static uint Unmount(string path, ManagementBaseObject outParameters)
        {
            return RunJob(outParameters, "Unmount virtual hard disk", job => Remove(MountedOrFail(path)));
        }

        private static uint GetVirtualHardDiskInfo(ManagementBaseObject target, ManagementBaseObject inParameters, ManagementBaseObject outParameters)
        {
            var path = Text(inParameters, "Path");
            byte[] footer;
            var info = Vhd.Read(path, out footer);
            outParameters["Info"] = New("Msvm_VirtualHardDiskInfo", "Type", info.Type, "FileSize", info.FileSize, "MaxInternalSize", info.Size,
                "InSavedState", info.InSavedState, "InUse", Mounted(path) != null, "ParentPath", info.ParentPath).GetText(TextFormat.CimDtd20);
            return 0;
        }

        private static uint Mount(ManagementBaseObject target, ManagementBaseObject inParameters, ManagementBaseObject outParameters)
        {
            var path = Text(inParameters, "Path");
            return RunJob(outParameters, "Mount virtual hard disk", job =>
            {
                byte[] footer;
                var info = Vhd.Read(path, out footer);
                if (Mounted(path) != null)
                    throw new InvalidOperationException("The disk '" + path + "' is already mounted.");
                Link(job, Add(New(MountedImage, "InstanceID", Guid.NewGuid().ToString().ToUpperInvariant(), "Name", path, "ElementName", Path.GetFileName(path),
                    "Caption", "Mounted Storage Image", "Type", info.Type)));
            });
        }

        private static uint CreateSwitch(ManagementBaseObject target, ManagementBaseObject inParameters, ManagementBaseObject outParameters)
        {
            var name = Text(inParameters, "Name");
            if (Store.Any(r => Is(r, Switch) && string.Equals((string)r["Name"], name, StringComparison.OrdinalIgnoreCase)))
                throw new InvalidOperationException("A virtual switch named '" + name + "' exists.");
            var now = Now();
            var created = Add(New(Switch, "CreationClassName", Switch, "Name", name, "ElementName", (string)inParameters["FriendlyName"] ?? name, "Caption", "Virtual Switch",
                "Description", "Microsoft Virtual Switch", "NumLearnableAddresses", inParameters["NumLearnableAddresses"], "ScopeOfResidence", inParameters["ScopeofResidence"],
                "MaxChimneyOffloads", 0, "MaxVMQOffloads", 0, "EnabledState", 2, "HealthState", 5, "OperationalStatus", new[] { 2 }, "InstallDate", now, "TimeOfLastStateChange", now));
            Link(Host, created);
            outParameters["CreatedVirtualSwitch"] = PathOf(created).Path;
            return 0;
        }
    }
}
