// Stands in for the Jet and SQL Server command parameters and their collections (base of OleDbParameter(Collection),
// SqlParameter(Collection), OdbcParameter(Collection) in stubs/Data).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace DataStandIn
{
    public abstract class StandInParameter : DbParameter
    {
        private string _name = "";
        private string _sourceColumn = "";
        private DbType _dbType = DbType.String;
        private bool _typeSet;

        public override string ParameterName { get { return _name; } set { _name = value ?? ""; } }
        public override object Value { get; set; }
        public override ParameterDirection Direction { get; set; } = ParameterDirection.Input;
        public override bool IsNullable { get; set; }
        public override int Size { get; set; }
        public override string SourceColumn { get { return _sourceColumn; } set { _sourceColumn = value ?? ""; } }
        public override bool SourceColumnNullMapping { get; set; }
        public override DataRowVersion SourceVersion { get; set; } = DataRowVersion.Current;

        public override DbType DbType
        {
            get
            {
                if (_typeSet || Value == null || Value is DBNull) return _dbType;
                switch (Type.GetTypeCode(Value.GetType()))
                {
                    case TypeCode.Int32: return DbType.Int32;
                    case TypeCode.Int64: return DbType.Int64;
                    case TypeCode.Int16: return DbType.Int16;
                    case TypeCode.Byte: return DbType.Byte;
                    case TypeCode.Boolean: return DbType.Boolean;
                    case TypeCode.Double: return DbType.Double;
                    case TypeCode.Single: return DbType.Single;
                    case TypeCode.Decimal: return DbType.Decimal;
                    case TypeCode.DateTime: return DbType.DateTime;
                    default: return DbType.String;
                }
            }
            set { _dbType = value; _typeSet = true; }
        }

        public override void ResetDbType()
        {
            _typeSet = false;
            _dbType = DbType.String;
        }

        public override string ToString() { return _name; }
    }

    public abstract class StandInParameterCollection : DbParameterCollection
    {
        private readonly List<DbParameter> _items = new List<DbParameter>();

        /// <summary>The parameter of that name, with or without its leading @, or null.</summary>
        public DbParameter Find(string name)
        {
            int i = IndexOf(name);
            return i < 0 ? null : _items[i];
        }

        public override int Count { get { return _items.Count; } }
        public override object SyncRoot { get { return ((ICollection)_items).SyncRoot; } }
        public override bool IsFixedSize { get { return false; } }
        public override bool IsReadOnly { get { return false; } }
        public override bool IsSynchronized { get { return false; } }

        public override int Add(object value)
        {
            _items.Add((DbParameter)value);
            return _items.Count - 1;
        }

        public override void AddRange(Array values)
        {
            foreach (object v in values) Add(v);
        }

        public override void Clear() { _items.Clear(); }
        public override bool Contains(object value) { return _items.Contains((DbParameter)value); }
        public override bool Contains(string value) { return IndexOf(value) >= 0; }
        public override void CopyTo(Array array, int index) { ((ICollection)_items).CopyTo(array, index); }
        public override IEnumerator GetEnumerator() { return _items.GetEnumerator(); }
        public override int IndexOf(object value) { return _items.IndexOf((DbParameter)value); }
        public override void Insert(int index, object value) { _items.Insert(index, (DbParameter)value); }
        public override void Remove(object value) { _items.Remove((DbParameter)value); }
        public override void RemoveAt(int index) { _items.RemoveAt(index); }
        public override void RemoveAt(string parameterName) { _items.RemoveAt(Require(parameterName)); }

        public override int IndexOf(string parameterName)
        {
            string bare = (parameterName ?? "").TrimStart('@');
            return _items.FindIndex(p => string.Equals(p.ParameterName.TrimStart('@'), bare, StringComparison.OrdinalIgnoreCase));
        }

        protected override DbParameter GetParameter(int index) { return _items[index]; }
        protected override DbParameter GetParameter(string parameterName) { return _items[Require(parameterName)]; }
        protected override void SetParameter(int index, DbParameter value) { _items[index] = value; }
        protected override void SetParameter(string parameterName, DbParameter value) { _items[Require(parameterName)] = value; }

        private int Require(string parameterName)
        {
            int i = IndexOf(parameterName);
            if (i < 0)
                throw new IndexOutOfRangeException("An parameter with ParameterName '" + parameterName + "' is not contained by this collection.");
            return i;
        }
    }
}
