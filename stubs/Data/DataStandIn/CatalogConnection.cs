// Stands in for a catalog connection of a provider that has no shim of its own here (ADO's Jet and SQLOLEDB providers
// behind the ADODB stand-in): plain ADO.NET classes over the same core; errors come as StandInException.
using System;
using System.Data;

namespace DataStandIn
{
    /// <summary>An ADO.NET connection to the database a Jet, SQL Server or ODBC connection string names.</summary>
    public sealed class CatalogConnection : StandInConnection<CatalogCommand, CatalogTransaction>
    {
        public CatalogConnection() : base(false) { }
        public CatalogConnection(string connectionString) : base(false) { ConnectionString = connectionString; }

        protected internal override Exception CreateException(StandInException error) { return error; }
        protected override StandInTransaction CreateTransaction(IsolationLevel level) { return new CatalogTransaction(this, level); }
    }

    /// <summary>A command of a <see cref="CatalogConnection"/>: parameters bind by position.</summary>
    public sealed class CatalogCommand : StandInCommand<CatalogConnection, CatalogTransaction, CatalogParameter, CatalogParameterCollection, StandInDataReader>
    {
        public CatalogCommand() : base(null, null, null) { }

        protected override bool BindByName { get { return false; } }
        protected override StandInDataReader CreateReader(ReaderSource source) { return new StandInDataReader(source); }
    }

    public sealed class CatalogParameter : StandInParameter { }

    public sealed class CatalogParameterCollection : StandInParameterCollection<CatalogParameter> { }

    public sealed class CatalogTransaction : StandInTransaction<CatalogConnection>
    {
        internal CatalogTransaction(CatalogConnection connection, IsolationLevel level) : base(connection, level) { }
    }
}
