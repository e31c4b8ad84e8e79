using System;
using System.Diagnostics;
using System.IO;
using DiskRestoreStorage;

namespace Tests.Shared
{
    // The backup server stand-in (stubs/RBSServer) serving a storage folder to the example's account (WebAccount) on a
    // free port: as the README starts it, where the account is not authorized to run a restore, or with the account
    // authorized by the test's own call.
    public sealed class RBSServer : IDisposable
    {
        private readonly Process process;
        public readonly int Port;

        public RBSServer(string work, string root, bool authorized)
        {
            string settings = Path.Combine(Directory.CreateDirectory(work).FullName, "rbs_server.ini");
            File.WriteAllText(settings, WebAccount.Settings(0, root));
            string script = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/RBSServer/rbs_server.py"));
            string start = authorized ? "-c \"import rbs_server; rbs_server.AUTHORIZED.add('" + WebAccount.User + "'); rbs_server.main()\"" : "\"" + script + "\"";
            var info = new ProcessStartInfo("/usr/bin/python3", start + " --config \"" + settings + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
            info.EnvironmentVariables["PYTHONPATH"] = Path.GetDirectoryName(script);
            process = Process.Start(info);
            string listening = process.StandardOutput.ReadLine();
            Port = int.Parse(listening.Substring(listening.LastIndexOf(':') + 1));
        }

        public void Dispose()
        {
            if (!process.HasExited)
                process.Kill();
            process.WaitForExit();
            process.Dispose();
        }
    }
}
