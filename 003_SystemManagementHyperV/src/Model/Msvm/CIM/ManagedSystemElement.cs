/*
 * Adds health, name and status properties, each cast from the wrapped WMI object when read.
 */
namespace System.Management.HyperV.Model.Msvm.CIM
{
    public abstract class ManagedSystemElement : ManagedElement
    {
        public ushort HealthState { get { return (ushort)WmiInstance["HealthState"]; } }
        /// <summary>
        /// Checks for null before ToString, so a missing install date yields null instead of
        /// throwing; the text is returned without parsing into a DateTime.
        /// </summary>
        public string InstallDate { get { object installDate = WmiInstance["InstallDate"]; return installDate == null ? null : installDate.ToString(); } }
        public string Name { get { return (string)WmiInstance["Name"]; } }
        public ushort[] OperationalStatus { get { return (ushort[])WmiInstance["OperationalStatus"]; } }
        public string Status { get { return (string)WmiInstance["Status"]; } }
        public string[] StatusDescriptions { get { return (string[])WmiInstance["StatusDescriptions"]; } }

        protected ManagedSystemElement(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
