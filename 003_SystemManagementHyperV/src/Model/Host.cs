/*
 * Wraps the host's WMI computer-system object and lists virtual machines by querying the same WMI
 * scope for systems described as Microsoft Virtual Machine.
 */
namespace System.Management.HyperV.Model
{
    using System.Linq;
    using System.Management.HyperV.Model.Msvm;

    public sealed class Host : ComputerSystem
    {
        public Guest[] Guests
        {
            get 
            {
                // Uses the host object's own scope, and ToArray materializes the guests before the
                // searcher is disposed.
                using (var searcher = new ManagementObjectSearcher(WmiInstance.Scope, new ObjectQuery("SELECT * FROM Msvm_ComputerSystem WHERE Description = 'Microsoft Virtual Machine' ")))
                {
                    return searcher.Get().OfType<ManagementObject>().Select(mo => new Guest(mo)).ToArray();
                }
            }
        }

        internal Host(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
