// Example host of dalriRo's BMRAction: starts a full-image backup of a volume (a folder here), polls
// BMRStatus/BMRExitCode/BMRExitMsg, then restores the image to another folder and polls BMRStatusR/...R.
//   dalriRoExample <volume> <image file> <restore to> [backup type] [tool exe]
// The tool defaults to the full-image tool stand-in built beside this example.
using System;
using System.IO;
using System.Threading;
using Microsoft.Win32;
using dalriRo;

static class Program
{
    const string Settings = @"Software\FennoVik, Inc.\Remote Backup\Settings";

    static int Main(string[] args)
    {
        if (args.Length < 3)
        {
            Console.WriteLine("usage: dalriRoExample <volume> <image file> <restore to> [backup type] [tool exe]");
            return 2;
        }
        string tool = args.Length > 4 ? args[4] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FullImageTool.exe");
        // The client's settings, as its installer leaves them: the log goes beside the image.
        using (RegistryKey key = Registry.LocalMachine.CreateSubKey(Settings))
            if (key.GetValue("LogFolder") == null) key.SetValue("LogFolder", Path.GetDirectoryName(Path.GetFullPath(args[1])));

        var bmr = new BMRAction();
        bmr.BackupProcess(tool, args[0], args[1], args.Length > 3 ? args[3] : "Full", "Partition", "Consist");
        if (Poll("BMRStatus", "BMRExitCode", "BMRExitMsg") != "Ready") return 1;

        bmr.RestoreProcess(tool, args[2], args[1]);
        return Poll("BMRStatusR", "BMRExitCodeR", "BMRExitMsgR") == "Ready" ? 0 : 1;
    }

    static string Poll(string status, string code, string message)
    {
        string value = null, last = null;
        for (int i = 0; i < 1200 && value != "Ready" && value != "Error"; i++)
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(Settings)) value = (string)key.GetValue(status);
            if (value != last) Console.WriteLine(status + " = " + value);
            last = value;
            Thread.Sleep(100);
        }
        using (RegistryKey key = Registry.LocalMachine.OpenSubKey(Settings))
            Console.WriteLine(code + " = " + key.GetValue(code) + ", " + message + " = " + key.GetValue(message));
        return value;
    }
}
