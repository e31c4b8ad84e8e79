using System;
using System.Collections;

namespace Restore.UIControls
{
    /// <summary>
    /// The files marked for restore (and, for an Exchange node, the entries under it): the list,
    /// its sizes, the counters the restore timer steps by, and the Exchange items waiting to be
    /// put back. The transfer side (downloads, connections, queue order) is in colRestore.Engine.cs.
    /// </summary>
    public partial class colRestore
    {
        private readonly ArrayList mCol = new ArrayList();
        private readonly ArrayList mExchItems = new ArrayList();
        private static bool bSChecked = false;

        private int intDownloadDoneCount;
        private int intDownloadErrorCount;
        private int intBaseDownloadDoneCount;
        private int intBaseDownloadErrorCount;
        private int intRestoreDoneCount;
        private int intRestoreErrorCount;
        private int intExtractCount;

        /// <summary>Whether the rows a search adds come in marked (a resumed selection).</summary>
        public static bool SChecked
        {
            get { return bSChecked; }
            set { bSChecked = value; }
        }

        public void Add(cRestore cRest)
        {
            lock (mCol)
            {
                if (cRest != null && !mCol.Contains(cRest))
                    mCol.Add(cRest);
            }
        }

        public void Remove(cRestore cRest)
        {
            lock (mCol)
            {
                mCol.Remove(cRest);
            }
        }

        /// <summary>Empties the selection and starts the counters again.</summary>
        public void Clear()
        {
            lock (mCol)
            {
                mCol.Clear();
                mExchItems.Clear();
                mBaseFetched.Clear();
                intDownloadDoneCount = 0;
                intDownloadErrorCount = 0;
                intBaseDownloadDoneCount = 0;
                intBaseDownloadErrorCount = 0;
                intRestoreDoneCount = 0;
                intRestoreErrorCount = 0;
                intExtractCount = 0;
                DownloadinProgress = false;
            }
        }

        public int Count
        {
            get { return mCol.Count; }
        }

        public int FileCount
        {
            get { return mCol.Count; }
        }

        public cRestore EntryByIndex(int index)
        {
            return (cRestore)mCol[index];
        }

        public cRestore EntryByStoreName(string sStoreName)
        {
            lock (mCol)
            {
                foreach (cRestore c in mCol)
                    if (c.StoreName == sStoreName)
                        return c;
            }
            return null;
        }

        /// <summary>Bytes selected: the original sizes of the marked files.</summary>
        public double RestoreSize
        {
            get { return SumOrigSize(-1); }
        }

        /// <summary>Bytes of the files restored so far.</summary>
        public double RestoredSize
        {
            get { return SumOrigSize(RestoreStatus.ExtractPatchFinish); }
        }

        /// <summary>Bytes of the files that failed.</summary>
        public double NotRestoredSize
        {
            get { return SumOrigSize(RestoreStatus.Error) + SumOrigSize(RestoreStatus.ClientError); }
        }

        private double SumOrigSize(int iStatus)
        {
            double dblTotal = 0;
            lock (mCol)
            {
                foreach (cRestore c in mCol)
                    if (iStatus < 0 || c.Status == iStatus)
                        dblTotal += c.OrigSize;
            }
            return dblTotal;
        }

        #region counters
        /// <summary>Files whose stored copy has been fetched.</summary>
        public int DownloadDoneCount { get { return intDownloadDoneCount; } set { intDownloadDoneCount = value; } }
        public int DownloadErrorCount { get { return intDownloadErrorCount; } set { intDownloadErrorCount = value; } }

        public int BaseDownloadDoneCount { get { return intBaseDownloadDoneCount; } set { intBaseDownloadDoneCount = value; } }
        public int BaseDownloadErrorCount { get { return intBaseDownloadErrorCount; } set { intBaseDownloadErrorCount = value; } }
        public int RestoreDoneCount { get { return intRestoreDoneCount; } set { intRestoreDoneCount = value; } }
        public int RestoreErrorCount { get { return intRestoreErrorCount; } set { intRestoreErrorCount = value; } }

        /// <summary>Counts an extraction started.</summary>
        public void IncrementExtractCount()
        {
            System.Threading.Interlocked.Increment(ref intExtractCount);
        }
        #endregion

        #region Exchange items
        /// <summary>An Exchange folder extracted under RefPath\Exchange Server, waiting to be put back.</summary>
        public void AddExchangeItem(string sItem)
        {
            lock (mExchItems)
            {
                if (!mExchItems.Contains(sItem))
                    mExchItems.Add(sItem);
            }
        }

        /// <summary>A copy of the waiting Exchange items, so callers may remove while they walk it.</summary>
        public ArrayList ExchangeList
        {
            get { lock (mExchItems) return new ArrayList(mExchItems); }
        }

        public long ExchRestoreCount()
        {
            return mExchItems.Count;
        }

        public void RemoveExchangeItem(string sItem)
        {
            lock (mExchItems)
            {
                mExchItems.Remove(sItem);
            }
        }

        public void RemoveAllExchangeItems()
        {
            lock (mExchItems)
            {
                mExchItems.Clear();
            }
        }

        /// <summary>Gives every marked entry of an Exchange item the outcome of its restore.</summary>
        public void UpdateExchItems(string sItem, string sMessage, int iStatus)
        {
            lock (mCol)
            {
                foreach (cRestore c in mCol)
                    if (c.ExchangeItem != null && c.ExchangeItem == sItem)
                    {
                        c.Status = iStatus;
                        c.SubStatus = sMessage;
                    }
            }
        }

        public void UpdateAllExchItems(string sMessage, int iStatus)
        {
            foreach (string sItem in ExchangeList)
                UpdateExchItems(sItem, sMessage, iStatus);
        }
        #endregion
    }
}
