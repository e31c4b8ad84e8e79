/*
 * Adds no members; serves as the base for resource settings such as MemorySettingData.
 */
namespace System.Management.HyperV.Model.Msvm.CIM
{
    public abstract class ResourceAllocationSettingData : SettingData
    {
        public ResourceAllocationSettingData(ManagementObject wmiInstance) : base(wmiInstance)
        {
        }
    }
}
