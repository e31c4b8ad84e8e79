/*
 * Wraps the Msvm_VirtualSwitchManagementService instance to create virtual switches and list
 * existing ones. Results are returned as Model.VirtualSwitch objects built around the WMI switch
 * objects.
 */
using System.Linq;
using Model = System.Management.HyperV.Model;

namespace System.Management.HyperV
{
    public class VirtualSwitchManagementService : ManagementServiceBase
    {
        public const string WmiClassName = "Msvm_VirtualSwitchManagementService";

        public VirtualSwitchManagementService()
            : base(WmiClassName)
        {
        }

        /// <summary>
        /// switchName goes into the WMI Name parameter and switchDisplayName into FriendlyName.
        /// After the job completes, the CreatedVirtualSwitch out-parameter holds an object path
        /// that is wrapped in a new ManagementObject.
        /// </summary>
        public Model.VirtualSwitch CreateSwitch(string switchName, string switchDisplayName, uint maxLearnableAddresses, string scopeOfResidence)
        {
            var methodName = "CreateSwitch";
            using (var methodParms = ManagementServiceInstance.GetMethodParameters(methodName))
            {
                methodParms["FriendlyName"] = switchDisplayName;
                methodParms["Name"] = switchName;
                methodParms["NumLearnableAddresses"] = maxLearnableAddresses;
                methodParms["ScopeofResidence"] = scopeOfResidence;

                var ret = InvokeMethod(methodName, methodParms, waitForCompleted: true);
                return new Model.VirtualSwitch(new System.Management.ManagementObject(ret.OutParameters["CreatedVirtualSwitch"].Value.ToString()));
            }
        }

        /// <summary>
        /// Returns every Msvm_VirtualSwitch found in the service's scope, or an empty array when
        /// there are none.
        /// </summary>
        public Model.VirtualSwitch[] GetVirtualSwitchList()
        {
            using (var searcher = new ManagementObjectSearcher(ManagementServiceInstance.Scope, new ObjectQuery("SELECT * FROM Msvm_VirtualSwitch")))
            {
                return searcher.Get().OfType<ManagementObject>().Select(mo => new Model.VirtualSwitch(mo)).ToArray();
            }
        }
    }
}
