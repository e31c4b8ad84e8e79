using System;

namespace Restore.UIControls
{
    public delegate void FileInfoEventHandler(object sender, FileEventArgs e);
    public delegate void CheckEventHandler(object sender, FileIDEventArgs e);
    public delegate void FileRestoreDoneEventHandler(object sender, FileIDEventArgs e);
    public delegate void RestoreDoneEventHandler(object sender, System.EventArgs e);
    public delegate void RestoreEventHandler(object sender, System.EventArgs e);
    public delegate void SearchEventHandler(object sender, SelectInfoEventArgs e);

}
