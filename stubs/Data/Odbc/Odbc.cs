// Stands in for System.Data.Odbc with the Access ODBC driver ("Driver={Microsoft Access Driver (*.mdb)};Dbq=..."), which
// is not to be had here: compiled into each C# project that uses it (a source type wins over System.Data's, CS0436); the
// .mdb file is opened as SQLite, through the same ODBC underneath, by stubs/Data/DataStandIn. Only the members called.
using System.Data;
using System.Data.Common;
using DataStandIn;

namespace System.Data.Odbc
{
    public sealed class OdbcConnection : StandInConnection<OdbcCommand, OdbcTransaction>
    {
        public OdbcConnection() : base(false) { }
        public OdbcConnection(string connectionString) : base(false) { ConnectionString = connectionString; }

        protected override Exception CreateException(StandInException error) { return new OdbcException(error); }
        protected override StandInTransaction CreateTransaction(IsolationLevel level) { return new OdbcTransaction(this, level); }
    }

    public sealed class OdbcCommand : StandInCommand<OdbcConnection, OdbcTransaction, OdbcParameter, OdbcParameterCollection, OdbcDataReader>
    {
        public OdbcCommand() : base(null, null, null) { }

        protected override bool BindByName { get { return false; } }
        protected override StandInDataReader CreateReader(ReaderSource source) { return new OdbcDataReader(source); }
    }

    public sealed class OdbcDataReader : StandInDataReader
    {
        internal OdbcDataReader(ReaderSource source) : base(source) { }
    }

    public sealed class OdbcTransaction : StandInTransaction<OdbcConnection>
    {
        internal OdbcTransaction(OdbcConnection connection, IsolationLevel level) : base(connection, level) { }
    }

    public sealed class OdbcParameter : StandInParameter { }

    public sealed class OdbcParameterCollection : StandInParameterCollection<OdbcParameter> { }

    public sealed class OdbcException : DbException
    {
        internal OdbcException(StandInException error) : base(error.Message, error) { }
    }
}
