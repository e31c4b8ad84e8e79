using System;
using System.IO;
using Xunit;

namespace RBRestoreControl.Tests
{
    public class CatalogTests
    {
        [Fact]
        public void ANonRecursiveDecryptionIsReportedAsTheLibraryReportsIt()
        {
            string folder = Ui.Folder("decrypt");
            string stored = Path.Combine(folder, "backup!mdb.000001"), dest = Path.Combine(folder, "dec1backup.mdb");
            File.WriteAllBytes(stored, new byte[32]);
            // A key said to be hex that is not: it does not decrypt, and the file an earlier run left stays as it was.
            File.WriteAllText(dest, "left from an earlier run");
            Assert.False(rbManager.DecryptFile(stored, dest, "disk-restore-key", 7, false, false));
            // An empty stored copy is copied as it is.
            File.Delete(dest);
            File.WriteAllBytes(stored, new byte[0]);
            Assert.True(rbManager.DecryptFile(stored, dest, "disk-restore-key", 7, true, false));
            Assert.Empty(File.ReadAllBytes(dest));
        }
    }
}
