/*Program Flow*/

/*
 1. Start with Uninstall Parameter 
 2. Check whether Regasm.exe exists in Framework path.
    WINDIR %+ microsoft.net\Framework\v2.0.50727\regasm.exe  
    OR
    WINDIR %+ microsoft.net\Framework64\v2.0.50727\regasm.exe
 3. Run Regasm on 16 dlls to unregister them.
 4. End with unregisteration

*/

//The above process if applied on the install path which is the source path from registry.
//If instlaltion path is not found then the src path is the base directory of the application.

using System;
using System.Linq;
using System.IO;
using Microsoft.Win32;
using System.Runtime.InteropServices;


namespace rbregconsole
{
    /// <summary>
    /// Registers or unregisters a fixed set of COM assemblies by running regasm.exe on each one and
    /// logs every step to rbregconsole-output.txt in the base folder. Main finds regasm in three
    /// candidate locations and picks the base folder from a registry value or, failing that, the
    /// application folder. It then calls RunReg once per assembly. RunReg reads both static fields,
    /// so Main must set strFramework and sBasePath before the first call. Nothing runs unless at
    /// least one command-line argument is given.
    /// </summary>
    class Program
    {
        /// <summary>
        /// Folder holding the assemblies and the log file, always with a trailing backslash once
        /// set; RunReg prefixes every path it builds with it.
        /// </summary>
        static string sBasePath = null;

        /// <summary>
        /// Set by Main to the last candidate regasm path it checked, even when none of them exists.
        /// </summary>
        static string strFramework;
        // Full path of regasm.exe.

        static void Main(string[] args)
        {
            try
            {
                Boolean bUninstall = false;
                Boolean bExists = false;

                // With no arguments, Main returns at once and writes no log.
                if (args.Length > 0)
                {
                    // The match ignores case, so "Uninstall" also unregisters; any other first
                    // argument leads to registration.
                    if (args[0].ToLower() == "uninstall")
                    {
                        bUninstall = true;
                    }//Check for Arguments passed.

                    //Check for current path of Regasm in OS Path.

                    string sWinDir = System.Environment.GetEnvironmentVariable("windir");

                    strFramework = sWinDir + @"\microsoft.net\Framework\v2.0.50727\regasm.exe";

                    if (File.Exists(strFramework)) 
                    {
                        bExists = true;
                    }
                    else
                    {
                        strFramework = sWinDir + @"\microsoft.net\Framework64\v2.0.50727\regasm.exe";

                        if (File.Exists(strFramework))
                        {
                            bExists = true;
                        }
                        else
                        {
                            // The last fallback is the folder of the runtime this program runs on.
                            // AppendBS adds the backslash that may be missing before the file
                            // name.
                            string sf = RuntimeEnvironment.GetRuntimeDirectory();
                            strFramework = AppendBS(sf) + "regasm.exe";
                            if (File.Exists(strFramework))
                                bExists = true;
                        }
                    }


                    if(sBasePath == null)
                    {
                        // AppendBS turns a missing or empty registry value into null, so both
                        // cases fall through to the application folder below.
                        sBasePath =  AppendBS(getInstallPath());
                        //If SoftwareSourecePath found in Registry.                        
                        
                        if (sBasePath == null)
                        {
                            //if SoftwareSourcePath not found.
                            sBasePath = AppendBS(AppDomain.CurrentDomain.BaseDirectory);
                        }
                    }

                    // The base folder must be resolved before this line, because every log write
                    // builds its path from sBasePath.
                    File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n Start");
                    File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n Framework:" + strFramework);

                    //We found the regasm.exe path
                    if (bExists)
                    {
                        // The calls run one after another, and a failure in one is logged inside
                        // RunReg without stopping the rest.
                        RunReg("ScanLibrary.dll", "ScanLibrary.tlb",bUninstall);
                        RunReg("VssLibrary.dll", "VssLibrary.tlb", bUninstall);
                        RunReg("RemoteExchClient.dll","RemoteExchClient.tlb",bUninstall);                        
                        RunReg("rbstoken.dll", "rbstoken.tlb", bUninstall);                        
                        RunReg("RBS ExchangeBackup.dll", "RBS ExchangeBackup.tlb", bUninstall);
                        RunReg("RBRestoreControl.dll", "RBRestoreControl.tlb", bUninstall);
                        RunReg("RBExch2010.dll", "RBExch2010.tlb", bUninstall);
                        RunReg("rbEvents.dll", "rbEvents.tlb", bUninstall);
                        RunReg("JalriLin.dll", "JalriLin.tlb", bUninstall);
                        RunReg("VMBackup.dll", "VMBackup.tlb", bUninstall);
                        RunReg("dalriRo.dll", "dalriRo.tlb", bUninstall);
                        RunReg("getDiskPartition.dll", "getDiskPartition.tlb", bUninstall);
                        RunReg("RBSLongFileName.dll", "RBSLongFileName.tlb", bUninstall);
                        RunReg("RBHyperv.dll", "RBHyperv.tlb", bUninstall);
                        RunReg("RBDBModule.dll", "RBDBModule.tlb", bUninstall);
                        RunReg("ShrinkDBCL.dll", "ShrinkDBCL.tlb", bUninstall); 

                    }


                }

                
            }
            catch (Exception ex)
            {
                File.AppendAllText(sBasePath +  "rbregconsole-output.txt", "\r\n Exception:" + ex.Message);

            }
        }


        public static bool RunReg(string dllname, string tlbname,bool bUninstall)
        {
            try
            {
                string strFinalCommand;

                if (!bUninstall)
                {
                    // Registration also exports a type library next to the DLL. With sBasePath
                    // "C:\App\" this gives "C:\App\ScanLibrary.dll" /tlb:"C:\App\ScanLibrary.tlb".
                    // The quotes keep names with spaces, such as "RBS ExchangeBackup.dll", as one
                    // argument.
                    strFinalCommand = "\"" + sBasePath + dllname + "\" /tlb:\"" + sBasePath + tlbname + "\"";
                }
                else
                {
                    strFinalCommand = "\"" + sBasePath + dllname + "\" /unregister";
                }

                File.AppendAllText(sBasePath  + "rbregconsole-output.txt", "\r\n Attributes: " + strFinalCommand);


                //RunRegasm

                System.Diagnostics.ProcessStartInfo startInfo = new System.Diagnostics.ProcessStartInfo(strFramework, strFinalCommand);
                startInfo.CreateNoWindow = true;
                startInfo.RedirectStandardOutput = true;
                // Redirecting standard output requires UseShellExecute to be false.
                startInfo.UseShellExecute = false;

                if (System.Environment.OSVersion.Version.Major >= 6)
                {
                    startInfo.Verb = "runas";
                }

                System.Diagnostics.Process process = System.Diagnostics.Process.Start(startInfo);
                // ReadToEnd returns only after regasm closes its output, so each assembly is
                // handled before the next call starts.
                String strResult = process.StandardOutput.ReadToEnd();

                File.AppendAllText(sBasePath  + "rbregconsole-output.txt", "\r\n Result:" + strResult);

                process.Close();


                return true;
            }
            catch (Exception ex)
            {
                // Any failure, such as regasm not starting, is logged and reported as false.
                File.AppendAllText(sBasePath  + "rbregconsole-output.txt", "\r\n Exception:" + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Returns the "ClientDB" value from the settings key, or null if the key, the value or the
        /// access is missing.
        /// </summary>
        public static string getInstallPath()
        {
            //Get Source Path from registry:

            string sSourcePath = null;

            try
            {
                //Get Source Path from registry.
                RegistryKey rKey = null;
                // The key is opened for writing. If that is denied, the exception is swallowed and
                // the method returns null.
                rKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\FennoVik, Inc.\Remote Backup\Settings", true);


                if (rKey == null)
                {
                    // Falls back to the 32-bit registry view under Wow6432Node.
                    rKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Wow6432Node\FennoVik, Inc.\Remote Backup\Settings", true);
                }

                if (rKey != null)
                {                    
                    sSourcePath =  (string)rKey.GetValue("ClientDB");
                }

                
            }
            catch (Exception)
            {
                
            }
            return sSourcePath;
        }

        

        /// <summary>
        /// Ensures a path ends in a backslash: "C:\App" becomes "C:\App\", "C:\App\" is returned
        /// unchanged, and null or "" give null.
        /// </summary>
        public static string AppendBS(string strInput)
        {
            string sResult = null;
            try
            {
                if (strInput !=  null && strInput != "")
                {
                    if (strInput.EndsWith(@"\"))
                    { 
                        sResult = strInput;
                    }
                    else
                    {
                        sResult = strInput + @"\";
                    }
                }
            }
            catch (Exception)
            {
                
               
            }
            return sResult;
        }
    }
}
