/*
 * Wraps one PowerShell result describing a mailbox folder. Name, ItemsInFolder and FolderSize are
 * read from its members on each access, and each is null when its value isn't a string.
 */
using System.Management.Automation;

namespace Exchange.Mailbox.Backup
{
    public class MailboxFolder
    {
        private PSObject m_Result;

        public MailboxFolder(PSObject cmdResult)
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

        public string ItemsInFolder
        {
            get
            {
                return m_Result.Members["ItemsInFolder"].Value as string;
            }
        }

        public string FolderSize
        {
            get
            {
                return m_Result.Members["FolderSize"].Value as string;
            }
        }
    }
}
