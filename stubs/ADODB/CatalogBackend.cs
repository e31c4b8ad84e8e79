// Part of the ADODB stand-in: connections whose provider is not ExOLEDB reach the backup catalog
// database (Access/Jet "backup.mdb", or SQL Server through SQLOLEDB), through the catalog database
// stand-in's core (stubs/Data/DataStandIn: the database as a SQLite file, the given SQL turned into
// SQLite's). Its errors come back as COM errors, as ADO raises them.
using System;
using System.Runtime.InteropServices;
using DataStandIn;

namespace ADODB
{
    internal static class CatalogBackend
    {
        internal static Database Open(string provider, string connectionString)
        {
            bool sqlServer = provider != null && provider.StartsWith("SQL", StringComparison.OrdinalIgnoreCase);
            try
            {
                return Database.Open(connectionString, sqlServer);
            }
            catch (Exception ex)
            {
                throw new COMException(ex.Message, unchecked((int)0x80004005));
            }
        }

        internal static StandInDataReader Query(Database db, string sql)
        {
            try
            {
                return db.Query(sql);
            }
            catch (Exception ex)
            {
                throw new COMException(ex.Message, unchecked((int)0x80040E14));
            }
        }
    }
}
