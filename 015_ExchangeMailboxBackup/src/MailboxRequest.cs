/*
 * Wraps a PowerShell result for a mailbox request. Status and Mailbox are exposed as strings, null
 * when a value isn't a string, and RequestGuid as a Guid.
 */
using System;
using System.Management.Automation;

namespace Exchange.Mailbox.Backup
{
    public class MailboxRequest
    {
        private PSObject m_Result;
        
        public MailboxRequest(PSObject cmdResult)
        {
            m_Result = cmdResult;
        }

        public string Status
        {
            get
            {
                return m_Result.Members["Status"].Value as string;
            }
        }
        
        public string Mailbox
        {
            get
            {
                return m_Result.Members["Mailbox"].Value as string;
            }
        }

        /// <summary>
        /// Throws when the member's value is null. The unboxing cast throws InvalidCastException
        /// when the value is not a Guid.
        /// </summary>
        public Guid RequestGuid
        {
            get
            {
                if (m_Result.Members["RequestGuid"].Value != null)
                {
                    return (Guid)m_Result.Members["RequestGuid"].Value;
                }
                throw new Exception("Invalid Property: RequestGuid");
            }
        }
    }
}
