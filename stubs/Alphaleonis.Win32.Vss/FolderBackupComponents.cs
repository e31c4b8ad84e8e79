// Stands in for the VSS backup components (IVssBackupComponents) of AlphaVSS: the backup components document,
// writer metadata gathering from the writers file, snapshots as point-in-time folder copies, restore selection.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Alphaleonis.Win32.Vss
{
    internal class FolderBackupComponents : IVssBackupComponents
    {
        private enum State { New, Backup, Restore }

        private State _state = State.New;
        private VssBackupType _backupType = VssBackupType.Full;
        private bool _selectComponents;
        private List<IVssExamineWriterMetadata> _metadata;
        private readonly List<IVssWriterComponents> _writerComponents = new List<IVssWriterComponents>();
        private Guid _snapshotSetId = Guid.Empty;
        private readonly Dictionary<Guid, string> _volumes = new Dictionary<Guid, string>();   // snapshot id -> volume
        private readonly Dictionary<Guid, string> _folders = new Dictionary<Guid, string>();   // snapshot id -> folder

        public void InitializeForBackup(string xml)
        {
            _state = State.Backup;
            if (xml != null)
                Load(xml);
        }

        public void InitializeForRestore(string xml)
        {
            if (xml == null)
                throw new ArgumentNullException("xml");
            _state = State.Restore;
            Load(xml);
        }

        public void SetBackupState(bool selectComponents, bool backupBootableSystemState, VssBackupType backupType, bool partialFileSupport)
        {
            Require(State.Backup);
            _selectComponents = selectComponents;
            _backupType = backupType;
        }

        public IVssAsync GatherWriterMetadata()
        {
            if (_state == State.New)
                throw new InvalidOperationException("VSS_E_BAD_STATE: the backup components are not initialized.");
            _metadata = Vss.WriterMetadata.LoadWriters();
            return new VssAsync();
        }

        public IList<IVssExamineWriterMetadata> WriterMetadata
        {
            get
            {
                if (_metadata == null)
                    throw new InvalidOperationException("VSS_E_BAD_STATE: writer metadata was not gathered.");
                return _metadata;
            }
        }

        public void FreeWriterMetadata()
        {
            _metadata = null;
        }

        public void AddComponent(Guid instanceId, Guid writerId, VssComponentType componentType, string logicalPath, string componentName)
        {
            Require(State.Backup);
            if (FindMetadata(writerId, logicalPath, componentName) == null)
                throw new ArgumentException("VSS_E_OBJECT_NOT_FOUND: writer " + writerId + " has no component " + logicalPath + "\\" + componentName);
            var wc = (WriterComponents)_writerComponents.FirstOrDefault(w => w.WriterId == writerId);
            if (wc == null)
                _writerComponents.Add(wc = new WriterComponents { WriterId = writerId, InstanceId = instanceId });
            wc.Components.Add(new Component { WriterId = writerId, InstanceId = instanceId, LogicalPath = logicalPath,
                ComponentName = componentName, ComponentType = componentType });
        }

        public IVssAsync PrepareForBackup()
        {
            Require(State.Backup);
            return new VssAsync();
        }

        public Guid StartSnapshotSet()
        {
            Require(State.Backup);
            _snapshotSetId = Guid.NewGuid();
            return _snapshotSetId;
        }

        public Guid AddToSnapshotSet(string volumeName)
        {
            if (_snapshotSetId == Guid.Empty)
                throw new InvalidOperationException("VSS_E_BAD_STATE: no snapshot set was started.");
            if (!Directory.Exists(volumeName))
                throw new ArgumentException("VSS_E_OBJECT_NOT_FOUND: volume " + volumeName);
            Guid id = Guid.NewGuid();
            _volumes[id] = volumeName;
            return id;
        }

        /// <summary>Copies the files of every added component that lie on a volume of the set.</summary>
        public IVssAsync DoSnapshotSet()
        {
            foreach (var snap in _volumes)
            {
                string volume = snap.Value;
                string folder = Path.Combine(Path.GetTempPath(), "VssSnapshots", snap.Key.ToString("N"));
                Directory.CreateDirectory(folder);
                _folders[snap.Key] = folder;
                foreach (Component c in _writerComponents.SelectMany(w => w.Components))
                {
                    var wmc = (WMComponent)FindMetadata(c.WriterId, c.LogicalPath, c.ComponentName);
                    foreach (VssWMFileDescription f in wmc.AllFiles())
                    {
                        if (!Directory.Exists(f.Path) || !f.Path.StartsWith(volume, StringComparison.OrdinalIgnoreCase))
                            continue;
                        string target = Path.Combine(folder, f.Path.Substring(volume.Length));
                        Directory.CreateDirectory(target);
                        foreach (string file in Directory.GetFiles(f.Path, f.FileSpecification))
                        {
                            string copy = Path.Combine(target, Path.GetFileName(file));
                            File.Copy(file, copy, true);
                            File.SetLastWriteTimeUtc(copy, File.GetLastWriteTimeUtc(file));
                        }
                    }
                }
            }
            return new VssAsync();
        }

        /// <summary>Returns the folder the snapshot is seen at: its own, or <paramref name="expose"/> (an empty or new folder).</summary>
        public string ExposeSnapshot(Guid snapshotId, string pathFromRoot, VssVolumeSnapshotAttributes attributes, string expose)
        {
            string folder;
            if (!_folders.TryGetValue(snapshotId, out folder))
                throw new ArgumentException("VSS_E_OBJECT_NOT_FOUND: snapshot " + snapshotId);
            if (string.IsNullOrEmpty(expose))
                return folder;
            if (Directory.Exists(expose))
            {
                if (Directory.EnumerateFileSystemEntries(expose).Any())
                    throw new IOException("VSS_E_BAD_STATE: the folder to expose the snapshot at is not empty: " + expose);
                Directory.Delete(expose);
            }
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(expose)));
            MoveFolder(folder, expose);
            _folders[snapshotId] = expose;
            return expose;
        }

        private static void MoveFolder(string from, string to)
        {
            try
            {
                Directory.Move(from, to);
            }
            catch (IOException)
            {
                foreach (string dir in Directory.GetDirectories(from, "*", SearchOption.AllDirectories))
                    Directory.CreateDirectory(to + dir.Substring(from.Length));
                foreach (string file in Directory.GetFiles(from, "*", SearchOption.AllDirectories))
                {
                    File.Copy(file, to + file.Substring(from.Length));
                    File.SetLastWriteTimeUtc(to + file.Substring(from.Length), File.GetLastWriteTimeUtc(file));
                }
                Directory.Delete(from, true);
            }
        }

        public void SetBackupSucceeded(Guid instanceId, Guid writerId, VssComponentType componentType, string logicalPath, string componentName, bool succeeded)
        {
            Require(State.Backup);
            Find(writerId, logicalPath, componentName).BackupSucceeded = succeeded;
        }

        public IVssAsync BackupComplete()
        {
            Require(State.Backup);
            return new VssAsync();
        }

        public string SaveAsXml()
        {
            return new XElement("BackupComponents", new XAttribute("backupType", _backupType),
                new XAttribute("selectComponents", _selectComponents),
                _writerComponents.Select(w => new XElement("Writer", new XAttribute("writerId", w.WriterId), new XAttribute("instanceId", w.InstanceId),
                    w.Components.Select(c => new XElement("Component", new XAttribute("logicalPath", c.LogicalPath ?? ""),
                        new XAttribute("name", c.ComponentName), new XAttribute("type", c.ComponentType),
                        new XAttribute("backupSucceeded", c.BackupSucceeded)))))).ToString();
        }

        private void Load(string xml)
        {
            XElement doc = XElement.Parse(xml);
            _backupType = (VssBackupType)Enum.Parse(typeof(VssBackupType), (string)doc.Attribute("backupType"));
            _selectComponents = (bool)doc.Attribute("selectComponents");
            foreach (XElement xw in doc.Elements("Writer"))
            {
                var wc = new WriterComponents { WriterId = new Guid((string)xw.Attribute("writerId")), InstanceId = new Guid((string)xw.Attribute("instanceId")) };
                foreach (XElement xc in xw.Elements("Component"))
                    wc.Components.Add(new Component { WriterId = wc.WriterId, InstanceId = wc.InstanceId,
                        LogicalPath = (string)xc.Attribute("logicalPath"), ComponentName = (string)xc.Attribute("name"),
                        ComponentType = (VssComponentType)Enum.Parse(typeof(VssComponentType), (string)xc.Attribute("type")),
                        BackupSucceeded = (bool)xc.Attribute("backupSucceeded") });
                _writerComponents.Add(wc);
            }
        }

        public void DeleteSnapshotSet(Guid snapshotSetId, bool forceDelete)
        {
            if (snapshotSetId != _snapshotSetId)
                throw new ArgumentException("VSS_E_OBJECT_NOT_FOUND: snapshot set " + snapshotSetId);
            foreach (string folder in _folders.Values)
                if (Directory.Exists(folder))
                    Directory.Delete(folder, true);
            _folders.Clear();
            _volumes.Clear();
            _snapshotSetId = Guid.Empty;
        }

        public IList<IVssWriterComponents> WriterComponents
        {
            get { return _writerComponents; }
        }

        public void SetSelectedForRestore(Guid writerId, VssComponentType componentType, string logicalPath, string componentName, bool selectedForRestore)
        {
            Require(State.Restore);
            Find(writerId, logicalPath, componentName).SelectedForRestore = selectedForRestore;
        }

        public void SetAdditionalRestores(Guid writerId, VssComponentType componentType, string logicalPath, string componentName, bool additionalResources)
        {
            Require(State.Restore);
            Find(writerId, logicalPath, componentName).AdditionalRestores = additionalResources;
        }

        public IVssAsync PreRestore()
        {
            Require(State.Restore);
            return new VssAsync();
        }

        public void SetFileRestoreStatus(Guid writerId, VssComponentType componentType, string logicalPath, string componentName, VssFileRestoreStatus status)
        {
            Require(State.Restore);
            Component c = Find(writerId, logicalPath, componentName);
            if (!c.SelectedForRestore)
                throw new InvalidOperationException("VSS_E_BAD_STATE: component " + componentName + " is not selected for restore.");
            c.FileRestoreStatus = status;
        }

        public IVssAsync PostRestore()
        {
            Require(State.Restore);
            return new VssAsync();
        }

        public void Dispose()
        {
            if (_snapshotSetId != Guid.Empty)
                DeleteSnapshotSet(_snapshotSetId, true);
        }

        private void Require(State state)
        {
            if (_state != state)
                throw new InvalidOperationException("VSS_E_BAD_STATE: the backup components are initialized for " + _state + ", not " + state + ".");
        }

        private IVssWMComponent FindMetadata(Guid writerId, string logicalPath, string componentName)
        {
            IVssExamineWriterMetadata md = WriterMetadata.FirstOrDefault(w => w.WriterId == writerId);
            return md == null ? null : md.Components.FirstOrDefault(c => c.LogicalPath == logicalPath && c.ComponentName == componentName);
        }

        private Component Find(Guid writerId, string logicalPath, string componentName)
        {
            Component c = _writerComponents.Where(w => w.WriterId == writerId).SelectMany(w => w.Components).Cast<Component>()
                .FirstOrDefault(x => x.LogicalPath == logicalPath && x.ComponentName == componentName);
            if (c == null)
                throw new ArgumentException("VSS_E_OBJECT_NOT_FOUND: component " + logicalPath + "\\" + componentName + " of writer " + writerId);
            return c;
        }
    }
}
