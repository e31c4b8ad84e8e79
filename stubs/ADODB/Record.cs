// Stand-in for ADODB.Record / RecordClass (ADO 2.8 COM interop): one folder or item of the
// Exchange store, opened, created or deleted by URL.
using System;
using System.Runtime.InteropServices;
using ADODB.ExOLEDB;

namespace ADODB
{
    public class Record : ComStandIn.IComObject
    {
        private StoreLocation _loc;
        private ConnectModeEnum _mode;

        public ObjectStateEnum State { get; private set; }
        public Fields Fields { get; private set; }

        /// <summary>Opens (or, by CreateOptions, creates) the store object at a URL.</summary>
        public void Open(object Source, object ActiveConnection, ConnectModeEnum Mode, RecordCreateOptionsEnum CreateOptions, RecordOpenOptionsEnum Options, string UserName, string Password)
        {
            if (State != ObjectStateEnum.adStateClosed) throw Connection.AlreadyOpen();
            _loc = OpenOrCreate((string)Source, CreateOptions);
            _mode = Mode;
            Fields = new Fields(true, WriteBack);
            Fields.Load(FolderStore.ReadAll(_loc));
            State = ObjectStateEnum.adStateOpen;
        }

        /// <summary>The store object at url, made first when the create options say so.</summary>
        internal static StoreLocation OpenOrCreate(string url, RecordCreateOptionsEnum options)
        {
            StoreLocation loc = FolderStore.Locate(url);
            int o = (int)options;
            if (o == (int)RecordCreateOptionsEnum.adFailIfNotExists)
            {
                if (!loc.Exists) throw FolderStore.NotFound(url);
                return loc;
            }
            if (loc.Exists)
            {
                if ((o & (int)RecordCreateOptionsEnum.adOpenIfExists) != 0) return loc;
                if ((o & (int)RecordCreateOptionsEnum.adCreateOverwrite) == 0)
                    throw new COMException("The object " + url + " already exists.", unchecked((int)0x800700B7));
                FolderStore.Delete(loc);
            }
            if ((o & (int)RecordCreateOptionsEnum.adCreateCollection) != 0) FolderStore.CreateFolder(loc);
            else FolderStore.SaveItem(loc, new byte[0], new PropertyBag(), false);
            return loc;
        }

        private void WriteBack(Fields fields)
        {
            if (_mode == ConnectModeEnum.adModeRead)
                throw new COMException("Permission denied: the record was opened read-only.", unchecked((int)0x800A0E7C));
            FolderStore.Update(_loc, fields.Changes());
        }

        /// <summary>Deletes a store object, by absolute URL or relative to this record.</summary>
        public void DeleteRecord(string Source, bool Async)
        {
            if (State == ObjectStateEnum.adStateClosed) throw Connection.Closed();
            string url = string.IsNullOrEmpty(Source) ? _loc.Url
                : Source.StartsWith("file:", StringComparison.OrdinalIgnoreCase) ? Source : _loc.Url + "/" + Source;
            FolderStore.Delete(FolderStore.Locate(url));
        }

        public void Close()
        {
            if (State == ObjectStateEnum.adStateClosed) throw Connection.Closed();
            State = ObjectStateEnum.adStateClosed;
        }
    }

    public class RecordClass : Record
    {
    }
}
