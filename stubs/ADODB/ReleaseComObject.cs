// Stand-in for System.Runtime.InteropServices.Marshal.ReleaseComObject, linked as source into the
// projects that call it (a type in a project's own source wins over mscorlib's, warning CS0436).
// Mono has no COM runtime, and the framework's ReleaseComObject throws ArgumentException for any
// object that is not a runtime-callable wrapper - such as the ADODB/CDO stand-ins. Here a stand-in
// (ComStandIn.IComObject) passes with a count of 0, as a released COM object would; every other
// object goes to the framework's method, so real COM objects are released as before.
using System.Reflection;

namespace System.Runtime.InteropServices
{
    internal static class Marshal
    {
        private static readonly MethodInfo FrameworkRelease =
            typeof(ComImportAttribute).Assembly.GetType("System.Runtime.InteropServices.Marshal")
                .GetMethod("ReleaseComObject", new Type[] { typeof(object) });

        public static int ReleaseComObject(object o)
        {
            if (o is ComStandIn.IComObject)
                return 0;
            try
            {
                return (int)FrameworkRelease.Invoke(null, new object[] { o });
            }
            catch (TargetInvocationException ex)
            {
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw();
                throw;
            }
        }
    }
}
