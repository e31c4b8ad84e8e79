/*
 * Wraps one PowerShell result and exposes its Name and Path members as strings, each null when its
 * value isn't a string.
 */
using System.Management.Automation;

namespace RemoteExchangePS
{
    public class SharedFolder
    {
        private PSObject m_Result;

        public SharedFolder(PSObject cmdResult)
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

        public string Path
        {
            get
            {
                return m_Result.Members["Path"].Value as string;
            }
        }
    }
}
