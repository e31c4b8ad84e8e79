// Stands in for AlphaVSS (Alphaleonis.Win32.Vss): the types and members VssLibrary calls, no more.
using System;
using System.Collections.Generic;

namespace Alphaleonis.Win32.Vss
{
    public enum VssBackupType { Unknown = 0, Full = 1, Incremental = 2, Differential = 3, Log = 4, Copy = 5, Other = 6 }

    public enum VssComponentType { Undefined = 0, Database = 1, FileGroup = 2 }

    [Flags]
    public enum VssVolumeSnapshotAttributes { None = 0, ExposedLocally = 0x00010000, ExposedRemotely = 0x00020000 }

    public enum VssFileRestoreStatus { Undefined = 0, None = 1, All = 2, Failure = 3 }

    public interface IVssAsync : IDisposable
    {
        void Wait();
    }

    public interface IVssImplementation
    {
        IVssBackupComponents CreateVssBackupComponents();
        IVssExamineWriterMetadata CreateExamineWriterMetadata(string xml);
    }

    public interface IVssExamineWriterMetadata : IDisposable
    {
        Guid WriterId { get; }
        Guid InstanceId { get; }
        string WriterName { get; }
        IList<IVssWMComponent> Components { get; }
        string SaveAsXml();
    }

    public interface IVssWMComponent
    {
        VssComponentType Type { get; }
        string LogicalPath { get; }
        string ComponentName { get; }
        IList<VssWMFileDescription> Files { get; }
        IList<VssWMFileDescription> DatabaseFiles { get; }
        IList<VssWMFileDescription> DatabaseLogFiles { get; }
    }

    public class VssWMFileDescription
    {
        public VssWMFileDescription(string path, string fileSpecification)
        {
            Path = path;
            FileSpecification = fileSpecification;
        }
        public string Path { get; private set; }
        public string FileSpecification { get; private set; }
    }

    public interface IVssWriterComponents
    {
        Guid WriterId { get; }
        Guid InstanceId { get; }
        IList<IVssComponent> Components { get; }
    }

    public interface IVssComponent
    {
        string LogicalPath { get; }
        string ComponentName { get; }
        VssComponentType ComponentType { get; }
        bool BackupSucceeded { get; }
    }

    public interface IVssBackupComponents : IDisposable
    {
        void InitializeForBackup(string xml);
        void InitializeForRestore(string xml);
        void SetBackupState(bool selectComponents, bool backupBootableSystemState, VssBackupType backupType, bool partialFileSupport);
        IVssAsync GatherWriterMetadata();
        IList<IVssExamineWriterMetadata> WriterMetadata { get; }
        void FreeWriterMetadata();
        void AddComponent(Guid instanceId, Guid writerId, VssComponentType componentType, string logicalPath, string componentName);
        IVssAsync PrepareForBackup();
        Guid StartSnapshotSet();
        Guid AddToSnapshotSet(string volumeName);
        IVssAsync DoSnapshotSet();
        string ExposeSnapshot(Guid snapshotId, string pathFromRoot, VssVolumeSnapshotAttributes attributes, string expose);
        void SetBackupSucceeded(Guid instanceId, Guid writerId, VssComponentType componentType, string logicalPath, string componentName, bool succeeded);
        IVssAsync BackupComplete();
        string SaveAsXml();
        void DeleteSnapshotSet(Guid snapshotSetId, bool forceDelete);
        IList<IVssWriterComponents> WriterComponents { get; }
        void SetSelectedForRestore(Guid writerId, VssComponentType componentType, string logicalPath, string componentName, bool selectedForRestore);
        void SetAdditionalRestores(Guid writerId, VssComponentType componentType, string logicalPath, string componentName, bool additionalResources);
        IVssAsync PreRestore();
        void SetFileRestoreStatus(Guid writerId, VssComponentType componentType, string logicalPath, string componentName, VssFileRestoreStatus status);
        IVssAsync PostRestore();
    }

    public static class VssUtils
    {
        public static IVssImplementation LoadImplementation(AppDomain domain)
        {
            return new FolderVssImplementation();
        }
    }
}
