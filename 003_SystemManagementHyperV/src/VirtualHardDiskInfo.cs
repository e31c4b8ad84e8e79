/*
 * Parses the Info XML returned by GetVirtualHardDiskInfo into typed disk properties. Each value is
 * the text of the VALUE child of the PROPERTY element with the matching NAME attribute.
 */
namespace System.Management.HyperV
{
    public class VirtualHardDiskInfo
    {
        private VirtualHardDiskType _DiskType;
        private ulong _FileSize;
        private ulong _MaxInternalSize;
        private bool _InSavedState;
        private bool _InUse;
        private string _ParentPath;

        public VirtualHardDiskType DiskType { get { return _DiskType; } private set { _DiskType = value; } }
        public ulong FileSize { get { return _FileSize; } private set { _FileSize = value; } }
        public ulong MaxInternalSize { get { return _MaxInternalSize; } private set { _MaxInternalSize = value; } }
        public bool InSavedState { get { return _InSavedState; } private set { _InSavedState = value; } }
        public bool InUse { get { return _InUse; } private set { _InUse = value; } }
        public string ParentPath { get { return _ParentPath; } private set { _ParentPath = value; } }

        /// <summary>
        /// Type, FileSize, MaxInternalSize, InSavedState and InUse must all be present, or
        /// SelectSingleNode returns null and reading Value throws. ParentPath is optional and
        /// becomes an empty string when absent. For example, a FileSize value of "4096" becomes
        /// 4096. bool.Parse ignores case, so "TRUE" and "true" are both accepted.
        /// </summary>
        internal VirtualHardDiskInfo(string xml)
        {
            var xmlDocument = new System.Xml.XmlDocument();
            xmlDocument.LoadXml(xml);
            var xpath = "//PROPERTY[@NAME = '{0}']/VALUE/child::text()";
            // The text is parsed as ushort and then cast, so any number in range is accepted even
            // if the enum does not name it.
            DiskType = (VirtualHardDiskType)(ushort.Parse(xmlDocument.SelectSingleNode(String.Format(xpath, "Type")).Value));
            FileSize = (ulong.Parse(xmlDocument.SelectSingleNode(String.Format(xpath, "FileSize")).Value));
            MaxInternalSize = (ulong.Parse(xmlDocument.SelectSingleNode(String.Format(xpath, "MaxInternalSize")).Value));
            InSavedState = (bool.Parse(xmlDocument.SelectSingleNode(String.Format(xpath, "InSavedState")).Value));
            InUse = (bool.Parse(xmlDocument.SelectSingleNode(String.Format(xpath, "InUse")).Value));
            var parentPathNode = xmlDocument.SelectSingleNode(String.Format(xpath, "ParentPath"));
            ParentPath = (parentPathNode != null ? parentPathNode.InnerText : String.Empty);
        }
    }
}
