// Stands in for a Jet (.mdb) or SQL Server database: one open SQLite file, reached through System.Data.Odbc with the
// SQLite3 ODBC driver; every statement goes through SqlDialect first.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.Odbc;
using System.IO;

namespace DataStandIn
{
    /// <summary>
    /// An open database. The public face for any caller that is not an ADO.NET shim (the ADODB stand-in, tests):
    /// <c>using (var db = Database.Open(connectionString)) { db.Execute("UPDATE t SET a=? WHERE id=?", 1, 2); }</c>.
    /// Values bind to the <c>?</c> and <c>@name</c> markers in the order they stand in the statement.
    /// </summary>
    public sealed class Database : IDisposable
    {
        private OdbcConnection _odbc;
        private OdbcTransaction _transaction;

        private Database(Target target)
        {
            Target = target;
        }

        /// <summary>Where the database lives and what engine it stands for.</summary>
        public Target Target { get; private set; }

        /// <summary>True while a transaction begun here is pending.</summary>
        public bool InTransaction { get { return _transaction != null; } }

        /// <summary>Opens the database a Jet, SQL Server or ODBC connection string names; it must exist, as the
        /// engines require. <paramref name="sqlServer"/> reads the string as SqlClient does.</summary>
        public static Database Open(string connectionString, bool sqlServer = false)
        {
            return Open(Target.Resolve(connectionString, sqlServer));
        }

        /// <summary>Makes the database a connection string names (an empty SQLite file) where it is missing, and opens it.</summary>
        public static Database Create(string connectionString, bool sqlServer = false)
        {
            Target target = Target.Resolve(connectionString, sqlServer);
            string folder = Path.GetDirectoryName(Path.GetFullPath(target.Path));
            Directory.CreateDirectory(folder);
            bool made = !File.Exists(target.Path);
            if (made)
                File.WriteAllBytes(target.Path, new byte[0]);
            Database db = Open(target);
            if (made)
                db.Execute("PRAGMA journal_mode=WAL");
            return db;
        }

        internal static Database Open(Target target)
        {
            if (!File.Exists(target.Path))
            {
                if (target.Kind == EngineKind.SqlServer)
                    throw new StandInException("Cannot open database \"" + target.Name + "\" requested by the login. The login failed.", 4060, "42000");
                throw new StandInException("Could not find file '" + target.Path + "'.", -1, "HY000");
            }
            var db = new Database(target);
            db._odbc = new OdbcConnection(target.OdbcConnectionString);
            try { db._odbc.Open(); }
            catch (OdbcException e) { db._odbc.Dispose(); throw new StandInException(e); }
            return db;
        }

        /// <summary>Runs a statement; returns the rows it changed.</summary>
        public int Execute(string sql, params object[] values)
        {
            using (OdbcCommand cmd = Command(sql, values))
                return Run(() => cmd.ExecuteNonQuery());
        }

        /// <summary>The first column of the first row, or null.</summary>
        public object Scalar(string sql, params object[] values)
        {
            using (OdbcCommand cmd = Command(sql, values))
                return Run(() => cmd.ExecuteScalar());
        }

        /// <summary>A reader over the rows (its typed getters convert what SQLite keeps to the type asked for).</summary>
        public StandInDataReader Query(string sql, params object[] values)
        {
            return new StandInDataReader(Reader(Command(sql, values), CommandBehavior.Default, null, e => e));
        }

        /// <summary>The rows in a table.</summary>
        public DataTable Fill(string sql, params object[] values)
        {
            var table = new DataTable();
            using (StandInDataReader reader = Query(sql, values))
                table.Load(reader);
            return table;
        }

        /// <summary>Runs a script: statements split at the semicolons.</summary>
        public void ExecuteScript(string script)
        {
            foreach (string statement in SqlDialect.SplitStatements(script))
                Execute(statement);
        }

        public void BeginTransaction(IsolationLevel level)
        {
            if (_transaction != null)
                throw new InvalidOperationException("A transaction is already pending on this connection.");
            _transaction = Run(() => level == IsolationLevel.Unspecified ? _odbc.BeginTransaction() : _odbc.BeginTransaction(level));
        }

        public void Commit()
        {
            OdbcTransaction tx = Pending();
            Run(() => { tx.Commit(); return 0; });
        }

        public void Rollback()
        {
            OdbcTransaction tx = Pending();
            Run(() => { tx.Rollback(); return 0; });
        }

        public void Dispose()
        {
            if (_odbc == null) return;
            if (_transaction != null)
            {
                try { _transaction.Rollback(); } catch (OdbcException) { }
                _transaction = null;
            }
            _odbc.Dispose();
            _odbc = null;
        }

        // ---- for the ADO.NET shims ----

        /// <summary>A command for a translated statement; values bind to its markers in order.</summary>
        internal OdbcCommand Translated(string translatedSql, IList<object> values)
        {
            if (_odbc == null)
                throw new InvalidOperationException("The connection is closed.");
            OdbcCommand cmd = _odbc.CreateCommand();
            cmd.CommandText = translatedSql;
            cmd.Transaction = _transaction;
            for (int i = 0; i < values.Count; i++)
                cmd.Parameters.Add(new OdbcParameter("p" + i, Stored(values[i])));
            return cmd;
        }

        internal ReaderSource Reader(OdbcCommand cmd, CommandBehavior behavior, Action closeConnection, Func<StandInException, Exception> error)
        {
            try
            {
                OdbcDataReader inner = Run(() => cmd.ExecuteReader());
                return new ReaderSource(inner, cmd, (behavior & CommandBehavior.CloseConnection) != 0 ? closeConnection : null, error);
            }
            catch
            {
                cmd.Dispose();
                throw;
            }
        }

        internal static T Run<T>(Func<T> action)
        {
            try { return action(); }
            catch (OdbcException e) { throw new StandInException(e); }
        }

        private OdbcCommand Command(string sql, object[] values)
        {
            IList<string> markers;
            string text = SqlDialect.Translate(sql, out markers);
            if (markers.Count != (values ?? new object[0]).Length)
                throw new ArgumentException("The statement has " + markers.Count + " parameter markers and " + (values ?? new object[0]).Length + " values were given.");
            return Translated(text, values ?? new object[0]);
        }

        private OdbcTransaction Pending()
        {
            OdbcTransaction tx = _transaction;
            if (tx == null)
                throw new InvalidOperationException("No transaction is pending.");
            _transaction = null;
            return tx;
        }

        // A value as the file keeps it: dates as ISO text, Jet's True as -1, SQL Server's as 1.
        private object Stored(object value)
        {
            if (value == null || value is DBNull) return DBNull.Value;
            if (value is DateTime) return SqlDialect.FormatDate((DateTime)value);
            if (value is bool) return (bool)value ? (Target.Kind == EngineKind.Jet ? -1 : 1) : 0;
            if (value is Enum) return Convert.ToInt32(value);
            if (value is char || value is Guid || value is TimeSpan) return value.ToString();
            return value;
        }
    }

    /// <summary>What a shim's data reader reads from (opaque to callers).</summary>
    public sealed class ReaderSource
    {
        internal ReaderSource(OdbcDataReader reader, OdbcCommand command, Action closeConnection, Func<StandInException, Exception> error)
        {
            Reader = reader; Command = command; CloseConnection = closeConnection; Error = error;
        }
        internal OdbcDataReader Reader { get; private set; }
        internal OdbcCommand Command { get; private set; }
        internal Action CloseConnection { get; private set; }
        /// <summary>The shim's exception for an error met while reading.</summary>
        internal Func<StandInException, Exception> Error { get; private set; }
    }
}
