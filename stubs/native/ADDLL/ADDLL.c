/* Stands in for ADDLL.dll's hasActiveDirectory and ADRestore, the Active Directory calls of 016's control and
 * restore engine (012 asks hasActiveDirectory before it lets an Active Directory backup be restored). No
 * Active Directory Domain Services run on this machine: hasActiveDirectory answers FALSE for any server, as for
 * a domain controller started in Directory Services Restore Mode. ADRestore cannot write a directory database
 * here: it reads the backup it is given through and answers TRUE when all of it can be read, FALSE when it is
 * missing or unreadable. */
#include "../readable_backup.h"

int hasActiveDirectory(const char *ServerName)
{
    (void)ServerName;
    return 0;
}

int ADRestore(const char *ServerName, const char *BackupPath)
{
    return !hasActiveDirectory(ServerName) && backup_readable(BackupPath);
}
