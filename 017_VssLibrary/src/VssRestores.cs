using System;
using System.Collections;
using System.IO;
using Alphaleonis.Win32.Vss;

namespace VssLibrary
{
    /// <summary>
    /// Restores backups (a full one, then the differential or incremental ones after it) from their folders: the
    /// backup document names the components, the component document (or the writer, if absent) where their files go.
    /// </summary>
    internal class VssRestores
    {
        private readonly ArrayList _restoreList;
        private readonly ArrayList _writers = new ArrayList();
        private readonly ArrayList _excluded = new ArrayList();

        public VssRestores(ArrayList arrRestoreList)
        {
            _restoreList = arrRestoreList;
        }

        public void AddBackupWriters(string strWriterId)
        {
            _writers.Add(strWriterId);
        }

        /// <summary>Leaves out of the restore a file given by name or by full path.</summary>
        public void ExcludeFilesList(string strItem)
        {
            _excluded.Add(strItem.ToLowerInvariant());
        }

        public void PerformRestore()
        {
            if (_restoreList.Count == 0)
                throw new Exception("Nothing to restore, add a backup to the restore list first.");
            IVssImplementation vss = VssUtils.LoadImplementation(AppDomain.CurrentDomain);
            foreach (RestoreList item in _restoreList)
            {
                using (IVssBackupComponents restore = vss.CreateVssBackupComponents())
                {
                    restore.InitializeForRestore(File.ReadAllText(item.BackupDocument));
                    using (IVssAsync result = restore.GatherWriterMetadata())
                        result.Wait();
                    int restored = 0;
                    foreach (IVssWriterComponents writer in restore.WriterComponents)
                    {
                        if (!VssDetail.CheckSelectedWriterIds(writer.WriterId.ToString(), _writers))
                            continue;
                        IVssExamineWriterMetadata metadata = WriterMetadata(vss, restore, writer.WriterId, item.ComponentDocument);
                        foreach (IVssComponent component in writer.Components)
                        {
                            if (!component.BackupSucceeded)
                                continue;
                            if (item.ComponentMode)
                            {
                                restore.SetSelectedForRestore(writer.WriterId, component.ComponentType, component.LogicalPath, component.ComponentName, true);
                                restore.SetAdditionalRestores(writer.WriterId, component.ComponentType, component.LogicalPath, component.ComponentName, item.HasMoreRestore);
                            }
                            restored++;
                        }
                        if (item.ComponentMode)
                            using (IVssAsync result = restore.PreRestore())
                                result.Wait();
                        foreach (IVssComponent component in writer.Components)
                        {
                            if (!component.BackupSucceeded)
                                continue;
                            RestoreFiles(item.RestoreLocation, metadata, component);
                            if (item.ComponentMode)
                                restore.SetFileRestoreStatus(writer.WriterId, component.ComponentType, component.LogicalPath, component.ComponentName, VssFileRestoreStatus.All);
                        }
                        if (item.ComponentMode)
                            using (IVssAsync result = restore.PostRestore())
                                result.Wait();
                    }
                    if (restored == 0)
                        throw new Exception("The backup in " + item.RestoreLocation + " holds no component of the selected writer, restore cannot proceed.");
                }
            }
        }

        private static IVssExamineWriterMetadata WriterMetadata(IVssImplementation vss, IVssBackupComponents restore, Guid writerId, string componentDocument)
        {
            if (componentDocument != null && File.Exists(componentDocument))
            {
                IVssExamineWriterMetadata saved = vss.CreateExamineWriterMetadata(File.ReadAllText(componentDocument));
                if (saved.WriterId == writerId)
                    return saved;
            }
            foreach (IVssExamineWriterMetadata wmd in restore.WriterMetadata)
                if (wmd.WriterId == writerId)
                    return wmd;
            throw new Exception("VSS Writer " + writerId + " is not available on this machine, restore cannot proceed.");
        }

        /// <summary>Copies the component's files from the backup folder back to where the writer keeps them.</summary>
        private void RestoreFiles(string strRestoreLoc, IVssExamineWriterMetadata metadata, IVssComponent component)
        {
            foreach (IVssWMComponent wmc in metadata.Components)
            {
                if (wmc.LogicalPath != component.LogicalPath || wmc.ComponentName != component.ComponentName)
                    continue;
                foreach (var files in new[] { wmc.Files, wmc.DatabaseFiles, wmc.DatabaseLogFiles })
                    foreach (VssWMFileDescription file in files)
                        foreach (string source in Directory.GetFiles(strRestoreLoc, file.FileSpecification))
                        {
                            string target = Path.Combine(file.Path, Path.GetFileName(source));
                            if (_excluded.Contains(Path.GetFileName(source).ToLowerInvariant()) || _excluded.Contains(target.ToLowerInvariant()))
                                continue;
                            Directory.CreateDirectory(file.Path);
                            File.Copy(source, target, true);
                        }
            }
        }
    }
}
