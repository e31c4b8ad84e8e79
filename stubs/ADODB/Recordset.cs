// Stand-in for ADODB.Recordset / RecordsetClass (ADO 2.8 COM interop): a forward-only result read
// into memory, from the Exchange store (ExOLEDB/StoreQuery.cs) or from the catalog database.
using System;
using System.Collections.Generic;
using System.Data;
using System.Runtime.InteropServices;
using ADODB.ExOLEDB;

namespace ADODB
{
    public class Recordset : ComStandIn.IComObject
    {
        private List<object[]> _rows = new List<object[]>();
        private List<StoreLocation> _locations = new List<StoreLocation>();
        private IList<string> _names = new string[0];
        private int _pos;

        public Recordset()
        {
            Fields = new Fields(false, null);
        }

        public int State { get; private set; }
        public Fields Fields { get; private set; }
        public bool EOF { get { return _pos >= _rows.Count; } }

        public void Open(object Source, object ActiveConnection, CursorTypeEnum CursorType, LockTypeEnum LockType, int Options)
        {
            if (State != 0) throw Connection.AlreadyOpen();
            Connection conn = ActiveConnection as Connection;
            if (conn == null || conn.State == 0) throw Connection.Closed();
            string sql = (string)Source;
            _rows = new List<object[]>();
            _locations = new List<StoreLocation>();
            if (conn.Catalog == null)
            {
                StoreQuery q = StoreQuery.Parse(sql);
                foreach (KeyValuePair<StoreLocation, object[]> row in q.Run())
                {
                    _locations.Add(row.Key);
                    _rows.Add(row.Value);
                }
                _names = q.Names;
            }
            else
            {
                using (IDataReader reader = CatalogBackend.Query(conn.Catalog, sql))
                {
                    string[] names = new string[reader.FieldCount];
                    for (int i = 0; i < names.Length; i++) names[i] = reader.GetName(i);
                    _names = names;
                    while (reader.Read())
                    {
                        object[] values = new object[names.Length];
                        reader.GetValues(values);
                        _rows.Add(values);
                        _locations.Add(null);
                    }
                }
            }
            State = (int)ObjectStateEnum.adStateOpen;
            MoveTo(0);
        }

        private void MoveTo(int pos)
        {
            _pos = pos;
            Fields.Load(_names, EOF ? new object[_names.Count] : _rows[_pos]);
        }

        private void CheckCurrent()
        {
            if (State == 0) throw Connection.Closed();
            if (EOF) throw new COMException("Either BOF or EOF is True, or the current record has been deleted.", unchecked((int)0x800A0BCD));
        }

        public void MoveFirst()
        {
            if (State == 0) throw Connection.Closed();
            MoveTo(0);
        }

        public void MoveNext()
        {
            CheckCurrent();
            MoveTo(_pos + 1);
        }

        /// <summary>Deletes the current row's item or folder from the Exchange store.</summary>
        public void Delete(AffectEnum AffectRecords)
        {
            CheckCurrent();
            StoreLocation loc = _locations[_pos];
            if (loc == null)
                throw new COMException("Current Recordset does not support updating.", unchecked((int)0x800A0CB3));
            FolderStore.Delete(loc);
        }

        public void Close()
        {
            if (State == 0) throw Connection.Closed();
            State = (int)ObjectStateEnum.adStateClosed;
            _rows = new List<object[]>();
            _locations = new List<StoreLocation>();
        }
    }

    public class RecordsetClass : Recordset
    {
    }
}
