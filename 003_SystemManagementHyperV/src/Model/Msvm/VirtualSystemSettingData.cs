/*
 * Adds BIOS, chassis, boot order, NUMA and notes properties to the CIM virtual system setting
 * data; Snapshot derives from it, so snapshots expose these values too.
 */
namespace System.Management.HyperV.Model.Msvm
{

    public abstract class VirtualSystemSettingData : CIM.VirtualSystemSettingData
    {
        public string BaseBoardSerialNumber { get { return (string)WmiInstance["BaseBoardSerialNumber"]; } }
        public string BiosGuid { get { return (string)WmiInstance["BiosGuid"]; } }
        public bool BiosNumLock { get { return (bool)WmiInstance["BiosNumLock"]; } }
        public string BiosSerialNumber { get { return (string)WmiInstance["BiosSerialNumber"]; } }
        public ushort[] BootOrder { get { return (ushort[])WmiInstance["BootOrder"]; } }
        public string ChassisAssetTag { get { return (string)WmiInstance["ChassisAssetTag"]; } }
        public string ChassisSerialNumber { get { return (string)WmiInstance["ChassisSerialNumber"]; } }
        public string Notes { get { return (string)WmiInstance["Notes"]; } }
        public ushort[] NumaNodeList { get { return (ushort[])WmiInstance["NumaNodeList"]; } }
        public bool NumaNodesAreRequired { get { return (bool)WmiInstance["NumaNodesAreRequired"]; } }
        /// <summary>
        /// Returned as the raw string from WMI, without being resolved to another setting-data
        /// object.
        /// </summary>
        public string Parent { get { return (string)WmiInstance["Parent"]; } }

        protected VirtualSystemSettingData(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
