// Stand-in for ADODB.Connection / ConnectionClass (ADO 2.8 COM interop).
// The provider picks the backend: "ExOLEDB.DataSource" (or a file://./backofficestorage/ URL as the
// connection string) opens the Exchange store kept in folders (ExOLEDB/FolderStore.cs); any other
// provider (Microsoft.Jet.OLEDB.4.0, SQLOLEDB, ...) is the backup catalog database, opened through
// the catalog database stand-in (CatalogBackend.cs).
using System;
using System.Runtime.InteropServices;
using ADODB.ExOLEDB;
using DataStandIn;

namespace ADODB
{
    public class Connection : ComStandIn.IComObject
    {
        public Connection()
        {
            CursorLocation = CursorLocationEnum.adUseServer;
            CommandTimeout = 30;
        }

        public string Provider { get; set; }
        public string ConnectionString { get; set; }
        public CursorLocationEnum CursorLocation { get; set; }
        public int CommandTimeout { get; set; }
        public int State { get; private set; }

        /// <summary>The store URL this connection is bound to, when it is an ExOLEDB one.</summary>
        internal string StoreUrl { get; private set; }
        /// <summary>The catalog database connection, when it is not an ExOLEDB one.</summary>
        internal Database Catalog { get; private set; }

        internal static COMException Closed()
        {
            return new COMException("Operation is not allowed when the object is closed.", unchecked((int)0x800A0E78));
        }

        internal static COMException AlreadyOpen()
        {
            return new COMException("Operation is not allowed when the object is open.", unchecked((int)0x800A0E79));
        }

        internal static string Part(string connectionString, string key)
        {
            foreach (string part in (connectionString ?? "").Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq > 0 && string.Equals(part.Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase))
                    return part.Substring(eq + 1).Trim();
            }
            return null;
        }

        public void Open(string ConnectionString, string UserID, string Password, int Options)
        {
            if (State != 0) throw AlreadyOpen();
            string cs = string.IsNullOrEmpty(ConnectionString) ? this.ConnectionString : ConnectionString;
            string provider = string.IsNullOrEmpty(Provider) ? Part(cs, "Provider") : Provider;
            bool isUrl = cs != null && cs.StartsWith("file:", StringComparison.OrdinalIgnoreCase);
            if (isUrl || (provider != null && provider.IndexOf("exoledb", StringComparison.OrdinalIgnoreCase) >= 0))
            {
                StoreLocation loc = FolderStore.Locate(cs);
                if (!loc.StoreExists) throw FolderStore.NotFound(cs);
                StoreUrl = loc.Url;
            }
            else
            {
                Catalog = CatalogBackend.Open(provider, cs);
            }
            this.ConnectionString = cs;
            State = (int)ObjectStateEnum.adStateOpen;
        }

        public void Close()
        {
            if (State == 0) throw Closed();
            if (Catalog != null) Catalog.Dispose();
            Catalog = null;
            StoreUrl = null;
            State = (int)ObjectStateEnum.adStateClosed;
        }
    }

    public class ConnectionClass : Connection
    {
    }
}
