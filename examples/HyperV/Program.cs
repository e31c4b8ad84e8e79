// Example: the caller's part of System.Management.HyperV (003), step by step, on the Hyper-V
// host of the System.Management stand-in. Usage: HyperV.exe [work folder for the VHDs and the export]
using System;
using System.IO;
using System.Linq;
using System.Management.HyperV;

namespace HyperVExample
{
    internal static class Program
    {
        private static void Main(string[] args)
        {
            var work = args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "hyperv-example-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(work);
            const string vm = "Example VM";
            using (var systems = new VirtualSystemManagementService())
            using (var images = new ImageManagementService())
            using (var switches = new VirtualSwitchManagementService())
            {
                Console.WriteLine("VMs: " + string.Join(", ", systems.GetVmList()));
                systems.DefineVirtualSystem(vm);
                Console.WriteLine("Defined '" + vm + "'; guests of " + systems.GetHost().ElementName + ": " + string.Join(", ", systems.GetHost().Guests.Select(g => g.ElementName)));

                var snapshot = systems.CreateVirtualSystemSnapshot(vm);
                Console.WriteLine("Snapshot: " + snapshot.Name);
                systems.ApplyVirtualSystemSnapshot(vm, snapshot.Name);
                Console.WriteLine("Applied: " + snapshot.Name);
                systems.RemoveVirtualSystemSnapshot(vm, snapshot.Name);
                Console.WriteLine("Removed; snapshots left: " + systems.GetHost().Guests.Single(g => g.ElementName == vm).Snapshots.Length);

                var exportFolder = Path.Combine(work, "export");
                systems.ExportVirtualSystemEx(vm, exportFolder, null);
                var import = systems.GetVirtualSystemImportSettingData(Path.Combine(exportFolder, vm));
                Console.WriteLine("Exported to " + exportFolder + "; import settings name '" + import.Name + "', data root " + import.SourceVmDataRoot);

                var parent = Path.Combine(work, "base.vhd");
                var child = Path.Combine(work, "child.vhd");
                images.CreateDynamicVirtualHardDisk(parent, 64UL * 1024 * 1024);
                images.CreateDifferencingVirtualHardDisk(child, parent);
                foreach (var vhd in new[] { parent, child })
                {
                    var info = images.GetVirtualHardDiskInfo(vhd);
                    Console.WriteLine("VHD " + vhd + ": " + info.DiskType + ", " + info.MaxInternalSize + " bytes, file " + info.FileSize + " bytes, parent '" + info.ParentPath + "'");
                }
                images.Mount(child);
                Console.WriteLine("Mounted " + child + "; in use: " + images.GetVirtualHardDiskInfo(child).InUse);
                images.Unmount(child);
                Console.WriteLine("Unmounted " + child + "; in use: " + images.GetVirtualHardDiskInfo(child).InUse);

                var created = switches.CreateSwitch(Guid.NewGuid().ToString(), "Example Switch", 1024, "");
                Console.WriteLine("Created switch '" + created.ElementName + "'; switches: " + string.Join(", ", switches.GetVirtualSwitchList().Select(s => s.ElementName)));

                systems.DestroyVirtualSystem(vm);
                Console.WriteLine("Destroyed '" + vm + "'; VMs: " + string.Join(", ", systems.GetVmList()));
            }
        }
    }
}
