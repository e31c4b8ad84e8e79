// Stand-in for the full-image backup tool that dalriRo's BMRAction starts (the real tool writes a
// volume as a VHD file and writes it back to a volume). This plain stand-in takes the same command line
//   operation=backup source=<volume> destination="<image file>" [type=Full|Differential|Incremental]
//                    [mode=Consist|AppConsist] [pCheck=<n>]
//   operation=restore source=<image file> destination=<volume> [pCheck=<n>]
// keeps the volume's files in a zip file as its "image", and ends with the tool's exit codes as
// BMRAction maps them: 0 (VHDB_RUN_OK) when done, -5 (VHDB_WRONG_COMMAND_LINE) for a line it does not
// understand (an unknown or missing argument, or a source that is not there).
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;

namespace FullImageTool
{
    public static class Program
    {
        const int VHDB_RUN_OK = 0;
        const int VHDB_WRONG_COMMAND_LINE = -5;

        static readonly string[] Types = { "Full", "Differential", "Incremental" };
        static readonly string[] Modes = { "Consist", "AppConsist" };

        public static int Main(string[] args)
        {
            var opts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string arg in args)
            {
                int eq = arg.IndexOf('=');
                if (eq <= 0) return Wrong("not a name=value argument: " + arg);
                opts[arg.Substring(0, eq)] = arg.Substring(eq + 1).Trim('"');
            }
            foreach (string key in opts.Keys)
                if (Array.IndexOf(new[] { "operation", "source", "destination", "type", "mode", "pCheck" }, key) < 0)
                    return Wrong("unknown argument: " + key);

            string op, source, destination, value;
            opts.TryGetValue("operation", out op);
            opts.TryGetValue("source", out source);
            opts.TryGetValue("destination", out destination);
            if (string.IsNullOrEmpty(source) || string.IsNullOrEmpty(destination)) return Wrong("source and destination are needed");
            if (opts.TryGetValue("type", out value) && Array.Exists(Types, t => t.Equals(value, StringComparison.OrdinalIgnoreCase)) == false)
                return Wrong("unknown type: " + value);
            if (opts.TryGetValue("mode", out value) && Array.Exists(Modes, m => m.Equals(value, StringComparison.OrdinalIgnoreCase)) == false)
                return Wrong("unknown mode: " + value);
            int pCheck;
            if (opts.TryGetValue("pCheck", out value) && int.TryParse(value, out pCheck) == false)
                return Wrong("pCheck is not a number: " + value);

            if ("backup".Equals(op, StringComparison.OrdinalIgnoreCase))
            {
                if (!Directory.Exists(source)) return Wrong("no such volume: " + source);
                if (File.Exists(destination)) File.Delete(destination);
                string folder = Path.GetDirectoryName(Path.GetFullPath(destination));
                Directory.CreateDirectory(folder);
                ZipFile.CreateFromDirectory(source, destination, CompressionLevel.Fastest, false);
                Console.WriteLine("image of " + source + " written to " + destination);
                return VHDB_RUN_OK;
            }
            if ("restore".Equals(op, StringComparison.OrdinalIgnoreCase))
            {
                if (!File.Exists(source)) return Wrong("no such image: " + source);
                Directory.CreateDirectory(destination);
                using (ZipArchive image = ZipFile.OpenRead(source))
                {
                    foreach (ZipArchiveEntry entry in image.Entries)
                    {
                        string target = Path.Combine(destination, entry.FullName);
                        if (entry.FullName.EndsWith("/")) { Directory.CreateDirectory(target); continue; }
                        Directory.CreateDirectory(Path.GetDirectoryName(target));
                        entry.ExtractToFile(target, true);
                    }
                }
                Console.WriteLine("image " + source + " written back to " + destination);
                return VHDB_RUN_OK;
            }
            return Wrong("unknown operation: " + op);
        }

        static int Wrong(string why)
        {
            Console.Error.WriteLine("wrong command line: " + why);
            return VHDB_WRONG_COMMAND_LINE;
        }
    }
}
