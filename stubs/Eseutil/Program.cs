// Stand-in for Exchange's Eseutil.exe (the modes VssLibrary runs), over the stand-in store's files: a database or
// log file starts with the line "ESE-MD5 <md5 of the rest of the file in hex>"; a file whose rest does not match
// (or without that line) has a bad checksum.
// The file is the last argument.
//   Eseutil /k /i <database>   checksum of a database: "<n> bad checksums"
//   Eseutil /k <log>           checksum of a log file: "Integrity check passed/failed for log file: <file>"
//   Eseutil /mh <database>     header dump; "Log Required: a-b (0xa-0xb)" from the log generations found beside the
//                              database (<prefix><hex generation>.log, the prefix named by the .chk file there)
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Eseutil
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string file = args.LastOrDefault();
            string mode = string.Join(" ", args.Take(Math.Max(args.Length - 1, 0))).ToLowerInvariant();
            Console.WriteLine("Extensible Storage Engine Utilities (stand-in)");
            if (file == null || !File.Exists(file))
            {
                Console.WriteLine("Operation terminated with error -1811 (JET_errFileNotFound, File not found): " + file);
                return 1;
            }
            bool good = ChecksumOk(file);
            switch (mode)
            {
                case "/k /i":
                    Console.WriteLine("Checksumming " + file);
                    Console.WriteLine("        1 pages seen");
                    Console.WriteLine("        " + (good ? 0 : 1) + " bad checksums");
                    return good ? 0 : 1;
                case "/k":
                    Console.WriteLine("      Integrity check " + (good ? "passed" : "failed") + " for log file: " + file);
                    return good ? 0 : 1;
                case "/mh":
                    Console.WriteLine("Database: " + file);
                    Console.WriteLine("        State: " + (good ? "Clean Shutdown" : "Corrupt"));
                    Console.WriteLine("        Log Required: " + LogRange(Path.GetDirectoryName(Path.GetFullPath(file))));
                    return good ? 0 : 1;
                default:
                    Console.WriteLine("Operation terminated with error -1003 (JET_errInvalidParameter): mode " + mode);
                    return 1;
            }
        }

        private static bool ChecksumOk(string file)
        {
            byte[] data = File.ReadAllBytes(file);
            int nl = Array.IndexOf(data, (byte)'\n');
            if (nl < 0)
                return false;
            string header = Encoding.ASCII.GetString(data, 0, nl).Trim();
            using (MD5 md5 = MD5.Create())
            {
                string sum = BitConverter.ToString(md5.ComputeHash(data, nl + 1, data.Length - nl - 1)).Replace("-", "");
                return header.Equals("ESE-MD5 " + sum, StringComparison.OrdinalIgnoreCase);
            }
        }

        private static string LogRange(string folder)
        {
            string chk = Directory.GetFiles(folder, "*.chk").FirstOrDefault();
            string prefix = chk == null ? "" : Path.GetFileNameWithoutExtension(chk);
            long[] gens = Directory.GetFiles(folder, prefix + "*.log")
                .Select(f => Path.GetFileNameWithoutExtension(f).Substring(prefix.Length))
                .Select(g => { long n; return long.TryParse(g, System.Globalization.NumberStyles.HexNumber, null, out n) ? n : -1; })
                .Where(n => n >= 0).OrderBy(n => n).ToArray();
            long lo = gens.Length > 0 ? gens[0] : 0, hi = gens.Length > 0 ? gens[gens.Length - 1] : 0;
            return lo + "-" + hi + " (0x" + lo.ToString("x") + "-0x" + hi.ToString("x") + ")";
        }
    }
}
