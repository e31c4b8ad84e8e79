using System;
using System.Collections;
using Alphaleonis.Win32.Vss;
using System.Threading;
using System.IO;
using Alphaleonis.Win32.Filesystem;

namespace VssLibrary
{
    public class Session : MarshalByRefObject
    {
        #region Member Variable Declarations
        private string sErrorMsg;
        private string strFullBackupStamp;
        private bool bDiffIntegrityFailed;
        private bool bIntegrityFailed;
        private string backup_root;
        private string strBackupType;
        private string strWriterId;
        private string strExposePath;
        private string[] strIncrFileSpec;
        private ArrayList arrRestList = new ArrayList();
        private string strBackupStamp;
        private bool _backupSucess;

        private Thread backupThread;
        private bool bCancelBackup;

        #endregion

        #region Constructor

        public Session()
        {

        }

        #endregion

        #region Public Methods

        public bool CheckAvailability(string strWriterId)
        {
            bool bAvailable = false;
            try
            {
                IVssBackupComponents backupAgent = InitializeVSSAgent();
                if (backupAgent != null)
                {
                    using (IVssAsync vssResult = backupAgent.GatherWriterMetadata())
                        vssResult.Wait();
                    var writersMD = backupAgent.WriterMetadata;
                    foreach (IVssExamineWriterMetadata wmd in writersMD)
                    {
                        if (wmd.WriterId.ToString() == strWriterId)
                        {
                            bAvailable = true;
                            break;
                        }
                    }
                    backupAgent.FreeWriterMetadata();
                }
                return bAvailable;
            }
            catch (Exception exp)
            {
                throw new Exception("Error in Checking for VSS Writer, Error: " + exp.Message);
            }
        }
        public IVssBackupComponents InitializeVSSAgent()
        {
            try
            {
                IVssImplementation vssImplementation = VssUtils.LoadImplementation(AppDomain.CurrentDomain);
                IVssBackupComponents backupAgent = vssImplementation.CreateVssBackupComponents();
                backupAgent.InitializeForBackup(null);
                return backupAgent;
            }
            catch (Exception exp)
            {
                throw new Exception("Error in initialize VSSBackupAgent, the application might be missing one of its dependent assemblies. Error: " + exp.Message);
            }
        }
        public string GetSessionError()
        {
            string Result = sErrorMsg;
            sErrorMsg = null;
            try
            {
                System.IO.File.AppendAllText(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExchangeVssError.txt"),"\r\n " + Result);
            }
            catch (Exception)
            {
            }
            return Result;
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
        public bool IntegrityCheckFailed
        {
            get
            {
                return bIntegrityFailed;
            }
        }
        #endregion
        public void PerformBackup(string sbackup_root, string sBackupType, string sWriterId, string sExposePath, string sIncrFileSpec, string sBackupStamp)
        {
            backup_root = sbackup_root;
            strBackupType = sBackupType;
            strWriterId = sWriterId;
            strExposePath = sExposePath;
            strIncrFileSpec = sIncrFileSpec.Split(';');
            strBackupStamp = sBackupStamp;
            bCancelBackup = false;
            _backupSucess = false;
            bIntegrityFailed = false;
            bDiffIntegrityFailed = false;
            backupThread = new Thread(StartBackup);
            backupThread.IsBackground = true;
            backupThread.Start();
        }
        public void StartBackup()
        {
            bool bResult = false;
            string sBackupFile = null;
            string sSourceFile = null;
           
            string[] vssFiles;
           
            try
            {
                if (!(System.IO.Directory.Exists(backup_root)))
                {
                    System.IO.Directory.CreateDirectory(backup_root);
                }
            }
            catch (Exception exp)
            {
                sErrorMsg = "Error in accessing/creating destination location, Error: " + exp.Message + ". Folder: " + backup_root;
                _backupSucess = false;
                return;
            }
            using (VssBackup vssbkp = new VssBackup(strBackupType))
            {
                vssbkp.AddBackupWriters(strWriterId);
                foreach (string strIF in strIncrFileSpec)
                {
                    if (strIF != null && strIF != "")
                    {
                        vssbkp.AddIncrFileSpecs(strIF);
                    }
                }
                vssbkp.ExposePath = strExposePath;
                vssbkp.BackupRoot = backup_root;
                vssbkp.SetBackupType(strBackupType);
                vssbkp.FullBackupStamp = strBackupStamp;
                try
                {
                    if (bCancelBackup)
                        throw (new Exception("Backup cancelled."));
                    vssbkp.Setup();
                    if (bCancelBackup)
                        throw (new Exception("Backup cancelled."));
                    foreach (VssBackupFileSpecs spec in vssbkp.BackupCollectionList)
                    {
                        sBackupFile = vssbkp.GetExposedSnapshotPath(spec.BackupDir, spec.BackupVolume);
                        vssFiles = Alphaleonis.Win32.Filesystem.Directory.GetFiles(sBackupFile, spec.BackupFileSpec);
                        foreach (string file in vssFiles)
                        {
                            sSourceFile = System.IO.Path.Combine(backup_root, System.IO.Path.GetFileName(file));
                            Alphaleonis.Win32.Filesystem.File.Copy(file, sSourceFile, true);
                            if (bCancelBackup)
                                throw (new Exception("Backup cancelled."));
                        }
                    }
                    if (vssbkp.IntegrityCheck(backup_root))
                    {
                        if (bCancelBackup)
                            throw (new Exception("Backup cancelled."));
                        vssbkp.BackupSucceeded = true;
                        bResult = true;
                        if (strBackupType.ToLower() == "full")
                        {
                            strFullBackupStamp = vssbkp.FullBackupStamp;
                        }
                    }
                    else
                    {
                        bDiffIntegrityFailed = vssbkp.DifferentialCheckFailed;
                        vssbkp.BackupSucceeded = false;
                        bResult = false;
                        sErrorMsg = vssbkp.IntergrityFailedMessages;
                        bIntegrityFailed = vssbkp.IntegrityFailed;
                    }
                }
                catch (Exception exp)
                {
                    sErrorMsg = exp.Message;
                    vssbkp.BackupSucceeded = false;
                    bResult = false;
                    bDiffIntegrityFailed = vssbkp.DifferentialCheckFailed;
                }
            }
            _backupSucess = bResult;
        }
        public bool isBackupRunning
        {
            get
            {
                return backupThreadState();
            }
        }
        public bool BackupSuccess
        {
            get
            {
                return _backupSucess;
            }
        }
        public void CancelBackup()
        {
            if (backupThreadState())
            {
                bCancelBackup = true;
            }
        }

        private bool backupThreadState()
        {
            bool bResult = false;
            //if there is no backup thread running return false
            if (backupThread == null)
            {
                return false;
            }

            //if the thread is stopped or unstarted return false
            if ((backupThread.ThreadState & (System.Threading.ThreadState.Unstarted | System.Threading.ThreadState.Stopped)) != 0)
            {
                bResult = false;
            }

            //if the thread is alive return true
            if (backupThread.IsAlive)
            {
                bResult = true;
            }
            return bResult;
        }

        //Restore Session Starts Here
        public void InitializeRestore()
        {
            arrRestList.Clear();
        }
        public void AddRestoreExludeList(string sItem)
        {
        }
        public bool AddtoRestoreList(string strRestoreLoc, string strBackupType, bool bHasMoreRestore, bool bComponentMode)
        {
            bool bResult = false;
            string[] sComponentDoc;
            try
            {
                string[] sFiles = System.IO.Directory.GetFiles(System.IO.Path.Combine(strRestoreLoc, "BackupDocument"));
                
                try
                {
                    sComponentDoc = System.IO.Directory.GetFiles(System.IO.Path.Combine(strRestoreLoc, "ComponentDocument"));
                }
                catch (Exception )
                {
                    sComponentDoc = new string[1];
                }

                if (!(System.IO.File.Exists(sFiles[0])))
                {
                    throw new Exception("BackupComponent document not found in the destination location, restore cannot proceed.");
                }

                RestoreList rest = new RestoreList(strRestoreLoc, strBackupType, sFiles[0], sComponentDoc[0], bHasMoreRestore, bComponentMode);
                arrRestList.Add(rest);
                bResult = true;
            }
            catch (Exception exp)
            {
                sErrorMsg = exp.Message;
                bResult = false;
            }
            return bResult;
        }
        public bool PerformRestore(string strWriterId, string[] strExcludedItems)
        {
            bool bResult = false;
            try
            {
                VssRestores vssRes = new VssRestores(arrRestList);
                vssRes.AddBackupWriters(strWriterId);
                if (strExcludedItems.Length > 0)
                {
                    foreach (string item in strExcludedItems)
                    {
                        vssRes.ExcludeFilesList(item);
                    }
                }


                vssRes.PerformRestore();
                
                bResult = true;
            }
            catch (Exception exp)
            {
                sErrorMsg = exp.Message;
                bResult = false;
            }
            return bResult;
        }
    }
}
