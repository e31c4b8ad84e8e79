// Stands in for System.Data.SqlClient (no SQL Server runs here): compiled into each C# project that uses it (a source
// type wins over System.Data's, CS0436). Each database is a SQLite file in the folder the SQLSERVER_STANDIN_DIR setting
// names; the work is done by stubs/Data/DataStandIn.
using System.Data;
using System.Data.Common;
using DataStandIn;

namespace System.Data.SqlClient
{
    public sealed class SqlConnection : StandInConnection<SqlCommand, SqlTransaction>
    {
        public SqlConnection() : base(true) { }
        public SqlConnection(string connectionString) : base(true) { ConnectionString = connectionString; }

        protected override Exception CreateException(StandInException error) { return new SqlException(error, DataSource); }
        protected override StandInTransaction CreateTransaction(IsolationLevel level) { return new SqlTransaction(this, level); }
    }

    public sealed class SqlCommand : StandInCommand<SqlConnection, SqlTransaction, SqlParameter, SqlParameterCollection, SqlDataReader>
    {
        public SqlCommand() : this(null, null, null) { }
        public SqlCommand(string cmdText) : this(cmdText, null, null) { }
        public SqlCommand(string cmdText, SqlConnection connection) : this(cmdText, connection, null) { }
        public SqlCommand(string cmdText, SqlConnection connection, SqlTransaction transaction) : base(cmdText, connection, transaction) { }

        protected override bool BindByName { get { return true; } }
        protected override StandInDataReader CreateReader(ReaderSource source) { return new SqlDataReader(source); }
    }

    public sealed class SqlDataReader : StandInDataReader
    {
        internal SqlDataReader(ReaderSource source) : base(source) { }
    }

    public sealed class SqlTransaction : StandInTransaction<SqlConnection>
    {
        internal SqlTransaction(SqlConnection connection, IsolationLevel level) : base(connection, level) { }
    }

    public sealed class SqlDataAdapter : StandInDataAdapter<SqlCommand>
    {
        public SqlDataAdapter() : base(null) { }
        public SqlDataAdapter(SqlCommand selectCommand) : base(selectCommand) { }
        public SqlDataAdapter(string selectCommandText, SqlConnection selectConnection) : base(new SqlCommand(selectCommandText, selectConnection)) { }
        public SqlDataAdapter(string selectCommandText, string selectConnectionString) : base(new SqlCommand(selectCommandText, new SqlConnection(selectConnectionString))) { }
    }

    public sealed class SqlParameter : StandInParameter
    {
        public SqlParameter() { }
        public SqlParameter(string parameterName, object value) { ParameterName = parameterName; Value = value; }
        public SqlParameter(string parameterName, SqlDbType dbType) { ParameterName = parameterName; SqlDbType = dbType; }
        public SqlParameter(string parameterName, SqlDbType dbType, int size) : this(parameterName, dbType) { Size = size; }

        public SqlDbType SqlDbType { get; set; }
    }

    public sealed class SqlParameterCollection : StandInParameterCollection<SqlParameter>
    {
        public SqlParameter Add(string parameterName, SqlDbType sqlDbType) { return Add(new SqlParameter(parameterName, sqlDbType)); }
        public SqlParameter Add(string parameterName, SqlDbType sqlDbType, int size) { return Add(new SqlParameter(parameterName, sqlDbType, size)); }
    }

    public sealed class SqlException : DbException
    {
        internal SqlException(StandInException error, string server) : base(error.Message, error)
        {
            Errors = new SqlErrorCollection(error, server);
            HResult = -2146232060;
        }

        public SqlErrorCollection Errors { get; private set; }
        public int Number { get { return Errors.Count > 0 ? Errors[0].Number : 0; } }
        public byte Class { get { return Errors.Count > 0 ? Errors[0].Class : (byte)0; } }
        public string Server { get { return Errors.Count > 0 ? Errors[0].Server : null; } }
    }

    public sealed class SqlErrorCollection : StandInErrorCollection<SqlError>
    {
        internal SqlErrorCollection(StandInException error, string server) : base(error, e => new SqlError(e, server)) { }
    }

    public sealed class SqlError
    {
        private readonly StandInError _error;
        internal SqlError(StandInError error, string server) { _error = error; Server = server; }

        public string Message { get { return _error.Message; } }
        public int Number { get { return _error.Number; } }
        public byte Class { get { return 16; } }
        public string Server { get; private set; }
        public string Source { get { return ".Net SqlClient Data Provider"; } }
        public override string ToString() { return typeof(SqlError).FullName + ": " + Message; }
    }
}
