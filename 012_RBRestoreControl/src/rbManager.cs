/*
 * Holds the shared static state and helpers for a restore run: path and file-name string helpers,
 * a size formatter, a level-filtered log writer, key=value settings readers, and wrappers that
 * unzip and decrypt backup files through cCryptoSys. Decryption methods share one static
 * cCryptoSys instance, and text keys are padded by CheckandAddKeyLength before being handed to it.
 * Every failure path writes to the log through WriteLog, and most methods report failure by
 * returning false, null or a default rather than throwing. RestoreDatabase opens an ADO connection
 * to SQL Server, chooses where the data files go, and passes the backup set to the SQL backup
 * agent.
 */
namespace RBRestoreControl
{
    using System;
    using System.Collections;
    using System.Data;
    using System.Data.OleDb;
    using System.IO;
    using System.Net.Sockets;
    using System.Runtime.InteropServices;
    using System.Security.AccessControl;
    using System.Security.Principal;
    using System.Windows.Forms;
    using ADODB;
    using Microsoft.Win32;
    using Restore.UIControls;
    using RBSysLibNet82;
    using SQLBackupAgent;
    using Xceed.FileSystem;
    using Xceed.Zip;
    using Dart.PowerTCP.Ftp;
    

    /// <summary>
    /// Summary description for rbManager.
    /// </summary>
    public class rbManager
    {
        private const string RBS_DB_ONHOST = "backup!mdb";
        /// <summary>
        /// Per-instance destination folder, read and written only through DestPath.
        /// </summary>
        private string _sDestpath = null;
        string sUnZipFile = null;
        public static string strOverrideRoot = "";

        /// <summary>
        /// Process-wide run flags, shared by every caller through the static properties below;
        /// nothing in this class changes them except those setters.
        /// </summary>
        private static bool bProcessCancelled = false;
        private static bool bCanClose = false;
        private static bool bResumeRestore = false;
        public static bool bBlockingDecryption = false;
        public static bool bSysStateRestoreCompleted = false;
        private static bool bDeleteZipFile = true;
        /// <summary>
        /// One crypto object shared by DecryptFile and DecryptFileinMemory for key conversion and
        /// decryption, so those calls all go through the same instance.
        /// </summary>
        private static cCryptoSys LibServerObj = new cCryptoSys();

        [DllImport("stamin32.dll")]
        public static extern string DxXCrypted(string Txt, string Key, Int64 Offset);

        [DllImport("stamin32.dll")]
        public static extern Int32 DxECode();

        [DllImport("stamin32.dll")]
        public static extern string DxSystemErrorText(Int32 ErrorNum);

        [DllImport("kernel32", CharSet = CharSet.Ansi)]
        private static extern int GetPrivateProfileString(string section, string key, string def, System.Text.StringBuilder retVal, int size, string filepath);


        // Decryption method
        public static string DxStringEncrypt(string strInput, string strKey)
        {
            // Passes the input and key to cCryptoSys.DxxDecrypt on a new object each call and
            // returns its result unchanged.
            string strOutput = null;
            cCryptoSys objCryptoSys = new cCryptoSys();
            strOutput = objCryptoSys.DxxDecrypt(strInput, strKey);
            return (strOutput);
        }
        

        // Utility functions for path manipulation
        public static string AppendBS(string strA)
        {
            // Adds a trailing backslash only when one is missing, so "C:\data" and "C:\data\" both
            // become "C:\data\".
            string strX;
            if (strA.EndsWith("\\"))
                strX = (strA);
            else
                strX = (strA + "\\");
            return strX;
        }

        /// <summary>
        /// Turns every forward slash into a backslash, so "a/b/c" becomes "a\b\c".
        /// </summary>
        public static string ReverseFS(string strA)
        {
            return strA.Replace("/", "\\");
        }

        //Card No: 389
        private static string strRefPath = null;
        private static string strPatchRefPath = null;

        public static string RefPath
        {
            set { strRefPath = value; }
            get { return strRefPath; }
        }

        public static string PatchRefPath
        {
            set { strPatchRefPath = value; }
            get { return strPatchRefPath; }
        }

        public string DestPath
        {
            set { _sDestpath = value; }
            get { return _sDestpath; }
        }

        //BMR Changes
        public static bool ResumeRestore
        {
            set { bResumeRestore = value; }
            get { return bResumeRestore; }
        }

        public static bool DeleteCompressedFiles
        {
            set { bDeleteZipFile = value; }
            get { return bDeleteZipFile; }
        }

        public static bool ProcessCancelled
        {
            set { bProcessCancelled = value; }
            get { return bProcessCancelled; }
        }

        public static bool CanClose
        {
            set { bCanClose = value; }
            get { return bCanClose; }
        }

        //BT-442
        public static string AppendFS(string strA, string sSub)
        {
            // Joins with forward slashes and always ends in one: "dir" with "/sub" gives
            // "dir/sub/", and an empty sSub gives just "dir/".
            string strX;
            if (!(strA.EndsWith("/")))
            {
                strX = (strA + "/");
            }
            else
                strX = strA;
            if (sSub != "")
            {
                if (sSub.StartsWith("/"))
                    strX = strX + sSub.Substring(1, sSub.Length - 1);
                else
                    strX = strX + sSub;
                if (!(sSub.EndsWith("/")))
                    strX = strX + "/";
            }

            return strX;
        }

        /// <summary>
        /// Returns the text after the last backslash; the search starts at index 1, so a backslash
        /// in the first position is never treated as a separator. "C:\dir\f.txt" gives "f.txt", and
        /// input with no later backslash comes back whole.
        /// </summary>
        public static string FileNameOnly(String sIn)
        {
            int f = 0;
            int l;
            int s = 0;
            String fn = "";

            l = 1;
            if (sIn.Length > 0)
            {
                while (l > 0)
                {
                    // IndexOf returns -1 once no further backslash exists, which ends the loop
                    // with s holding the position just past the last one found.
                    l = sIn.IndexOf("\\", l);
                    if (l > 0)
                    {
                        l = l + 1;
                        s = l;
                    }
                }
            }
            if (s > 0) fn = sIn.Substring(s, sIn.Length - s); else fn = sIn;
            return fn;
        }

        /// <summary>
        /// Same scan as FileNameOnly but splits on forward slashes, so "a/b/c.zip" gives "c.zip".
        /// </summary>
        public static string FileNameOnlyFS(String sIn)
        {
            int f = 0;
            int l;
            int s = 0;
            String fn = "";

            l = 1;
            if (sIn.Length > 0)
            {
                while (l > 0)
                {
                    l = sIn.IndexOf("/", l);
                    if (l > 0)
                    {
                        l = l + 1;
                        s = l;
                    }
                }
            }
            if (s > 0) fn = sIn.Substring(s, sIn.Length - s); else fn = sIn;
            return fn;
        }

        /// <summary>
        /// Keeps everything up to and including the last backslash: "C:\dir\f.txt" gives "C:\dir\".
        /// With no backslash after index 0 the whole input is returned.
        /// </summary>
        public static string FilePath(String sIn)
        {
            int f = 0;
            int l;
            int s = 0;
            String fn = "";

            l = 1;
            while (l > 0)
            {
                l = sIn.IndexOf("\\", l);
                if (l > 0) { l = l + 1; s = l; }
            }
            if (s > 0) fn = sIn.Substring(0, s); else fn = sIn;
            return fn;
        }

        /// <summary>
        /// Cuts at the last dot, so "a.b.c" gives "a.b"; the loop stops before index 0, so a name
        /// such as ".cfg" whose only dot is first is returned unchanged.
        /// </summary>
        public static string OnlyFileName(String sIn)
        {
            int i;
            String sStr = "";
            sStr = sIn;
            for (i = sStr.Length - 1; i >= 1; i--)
            {
                if (sStr.Substring(i, 1) == ".")
                {
                    sStr = sStr.Substring(0, i);
                    break;
                }
            }
            return sStr;
        }

        /// <summary>
        /// Returns the text from the second character up to, but not including, the last forward
        /// slash: "/a/b/c.txt" has its last slash at 4, giving Substring(1, 3) = "a/b". With no
        /// slash after index 0 it returns an empty string.
        /// </summary>
        public static string GetFilePathFS(string strIn)
        {
            int i;
            string strOut = "";
            for (i = strIn.Length - 1; i > 0; i--)
            {
                if (strIn.Substring(i, 1) == "/")
                {
                    strOut = strIn.Substring(1, i - 1);
                    break;
                }
            }
            return strOut;
        }

        /// <summary>
        /// Returns the three characters immediately before the last dot, not the text after it: for
        /// "datatxt.zip" the dot is at 7, so Substring(4, 3) gives "txt". Null, empty or dot-less
        /// input gives an empty string.
        /// </summary>
        public static string extFromNewFileName(string sIn)
        {
            int intIndex;
            string sFName = "";

            if ((sIn != "") && (sIn != null))
            {
                intIndex = sIn.LastIndexOf('.');
                if (intIndex >= 0)
                {
                    sFName = sIn.Substring(intIndex - 3, 3);
                }
            }
            return sFName;
        }

        /// <summary>
        /// Reads the twelve characters before the last dot as year(4) month(2) day(2) hour(2)
        /// minute(2) and parses them invariantly as month/day/year hour:minute.
        /// </summary>
        public static DateTime timeStampfromFilename(string sIn)
        {
            int intIndex;
            string strDate = "";
            string strTime = "";
            // Fixed fallback returned for null or empty input, names with fewer than twelve
            // characters before the dot, or digits that do not form a valid date and time.
            DateTime dtUpdated = Convert.ToDateTime("1/1/2000 1:00:00 PM");

            if ((sIn != "") && (sIn != null))
            {
                intIndex = sIn.LastIndexOf('.');
                // Index 12 is the minimum, because the year field starts twelve characters before
                // the dot.
                if (intIndex >= 12)
                {
                    strDate = sIn.Substring(intIndex - 8, 2) + "/" + sIn.Substring(intIndex - 6, 2) + "/" + sIn.Substring(intIndex - 12, 4);
                    strTime = sIn.Substring(intIndex - 4, 2) + ":" + sIn.Substring(intIndex - 2, 2);
                    try
                    {
                        dtUpdated = Convert.ToDateTime(strDate + " " + strTime, System.Globalization.CultureInfo.InvariantCulture);

                    }
                    catch (Exception e)
                    { dtUpdated = Convert.ToDateTime("1/1/2000 1:00:00 PM"); }
                }
            }

            return dtUpdated;
        }
        //  Method to calculate the size of file to a appropriate suffix for different sizes
        public static string FileSize(double dblSize)
        {
            // Divides by 1024 repeatedly until the rounded quotient reaches zero, counting steps
            // to choose the unit, capped at four steps (TB).
            double r = 1024;
            int iCount = 0;
            double tempQuotient = dblSize, quotient = dblSize;
            long l64Whole = 0;
            String sQuotient = dblSize.ToString() + "Bytes";
            try
            {
                quotient = dblSize / r;
                // Convert.ToInt64 rounds rather than truncates, so 1536 bytes gives quotient 1.5,
                // rounds to 2 and counts one step, then 1.5/1024 rounds to 0 and the loop stops,
                // printing "1.50 KB". Likewise 600 bytes gives 0.586, which rounds to 1 and prints
                // "0.59 KB".
                l64Whole = Convert.ToInt64(quotient);
                while (l64Whole > 0)
                {
                    tempQuotient = quotient;
                    iCount++;
                    // At the fourth step the loop breaks before dividing again, so tempQuotient
                    // holds the TB value however large the input is.
                    if (iCount == 4)
                        break;
                    quotient = tempQuotient / r;
                    l64Whole = Convert.ToInt64(quotient);
                }
                if (iCount == 0)
                    sQuotient = dblSize.ToString("N2") + " Bytes";
                else if (iCount == 1)
                    sQuotient = tempQuotient.ToString("N2") + " KB";
                else if (iCount == 2)
                    sQuotient = tempQuotient.ToString("N2") + " MB";
                else if (iCount == 3)
                    sQuotient = tempQuotient.ToString("N2") + " GB";
                else if (iCount == 4)
                    sQuotient = tempQuotient.ToString("N2") + " TB";
                else sQuotient = quotient.ToString("N2") + " Bytes";
            }
            catch (Exception e)
            {
                // On error the initial "<n>Bytes" text, with no space, is returned.
                WriteLog("Error in converting bytes to appropriate unit, Error: " + e.Message, (int)Log_Level.Log_Detailed);
            }
            return (sQuotient);
        }

        // Utility function for logging
        private static string strLog = null;
        /// <summary>
        /// The getter shows the last path WriteLog used; WriteLog rebuilds the path on each call,
        /// so a value set here is replaced by the next log write.
        /// </summary>
        public static string LogFile
        {
            get { return (strLog); }
            set { strLog = value; }
        }

        /// <summary>
        /// Verbosity tiers; a message is written only when its tier number is at or below LogLevel.
        /// </summary>
        public enum Log_Level
        {
            Log_Standard = 0,
            Log_Detailed = 1,
            Log_Verbose = 2,
            Log_Trace = 3
        }

        /// <summary>
        /// Starts at 0, so only Log_Standard messages are written until LogLevel is raised.
        /// </summary>
        private static int intLogLevel = 0;
        public static int LogLevel
        {
            get { return (intLogLevel); }
            set { intLogLevel = value; }
        }

        /// <summary>
        /// Text flag compared case-insensitively with "TRUE" by DevLogOn; any other value, or null,
        /// means off.
        /// </summary>
        private static string sDevLog = "FALSE";
        public static string DevLog
        {
            get { return (sDevLog); }
            set { sDevLog = value; }
        }

        // A message without a level is a development-log message: written at the standard level when
        // the development log (DevLog) is on, else only at the trace level.
        public static void WriteLog(string strMessage)
        {
            WriteLog(strMessage, DevLogOn ? (int)Log_Level.Log_Standard : (int)Log_Level.Log_Trace);
        }

        /// <summary>
        /// True only for a non-null DevLog equal to "TRUE" ignoring case, so "true" and "True" both
        /// count.
        /// </summary>
        protected static bool DevLogOn
        {
            get { return sDevLog != null && sDevLog.ToUpper() == "TRUE"; }
        }

        public static void WriteLog(string strMessage, int iLevel)
        {
            // The log always goes to Disaster.log in the application base folder, regardless of
            // any earlier LogFile value.
            strLog = AppendBS(System.AppDomain.CurrentDomain.BaseDirectory.ToString()) + "Disaster.log";
            StreamWriter writer;
            // Lower numbers are more important: with LogLevel 1, levels 0 and 1 are written and
            // levels 2 and 3 are dropped.
            if (iLevel <= intLogLevel)
            {
                try
                {
                    if ((strLog) != null)
                    {
                        // Each line is prefixed with the local time, and the file is opened in
                        // append mode and closed for every message, so no handle is held between
                        // calls. Any write error is discarded.
                        strMessage = DateTime.Now.ToString() + " " + strMessage;
                        writer = new StreamWriter(strLog, true);
                        writer.WriteLine(strMessage);
                        writer.Close();
                    }
                }
                catch (Exception e)
                {
                }
            }
        }

        //BT-1264
        private static string sUserRootFolder = null;
        /// <summary>
        /// Process-wide restore settings, exposed through the static properties below.
        /// </summary>
        private static bool bLocalRestore = false;

        public static string UserRootFolder
        {
            get { return sUserRootFolder; }
            set { sUserRootFolder = value; }
        }

        public static bool LocalRestore
        {
            get { return bLocalRestore; }
            set { bLocalRestore = value; }
        }

        /// <summary>
        /// Returns a file name, without the folder, that does not yet exist beside fName, by adding
        /// or bumping a numeric suffix after an underscore.
        /// </summary>
        public String ChecktFileNameExists(string fName)
        {
            string strFileName = System.IO.Path.GetFileNameWithoutExtension(fName);
            string strExte = System.IO.Path.GetExtension(fName);
            // Folder prefix rebuilt by removing the name and extension from the full path, so the
            // existence test checks the same folder on each pass.
            string strPath = fName.Replace(strFileName + strExte, "");
            string numValue = "";
            int intValue = 0;
            while (System.IO.File.Exists(strPath + strFileName + strExte))
            {
                // Names with an underscore increment a numeric last part ("a_1" becomes "a_2"); if
                // that part is not a number, "_1" is appended ("my_file" becomes "my_file_1").
                // Names without an underscore get "_" plus a counter ("a" becomes "a_1").
                if (strFileName.Contains("_"))
                {
                    char[] sepArr ={ '_' };

                    string[] arrFilename = strFileName.Split(sepArr);
                    if (arrFilename.Length > 0)
                    {
                        if (chkForNumericValue(arrFilename[arrFilename.Length - 1].ToString()))
                        {
                            numValue = arrFilename[arrFilename.Length - 1].ToString();
                            intValue = (Convert.ToInt32(numValue) + 1);
                            strFileName = strFileName.Substring(0, (strFileName.LastIndexOf("_") + 1)) + intValue.ToString();
                        }
                        else strFileName = strFileName + "_1";
                    }
                    else break;

                }
                else
                {
                    intValue = intValue + 1;
                    strFileName = strFileName + "_" + intValue.ToString();
                }

            }
            strFileName = strFileName + strExte;
            return strFileName;
        }

        /// <summary>
        /// True when Convert.ToInt32 accepts the text; any conversion failure, including overflow
        /// or an empty string, gives false.
        /// </summary>
        private bool chkForNumericValue(string num_Str)
        {
            try
            {
                Convert.ToInt32(num_Str);
            }
            catch
            {
                return false;
            }
            return true;
        }

        // Wrapper to convert string form of hex-encoded number to string
        //  Very clunky, but we'll live with it for now!
        public static string ConvertKeytoText(string strKey)
        {
            // Hex-to-text conversion is delegated to cCryptoSys.HexToString; on any exception the
            // error is logged and null is returned.
            cCryptoSys objServer = new cCryptoSys();
            string strResult = null;
            try
            {
                strResult = objServer.HexToString(ref strKey);
            }
            catch (Exception objException)
            {
                WriteLog("Error in ConvertKeytoText() : " + objException.Message.ToString(), (int)rbManager.Log_Level.Log_Standard);
            }
            return (strResult);
        }

        /// <summary>
        /// A missing key returns the default, while a present but non-numeric value makes
        /// Convert.ToInt32 throw to the caller.
        /// </summary>
        public static int ReadInt(string sSection, string sKey, string sFile, int intDefaultValue)
        {
            int intValue = 0;
            string strVal = ReadString(sSection, sKey, sFile);
            if (strVal != null)
                intValue = Convert.ToInt32(strVal);
            else
                intValue = intDefaultValue;
            return intValue;
        }

        /// <summary>
        /// A missing key returns the default; otherwise the text must parse as a boolean, such as
        /// "True" or "false".
        /// </summary>
        public static bool ReadBool(string sSection, string sKey, string sFile, bool bDefaultValue)
        {
            bool bValue = bDefaultValue;
            string strVal = ReadString(sSection, sKey, sFile);
            if (strVal != null)
                bValue = Convert.ToBoolean(strVal);
            else
                bValue = bDefaultValue;
            return bValue;
        }

        /// <summary>
        /// Returns the remainder of the first line in the file that begins with sKey followed by
        /// "=", so "Port=21" with key "Port" gives "21". Returns null when no line matches or the
        /// file cannot be read.
        /// </summary>
        public static string ReadString(string sSection, string sKey, string sFile)
        {
            int intValue = 0;
            String strValue = null;
            String strLine = null;
            try
            {
                StreamReader objReader = new StreamReader(sFile);
                while (!objReader.EndOfStream)
                {
                    strLine = objReader.ReadLine();
                    if (strLine.StartsWith(sKey + "="))
                    {
                        // The value starts one character past the key, skipping the "=" sign.
                        intValue = sKey.Length + 1;
                        strValue = strLine.Substring(intValue, strLine.Length - intValue);
                        break;
                    }
                }
                objReader.Close();
            }
            catch (Exception ex)
            {
                WriteLog("Error in ReadString() : " + ex.Message.ToString(), (int)rbManager.Log_Level.Log_Standard);
                strValue = null;
            }

            return strValue;
        }

        // BMR : BUG ATG-177
        // Check whether the passed Registry Key value has unicode Characters (non-ascii). IF returns true, need to encrypt before decrypting.

        public static bool HasUnicodeChar(string strKey)
        {
            // Returns true at the first character whose code is above 125, so "abc" gives false
            // and any accented or other non-ASCII letter gives true. A null key raises an
            // exception that is logged, and the result is false.
            bool bHasChar = false;
            try
            {
                int charValue;
                char[] cAry = strKey.ToCharArray();

                for (int iCount = 0; iCount < cAry.Length; iCount++)
                {
                    char enCode = cAry[iCount];
                    charValue = (int)enCode;
                    if (charValue > 125)
                        return true;
                }
            }
            catch (Exception objException)
            {
                WriteLog("Error in HasUnicodeChar() : " + objException.Message.ToString(), (int)rbManager.Log_Level.Log_Standard);
            }
            return (bHasChar);
        }

        //Mod: MSC13-55 -05-02-2007
        //Added new params , sFullBasePath and sTempUnzipFile supply extra information to each file. We add these two new params and plus the return value when extraction fails
        public static bool DecompressFile(string strSource, string strDest, string sKey, ref string sTempUnzipFile, ref string sFullBasePath, ref string sDecompressError)
        {
            // Unzip fills the three ref strings; when it throws, the error text is logged together
            // with whatever sDecompressError holds, and false is returned.
            bool bDecompressed = false;
            cCryptoSys objServer = new cCryptoSys();
            try
            {
                bDecompressed = objServer.Unzip(strSource, strDest, sKey, ref sTempUnzipFile, ref sFullBasePath, ref sDecompressError);
            }
            catch (Exception objException)
            {
                WriteLog("Error in Decomrpessing File: " + strSource + " , Error: " + sDecompressError + " : " + objException.Message, (int)rbManager.Log_Level.Log_Standard);
            }
            return (bDecompressed);
        }

        /// <summary>
        /// Decrypts or copies EncryptFN into DestFN according to the method code, then confirms the
        /// output: with bRecursive the result must open as a zip archive, otherwise DestFN must
        /// exist.
        /// </summary>
        public static bool DecryptFile(string EncryptFN, string DestFN, string sKey, int iEncryptMethod, bool bTextKey, bool bRecursive)
        {
            FileInfo objFI;
            string strErr = null;
            bool bDecrypt = false;
            int intRet = 0;
            Int16 iNoofFasterMath = 0;
            string sDesKey = null;
            bool bFalseValue = true;
            bool bOK = false;
            try
            {
                objFI = new FileInfo(EncryptFN);
                // Empty input is copied as is, skipping decryption; a failed copy is only detected
                // by the existence check that follows.
                if (objFI.Length == 0)
                {
                    try
                    {
                        objFI.CopyTo(DestFN);
                        bOK = true;
                    }
                    catch (Exception ex)
                    {
                        ;
                    }
                    if (!(File.Exists(DestFN)))
                        WriteLog("*** Unable to copy zero-size file, FILE: " + EncryptFN, (int)Log_Level.Log_Standard);
                }
                else
                {
                    switch (iEncryptMethod)
                    {
                        case 0: // Standard DES
                            try
                            {
                                // A text key is padded to the method's length; otherwise the key
                                // is hex and is converted to raw text before use.
                                if (bTextKey)
                                    sKey = CheckandAddKeyLength(sKey, iEncryptMethod); //sKexHex
                                else
                                    sKey = LibServerObj.HexToString(ref sKey);
                                intRet = LibServerObj.DecryptFile(EncryptFN, DestFN, sKey, ref strErr);
                                // For this method a return code of 0 means success.
                                if (intRet == 0)
                                {
                                    bOK = true;
                                }
                                else
                                {
                                    bOK = false;
                                }
                            }
                            catch (Exception objException)
                            {
                                bOK = false;
                                WriteLog("Error in Decrypting file, File:" + EncryptFN + " Error=" + objException.Message, (int)Log_Level.Log_Standard);
                            }
                            break;
                        case 1: // No encryption
                            try
                            {

                                objFI.CopyTo(DestFN);
                                bOK = true;
                            }
                            catch (Exception objException)
                            {
                                WriteLog("Error in decrypting file, File:" + EncryptFN + " Error=" + objException.Message, (int)Log_Level.Log_Standard);
                            }
                            break;
                        default: // Newer, faster DES
                            // Codes 2 and above select a variant by offset, so method 2 passes 0,
                            // method 3 passes 1, and so on.
                            iNoofFasterMath = Convert.ToInt16(iEncryptMethod - 2);
                            if (bTextKey)
                            {
                                // Text keys are padded, then hex-encoded, because this call takes
                                // a hex key; a key given as hex is passed through unchanged.
                                sDesKey = CheckandAddKeyLength(sKey, iEncryptMethod);
                                sKey = LibServerObj.StringToHex(ref sDesKey);
                            }
                            else
                                sKey = sKey;

                            try
                            {
                                bDecrypt = LibServerObj.DecryptFile(ref iNoofFasterMath, ref EncryptFN, ref DestFN, ref bFalseValue, ref sKey, ref bFalseValue);
                                // This call reports success by returning false, so the result is
                                // inverted.
                                if (!bDecrypt)
                                {
                                    bOK = true;
                                }
                                else
                                {
                                    bOK = false;

                                }
                            }
                            catch (Exception objException)
                            {
                                bOK = false;
                                WriteLog("Error in Decrypting file, File:" + EncryptFN + " Error= " + objException.Message, (int)Log_Level.Log_Standard);
                            }
                            break;
                    }

                }
            }
            catch (Exception objException)
            {
                WriteLog("Error in Decrypting file, Error:" + objException.Message, (int)Log_Level.Log_Standard);
                // A failure outside the per-method handlers, such as a missing source file, ends
                // the method before any output check.
                return false;
            }
            if (bRecursive)
            {
                if (File.Exists(DestFN))
                {
                    try
                    {
                        // Opening the output as a zip archive is the success test here: a
                        // decrypted file that is not a readable archive counts as a failure,
                        // whatever the decryption step reported.
                        ZipArchive outArchive = new ZipArchive(new DiskFile(DestFN));
                        bOK = true;
                    }
                    catch (Exception Ex)
                    {
                        bOK = false;
                    }
                }
                else
                    bOK = false;

                return (bOK);
            }
            else
            {
                // Without the archive check, a missing output always fails, and an existing output
                // returns what the decryption step reported.
                if (!(File.Exists(DestFN)))
                {
                    WriteLog("Error in Decrypting file, Decrypted File doesn't Exist", (int)Log_Level.Log_Standard);
                    return false;
                }
                else
                    return (bOK);
            }
        }
        /// <summary>
        /// Decrypts a file into the sOutput string instead of onto disk; only methods 0 and 1 are
        /// handled, so any other code, or an empty file, returns false.
        /// </summary>
        public static bool DecryptFileinMemory(string EncryptFN, ref string sOutput, string sKey, int iEncryptMethod, bool bTextKey)
        {
            FileInfo objFI;
            string strErr = null;
            int intRet = 0;
            bool bOK = false;
            try
            {
                objFI = new FileInfo(EncryptFN);
                if (objFI.Length != 0)
                {
                    switch (iEncryptMethod)
                    {
                        case 0: // Standard DES
                            try
                            {
                                if (bTextKey)
                                    sKey = CheckandAddKeyLength(sKey, iEncryptMethod); //sKexHex
                                else
                                    sKey = LibServerObj.HexToString(ref sKey);
                                // On success the decrypted text is placed in sOutput; a nonzero
                                // return code is logged and treated as failure.
                                intRet = LibServerObj.carrickDecryptDES_Str(EncryptFN, ref sOutput, sKey, 1);
                                if (intRet == 0)
                                {
                                    bOK = true;
                                }
                                else
                                {
                                    bOK = false;
                                    WriteLog("*** Decryption failed - Error Code: " + intRet.ToString() + " Error: " + strErr, (int)Log_Level.Log_Standard);
                                }
                            }
                            catch (Exception objException)
                            {
                                bOK = false;
                                WriteLog("Error in Decrypting file, File:" + EncryptFN + " Error=" + objException.Message, (int)Log_Level.Log_Standard);
                            }
                            break;
                        case 1: // No encryption
                            try
                            {
                                // For unencrypted input this reports success without reading the
                                // file, so sOutput keeps whatever value the caller passed in.
                                bOK = true;
                            }
                            catch (Exception objException)
                            {
                                bOK = false;
                                WriteLog("Error in decrypting file, File:" + EncryptFN + " Error=" + objException.Message, (int)Log_Level.Log_Standard);
                            }
                            break;
                    }

                }
            }
            catch (Exception objException)
            {
                WriteLog("Error in Decrypting file, Error:" + objException.Message, (int)Log_Level.Log_Standard);
            }
            return bOK;


        }

        /// <summary>
        /// Pads a key with the character in the literal below until it reaches the length required
        /// by its method code; longer keys are not cut.
        /// </summary>
        public static string CheckandAddKeyLength(string strKey, int intType)
        {
            int intLen = 0;
            string strDesKey;
            strDesKey = strKey;
            try
            {
                switch (intType)
                {
                    // Method codes map to lengths: 0 and 2 need 8, 5 needs 16, 3 and 6 need 24,
                    // and 7 needs 32. Any other code leaves the key as given.
                    case 0:
                        intLen = 8;
                        break;
                    case 2:
                        intLen = 8;
                        break;
                    case 3:
                        intLen = 24;
                        break;
                    case 5:
                        intLen = 16;
                        break;
                    case 6:
                        intLen = 24;
                        break;
                    case 7:
                        intLen = 32;
                        break;
                }
                if (intLen > 0)
                {
                    // For example, "abc" with type 0 gets five padding characters, giving a length
                    // of 8.
                    while (strDesKey.Length < intLen)
                    {
                        strDesKey = strDesKey + (char)('Û');
                    }
                }
            }
            catch (Exception e)
            {
                WriteLog("Error in CheckandAddKeyLength()..." + e.Message.ToString(), (int)Log_Level.Log_Standard);
            }
            return (strDesKey);
        }
        #region SQL_Restore
        /// <summary>
        /// Restores a SQL Server database from a base backup file and an optional patch file
        /// through SQLBackupAgent, returning true only when the agent reports success.
        /// </summary>
        public bool RestoreDatabase(string sBaseDBPath, string sPatchDBPath, string sDBServer, string sDBDatabase, string sDBUser, string sDBPass, string sSQLdataFile)
        {
            //Function to call COm and perform a restore
            ADODB.Connection objConnection = new ADODB.Connection();
            SQLBackupAgent.SQLBackupClass objSQLUtil = new SQLBackupAgent.SQLBackupClass();
            bool restored = false;
            string sConnectionString = null;
            string sInstance = sDBDatabase;
            string strPath = "";
            string strRedirectPath = "";
            Array oArray;
            object o = null;
            bool isOK = false;
            ArrayList objList = new System.Collections.ArrayList();
            // The base backup always comes first, and the patch follows only when a patch path is
            // given.
            objList.Add(sBaseDBPath);
            if (sPatchDBPath != "")
                objList.Add(sPatchDBPath);

            string strSQLbakFile = null;
            // The file used to find the default data location, and deleted after a successful
            // restore, is the patch when present, otherwise the base.
            if (sPatchDBPath == "")
                strSQLbakFile = objList[0].ToString();
            else
                strSQLbakFile = sPatchDBPath;

            try
            {
                // A connection created a few lines above is never open yet, so this path sets the
                // OLE DB provider.
                if (System.Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == objConnection.State)
                {
                    // If open call close instead of setting up the ConnectionString property again
                    objConnection.Close();
                }
                else
                {
                    // Initialize ADO
                    objConnection.Provider = "SQLOLEDB.1";
                }

                // Windows authentication is used only when both user and password are empty or
                // null; otherwise both are placed in the connection string.
                if (((sDBUser == null) || (sDBUser == "")) && ((sDBPass == null) || (sDBPass == "")))
                {
                    objConnection.ConnectionString = "Server=" + sDBServer + ";Trusted_Connection=yes;";
                    sConnectionString = "Server=" + sDBServer + ";Trusted_Connection=yes;";
                }
                else
                {

                    objConnection.ConnectionString =
                        "Server=" + sDBServer + "; Uid =" + sDBUser + "; Pwd =" + sDBPass + ";";

                    sConnectionString = "Server=" + sDBServer + "; Uid =" + sDBUser + "; Pwd =" + sDBPass + ";";

                }

                objConnection.CursorLocation = CursorLocationEnum.adUseClient;


                RegistryKey localKey = Registry.LocalMachine;
                RegistryKey objRegistry = localKey.OpenSubKey("Software\\FennoVik, Inc.\\Remote Backup\\Plugins\\SQL Server");
                //MSC12-32: Bug 10,882

                int intTimeout = 0;
                // A missing plugin key, a missing value or a non-numeric value all leave the
                // command timeout at 0.
                try
                {
                    o = objRegistry.GetValue("Timeout");
                    intTimeout = Convert.ToInt32(o);
                }
                catch (System.Exception objException)
                {
                    intTimeout = 0;
                }
                objConnection.CommandTimeout = intTimeout;

                objConnection.Open(sConnectionString, sDBUser, sDBPass, 0);
                if (System.Convert.ToInt32(ADODB.ObjectStateEnum.adStateOpen) == objConnection.State)
                {

                    objSQLUtil.ADO_SQLConnection = objConnection;
                    strPath = objSQLUtil.GetDbDefaultLocation(strSQLbakFile);
                    // A caller-supplied data file location takes priority over the location the
                    // agent derives from the backup file.
                    if (sSQLdataFile != null && sSQLdataFile != "") strPath = sSQLdataFile;

                    if (Restore.UIControls.Manager.bsDRLog == true)
                    {
                        WriteLog("sSQLOrgPath : " + strPath, (int)Log_Level.Log_Standard);

                    }
                    string strRedirectFullPath = null;
                    // Paths of three characters or fewer, such as "C:\", give no root and are
                    // always sent to the redirect lookup below.
                    if (strPath.Length > 3) strRedirectFullPath = Path.GetPathRoot(strPath);
                    // When the target drive is missing, the location is looked up in order: the
                    // plugin's RedirectSQLLocation value, then the named instance's Setup SQLPath,
                    // then the default instance's Setup SQLPath. Each step is used only when the
                    // previous one is empty or points at a missing drive.
                    if ((strRedirectFullPath == null) || (!(Directory.Exists(strRedirectFullPath))))
                    {
                        isOK = false;
                        try
                        {
                            o = objRegistry.GetValue("RedirectSQLLocation");
                            strRedirectPath = System.Convert.ToString(o);
                        }
                        catch (System.Exception objException)
                        {
                            strRedirectPath = "";
                        }
                        try
                        {
                            if (strRedirectPath != "")
                                isOK = true;

                            if (isOK)
                            {
                                // The first three characters are taken as the drive root, such as
                                // "D:\", and only that root is checked for existence.
                                if (!(Directory.Exists(strRedirectPath.Substring(0, 3))))
                                {

                                    objRegistry = localKey.OpenSubKey("Software\\Microsoft\\Microsoft SQL Server\\" + sDBServer + "\\Setup");
                                    o = objRegistry.GetValue("SQLPath");
                                    strRedirectPath = System.Convert.ToString(o);
                                }
                            }
                            else
                            {
                                objRegistry = localKey.OpenSubKey("Software\\Microsoft\\Microsoft SQL Server\\" + sDBServer + "\\Setup");
                                o = objRegistry.GetValue("SQLPath");
                                strRedirectPath = System.Convert.ToString(o);
                            }



                        }
                        catch (System.Exception objException)
                        {
                            strRedirectPath = "";
                        }

                        // Second pass: an empty result or a missing drive falls back to the
                        // default instance's setup key, and that value is cleared if its drive is
                        // missing too.
                        isOK = false;
                        try
                        {
                            if (strRedirectPath != "")
                                isOK = true;

                            if (isOK)
                            {
                                if (!(Directory.Exists(strRedirectPath.Substring(0, 3))))
                                {
                                    objRegistry = localKey.OpenSubKey("Software\\Microsoft\\MSSQLServer\\Setup");
                                    o = objRegistry.GetValue("SQLPath");
                                    strRedirectPath = System.Convert.ToString(o);
                                    if (!(Directory.Exists(strRedirectPath.Substring(0, 3))))
                                        strRedirectPath = "";
                                }
                            }
                            else
                            {
                                objRegistry = localKey.OpenSubKey("Software\\Microsoft\\MSSQLServer\\Setup");
                                o = objRegistry.GetValue("SQLPath");
                                strRedirectPath = System.Convert.ToString(o);
                                if (!(Directory.Exists(strRedirectPath.Substring(0, 3))))
                                    strRedirectPath = "";
                            }


                        }
                        catch (System.Exception objException)
                        {
                            strRedirectPath = "";
                        }

                        // An empty result here leads to the failure branch that asks for the
                        // redirect registry value.
                        strPath = strRedirectPath;
                    }

                    if (strPath != "")
                    {
                        if (sPatchDBPath != "")
                        {
                            // The agent's array is filled from index 1, leaving index 0 empty:
                            // base and patch go at 1 and 2, or a single file goes at 1.
                            oArray = new string[3];
                            for (int i = 0; i < objList.Count; i++)
                            {
                                oArray.SetValue(objList[i].ToString(), (i + 1));
                            }
                        }
                        else
                        {
                            oArray = new string[2];
                            oArray.SetValue(strSQLbakFile, 1);
                        }
                        restored = objSQLUtil.RestoreBackupSet(sInstance, strPath, ref oArray);
                        if (restored == true)
                        {
                            // After a successful restore the backup file chosen above is deleted
                            // from disk.
                            if (File.Exists(strSQLbakFile)) File.Delete(strSQLbakFile);
                            WriteLog("SQL Server Restore success. Database: " + sInstance + " Check SessionLog for more information.", (int)Log_Level.Log_Standard);
                            return restored;
                        }
                        else
                        {
                            WriteLog("SQL Server Restore Failed. Database: " + sInstance + " Check SessionLog for more information.", (int)Log_Level.Log_Standard);
                            return false;
                        }
                    }
                    else
                    {
                        WriteLog("SQL Server Restore Failed. Database: " + sInstance + " Data File Location is null, Please create a Registry Key RedirectSQLLocation in Software\\FennoVik, Inc.\\Remote Backup\\Plugins\\SQL Server and set this key to a valid path.", (int)Log_Level.Log_Standard);
                        return false;
                    }
                }
                else
                {
                    WriteLog("SQL Server Connection not established, make sure SQL Server is Running.", (int)Log_Level.Log_Standard);
                    return false;
                }
            }
            catch (System.Exception objException)
            {
                WriteLog("Error in restoring SQL Databases, File: rbbackup , Error: " + objException.Message, (int)Log_Level.Log_Standard);
                return false;
            }

        }
        #endregion
    }
}
