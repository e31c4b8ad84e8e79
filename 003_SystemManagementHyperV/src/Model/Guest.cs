namespace System.Management.HyperV.Model
{
    using System.Linq;
    using System.Management.HyperV.Model.Msvm;
    
    public sealed class Guest : ComputerSystem
    {
        public string HostName
        {
            get
            {
                return WmiInstance.Properties["__SERVER"].Value.ToString();
            }
        }

        public Snapshot[] Snapshots
        {
            get
            {
                using (var searcher = new ManagementObjectSearcher(this.WmiInstance.Scope, new ObjectQuery(string.Format("SELECT * FROM Msvm_VirtualSystemSettingData WHERE Parent = '{0}' ", Name))))
                {
                    return searcher.Get().OfType<ManagementObject>().Select(mo => new Snapshot(mo)).ToArray();
                }
            }
        }

        internal Guest(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
