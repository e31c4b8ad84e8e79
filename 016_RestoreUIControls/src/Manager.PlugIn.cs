using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Microsoft.Win32;

namespace Restore.UIControls
{
    /// <summary>
    /// The restore engine's plug-in side: ProcessRestore hands each unpacked plug-in item here, by its PlugIn (and,
    /// for VMware and Hyper-V files, the PatchName the host gives them). Exchange items are put under
    /// RefPath\Exchange Server, where the control's Exchange restore (2010/2013 through 005's session, 2007 through
    /// 007's ExchangeClient and the agent, 2000/2003 through 013's Session, or PST copies) takes them once every file
    /// is extracted; the other plug-ins are restored here. Plug-in items always go back to their original place.
    /// </summary>
    public partial class Manager
    {
        private const string ExchangeServer = "Exchange Server";

        partial void RestorePlugIn(cRestore cRest, string sFile, ref bool bHandled, ref string sError)
        {
            string sPlugIn = cRest.PlugIn ?? "";
            if (cRest.PatchName == "VMBackup" || cRest.PatchName == "Hyperv")
                sError = RestoreVMFile(cRest, sFile);
            else if (sPlugIn == ExchangeServer || (sPlugIn.Length > 15 && sPlugIn.Substring(1, 15) == ExchangeServer))
                sError = QueueExchangeItem(cRest, sFile);
            else if (sPlugIn == "SQL Server")
                sError = RestoreSQLDatabase(cRest, sFile);
            else if (sPlugIn == "System State")
            {
                if (RestoreUIControl.Restore(sFile))
                    bSysStateRestoreCompleted = true;
                else
                    sError = "System State Restore Failed";
            }
            else if (sPlugIn == "Active Directory")
            {
                if (!RestoreUIControl.ADRestore(Environment.MachineName, sFile))
                    sError = "Active Directory Restore Failed";
            }
            else if (sPlugIn == "SharePoint")
                sError = RestoreSharePoint(cRest, sFile);
            else if (sPlugIn.ToUpper() == "FULL IMAGE BACKUP")
                sError = RestoreFullImage(cRest, sFile);
            else
                return;
            bHandled = true;
        }

        /// <summary>Puts an Exchange backup file in the item's folder, Path.Combine(RefPath\Exchange Server, item), as
        /// the Exchange restore reads it; the item is the Exchange node the file belongs to (the catalog's File,
        /// "Exchange Server\MailBoxes\John Smith").</summary>
        private string QueueExchangeItem(cRestore cRest, string sFile)
        {
            string sItem = string.IsNullOrEmpty(cRest.File) ? UnAppendBS(FilePath(cRest.FileName)) : cRest.File;
            string sFolder = Path.Combine(AppendBS(RefPath) + ExchangeServer, sItem);
            Directory.CreateDirectory(SystemPath(sFolder));
            File.Copy(sFile, SystemPath(AppendBS(sFolder) + FileNameOnly(cRest.FileName)), true);
            cRest.ExchangeItem = sItem;
            cRestoreList.AddExchangeItem(sItem);
            return null;
        }

        /// <summary>Restores the database the backup file is named after into the backup set's SQL Server instance.</summary>
        private string RestoreSQLDatabase(cRestore cRest, string sFile)
        {
            string sDatabase = OnlyFileName(FileNameOnly(cRest.FileName));
            if (RestoreDatabase(sFile, "", cRest.SQLInstance, sDatabase, cRest.SQLUser, cRest.SQLPass, ""))
                return null;
            return "SQL Server Restore Failed. Database: " + sDatabase;
        }

        /// <summary>VMware and Hyper-V files go to the redirect folder, where the host moves them to their folders.</summary>
        private string RestoreVMFile(cRestore cRest, string sFile)
        {
            if (string.IsNullOrEmpty(strVMBackupPath))
                strVMBackupPath = DestPath;
            if (string.IsNullOrEmpty(strVMBackupPath))
                return "Virtual machine files are restored to a redirected location only";
            Directory.CreateDirectory(SystemPath(strVMBackupPath));
            File.Copy(sFile, SystemPath(AppendBS(strVMBackupPath) + FileNameOnly(cRest.FileName)), true);
            return null;
        }

        /// <summary>A site collection backup (in a "Site Collections" folder, named after its site) is restored over its
        /// site; any other SharePoint backup file goes back to its folder, which is restored as a farm backup, over the
        /// farm or, when the user chose a new server, as a new one.</summary>
        private string RestoreSharePoint(cRestore cRest, string sFile)
        {
            if (string.IsNullOrEmpty(StsAdmTool))
                return "SharePoint's StsAdm tool was not found";
            string sFolder = FilePath(cRest.FileName);
            if (GetUpOneFolderLevel(sFolder) == "Site Collections")
            {
                string sSite = ConvertSPWebsite(OnlyFileName(FileNameOnly(cRest.FileName)), true);
                return RunTool(StsAdmTool, "-o restore -url \"" + sSite + "\" -filename \"" + sFile + "\" -overwrite");
            }
            Directory.CreateDirectory(SystemPath(sFolder));
            File.Copy(sFile, SystemPath(cRest.FileName), true);
            return RunTool(StsAdmTool, "-o restore -directory \"" + SystemPath(UnAppendBS(sFolder)) + "\" -restoremethod " + (SPNewRestore ? "new" : "overwrite"));
        }

        /// <summary>A full image is written as a VHD file to BmrRestoreLocation, or written back to a volume (the one the
        /// user chose, else its own) by the full-image tool through 014's BMRAction.</summary>
        private string RestoreFullImage(cRestore cRest, string sFile)
        {
            if (IsVhdRestore)
            {
                Directory.CreateDirectory(SystemPath(BmrRestoreLocation));
                File.Copy(sFile, SystemPath(AppendBS(BmrRestoreLocation) + FileNameOnly(cRest.FileName)), true);
                return null;
            }
            string sVolume = string.IsNullOrEmpty(BmrRestoreLocation) ? cRest.File : BmrRestoreLocation;
            string sTool = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FullImageTool.exe");
            new dalriRo.BMRAction().RestoreProcess(sTool, SystemPath(sVolume), sFile);
            string sStatus = null;
            while (sStatus != "Ready" && sStatus != "Error")
            {
                Thread.Sleep(500);
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\FennoVik, Inc.\Remote Backup\Settings")
                    ?? Registry.LocalMachine.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings"))
                {
                    sStatus = Convert.ToString(key.GetValue("BMRStatusR", ""));
                    if (sStatus == "Error")
                        return Convert.ToString(key.GetValue("BMRExitMsgR", "Full Image Restore Failed"));
                }
            }
            return null;
        }

        /// <summary>Runs a plug-in's tool; null when it ends with 0, else what it said.</summary>
        private static string RunTool(string sTool, string sArguments)
        {
            ProcessStartInfo start = new ProcessStartInfo(SystemPath(sTool), sArguments);
            start.UseShellExecute = false;
            start.CreateNoWindow = true;
            start.RedirectStandardOutput = true;
            start.RedirectStandardError = true;
            using (Process tool = Process.Start(start))
            {
                System.Threading.Tasks.Task<string> error = tool.StandardError.ReadToEndAsync();
                string sOutput = tool.StandardOutput.ReadToEnd();
                string sError = error.Result;
                tool.WaitForExit();
                WriteLog(FileNameOnly(sTool) + " " + sArguments + ": " + sOutput + sError, (int)Log_Level.Log_Detailed);
                return tool.ExitCode == 0 ? null : (sError + sOutput).Trim();
            }
        }
    }
}
