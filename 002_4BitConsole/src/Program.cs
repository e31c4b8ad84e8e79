/*
 * Runs as a command-line installer that sets up or removes a kernel driver service and the
 * registry entries that go with it. Main reads the arguments and settles the shared static base
 * path. It then either uninstalls the driver and deletes the compatibility entries, or reinstalls
 * the driver, writes its parameter key and adds the entries. Each driver step runs a batch file
 * from the base path and waits for it, so the steps run strictly one after another. Progress and
 * errors are appended to install.txt in the base path, and every method catches its own
 * exceptions.
 */
using System;
using System.IO;
using Microsoft.Win32;
using System.Diagnostics;


/*
 * 1 install driver
 * 2 Create registry @ friend process
 * 3 do uninstall && install if needed or just install
 * 4 create registry for DEP off
 */

namespace _4BitConsole
{
    class Program
    {
        /// <summary>
        /// Directory, ending in a backslash, from which every batch file, executable name and log
        /// path is built. It is set once in Main before any helper runs, because each helper
        /// concatenates onto it.
        /// </summary>
        static string sBasepath = null;
        static void Main(string[] args)
        {
            try
            {
               //GetParameter 

                bool bUninstall = false;
                // True by default, so running with no arguments, or with only one, reinstalls the
                // driver as well as adding the compatibility entries. Passing false as the second
                // argument limits an install run to the compatibility entries.
                bool bInstallFromPrevious = true;

                // Arguments are positional: the first selects uninstall when it reads uninstall in
                // any case, the second is parsed as a boolean, and the third overrides the base
                // path. Any first argument other than uninstall still installs.
                if (args.Length > 0)
                {
                    if (args[0].ToLower() == "uninstall")
                    {
                        bUninstall = true;
                    }

                    if (args.Length > 1)
                    {
                        // Convert.ToBoolean accepts only true or false text, ignoring case.
                        // Anything else throws and jumps to the catch at the end of Main before
                        // the base path is set.
                        bInstallFromPrevious = Convert.ToBoolean(args[1]);
                    }

                    if(args.Length > 2)
                    {
                        sBasepath = AppendBS(args[2]);
                    }                    
                }

                // Without an explicit path, the install location stored in the registry is tried,
                // and the executable's own directory is the last fallback. AppendBS turns a
                // missing or empty registry value into null, which is what triggers that fallback.
                if (sBasepath == null)
                {
                    sBasepath = AppendBS(getInstallPath());
                    if(sBasepath == null)
                    {
                        sBasepath = AppDomain.CurrentDomain.BaseDirectory;
                    }
                }                

                File.AppendAllText(sBasepath + "install.txt","\r\n Start");
                
                //Uninstall driver
                if (bUninstall)
                {
                    // The uninstall path removes the driver first and then the compatibility
                    // entries, and it writes no Finished line.
                    UninstallOFA();
                    RemoveDEPEntry();
                }
                else
                {
                    File.AppendAllText(sBasepath + "install.txt","\r\n Inside install");

                    //uninstall driver
                    if (bInstallFromPrevious)
                    {
                        // An existing driver file in System32\Drivers marks an earlier install, so
                        // the old service is removed before reinstalling. UninstallOFA returns
                        // false only when launching one of its batch files throws, and then a
                        // plain stop is tried instead.
                        if (File.Exists(AppendBS(Environment.GetFolderPath(System.Environment.SpecialFolder.System)) + "Drivers\\FamV4.sys"))
                        {
                            if (!UninstallOFA())
                            {
                                StopOFA();
                            }
                        }

                        //Install driver and start service
                        InstallandStartOFA();
                            
                        //write registry entry
                        CreateOFARegistry();
                    }
                   
                    //Create DEP entry
                    CreateDEPEntry();   
                    
                    File.AppendAllText(sBasepath + "install.txt", "\r\n Finished");
                }
            }
            catch (Exception)
            {
                // If the failure happens before the base path is chosen, sBasepath is still null
                // and the concatenation yields just install.txt, relative to the working
                // directory.
                File.AppendAllText(sBasepath + "install.txt", "\r\n Error");
            }
          
        }

        /// <summary>
        /// Guarantees exactly one trailing backslash: C:\App becomes C:\App\, and C:\App\ is
        /// returned unchanged. Null or empty input yields null rather than a lone backslash.
        /// </summary>
        public static string AppendBS(string strInput)
        {
            string strRetVal = null;

            try
            {
                if (strInput != null && strInput != "")
                {
                    if (strInput.EndsWith("\\"))
                    {
                        strRetVal = strInput;
                    }
                    else
                    {
                        strRetVal = strInput + "\\";
                    }
                }
            }
            catch (Exception)
            {
                
            }

            return strRetVal;
        }

        /// <summary>
        /// Inverse of AppendBS, removing a single trailing backslash, so C:\App\ becomes C:\App.
        /// Null or empty input gives null. It is used where the path is wrapped in quotes for
        /// icacls.
        /// </summary>
        public static string UnAppendBS(string strInput)
        {
            string strRetVal = null;

            try
            {
                if (strInput != null && strInput != "")
                {
                    if (strInput.EndsWith("\\"))
                    {
                        strRetVal = strInput.Substring(0, strInput.Length - 1);
                    }
                    else
                    {
                        strRetVal = strInput;
                    }
                }
            }
            catch (Exception)
            {

            }

            return strRetVal;
        }

        /// <summary>
        /// Runs OFAInstall.cmd and then OFAStart.cmd from the base path, waiting for each to exit
        /// so the start script runs only after installation finishes. The existence checks only log
        /// and do not stop the launch, so a missing script surfaces as an exception from Start,
        /// which is logged and yields false. Exit codes are not read, so true means both scripts
        /// were launched and exited.
        /// </summary>
        public static bool InstallandStartOFA()
        {
            bool bRetVal = false;

            try
            {
                Process p = new Process();

                File.AppendAllText(sBasepath + "install.txt", "\r\n OFA, Initializing new process");
                if (File.Exists(sBasepath + "OFAInstall.cmd") == false)
                {
                    File.AppendAllText(sBasepath + "install.txt", "\r\n OFA, OFAInstall.cmd doesn't exist in " + sBasepath);
                }
                else
                {
                    File.AppendAllText(sBasepath + "install.txt", "\r\n OFA, OFAInstall.cmd exist in " + sBasepath);
                }

                if (File.Exists(sBasepath + "rbClient.exe") == false)
                {
                    File.AppendAllText(sBasepath + "install.txt", "\r\n OFA, rbClient.exe doesn't exist in " + sBasepath);
                }
                else
                {
                    File.AppendAllText(sBasepath + "install.txt", "\r\n OFA, rbClient.exe exist in " + sBasepath);
                }

                ProcessStartInfo info = new ProcessStartInfo();
                info.CreateNoWindow = true;
                info.FileName = sBasepath + "OFAInstall.cmd";
                p.StartInfo = info;
                p.Start();
                File.AppendAllText(sBasepath + "install.txt", "\r\n OFA, starting cmd file");

                // Close after each wait releases the finished run before the same Process and
                // ProcessStartInfo are reused with the next file name.
                p.WaitForExit();
                p.Close();

                //and start
                info.FileName = sBasepath + "OFAStart.cmd";
                p.StartInfo = info;
                p.Start();
                p.WaitForExit();
                p.Close();

                bRetVal = true;
            }
            catch (Exception ex)
            {
                File.AppendAllText(sBasepath + "install.txt", "\r\n Error in OFA install, err:" + ex.Message);
            }

            return bRetVal;
        }

        /// <summary>
        /// Runs OFAStop.cmd and waits for it to finish; any failure to launch is swallowed.
        /// </summary>
        public static bool StopOFA()
        {
            bool bRetVal = false;

            try
            {
                Process p = new Process();

                ProcessStartInfo info = new ProcessStartInfo();
                info.CreateNoWindow = true;
                info.FileName = sBasepath + "OFAStop.cmd";
                p.StartInfo = info;
                p.Start();
                p.WaitForExit();
                p.Close();
            }
            catch (Exception)
            {
            }

            return bRetVal;
        }

        /// <summary>
        /// Runs OFAStop.cmd and then OFAUninstall.cmd, waiting on each, so the service is stopped
        /// before it is removed. Returns true once both have run and false if either launch throws;
        /// exit codes are ignored.
        /// </summary>
        public static bool UninstallOFA()
        {
            bool bRetVal = false;

            try
            {
                Process p = new Process();

                ProcessStartInfo info = new ProcessStartInfo();
                info.CreateNoWindow = true;
                info.FileName = sBasepath + "OFAStop.cmd";
                p.StartInfo = info;
                p.Start();
                p.WaitForExit();
                p.Close();

                //then uninstall
                info.FileName = sBasepath + "OFAUninstall.cmd";
                p.StartInfo = info;
                p.Start();
                p.WaitForExit();
                p.Close();

                bRetVal = true;
            }
            catch (Exception)
            {
            }

            return bRetVal;
        }

        /// <summary>
        /// Grants the Users group full control on the base path and on the RBS folder under Common
        /// Program Files, but only when the IsVista value in the settings key reads true. The key
        /// is looked up in the native hive first and then under Wow6432Node, where 32-bit
        /// applications' entries live on 64-bit Windows. A missing key or value leaves the default
        /// false, so nothing runs and false is returned.
        /// </summary>
        public static bool ApplyPermission()
        {
            bool bRetVal = false;
            string strVista = "false";
            string strProgramFilesDirectory = "";

            try
            {
                RegistryKey currentuserKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\FennoVik, Inc.\\Remote Backup\\Settings", true);
                if (currentuserKey == null)
                {
                    currentuserKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\FennoVik, Inc.\\Remote Backup\\Settings", true);

                }
                if (currentuserKey != null)
                {
                    strVista = (String)currentuserKey.GetValue("IsVista", "false");

                }
                if (strVista.ToLower() == "true")
                {
                    Process p = new Process();

                    ProcessStartInfo info = new ProcessStartInfo();
                    info.CreateNoWindow = true;
                    info.FileName = "icacls";
                    // /T applies the grant to all files and subfolders, and /C continues past
                    // errors on individual files.
                    info.Arguments = "\"" + UnAppendBS(sBasepath) + "\" /T /C /grant Users:(F)";
                    p.StartInfo = info;
                    p.Start();
                    p.WaitForExit();
                    p.Close();

                    // Get the path of common program files directory
                    strProgramFilesDirectory = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonProgramFiles);

                    //also grant permission on RBS folder
                    info.FileName = "icacls";
                    info.Arguments = "\"" + UnAppendBS(AppendBS(strProgramFilesDirectory) + "RBS") + "\" /T /C /grant Users:(F)";
                    p.StartInfo = info;
                    p.Start();
                    p.WaitForExit();
                    p.Close();

                    bRetVal = true;
                }
            }
            catch (Exception ex)
            {
                 File.AppendAllText(sBasepath + "install.txt", "\r\n Error in applying permission (Vista/Win 7), err:" + ex.Message);
                bRetVal = false; ;
            }

            return bRetVal;
        }

        /// <summary>
        /// Registers each client executable under AppCompatFlags\Layers with the DisableNXShowUI
        /// compatibility layer, keyed by full path, so the entries match only programs run from
        /// this exact base path. The Layers key is created when absent. rbSchedule.exe is
        /// registered only if present, while the other four names are written whether or not the
        /// files exist.
        /// </summary>
        public static bool CreateDEPEntry()
        {
           bool bRetVal = false;

           try
           {
               RegistryKey regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\AppCompatFlags\\Layers", true );
               if(regKey == null)
               {
                   RegistryKey appcompatKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\AppCompatFlags");

                   regKey = appcompatKey.CreateSubKey("Layers");
               }

               regKey.SetValue(sBasepath + "rbclient.exe", "DisableNXShowUI");
               regKey.SetValue(sBasepath + "rbackup.exe","DisableNXShowUI");
               regKey.SetValue(sBasepath + "daldelio.exe", "DisableNXShowUI");
               regKey.SetValue(sBasepath + "RemoteBackup.exe", "DisableNXShowUI");

               if(File.Exists(sBasepath + "rbSchedule.exe"))
               {
                   regKey.SetValue(sBasepath + "rbSchedule.exe", "DisableNXShowUI");
               }
               File.AppendAllText(sBasepath + "install.txt", "\r\n DEP entries created successfully");
               bRetVal = true;
           }
           catch(Exception ex)
           {
               File.AppendAllText(sBasepath + "install.txt", "\r\n Error in CreateDEPEntry, Error:" + ex.Message);
           }

            return bRetVal;
        }

        //deletes dep entry
        public static bool RemoveDEPEntry()
        {
            bool bRetVal = false;

            try
            {
                // Deletes the same five path-keyed values that CreateDEPEntry writes, so it must
                // run with the same base path to find them. Passing false makes a missing value a
                // no-op, but a missing Layers key leaves regKey null and the first call throws
                // into the catch, returning false.
                RegistryKey regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\AppCompatFlags\\Layers", true);

                regKey.DeleteValue(sBasepath + "rbclient.exe", false);
                regKey.DeleteValue(sBasepath + "rbackup.exe", false);
                regKey.DeleteValue(sBasepath + "daldelio.exe", false);
                regKey.DeleteValue(sBasepath + "RemoteBackup.exe", false);
                regKey.DeleteValue(sBasepath + "rbSchedule.exe", false);

                bRetVal = true;
            }
            catch (Exception)
            {
            }

            return bRetVal;
        }

        /// <summary>
        /// Writes two REG_MULTI_SZ values into the driver service's CParameters key: the two client
        /// executables as FriendProcesses and the base path as the only IgnoreCompletelyFolders
        /// entry. The key is opened, not created, so it must already exist, and Main calls this
        /// only after the install script has run. If the key is absent, the null key throws and
        /// false is returned.
        /// </summary>
        public static bool CreateOFARegistry()
        {
            bool bReturn = false;

            try
            {
                string[] strArrayValue = { sBasepath + "rbclient.exe", sBasepath + "rbackup.exe" };
                string[] strIgnoreFolders = { sBasepath };

                RegistryKey regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Services\\FAMv4\\CParameters", true);

                regKey.SetValue("FriendProcesses", strArrayValue, RegistryValueKind.MultiString);
                regKey.SetValue("IgnoreCompletelyFolders", strIgnoreFolders, RegistryValueKind.MultiString);

                bReturn = true;;
            }
            catch (Exception)
            {
            }

            return bReturn;
        }

        /// <summary>
        /// Reads the ClientDB value from the settings key, trying the native hive first and then
        /// Wow6432Node. Returns null when neither key exists, the value is missing, or reading
        /// fails. A value that is not a string makes the cast throw, which also returns null.
        /// </summary>
        public static string getInstallPath()
        {
            string strRetVal = null;

            try
            {
                RegistryKey currentuserKey = null;
                currentuserKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\FennoVik, Inc.\\Remote Backup\\Settings", true);
                if (currentuserKey == null)
                {
                    currentuserKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\FennoVik, Inc.\\Remote Backup\\Settings", true);

                }

                if (currentuserKey != null)
                {
                    strRetVal = (String)currentuserKey.GetValue("ClientDB");

                }
            }
            catch (Exception)
            {
            }

            return strRetVal;
        }
    }
}
