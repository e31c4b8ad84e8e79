// Stands in for System.Data.OleDb (not implemented on Mono) with the Jet and SQLOLEDB providers: compiled into each
// C# project that uses it (a source type wins over System.Data's, CS0436); the work is done by stubs/Data/DataStandIn.
using System.Data;
using System.Data.Common;
using DataStandIn;

namespace System.Data.OleDb
{
    public sealed class OleDbConnection : StandInConnection<OleDbCommand, OleDbTransaction>
    {
        public OleDbConnection() : base(false) { }
        public OleDbConnection(string connectionString) : base(false) { ConnectionString = connectionString; }

        protected override Exception CreateException(StandInException error) { return new OleDbException(error); }
        protected override StandInTransaction CreateTransaction(IsolationLevel level) { return new OleDbTransaction(this, level); }
    }

    public sealed class OleDbCommand : StandInCommand<OleDbConnection, OleDbTransaction, OleDbParameter, OleDbParameterCollection, OleDbDataReader>
    {
        public OleDbCommand() : this(null, null, null) { }
        public OleDbCommand(string cmdText) : this(cmdText, null, null) { }
        public OleDbCommand(string cmdText, OleDbConnection connection) : this(cmdText, connection, null) { }
        public OleDbCommand(string cmdText, OleDbConnection connection, OleDbTransaction transaction) : base(cmdText, connection, transaction) { }

        protected override bool BindByName { get { return false; } }
        protected override StandInDataReader CreateReader(ReaderSource source) { return new OleDbDataReader(source); }
    }

    public sealed class OleDbDataReader : StandInDataReader
    {
        internal OleDbDataReader(ReaderSource source) : base(source) { }
    }

    public sealed class OleDbTransaction : StandInTransaction<OleDbConnection>
    {
        internal OleDbTransaction(OleDbConnection connection, IsolationLevel level) : base(connection, level) { }
    }

    public sealed class OleDbDataAdapter : StandInDataAdapter<OleDbCommand>
    {
        public OleDbDataAdapter() : base(null) { }
        public OleDbDataAdapter(OleDbCommand selectCommand) : base(selectCommand) { }
        public OleDbDataAdapter(string selectCommandText, OleDbConnection selectConnection) : base(new OleDbCommand(selectCommandText, selectConnection)) { }
        public OleDbDataAdapter(string selectCommandText, string selectConnectionString) : base(new OleDbCommand(selectCommandText, new OleDbConnection(selectConnectionString))) { }
    }

    public sealed class OleDbParameter : StandInParameter
    {
        public OleDbParameter() { }
        public OleDbParameter(string name, object value) { ParameterName = name; Value = value; }
        public OleDbParameter(string name, OleDbType dataType) { ParameterName = name; OleDbType = dataType; }
        public OleDbParameter(string name, OleDbType dataType, int size) : this(name, dataType) { Size = size; }

        public OleDbType OleDbType { get; set; }
    }

    public sealed class OleDbParameterCollection : StandInParameterCollection<OleDbParameter>
    {
        public OleDbParameter Add(string parameterName, OleDbType oleDbType) { return Add(new OleDbParameter(parameterName, oleDbType)); }
        public OleDbParameter Add(string parameterName, OleDbType oleDbType, int size) { return Add(new OleDbParameter(parameterName, oleDbType, size)); }
    }

    public sealed class OleDbException : DbException
    {
        internal OleDbException(StandInException error) : base(error.Message, error)
        {
            Errors = new OleDbErrorCollection(error);
            HResult = -2147467259;
        }

        public OleDbErrorCollection Errors { get; private set; }
    }

    public sealed class OleDbErrorCollection : StandInErrorCollection<OleDbError>
    {
        internal OleDbErrorCollection(StandInException error) : base(error, e => new OleDbError(e)) { }
    }

    public sealed class OleDbError
    {
        private readonly StandInError _error;
        internal OleDbError(StandInError error) { _error = error; }

        public string Message { get { return _error.Message; } }
        public int NativeError { get { return _error.Number; } }
        public string Source { get { return _error.Source; } }
        public string SQLState { get { return _error.SqlState; } }
        public override string ToString() { return Message; }
    }
}
