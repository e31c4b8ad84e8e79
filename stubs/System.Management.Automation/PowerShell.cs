// Stands in for Windows PowerShell's System.Management.Automation (PowerShell, PSCommand, PSDataStreams,
// PSDataCollection, PSInvocationState(Info), InvalidPowerShellStateException): the members 015 calls. A pipeline
// runs its command text on the runspace's host (Host/ExchangeHost.cs); errors go to Streams.Error and stay there
// until the caller clears them, as in PowerShell.
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Management.Automation.Runspaces;

namespace System.Management.Automation
{
    public enum PSInvocationState { NotStarted, Running, Stopping, Stopped, Completed, Failed, Disconnected }

    public sealed class PSInvocationStateInfo
    {
        internal PSInvocationStateInfo(PSInvocationState state, Exception reason)
        {
            State = state;
            Reason = reason;
        }

        public PSInvocationState State { get; }
        public Exception Reason { get; }
    }

    public class InvalidPowerShellStateException : SystemException
    {
        internal InvalidPowerShellStateException(PSInvocationState currentState)
            : base("The state of the current PowerShell instance is not valid for this operation.")
        {
            CurrentState = currentState;
        }

        public PSInvocationState CurrentState { get; }
    }

    public sealed class PSCommand
    {
        private readonly PowerShell m_Owner;
        internal readonly List<string> Scripts = new List<string>();

        internal PSCommand(PowerShell owner)
        {
            m_Owner = owner;
        }

        public PSCommand AddScript(string script)
        {
            m_Owner.AssertNotRunning();
            Scripts.Add(script);
            return this;
        }

        public void Clear()
        {
            m_Owner.AssertNotRunning();
            Scripts.Clear();
        }
    }

    public class PSDataCollection<T> : IEnumerable<T>
    {
        private readonly List<T> m_Items = new List<T>();

        public int Count
        {
            get { lock (m_Items) return m_Items.Count; }
        }

        internal void Add(T item)
        {
            lock (m_Items) m_Items.Add(item);
        }

        public void Clear()
        {
            lock (m_Items) m_Items.Clear();
        }

        /// <summary>Takes every item out of the collection.</summary>
        public Collection<T> ReadAll()
        {
            lock (m_Items)
            {
                Collection<T> all = new Collection<T>(new List<T>(m_Items));
                m_Items.Clear();
                return all;
            }
        }

        public IEnumerator<T> GetEnumerator()
        {
            lock (m_Items) return new List<T>(m_Items).GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public sealed class PSDataStreams
    {
        public PSDataCollection<ErrorRecord> Error { get; } = new PSDataCollection<ErrorRecord>();
    }

    public sealed class PowerShell : IDisposable
    {
        private readonly object m_Lock = new object();
        private volatile PSInvocationStateInfo m_State = new PSInvocationStateInfo(PSInvocationState.NotStarted, null);

        private PowerShell()
        {
            Commands = new PSCommand(this);
        }

        public static PowerShell Create()
        {
            return new PowerShell();
        }

        public Runspace Runspace { get; set; }
        public PSCommand Commands { get; }
        public PSDataStreams Streams { get; } = new PSDataStreams();

        public PSInvocationStateInfo InvocationStateInfo
        {
            get { return m_State; }
        }

        public PowerShell AddScript(string script)
        {
            Commands.AddScript(script);
            return this;
        }

        internal void AssertNotRunning()
        {
            if (m_State.State == PSInvocationState.Running)
                throw new InvalidPowerShellStateException(PSInvocationState.Running);
        }

        public Collection<PSObject> Invoke()
        {
            lock (m_Lock)
            {
                AssertNotRunning();
                m_State = new PSInvocationStateInfo(PSInvocationState.Running, null);
            }
            try
            {
                Collection<PSObject> output = new Collection<PSObject>();
                foreach (string script in Commands.Scripts.ToArray())
                    Runspace.Run(script, output, Streams.Error);
                m_State = new PSInvocationStateInfo(PSInvocationState.Completed, null);
                return output;
            }
            catch (Exception ex)
            {
                m_State = new PSInvocationStateInfo(PSInvocationState.Failed, ex);
                throw;
            }
        }

        public void Dispose()
        {
        }
    }
}
