// Stand-in for ADODB.Field and ADODB.Fields (ADO 2.8 COM interop): a row's named values.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("CDO")]

namespace ADODB
{
    public class Field : ComStandIn.IComObject
    {
        private object _value;

        internal Field(string name, object value)
        {
            Name = name;
            _value = value ?? DBNull.Value;
        }

        public string Name { get; private set; }
        internal bool Changed { get; set; }

        public object Value
        {
            get { return _value; }
            set { _value = value ?? DBNull.Value; Changed = true; }
        }
    }

    public class Fields : IEnumerable, ComStandIn.IComObject
    {
        private readonly List<Field> _fields = new List<Field>();
        private readonly bool _openSchema;
        private readonly Action<Fields> _update;

        /// <param name="openSchema">true for a store record or item, whose schema holds every property name:
        /// a name not yet set is then made on first use instead of failing.</param>
        /// <param name="update">what Update() writes back to, or null</param>
        internal Fields(bool openSchema, Action<Fields> update)
        {
            _openSchema = openSchema;
            _update = update;
        }

        internal void Load(IList<string> names, object[] values)
        {
            _fields.Clear();
            for (int i = 0; i < names.Count; i++)
                _fields.Add(new Field(names[i], values[i]));
        }

        internal void Load(ExOLEDB.PropertyBag bag)
        {
            _fields.Clear();
            foreach (KeyValuePair<string, object> kv in bag)
                _fields.Add(new Field(kv.Key, kv.Value));
        }

        /// <summary>The fields set since they were loaded.</summary>
        internal ExOLEDB.PropertyBag Changes()
        {
            ExOLEDB.PropertyBag changes = new ExOLEDB.PropertyBag();
            foreach (Field f in _fields)
                if (f.Changed) changes.Set(f.Name, f.Value);
            return changes;
        }

        public int Count { get { return _fields.Count; } }

        public Field this[object Index]
        {
            get
            {
                if (Index is string)
                {
                    string name = (string)Index;
                    Field f = _fields.Find(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
                    if (f == null && _openSchema)
                    {
                        f = new Field(name, DBNull.Value);
                        _fields.Add(f);
                    }
                    if (f == null)
                        throw new COMException("Item cannot be found in the collection corresponding to the requested name or ordinal.", unchecked((int)0x800A0CC1));
                    return f;
                }
                int i = Convert.ToInt32(Index);
                if (i < 0 || i >= _fields.Count)
                    throw new COMException("Item cannot be found in the collection corresponding to the requested name or ordinal.", unchecked((int)0x800A0CC1));
                return _fields[i];
            }
        }

        public void Append(string Name, DataTypeEnum Type, int DefinedSize, FieldAttributeEnum Attrib, object FieldValue)
        {
            if (_fields.Exists(x => string.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase)))
                throw new COMException("Object is already in collection. Cannot append.", unchecked((int)0x800A0D27));
            Field f = new Field(Name, FieldValue);
            f.Changed = true;
            _fields.Add(f);
        }

        public void Update()
        {
            if (_update != null)
                _update(this);
            foreach (Field f in _fields) f.Changed = false;
        }

        public IEnumerator GetEnumerator()
        {
            return _fields.GetEnumerator();
        }
    }
}
