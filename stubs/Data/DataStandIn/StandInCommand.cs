// Stands in for the Jet and SQL Server commands (base of OleDbCommand, SqlCommand, OdbcCommand in stubs/Data): the SQL is
// translated by SqlDialect and run on SQLite; OleDb and ODBC bind parameters by position, SqlClient by name.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.Odbc;

namespace DataStandIn
{
    public abstract class StandInCommand : DbCommand
    {
        private StandInConnection _connection;
        private DbTransaction _transaction;
        private StandInParameterCollection _parameters;
        private string _text = "";

        protected StandInCommand()
        {
            CommandTimeout = 30;
            CommandType = CommandType.Text;
            UpdatedRowSource = UpdateRowSource.Both;
        }

        /// <summary>True where parameters bind by name (SqlClient), false where by position (OleDb, ODBC).</summary>
        protected abstract bool BindByName { get; }
        /// <summary>The shim's parameter collection type.</summary>
        protected abstract StandInParameterCollection CreateParameterCollection();
        /// <summary>The shim's data reader type.</summary>
        protected abstract StandInDataReader CreateReader(ReaderSource source);

        public override string CommandText { get { return _text; } set { _text = value ?? ""; } }
        public override int CommandTimeout { get; set; }
        public override CommandType CommandType { get; set; }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }

        protected override DbConnection DbConnection
        {
            get { return _connection; }
            set { _connection = (StandInConnection)value; }
        }

        protected override DbTransaction DbTransaction
        {
            get { return _transaction; }
            set { _transaction = value; }
        }

        protected override DbParameterCollection DbParameterCollection
        {
            get { return _parameters ?? (_parameters = CreateParameterCollection()); }
        }

        public override void Prepare() { }
        public override void Cancel() { }

        public override int ExecuteNonQuery()
        {
            using (OdbcCommand cmd = Build())
                return Guard(() => Database.Run(() => cmd.ExecuteNonQuery()));
        }

        public override object ExecuteScalar()
        {
            using (OdbcCommand cmd = Build())
                return Guard(() => Database.Run(() => cmd.ExecuteScalar()));
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            OdbcCommand cmd = Build();
            StandInConnection connection = _connection;
            return CreateReader(Guard(() => connection.Db.Reader(cmd, behavior, connection.Close, connection.CreateException)));
        }

        private T Guard<T>(Func<T> action)
        {
            try { return action(); }
            catch (StandInException e) { throw _connection.CreateException(e); }
        }

        // The translated statement with its values in marker order.
        private OdbcCommand Build()
        {
            if (_connection == null)
                throw new InvalidOperationException("ExecuteReader: Connection property has not been initialized.");
            string sql = CommandType == CommandType.Text ? _text : "SELECT * FROM [" + _text.Trim('[', ']') + "]";
            IList<string> markers;
            string translated = SqlDialect.Translate(sql, out markers);
            var values = new List<object>();
            var parameters = (StandInParameterCollection)DbParameterCollection;
            for (int i = 0; i < markers.Count; i++)
            {
                DbParameter p = BindByName && markers[i] != null ? parameters.Find(markers[i]) : (i < parameters.Count ? parameters[i] : null);
                if (p == null)
                    throw _connection.CreateException(new StandInException(
                        BindByName ? "Must declare the scalar variable \"" + markers[i] + "\"." : "No value given for one or more required parameters.",
                        BindByName ? 137 : -1, "07002"));
                values.Add(p.Value);
            }
            return Guard(() => _connection.Db.Translated(translated, values));
        }
    }
}
