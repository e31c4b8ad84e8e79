// Stands in for the installer's empty catalog (backup.mdb or the SQL Server catalog database): makes one from db/catalog.sql.
using System.IO;

namespace DataStandIn
{
    public static class Catalog
    {
        /// <summary>The schema script (db/catalog.sql).</summary>
        public static string Script
        {
            get
            {
                using (Stream s = typeof(Catalog).Assembly.GetManifestResourceStream("DataStandIn.catalog.sql"))
                using (var r = new StreamReader(s))
                    return r.ReadToEnd();
            }
        }

        /// <summary>Makes the catalog a Jet, SQL Server or ODBC connection string names (a new SQLite file with the
        /// schema). <paramref name="sqlServer"/> reads the string as SqlClient does.</summary>
        public static void Create(string connectionString, bool sqlServer = false)
        {
            using (Database db = Database.Create(connectionString, sqlServer))
                db.ExecuteScript(Script);
        }

        /// <summary>Makes a catalog file at a path (e.g. the backup.mdb a Jet connection string names).</summary>
        public static void CreateFile(string path)
        {
            Create("Data Source=" + path);
        }
    }
}
