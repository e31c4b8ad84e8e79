// Stands in for the errors the Jet and SQL Server engines report: SQLite's errors with the numbers the callers test.
using System;
using System.Collections.Generic;
using System.Data.Odbc;

namespace DataStandIn
{
    /// <summary>One error the engine reported.</summary>
    public sealed class StandInError
    {
        public StandInError(string message, int number, string sqlState, string source)
        {
            Message = message; Number = number; SqlState = sqlState; Source = source;
        }
        public string Message { get; private set; }
        /// <summary>SQL Server's number for the error where one fits (547 constraint, 208 no such table ...), else SQLite's code.</summary>
        public int Number { get; private set; }
        public string SqlState { get; private set; }
        public string Source { get; private set; }
        public override string ToString() { return Message; }
    }

    /// <summary>A failed open or statement. The shims turn it into OleDbException, SqlException or OdbcException.</summary>
    public class StandInException : Exception
    {
        public StandInException(string message, int number, string sqlState = "HY000")
            : base(message)
        {
            Errors = new[] { new StandInError(message, number, sqlState, "SQLite") };
        }

        public StandInException(OdbcException e)
            : base(e.Message, e)
        {
            var list = new List<StandInError>();
            foreach (OdbcError err in e.Errors)
                list.Add(new StandInError(err.Message, NumberOf(err.Message, err.NativeError), err.SQLState, err.Source));
            Errors = list;
        }

        public IList<StandInError> Errors { get; private set; }

        /// <summary>The first error's number.</summary>
        public int Number { get { return Errors.Count > 0 ? Errors[0].Number : 0; } }

        private static int NumberOf(string message, int native)
        {
            string m = message.ToLowerInvariant();
            if (m.Contains("foreign key constraint")) return 547;
            if (m.Contains("unique constraint") || m.Contains("primary key")) return 2627;
            if (m.Contains("not null constraint")) return 515;
            if (m.Contains("no such table")) return 208;
            if (m.Contains("no such column")) return 207;
            if (m.Contains("syntax error")) return 102;
            return native;
        }
    }
}
