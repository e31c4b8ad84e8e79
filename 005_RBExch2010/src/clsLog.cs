/*
 * Appends timestamped lines to the session, backup or restore log file, chosen by LogType, and
 * drops any message whose level is above intLogLevel. The static path, level and version fields
 * must be set before logging, because each write opens its file by path in append mode and closes
 * it again.
 */
using System;
using System.Text;
using System.IO;
using System.Management;

namespace RBExch2010
{
    public static class clsLog
    {
        public static string strBackupLog;
        public static string strSessionLog;
        /// <summary>
        /// Threshold for WriteLog: a message is written only when nLevel is at most this value,
        /// e.g. level 3 debug lines need 3 or higher.
        /// </summary>
        public static int intLogLevel;
        public static string strVersion;
        public static string strRestoreLog;


        public static void WriteLog(string strmessage, int nLevel, int LogType)
        {
            // Every failure, such as a null or unwritable path, is swallowed so that logging never
            // throws into the caller.
            try
            {
                string LogString;
                DateTime CurrentTime = DateTime.Now;
                if (intLogLevel >= nLevel)
                {
                    // Only session log lines include strVersion; backup and restore lines use
                    // LogString2 without it.
                    LogString = CurrentTime.ToShortDateString() + " " + CurrentTime.ToLongTimeString() + " " + strVersion + " " + strmessage;

                    string LogString2;
                    LogString2 = CurrentTime.ToShortDateString() + " " + CurrentTime.ToLongTimeString() + " " + strmessage;
                    
                    // LogType 0 writes to the session log, 1 to the backup log and 2 to the
                    // restore log; any other value writes nothing.
                    if (LogType == 0)
                    {
                        StreamWriter _TestData = new StreamWriter(strSessionLog, true, Encoding.UTF8);

                        _TestData.WriteLine(LogString);
                        _TestData.Close();
                    }

                    if (LogType == 1)
                    {
                        StreamWriter _TestData = new StreamWriter(strBackupLog, true, Encoding.UTF8);
                        _TestData.WriteLine(LogString2);
                        _TestData.Close();
                    }
                    else if (LogType == 2)
                    {
                        StreamWriter _TestData = new StreamWriter(strRestoreLog, true, Encoding.UTF8);
                        _TestData.WriteLine(LogString2);
                        _TestData.Close();
                    }

                }
            }
            catch(Exception)
            {
            }
        }
    }
}
