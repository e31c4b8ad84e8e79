using System;

namespace Restore.UIControls
{
    /// <summary>The file whose full information the control asks its host for before restoring it.</summary>
    public class FileEventArgs : EventArgs
    {
        public FileEventArgs(cRestore cRest)
        {
            RestoreList = cRest;
        }

        public cRestore RestoreList { get; set; }
    }

    /// <summary>A catalog row by its ID: marked or unmarked, or finished restoring.</summary>
    public class FileIDEventArgs : EventArgs
    {
        public long FileID { get; set; }
        public bool Checked { get; set; }

        public void SetSelection(long lngFileID, bool bChecked)
        {
            FileID = lngFileID;
            Checked = bChecked;
        }
    }

    /// <summary>What the user asked the host to search the catalog for.</summary>
    public class SelectInfoEventArgs : EventArgs
    {
        public SelectInfoEventArgs(string sSearchString, string sBackupSet, string sSearchDate, DateTime dtFrom, DateTime dtTo,
            bool bLatest, string sBackupLocation, bool bRestorePermission, bool bShowPermission)
        {
            SearchString = sSearchString;
            BackupSet = sBackupSet;
            SearchDate = sSearchDate;
            DateFrom = dtFrom;
            DateTo = dtTo;
            Latest = bLatest;
            BackupLocation = sBackupLocation;
            RestorePermission = bRestorePermission;
            ShowPermission = bShowPermission;
        }

        public string SearchString { get; private set; }
        public string BackupSet { get; private set; }
        /// <summary>The date choice as the list shows it: All, On Date, Before Date, After Date, Between Dates.</summary>
        public string SearchDate { get; private set; }
        public DateTime DateFrom { get; private set; }
        public DateTime DateTo { get; private set; }
        public bool Latest { get; private set; }
        public string BackupLocation { get; private set; }
        public bool RestorePermission { get; private set; }
        public bool ShowPermission { get; private set; }

        /// <summary>No date limit: the date choice is All (or none).</summary>
        public bool AllDate
        {
            get { return string.IsNullOrEmpty(SearchDate) || SearchDate == "All"; }
        }
    }
}
