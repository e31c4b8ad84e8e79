using System;
using System.Diagnostics;
using System.IO;

namespace Tests.Shared
{
    // Runs a program of this build (copied beside the tests) under mono, as its own process, with the
    // test process's environment (its own MONO_REGISTRY_PATH), MONO_IOMAP=all and the given variables.
    static class BuiltProgram
    {
        public static int Run(string exe, string arguments, string variable = null, string value = null)
        {
            var info = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) + "\" " + arguments);
            info.UseShellExecute = false;
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            if (variable != null) info.EnvironmentVariables[variable] = value;
            using (Process process = Process.Start(info))
            {
                process.WaitForExit();
                return process.ExitCode;
            }
        }
    }
}
