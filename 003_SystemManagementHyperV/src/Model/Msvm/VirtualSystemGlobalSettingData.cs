/*
 * Wraps the global setting data of a virtual system: recovery, startup and shutdown actions, data
 * folders and version. When the service defines a new machine, it builds an unsaved instance of
 * the matching WMI class. It works with that raw WMI object rather than with this wrapper.
 */
namespace System.Management.HyperV.Model.Msvm
{
    public class VirtualSystemGlobalSettingData : CIM.VirtualSystemSettingData
    {
        public string AdditionalRecoveryInformation { get { return (string)WmiInstance["AdditionalRecoveryInformation"]; } }
        public bool AllowFullSCSICommandSet { get { return (bool)WmiInstance["AllowFullSCSICommandSet"]; } }
        public ushort AutomaticRecoveryAction { get { return (ushort)WmiInstance["AutomaticRecoveryAction"]; } }
        public ushort AutomaticShutdownAction { get { return (ushort)WmiInstance["AutomaticShutdownAction"]; } }
        public ushort AutomaticStartupAction { get { return (ushort)WmiInstance["AutomaticStartupAction"]; } }
        /// <summary>
        /// Calls ToString without a null check, so a missing delay value throws a
        /// NullReferenceException.
        /// </summary>
        public string AutomaticStartupActionDelay { get { return WmiInstance["AutomaticStartupActionDelay"].ToString(); } }
        public uint DebugChannelId { get { return (uint)WmiInstance["DebugChannelId"]; } }
        public string ExternalDataRoot { get { return (string)WmiInstance["ExternalDataRoot"]; } }
        public string ScopeOfResidence { get { return (string)WmiInstance["ScopeOfResidence"]; } }
        public string SnapshotDataRoot { get { return (string)WmiInstance["SnapshotDataRoot"]; } }
        public string Version { get { return (string)WmiInstance["Version"]; } }

        internal VirtualSystemGlobalSettingData(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
