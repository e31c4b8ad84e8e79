/*
 * Checks prerequisites before a command runs. Every server from ExchangeServer.GetServers must
 * pass IsSupported, and only then is the executing user checked for the Mailbox Import Export
 * role. A missing role is assigned on the spot. Each step is written to both outLog and
 * Mailbox.WriteLog. The method returns false at the first unsupported server or failed assignment,
 * otherwise true.
 */
using System.IO;

namespace Exchange.Mailbox.Backup
{
    public class CheckPrerequisites
    {
        public static bool Check(RemoteExec exec, TextWriter outLog)
        {
            var servers = ExchangeServer.GetServers(exec);
            outLog.WriteLine("Checking Exchange version prerequisites....");
            Mailbox.WriteLog("Checking Exchange version prerequisites....", 0);
            // The first server whose IsSupported returns a message ends the check, and later
            // servers are not examined. An exception from a server's version lookup propagates out
            // of Check.
            foreach (var server in servers)
            {
                var error = server.IsSupported();
                if (!string.IsNullOrEmpty(error))
                {
                    outLog.WriteLine(error);
                    Mailbox.WriteLog(error, 0);
                    return false;
                }
            }
            outLog.WriteLine("Exchange version supported. Running command...");
            Mailbox.WriteLog("Exchange version supported. Running command...", 0);
            var roleAssignments = new ManagamentRoles(exec);
            outLog.WriteLine("Checking role assignments prerequisites....");
            Mailbox.WriteLog("Checking role assignments prerequisites...", 0);
            if (!roleAssignments.IsInMailboxImportExportRole(exec.UserName))
            {
                outLog.WriteLine("Failed role assignments check. The user need to be in the Mailbox Import Export role.");
                Mailbox.WriteLog("Failed role assignments check. The user need to be in the Mailbox Import Export role.", 0);
                outLog.WriteLine("Adding the user {0} to the Mailbox Import Export role.", exec.UserName);
                Mailbox.WriteLog("Adding the user " + exec.UserName + " to the Mailbox Import Export role.", 0);

                // A successful assignment counts as passing, so membership is not checked again
                // before returning true.
                if (roleAssignments.AssignMailboxImportExportRole(exec.UserName))
                {
                    outLog.WriteLine("The user {0} was added to the Mailbox Import Export role.", exec.UserName);
                    Mailbox.WriteLog("The user " + exec.UserName + " was added to the Mailbox Import Export role.", 0);
                }
                else
                {
                    outLog.WriteLine("Failed adding the user {0} to the Mailbox Import Export role.", exec.UserName);
                    Mailbox.WriteLog("Failed adding the user " + exec.UserName + " to the Mailbox Import Export role.", 0);
                    return false;
                }
            }


            return true;
        }
    }
}
