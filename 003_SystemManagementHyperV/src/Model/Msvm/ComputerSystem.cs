/*
 * Adds Hyper-V uptime, process id and configuration-change time on top of the CIM computer system;
 * its constructor is internal.
 */
namespace System.Management.HyperV.Model.Msvm
{
    public abstract class ComputerSystem : CIM.ComputerSystem
    {
        public ulong OnTimeInMilliseconds { get { return (ulong)WmiInstance["OnTimeInMilliseconds"]; } }
        public uint ProcessID { get { return (uint)WmiInstance["ProcessID"]; } }
        public string TimeOfLastConfigurationChange { get { return (string)WmiInstance["TimeOfLastConfigurationChange"]; } }

        internal ComputerSystem(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
