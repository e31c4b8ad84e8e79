namespace VssLibrary
{
    /// <summary>One backup to restore: its folder, type, backup and component documents.</summary>
    internal class RestoreList
    {
        public RestoreList(string strRestoreLoc, string strBackupType, string strBackupDocument, string strComponentDocument, bool bHasMoreRestore, bool bComponentMode)
        {
            RestoreLocation = strRestoreLoc;
            BackupType = strBackupType;
            BackupDocument = strBackupDocument;
            ComponentDocument = strComponentDocument;
            HasMoreRestore = bHasMoreRestore;
            ComponentMode = bComponentMode;
        }

        public string RestoreLocation { get; private set; }
        public string BackupType { get; private set; }
        public string BackupDocument { get; private set; }
        public string ComponentDocument { get; private set; }
        public bool HasMoreRestore { get; private set; }
        public bool ComponentMode { get; private set; }
    }
}
