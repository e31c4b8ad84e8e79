/*
 * Defines the exception raised when a Hyper-V WMI call fails. ManagementServiceBase.InvokeMethod
 * throws it with a plain message when no job comes back or a job ends in an unexpected state, and
 * passes the Job itself when the job ends in the Exception state.
 */
namespace System.Management.HyperV
{
    public class HyperVException : ApplicationException
    {
        private Job sourceJob = null;

        public HyperVException()
        { }

        public HyperVException(string message)
            : base(message)
        { }

        public HyperVException(string message, Exception innerException)
            : base(message, innerException)
        { }

        /// <summary>
        /// The message comes from the job's ErrorDescription property. In DEBUG builds the job's
        /// full MOF text is also written to debug output between 50-dash separator lines.
        /// </summary>
        public HyperVException(Job sourceJob)
            : base((string)sourceJob.RawJob.Properties["ErrorDescription"].Value)
        {
            this.sourceJob = sourceJob;
            System.Diagnostics.Debug.WriteLine(String.Empty.PadRight(50, '-'));
            System.Diagnostics.Debug.WriteLine(">>> EXCEPTION <<<");
            System.Diagnostics.Debug.WriteLine(String.Empty.PadRight(50, '-'));
            System.Diagnostics.Debug.WriteLine(sourceJob.RawJob.GetText(TextFormat.Mof));
            System.Diagnostics.Debug.WriteLine(String.Empty.PadRight(50, '-'));
        }
    }
}
