/*
 * Root of the wrapper hierarchy: it holds one WMI object and turns its properties into typed
 * getters that cast the raw indexer value on each call, with no caching. Every derived class
 * passes its instance up to this constructor.
 */
namespace System.Management.HyperV.Model.Msvm.CIM
{
    public abstract class ManagedElement
    {
        /// <summary>
        /// Every getter reads through this field, so a null value here makes each of them throw.
        /// </summary>
        protected ManagementObject WmiInstance;


        public string ElementName { get { return (string)WmiInstance["ElementName"]; } }

        public string Description { get { return (string)WmiInstance["Description"]; } }
        public string Caption { get { return (string)WmiInstance["Caption"]; } }

        /// <summary>
        /// The double-underscore members read WMI system properties such as class, path and server
        /// through the same indexer.
        /// </summary>
        protected string __CLASS { get { return (string)WmiInstance["__CLASS"]; } }
        protected string[] __DERIVATION { get { return (string[])WmiInstance["__DERIVATION"]; } }
        protected string __DYNASTY { get { return (string)WmiInstance["__DYNASTY"]; } }
        protected int __GENUS { get { return (int)WmiInstance["__GENUS"]; } }
        protected string __NAMESPACE { get { return (string)WmiInstance["__NAMESPACE"]; } }
        protected string __PATH { get { return (string)WmiInstance["__PATH"]; } }
        protected int __PROPERTY_COUNT { get { return (int)WmiInstance["__PROPERTY_COUNT"]; } }
        protected string __RELPATH { get { return (string)WmiInstance["__RELPATH"]; } }
        protected string __SERVER { get { return (string)WmiInstance["__SERVER"]; } }
        protected string __SUPERCLASS { get { return (string)WmiInstance["__SUPERCLASS"]; } }


        protected ManagedElement(ManagementObject wmiInstance)
        {
            this.WmiInstance = wmiInstance;
        }
    }
}
