/*
 * Base for Hyper-V WMI service wrappers in the root\virtualization namespace. The constructor
 * binds to the single instance of the named service class, and derived classes call its methods
 * through InvokeMethod. The two-argument overload makes the call and packages the return code, any
 * Job and the out-parameters. The three-argument overload can then wait for a started job and turn
 * failures into HyperVException. Helper methods list the class's method names and parameter names,
 * and conditional helpers dump objects to debug output.
 */
using System.Linq;

namespace System.Management.HyperV
{
    public abstract class ManagementServiceBase : IDisposable
    {
        /// <summary>
        /// Numeric values of the WMI JobState property, which Job.State casts directly into this
        /// enum.
        /// </summary>
        public enum JobState : ushort
        {
            New = 2,
            Starting = 3,
            Running = 4,
            Suspended = 5,
            ShuttingDown = 6,
            Completed = 7,
            Terminated = 8,
            Killed = 9,
            Exception = 10,
            Service = 11
        }

        /// <summary>
        /// Values of a method's ReturnValue out-parameter: 0 means done synchronously, and 4096
        /// means a job was started.
        /// </summary>
        public enum ReturnCode : uint
        {
            Completed = 0,
            Started = 4096,
            Failed = 32768,
            AccessDenied = 32769,
            NotSupported = 32770,
            Unknown = 32771,
            Timeout = 32772,
            InvalidParameter = 32773,
            SystemInUser = 32774,
            InvalidState = 32775,
            IncorrectDataType = 32776,
            SystemNotAvailable = 32777,
            OutofMemory = 32778
        }

        /// <summary>
        /// Result of one WMI call; OutParameters stays null when the call returned no properties.
        /// </summary>
        protected class InvokeResult
        {
            public Job Job { get; internal set; }
            public ReturnCode ReturnCode { get; internal set; }
            public PropertyDataCollection OutParameters { get; internal set; }
        }

        private string _WmiClassName = null;
        private ManagementObject _ManagementServiceInstance = null;

        protected const string WmiNamespace = "root\\virtualization";
        /// <summary>
        /// Builds a new path on each access from the fixed namespace and the class name given to
        /// the constructor.
        /// </summary>
        protected ManagementPath WmiPath { get { return new ManagementPath { NamespacePath = WmiNamespace, ClassName = _WmiClassName }; } }
        protected ManagementObject ManagementServiceInstance { get { return _ManagementServiceInstance; } }
        /// <summary>
        /// Call timeout in seconds, read each time method options are built, so changes affect
        /// later calls.
        /// </summary>
        protected int Timeout = 30;

        private InvokeMethodOptions _InvokeMethodOptions { get { return new InvokeMethodOptions { Timeout = TimeSpan.FromSeconds(Timeout) }; } }

        protected ManagementServiceBase(string wmiClassName)
        {
            _WmiClassName = wmiClassName;
            using (var imsPath = new ManagementClass(WmiPath))
            {
                var imsInstances = imsPath.GetInstances();
                // Checked only in DEBUG builds; otherwise the first instance is taken, and an
                // empty result makes First throw.
                System.Diagnostics.Debug.Assert(imsInstances.Count == 1, "Expecting only one instance of a ManagementService to be returned.");
                _ManagementServiceInstance = imsInstances.OfType<ManagementObject>().First();
            }
        }

        ~ManagementServiceBase()
        {
            Dispose();
        }

        public void Dispose()
        {
            try
            {
                if (ManagementServiceInstance == null)
                    return;
                ManagementServiceInstance.Dispose();
            }
            finally
            {
                GC.SuppressFinalize(this);
            }
        }

        /// <summary>
        /// Worked example: ReturnCode 4096 with a Job waits while the job is New, Starting or
        /// Running; ending Completed returns the result, Exception throws HyperVException carrying
        /// the job's ErrorDescription, and any other state throws with that state's name.
        /// </summary>
        protected InvokeResult InvokeMethod(string methodName, ManagementBaseObject inParams, bool waitForCompleted)
        {
            var result = InvokeMethod(methodName, inParams);
            // Without waiting, non-zero return codes are handed back unchecked for the caller to
            // interpret.
            if(!waitForCompleted || result.ReturnCode == ReturnCode.Completed)
            {
                return result;
            }
            // A failure code such as 32768 (Failed) without a job lands here, and the code's name
            // appears in the message.
            if(result.Job == null)
            {
                throw new HyperVException("ReturnCode != Completed but also no Job returned! ReturnCode == " + result.ReturnCode);
            }
            result.Job.WaitOn(JobState.New, JobState.Starting, JobState.Running);
            // State is refreshed from WMI on each read here, so the tests and the message each
            // query the job again.
            if (result.Job.State != JobState.Completed)
            {
                if(result.Job.State == JobState.Exception)
                {
                    throw new HyperVException(result.Job);
                }
                var message = "Job State did not transition to 'Completed' from 'Starting' or 'Running'. Encountered state: " + result.Job.State;
                throw new HyperVException(message);
            }
            return result;
        }

        /// <summary>
        /// Invokes the method on the service instance with the Timeout-based options and does not
        /// wait for any job.
        /// </summary>
        protected InvokeResult InvokeMethod(string methodName, ManagementBaseObject inParams)
        {
            var result = new InvokeResult();
            var outParams = ManagementServiceInstance.InvokeMethod(methodName, inParams, _InvokeMethodOptions);
            DebugDumpProperties(outParams);
            // Checks that a Job out-parameter exists and is non-null, then wraps the object path
            // it holds in a Job.
            if (outParams.Properties.OfType<PropertyData>().Select(pd => pd.Name).Contains("Job") && outParams.Properties["Job"].Value != null)
            {
                result.Job = new Job(new ManagementObject(outParams.Properties["Job"].Value.ToString()));
                DebugDumpRelated(result.Job.RawJob);
            }
            // ReturnValue is cast straight to ReturnCode, so a code outside the enum stays as its
            // raw number.
            result.ReturnCode = (ReturnCode)outParams.Properties["ReturnValue"].Value;
            if (outParams.Properties.Count > 0)
                result.OutParameters = outParams.Properties;
            return result;
        }

        public string[] GetMethodNames()
        {
            using (var imsPath = new ManagementClass(WmiPath))
            {
                return imsPath.Methods.OfType<MethodData>().Select(src => src.Name).ToArray();
            }
        }

        /// <summary>
        /// Lists the input parameter names of one method from the class definition; First throws
        /// InvalidOperationException when no method has that name, and a method with no inputs
        /// gives an empty array.
        /// </summary>
        public string[] GetMethodParameters(string methodName)
        {
            using (var imsPath = new ManagementClass(WmiPath))
            {
                var method = imsPath.Methods.OfType<MethodData>().Where(m => m.Name == methodName).First();
                if(method.InParameters != null)
                {
                    return method.InParameters.Properties.OfType<PropertyData>().Select(pd => pd.Name).ToArray();
                }

                return new string[] { };
            }
        }

        /// <summary>
        /// Same lookup as GetMethodParameters, but returns the out-parameter names.
        /// </summary>
        public string[] GetMethodReturnValues(string methodName)
        {
            using (var imsPath = new ManagementClass(WmiPath))
            {
                var method = imsPath.Methods.OfType<MethodData>().Where(m => m.Name == methodName).First();
                if (method.OutParameters != null)
                {
                    return method.OutParameters.Properties.OfType<PropertyData>().Select(pd => pd.Name).ToArray();
                }
                return new string[] { };
            }
        }

        /// <summary>
        /// Conditional on DEBUG, so in other builds calls to it, including their argument
        /// expressions, are removed; indents and unindents are balanced.
        /// </summary>
        [System.Diagnostics.Conditional("DEBUG")]
        public void DebugDumpProperties(ManagementBaseObject mo)
        {
            System.Diagnostics.Debug.WriteLine(String.Format("ManagementBaseObject ClassPath: {0}", mo.ClassPath.Path));
            System.Diagnostics.Debug.Indent();
            foreach (PropertyData pd in mo.Properties)
                System.Diagnostics.Debug.WriteLine(String.Format("Property Name: {0}, Value: '{1}'", pd.Name, pd.Value));
            System.Diagnostics.Debug.Indent();
            System.Diagnostics.Debug.WriteLine(String.Empty.PadRight(50, '-'));
            System.Diagnostics.Debug.WriteLine(mo.GetText(TextFormat.Mof));
            System.Diagnostics.Debug.WriteLine(String.Empty.PadRight(50, '-'));
            System.Diagnostics.Debug.Unindent();
            System.Diagnostics.Debug.Unindent();
        }

        /// <summary>
        /// Writes the class path of each object related to the given one and, one level further,
        /// the full MOF text of each object related to those.
        /// </summary>
        [System.Diagnostics.Conditional("DEBUG")]
        void DebugDumpRelated(System.Management.ManagementObject managementObject)
        {
            foreach (ManagementObject relatedObj in managementObject.GetRelated())
            {
                System.Diagnostics.Debug.Indent();
                System.Diagnostics.Debug.WriteLine("Class Path: " + relatedObj.ClassPath.Path);
                foreach (var relatedRelatedObj in relatedObj.GetRelated())
                {
                    System.Diagnostics.Debug.WriteLine("Class Path: " + relatedRelatedObj.ClassPath.Path);
                    System.Diagnostics.Debug.WriteLine(String.Empty.PadRight(50, '-'));
                    System.Diagnostics.Debug.WriteLine(relatedRelatedObj.GetText(TextFormat.Mof));
                    System.Diagnostics.Debug.WriteLine(String.Empty.PadRight(50, '-'));
                }
                System.Diagnostics.Debug.Unindent();
            }
        }
    }
}
