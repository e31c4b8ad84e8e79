namespace System.Management.HyperV.Model.Msvm.CIM
{
    /// <summary>
    /// Base class from which to derive any logical element that has
    /// "enabled" characteristics, such as the ability to request a
    /// change to its state (Enabled, Disabled, etc.).
    /// </summary>
    public abstract class EnabledLogicalElement : LogicalElement
    {
        /// <value>
        /// The default value to which the EnabledLogicalElement Enabled, 
        /// Disabled etc. (EnabledState) property is set when a managed system 
        /// is powered on or reset.  Possible values are 2 (Enabled), 3 (Disabled),
        /// 5 (Not Applicable), 6 (Enabled but Offline) and 7 (no default).
        /// </value>
        public ushort EnabledDefault { get { return (ushort)WmiInstance["EnabledDefault"]; } }
        /// <value>
        /// Indicates the enabled or disabled states of an element 
        /// (Enabled, Disabled, etc.) that represent the element's current state. 
        /// Specifically, an element can be active offline, which means that it 
        /// is doing work, but it will be shut down when that work completes.  An 
        /// example of this state might be an element that is restarted for servicing, 
        /// but is secluded until that work is complete. Also, an element can be active, 
        /// but shutting down. A value of unknown(0) indicates that the evaluation 
        /// logic does not know how to represent the element's state as one of the 
        /// enumerated, well-known values, and does not have any additional string 
        /// information that would further describe the state.
        /// </value>
        public ushort EnabledState { get { return (ushort)WmiInstance["EnabledState"]; } }
        /// <value>
        /// OtherEnabledState describes the enabled state when the EnabledState 
        /// property has the value, "1" (Other). It provides more detailed information 
        /// when the EnabledState property is able to take on the states defined in 
        /// this table: 32769 (Reboot in process), 32770 (Installation in process), 
        /// 32771 (Running/Full Power) and 32772 (Power Off).
        /// </value>
        public string OtherEnabledState { get { return (string)WmiInstance["OtherEnabledState"]; } }
        public ushort RequestedState { get { return (ushort)WmiInstance["RequestedState"]; } }
        public string TimeOfLastStateChange { get { return WmiInstance["TimeOfLastStateChange"].ToString(); } }

        protected EnabledLogicalElement(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
