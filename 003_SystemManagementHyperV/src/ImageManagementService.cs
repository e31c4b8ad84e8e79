/*
 * Wraps the single Msvm_ImageManagementService WMI instance so callers can create, inspect, mount
 * and unmount virtual hard disks. The base constructor locates the instance, and each operation
 * follows the same path: fetch that method's parameter object, dump it in debug builds, fill in
 * arguments, then call the base InvokeMethod. Mutating calls pass waitForCompleted so they return
 * only after any started job completes or throw HyperVException. Disk information comes back as
 * embedded-instance XML that VirtualHardDiskInfo parses. Unmount is the exception to the pattern:
 * it finds the mounted image object by query and calls its own Unmount method.
 */
using System.Linq;

namespace System.Management.HyperV
{
    public sealed class ImageManagementService : ManagementServiceBase
    {
        public const string WmiClassName = "Msvm_ImageManagementService";
        
        #region IPS_ObjectManager Properties
        /// <summary>
        /// These getters read values from the instance obtained at construction, and nothing in
        /// this class refreshes it. Getters that call ToString throw NullReferenceException when
        /// the WMI value is null, while direct casts to string return null.
        /// </summary>
        public string Caption { get { return ManagementServiceInstance.Properties["Caption"].Value.ToString(); } }
        public string Description { get { return ManagementServiceInstance.Properties["Description"].Value.ToString(); } }
        public string ElementName { get { return ManagementServiceInstance.Properties["ElementName"].Value.ToString(); } }
        public string InstallDate { get { return ManagementServiceInstance.Properties["InstallDate"].Value.ToString(); } }
        public string Name { get { return ManagementServiceInstance.Properties["Name"].Value.ToString(); } }
        public ushort[] OperationalStatus { get { return (ushort[])ManagementServiceInstance.Properties["OperationalStatus"].Value; } }
        public string[] StatusDescriptions { get { return (string[])ManagementServiceInstance.Properties["StatusDescriptions"].Value; } }
        /// <summary>
        /// Always returns null; the WMI Status property is never read.
        /// </summary>
        public string Status { get { return null; } }
        public HealthStateOption HealthState { get { return (HealthStateOption)ManagementServiceInstance.Properties["HealthState"].Value; } }
        public EnabledStateOption EnabledState { get { return (EnabledStateOption)ManagementServiceInstance.Properties["EnabledState"].Value; } }
        public string OtherEnabledState { get { return (string)ManagementServiceInstance.Properties["OtherEnabledState"].Value; } }
        public EnabledStateOption RequestedState { get { return (EnabledStateOption)ManagementServiceInstance.Properties["RequestedState"].Value; } }
        public EnabledDefaultOption EnabledDefault { get { return (EnabledDefaultOption)ManagementServiceInstance.Properties["EnabledDefault"].Value; } }
        /// <summary>
        /// WMI stores this as a DMTF datetime string, which is converted to DateTime; a null string
        /// becomes a null result instead of an exception.
        /// </summary>
        public DateTime? TimeOfLastStateChange { get { var dmtf = (string)ManagementServiceInstance.Properties["TimeOfLastStateChange"].Value; return dmtf == null ? (DateTime?)null : ManagementDateTimeConverter.ToDateTime(dmtf); } }
        public string SystemCreationClassName { get { return ManagementServiceInstance.Properties["SystemCreationClassName"].Value.ToString(); } }
        public string SystemName { get { return ManagementServiceInstance.Properties["SystemName"].Value.ToString(); } }
        public string CreationClassName { get { return ManagementServiceInstance.Properties["CreationClassName"].Value.ToString(); } }
        public string PrimaryOwnerName { get { return ManagementServiceInstance.Properties["PrimaryOwnerName"].Value.ToString(); } }
        public string PrimaryOwnerContact { get { return ManagementServiceInstance.Properties["PrimaryOwnerContact"].Value.ToString(); } }
        public string StartMode { get { return (string)ManagementServiceInstance.Properties["StartMode"].Value; } }
        /// <summary>
        /// The boolean is round-tripped through text, so a WMI value of true becomes "True" and
        /// parses back to true.
        /// </summary>
        public bool Started { get { return bool.Parse(ManagementServiceInstance.Properties["Started"].Value.ToString()); } }
        #endregion

        /// <summary>
        /// The base constructor resolves the one service instance that every method here uses.
        /// </summary>
        public ImageManagementService()
            : base(WmiClassName)
        {
        }

        /// <summary>
        /// Waits for completion, so on return the disk exists, or a HyperVException has been
        /// thrown.
        /// </summary>
        public void CreateFixedVirtualHardDisk(string path, ulong maxInternalSize)
        {
            var methodName = "CreateFixedVirtualHardDisk";
            using (var methodParms = ManagementServiceInstance.GetMethodParameters(methodName))
            {
                DebugDumpProperties(methodParms);
                methodParms["Path"] = path;
                methodParms["MaxInternalSize"] = maxInternalSize;
                InvokeMethod(methodName, methodParms, waitForCompleted: true);
            }
        }

        /// <summary>
        /// Creates a disk at path backed by the existing disk at parentPath; waits for the job like
        /// the other create calls.
        /// </summary>
        public void CreateDifferencingVirtualHardDisk(string path, string parentPath)
        {
            var methodName = "CreateDifferencingVirtualHardDisk";
            using (var methodParms = ManagementServiceInstance.GetMethodParameters(methodName))
            {
                DebugDumpProperties(methodParms);
                methodParms["Path"] = path;
                methodParms["ParentPath"] = parentPath;
                InvokeMethod(methodName, methodParms, waitForCompleted: true);
            }
        }

        public void CreateDynamicVirtualHardDisk(string path, ulong maxInternalSize)
        {
            var methodName = "CreateDynamicVirtualHardDisk";
            using (var methodParms = ManagementServiceInstance.GetMethodParameters(methodName))
            {
                DebugDumpProperties(methodParms);
                methodParms["Path"] = path;
                methodParms["MaxInternalSize"] = maxInternalSize;
                InvokeMethod(methodName, methodParms, waitForCompleted: true);
            }
        }

        /// <summary>
        /// Invoked without waiting, because the result is read straight from the Info
        /// out-parameter, an XML string parsed into VirtualHardDiskInfo.
        /// </summary>
        public VirtualHardDiskInfo GetVirtualHardDiskInfo(string path)
        {
            var methodName = "GetVirtualHardDiskInfo";
            using (var methodParms = ManagementServiceInstance.GetMethodParameters(methodName))
            {
                DebugDumpProperties(methodParms);
                methodParms["Path"] = path;
                var ret = InvokeMethod(methodName, methodParms);
                return new VirtualHardDiskInfo(ret.OutParameters["Info"].Value.ToString());
            }
        }

        /// <summary>
        /// Waits for the mount job to finish before returning.
        /// </summary>
        public void Mount(string path)
        {
            var methodName = "Mount";
            using (var methodParms = ManagementServiceInstance.GetMethodParameters(methodName))
            {
                DebugDumpProperties(methodParms);
                methodParms["Path"] = path;
                InvokeMethod(methodName, methodParms, waitForCompleted: true);
            }
        }

        /// <summary>
        /// Finds the mounted image by querying Msvm_MountedStorageImage in the service's own scope,
        /// not through the service method.
        /// </summary>
        public void Unmount(string path)
        {
            var methodName = "Unmount";
            using (var searcher = new ManagementObjectSearcher(ManagementServiceInstance.Scope, new ObjectQuery("SELECT * FROM Msvm_MountedStorageImage")))
            {
                // Matching is an exact, case-sensitive string comparison between each image's Name
                // and path, done on the client after the query returns.
                var vhds = searcher.Get().OfType<ManagementObject>().Where(vhd => vhd.Properties["Name"].Value.ToString() == path);
                // The uniqueness check exists only in DEBUG builds; in other builds the first
                // match is used, and no match makes First throw InvalidOperationException.
                System.Diagnostics.Debug.Assert(vhds.Count() == 1, "Searching by VHD path failed to return a unique result.");
                // Calls the Unmount method on the mounted image object itself with no arguments;
                // its return value is not examined.
                vhds.First().InvokeMethod(methodName, new object[] { });
            }
        }

        #region Not Implemented Methods
        /// <summary>
        /// These service methods are exposed but always throw NotSupportedException.
        /// </summary>
        public void RequestStateChange()
        {
            throw new NotSupportedException();
        }
        public void StartService()
        {
            throw new NotSupportedException();
        }
        public void StopService()
        {
            throw new NotSupportedException();
        }
        #endregion
    }
}
