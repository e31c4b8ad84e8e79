// Stand-in for CDO for Exchange 2000 (CDOEX) COM interop: Item, Folder and their IDataSource,
// over the Exchange store that the ADODB stand-in keeps in folders (ADODB.ExOLEDB.FolderStore).
using System;
using ADODB;
using ADODB.ExOLEDB;

namespace CDO
{
    public interface IDataSource
    {
        void Open(string SourceURL, object ActiveConnection, ConnectModeEnum Mode, RecordCreateOptionsEnum CreateOptions, RecordOpenOptionsEnum Options, string UserName, string Password);
        void SaveTo(string SourceURL, object ActiveConnection, ConnectModeEnum Mode, RecordCreateOptionsEnum CreateOptions, RecordOpenOptionsEnum Options, string UserName, string Password);
        string SourceURL { get; }
        object ActiveConnection { get; }
    }

    public interface IItem
    {
        IDataSource DataSource { get; }
        Fields Fields { get; }
        bool IsCollection { get; }
        string DisplayName { get; }
        string ParentURL { get; }
        string ContentClass { get; set; }
        ADODB.Stream GetStream();
    }

    public interface IFolder
    {
        IDataSource DataSource { get; }
        Fields Fields { get; }
        string DisplayName { get; }
    }

    /// <summary>What Item and Folder share: a store object bound to a URL, its fields and content.</summary>
    public abstract class StoreObject : IDataSource, ComStandIn.IComObject
    {
        private StoreLocation _loc;
        private Connection _connection;
        private ConnectModeEnum _mode = ConnectModeEnum.adModeReadWrite;
        protected byte[] Content = new byte[0];

        protected StoreObject()
        {
            Fields = new Fields(true, WriteBack);
        }

        public Fields Fields { get; private set; }
        public IDataSource DataSource { get { return this; } }
        public string SourceURL { get { return _loc == null ? null : _loc.Url; } }
        public object ActiveConnection { get { return _connection; } }

        protected string FieldText(string name)
        {
            object v = Fields[name].Value;
            return v is DBNull ? null : Convert.ToString(v);
        }

        public string DisplayName { get { return FieldText("DAV:displayname"); } }

        protected abstract bool Accepts(StoreLocation loc);

        public void Open(string SourceURL, object ActiveConnection, ConnectModeEnum Mode, RecordCreateOptionsEnum CreateOptions, RecordOpenOptionsEnum Options, string UserName, string Password)
        {
            StoreLocation loc = Record.OpenOrCreate(SourceURL, CreateOptions);
            if (!Accepts(loc))
                throw new System.Runtime.InteropServices.COMException("The object " + SourceURL + " is not of this kind.", unchecked((int)0x80040E21));
            Bind(loc, ActiveConnection as Connection, UserName, Password);
            _mode = Mode;
        }

        public void SaveTo(string SourceURL, object ActiveConnection, ConnectModeEnum Mode, RecordCreateOptionsEnum CreateOptions, RecordOpenOptionsEnum Options, string UserName, string Password)
        {
            StoreLocation loc = FolderStore.Locate(SourceURL);
            PropertyBag props = new PropertyBag();
            foreach (Field f in Fields) props.Set(f.Name, f.Value);
            FolderStore.SaveItem(loc, Content, props, ((int)CreateOptions & (int)RecordCreateOptionsEnum.adCreateOverwrite) != 0);
            Bind(loc, ActiveConnection as Connection, UserName, Password);
            _mode = Mode;
        }

        private void Bind(StoreLocation loc, Connection connection, string user, string password)
        {
            if (connection == null || connection.State == 0)
            {
                connection = new Connection();
                connection.Provider = "ExOLEDB.DataSource";
                connection.Open(loc.Url, user, password, 0);
            }
            _loc = loc;
            _connection = connection;
            Content = FolderStore.ReadContent(loc);
            Fields.Load(FolderStore.ReadAll(loc));
        }

        private void WriteBack(Fields fields)
        {
            if (_loc == null)
                return;     // not saved yet: SaveTo writes the fields
            if (_mode == ConnectModeEnum.adModeRead)
                throw new System.Runtime.InteropServices.COMException("Permission denied: opened read-only.", unchecked((int)0x800A0E7C));
            FolderStore.Update(_loc, fields.Changes());
        }
    }

    public class Item : StoreObject, IItem
    {
        protected override bool Accepts(StoreLocation loc) { return true; }

        public bool IsCollection
        {
            get { object v = Fields["DAV:isfolder"].Value; return !(v is DBNull) && Convert.ToBoolean(v); }
        }

        public string ParentURL { get { return FieldText("DAV:parentname"); } }

        public string ContentClass
        {
            get { return FieldText("DAV:contentclass"); }
            set { Fields["DAV:contentclass"].Value = value; }
        }

        /// <summary>The item's stream (for a message its MIME text); what is written to it is kept on Flush/Close.</summary>
        public ADODB.Stream GetStream()
        {
            return new ADODB.Stream(Content, bytes => Content = bytes);
        }
    }

    public class ItemClass : Item
    {
    }

    public class Folder : StoreObject, IFolder
    {
        protected override bool Accepts(StoreLocation loc) { return loc.IsFolder; }
    }

    public class FolderClass : Folder
    {
    }
}
