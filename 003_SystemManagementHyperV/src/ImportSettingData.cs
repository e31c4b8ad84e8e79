/*
 * Holds the fields of a WMI import-settings embedded object in typed properties. The constructor
 * copies every public property of this class from the embedded object member with the same name,
 * so each property name must exist on that object, and each value must be assignable to the
 * property's type.
 */
using System.Management;

namespace System.Management.HyperV
{
    public class ImportSettingData
    {
        private PropertyData propertyData;

        public string Description { get; internal set; }
        public string Caption { get; internal set; }
        public string InstanceID { get; internal set; }
        public string ElementName { get; internal set; }
        public bool GenerateNewId { get; internal set; }
        public bool CreateCopy { get; internal set; }
        public string Name { get; internal set; }
        public string SourceVmDataRoot { get; internal set; }
        public string SourceSnapshotDataRoot { get; internal set; }
        public string SourceVhdDataRoot { get; internal set; }
        public string TargetVmDataRoot { get; internal set; }
        public string TargetSnapshotDataRoot { get; internal set; }
        public string TargetVhdDataRoot { get; internal set; }
        public string SecurityScope { get; internal set; }
        public string[] CurrentResourcePaths { get; internal set; }
        public string[] SourceResourcePaths { get; internal set; }
        public string[] TargetResourcePaths { get; internal set; }
        public string[] SourceNetworkConnections { get; internal set; }
        public string[] TargetNetworkConnections { get; internal set; }

        /// <summary>
        /// propertyData.Value must be a ManagementBaseObject; each property is set through
        /// reflection by looking up property.Name on it.
        /// </summary>
        public ImportSettingData(PropertyData propertyData)
        {
            this.propertyData = propertyData;
            foreach (var property in typeof(ImportSettingData).GetProperties())
                property.SetValue(this, ((ManagementBaseObject)propertyData.Value)[property.Name]);
        }
    }
}
