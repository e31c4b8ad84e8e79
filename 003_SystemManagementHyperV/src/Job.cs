/*
 * Wraps a WMI job object returned by a Hyper-V method call so its progress can be polled. State
 * and PercentComplete re-read the job from WMI on each access, and ManagementServiceBase uses
 * WaitOn to block until the job leaves its in-progress states.
 */
using System.Linq;

namespace System.Management.HyperV
{
    public sealed class Job : IDisposable
    {
        private readonly ManagementObject _TheJob;
        internal ManagementObject RawJob { get { return _TheJob; } }
        /// <summary>
        /// Get() refreshes the object from WMI first, so each read reflects the job's current
        /// state.
        /// </summary>
        public ManagementServiceBase.JobState State { get { _TheJob.Get(); return (ManagementServiceBase.JobState)_TheJob.Properties["JobState"].Value; } }
        public decimal PercentComplete { get { _TheJob.Get(); return decimal.Parse(_TheJob.Properties["PercentComplete"].Value.ToString()); } }

        public Job(ManagementObject job)
        {
            _TheJob = job;
        }

        ~Job()
        {
            Dispose();
        }

        /// <summary>
        /// Polls every 100 ms and returns only once the refreshed state is outside the given set.
        /// </summary>
        internal void WaitOn(params ManagementServiceBase.JobState[] jobStates)
        {
            while (jobStates.Contains(State))
                Threading.Thread.Sleep(100);
        }

        /// <summary>
        /// Disposes the wrapped WMI object and suppresses finalization.
        /// </summary>
        public void Dispose()
        {
            try
            {
                if (_TheJob == null)
                    return;
                _TheJob.Dispose();
            }
            finally
            {
                GC.SuppressFinalize(this);
            }
        }
    }
}
