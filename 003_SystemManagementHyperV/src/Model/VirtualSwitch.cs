/*
 * Exposes the Msvm switch wrapper under the Model namespace without adding members.
 */
namespace System.Management.HyperV.Model
{
    using System.Management.HyperV.Model.Msvm.CIM;

    public class VirtualSwitch : Msvm.VirtualSwitch
    {
        public VirtualSwitch(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
