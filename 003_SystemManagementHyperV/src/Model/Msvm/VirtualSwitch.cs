/*
 * Wraps a switch's WMI object as a CIM computer system, adding offload limits, learnable-address
 * count and scope of residence, each read on access.
 */
namespace System.Management.HyperV.Model.Msvm
{
    using System.Management.HyperV.Model.Msvm.CIM;

    public class VirtualSwitch : CIM.ComputerSystem
    {
        public uint MaxChimneyOffloads { get { return (uint)WmiInstance["MaxChimneyOffloads"]; } }
        public uint MaxVMQOffloads { get { return (uint)WmiInstance["MaxVMQOffloads"]; } }
        public uint NumLearnableAddresses { get { return (uint)WmiInstance["NumLearnableAddresses"]; } }
        public string ScopeOfResidence { get { return (string)WmiInstance["ScopeOfResidence"]; } }

        public VirtualSwitch(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
