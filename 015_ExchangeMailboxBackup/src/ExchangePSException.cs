/*
 * Turns the error records of a PowerShell run into one exception. Their messages are joined into
 * Message, the records are kept for inspection, and each step is logged through Mailbox.WriteLog.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Management.Automation;

namespace Exchange.Mailbox.Backup
{
    public class ExchangePSException : Exception
    {
        String ManagementObjectNotFoundExceptionReason = "ManagementObjectNotFoundException";
        List<ErrorRecord> m_Errors = new List<ErrorRecord>();

        /// <summary>
        /// The records are copied into a private list, so later changes to the passed collection do
        /// not change what IsManagementObjectNotFound sees.
        /// </summary>
        public ExchangePSException(PSDataCollection<ErrorRecord> errors) : base(GetErrorMessage(errors)) {
            foreach (ErrorRecord errRecord in errors) {
                m_Errors.Add(errRecord);
                Mailbox.WriteLog("err : " + errRecord.ToString(), 0);
            }

        }


        public bool IsManagementObjectNotFound() {
            // True only for exactly one error whose category reason matches.
            // IsInMailboxImportExportRole uses this to return false instead of rethrowing when the
            // object is not found.
            return (m_Errors.Count == 1)&&(m_Errors[0].CategoryInfo.Reason.Equals(ManagementObjectNotFoundExceptionReason));
        }



        /// <summary>
        /// It must be static because it runs in the base-constructor argument, before the instance
        /// exists. Messages are joined with no separator.
        /// </summary>
        static String GetErrorMessage(PSDataCollection<ErrorRecord> errors) {

            StringBuilder messages = new StringBuilder();

            foreach (ErrorRecord er in errors) {
                messages.Append(er.Exception.Message);
                Mailbox.WriteLog("err.Exception.Message : " + er.Exception.Message, 0);
            }

            Mailbox.WriteLog("Error in GetErrorMessage(). Err --- " + messages.ToString(), 0);
            return messages.ToString() ;
        }

    }
}
