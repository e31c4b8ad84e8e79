using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using Alphaleonis.Win32.Vss;

namespace VssLibrary
{
    /// <summary>
    /// One VSS backup: selects the writers' components, takes and exposes the snapshot, lists the file specs to copy
    /// (a full backup takes the writers' specs; any other type the files changed since the full backup's stamp,
    /// limited to the incremental file specs when given), checks integrity and keeps the backup and component
    /// documents under the backup root.
    /// </summary>
    internal class VssBackup : IDisposable
    {
        private readonly ArrayList _writers = new ArrayList();
        private readonly ArrayList _incrFileSpecs = new ArrayList();
        private readonly ArrayList _backupCollection = new ArrayList();
        private readonly List<KeyValuePair<IVssExamineWriterMetadata, IVssWMComponent>> _components = new List<KeyValuePair<IVssExamineWriterMetadata, IVssWMComponent>>();
        private readonly Hashtable _exposed = new Hashtable();
        private IVssBackupComponents _backup;
        private VssBackupType _backupType;
        private Guid _snapshotSetId = Guid.Empty;
        private DateTime _snapshotTime;
        private bool _backupSucceeded;
        private bool _diffCheckFailed;
        private bool _integrityFailed;
        private string _integrityMessages;

        public VssBackup(string strBackupType)
        {
            SetBackupType(strBackupType);
        }

        public string ExposePath { get; set; }
        public string BackupRoot { get; set; }
        /// <summary>In: the stamp of the full backup a differential or incremental backup builds on. Out, after a full backup: its own stamp.</summary>
        public string FullBackupStamp { get; set; }
        public ArrayList BackupCollectionList { get { return _backupCollection; } }
        public bool DifferentialCheckFailed { get { return _diffCheckFailed; } }
        public bool IntegrityFailed { get { return _integrityFailed; } }
        public string IntergrityFailedMessages { get { return _integrityMessages; } }

        public void AddBackupWriters(string strWriterId)
        {
            _writers.Add(strWriterId);
        }

        public void AddIncrFileSpecs(string strFileSpec)
        {
            _incrFileSpecs.Add(strFileSpec);
        }

        public void SetBackupType(string strBackupType)
        {
            if (!Enum.TryParse(strBackupType, true, out _backupType))
                _backupType = VssBackupType.Unknown;
        }

        public void Setup()
        {
            if (_backupType == VssBackupType.Unknown)
                throw new Exception("Unknown backup type, backup cannot proceed.");
            _backup = new Session().InitializeVSSAgent();
            _backup.SetBackupState(true, false, _backupType, false);
            using (IVssAsync result = _backup.GatherWriterMetadata())
                result.Wait();
            var specs = new List<VssBackupFileSpecs>();
            foreach (string writerId in _writers)
            {
                IVssExamineWriterMetadata writer = null;
                foreach (IVssExamineWriterMetadata wmd in _backup.WriterMetadata)
                    if (VssDetail.CheckSelectedWriterIds(wmd.WriterId.ToString(), new ArrayList { writerId }))
                        writer = wmd;
                if (writer == null)
                    throw new Exception("VSS Writer " + writerId + " is not available on this machine, backup cannot proceed.");
                foreach (IVssWMComponent component in writer.Components)
                {
                    _backup.AddComponent(writer.InstanceId, writer.WriterId, component.Type, component.LogicalPath, component.ComponentName);
                    _components.Add(new KeyValuePair<IVssExamineWriterMetadata, IVssWMComponent>(writer, component));
                    foreach (IList<VssWMFileDescription> files in new[] { component.Files, component.DatabaseFiles, component.DatabaseLogFiles })
                        foreach (VssWMFileDescription file in files)
                            specs.Add(new VssBackupFileSpecs(file.Path, file.FileSpecification, component.LogicalPath));
                }
            }
            using (IVssAsync result = _backup.PrepareForBackup())
                result.Wait();
            _snapshotSetId = _backup.StartSnapshotSet();
            var snapshots = new Dictionary<string, Guid>(StringComparer.OrdinalIgnoreCase);
            foreach (VssBackupFileSpecs spec in specs)
                if (!snapshots.ContainsKey(spec.BackupVolume))
                    snapshots[spec.BackupVolume] = _backup.AddToSnapshotSet(spec.BackupVolume);
            _snapshotTime = DateTime.UtcNow;
            using (IVssAsync result = _backup.DoSnapshotSet())
                result.Wait();
            int i = 0;
            foreach (KeyValuePair<string, Guid> snapshot in snapshots)
            {
                string expose = string.IsNullOrEmpty(ExposePath) ? null : snapshots.Count == 1 ? ExposePath : ExposePath + (++i);
                _exposed[snapshot.Key] = _backup.ExposeSnapshot(snapshot.Value, null, VssVolumeSnapshotAttributes.ExposedLocally, expose);
            }
            foreach (VssBackupFileSpecs spec in specs)
                AddToCollection(spec);
        }

        private void AddToCollection(VssBackupFileSpecs spec)
        {
            DateTime fullBackupTime;
            if (_backupType == VssBackupType.Full || _backupType == VssBackupType.Copy)
            {
                _backupCollection.Add(spec);
                return;
            }
            bool byTime = DateTime.TryParseExact(FullBackupStamp, "o", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out fullBackupTime);
            string folder = GetExposedSnapshotPath(spec.BackupDir, spec.BackupVolume);
            var allowed = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (string incr in _incrFileSpecs)
                allowed.UnionWith(Directory.GetFiles(folder, incr));
            foreach (string file in Directory.GetFiles(folder, spec.BackupFileSpec))
            {
                if ((_incrFileSpecs.Count == 0 || allowed.Contains(file)) && (!byTime || File.GetLastWriteTimeUtc(file) > fullBackupTime))
                    _backupCollection.Add(new VssBackupFileSpecs(spec.BackupDir, Path.GetFileName(file), spec.LogicalPath));
            }
        }

        /// <summary>Returns where <paramref name="strDir"/> of <paramref name="strVolume"/> is seen in the exposed snapshot.</summary>
        public string GetExposedSnapshotPath(string strDir, string strVolume)
        {
            string exposed = (string)_exposed[strVolume];
            if (exposed == null)
                throw new Exception("No snapshot was taken of volume " + strVolume);
            return Path.Combine(exposed, strDir.Substring(strVolume.Length));
        }

        /// <summary>Returns true if the backup in <paramref name="strBackupRoot"/> passes the writers' integrity check.</summary>
        public bool IntegrityCheck(string strBackupRoot)
        {
            try
            {
                VssIntegrity integrity = new VssIntegrity(_writers, _backupType);
                bool bResult = integrity.VerifyBackup(strBackupRoot, FullBackupStamp, _backupCollection);
                _diffCheckFailed = integrity.DifferentialCheckFailed;
                _integrityMessages = integrity.ErrorMessage;
                _integrityFailed = !bResult;
                if (bResult && _backupType == VssBackupType.Full)
                    FullBackupStamp = integrity.FullBackupStamp ?? _snapshotTime.ToString("o", CultureInfo.InvariantCulture);
                return bResult;
            }
            catch (Exception exp)
            {
                _integrityMessages = exp.Message;
                _integrityFailed = true;
                return false;
            }
        }

        /// <summary>Setting true tells the writers the backup succeeded and keeps the backup and component documents.</summary>
        public bool BackupSucceeded
        {
            get { return _backupSucceeded; }
            set
            {
                _backupSucceeded = value;
                if (!value || _backup == null)
                    return;
                foreach (KeyValuePair<IVssExamineWriterMetadata, IVssWMComponent> c in _components)
                    _backup.SetBackupSucceeded(c.Key.InstanceId, c.Key.WriterId, c.Value.Type, c.Value.LogicalPath, c.Value.ComponentName, true);
                using (IVssAsync result = _backup.BackupComplete())
                    result.Wait();
                string backupDocs = Path.Combine(BackupRoot, "BackupDocument"), componentDocs = Path.Combine(BackupRoot, "ComponentDocument");
                Directory.CreateDirectory(backupDocs);
                Directory.CreateDirectory(componentDocs);
                File.WriteAllText(Path.Combine(backupDocs, "BackupComponents.xml"), _backup.SaveAsXml());
                foreach (KeyValuePair<IVssExamineWriterMetadata, IVssWMComponent> c in _components)
                    File.WriteAllText(Path.Combine(componentDocs, c.Key.WriterId + ".xml"), c.Key.SaveAsXml());
            }
        }

        public void Dispose()
        {
            if (_backup == null)
                return;
            if (_snapshotSetId != Guid.Empty)
                _backup.DeleteSnapshotSet(_snapshotSetId, true);
            _backup.Dispose();
            _backup = null;
        }
    }
}
