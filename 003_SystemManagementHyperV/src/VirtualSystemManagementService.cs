/*
 * Drives the Hyper-V virtual system management service through WMI. Most operations resolve a
 * machine by display name, fill the method's input parameters and call InvokeMethod on the service
 * instance. Machine lookups query Msvm_ComputerSystem in the service's scope with the name escaped
 * for WQL, and snapshot lookups filter related setting data by type and name. Snapshot creation
 * and import-data retrieval wait for completion and read their results from the job or the output
 * parameters; the other calls leave waitForCompleted unset. Several CIM methods exist only as
 * stubs that throw NotSupportedException.
 */
namespace System.Management.HyperV
{
    using System;
    using System.Linq;
    using System.Management.HyperV.Model;

    public class VirtualSystemManagementService : ManagementServiceBase
    {
        public const string WmiClassName = "Msvm_VirtualSystemManagementService";

        #region Construction

        public VirtualSystemManagementService() : base(WmiClassName)
        {
        }

        #endregion

        #region Snapshot Management

        /// <summary>
        /// Waits for the job to finish, then takes the first setting-data object related to the job
        /// as the new snapshot; First throws if the job has none.
        /// </summary>
        public Snapshot CreateVirtualSystemSnapshot(string vmName)
        {
            var method = "CreateVirtualSystemSnapshot";

            using (var inputParameters = this.ManagementServiceInstance.GetMethodParameters(method))
            {
                var targetVM = this.GetVmByName(vmName);

                // The method receives the machine's WMI object path string, not the object itself.
                inputParameters["SourceSystem"] = targetVM.Path.Path;

                var snapshotSystemData = this.InvokeMethod(method, inputParameters, waitForCompleted: true).Job
                    .RawJob
                    .GetRelated("Msvm_VirtualSystemsettingData")
                    .OfType<ManagementObject>()
                    .First();

                return new Snapshot(snapshotSystemData);
            }
        }

        /// <summary>
        /// Resolves both the machine and the snapshot before building parameters, so an unknown or
        /// ambiguous name throws before the service method is invoked.
        /// </summary>
        public void ApplyVirtualSystemSnapshot(string vmName, string snapshotName)
        {
            var targetVm = this.GetVmByName(vmName);
            var snapshot = GetSnapshotByUniqueName(snapshotName, targetVm);

            var method = "ApplyVirtualSystemSnapshot";

            using (var inputParameters = this.ManagementServiceInstance.GetMethodParameters(method))
            {
                inputParameters["ComputerSystem"] = targetVm.Path.Path;
                inputParameters["SnapshotSettingData"] = snapshot.Path.Path;

                this.InvokeMethod(method, inputParameters);
            }
        }

        /// <summary>
        /// Looks up the snapshot by display name among the machine's snapshots and passes the
        /// resulting WMI object as the argument.
        /// </summary>
        public void RemoveVirtualSystemSnapshot(string vmName, string snapshotName)
        {
            var targetVm = this.GetVmByName(vmName);
            var snapshot = GetSnapshotByUniqueName(snapshotName, targetVm);

            var method = "RemoveVirtualSystemSnapshot";

            using (var inputParameters = this.ManagementServiceInstance.GetMethodParameters(method))
            {
                inputParameters["SnapshotSettingData"] = snapshot;

                this.InvokeMethod(method, inputParameters);
            }
        }

        /// <summary>
        /// Uses the same lookup as RemoveVirtualSystemSnapshot, but invokes the tree variant of the
        /// service method.
        /// </summary>
        public void RemoveVirtualSystemSnapshotTree(string vmName, string snapshotName)
        {
            var targetVm = this.GetVmByName(vmName);
            var snapshot = GetSnapshotByUniqueName(snapshotName, targetVm);

            var method = "RemoveVirtualSystemSnapshotTree";

            using (var inputParameters = this.ManagementServiceInstance.GetMethodParameters(method))
            {
                inputParameters["SnapshotSettingData"] = snapshot;

                this.InvokeMethod(method, inputParameters);
            }
        }

        #endregion

        /// <summary>
        /// Filters the machine's related setting data to snapshots (SettingType 5) whose
        /// ElementName equals the given name. Two or more matches throw HyperVException, and with
        /// none First throws InvalidOperationException. Example: with snapshots named A, B and A,
        /// asking for A gives two matches and throws.
        /// </summary>
        private static ManagementObject GetSnapshotByUniqueName(string snapshotName, ManagementObject targetVM)
        {
            var snapshotSettingDatas = targetVM
                .GetRelated("Msvm_VirtualSystemSettingData")
                .OfType<ManagementObject>()
                .Where(mo => (SettingType)mo.Properties["SettingType"].Value == SettingType.VirtualSystemSnapshot && (string)mo.Properties["ElementName"].Value == snapshotName);

            if (snapshotSettingDatas.ToArray().Length > 1)
                throw new HyperVException(string.Format("The provided snapshot name '{0}' is not unique. Please use GUID instead.", snapshotName));
            return snapshotSettingDatas.First();
        }

        #region VM Management

        /// <summary>
        /// Resolves the machine by display name and invokes the destroy method with it; GetVmByName
        /// throws on zero or duplicate matches.
        /// </summary>
        public void DestroyVirtualSystem(string vmName)
        {
            var targetVm = this.GetVmByName(vmName);

            var method = "DestroyVirtualSystem";

            using (var inputParameters = this.ManagementServiceInstance.GetMethodParameters(method))
            {
                inputParameters["ComputerSystem"] = targetVm;

                this.InvokeMethod(method, inputParameters);
            }
        }

        /// <summary>
        /// Defines a machine from a serialized global setting data instance that holds only the
        /// display name; resource and source settings are passed as null.
        /// </summary>
        public void DefineVirtualSystem(string vmDisplayName)
        {
            string virtualSystemGlobalSettingData = GetVirtualSystemGlobalSettingData(vmDisplayName);

            var method = "DefineVirtualSystem";

            using (var inputParameters = this.ManagementServiceInstance.GetMethodParameters(method))
            {
                inputParameters["ResourceSettingData"] = null;
                inputParameters["SourceSetting"] = null;
                inputParameters["SystemSettingData"] = virtualSystemGlobalSettingData;

                this.InvokeMethod(method, inputParameters);
            }
        }

        /// <summary>
        /// Builds an unsaved instance of the global setting data class in the service scope and
        /// sets ElementName. It returns the instance as CIM DTD 2.0 XML text for use as a string
        /// parameter, and both WMI objects are disposed after GetText.
        /// </summary>
        private string GetVirtualSystemGlobalSettingData(string vmDisplayName)
        {
            using (var vmgsdc = new ManagementClass(this.ManagementServiceInstance.Scope, new ManagementPath("Msvm_VirtualSystemGlobalsettingData"), null))
            {
                using (var vmgsd = vmgsdc.CreateInstance())
                {
                    vmgsd["ElementName"] = vmDisplayName;
                    return vmgsd.GetText(TextFormat.CimDtd20);
                }
            }
        }

        /// <summary>
        /// Passes the export directory and the caller's export settings string through unchanged.
        /// </summary>
        public void ExportVirtualSystemEx(string vmName, string exportDirectory, string exportSettingsData)
        {
            var targetVm = this.GetVmByName(vmName);

            var method = "ExportVirtualSystemEx";

            using (var inputParameters = this.ManagementServiceInstance.GetMethodParameters(method))
            {
                inputParameters["ComputerSystem"] = targetVm;
                inputParameters["ExportDirectory"] = exportDirectory;
                inputParameters["ExportSettingData"] = exportSettingsData;

                this.InvokeMethod(method, inputParameters);
            }
        }

        /// <summary>
        /// Waits for completion, then wraps the ImportSettingData output parameter in an
        /// ImportSettingData object.
        /// </summary>
        public ImportSettingData GetVirtualSystemImportSettingData(string importDirectory)
        {
            var methodName = "GetVirtualSystemImportSettingData";

            using (var mpath = this.ManagementServiceInstance.GetMethodParameters(methodName))
            {
                mpath["ImportDirectory"] = importDirectory;
                return new ImportSettingData(this.InvokeMethod(methodName, mpath, waitForCompleted: true).OutParameters["ImportSettingData"]);
            }
        }

        /// <summary>
        /// Matches ElementName exactly after escaping. Zero results or more than one throw
        /// HyperVException, so a returned object is the only match; Count enumerates the results on
        /// each call.
        /// </summary>
        internal ManagementObject GetVmByName(string vmName)
        {
            using (var searcher = new ManagementObjectSearcher(this.ManagementServiceInstance.Scope, new ObjectQuery(string.Format("SELECT * FROM Msvm_ComputerSystem WHERE ElementName = '{0}'", EscapeWqlString(vmName)))))
            {
                var vms = searcher.Get().OfType<ManagementObject>();
                if (vms.Count() == 0) throw new HyperVException("Virtual Machine name not found.");
                if (vms.Count() > 1) throw new HyperVException("Encountered duplicate ElementName in GetVmByName query results.");
                return vms.First();
            }
        }

        /// <summary>
        /// Doubles backslashes before escaping quotes; in the other order, the backslash added
        /// before a quote would be doubled too. Example: the text a'b\c becomes a\'b\\c. Null is
        /// returned as null.
        /// </summary>
        private static string EscapeWqlString(string value)
        {
            return value == null ? null : value.Replace("\\", "\\\\").Replace("'", "\\'");
        }

        /// <summary>
        /// Returns ElementName for every Msvm_ComputerSystem in scope with no Description filter,
        /// so the list also includes the hosting system that GetHost selects.
        /// </summary>
        public string[] GetVmList()
        {
            using (var searcher = new ManagementObjectSearcher(this.ManagementServiceInstance.Scope, new ObjectQuery("SELECT * FROM Msvm_ComputerSystem")))
            {
                return searcher.Get().OfType<ManagementObject>().Select(mo => (string)mo.Properties["ElementName"].Value).ToArray();
            }
        }


        #endregion

        #region Not implemented Methods

        /// <summary>
        /// These stubs take no parameters and throw NotSupportedException on every call.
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

        public void PlanVirtualSystem()
        {
            throw new NotSupportedException();
        }

        public void InstantiateVirtualSystem()
        {
            throw new NotSupportedException();
        }

        public void CloneVirtualSystem()
        {
            throw new NotSupportedException();
        }

        #endregion

        #region Properties

        /// <summary>
        /// Selects the system whose Description marks it as the hosting computer. The Assert checks
        /// for exactly one match only in debug builds, and First throws if none is found.
        /// </summary>
        public Host GetHost()
        {
            using (var searcher = new ManagementObjectSearcher(this.ManagementServiceInstance.Scope, new ObjectQuery("SELECT * FROM Msvm_ComputerSystem WHERE Description = 'Microsoft Hosting Computer System' ")))
            {
                var hosts = searcher.Get().OfType<ManagementObject>().Select(mo => new Host(mo));
                System.Diagnostics.Debug.Assert(hosts.Count() == 1);
                return hosts.First();
            }
        }

        #endregion
    }
}
