/*
 * Declares the delegate types used for restore events and callbacks. Sender-style handlers cover
 * file info, checks, per-file and whole-restore completion, and search. Plain callbacks carry
 * status text, idle notice, a tree item with its cRestore, a cRestore update, and a finished file
 * ID.
 */
using System;

namespace Restore.UIControls
{
    public delegate void FileInfoEventHandler(object sender, FileEventArgs e);
    public delegate void CheckEventHandler(object sender, FileIDEventArgs e);
    public delegate void FileRestoreDoneEventHandler(object sender, FileIDEventArgs e);
    public delegate void RestoreDoneEventHandler(object sender, System.EventArgs e);
    public delegate void RestoreEventHandler(object sender, System.EventArgs e);
    public delegate void SearchEventHandler(object sender, SelectInfoEventArgs e);

    public delegate void UpdateStatus(string strStatus);
    public delegate void IdleDelegate();
    public delegate void AddItemDelegate(string strRootNode, string strNode, cRestore cRest);
    public delegate void UpdateFileInfo(cRestore cRest);
    public delegate void FileFinishRestore(long lngFileID);

}
