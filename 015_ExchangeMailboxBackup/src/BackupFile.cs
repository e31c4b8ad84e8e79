/*
 * Wraps one PowerShell result and exposes its Name member as a string, which is null when the
 * value isn't a string.
 */
using System.Management.Automation;

namespace Exchange.Mailbox.Backup
{
    public class BackupFile
    {
        private PSObject m_Result;

        public BackupFile(PSObject cmdResult)
        {
            m_Result = cmdResult;
        }

        public string Name
        {
            get
            {
                return m_Result.Members["Name"].Value as string;
            }
        }
    }
}
