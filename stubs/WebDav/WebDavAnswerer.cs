// Stand-in for the Exchange 2000/2003 server's WebDAV access, as far as the Exchange backup uses it:
// SEARCH (an SQL query in a DAV:searchrequest) and PROPPATCH (a DAV:propertyupdate) on
//   http://{host}/exchange/{mailbox}/{folder}/...  ->  file://./backofficestorage/{domain}/MBX/{mailbox}/{folder}/...
//   http://{host}/public/{folder}/...              ->  file://./backofficestorage/{domain}/public folders/{folder}/...
// answered from the store kept in folders (ADODB.ExOLEDB.FolderStore), where it alone reaches the
// multivalued binary properties such as http://schemas.microsoft.com/mapi/dlmembers.
// Listens on 127.0.0.1 at a free port; Host ("127.0.0.1:port") is what the client's setting names.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml;
using ADODB.ExOLEDB;

namespace WebDav
{
    public sealed class WebDavAnswerer : IDisposable
    {
        private const string Dav = "DAV:";
        private const string DataTypes = "urn:uuid:c2f41010-65b3-11d1-a29f-00aa00c14882/";
        private const string MultiValue = "xml:";

        private readonly string _domain;
        private readonly HttpListener _listener = new HttpListener();
        private readonly Thread _thread;

        /// <summary>Starts answering for the stores of a domain.</summary>
        public WebDavAnswerer(string domain)
        {
            _domain = domain;
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Host = "127.0.0.1:" + port;
            _listener.Prefixes.Add("http://" + Host + "/");
            _listener.Start();
            _thread = new Thread(Serve);
            _thread.IsBackground = true;
            _thread.Start();
        }

        /// <summary>host:port the answerer listens on.</summary>
        public string Host { get; private set; }

        public void Dispose()
        {
            _listener.Close();
        }

        private void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = _listener.GetContext(); }
                catch (Exception) { return; }
                try { Answer(ctx); }
                catch (Exception ex) { Reply(ctx.Response, 500, null, ex.Message); }
            }
        }

        /// <summary>The store URL of a WebDAV URL or path.</summary>
        public string StoreUrl(string webDavUrl)
        {
            string path = webDavUrl;
            Uri uri;
            if (Uri.TryCreate(webDavUrl, UriKind.Absolute, out uri)) path = uri.AbsolutePath;
            List<string> segments = new List<string>();
            foreach (string s in path.Split('/'))
                if (s.Length > 0) segments.Add(Uri.UnescapeDataString(s));
            if (segments.Count == 0) throw new ArgumentException("Not a store URL: " + webDavUrl);
            string root;
            if (string.Equals(segments[0], "exchange", StringComparison.OrdinalIgnoreCase)) root = _domain + "/MBX";
            else if (string.Equals(segments[0], "public", StringComparison.OrdinalIgnoreCase)) root = _domain + "/public folders";
            else throw new ArgumentException("Not a store URL: " + webDavUrl);
            segments[0] = root;
            return FolderStore.UrlPrefix + string.Join("/", segments.ToArray());
        }

        private void Answer(HttpListenerContext ctx)
        {
            XmlDocument body = new XmlDocument();
            using (Stream s = ctx.Request.InputStream) body.Load(s);
            XmlNamespaceManager ns = new XmlNamespaceManager(body.NameTable);
            ns.AddNamespace("a", Dav);
            switch (ctx.Request.HttpMethod)
            {
                case "SEARCH":
                    XmlNode sql = body.SelectSingleNode("/a:searchrequest/a:sql", ns);
                    if (sql == null) { Reply(ctx.Response, 400, null, "no DAV:sql"); return; }
                    Reply(ctx.Response, 207, Search(sql.InnerText), null);
                    return;
                case "PROPPATCH":
                    XmlNode prop = body.SelectSingleNode("/a:propertyupdate/a:set/a:prop", ns);
                    if (prop == null) { Reply(ctx.Response, 400, null, "no DAV:set"); return; }
                    Reply(ctx.Response, 207, PropPatch(ctx.Request.Url.AbsoluteUri, prop), null);
                    return;
                default:
                    Reply(ctx.Response, 405, null, ctx.Request.HttpMethod + " is not answered here");
                    return;
            }
        }

        private XmlDocument Search(string sql)
        {
            StoreQuery q = StoreQuery.Parse(sql);
            string from = q.From;
            q.From = StoreUrl(from);
            XmlDocument doc = MultiStatus();
            foreach (KeyValuePair<StoreLocation, object[]> row in q.Run(true))
            {
                XmlElement prop = Response(doc, from.TrimEnd('/') + "/" + row.Key.Name);
                for (int i = 0; i < q.Names.Count; i++)
                    prop.AppendChild(Value(doc, q.Names[i], row.Value[i]));
            }
            return doc;
        }

        private XmlDocument PropPatch(string url, XmlNode props)
        {
            StoreLocation loc = FolderStore.Locate(StoreUrl(url));
            PropertyBag stored = FolderStore.ReadStored(loc);
            XmlDocument doc = MultiStatus();
            XmlElement answer = Response(doc, url);
            foreach (XmlElement e in props.ChildNodes)
            {
                string name = e.NamespaceURI + e.LocalName;
                string type = e.GetAttribute("dt", DataTypes);
                List<byte[]> values = new List<byte[]>();
                foreach (XmlNode v in e.ChildNodes)
                    if (v is XmlElement && v.LocalName == "v") values.Add(Convert.FromBase64String(v.InnerText));
                if (type.StartsWith("mv.", StringComparison.Ordinal)) stored.Set(name, values.ToArray());
                else if (type == "bin.base64") stored.Set(name, Convert.FromBase64String(e.InnerText));
                else stored.Set(name, e.InnerText);
                answer.AppendChild(doc.CreateElement(e.Prefix, e.LocalName, e.NamespaceURI));
            }
            FolderStore.WriteStored(loc, stored);
            return doc;
        }

        private static XmlDocument MultiStatus()
        {
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("a", "multistatus", Dav);
            root.SetAttribute("xmlns:b", DataTypes);
            root.SetAttribute("xmlns:c", MultiValue);
            doc.AppendChild(root);
            return doc;
        }

        /// <summary>A DAV:response for href with a 200 propstat; returns its DAV:prop.</summary>
        private static XmlElement Response(XmlDocument doc, string href)
        {
            XmlElement response = doc.CreateElement("a", "response", Dav);
            response.AppendChild(doc.CreateElement("a", "href", Dav)).InnerText = href;
            XmlElement propstat = doc.CreateElement("a", "propstat", Dav);
            propstat.AppendChild(doc.CreateElement("a", "status", Dav)).InnerText = "HTTP/1.1 200 OK";
            XmlElement prop = doc.CreateElement("a", "prop", Dav);
            propstat.AppendChild(prop);
            response.AppendChild(propstat);
            doc.DocumentElement.AppendChild(response);
            return prop;
        }

        private static XmlElement Value(XmlDocument doc, string name, object value)
        {
            XmlElement e = doc.CreateElement(name);
            if (value is byte[][])
            {
                XmlAttribute dt = doc.CreateAttribute("b", "dt", DataTypes);
                dt.Value = "mv.bin.base64";
                e.Attributes.Append(dt);
                foreach (byte[] b in (byte[][])value)
                    e.AppendChild(doc.CreateElement("c", "v", MultiValue)).InnerText = Convert.ToBase64String(b);
            }
            else if (value is byte[])
            {
                XmlAttribute dt = doc.CreateAttribute("b", "dt", DataTypes);
                dt.Value = "bin.base64";
                e.Attributes.Append(dt);
                e.InnerText = Convert.ToBase64String((byte[])value);
            }
            else if (!(value is DBNull))
                e.InnerText = Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
            return e;
        }

        private static void Reply(HttpListenerResponse response, int status, XmlDocument doc, string error)
        {
            byte[] body = Encoding.UTF8.GetBytes(doc != null ? doc.OuterXml : error ?? "");
            response.StatusCode = status;
            response.ContentType = doc != null ? "text/xml" : "text/plain";
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length);
            response.OutputStream.Close();
        }
    }
}
