/*
 * Exposes named properties read from a PowerShell result object. It also holds the process-wide
 * logger that every class here calls. The logger writes only when a registry LogLevel value is
 * "3", and then appends a timestamped line to a daily file beside the program and echoes it to the
 * console.
 */
using System;
using System.Management.Automation;
using Microsoft.Win32;
using System.IO;

namespace Exchange.Mailbox.Backup
{
    public class Mailbox
    {
        private const string REG_CLIENT_SETTINGS = @"Software\FennoVik, Inc.\Remote Backup\Settings";
        private const string REG_CLIENT_SETTINGS_64 = @"Software\Wow6432Node\FennoVik, Inc.\Remote Backup\Settings";

        PSObject m_Result;

        public Mailbox(PSObject cmdResult) {
            m_Result = cmdResult;
        }

        public String Name {
            // Each property reads a member of the wrapped PSObject by name. The "as String" cast
            // yields null when that member's value is not a string.
            get { return m_Result.Members["Name"].Value as String; }
        }

        public String Alias {
            get { return m_Result.Members["Alias"].Value as String; }
        }

        public String ServerName {
            get { return m_Result.Members["ServerName"].Value as String; }
        }

        public String ProhibitSendQuota {
            get { return m_Result.Members["ProhibitSendQuota"].Value as String; }
        }


        public static void WriteLog(string strMessage, int iLevel)
        {
            String strLogLevel = "0";
            // An 8-byte pointer means a 64-bit process, which reads the settings from the
            // Wow6432Node path. A 32-bit process reads the plain path. Both reads sit outside the
            // try, so a registry failure reaches the caller.
            if (IntPtr.Size == 8)
            {
                RegistryKey objRegKey = Registry.LocalMachine.OpenSubKey(REG_CLIENT_SETTINGS_64, false);
                if (objRegKey != null && objRegKey.GetValue("LogLevel") != null)
                    strLogLevel = objRegKey.GetValue("LogLevel").ToString();
            }
            else
            {
                RegistryKey objRegKey = Registry.LocalMachine.OpenSubKey(REG_CLIENT_SETTINGS, false);
                if (objRegKey != null && objRegKey.GetValue("LogLevel") != null)
                    strLogLevel = objRegKey.GetValue("LogLevel").ToString();
            }

            // The level is compared as text and iLevel plays no part, so any value other than "3",
            // or a missing key, drops every message.
            if (strLogLevel == "3")
            {
                string strLogDir = AppDomain.CurrentDomain.BaseDirectory;
                string strLogFullPath = strLogDir;
                // The day's digits come from the yyyy-MM-dd format with hyphens removed. A new
                // file therefore starts each calendar day, in the application base directory.
                strLogFullPath = strLogFullPath + "ExchPS" + DateTime.Now.ToString("yyyy-MM-dd").Replace("-", "") + ".log";


                // Any I/O failure while creating, writing or closing the file is swallowed, so a
                // logging problem never stops the caller.
                try
                {
                    if (!System.IO.File.Exists(strLogFullPath))
                    {
                        using (FileStream objFileStream = new FileStream(strLogFullPath, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite))
                        { }
                    }

                    DateTime objDateTime = DateTime.Now;
                    Console.WriteLine(objDateTime.ToShortDateString()
                    + " " + objDateTime.ToLongTimeString() + " " + strMessage);

                    StreamWriter objLogWriter = new StreamWriter(strLogFullPath, true);
                    objLogWriter.Write(objDateTime.ToShortDateString() + " "
                                + objDateTime.ToLongTimeString() + " "
                                + strMessage + System.Environment.NewLine);
                    objLogWriter.Close();

                    objLogWriter = null;

                }
                catch (Exception)
                {


                }

            }



        }


    }
}
