using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace Tests.Shared
{
    // Runs a program of this build (copied beside the tests) under mono, as its own process, with the
    // test process's environment (its own MONO_REGISTRY_PATH), MONO_IOMAP=all and the given variables.
    static class BuiltProgram
    {
        public static int Run(string exe, string arguments, string variable = null, string value = null)
        {
            string output;
            return Run(exe, arguments, Timeout.Infinite, out output, variable, value).Value;
        }

        // The same within a time (milliseconds), with what it printed; one still running then is ended: null.
        public static int? Run(string exe, string arguments, int timeout, out string output, string variable = null, string value = null)
        {
            var info = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) + "\" " + arguments);
            info.UseShellExecute = false;
            info.RedirectStandardOutput = true;
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            if (variable != null) info.EnvironmentVariables[variable] = value;
            using (Process process = Process.Start(info))
            {
                Task<string> printed = process.StandardOutput.ReadToEndAsync();
                bool ended = process.WaitForExit(timeout);
                if (!ended)
                    process.Kill();
                output = printed.Result;
                return ended ? process.ExitCode : (int?)null;
            }
        }
    }
}
