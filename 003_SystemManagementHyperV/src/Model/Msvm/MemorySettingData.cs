/*
 * Wraps a memory setting WMI object and adds no properties of its own.
 */
namespace System.Management.HyperV.Model.Msvm
{
    public class MemorySettingData : CIM.ResourceAllocationSettingData
    {
        public MemorySettingData(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
