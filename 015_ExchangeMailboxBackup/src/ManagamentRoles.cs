using System;
using System.Collections.ObjectModel;
using System.Management.Automation;

namespace Exchange.Mailbox.Backup
{
    
    public class ManagamentRole
    {
        public readonly string Indentity;

        public ManagamentRole(PSObject ob)
        {
           
            Indentity = Convert.ToString(ob.Members["Identity"].Value);

        }


    }
    
    public class ManagamentRoles {
    
        private RemoteExec m_Exec;

        private const string NewManagementRoleAssignmentCmd = @"New-ManagementRoleAssignment –Role ""Mailbox Import Export"" –User '{0}'";
        private const string GetManagementRoleAssignmentCmd = @"Get-ManagementRoleAssignment 'Mailbox Import Export-{0}'";

        public ManagamentRoles(RemoteExec exec) {
            m_Exec = exec;
        }

        private static String QuoteArg(String value)
        {
            return value == null ? value : value.Replace("'", "''").Replace("\u2018", "\u2018\u2018").Replace("\u2019", "\u2019\u2019");
        }

        /// <summary>
        /// This method will verify if the user is in the Mailbox Impoirt Export Managements Roleand return true if the user is or false in otherwise;
        /// </summary>
        /// <param name="DomainUserName"></param>
        /// <returns></returns>
        public bool IsInMailboxImportExportRole(String DomainUserName)
        {
            Mailbox.WriteLog("Calling IsInMailboxImportExportRole()...", 0);
            Mailbox.WriteLog("DomainUserName : " + DomainUserName, 0);


            try{

            char[] separatorByDash = new char[] { '\\' };
            String[] parts = DomainUserName.Split(separatorByDash);

            Mailbox.WriteLog("parts.Length : " + parts.Length, 0);
            if (parts.Length != 2)
            {
                Mailbox.WriteLog("Error in IsInMailboxImportExportRole(). Err : Bad username format. Use Domain\\Username format.", 0);

                throw new Exception("Bad username format. Use Domain\\Username format.");
            }
            String cmd = String.Format(GetManagementRoleAssignmentCmd, QuoteArg(parts[1]));
            Collection<PSObject> results = m_Exec.ExecExchangeCommand(cmd);

            Mailbox.WriteLog("results.Count : " + results.Count, 0);

            return (results.Count == 1);
        }
            catch (ExchangePSException pse)
            {
                Mailbox.WriteLog("Error in IsInMailboxImportExportRole(). ExchangePSException... Err : " + pse.Message.ToString(), 0);
                if (pse.IsManagementObjectNotFound())
                    return false;
                throw;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in IsInMailboxImportExportRole().. Err : " + e.Message.ToString(), 0);
                throw;
            }

        }

        /// <summary>
        /// This method will try to assigned the Mailbox Import Export Role to the domain user specified in the parameter and return true if the operation was success.
        /// </summary>
        /// <param name="DomainUserName"></param>
        /// <returns>return true if the operation was success.. otherwise return false</returns>
        public bool AssignMailboxImportExportRole(String DomainUserName) {

            Mailbox.WriteLog("Calling AssignMailboxImportExportRole()...", 0);
            Mailbox.WriteLog("DomainUserName : " + DomainUserName, 0);

            try
            {
                m_Exec.ExecExchangeCommand(String.Format(NewManagementRoleAssignmentCmd, QuoteArg(DomainUserName)));
                return IsInMailboxImportExportRole(DomainUserName);
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in AssignMailboxImportExportRole(). Err : " + e.Message.ToString(), 0);
                return false;
            }
        }
    }
}
