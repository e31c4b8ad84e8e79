/*
 * Wraps a snapshot setting-data object; Name simply returns the inherited ElementName.
 */
namespace System.Management.HyperV.Model
{
    using System.Management.HyperV.Model.Msvm.CIM;

    public sealed class Snapshot : Msvm.VirtualSystemSettingData
    {
        public string Name { get { return this.ElementName; } }

        internal Snapshot(ManagementObject mo) : base(mo) { }
    }
}
