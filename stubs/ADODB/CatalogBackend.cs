// Part of the ADODB stand-in: the seam to the backup catalog database (Access/Jet "backup.mdb" or
// SQL Server), for connections whose provider is not ExOLEDB. Opener turns (provider, connection
// string, user, password) into an open ADO.NET connection; the catalog database stand-in fills it.
// While it is empty, opening such a connection fails as ADO does for a provider that is not installed.
using System;
using System.Data;
using System.Runtime.InteropServices;

namespace ADODB
{
    public static class CatalogBackend
    {
        /// <summary>provider, connection string, user, password -> ADO.NET connection (opened here if it is not).</summary>
        public static Func<string, string, string, string, IDbConnection> Opener;

        internal static IDbConnection Open(string provider, string connectionString, string user, string password, int timeout)
        {
            Func<string, string, string, string, IDbConnection> opener = Opener;
            if (opener == null)
                throw new COMException("Provider cannot be found. It may not be properly installed. (" + provider + ")", unchecked((int)0x800A0E7A));
            IDbConnection c = opener(provider, connectionString, user, password);
            if (c.State != ConnectionState.Open)
                c.Open();
            return c;
        }
    }
}
