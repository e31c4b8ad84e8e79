using System.IO;

namespace VssLibrary
{
    /// <summary>One file specification of a writer's component to back up: its folder, volume and logical path.</summary>
    internal class VssBackupFileSpecs
    {
        public VssBackupFileSpecs(string strBackupDir, string strBackupFileSpec, string strLogicalPath)
        {
            BackupDir = strBackupDir;
            BackupVolume = Path.GetPathRoot(strBackupDir);
            BackupFileSpec = strBackupFileSpec;
            LogicalPath = strLogicalPath;
        }

        public string BackupDir { get; private set; }
        public string BackupVolume { get; private set; }
        public string BackupFileSpec { get; private set; }
        public string LogicalPath { get; private set; }
    }
}
