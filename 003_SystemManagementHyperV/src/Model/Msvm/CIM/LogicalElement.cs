/*
 * Adds no members; only passes the WMI object up to ManagedSystemElement.
 */
namespace System.Management.HyperV.Model.Msvm.CIM
{
    public abstract class LogicalElement : ManagedSystemElement
    {
        protected LogicalElement(ManagementObject wmiInstance) : base(wmiInstance) { }
    }
}
