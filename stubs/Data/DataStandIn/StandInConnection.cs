// Stands in for the Jet and SQL Server connections (base of OleDbConnection, SqlConnection, OdbcConnection in stubs/Data).
using System;
using System.Data;
using System.Data.Common;

namespace DataStandIn
{
    public abstract class StandInConnection : DbConnection
    {
        private readonly bool _sqlServer;
        private string _connectionString = "";
        private Database _db;

        /// <param name="sqlServer">True for SqlClient: every connection string names a SQL Server database.</param>
        protected StandInConnection(bool sqlServer)
        {
            _sqlServer = sqlServer;
        }

        /// <summary>The shim's own exception type (OleDbException, SqlException, OdbcException) for an engine error.</summary>
        protected internal abstract Exception CreateException(StandInException error);

        /// <summary>The shim's own transaction type.</summary>
        protected abstract StandInTransaction CreateTransaction(IsolationLevel level);

        /// <summary>The open database (for commands).</summary>
        internal Database Db
        {
            get
            {
                if (_db == null)
                    throw new InvalidOperationException("ExecuteReader requires an open and available Connection. The connection's current state is closed.");
                return _db;
            }
        }

        public override string ConnectionString
        {
            get { return _connectionString; }
            set
            {
                if (_db != null)
                    throw new InvalidOperationException("Not allowed to change the 'ConnectionString' property. The connection's current state is open.");
                _connectionString = value ?? "";
            }
        }

        public override string Database { get { try { return Resolve().Name; } catch (ArgumentException) { return ""; } } }
        public override string DataSource { get { try { return Resolve().Server; } catch (ArgumentException) { return ""; } } }
        public override string ServerVersion { get { return "SQLite stand-in"; } }
        public override ConnectionState State { get { return _db == null ? ConnectionState.Closed : ConnectionState.Open; } }

        public override void Open()
        {
            if (_db != null)
                throw new InvalidOperationException("The connection was not closed. The connection's current state is open.");
            Target target = Resolve();
            try { _db = DataStandIn.Database.Open(target); }
            catch (StandInException e) { throw CreateException(e); }
            OnStateChange(new StateChangeEventArgs(ConnectionState.Closed, ConnectionState.Open));
        }

        public override void Close()
        {
            if (_db == null) return;
            _db.Dispose();
            _db = null;
            OnStateChange(new StateChangeEventArgs(ConnectionState.Open, ConnectionState.Closed));
        }

        public override void ChangeDatabase(string databaseName)
        {
            throw new NotSupportedException("ChangeDatabase");
        }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            try { Db.BeginTransaction(isolationLevel); }
            catch (StandInException e) { throw CreateException(e); }
            return CreateTransaction(isolationLevel);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) Close();
            base.Dispose(disposing);
        }

        private Target Resolve()
        {
            return Target.Resolve(_connectionString, _sqlServer);
        }
    }

    /// <summary>Base of the shims' transactions.</summary>
    public abstract class StandInTransaction : DbTransaction
    {
        private readonly StandInConnection _connection;
        private readonly IsolationLevel _level;
        private bool _done;

        protected StandInTransaction(StandInConnection connection, IsolationLevel level)
        {
            _connection = connection;
            _level = level;
        }

        protected override DbConnection DbConnection { get { return _done ? null : _connection; } }
        public override IsolationLevel IsolationLevel { get { return _level; } }

        public override void Commit() { End(true); }
        public override void Rollback() { End(false); }

        protected override void Dispose(bool disposing)
        {
            if (disposing && !_done && _connection.State == ConnectionState.Open && _connection.Db.InTransaction)
                End(false);
            base.Dispose(disposing);
        }

        private void End(bool commit)
        {
            if (_done)
                throw new InvalidOperationException("This transaction has completed; it is no longer usable.");
            try
            {
                if (commit) _connection.Db.Commit();
                else _connection.Db.Rollback();
            }
            catch (StandInException e) { throw _connection.CreateException(e); }
            _done = true;
        }
    }
}
