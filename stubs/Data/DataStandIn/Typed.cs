// Stands in for the typed surface the Jet and SQL Server ADO.NET classes share (OleDb*, Sql*, Odbc* in stubs/Data derive
// from these and add only their constructors and provider-specific members).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace DataStandIn
{
    public abstract class StandInConnection<TCommand, TTransaction> : StandInConnection
        where TCommand : DbCommand, new()
        where TTransaction : StandInTransaction
    {
        protected StandInConnection(bool sqlServer) : base(sqlServer) { }

        public new TCommand CreateCommand() { return (TCommand)CreateDbCommand(); }
        public new TTransaction BeginTransaction() { return (TTransaction)BeginDbTransaction(IsolationLevel.Unspecified); }
        public new TTransaction BeginTransaction(IsolationLevel isolationLevel) { return (TTransaction)BeginDbTransaction(isolationLevel); }

        protected override DbCommand CreateDbCommand()
        {
            var cmd = new TCommand();
            cmd.Connection = this;
            return cmd;
        }
    }

    public abstract class StandInCommand<TConnection, TTransaction, TParameter, TParameters, TReader> : StandInCommand
        where TConnection : StandInConnection
        where TTransaction : StandInTransaction
        where TParameter : StandInParameter, new()
        where TParameters : StandInParameterCollection<TParameter>, new()
        where TReader : StandInDataReader
    {
        protected StandInCommand(string commandText, TConnection connection, TTransaction transaction)
        {
            CommandText = commandText;
            Connection = connection;
            Transaction = transaction;
        }

        public new TConnection Connection { get { return (TConnection)DbConnection; } set { DbConnection = value; } }
        public new TTransaction Transaction { get { return (TTransaction)DbTransaction; } set { DbTransaction = value; } }
        public new TParameters Parameters { get { return (TParameters)DbParameterCollection; } }
        public new TParameter CreateParameter() { return new TParameter(); }
        public new TReader ExecuteReader() { return (TReader)ExecuteDbDataReader(CommandBehavior.Default); }
        public new TReader ExecuteReader(CommandBehavior behavior) { return (TReader)ExecuteDbDataReader(behavior); }

        protected override DbParameter CreateDbParameter() { return new TParameter(); }
        protected override StandInParameterCollection CreateParameterCollection() { return new TParameters(); }
    }

    public abstract class StandInParameterCollection<TParameter> : StandInParameterCollection
        where TParameter : StandInParameter, new()
    {
        public new TParameter this[int index] { get { return (TParameter)GetParameter(index); } set { SetParameter(index, value); } }
        public new TParameter this[string parameterName] { get { return (TParameter)GetParameter(parameterName); } set { SetParameter(parameterName, value); } }

        public TParameter Add(TParameter value)
        {
            base.Add(value);
            return value;
        }

        public TParameter AddWithValue(string parameterName, object value)
        {
            return Add(new TParameter { ParameterName = parameterName, Value = value });
        }
    }

    public abstract class StandInTransaction<TConnection> : StandInTransaction
        where TConnection : StandInConnection
    {
        protected StandInTransaction(TConnection connection, IsolationLevel level) : base(connection, level) { }

        public new TConnection Connection { get { return (TConnection)DbConnection; } }
    }

    public abstract class StandInDataAdapter<TCommand> : DbDataAdapter
        where TCommand : DbCommand
    {
        protected StandInDataAdapter(TCommand selectCommand)
        {
            SelectCommand = selectCommand;
        }

        public new TCommand SelectCommand { get { return (TCommand)base.SelectCommand; } set { base.SelectCommand = value; } }
        public new TCommand InsertCommand { get { return (TCommand)base.InsertCommand; } set { base.InsertCommand = value; } }
        public new TCommand UpdateCommand { get { return (TCommand)base.UpdateCommand; } set { base.UpdateCommand = value; } }
        public new TCommand DeleteCommand { get { return (TCommand)base.DeleteCommand; } set { base.DeleteCommand = value; } }
    }

    /// <summary>The errors of a shim's exception (OleDbErrorCollection, SqlErrorCollection, OdbcErrorCollection).</summary>
    public abstract class StandInErrorCollection<TError> : ICollection, IEnumerable<TError>
    {
        private readonly List<TError> _items = new List<TError>();

        protected StandInErrorCollection(StandInException error, Func<StandInError, TError> make)
        {
            foreach (StandInError e in error.Errors) _items.Add(make(e));
        }

        public int Count { get { return _items.Count; } }
        public TError this[int index] { get { return _items[index]; } }
        public bool IsSynchronized { get { return false; } }
        public object SyncRoot { get { return this; } }
        public void CopyTo(Array array, int index) { ((ICollection)_items).CopyTo(array, index); }
        public IEnumerator GetEnumerator() { return _items.GetEnumerator(); }
        IEnumerator<TError> IEnumerable<TError>.GetEnumerator() { return _items.GetEnumerator(); }
    }
}
