// Stand-in for Microsoft.Experimental.IO's LongPathFile and LongPathDirectory (Windows long-path (\\?\) file calls):
// here paths have no 260-character limit, so each call forwards to System.IO.
using System.IO;

namespace Microsoft.Experimental.IO
{
    public static class LongPathFile
    {
        public static bool Exists(string path) { return File.Exists(path); }

        public static void Copy(string sourcePath, string destinationPath, bool overwrite)
        {
            File.Copy(sourcePath, destinationPath, overwrite);
        }

        public static void Delete(string path) { File.Delete(path); }
    }

    public static class LongPathDirectory
    {
        public static bool Exists(string path) { return Directory.Exists(path); }

        public static void Create(string path) { Directory.CreateDirectory(path); }
    }
}
