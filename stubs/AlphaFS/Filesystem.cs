// Stands in for AlphaFS (Alphaleonis.Win32.Filesystem), which throws on Linux: forwards the calls VssLibrary makes to System.IO.
namespace Alphaleonis.Win32.Filesystem
{
    public static class Directory
    {
        public static string[] GetFiles(string path, string searchPattern)
        {
            return System.IO.Directory.GetFiles(path, searchPattern);
        }
    }

    public static class File
    {
        public static void Copy(string sourceFileName, string destinationFileName, bool overwrite)
        {
            System.IO.File.Copy(sourceFileName, destinationFileName, overwrite);
        }
    }
}
