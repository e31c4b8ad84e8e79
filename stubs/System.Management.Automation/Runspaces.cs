// Stands in for Windows PowerShell's remote runspaces (Runspace, RunspaceFactory, WSManConnectionInfo,
// PSRemotingTransportException): the members 015 calls. Open() connects to the Exchange stand-in
// (Host/ExchangeHost.cs), which checks the server name and the credentials against its settings.
using System.Collections.ObjectModel;
using System.Management.Automation.StandIn;

namespace System.Management.Automation.Remoting
{
    public class PSRemotingTransportException : RuntimeException
    {
        internal PSRemotingTransportException(string message) : base(message)
        {
        }
    }
}

namespace System.Management.Automation
{
    public class RuntimeException : SystemException
    {
        internal RuntimeException(string message) : base(message)
        {
        }
    }
}

namespace System.Management.Automation.Runspaces
{
    public sealed class WSManConnectionInfo
    {
        public WSManConnectionInfo(Uri uri, string shellUri, PSCredential credential)
        {
            ComputerName = uri.Host;
            ShellUri = shellUri;
            Credential = credential;
        }

        public WSManConnectionInfo(bool useSsl, string computerName, int port, string appName, string shellUri, PSCredential credential)
        {
            ComputerName = computerName;
            ShellUri = shellUri;
            Credential = credential;
        }

        internal string ComputerName { get; }
        internal string ShellUri { get; }
        internal PSCredential Credential { get; }
        public int OpenTimeout { get; set; }
        public int OperationTimeout { get; set; }
        public int CancelTimeout { get; set; }
        public int IdleTimeout { get; set; }
    }

    public static class RunspaceFactory
    {
        public static Runspace CreateRunspace(WSManConnectionInfo connectionInfo)
        {
            return new Runspace(connectionInfo);
        }
    }

    public sealed class Runspace : IDisposable
    {
        private readonly WSManConnectionInfo m_ConnectionInfo;
        private ExchangeHost m_Host;

        internal Runspace(WSManConnectionInfo connectionInfo)
        {
            m_ConnectionInfo = connectionInfo;
        }

        public void Open()
        {
            m_Host = ExchangeHost.Connect(m_ConnectionInfo);
        }

        internal void Run(string script, Collection<PSObject> output, PSDataCollection<ErrorRecord> errors)
        {
            if (m_Host == null)
                throw new InvalidOperationException("The runspace is not opened.");
            m_Host.Run(script, output, errors);
        }

        public void Dispose()
        {
            m_Host = null;
        }
    }
}
