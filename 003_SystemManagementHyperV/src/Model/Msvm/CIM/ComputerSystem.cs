/*
 * Adds computer-system level properties to the System base, each read straight from the wrapped
 * WMI object on every access.
 */
namespace System.Management.HyperV.Model.Msvm.CIM
{
    public abstract class ComputerSystem : System
    {
        public ushort[] Dedicated { get { return (ushort[])WmiInstance["Dedicated"]; } }
        public string[] IdentifyingDescriptions { get { return (string[])WmiInstance["IdentifyingDescriptions"]; } }
        public string[] OtherDedicatedDescriptions { get { return (string[])WmiInstance["OtherDedicatedDescriptions"]; } }
        public string[] OtherIdentifyingInfo { get { return (string[])WmiInstance["OtherIdentifyingInfo"]; } }
        public ushort[] PowerManagementCapabilities { get { return (ushort[])WmiInstance["PowerManagementCapabilities"]; } }
        /// <summary>
        /// Unboxes directly to ushort, so a null ResetCapability value throws a
        /// NullReferenceException rather than returning a default.
        /// </summary>
        public ushort ResetCapability { get { return (ushort)WmiInstance["ResetCapability"]; } }

        protected ComputerSystem(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
