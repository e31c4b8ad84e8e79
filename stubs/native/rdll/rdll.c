/* Stands in for rdll.dll's Restore, the System State restore 016's restore engine calls with the restored system
 * state backup. A Windows system state cannot be written back on this machine: the stand-in reads the backup it
 * is given through and answers TRUE when all of it can be read, FALSE when it is missing or unreadable. */
#include "../readable_backup.h"

int Restore(const char *BackupPath)
{
    return backup_readable(BackupPath);
}
