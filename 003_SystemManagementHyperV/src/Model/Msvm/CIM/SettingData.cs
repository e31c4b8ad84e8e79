/*
 * Base for setting-data wrappers, adding the InstanceID value read from the WMI object.
 */
namespace System.Management.HyperV.Model.Msvm.CIM
{
    public abstract class SettingData : ManagedElement
    {
        public string InstanceID { get { return (string)WmiInstance["InstanceID"]; } }

        protected SettingData(ManagementObject wmiInstance) : base(wmiInstance)
        {
        }
    }
}
