// Stands in for the Jet and SQL Server engines: where a connection string's database lives as a SQLite file.
using System;
using System.Configuration;
using System.Data.Common;
using System.IO;

namespace DataStandIn
{
    /// <summary>The engine a connection string names.</summary>
    public enum EngineKind
    {
        /// <summary>An Access/Jet file (OleDb Jet provider, ODBC Access driver) or a SQLite file named by ODBC.</summary>
        Jet,
        /// <summary>A SQL Server database: one SQLite file per database in <see cref="Target.SqlServerFolder"/>.</summary>
        SqlServer
    }

    /// <summary>The SQLite file that stands for the database a connection string names.</summary>
    public sealed class Target
    {
        /// <summary>Environment variable naming the folder that holds the SQL Server stand-in's databases.</summary>
        public const string SqlServerFolderVariable = "SQLSERVER_STANDIN_DIR";
        /// <summary>App setting (appSettings key) read when the environment variable is not set.</summary>
        public const string SqlServerFolderSetting = "SqlServerStandInDir";

        public EngineKind Kind { get; private set; }
        /// <summary>The SQLite file.</summary>
        public string Path { get; private set; }
        /// <summary>The database name (SQL Server) or the file name (Jet).</summary>
        public string Name { get; private set; }
        /// <summary>The server named (SQL Server), else the file path.</summary>
        public string Server { get; private set; }

        /// <summary>The folder holding the SQL Server stand-in's databases, one "name.db" file each.</summary>
        public static string SqlServerFolder
        {
            get
            {
                string folder = Environment.GetEnvironmentVariable(SqlServerFolderVariable);
                if (string.IsNullOrEmpty(folder))
                    folder = ConfigurationManager.AppSettings[SqlServerFolderSetting];
                if (string.IsNullOrEmpty(folder))
                    folder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SqlServerStandIn");
                return folder;
            }
        }

        /// <summary>Reads a connection string. <paramref name="sqlServer"/> forces the SQL Server reading (SqlClient).</summary>
        public static Target Resolve(string connectionString, bool sqlServer = false)
        {
            var b = new DbConnectionStringBuilder();
            try { b.ConnectionString = connectionString ?? ""; }
            catch (ArgumentException) { b = new DbConnectionStringBuilder(true); b.ConnectionString = connectionString; }
            string provider = Get(b, "Provider") ?? "";
            string driver = Get(b, "Driver") ?? "";
            if (sqlServer || b.ContainsKey("Initial Catalog") || b.ContainsKey("Server")
                || provider.StartsWith("SQL", StringComparison.OrdinalIgnoreCase) || provider.StartsWith("MSOLEDBSQL", StringComparison.OrdinalIgnoreCase)
                || driver.IndexOf("SQL Server", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                string name = Get(b, "Initial Catalog") ?? Get(b, "Database") ?? "master";
                return new Target
                {
                    Kind = EngineKind.SqlServer,
                    Name = name,
                    Server = Get(b, "Data Source") ?? Get(b, "Server") ?? "(local)",
                    Path = System.IO.Path.Combine(SqlServerFolder, name + ".db")
                };
            }
            string file = Get(b, "Dbq") ?? Get(b, "Database") ?? Get(b, "Data Source");
            if (string.IsNullOrEmpty(file))
                throw new ArgumentException("The connection string names no database file.");
            file = AnyCase(LocalPath(file));
            return new Target { Kind = EngineKind.Jet, Name = System.IO.Path.GetFileName(file), Server = file, Path = file };
        }

        /// <summary>A path as the code builds it (backslashes, a drive letter) as a path of this machine, as MONO_IOMAP reads it.</summary>
        public static string LocalPath(string path)
        {
            if (System.IO.Path.DirectorySeparatorChar == '\\')
                return path;
            path = path.Trim().Trim('"').Replace('\\', '/');
            if (path.Length >= 2 && path[1] == ':' && char.IsLetter(path[0]))
                path = path.Substring(2);
            while (path.Contains("//"))
                path = path.Replace("//", "/");
            return path;
        }

        // Windows finds a file whatever the case of its name (Backup.mdb is backup.mdb): the file that exists so named.
        private static string AnyCase(string file)
        {
            string dir = System.IO.Path.GetDirectoryName(file);
            if (File.Exists(file) || string.IsNullOrEmpty(dir) || !Directory.Exists(dir))
                return file;
            foreach (string f in Directory.GetFiles(dir))
                if (string.Equals(System.IO.Path.GetFileName(f), System.IO.Path.GetFileName(file), StringComparison.OrdinalIgnoreCase))
                    return f;
            return file;
        }

        /// <summary>The ODBC connection string that opens the SQLite file.</summary>
        public string OdbcConnectionString
        {
            get { return "Driver=SQLite3;Database=" + Path + ";Timeout=10000;NoCreat=1"; }
        }

        private static string Get(DbConnectionStringBuilder b, string key)
        {
            object v;
            return b.TryGetValue(key, out v) && v != null && v.ToString().Length > 0 ? v.ToString() : null;
        }
    }
}
