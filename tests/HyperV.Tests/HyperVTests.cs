using System;
using System.IO;
using System.Linq;
using System.Management.HyperV;
using Xunit;

namespace HyperV.Tests
{
    public sealed class HyperVTests : IDisposable
    {
        private readonly VirtualSystemManagementService systems = new VirtualSystemManagementService();
        private readonly ImageManagementService images = new ImageManagementService();
        private readonly string name = "vm-" + Guid.NewGuid().ToString("N");
        private readonly string folder = Path.Combine(Path.GetTempPath(), "hyperv-tests-" + Guid.NewGuid().ToString("N"));

        public HyperVTests()
        {
            Directory.CreateDirectory(folder);
        }

        public void Dispose()
        {
            Directory.Delete(folder, true);
        }

        [Fact]
        public void DefinedVmIsListedAndIsAGuestOfTheHost()
        {
            systems.DefineVirtualSystem(name);

            Assert.Contains(name, systems.GetVmList());
            Assert.Contains(name, systems.GetHost().Guests.Select(g => g.ElementName));
        }

        [Fact]
        public void SnapshotAppearsUnderItsGuestAndGoesWithRemove()
        {
            systems.DefineVirtualSystem(name);

            var snapshot = systems.CreateVirtualSystemSnapshot(name);
            var guest = systems.GetHost().Guests.Single(g => g.ElementName == name);
            Assert.Equal(new[] { snapshot.Name }, guest.Snapshots.Select(s => s.Name));

            systems.RemoveVirtualSystemSnapshot(name, snapshot.Name);
            Assert.Empty(guest.Snapshots);
        }

        [Fact]
        public void ExportedVmIsNamedByItsImportSettings()
        {
            systems.DefineVirtualSystem(name);

            systems.ExportVirtualSystemEx(name, folder, null);
            var import = systems.GetVirtualSystemImportSettingData(Path.Combine(folder, name));

            Assert.Equal(name, import.Name);
            Assert.Equal(Path.Combine(folder, name), import.SourceVmDataRoot);
        }

        [Fact]
        public void CallOnMissingVmFailsWithNotFound()
        {
            var error = Assert.Throws<HyperVException>(() => systems.CreateVirtualSystemSnapshot(name));

            Assert.Equal("Virtual Machine name not found.", error.Message);
        }

        [Fact]
        public void VhdInfoGivesTypeSizeAndParent()
        {
            var parent = Path.Combine(folder, "parent.vhd");
            var child = Path.Combine(folder, "child.vhd");
            images.CreateDynamicVirtualHardDisk(parent, 32UL << 20);
            images.CreateDifferencingVirtualHardDisk(child, parent);

            var info = images.GetVirtualHardDiskInfo(child);

            Assert.Equal(VirtualHardDiskType.Differencing, info.DiskType);
            Assert.Equal(32UL << 20, info.MaxInternalSize);
            Assert.Equal(parent, info.ParentPath);
            Assert.Equal(VirtualHardDiskType.Dynamic, images.GetVirtualHardDiskInfo(parent).DiskType);
        }

        [Fact]
        public void DiskOverAnExistingFileFailsWithTheJobsError()
        {
            var path = Path.Combine(folder, "taken.vhd");
            File.WriteAllText(path, "");

            var error = Assert.Throws<HyperVException>(() => images.CreateFixedVirtualHardDisk(path, 1UL << 20));

            Assert.Contains(path, error.Message);
        }

        [Fact]
        public void CreatedSwitchKeepsItsScopeAndIsListed()
        {
            using (var switches = new VirtualSwitchManagementService())
            {
                var created = switches.CreateSwitch(name, "Switch " + name, 1024, "scope-" + name);

                Assert.Equal("scope-" + name, created.ScopeOfResidence);
                Assert.Contains(name, switches.GetVirtualSwitchList().Select(s => s.Name));
            }
        }
    }
}
