/*
 * Drives an external command-line tool that backs up a volume to a file or restores one from it,
 * and reports each run's progress through values under the client settings registry key.
 * BackupProcess and RestoreProcess read the OverridePCheck setting, build the tool's argument
 * string, mark the run Started and hand off to ExecuteBackupCommand or ExecuteRestoreCommand on a
 * new thread, then return 0 at once. Those workers start the tool, wait for it, map its exit code
 * to a status text, and write the code, the text and a final Ready or Error state, so a caller
 * learns the outcome only by reading the registry. The constructor loads the IsDevLog flag that
 * gates the verbose log lines, and CreateLogFile appends each step to a daily log file.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Threading;
using Microsoft.Win32;

namespace dalriRo
{
    public class BMRAction
    {
        /// <summary>
        /// Settings key path under HKEY_LOCAL_MACHINE. Every value this class reads (IsDevLog,
        /// OverridePCheck, IsVista, LogFolder) and writes (the status, exit code and exit message
        /// values) lives under this key or under the Wow6432Node one below it.
        /// </summary>
        private const string REG_CLIENT_SETTINGS = @"Software\FennoVik, Inc.\Remote Backup\Settings";
        private const string REG_CLIENT_SETTINGS_64 = @"Software\Wow6432Node\FennoVik, Inc.\Remote Backup\Settings";

        // The settings key the rest of the class uses: the Wow6432Node one where it is there (a 32-bit
        // process on 64-bit Windows lands there anyway), else the plain one; the bitness of this process
        // alone picks a key that does not exist where the registry is not redirected.
        private static bool Uses64BitKey
        {
            get { using (RegistryKey key = Registry.LocalMachine.OpenSubKey(REG_CLIENT_SETTINGS_64)) return key != null; }
        }

        // A POSIX exit status keeps only the low byte of the tool's code: its negative codes come back as 251..255.
        private static int ToolExitCode(Process tool)
        {
            // Worked numbers: on Unix, an exit status of 255 becomes (sbyte)255 = -1 and 251
            // becomes -5, so the status mapping below still matches; on Windows, the full 32-bit
            // code passes through unchanged.
            return Environment.OSVersion.Platform == PlatformID.Unix ? (sbyte)tool.ExitCode : tool.ExitCode;
        }

        /// <summary>
        /// Full path of the daily log file that WriteLog used last; WriteLog recomputes it on every
        /// call.
        /// </summary>
        string strSessionLog = string.Empty;
        /// <summary>
        /// LogFolder value that WriteLog read last; an empty value sends WriteLog's output to its
        /// fixed fallback folder.
        /// </summary>
        string strLogPath = string.Empty;
        /// <summary>
        /// IsDevLog registry value as text, read once in the constructor; only the exact string
        /// "True" turns on the extra parameter and exit-code log lines.
        /// </summary>
        string gDevLog = string.Empty;
        /// <summary>
        /// "True" when the Wow6432Node settings key opened at construction or at the start of the
        /// last backup run. ExecuteBackupCommand uses it to pick the key for its exit code and
        /// final status, while the restore path asks Uses64BitKey on every write.
        /// </summary>
        string gIs64 = string.Empty;

        /// <summary>
        /// Class C'tor
        /// </summary>
        public BMRAction()
        {
            // Tries the Wow6432Node key first and opens the plain key only when that one is
            // absent; IsDevLog reads as "False" when the value does not exist.
            RegistryKey clientRegistryMachine = Registry.LocalMachine;
            RegistryKey clientRegistryKey64 = clientRegistryMachine.OpenSubKey(BMRAction.REG_CLIENT_SETTINGS_64, true);
            if (clientRegistryKey64 != null)
            {
                gDevLog = clientRegistryKey64.GetValue("IsDevLog", "False").ToString();
                gIs64 = "True";
            }
            else
            {
                RegistryKey clientRegistryKeys = clientRegistryMachine.OpenSubKey(BMRAction.REG_CLIENT_SETTINGS, true);
                gDevLog = clientRegistryKeys.GetValue("IsDevLog", "False").ToString();
                gIs64 = "False";
            }

            // CreateLogFile catches its own errors, so a failed log write never stops
            // construction.
            if (BMRAction.CreateLogFile("BMR Action - Started") == true) { }
        }

        /// <summary>
        /// Stats the BMR Process
        /// </summary>
        /// <param name="bmrExePath"></param>Full Path - Exe Path
        /// <param name="bmrVolume"></param> Full Path - C:/D/L etc..
        /// <param name="bmrBackupFilePath"></param> Full Path - NetworkPath/Local Drive Path
        /// <param name="bmrBackupType"></param> Backup Type - Backup Full/Differential/Incremental
        /// <param name="bmrPartitioning"></param> File/Partition - File/Partition
        /// <param name="bmrBackupMode"></param> Crash Consistent(Consist)/Application Consistent(AppConsist)
        /// <returns></returns>
        public int BackupProcess(
            string bmrExePath, string bmrVolume, string bmrBackupFilePath,
            string bmrBackupType, string bmrPartitioning, string bmrBackupMode)
        {
            if (BMRAction.CreateLogFile("BMR Backup Action - Backup Process") == true) { }
            string fileName = string.Empty;
            string cParams = string.Empty;
            string overridePCheck = string.Empty;
            // OverridePCheck is read fresh on each call, so a registry change applies to the next
            // backup without a new instance; an absent value reads as an empty string.
            RegistryKey clientRegistryMachine = Registry.LocalMachine;
            RegistryKey clientRegistryKey64 = clientRegistryMachine.OpenSubKey(BMRAction.REG_CLIENT_SETTINGS_64, true);
            if (clientRegistryKey64 != null)
            {
                overridePCheck = clientRegistryKey64.GetValue("OverridePCheck", "").ToString();
            }
            else
            {
                RegistryKey clientRegistryKeys = clientRegistryMachine.OpenSubKey(BMRAction.REG_CLIENT_SETTINGS, true);
                overridePCheck = clientRegistryKeys.GetValue("OverridePCheck", "").ToString();
            }

            // The verbose lines depend on gDevLog, which only the constructor sets, so a change to
            // IsDevLog takes effect only for a new instance.
            if (gDevLog == "True")
            {
                if (BMRAction.CreateLogFile("BMR Backup Action - OverridePCheck Value : " + overridePCheck.ToString()) == true)
                { }
            }
            // An empty OverridePCheck gives the default pCheck=90, "0" drops the pCheck argument,
            // and any other text is passed through as is. Example: volume C:, path D:\Backups\img,
            // type Full, mode Consist and no override give ' operation=backup source=C:
            // destination="D:\Backups\img" type=Full mode=Consist pCheck=90'.
            if (string.IsNullOrEmpty(overridePCheck))
            {
                // Only the destination is quoted, so a backup path with spaces stays one argument,
                // while a volume string with spaces would split into several.
                cParams = " operation=backup source=" + bmrVolume + " destination=\"" + bmrBackupFilePath + "\"";
                // An empty type or mode is left off the command line entirely rather than passed
                // as an empty value.
                if (!string.IsNullOrEmpty(bmrBackupType))
                {
                    cParams = cParams + " type=" + bmrBackupType.ToString();
                }
                if (!string.IsNullOrEmpty(bmrBackupMode))
                {
                    cParams = cParams + " mode=" + bmrBackupMode.ToString();
                }
                cParams = cParams + " pCheck=90";
            }
            else
            {
                cParams = " operation=backup source=" + bmrVolume + " destination=\"" + bmrBackupFilePath + "\"";
                if (!string.IsNullOrEmpty(bmrBackupType))
                {
                    cParams = cParams + " type=" + bmrBackupType.ToString();
                }
                if (!string.IsNullOrEmpty(bmrBackupMode))
                {
                    cParams = cParams + " mode=" + bmrBackupMode.ToString();
                }
                if (overridePCheck == "0")
                { }
                else
                {
                    cParams = cParams + " pCheck=" + overridePCheck.ToString();
                }
            }
            fileName = bmrExePath;
            // The executable path is logged on every run; the full parameter string only in dev
            // mode.
            if (BMRAction.CreateLogFile("BMR Backup Action - Exe Path : " + fileName.ToString()) == true) { }
            if (gDevLog == "True")
            {
                if (BMRAction.CreateLogFile("BMR Backup Action - Exe Parameters : " + cParams.ToString()) == true) { }
            }

            // BMRStatus is set to Started here, before the worker thread exists, so a reader sees
            // the run at once; ExecuteBackupCommand later moves it to Running and then to Ready or
            // Error.
            RegistryKey clientRegistry = Registry.LocalMachine;
            RegistryKey clientRegistryBMR = clientRegistryMachine.OpenSubKey(BMRAction.REG_CLIENT_SETTINGS_64, true);
            if (clientRegistryBMR != null)
            {
                if (BMRAction.CreateLogFile("BMR Backup Action - BMRStatus Changed to Started for 64bit ") == true) { }
                clientRegistryBMR.SetValue("BMRStatus", "Started");
            }
            else
            {
                if (BMRAction.CreateLogFile("BMR Backup Action - BMRStatus Changed to Started for 32bit ") == true) { }
                RegistryKey clientRegistrys = clientRegistryMachine.OpenSubKey(BMRAction.REG_CLIENT_SETTINGS, true);
                clientRegistrys.SetValue("BMRStatus", "Started");
            }

            // The lambda captures fileName and cParams, which do not change after this point. A
            // new Thread is a foreground thread by default, so the host process stays alive until
            // the tool exits, and the method returns 0 whatever the tool's outcome.
            Thread backupThread = new Thread(() => ExecuteBackupCommand(fileName, cParams));
            backupThread.Start();
            return 0;
        }

        /// <summary>
        /// BMR Action Started
        /// </summary>
        /// <param name="bmrExePath"></param> Full Path - exe path
        /// <param name="bmrVolume"></param> Full Path - Volume Destination
        /// <param name="bmrBackupFilePath"></param> Full Path - Backup Path
        /// <returns></returns>
        public int RestoreProcess(string bmrExePath, string bmrVolume, string bmrBackupFilePath)
        {
            string fileName = string.Empty;
            string cParams = string.Empty;
            string overridePCheck = string.Empty;
            if (BMRAction.CreateLogFile("BMR Restore Action - Restore Process") == true) { }
            cParams = string.Empty;
            // Read the Registry for PCheck Value
            RegistryKey clientRegistryMachine = Registry.LocalMachine;
            RegistryKey clientRegistryKey64 = clientRegistryMachine.OpenSubKey(BMRAction.REG_CLIENT_SETTINGS_64, true);
            if (clientRegistryKey64 != null)
            {
                overridePCheck = clientRegistryKey64.GetValue("OverridePCheck", "").ToString();
            }
            else
            {
                RegistryKey clientRegistryKeys = clientRegistryMachine.OpenSubKey(BMRAction.REG_CLIENT_SETTINGS, true);
                overridePCheck = clientRegistryKeys.GetValue("OverridePCheck", "").ToString();
            }
            // Unlike the backup path, the override value is logged whether or not dev logging is
            // on.
            if (BMRAction.CreateLogFile("BMR Restore Action - OverridePCheck Value : " + overridePCheck.ToString()) == true) { }

            // Same pCheck rule as BackupProcess, with the roles swapped: the quoted backup file is
            // the source and the volume the destination, e.g. ' operation=restore
            // source="D:\Backups\img" destination=C: pCheck=90'. A restore never passes a type or
            // a mode.
            if (string.IsNullOrEmpty(overridePCheck))
            {
                cParams = " operation=restore source=\"" + bmrBackupFilePath + "\" destination=" + bmrVolume + " pCheck=90";
            }
            else
            {
                if (overridePCheck == "0")
                {
                    cParams = " operation=restore source=\"" + bmrBackupFilePath + "\" destination=" + bmrVolume;
                }
                else
                {
                    cParams = " operation=restore source=\"" + bmrBackupFilePath + "\" destination=" + bmrVolume + " pCheck=" + overridePCheck.ToString();
                }
            }
            
            if (BMRAction.CreateLogFile("BMR Restore Action - Exe Path : " + bmrExePath.ToString()) == true) { }
            if (gDevLog == "True")
            {
                if (BMRAction.CreateLogFile("BMR Restore Action - Exe Parameters : " + cParams.ToString()) == true) { }
                // When LogFolder is set, WriteLog uses the same daily file name as CreateLogFile,
                // so in dev mode the parameter line appears there twice.
                WriteLog("BMR Restore Action - Exe Parameters : " + cParams.ToString());
            }

            // Restores use their own value, BMRStatusR, so a restore and a backup are tracked
            // separately. CreateSubKey opens the key with write access and creates it if it is
            // missing.
            if (Uses64BitKey)
            {
                RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS_64);
                clientRegistry.SetValue("BMRStatusR", "Started");
                clientRegistry.Close();
            }
            else
            {
                RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS);
                clientRegistry.SetValue("BMRStatusR", "Started");
                clientRegistry.Close();
            }

            // Same hand-off as BackupProcess: the method returns 0 at once, and the result arrives
            // through BMRStatusR, BMRExitCodeR and BMRExitMsgR.
            Thread RestoreThread = new Thread(() => ExecuteRestoreCommand(bmrExePath, cParams));
            RestoreThread.Start();
            return 0;
        }

        /// <summary>
        /// Write the Message in log file
        /// </summary>
        /// <param name="strMessage"></param>
        public void WriteLog(string strMessage)
        {
            // Instance logger, called here only from the restore dev-log path. It picks the key
            // through Uses64BitKey and opens it read-only, whereas CreateLogFile opens it for
            // writing.
            RegistryKey registryReadKey;
            if (Uses64BitKey)
            {
                registryReadKey = Registry.LocalMachine.OpenSubKey(REG_CLIENT_SETTINGS_64, false);
                strLogPath = registryReadKey.GetValue("LogFolder", "").ToString();
            }
            else
            {
                registryReadKey = Registry.LocalMachine.OpenSubKey(REG_CLIENT_SETTINGS, false);
                strLogPath = registryReadKey.GetValue("LogFolder", "").ToString();
            }

            // Any exception in the file work is swallowed, so a logging failure never reaches the
            // restore code.
            try
            {

                // A set LogFolder gives <LogFolder>\BMR_MM-dd-yyyy.log, and an empty one falls
                // back to C:\BMR with the same file name. The folder itself is never created, so a
                // missing folder makes File.Create throw into the catch.
                if (!string.IsNullOrEmpty(strLogPath))
                {
                    strSessionLog = strLogPath + "\\BMR_" + DateTime.Now.Date.ToString("MM-dd-yyyy") + ".log";
                    if (File.Exists(strSessionLog))
                    {
                    }
                    else
                    {
                        // Creating and closing the file first leaves an empty file for the append
                        // below to write into.
                        File.Create(strSessionLog).Close();
                    }
                }
                else
                {
                    strSessionLog = "C:\\BMR\\BMR_" + DateTime.Now.Date.ToString("MM-dd-yyyy") + ".log";
                    if (File.Exists(strSessionLog))
                    {
                    }
                    else
                    {
                        File.Create(strSessionLog).Close();
                    }
                }

                // Append mode keeps the day's earlier entries; each line is the short date, the
                // long time and the message.
                StreamWriter sw = new StreamWriter(strSessionLog, true);
                DateTime dt = DateTime.Now;
                // Write message with TimeStamp
                sw.WriteLine(dt.ToShortDateString() + " " + dt.ToLongTimeString() + " " + strMessage);
                sw.Close();
                sw = null;
                sw.Dispose();
            }
            catch (Exception e)
            {
            }
        }

        /// <summary>
        /// Create Logfile
        /// </summary>
        /// <param name="strMessage"></param>
        /// <returns></returns>
        public static bool CreateLogFile(string strMessage)
        {
            // Static, so it needs no instance; it builds its own local path and leaves the
            // strLogPath field untouched.
            string strLogPath = string.Empty;
            try
            {
                // The key read sits inside the try, so a missing settings key also ends in the
                // event-log branch and returns false.
                RegistryKey clientRegistryMachine = Registry.LocalMachine;
                RegistryKey clientRegistryKey64 = clientRegistryMachine.OpenSubKey(REG_CLIENT_SETTINGS_64, true);
                if (clientRegistryKey64 != null)
                {
                    strLogPath = clientRegistryKey64.GetValue("LogFolder", "").ToString();
                }
                else
                {
                    RegistryKey clientRegistryKeys = clientRegistryMachine.OpenSubKey(REG_CLIENT_SETTINGS, true);
                    strLogPath = clientRegistryKeys.GetValue("LogFolder", "").ToString();
                }

                // One file per day, named BMR_ plus month-day-year. With an empty LogFolder the
                // path begins with a backslash and resolves against the root of the current drive,
                // unlike WriteLog's C:\BMR fallback.
                strLogPath = strLogPath + "\\BMR_" + DateTime.Now.Date.ToString("MM-dd-yyyy") + ".log";

                // FileMode.Append creates the missing file, and FileShare.ReadWrite lets other
                // handles keep it open meanwhile.
                if (!File.Exists(strLogPath))
                {
                    FileStream fs;
                    using (fs = new FileStream(strLogPath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)) { }
                    fs.Close();
                }

                DateTime dt = DateTime.Now;
                // Each message goes to the console as well as to the file, with the same timestamp
                // prefix.
                Console.WriteLine(dt.ToShortDateString() + " " + dt.ToLongTimeString() + " " + strMessage);
                StreamWriter sw = new StreamWriter(strLogPath, true);
                sw.Write(dt.ToShortDateString() + " " + dt.ToLongTimeString() + " " + strMessage + Environment.NewLine);
                sw.Close();
                sw = null;
                return true;
            }
            catch (Exception e)
            {
                // Failures go to the Windows event log as an error entry with event ID 6000, and
                // the method returns false instead of throwing.
                EventLog.WriteEntry("MIDocShare", "Error in CreateLogFile" + e.Message.ToString(), EventLogEntryType.Error, 6000);
                return false;
            }
        }

        /// <summary>
        /// Execute Backup Command
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="cParams"></param>
        public void ExecuteBackupCommand(string fileName, string cParams)
        {
            string bmrStatus = string.Empty;
            string strBMRExitMsg = string.Empty;
            // Runs on the thread that BackupProcess starts. The window settings apply to every
            // run; the IsVista check below may add a verb.
            Process backup = new Process();
            backup.StartInfo.FileName = fileName;
            backup.StartInfo.Arguments = cParams;
            backup.StartInfo.CreateNoWindow = true;
            backup.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
            if (BMRAction.CreateLogFile("BMR Action - fileName = " + fileName.ToString()) == true) { }
            if (BMRAction.CreateLogFile("BMR Action - cParams = " + cParams.ToString()) == true) { }

            string strIsVista = string.Empty;
            RegistryKey clientRegistryMachine = Registry.LocalMachine;
            // Re-reads which key exists and refreshes gIs64, so the exit code and final status go
            // to the key that was present when this run began.
            RegistryKey clientRegistryKey64 = clientRegistryMachine.OpenSubKey(REG_CLIENT_SETTINGS_64, true);
            if (clientRegistryKey64 != null)
            {
                gIs64 = "True";
                strIsVista = clientRegistryKey64.GetValue("IsVista", "False").ToString();
            }
            else
            {
                gIs64 = "False";
                RegistryKey clientRegistryKeys = clientRegistryMachine.OpenSubKey(REG_CLIENT_SETTINGS, true);
                strIsVista = clientRegistryKeys.GetValue("IsVista", "False").ToString();
            }
            if (BMRAction.CreateLogFile("BMR Action - IsVista = " + strIsVista.ToString()) == true) { }

            // Only the exact text "True" sets the runas verb, which asks for an elevated start
            // when the process is launched through the shell.
            if (strIsVista == "True")
            {
                backup.StartInfo.Verb = "runas";
            }

            if (BMRAction.CreateLogFile("BMR Backup Action - Backup Started") == true) { }

            // BMRStatus moves from Started to Running before the tool starts, so Running alone
            // does not prove the tool launched; a start failure is caught below and turns it into
            // Error.
            RegistryKey clientRegistryBMR = clientRegistryMachine.OpenSubKey(BMRAction.REG_CLIENT_SETTINGS_64, true);
            if (clientRegistryBMR != null)
            {
                if (BMRAction.CreateLogFile("BMR Backup Action - BMRStatus Changed to Running for 64bit ") == true) { }
                clientRegistryBMR.SetValue("BMRStatus", "Running");
            }
            else
            {
                if (BMRAction.CreateLogFile("BMR Backup Action - BMRStatus Changed to Running for 32bit ") == true) { }
                RegistryKey clientRegistrys = clientRegistryMachine.OpenSubKey(BMRAction.REG_CLIENT_SETTINGS, true);
                clientRegistrys.SetValue("BMRStatus", "Running");
            }

            try
            {
                if (BMRAction.CreateLogFile("BMR Backup Action - Before process start...") == true) { }
                // WaitForExit blocks this worker thread, not the caller of BackupProcess, for as
                // long as the tool runs, with no timeout.
                backup.Start();
                if (BMRAction.CreateLogFile("BMR Backup Action - After process start...") == true) { }
                backup.WaitForExit();
                if (BMRAction.CreateLogFile("BMR Backup Action - After Wait for Exit...") == true) { }
                int ExitCode = ToolExitCode(backup);
                if (BMRAction.CreateLogFile("BMR Backup Action - Exit Code = " + ExitCode.ToString()) == true) { }
                // Codes 0 through -5 each map to a named status text; any other code, including a
                // positive one, gets "Unknown" and the raw code is logged. Example: an exit of -5
                // stores "-5" as BMRExitCode and the VHDB_WRONG_COMMAND_LINE text as BMRExitMsg.
                if (ExitCode == 0)
                {
                    bmrStatus = "BMR Action - Status : VHDB_RUN_OK";
                    if (BMRAction.CreateLogFile("BMR Backup Action - Status : VHDB_RUN_OK") == true) { }
                }
                else if (ExitCode == -1)
                {
                    bmrStatus = "BMR Action - Status : VHDB_NOT_ADMIN";
                    if (BMRAction.CreateLogFile("BMR Backup Action - Status : VHDB_NOT_ADMIN") == true) { }
                }
                else if (ExitCode == -2)
                {
                    bmrStatus = "BMR Action - Status : VHDB_WOW64";
                    if (BMRAction.CreateLogFile("BMR Backup Action - Status : VHDB_WOW64") == true) { }
                }
                else if (ExitCode == -3)
                {
                    bmrStatus = "BMR Action - Status : VHDB_COULDNT_CHECK_PARENT";
                    if (BMRAction.CreateLogFile("BMR Backup Action - Status : VHDB_COULDNT_CHECK_PARENT") == true) { }
                }
                else if (ExitCode == -4)
                {
                    bmrStatus = "BMR Action - Status : VHDB_WRONG_PARENT";
                    if (BMRAction.CreateLogFile("BMR Backup Action - Status : VHDB_WRONG_PARENT") == true) { }
                }
                else if (ExitCode == -5)
                {
                    bmrStatus = "BMR Action - Status : VHDB_WRONG_COMMAND_LINE";
                    if (BMRAction.CreateLogFile("BMR Backup Action - Status : VHDB_WRONG_COMMAND_LINE") == true) { }
                }
                else
                {
                    bmrStatus = "BMR Action - Status : Unknown";
                    if (BMRAction.CreateLogFile("BMR Backup Action - Status : Unknown") == true) { }
                    if (BMRAction.CreateLogFile("BMR Backup Action - Status Code : " + ExitCode.ToString()) == true) { }
                }
                // The exit code and message are written as strings before BMRStatus changes, so a
                // reader that sees Ready or Error can already find them.
                if (gIs64 == "True")
                {
                    RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS_64);
                    clientRegistry.SetValue("BMRExitCode", ExitCode.ToString());
                    clientRegistry.Close();

                    RegistryKey clientRegistry2 = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS_64);
                    clientRegistry2.SetValue("BMRExitMsg", bmrStatus.ToString());
                    clientRegistry2.Close();
                }
                else
                {
                    RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS);
                    clientRegistry.SetValue("BMRExitCode", ExitCode.ToString());
                    clientRegistry.Close();

                    RegistryKey clientRegistry2 = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS);
                    clientRegistry2.SetValue("BMRExitMsg", bmrStatus.ToString());
                    clientRegistry2.Close();
                }
                
                if (gDevLog == "True")
                {
                    if (BMRAction.CreateLogFile("BMR Backup Action - Exit Code : " + ExitCode.ToString()) == true) { }
                    if (BMRAction.CreateLogFile("BMR Backup Action - Exit Msg : " + bmrStatus.ToString()) == true) { }
                }
                if (BMRAction.CreateLogFile("BMR Backup Action - Process End..") == true) { }

                // Only exit code 0 yields Ready; every other code, named or not, yields Error.
                if (gIs64 == "True")
                {
                    if (ExitCode != 0)
                    {
                        RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS_64);
                        clientRegistry.SetValue("BMRStatus", "Error");
                        clientRegistry.Close();
                    }
                    else
                    {
                        RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS_64);
                        clientRegistry.SetValue("BMRStatus", "Ready");
                        clientRegistry.Close();
                    }
                }
                else
                {
                    if (ExitCode != 0)
                    {
                        RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS);
                        clientRegistry.SetValue("BMRStatus", "Error");
                        clientRegistry.Close();
                    }
                    else
                    {
                        RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS);
                        clientRegistry.SetValue("BMRStatus", "Ready");
                        clientRegistry.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                // Reached when Start, the wait or a registry write throws. If the exception comes
                // before the exit writes, BMRExitCode and BMRExitMsg keep their earlier values,
                // and only BMRStatus becomes Error.
                if (BMRAction.CreateLogFile("BMR Backup Action - Process Stopped due to some exception..") == true) { }
                if (BMRAction.CreateLogFile("BMR Backup Action - Process Error : " + ex.Message.ToString()) == true) { }
                if (gIs64 == "True")
                {
                    RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS_64);
                    clientRegistry.SetValue("BMRStatus", "Error");
                    clientRegistry.Close();
                }
                else
                {
                    RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS);
                    clientRegistry.SetValue("BMRStatus", "Error");
                    clientRegistry.Close();
                }
            }
        }

        /// <summary>
        /// Execute Restore Command
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="cParams"></param>
        public void ExecuteRestoreCommand(string fileName, string cParams)
        {
            string bmrStatus = string.Empty;
            // Runs on the thread that RestoreProcess starts and follows the backup worker's steps,
            // but it writes the R-suffixed values and picks the key through Uses64BitKey on each
            // write instead of gIs64.
            Process restore = new Process();
            restore.StartInfo.FileName = fileName;
            restore.StartInfo.Arguments = cParams;
            restore.StartInfo.CreateNoWindow = true;
            restore.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;

            string strIsVista = string.Empty;
            RegistryKey clientRegistryMachine = Registry.LocalMachine;
            RegistryKey clientRegistryKey64 = clientRegistryMachine.OpenSubKey(REG_CLIENT_SETTINGS_64, true);
            if (clientRegistryKey64 != null)
            {
                strIsVista = clientRegistryKey64.GetValue("IsVista", "False").ToString();
            }
            else
            {
                RegistryKey clientRegistryKeys = clientRegistryMachine.OpenSubKey(REG_CLIENT_SETTINGS, true);
                strIsVista = clientRegistryKeys.GetValue("IsVista", "False").ToString();
            }
            if (BMRAction.CreateLogFile("BMR Restore Action - IsVista = " + strIsVista.ToString()) == true) { }

            if (strIsVista == "True")
            {
                restore.StartInfo.Verb = "runas";
            }

            if (BMRAction.CreateLogFile("BMR Restore Action - Process Restore Started") == true) { }
            // Only Start is guarded here. A failure sets BMRStatusR to Error and returns without
            // touching BMRExitCodeR or BMRExitMsgR.
            try
            {
                restore.Start();
            }
            catch (Exception ex)
            {
                if (BMRAction.CreateLogFile("BMR Restore Action - Process Error : " + ex.Message.ToString()) == true) { }
                RegistryKey clientRegistryErr = Registry.LocalMachine.CreateSubKey(Uses64BitKey ? REG_CLIENT_SETTINGS_64 : REG_CLIENT_SETTINGS);
                clientRegistryErr.SetValue("BMRStatusR", "Error");
                clientRegistryErr.Close();
                return;
            }

            // Unlike the backup path, Running is set only after Start has succeeded.
            if (Uses64BitKey)
            {
                RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS_64);
                clientRegistry.SetValue("BMRStatusR", "Running");
                clientRegistry.Close();
            }
            else
            {
                RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS);
                clientRegistry.SetValue("BMRStatusR", "Running");
                clientRegistry.Close();
            }

            restore.WaitForExit();
            int ExitCode = ToolExitCode(restore);
            // Same mapping as the backup path for 0 through -5, but with no fallback branch: any
            // other code leaves bmrStatus empty, so BMRExitMsgR is written as an empty string
            // while BMRExitCodeR still holds the code.
            if (ExitCode == 0)
            {
                bmrStatus = "BMR Action - Status : VHDB_RUN_OK";
                if (BMRAction.CreateLogFile("BMR Restore Action - Status : VHDB_RUN_OK") == true) { }
            }
            else if (ExitCode == -1)
            {
                bmrStatus = "BMR Action - Status : VHDB_NOT_ADMIN";
                if (BMRAction.CreateLogFile("BMR Restore Action - Status : VHDB_NOT_ADMIN") == true) { }
            }
            else if (ExitCode == -2)
            {
                bmrStatus = "BMR Action - Status : VHDB_WOW64";
                if (BMRAction.CreateLogFile("BMR Restore Action - Status : VHDB_WOW64") == true) { }
            }
            else if (ExitCode == -3)
            {
                bmrStatus = "BMR Action - Status : VHDB_COULDNT_CHECK_PARENT";
                if (BMRAction.CreateLogFile("BMR Restore Action - Status : VHDB_COULDNT_CHECK_PARENT") == true) { }
            }
            else if (ExitCode == -4)
            {
                bmrStatus = "BMR Action - Status : VHDB_WRONG_PARENT";
                if (BMRAction.CreateLogFile("BMR Restore Action - Status : VHDB_WRONG_PARENT") == true) { }
            }
            else if (ExitCode == -5)
            {
                bmrStatus = "BMR Action - Status : VHDB_WRONG_COMMAND_LINE";
                if (BMRAction.CreateLogFile("BMR Restore Action - Status : VHDB_WRONG_COMMAND_LINE") == true) { }
            }

            // The code and message are stored before the final state, as in the backup path.
            if (Uses64BitKey)
            {
                RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS_64);
                clientRegistry.SetValue("BMRExitCodeR", ExitCode.ToString());
                clientRegistry.Close();

                RegistryKey clientRegistry2 = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS_64);
                clientRegistry2.SetValue("BMRExitMsgR", bmrStatus.ToString());
                clientRegistry2.Close();
            }
            else
            {
                RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS);
                clientRegistry.SetValue("BMRExitCodeR", ExitCode.ToString());
                clientRegistry.Close();

                RegistryKey clientRegistry2 = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS);
                clientRegistry2.SetValue("BMRExitMsgR", bmrStatus.ToString());
                clientRegistry2.Close();
            }

            if (gDevLog == "True")
            {
                if (BMRAction.CreateLogFile("BMR Restore Action - Exit Code : " + ExitCode.ToString()) == true) { }
                if (BMRAction.CreateLogFile("BMR Restore Action - Exit Msg : " + bmrStatus.ToString()) == true) { }
            }
            if (BMRAction.CreateLogFile("BMR Action - Process End..") == true) { }

            // Exit code 0 gives Ready and anything else gives Error, including codes that have no
            // named status.
            if (Uses64BitKey)
            {
                if (ExitCode != 0)
                {
                    RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS_64);
                    clientRegistry.SetValue("BMRStatusR", "Error");
                    clientRegistry.Close();
                }
                else
                {
                    RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS_64);
                    clientRegistry.SetValue("BMRStatusR", "Ready");
                    clientRegistry.Close();
                }
            }
            else
            {
                if (ExitCode != 0)
                {
                    RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS);
                    clientRegistry.SetValue("BMRStatusR", "Error");
                    clientRegistry.Close();
                }
                else
                {
                    RegistryKey clientRegistry = Registry.LocalMachine.CreateSubKey(REG_CLIENT_SETTINGS);
                    clientRegistry.SetValue("BMRStatusR", "Ready");
                    clientRegistry.Close();
                }
            }
        }
    }
}
