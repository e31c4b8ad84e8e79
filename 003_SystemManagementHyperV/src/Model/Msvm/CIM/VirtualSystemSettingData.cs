/*
 * Base for virtual system setting data, exposing type, creation time and activation properties
 * from the wrapped WMI object.
 */
namespace System.Management.HyperV.Model.Msvm.CIM
{
    public abstract class VirtualSystemSettingData : SettingData
    {
        public bool AutoActivate { get { return (bool)WmiInstance["AutoActivate"]; } }
        public string CreationTime { get { return WmiInstance["CreationTime"].ToString(); } }
        public string OtherVirtualSystemType { get { return (string)WmiInstance["OtherVirtualSystemType"]; } }
        /// <summary>
        /// Casts the raw value to SettingType; 3 and 5 map to named members, and other codes pass
        /// through as unnamed enum values.
        /// </summary>
        public SettingType SettingType { get { return (SettingType)WmiInstance["SettingType"]; } }
        public string SystemName { get { return (string)WmiInstance["SystemName"]; } }
        public ushort VirtualSystemType { get { return (ushort)WmiInstance["VirtualSystemType"]; } }

        protected VirtualSystemSettingData(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
