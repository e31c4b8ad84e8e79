// Stand-in for SharePoint's administration tool, STSADM.EXE, as 016's restore engine runs it to put a SharePoint
// backup back:
//   StsAdm -o restore -url <site collection URL> -filename <backup file> [-overwrite]
//   StsAdm -o restore -directory <backup folder> -restoremethod overwrite|new
// No SharePoint runs here: the farm is a folder (the setting SHAREPOINT_STANDIN_FARM, else "Farm" beside this
// program) holding a folder per site collection, named by its URL (scheme, host and path as folders), and a site
// collection backup is a zip of such a folder. A site restore unpacks the file into the site's folder, which must
// be empty unless -overwrite is given (its content is then replaced). A farm restore copies the backup folder's
// files into the farm folder: "overwrite" replaces the farm's content, "new" adds them to it. Ends with 0 and
// "Operation completed successfully.", else with 1 and the reason.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;

namespace StsAdm
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            var opts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < args.Length; i++)
            {
                if (!args[i].StartsWith("-"))
                    return Fail("Command line error: " + args[i]);
                bool hasValue = i + 1 < args.Length && !args[i + 1].StartsWith("-");
                opts[args[i].Substring(1)] = hasValue ? args[++i] : "";
            }
            string op, url, file, folder, method;
            opts.TryGetValue("o", out op);
            if (!"restore".Equals(op, StringComparison.OrdinalIgnoreCase))
                return Fail("Command line error: the operation \"" + op + "\" is not known here.");
            string farm = Environment.GetEnvironmentVariable("SHAREPOINT_STANDIN_FARM");
            if (string.IsNullOrEmpty(farm))
                farm = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Farm");
            try
            {
                if (opts.TryGetValue("url", out url) && opts.TryGetValue("filename", out file))
                    return RestoreSite(farm, url, file, opts.ContainsKey("overwrite"));
                if (opts.TryGetValue("directory", out folder) && opts.TryGetValue("restoremethod", out method))
                    return RestoreFarm(farm, folder, method);
            }
            catch (Exception ex)
            {
                return Fail(ex.Message);
            }
            return Fail("Command line error: restore takes -url and -filename, or -directory and -restoremethod.");
        }

        static int RestoreSite(string farm, string url, string file, bool overwrite)
        {
            Uri uri;
            if (!Uri.TryCreate(url, UriKind.Absolute, out uri))
                return Fail("The URL " + url + " is not valid.");
            if (!File.Exists(file))
                return Fail("The file " + file + " does not exist.");
            string site = Path.Combine(farm, uri.Scheme, uri.Host + (uri.IsDefaultPort ? "" : "_" + uri.Port), uri.AbsolutePath.Trim('/'));
            if (Directory.Exists(site) && Directory.GetFileSystemEntries(site).Length > 0)
            {
                if (!overwrite)
                    return Fail("Another site already exists at " + url + ". Delete this site before attempting to restore it, or use -overwrite.");
                Directory.Delete(site, true);
            }
            Directory.CreateDirectory(site);
            ZipFile.ExtractToDirectory(file, site);
            return Done();
        }

        static int RestoreFarm(string farm, string folder, string method)
        {
            if (!Directory.Exists(folder))
                return Fail("The backup folder " + folder + " does not exist.");
            if ("overwrite".Equals(method, StringComparison.OrdinalIgnoreCase))
            {
                if (Directory.Exists(farm))
                    Directory.Delete(farm, true);
            }
            else if (!"new".Equals(method, StringComparison.OrdinalIgnoreCase))
                return Fail("Command line error: -restoremethod is overwrite or new.");
            foreach (string source in Directory.GetFiles(folder, "*", SearchOption.AllDirectories))
            {
                string target = Path.Combine(farm, source.Substring(folder.TrimEnd('/').Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(source, target, true);
            }
            return Done();
        }

        static int Done()
        {
            Console.WriteLine("Operation completed successfully.");
            return 0;
        }

        static int Fail(string why)
        {
            Console.Error.WriteLine(why);
            return 1;
        }
    }
}
