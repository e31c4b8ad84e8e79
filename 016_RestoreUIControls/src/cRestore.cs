/*
 * Stores the state of one file in a restore as a plain data object: it has no logic beyond storing
 * fields and summing two progress totals. Its fields fall into three sets: the main file, a base
 * file whose names carry a b prefix, and patch details. AddFileInfo or the full constructor fills
 * the main and patch sets, AddBaseInfo fills the base set, and ClearVariables empties all three so
 * the instance can be reused. Status, progress, dependent-file, local and cloud fields are written
 * from outside through their properties. PluginItem carries a plugin file name, its backup type
 * and two restore flags.
 */
using System;

namespace Restore.UIControls
{
    public class cRestore
    {
        //RealRestore flag
        bool bRealRestore;

        //main file = 0
        #region "Members type 0"
        private System.DateTime vDateStamp;
		private long lRcdID;
		private long lngSNID;
		private string strExt;
		private string strFN;
		private string strAttrib;
		private int intStoreMethod;
		private string strStoreName;
		private int intEncryptMethod;
		private string strSubfolder;
		private string strFile;
        private double dblOrigSize;
        private double dblPrepSize;

        private string strFullPFolder;
        private bool blngPathID;
        /// <summary>
        /// Backs PatchType. Despite the b prefix, the main-file path (AddFileInfo and the full
        /// constructor) sets it, and AddBaseInfo never touches it.
        /// </summary>
        private long bPatchType;

        #endregion

        #region "Members type 1"
        //patch = 1
		private System.DateTime bvDateStamp;
		/// <summary>
		/// The base set, from here to bstrSubFolder, is written only by AddBaseInfo, ClearVariables
		/// and the b-prefixed properties.
		/// </summary>
		private long blRcdID;
		private long blngSNID;
		private string bstrExt;
		private string bstrFN;
		private string bstrAttrib;
		private int bintStoreMethod;
		private string bstrStoreName;
		private int bintEncryptMethod;
		private string bstrSubFolder;
		#endregion

        #region "Members type 2"
        /// <summary>
        /// AddBaseInfo sets blBaseExists, while AddFileInfo sets blPatchExists, so the two flags
        /// come from different fill calls.
        /// </summary>
        private bool blBaseExists;
        private bool blPatchExists;
        private string strPatchName;
        private string strBasePatchName;
        /// <summary>
        /// The base-file sizes come from AddBaseInfo's size arguments and are kept apart from
        /// dblOrigSize and dblPrepSize of the main file.
        /// </summary>
        private double bdblOrigSize;
        private double bdblPrepSize;
        #endregion

        private string strDepFolder;

        /// <summary>
        /// Holds another whole cRestore record by reference. It stays null until DependentFullFile
        /// is assigned, and ClearVariables leaves it and the other dependent-file fields as they
        /// are.
        /// </summary>
        private cRestore cDepFullFile;
        private bool bHasDependentFile;
        private bool bDependentFileExists;
        private string sDependentFilename;

        private bool bLocalFile;
        private bool bBaseLocalFile;
        /// <summary>
        /// Starts as an empty string, not null, so LocalPath reads as "" on a new instance until a
        /// caller assigns something else.
        /// </summary>
        private string sLocalPath = "";

        private bool bCSFile;
        private bool bBaseCSFile;
        /// <summary>
        /// Like sLocalPath, this starts as "", so CloudPath is never null unless a caller sets it
        /// to null.
        /// </summary>
        private string sCloudPath = "";

        private string sNTFSFileName = "";

        private string mstrPlugin;

        private cRestore cBRest;

        private string strModule;
        private string strbModule;

        private int intStatus;
        private int intPriority;
        private string sSubStatus;

        /// <summary>
        /// Download and extract progress are tracked separately for the main and base files, and
        /// TotalDownload and TotalExtract add each pair together.
        /// </summary>
        private double dblDownloadCompleted;
        private double bdblDownloadCompleted;
        private double dblExtractCompleted;
        private double bdblExtractCompleted;

        private bool bExtractinProgress;

        private string sSQLInstance;
        private string sSQLUser;
        private string sSQLPass;

        private string sExchItem;

        private int intHasFullInformation;

        /// <summary>
        /// The retry count starts at 0 and the stop flag at false. No method in this class changes
        /// them, and ClearVariables keeps their current values.
        /// </summary>
        private int intDownloadRetryCount = 0;
        private bool bStopDownload = false;

        //Cloud Nas file information
        private string sRootNode;
        private string sFilePath;


        /// <summary>
        /// Sets only the restore flag. Every other field keeps its default: numbers are 0, dates
        /// are DateTime.MinValue, and strings are null except the three that start as "".
        /// </summary>
        public cRestore()
        {
            bRealRestore = true;
            strFN = null;
        }

        /// <summary>
        /// Fills the main-file and patch fields with the same assignments as AddFileInfo and marks
        /// the record as a real restore. The base set stays at its defaults until AddBaseInfo is
        /// called.
        /// </summary>
        public cRestore(long lRcdID, string sFileName, string sExt, string sSubFolder, long lSNID,  System.DateTime vDtStamp, string sAttributes, string sKey, int iStoreMethod, string sStoreName, int iEncryptMethod, string strPlugin, string sFile,double dblSize,double dblPSize, long nPatchType, string strPatchName, bool bolPatchExists, string strBasePatchName)
        {
            RcdID = lRcdID;
            FileName = sFileName;
            Ext = sExt;
            SNID = lSNID;
            Attrib = sAttributes;
            StoreMethod = iStoreMethod;
            vDateStamp = vDtStamp;
            StoreName = sStoreName;
            EncryptMethod = iEncryptMethod;
            SubFolder = sSubFolder;
            PlugIn = strPlugin;
            File = sFile;
            dblOrigSize = dblSize;
            dblPrepSize = dblPSize;
            PatchType = nPatchType;
            PatchName = strPatchName;
            bPatchExists = bolPatchExists;
            BasePatchName = strBasePatchName;
            bRealRestore = true;
        }

        /// <summary>
        /// Builds an empty record whose RealRestore is the given value. A later AddFileInfo call
        /// sets that flag back to true whatever was passed here.
        /// </summary>
        public cRestore(bool rRestore)
        {
            bRealRestore = rRestore;
        }

        /// <summary>
        /// Overwrites the main-file and patch fields of an existing instance, matching the full
        /// constructor, so a cleared or bool-built record can be reused. The base fields are left
        /// as they are.
        /// </summary>
        public void AddFileInfo(long lRcdID, string sFileName, string sExt, string sSubFolder, long lSNID, System.DateTime vDtStamp, string sAttributes, string sKey, int iStoreMethod, string sStoreName, int iEncryptMethod, string strPlugin, string sFile, double dblSize, double dblPSize, long nPatchType, string strPatchName, bool bolPatchExists, string strBasePatchName)
        {
            RcdID = lRcdID;
            FileName = sFileName;
            Ext = sExt;
            SNID = lSNID;
            Attrib = sAttributes;
            StoreMethod = iStoreMethod;
            vDateStamp = vDtStamp;
            StoreName = sStoreName;
            EncryptMethod = iEncryptMethod;
            SubFolder = sSubFolder;
            PlugIn = strPlugin;
            File = sFile;
            dblOrigSize = dblSize;
            dblPrepSize = dblPSize;
            PatchType = nPatchType;
            PatchName = strPatchName;
            bPatchExists = bolPatchExists;
            BasePatchName = strBasePatchName;
            bRealRestore = true;
        }



        /// <summary>
        /// Fills the base set, its sizes and the base-exists flag. RealRestore, PatchType and all
        /// main-file fields are left unchanged, so it can be called before or after AddFileInfo.
        /// </summary>
        public void AddBaseInfo(long blRcdID, string bsFileName, string bsExt, string bsSubFolder, long blSNID, System.DateTime bvDtStamp, string bsAttributes, string bsKey, int biStoreMethod, string bsStoreName, int biEncryptMethod, double bdblSize, double bdblPSize, bool bBaseExists)
        {
            bRcdID = blRcdID;
            bFileName = bsFileName;
            bExt = bsExt;
            bSNID = blSNID;
            bvDateStamp = bvDtStamp;
            bAttrib = bsAttributes;
            bStoreMethod = biStoreMethod;
            bStoreName = bsStoreName;
            bEncryptMethod = biEncryptMethod;
            bSubFolder = bsSubFolder;
            bDateStamp = bvDateStamp;
            bdblOrigSize = bdblSize;
            bdblPrepSize = bdblPSize;
            blBaseExists = bBaseExists;
        }

        /// <summary>
        /// Resets the main, base and patch fields, plus FullPFolder and bPathID. Module, Status,
        /// SubStatus, Priority, all progress values, SQL and Exchange fields, HasFullInformation,
        /// the node paths, retry state, dependent-file data and the local and cloud settings all
        /// survive. Both date stamps become the time of the call rather than DateTime.MinValue, so
        /// a cleared record differs from a freshly built one.
        /// </summary>
        public void ClearVariables()
        {
            RcdID = 0;
            FileName = null;
            Ext = null;
            SNID = 0;
            Attrib = null;
            StoreMethod = 0;
            vDateStamp = System.DateTime.Now;
            StoreName = null;
            EncryptMethod = 0;
            SubFolder = null;
            PlugIn = null;
            File = null;
            dblOrigSize = 0;
            dblPrepSize = 0;
            PatchType = 0;
            PatchName = null;
            bPatchExists = false;
            BasePatchName = null;
            // Unlike any constructor default, a cleared record reports RealRestore false until
            // AddFileInfo runs again.
            bRealRestore = false;
            bRcdID = 0;
            bFileName = null;
            bExt = null;
            bSNID = 0;
            bvDateStamp = System.DateTime.Now;
            bAttrib = null;
            bStoreMethod = 0;
            bStoreName = null;
            bEncryptMethod = 0;
            bSubFolder = null; 
            bDateStamp = System.DateTime.Now;
            bdblOrigSize = 0;
            bdblPrepSize = 0;
            blBaseExists = false;
            bPathID = false;
            FullPFolder = null;
            PatchName = null;
        }

		#region "Properties type 0"
        public long RcdID
        {
            get { return lRcdID; }
            set { lRcdID = value; }
        }
        public string SubFolder
        {
            get { return strSubfolder; }
            set { strSubfolder = value; }
        }
        public int EncryptMethod
        {
            get { return intEncryptMethod; }
            set { intEncryptMethod = value; }
        }

		public string StoreName
		{
			get { return strStoreName; }
			set { strStoreName = value; }
		}
		public int StoreMethod
		{
			get { return intStoreMethod; }
			set { intStoreMethod = value; }
		}
		public System.DateTime DateStamp
		{
			get { return vDateStamp; }
			set { vDateStamp = value; }
		}
		public long SNID
		{
			get { return lngSNID; }
			set { lngSNID = value; }
		}
		public string Ext
		{
			get { return strExt; }
			set { strExt = value; }
		}
		public string Attrib
		{
			get { return strAttrib; }
			set { strAttrib = value; }
		}
		public string FileName
		{
			get { return strFN; }
			set { strFN = value; }
		}
		public string File
		{
			get { return strFile; }
			set { strFile = value; }
		}

        public double OrigSize
        {
            get { return dblOrigSize; }
            set { dblOrigSize = value; }
        }

        public double PrepSize
        {
            get { return dblPrepSize; }
            set { dblPrepSize = value; }
        }
        public int Priority
        {
            get { return intPriority; }
            set { intPriority = value; }
        }
		#endregion

        #region "Properties type 1"
		public long bRcdID
		{
			get { return blRcdID; }
			set { blRcdID = value; }
		}
        public string bSubFolder
        {
            get { return bstrSubFolder; }
            set { bstrSubFolder = value; }
        }
        public int bEncryptMethod
		{
			get { return bintEncryptMethod; }
			set { bintEncryptMethod = value; }
		}
		public string bStoreName
		{
			get { return bstrStoreName; }
			set { bstrStoreName = value; }
		}
		public int bStoreMethod
		{
			get { return bintStoreMethod; }
			set { bintStoreMethod = value; }
		}
		public System.DateTime bDateStamp
		{
			get { return bvDateStamp; }
			set { bvDateStamp = value; }
		}
		public long bSNID
		{
			get { return blngSNID; }
			set { blngSNID = value; }
		}
		public string bExt
		{
			get { return bstrExt; }
			set { bstrExt = value; }
		}
		public string bAttrib
		{
			get { return bstrAttrib; }
			set { bstrAttrib = value; }
		}
		public string bFileName
		{
			get { return bstrFN; }
			set { bstrFN = value; }
		}
        /// <summary>
        /// This sits among the base-set properties, but its value is supplied by the main-file fill
        /// methods.
        /// </summary>
        public long PatchType
        {
            get { return bPatchType; }
            set { bPatchType = value; }
        }
        #endregion

        #region "Properties type 2"

        public bool bPatchExists
        {
            get { return blPatchExists; }
            set { blPatchExists = value; }
        }

        public bool bBaseExists
        {
            get { return blBaseExists; }
            set { blBaseExists = value; }
        }
        public string PatchName
        {
            get { return strPatchName; }
            set { strPatchName = value; }
        }
        public string DependentFolder
        {
            get { return strDepFolder; }
            set { strDepFolder = value; }
        }
        public string BasePatchName
        {
            get { return strBasePatchName; }
            set { strBasePatchName = value; }
        }
        public double bOrigSize
        {
            get { return bdblOrigSize; }
            set { bdblOrigSize = value; }
        }
        public double bPrepSize
        {
            get { return bdblPrepSize; }
            set { bdblPrepSize = value; }
        }
        #endregion

        public string PlugIn
        {
            get { return mstrPlugin; }
            set { mstrPlugin = value; }
        }

        public bool RealRestore
        {
            get { return bRealRestore; }
            set { bRealRestore = value; }
        }

        public string Module
        {
            get { return strModule; }
            set { strModule = value; }
        }

        public int Status
        {
            get { return intStatus; }
            set { intStatus = value; }
        }

        public string SubStatus
        {
            get { return sSubStatus; }
            set { sSubStatus = value; }
        }

        public double DownloadCompleted
        {
            get { return dblDownloadCompleted; }
            set { dblDownloadCompleted = value; }
        }

        public double bDownloadCompleted
        {
            get { return bdblDownloadCompleted; }
            set { bdblDownloadCompleted = value; }
        }

        /// <summary>
        /// Read-only sum of the main and base download progress; for example, 40 for the main file
        /// plus 25 for the base gives 65. Nothing here keeps the total within any range.
        /// </summary>
        public double TotalDownload
        {
            get
            {
                return (dblDownloadCompleted + bdblDownloadCompleted);
            }
        }

        public double ExtractCompleted
        {
            get { return dblExtractCompleted; }
            set { dblExtractCompleted = value; }
        }

        public double bExtractCompleted
        {
            get { return bdblExtractCompleted; }
            set { bdblExtractCompleted = value; }
        }

        /// <summary>
        /// Adds extract progress the same way: 30 for the main file plus 0 for the base gives 30.
        /// </summary>
        public double TotalExtract
        {
            get { return (dblExtractCompleted + bdblExtractCompleted); }
        }

        public bool ExtractinProgress
        {
            get { return bExtractinProgress; }
            set { bExtractinProgress = value; }
        }

        public string SQLInstance
        {
            get { return sSQLInstance; }
            set { sSQLInstance = value; }
        }
        public string SQLUser
        {
            get { return sSQLUser; }
            set { sSQLUser = value; }
        }
        public string SQLPass
        {
            get { return sSQLPass; }
            set { sSQLPass = value; }
        }

        public string ExchangeItem
        {
            get { return sExchItem; }
            set { sExchItem = value; }
        }

        /// <summary>
        /// ClearVariables sets this to null, and no method in this class sets it otherwise.
        /// </summary>
        public string FullPFolder
        {
            get { return strFullPFolder; }
            set { strFullPFolder = value; }
        }

        /// <summary>
        /// Like FullPFolder, this is reset to false by ClearVariables and is otherwise written only
        /// through this setter.
        /// </summary>
        public bool bPathID
        {
            get { return blngPathID; }
            set { blngPathID = value; }
        }

        public int HasFullInformation
        {
            get { return intHasFullInformation; }
            set { intHasFullInformation = value; }
        }

        //Cloud Nas file information
        public string RootNode
        {
            get { return sRootNode; }
            set { sRootNode = value; }
        }

        public string FileNode
        {
            get { return sFilePath; }
            set { sFilePath = value; }
        }

        /// <summary>
        /// A plain counter: nothing in this class increments it, caps it, or resets it on
        /// ClearVariables.
        /// </summary>
        public int DownloadRetryCount
        {
            get { return intDownloadRetryCount; }
            set { intDownloadRetryCount = value; }
        }
        public bool StopDownload
        {
            get { return bStopDownload; }
            set { bStopDownload = value; }
        }

        /// <summary>
        /// The nested record is stored by reference. Nothing here syncs HasDependentFile,
        /// DependentFileExists or DependentFilename with it, so callers must keep those in step.
        /// </summary>
        public cRestore DependentFullFile
        {
            get { return cDepFullFile; }
            set { cDepFullFile = value; }
        }

        public bool HasDependentFile
        {
            get { return bHasDependentFile; }
            set { bHasDependentFile = value; }
        }

        public bool DependentFileExists
        {
            get { return bDependentFileExists; }
            set { bDependentFileExists = value; }
        }

        public string DependentFilename
        {
            get { return sDependentFilename; }
            set { sDependentFilename = value; }
        }

        public bool LocalFile
        {
            get { return bLocalFile; }
            set { bLocalFile = value; }
        }

        public bool BaseLocalFile
        {
            get { return bBaseLocalFile; }
            set { bBaseLocalFile = value; }
        }

        public string LocalPath
        {
            get { return sLocalPath; }
            set { sLocalPath = value; }
        }

        public bool CSFile
        {
            get { return bCSFile; }
            set { bCSFile = value; }
        }

        public bool BaseCSFile
        {
            get { return bBaseCSFile; }
            set { bBaseCSFile = value; }
        }

        public string CloudPath
        {
            get { return sCloudPath; }
            set { sCloudPath = value; }
        }
    }

    /// <summary>
    /// Describes one plugin file. The constructor sets every field except Folder, which stays null
    /// until its setter is used.
    /// </summary>
    public class PluginItem
    {
        private string sFilename;
        private string sFolder;
        private string sBackupType;
        private bool bComponentMode;
        private bool bHasMoreRestore;

        public PluginItem(string strFilename, string strBackupType, bool bMoreRestore, bool bCompMode)
        {
            sFilename = strFilename;
            sBackupType = strBackupType;
            bHasMoreRestore = bMoreRestore;
            bComponentMode = bCompMode;
        }



        public string Filename
        {
            get { return sFilename; }
            set { sFilename = value; }
        }

        public string Folder
        {
            get { return sFolder; }
            set { sFolder = value; }
        }

        public string BackupType
        {
            get { return sBackupType; }
            set { sBackupType = value; }
        }

        public bool ComponentMode
        {
            get { return bComponentMode; }
            set { bComponentMode = value; }
        }

        public bool HasMoreRestore
        {
            get { return bHasMoreRestore; }
            set { bHasMoreRestore = value; }
        }

    }
}
