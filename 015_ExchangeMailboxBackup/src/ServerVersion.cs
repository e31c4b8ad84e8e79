/*
 * Holds four integer version parts read from a PowerShell object. It answers the version-range
 * questions that ExchangeServer.IsSupported uses.
 */
using System.Management.Automation;

namespace Exchange.Mailbox.Backup
{
    public class ServerVersion
    {
        public readonly int Major;
        public readonly int Minor;
        public readonly int Revision;
        public readonly int Build;

        public ServerVersion(PSObject ob)
        {
            // Each member must hold a boxed int; any other type throws InvalidCastException when
            // unboxed.
            Major =(int)ob.Members["Major"].Value;
            Minor =(int)ob.Members["Minor"].Value;
            Revision =(int)ob.Members["Revision"].Value;
            Build =(int)ob.Members["Build"].Value;
        }

        public bool IsExch2010
        {
            get
            {
                return Major == 14;
            }
        }

        public bool IsExch2010SP1OrUp
        {
            get
            {
                return Major == 14 && Minor >= 1;
            }
        }

        public bool IsExch2007
        {
            get
            {
                return Major == 8;
            }
        }

        public bool IsExch2007SP3OrUp
        {
            get
            {
                // Build is tested apart from Minor. So 8.3 with build 83 passes, 8.3 with build 82
                // fails, and 8.4 with build 50 also fails.
                return Major == 8 && Minor >= 3 && Build >= 83;
            }
        }

        public override string ToString()
        {
            // Leaves out Revision: Major 14, Minor 1, Build 218 prints "14.1.218".
            return Major + "." + Minor + "." + Build;
        }
    }
}
