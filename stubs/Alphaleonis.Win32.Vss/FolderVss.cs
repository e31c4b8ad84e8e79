// Stands in for the Volume Shadow Copy service behind AlphaVSS: writers and their components are read from the
// file named by the environment variable VSS_WRITERS (default: VssWriters.ini beside the program), one section per
// writer id:
//   [76fe1ac4-15f7-4bcd-987e-8e1acb462fb7]
//   Name=Microsoft Exchange Writer
//   Component=<logical path>|<component name>|<folder>|<file spec;file spec...>
//   Database=<logical path>|<component name>|<folder>|<database file specs>|<log file specs>
// A snapshot is a point-in-time copy of the selected components' files, kept in a temporary folder (or moved to the
// folder it is exposed at) and deleted with its snapshot set.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Alphaleonis.Win32.Vss
{
    internal class FolderVssImplementation : IVssImplementation
    {
        public IVssBackupComponents CreateVssBackupComponents()
        {
            return new FolderBackupComponents();
        }

        public IVssExamineWriterMetadata CreateExamineWriterMetadata(string xml)
        {
            return WriterMetadata.FromXml(XElement.Parse(xml));
        }
    }

    internal class VssAsync : IVssAsync
    {
        public void Wait() { }
        public void Dispose() { }
    }

    internal class WMComponent : IVssWMComponent
    {
        public VssComponentType Type { get; set; }
        public string LogicalPath { get; set; }
        public string ComponentName { get; set; }
        public IList<VssWMFileDescription> Files { get; } = new List<VssWMFileDescription>();
        public IList<VssWMFileDescription> DatabaseFiles { get; } = new List<VssWMFileDescription>();
        public IList<VssWMFileDescription> DatabaseLogFiles { get; } = new List<VssWMFileDescription>();

        internal IEnumerable<VssWMFileDescription> AllFiles()
        {
            return Files.Concat(DatabaseFiles).Concat(DatabaseLogFiles);
        }
    }

    internal class WriterMetadata : IVssExamineWriterMetadata
    {
        private static readonly string[] FileLists = { "Files", "DatabaseFiles", "DatabaseLogFiles" };

        public Guid WriterId { get; set; }
        public Guid InstanceId { get; set; }
        public string WriterName { get; set; }
        public IList<IVssWMComponent> Components { get; } = new List<IVssWMComponent>();
        public void Dispose() { }

        private static IList<VssWMFileDescription> List(WMComponent c, string name)
        {
            return name == "Files" ? c.Files : name == "DatabaseFiles" ? c.DatabaseFiles : c.DatabaseLogFiles;
        }

        public string SaveAsXml()
        {
            return new XElement("WriterMetadata", new XAttribute("writerId", WriterId), new XAttribute("instanceId", InstanceId),
                new XAttribute("name", WriterName ?? ""),
                Components.Cast<WMComponent>().Select(c => new XElement("Component", new XAttribute("type", c.Type),
                    new XAttribute("logicalPath", c.LogicalPath ?? ""), new XAttribute("name", c.ComponentName),
                    FileLists.SelectMany(l => List(c, l).Select(f => new XElement("File", new XAttribute("list", l),
                        new XAttribute("path", f.Path), new XAttribute("spec", f.FileSpecification))))))).ToString();
        }

        internal static WriterMetadata FromXml(XElement x)
        {
            var md = new WriterMetadata { WriterId = new Guid((string)x.Attribute("writerId")),
                InstanceId = new Guid((string)x.Attribute("instanceId")), WriterName = (string)x.Attribute("name") };
            foreach (XElement xc in x.Elements("Component"))
            {
                var c = new WMComponent { LogicalPath = (string)xc.Attribute("logicalPath"), ComponentName = (string)xc.Attribute("name"),
                    Type = (VssComponentType)Enum.Parse(typeof(VssComponentType), (string)xc.Attribute("type")) };
                foreach (XElement xf in xc.Elements("File"))
                    List(c, (string)xf.Attribute("list")).Add(new VssWMFileDescription((string)xf.Attribute("path"), (string)xf.Attribute("spec")));
                md.Components.Add(c);
            }
            return md;
        }

        /// <summary>The writers this machine has, from the writers file.</summary>
        internal static List<IVssExamineWriterMetadata> LoadWriters()
        {
            string file = Environment.GetEnvironmentVariable("VSS_WRITERS");
            if (string.IsNullOrEmpty(file))
                file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VssWriters.ini");
            var writers = new List<IVssExamineWriterMetadata>();
            if (!File.Exists(file))
                return writers;
            WriterMetadata md = null;
            foreach (string raw in File.ReadAllLines(file))
            {
                string line = raw.Trim();
                int eq = line.IndexOf('=');
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    Guid id = new Guid(line.Substring(1, line.Length - 2));
                    md = new WriterMetadata { WriterId = id, InstanceId = id };
                    writers.Add(md);
                }
                else if (md != null && eq > 0)
                {
                    string key = line.Substring(0, eq).Trim(), value = line.Substring(eq + 1).Trim();
                    string[] f = value.Split('|');
                    if (key == "Name")
                        md.WriterName = value;
                    else if ((key == "Component" && f.Length >= 4) || (key == "Database" && f.Length >= 5))
                    {
                        var c = new WMComponent { LogicalPath = f[0], ComponentName = f[1],
                            Type = key == "Database" ? VssComponentType.Database : VssComponentType.FileGroup };
                        AddSpecs(key == "Database" ? c.DatabaseFiles : c.Files, f[2], f[3]);
                        if (key == "Database")
                            AddSpecs(c.DatabaseLogFiles, f[2], f[4]);
                        md.Components.Add(c);
                    }
                }
            }
            return writers;
        }

        private static void AddSpecs(IList<VssWMFileDescription> list, string folder, string specs)
        {
            foreach (string spec in specs.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                list.Add(new VssWMFileDescription(folder, spec.Trim()));
        }
    }

    internal class Component : IVssComponent
    {
        public Guid WriterId;
        public Guid InstanceId;
        public string LogicalPath { get; set; }
        public string ComponentName { get; set; }
        public VssComponentType ComponentType { get; set; }
        public bool BackupSucceeded { get; set; }
        public bool SelectedForRestore;
        public bool AdditionalRestores;
        public VssFileRestoreStatus FileRestoreStatus;
    }

    internal class WriterComponents : IVssWriterComponents
    {
        public Guid WriterId { get; set; }
        public Guid InstanceId { get; set; }
        public IList<IVssComponent> Components { get; } = new List<IVssComponent>();
    }
}
