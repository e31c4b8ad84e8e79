/*
 * Wraps a virtual machine's WMI computer-system object, exposing the host server name and the
 * machine's snapshots found through related setting data.
 */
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
                // Keeps only related settings whose SettingType is 5 (VirtualSystemSnapshot);
                // ToArray runs inside the using, so results are read before the collection is
                // disposed.
                using (var related = this.WmiInstance.GetRelated("Msvm_VirtualSystemSettingData"))
                {
                    return related.OfType<ManagementObject>().Where(mo => (SettingType)mo["SettingType"] == SettingType.VirtualSystemSnapshot).Select(mo => new Snapshot(mo)).ToArray();
                }
            }
        }

        internal Guest(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
