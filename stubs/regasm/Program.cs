// Stand-in for the .NET Framework's regasm.exe (assembly registration for COM), which is not to be had
// here. Takes regasm's command line as 011 rbregconsole gives it:
//   regasm <assembly> [/tlb[:<file>]] [/unregister] [/codebase] [/silent]
// and does what registration leaves behind: for each public COM-visible class with a public default
// constructor, HKCR\<ProgId> (with CLSID) and HKCR\CLSID\{clsid} (with InprocServer32 and ProgId); with
// /tlb it writes the type-library file (here a plain listing of the library and its classes).
// /unregister removes those entries. A CLSID comes from the class's [Guid], else it is derived from
// the assembly and class names. Exit codes as regasm's: 0 done, 100 on an error.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using Microsoft.Win32;

namespace RegAsm
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string file = args.FirstOrDefault(a => !IsOption(a));
            string tlbArg = args.FirstOrDefault(a => a.StartsWith("/tlb", StringComparison.OrdinalIgnoreCase));
            bool unregister = args.Any(a => a.Equals("/unregister", StringComparison.OrdinalIgnoreCase) || a.Equals("/u", StringComparison.OrdinalIgnoreCase));
            bool codebase = args.Any(a => a.Equals("/codebase", StringComparison.OrdinalIgnoreCase));
            Console.WriteLine("Assembly Registration Utility (regasm stand-in)");
            if (file == null) return Error("No input file has been specified");

            Assembly assembly;
            Type[] classes;
            try
            {
                assembly = Assembly.LoadFrom(Path.GetFullPath(file));
                classes = assembly.GetExportedTypes().Where(IsRegistered).ToArray();
            }
            catch (Exception ex)
            {
                if (ex is FileNotFoundException || ex is FileLoadException || ex is BadImageFormatException || ex is ReflectionTypeLoadException || ex is TypeLoadException)
                    return Error("Unable to locate input assembly '" + file + "' or one of its dependencies.");
                throw;
            }

            foreach (Type type in classes)
            {
                string progId = ProgId(type), clsid = "{" + Clsid(type).ToString().ToUpperInvariant() + "}";
                Registry.ClassesRoot.DeleteSubKeyTree(progId, false);
                Registry.ClassesRoot.DeleteSubKeyTree(@"CLSID\" + clsid, false);
                if (unregister) continue;
                using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(progId))
                {
                    key.SetValue("", type.FullName);
                    using (RegistryKey id = key.CreateSubKey("CLSID")) id.SetValue("", clsid);
                }
                using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(@"CLSID\" + clsid))
                {
                    key.SetValue("", type.FullName);
                    using (RegistryKey server = key.CreateSubKey("InprocServer32"))
                    {
                        server.SetValue("", "mscoree.dll");
                        server.SetValue("ThreadingModel", "Both");
                        server.SetValue("Class", type.FullName);
                        server.SetValue("Assembly", assembly.FullName);
                        server.SetValue("RuntimeVersion", assembly.ImageRuntimeVersion);
                        if (codebase) server.SetValue("CodeBase", new Uri(Path.GetFullPath(file)).AbsoluteUri);
                    }
                    using (RegistryKey id = key.CreateSubKey("ProgId")) id.SetValue("", progId);
                }
            }

            if (unregister)
            {
                Console.WriteLine(classes.Length > 0 ? "Types un-registered successfully" : "RegAsm : warning RA0000 : No types were un-registered");
                return 0;
            }
            Console.WriteLine(classes.Length > 0 ? "Types registered successfully" : "RegAsm : warning RA0000 : No types were registered");
            if (tlbArg != null)
            {
                string tlb = tlbArg.Length > 5 ? tlbArg.Substring(5) : Path.ChangeExtension(file, ".tlb");
                var listing = new StringBuilder();
                listing.AppendLine("library " + assembly.GetName().Name + " " + assembly.GetName().Version);
                foreach (Type type in classes)
                    listing.AppendLine("coclass " + type.FullName + " {" + Clsid(type).ToString().ToUpperInvariant() + "} " + ProgId(type));
                File.WriteAllText(tlb, listing.ToString());
                Console.WriteLine("Assembly exported to '" + tlb + "', and the type library was registered successfully");
            }
            return 0;
        }

        static readonly string[] Options = { "tlb", "unregister", "u", "codebase", "silent", "s", "nologo", "verbose", "registered", "regfile", "asmpath", "help", "?" };

        // An option is /name or /name:value with one of regasm's names: an absolute path here starts with / too.
        static bool IsOption(string arg)
        {
            if (!arg.StartsWith("/") && !arg.StartsWith("-")) return false;
            string name = arg.Substring(1).Split(':')[0];
            return Options.Contains(name, StringComparer.OrdinalIgnoreCase);
        }

        static int Error(string message)
        {
            Console.WriteLine("RegAsm : error RA0000 : " + message);
            return 100;
        }

        // Registered as regasm does: public non-abstract non-generic classes with a public default
        // constructor, not imported from COM, visible to COM (the class's ComVisible, else the assembly's).
        static bool IsRegistered(Type type)
        {
            if (!type.IsClass || type.IsAbstract || type.IsGenericTypeDefinition || type.IsImport || type.GetConstructor(Type.EmptyTypes) == null)
                return false;
            var visible = (ComVisibleAttribute)Attribute.GetCustomAttribute(type, typeof(ComVisibleAttribute), false)
                       ?? (ComVisibleAttribute)Attribute.GetCustomAttribute(type.Assembly, typeof(ComVisibleAttribute));
            return visible == null || visible.Value;
        }

        static string ProgId(Type type)
        {
            var attr = (ProgIdAttribute)Attribute.GetCustomAttribute(type, typeof(ProgIdAttribute));
            return attr != null ? attr.Value : type.FullName;
        }

        static Guid Clsid(Type type)
        {
            var attr = (GuidAttribute)Attribute.GetCustomAttribute(type, typeof(GuidAttribute));
            if (attr != null) return new Guid(attr.Value);
            using (MD5 md5 = MD5.Create())
            {
                byte[] hash = md5.ComputeHash(Encoding.UTF8.GetBytes(type.Assembly.GetName().Name + "/" + type.FullName));
                hash[6] = (byte)((hash[6] & 0x0F) | 0x30);
                hash[8] = (byte)((hash[8] & 0x3F) | 0x80);
                return new Guid(hash);
            }
        }
    }
}
