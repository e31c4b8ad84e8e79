/*
 * Represents Exchange servers found through a RemoteExec. GetServers runs Get-ExchangeServer and
 * wraps each returned object together with the same executor. GetVersion later runs a second
 * command per server to read its AdminDisplayVersion, and IsSupported judges that version.
 */
using System;
using System.Collections.Generic;
using System.Management.Automation;

namespace Exchange.Mailbox.Backup
{
    public class ExchangeServer
    {
        const string GetExchangeserver = "Get-ExchangeServer";
        /// <summary>
        /// serverNameTag is a textual placeholder that GetVersion replaces with Name. The name goes
        /// into the command unquoted.
        /// </summary>
        const string GetExchangeServerVersion = "(Get-ExchangeServer serverNameTag).AdminDisplayVersion";

        public static List<ExchangeServer> GetServers(RemoteExec exec)
        {
            var data = exec.ExecExchangeCommand(GetExchangeserver);
            var l = new List<ExchangeServer>();
            foreach (var ob in data)
            {
                l.Add(new ExchangeServer(exec,ob));
            }
            return l;
        }

        private RemoteExec m_Exec;
        private PSObject m_ob;

        public ExchangeServer(RemoteExec exec, PSObject ob)
        {
            m_Exec = exec;
            m_ob = ob;
        }

        public string Name
        {
            get
            {
                return (string)m_ob.Members["Name"].Value;
            }
        }

        /// <summary>
        /// Returns null when the version passes, otherwise a message. Major versions other than 8
        /// and 14 always pass.
        /// </summary>
        public string IsSupported()
        {
            ServerVersion v = GetVersion();
             if (v.IsExch2007 && !v.IsExch2007SP3OrUp)
            {
                return string.Format("This Exchange 2007 version is unsupported. Supported version start with SP3 or up. Current Exchange version is:" + v.ToString());
            }
             else if (v.IsExch2010 && !v.IsExch2010SP1OrUp)
             {
                 return string.Format("This Exchange 2010 version is unsupported. Supported version start with SP1 or up. Current Exchange version is:" + v.ToString());
             }
             return null;
        }

        public ServerVersion GetVersion()
        {
            var data = m_Exec.ExecExchangeCommand(GetExchangeServerVersion.Replace("serverNameTag", this.Name));
            // Exactly one result is expected; zero or several results throw.
            if (data.Count != 1)
            {
                throw new Exception("Unable to get the server version.");
            }
            return new ServerVersion(data[0]);
        }
    }
}
