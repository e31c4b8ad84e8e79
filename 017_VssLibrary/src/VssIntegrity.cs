using System;
using System.Collections;
using System.IO;
using Alphaleonis.Win32.Vss;
using RegistryKey = Microsoft.Win32.RegistryKey;
using System.Diagnostics;

namespace VssLibrary
{
    
    internal class VssIntegrity
    {

        #region Member Variables
        private const string ExchangeWriterId = "76fe1ac4-15f7-4bcd-987e-8e1acb462fb7";
        private ArrayList _inclWritStrings = new ArrayList();
        VssBackupType _backupType;
        string sErrorMessages;
        bool bHasErrors;
        bool bExch2007 = false;
        string strFullBackupStamp;
        bool bDiffIntegrityFailed;
        string sEseUtilPath;
        #endregion

        #region public struct
        public struct VssFullBackupStamp
        {
            public string LogPrefix;
            public string LogStartSN;
            public string LogEndSN;
            public VssFullBackupStamp(string strPrefix, string sLogStartSN, string sLogEndSN)
            {
                LogPrefix = strPrefix;
                LogStartSN = sLogStartSN;
                LogEndSN = sLogEndSN;
            }
        }
        #endregion

        public VssIntegrity(ArrayList arrWriters, VssBackupType bkpType)
        {
            _inclWritStrings = arrWriters;
            _backupType = bkpType;
            sErrorMessages = null;
            if (VssDetail.CheckSelectedWriterIds(ExchangeWriterId, arrWriters))
            {
                try
                {
                    RegistryKey reg = Microsoft.Win32.Registry.LocalMachine;
                    RegistryKey regKey;
                    object objstore = null;
                    regKey = reg.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server");
                    if (regKey == null)
                    {
                        regKey = reg.OpenSubKey(@"Software\Wow6432Node\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server");
                    }
                    if (regKey != null)
                    {
                        objstore = regKey.GetValue("64Bit");

                        if (objstore != null)
                        {
                            bExch2007 = Convert.ToBoolean(objstore.ToString());
                        }
                    }
                    regKey = reg.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server(VSS)");
                    if (regKey == null)
                    {
                        regKey = reg.OpenSubKey(@"Software\Wow6432Node\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server(VSS)");
                    }
                    if (regKey != null)
                    {
                        objstore = regKey.GetValue("EseutilPath");
                        if (objstore != null)
                        {
                            sEseUtilPath = Path.Combine(objstore.ToString(), "Bin");
                        }
                    }

                    if (sEseUtilPath == null)
                    {
                        regKey = reg.OpenSubKey(@"SOFTWARE\Microsoft\Exchange\Setup");
                        if (regKey != null)
                        {
                            objstore = regKey.GetValue("Services");
                            if (objstore != null)
                            {
                                sEseUtilPath = Path.Combine(objstore.ToString(), "Bin");
                            }
                        }
                    }
                    if (sEseUtilPath == null)
                    {
                        if (regKey == null)
                        {
                            regKey = reg.OpenSubKey(@"SOFTWARE\Microsoft\Exchange\v8.0");
                        }
                        if (regKey != null)
                        {
                            objstore = regKey.GetValue("Services");
                            if (objstore != null)
                            {
                                sEseUtilPath = Path.Combine(objstore.ToString(), "Bin");
                            }
                        }
                    }
                    if (sEseUtilPath == null)
                    {
                        if (regKey == null)
                        {
                            regKey = reg.OpenSubKey(@"SOFTWARE\Microsoft\ExchangeServer\v14\Setup");
                        }
                        if (regKey != null)
                        {
                            objstore = regKey.GetValue("Services");
                            if (objstore != null)
                            {
                                sEseUtilPath = Path.Combine(objstore.ToString(), "Bin");
                            }
                        }
                        else
                        {
                            throw (new Exception("Integrity check could not start. Error: Cannot determine EseUtil path location. Solution: Please create a registry key(EseutilPath) in the registry: Software\\FennoVik, Inc.\\Remote Backup\\Plugins\\Exchange Server(VSS) branch with the path of the EseUtil path"));
                        }
                    }
                }
                catch (Exception exp)
                {
                    throw new Exception(exp.Message);
                }
            }
        }
        public string ErrorMessage
        {
            get
            {
                return sErrorMessages;
            }
        }
        public string FullBackupStamp
        {
            get
            {
                return strFullBackupStamp;
            }
        }
        public bool DifferentialCheckFailed
        {
            get
            {
                return bDiffIntegrityFailed;
            }
        }
        /// <summary>
        /// Returns true if the integrity check passed
        /// </summary>
        /// <param name="sBackupPath">Path of the backup</param>
        public bool VerifyBackup(string sBackupPath, string strStamp, ArrayList arrList)
        {
            bool bResult = false;
            if (VssDetail.CheckSelectedWriterIds(ExchangeWriterId, _inclWritStrings))
            {
                if (_backupType == VssBackupType.Full)
                {
                    //check for databases

                    if (VerifyDatabases(sBackupPath))
                    {
                        bResult = VerifyLogs(sBackupPath);
                    }
                    strFullBackupStamp = getFullBackupStamp(sBackupPath, arrList);

                }
                else if (_backupType == VssBackupType.Differential)
                {
                    ArrayList arrStatus = LoadCheckPoints(strStamp);
                    if (ValidateDifferential(sBackupPath, arrStatus))
                    {
                        bResult = VerifyLogs(sBackupPath);
                    }
                    else
                    {
                        bDiffIntegrityFailed = true;
                    }
                }
            }
            else
            {
                bResult = true;
            }
            return bResult;
        }
        public ArrayList LoadCheckPoints(string strStamp)
        {
            string[] sResult, sL1;
            string sL1Result = null;
            string sLogStartSN = null;
            string sLogEndSN = null;
            ArrayList arrStampResult = new ArrayList();
            try
            {
                string[] sLogStamps = strStamp.Split(';');//split each full backup stamps
                foreach (string stmp in sLogStamps)//loop through each split stamp
                {
                    sLogStartSN = null;
                    sLogEndSN = null;
                    sResult = stmp.Split(':');//split the log prefix from the log stamps
                    if (sResult.Length > 1)
                    {
                        sL1Result = sResult[1];
                        sL1 = sResult[0].Split('-');//split the log stamp start and end number
                        if (sL1.Length > 1)
                        {
                            sLogStartSN = sL1[0];
                            sLogEndSN = sL1[1];
                        }
                        else
                        {
                            sLogStartSN = sL1[0];
                            sLogEndSN = sL1[0];
                        }
                        arrStampResult.Add(new VssFullBackupStamp(sL1Result, sLogStartSN, sLogEndSN));//add the results in the arraylist
                    }
                }
            }
            catch (Exception exp)
            {
                throw new Exception("Error in loading full backup information, Error: " + exp.Message);
            }

            return arrStampResult;
        }
        public bool ValidateDifferential(string strBackupPath, ArrayList arrStampList)
        {
            bool bResult = false;
            if (VssDetail.CheckSelectedWriterIds(ExchangeWriterId, _inclWritStrings))
            {
                try
                {
                    if (arrStampList.Count > 0)
                    {
                        int intStart, intEnd;
                        //iterate through the full backup stamps
                        foreach (VssFullBackupStamp item in arrStampList)
                        {
                            intStart = Int32.Parse(item.LogStartSN.Replace("0x", ""), System.Globalization.NumberStyles.HexNumber);
                            intEnd = Int32.Parse(item.LogEndSN.Replace("0x", ""), System.Globalization.NumberStyles.HexNumber);
                            bResult = CheckLogExistence(intStart, intEnd, item.LogPrefix, strBackupPath);
                            if (!bResult)
                                break;
                        }
                    }
                    else
                    {
                        //nothing to validate return false to cause full backup
                        bResult = false;
                    }
                }
                catch (Exception)
                {
                    bResult = false;
                }
            }
            else
            {
                bResult = true;
            }
            return bResult;
        }
        public string getFullBackupStamp(string strBackupPath, ArrayList arrList)
        {

            StreamReader strExchProcess;
            string sTempResult, sReqCount = null, strPrefix = null, strLogPrefix = null;
            string strResult = null;
            int intStrStart = 0, intStrEnd = 0;
            string[] sDatabases = Directory.GetFiles(strBackupPath, "*.edb");
            foreach (string item in sDatabases)
            {
                try
                {
                    strExchProcess = ExecuteUtil(sEseUtilPath, "Eseutil.exe", "/mh \"" + item + "\"");

                    while (!(strExchProcess.EndOfStream))
                    {
                        sTempResult = strExchProcess.ReadLine().TrimStart(' ');
                        if (sTempResult.ToLower().StartsWith("log required:"))
                        {
                            intStrStart = sTempResult.IndexOf("(");
                            intStrEnd = sTempResult.IndexOf(")");
                            if (intStrStart >= 0 && intStrEnd >= 0)
                            {
                                sReqCount = sTempResult.Substring(intStrStart + 1, intStrEnd - intStrStart - 1);
                            }
                        }
                    }
                    if (sReqCount != null)
                    {

                        strPrefix = getLogicalPath(Path.GetFileName(item), arrList);//fetch the logical path of the database
                        if (strPrefix != null)
                        {
                            strLogPrefix = getLogPrefix(strPrefix, arrList);//fetch the log prefix from the backup component document
                            if (strLogPrefix != null)
                            {
                                if (strResult != null)
                                {
                                    strResult += ";";
                                }
                                strResult = strResult + sReqCount + ":" + strLogPrefix;
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
            return strResult;
        }
        public string getFullBackupDateTime(string strBackupPath)
        {
            StreamReader strExchProcess;
            string sTempResult, strResult = null;
            string[] sCheckPoint = Directory.GetFiles(strBackupPath, "*.chk");
            foreach (string item in sCheckPoint)
            {
                try
                {
                    strExchProcess = ExecuteUtil(sEseUtilPath, "Eseutil.exe", "/mk \"" + item + "\"");

                    while (!(strExchProcess.EndOfStream))
                    {
                        sTempResult = strExchProcess.ReadLine().TrimStart(' ');
                        if (sTempResult.ToLower().StartsWith("fullbackup time:"))//check for full backup time region, in this region we should be able to locate the time of last full backup
                        {
                            strResult = sTempResult.Substring(17, sTempResult.Length - 17);
                            File.AppendAllText(@"C:\output.txt", "getFullBackupTime- : " + strResult);
                            break;
                        }
                    }
                    if (strResult != null)
                    {
                        break;
                    }
                }
                catch (Exception)
                {
                }
            }
            return strResult;
        }
        public string getLogicalPath(string strDatbase, ArrayList arrList)
        {
            string strResult = null;
            try
            {
                foreach (VssBackupFileSpecs item in arrList)
                {
                    if (item.BackupFileSpec == strDatbase)
                    {
                        strResult = item.LogicalPath;
                        break;
                    }
                }
            }
            catch (Exception)
            {
            }
            return strResult;
        }
        public string getLogPrefix(string strLogicalPath, ArrayList arrList)
        {
            string strResult = null;
            try
            {
                foreach (VssBackupFileSpecs item in arrList)
                {
                    if (item.LogicalPath == strLogicalPath && item.BackupFileSpec.EndsWith(".chk"))
                    {
                        strResult = item.BackupFileSpec.Replace(".chk", "");
                        break;
                    }
                }
            }
            catch (Exception)
            {
            }
            return strResult;
        }
        public bool CheckFullBackupTime(string strLogTime, string strDatetime)
        {
            DateTime logtime = DateTime.MinValue;
            DateTime checkDateTime= DateTime.MinValue;
            bool bResult = false;
            try
            {
                checkDateTime = Convert.ToDateTime(strDatetime);
                logtime=Convert.ToDateTime(strLogTime);
                string sTime1 = checkDateTime.ToString("g");
                string sTime2 = logtime.ToString("g");
                if (sTime1 == sTime2)
                {
                    bResult = true;
                }
                else
                {
                    bResult = false;
                }
            }
            catch (Exception exp)
            {
                sErrorMessages = "\r\nError in verifying the datetime from the checkpoint file and client database, Error: " + exp.Message;
                bHasErrors = true;
            }
            return bResult;
        }
        /// <summary>
        /// Returns true if log files exists
        /// </summary>
        public bool CheckLogExistence(int intStart, int intEnd, string strPrefix, string strPath)
        {
            bool bResult = false;
            bool bExists = false;
            try
            {
                string sLogNumber, sLogFile;
                for (int i = intStart; i < intEnd; i++)
                {
                    bExists = true;
                    if (bExch2007)
                    {
                        sLogNumber = i.ToString("x").PadLeft(8, '0');
                    }
                    else
                    {
                        sLogNumber = i.ToString("x").PadLeft(5, '0');
                    }
                    sLogFile = Path.Combine(strPath, strPrefix + sLogNumber + ".log");
                    if (!File.Exists(sLogFile))
                    {
                        sErrorMessages = "Log file missing, this log is needed to recover from the last full backup. File: " + sLogFile;
                        bHasErrors = true;
                        bExists = false;
                        bResult=false;
                        break;
                    }
                }
                if (bExists)
                {
                    bResult = true;
                }
            }
            catch (Exception)
            {
                bResult = false;
            }
            return bResult;
        }
        /// <summary>
        /// Returns true if integrity check completes without errors
        /// </summary>
        public bool VerifyLogs(string strBackupPath)
        {
            StreamReader strExchProcess ;
            bool bResult = false;
            string sTempResult;
            string[] sDatabases = Directory.GetFiles(strBackupPath, "*.log");
            foreach (string item in sDatabases)
            {
                try
                {
                    strExchProcess = ExecuteUtil(sEseUtilPath, "Eseutil.exe", "/k \"" + item + "\"");
                    bResult = false;
                    while (!(strExchProcess.EndOfStream))
                    {
                        sTempResult = strExchProcess.ReadLine().TrimStart(' ');
                        if (sTempResult.ToLower().StartsWith("integrity check passed for log file"))
                        {
                            bResult = true;
                            break;
                        }
                    }
                    if (!bResult)
                    {
                        bHasErrors = true;
                        sErrorMessages = "\r\nIntegrity Check failed for log file " + item;
                        break;
                    }
                }
                catch (Exception exp)
                {
                    bHasErrors = true;
                    sErrorMessages = "\r\nIntegrity Check failed for log file " + item + " Error:" + exp.Message;
                    bResult = false;
                    break;
                }
            }
            return bResult;
        }
        /// <summary>
        /// Returns true if the database passes the integrity check
        /// </summary>
        /// <param name="strBackupPath">Path of the folder</param>
        /// <returns>True if all the databases pass the integrity check</returns>
        public bool VerifyDatabases(string strBackupPath)
        {
            StreamReader strExchProcess;
            bool bResult = false;
            string sTempResult;
            string[] sDatabases = Directory.GetFiles(strBackupPath, "*.edb");
            foreach (string item in sDatabases)
            {
                try
                {
                    strExchProcess = ExecuteUtil(sEseUtilPath, "Eseutil.exe", "/k /i \"" + item + "\"");

                    bResult = false;
                    while (!(strExchProcess.EndOfStream))
                    {
                        sTempResult = strExchProcess.ReadLine().TrimStart(' ');
                        if (sTempResult.ToLower().Contains("0 bad checksums"))
                        {
                            bResult = true;
                            break;
                        }

                    }
                    if (!bResult)
                    {
                        bHasErrors = true;
                        sErrorMessages = "\r\nIntegrity Check failed for database " + item;
                        break;
                    }
                }
                catch (Exception exp)
                {
                    bHasErrors = true;
                    sErrorMessages = "\r\nIntegrity Check failed for database " + item + " Error:" + exp.Message;
                    bResult = false;
                    break;
                }
            }
            return bResult;
        }
        public StreamReader ExecuteUtil(string strExePath, string strExe, string strParameters)
        {
            StreamReader strOutput = null;
            try
            {
                ProcessStartInfo strProcess = new ProcessStartInfo(Path.Combine(strExePath, strExe), strParameters);
                strProcess.RedirectStandardOutput = true;
                strProcess.CreateNoWindow = true;
                strProcess.UseShellExecute = false;
                var Exchfunn = new Process();
                Exchfunn.StartInfo = strProcess;
                Exchfunn.Start();
                Exchfunn.WaitForExit(30000);
                strOutput = Exchfunn.StandardOutput;
                Exchfunn.Close();
            }
            catch (Exception exp)
            {
                throw new Exception("Error in running EseUtil, Error:" + exp.Message);
            }
            return strOutput;
        }
        public bool CopyFile(string sSource, string sDest)
        {
            bool bResult = false;
            try
            {
                ProcessStartInfo strProcess = new ProcessStartInfo(Path.Combine(sEseUtilPath, "Eseutil.exe"), "/y \"" + sSource + "\" /d \"" + sDest + "\"");
                var Exchfunn = new Process();
                Exchfunn.StartInfo = strProcess;
                Exchfunn.Start();
                Exchfunn.WaitForExit();
                Exchfunn.Close();
                if (File.Exists(sDest))
                {
                    bResult = true;
                }
            }
            catch (Exception exp)
            {
                throw new Exception("Error in copying file, File: " + sSource + " Error: " + exp.Message);
            }
            return bResult;
        }
    }
}
