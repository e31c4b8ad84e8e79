// Part of the ADODB stand-in: marks the stand-in objects (ADODB, CDO) that play COM objects,
// so that the source-linked Marshal.ReleaseComObject (ReleaseComObject.cs) lets them pass.
namespace ComStandIn
{
    /// <summary>An object that stands in for a COM object; releasing it has nothing to free.</summary>
    public interface IComObject
    {
    }
}
