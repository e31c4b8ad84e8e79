/*
 * Adds ownership, naming-format and role properties between EnabledLogicalElement and
 * ComputerSystem; like the other layers, it only casts values from the wrapped WMI object.
 */
namespace System.Management.HyperV.Model.Msvm.CIM
{
    public abstract class System : EnabledLogicalElement
    {
        public string CreationClassName { get { return (string)WmiInstance["CreationClassName"]; } }
        public string NameFormat { get { return (string)WmiInstance["NameFormat"]; } }
        public string PrimaryOwnerContact { get { return (string)WmiInstance["PrimaryOwnerContact"]; } }
        public string PrimaryOwnerName { get { return (string)WmiInstance["PrimaryOwnerName"]; } }
        public string[] Roles { get { return (string[])WmiInstance["Roles"]; } }

        protected System(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
