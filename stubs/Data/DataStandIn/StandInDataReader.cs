// Stands in for the Jet and SQL Server data readers (base of OleDbDataReader, SqlDataReader, OdbcDataReader in stubs/Data):
// reads SQLite rows through ODBC and gives each typed getter the type it asks for (SQLite keeps dates as text).
using System;
using System.Collections;
using System.Data;
using System.Data.Common;
using System.Globalization;

namespace DataStandIn
{
    public class StandInDataReader : DbDataReader
    {
        private readonly ReaderSource _source;
        private bool _closed;

        public StandInDataReader(ReaderSource source)
        {
            _source = source;
        }

        private IDataReader Inner { get { return _source.Reader; } }

        public override bool Read() { return Guard(() => Inner.Read()); }
        public override bool NextResult() { return false; }
        public override bool HasRows { get { return Guard(() => _source.Reader.HasRows); } }
        public override int Depth { get { return 0; } }
        public override bool IsClosed { get { return _closed; } }
        public override int RecordsAffected { get { return Inner.RecordsAffected; } }
        public override int FieldCount { get { return Inner.FieldCount; } }
        public override string GetName(int ordinal) { return Inner.GetName(ordinal); }
        public override string GetDataTypeName(int ordinal) { return Inner.GetDataTypeName(ordinal); }
        public override Type GetFieldType(int ordinal) { return Inner.GetFieldType(ordinal); }
        public override DataTable GetSchemaTable() { return Inner.GetSchemaTable(); }
        public override IEnumerator GetEnumerator() { return new DbEnumerator(this); }

        public override int GetOrdinal(string name)
        {
            for (int i = 0; i < FieldCount; i++)
                if (string.Equals(GetName(i), name, StringComparison.OrdinalIgnoreCase))
                    return i;
            throw new IndexOutOfRangeException(name);
        }

        public override object this[int ordinal] { get { return GetValue(ordinal); } }
        public override object this[string name] { get { return GetValue(GetOrdinal(name)); } }
        public override object GetValue(int ordinal) { return Inner.GetValue(ordinal); }
        public override bool IsDBNull(int ordinal) { return GetValue(ordinal) is DBNull; }

        public override int GetValues(object[] values)
        {
            int n = Math.Min(values.Length, FieldCount);
            for (int i = 0; i < n; i++) values[i] = GetValue(i);
            return n;
        }

        public override string GetString(int ordinal) { return Convert.ToString(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override int GetInt32(int ordinal) { return Convert.ToInt32(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override short GetInt16(int ordinal) { return Convert.ToInt16(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override long GetInt64(int ordinal) { return Convert.ToInt64(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override byte GetByte(int ordinal) { return Convert.ToByte(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override double GetDouble(int ordinal) { return Convert.ToDouble(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override float GetFloat(int ordinal) { return Convert.ToSingle(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override decimal GetDecimal(int ordinal) { return Convert.ToDecimal(GetValue(ordinal), CultureInfo.InvariantCulture); }
        public override char GetChar(int ordinal) { return GetString(ordinal)[0]; }

        public override bool GetBoolean(int ordinal)
        {
            object v = GetValue(ordinal);
            if (v is string)
            {
                bool b;
                return bool.TryParse((string)v, out b) ? b : Convert.ToDouble(v, CultureInfo.InvariantCulture) != 0;
            }
            return Convert.ToDouble(v, CultureInfo.InvariantCulture) != 0;
        }

        public override DateTime GetDateTime(int ordinal)
        {
            object v = GetValue(ordinal);
            if (v is string)
                return DateTime.Parse((string)v, CultureInfo.InvariantCulture);
            return Convert.ToDateTime(v, CultureInfo.InvariantCulture);
        }

        public override Guid GetGuid(int ordinal)
        {
            object v = GetValue(ordinal);
            return v is Guid ? (Guid)v : new Guid(Convert.ToString(v, CultureInfo.InvariantCulture));
        }

        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length)
        {
            var data = (byte[])GetValue(ordinal);
            if (buffer == null) return data.Length;
            int n = (int)Math.Max(0, Math.Min(length, data.Length - dataOffset));
            Array.Copy(data, dataOffset, buffer, bufferOffset, n);
            return n;
        }

        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length)
        {
            string data = GetString(ordinal);
            if (buffer == null) return data.Length;
            int n = (int)Math.Max(0, Math.Min(length, data.Length - dataOffset));
            data.CopyTo((int)dataOffset, buffer, bufferOffset, n);
            return n;
        }

        private T Guard<T>(Func<T> action)
        {
            try { return Database.Run(action); }
            catch (StandInException e) { throw _source.Error(e); }
        }

        public override void Close()
        {
            if (_closed) return;
            _closed = true;
            Inner.Close();
            _source.Command.Dispose();
            if (_source.CloseConnection != null)
                _source.CloseConnection();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) Close();
            base.Dispose(disposing);
        }
    }
}
