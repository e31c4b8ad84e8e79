// Stand-in for the Dart PowerTCP FTP component (Dart.PowerTCP.Ftp.Ftp), which is not served:
// a plain FTP client (RFC 959) over a TcpClient, with the designer surface the restore control
// uses and the calls the restore programs make (raw connect and commands, LIST/NLST listings, binary/ASCII downloads with restart, passive or active data connections).
// The control connection and the listings are Latin-1; a listing entry's TimeStamp is the ls form the listing shows ("Jan 05 12:30", "Jan 05 2020").
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;

namespace Dart.PowerTCP.Ftp
{
    public enum FileType { Ascii, Binary }

    public enum EntryType { File, Directory, Link }

    /// <summary>The connection options of the component.</summary>
    public class Connection
    {
        /// <summary>Whether waits pump the window messages; kept for the designer, waits here block.</summary>
        public bool DoEvents { get; set; }
    }

    /// <summary>A server reply: its three-digit code and its text (all lines of a multi-line reply).</summary>
    public class Response
    {
        public Response(int code, string text) { Code = code; Text = text; }
        public int Code { get; private set; }
        public string Text { get; private set; }
        public override string ToString() { return Code.ToString("000") + " " + Text; }
    }

    /// <summary>One line of a directory listing.</summary>
    public class ListEntry
    {
        public string Name { get; set; }
        public EntryType Type { get; set; }
        /// <summary>The time as the listing gives it, fields single-spaced: "MMM dd HH:mm" (recent) or "MMM dd yyyy"; empty when it has none.</summary>
        public string TimeStamp { get; set; } = "";
    }

    public class Listing : IEnumerable
    {
        private readonly List<ListEntry> entries = new List<ListEntry>();
        internal void Add(ListEntry e) { entries.Add(e); }
        public int Count { get { return entries.Count; } }
        public IEnumerator GetEnumerator() { return entries.GetEnumerator(); }
    }

    /// <summary>The result of a transfer.</summary>
    public class FtpFile
    {
        public long Count { get; set; }
    }

    public class Ftp : Component
    {
        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);
        private TcpClient control;
        private StreamReader reader;
        private Stream stream;
        private readonly Connection connection = new Connection();

        public Ftp() { Server = ""; Username = ""; Password = ""; Account = ""; ClientDataPort = ""; ServerPort = 21; FileType = FileType.Binary; }

        public Ftp(IContainer container) : this() { if (container != null) container.Add(this); }

        public string Server { get; set; }
        public int ServerPort { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }
        public string Account { get; set; }
        public bool Passive { get; set; }
        /// <summary>Milliseconds a socket read or write may wait; 0 waits without end.</summary>
        public int Timeout { get; set; }
        /// <summary>Resume a download at the length of the local file already there.</summary>
        public bool Restart { get; set; }
        public FileType FileType { get; set; }
        /// <summary>Local port (or "first-last" range) for active data connections; empty lets the system choose.</summary>
        public string ClientDataPort { get; set; }
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public Connection Connection { get { return connection; } }
        public object Editor { get; set; }

        public bool Connected { get { return control != null && control.Connected; } }

        /// <summary>Opens the control connection and returns the server's greeting.</summary>
        public Response RawConnect(string server, int port)
        {
            Close();
            Server = server;
            ServerPort = port;
            control = Open(server, port);
            stream = control.GetStream();
            reader = new StreamReader(stream, Latin1);
            return ReadResponse();
        }

        /// <summary>Sends one command line and returns the reply as "code text".</summary>
        public string SendCommand(string command)
        {
            return Command(command).ToString();
        }

        /// <summary>Downloads a remote file to a local path.</summary>
        public FtpFile Get(string remoteFile, string localFile)
        {
            long offset = 0;
            if (Restart && File.Exists(localFile))
                offset = new FileInfo(localFile).Length;
            Command(FileType == FileType.Binary ? "TYPE I" : "TYPE A");
            FtpFile result = new FtpFile();
            using (FileStream fs = new FileStream(localFile, offset > 0 ? FileMode.Append : FileMode.Create, FileAccess.Write))
            {
                Transfer("RETR " + remoteFile, offset, data =>
                {
                    byte[] buf = new byte[65536];
                    int n;
                    while ((n = data.Read(buf, 0, buf.Length)) > 0)
                    {
                        fs.Write(buf, 0, n);
                        result.Count += n;
                    }
                });
            }
            return result;
        }

        /// <summary>Lists a path or mask: full listings (LIST) give type, size and time; short ones (NLST) names only.</summary>
        public Listing List(string spec, bool full)
        {
            Command("TYPE A");
            List<string> lines = new List<string>();
            Transfer((full ? "LIST" : "NLST") + (string.IsNullOrEmpty(spec) ? "" : " " + spec), 0, data =>
            {
                StreamReader sr = new StreamReader(data, Latin1);
                string line;
                while ((line = sr.ReadLine()) != null)
                    if (line.Length > 0) lines.Add(line);
            });
            Listing listing = new Listing();
            foreach (string line in lines)
            {
                ListEntry e = full ? ParseListLine(line) : new ListEntry { Name = Path.GetFileName(line.TrimEnd('/')), Type = EntryType.File };
                if (e != null && e.Name != "." && e.Name != "..") listing.Add(e);
            }
            return listing;
        }

        /// <summary>Sends QUIT when connected and closes the connection.</summary>
        public void Close()
        {
            if (control == null) return;
            try
            {
                if (control.Connected)
                {
                    WriteLine("QUIT");
                    ReadResponse();
                }
            }
            catch (Exception) { }
            try { control.Close(); } catch (Exception) { }
            control = null;
            reader = null;
            stream = null;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) Close();
            base.Dispose(disposing);
        }

        private Response Command(string line)
        {
            if (!Connected) throw new IOException("Not connected to an FTP server.");
            ApplyTimeout(control);
            WriteLine(line);
            return ReadResponse();
        }

        private void WriteLine(string line)
        {
            byte[] b = Latin1.GetBytes(line + "\r\n");
            stream.Write(b, 0, b.Length);
            stream.Flush();
        }

        private Response ReadResponse()
        {
            string first = reader.ReadLine();
            if (first == null) throw new IOException("The server closed the connection.");
            if (first.Length < 3 || !int.TryParse(first.Substring(0, 3), out int code))
                throw new IOException("Unexpected reply: " + first);
            StringBuilder text = new StringBuilder(first.Length > 4 ? first.Substring(4) : "");
            if (first.Length > 3 && first[3] == '-')
            {
                string end = first.Substring(0, 3) + " ";
                string line;
                do
                {
                    line = reader.ReadLine();
                    if (line == null) break;
                    text.Append("\r\n").Append(line.StartsWith(end) ? line.Substring(4) : line);
                } while (!line.StartsWith(end));
            }
            return new Response(code, text.ToString());
        }

        /// <summary>Connects a socket, waiting at most Timeout milliseconds when one is set.</summary>
        private TcpClient Open(string host, int port)
        {
            TcpClient c = new TcpClient();
            try
            {
                if (Timeout > 0)
                {
                    if (!c.ConnectAsync(host, port).Wait(Timeout))
                        throw new IOException("Timed out connecting to " + host + ":" + port + ".");
                }
                else
                    c.Connect(host, port);
            }
            catch (AggregateException ex)
            {
                c.Close();
                throw ex.InnerException;
            }
            catch (Exception)
            {
                c.Close();
                throw;
            }
            ApplyTimeout(c);
            return c;
        }

        private void ApplyTimeout(TcpClient c)
        {
            c.ReceiveTimeout = Timeout > 0 ? Timeout : 0;
            c.SendTimeout = Timeout > 0 ? Timeout : 0;
        }

        /// <summary>Opens a data connection, sends the command and hands the data stream to the action.</summary>
        private void Transfer(string command, long offset, Action<Stream> work)
        {
            TcpListener listener = null;
            TcpClient data = null;
            try
            {
                if (Passive)
                {
                    Response pasv = Command("PASV");
                    if (pasv.Code != 227) throw new IOException(pasv.ToString());
                    Match m = Regex.Match(pasv.Text, @"(\d+),(\d+),(\d+),(\d+),(\d+),(\d+)");
                    if (!m.Success) throw new IOException(pasv.ToString());
                    string host = string.Join(".", m.Groups[1].Value, m.Groups[2].Value, m.Groups[3].Value, m.Groups[4].Value);
                    int port = int.Parse(m.Groups[5].Value) * 256 + int.Parse(m.Groups[6].Value);
                    data = Open(host, port);
                }
                else
                {
                    IPAddress local = ((IPEndPoint)control.Client.LocalEndPoint).Address;
                    listener = new TcpListener(local, DataPort());
                    listener.Start();
                    int port = ((IPEndPoint)listener.LocalEndpoint).Port;
                    Response portReply = Command("PORT " + local.ToString().Replace('.', ',') + "," + (port / 256) + "," + (port % 256));
                    if (portReply.Code != 200) throw new IOException(portReply.ToString());
                }
                if (offset > 0)
                {
                    Response rest = Command("REST " + offset.ToString(CultureInfo.InvariantCulture));
                    if (rest.Code != 350) throw new IOException(rest.ToString());
                }
                Response start = Command(command);
                if (start.Code != 125 && start.Code != 150) throw new IOException(start.ToString());
                if (listener != null) data = listener.AcceptTcpClient();
                ApplyTimeout(data);
                using (NetworkStream ns = data.GetStream()) work(ns);
                data.Close();
                data = null;
                Response done = ReadResponse();
                if (done.Code != 226 && done.Code != 250) throw new IOException(done.ToString());
            }
            finally
            {
                if (data != null) data.Close();
                if (listener != null) listener.Stop();
            }
        }

        private int DataPort()
        {
            if (string.IsNullOrEmpty(ClientDataPort)) return 0;
            string first = ClientDataPort.Split('-')[0].Trim();
            return int.TryParse(first, out int p) ? p : 0;
        }

        private static readonly Regex UnixLine = new Regex(
            @"^(?<type>[-dlbcps])\S{9}\S*\s+\d+\s+\S+\s+\S+\s+(?<size>\d+)\s+(?<mon>\w{3})\s+(?<day>\d{1,2})\s+(?<timeyear>\d{1,2}:\d{2}|\d{4})\s+(?<name>.+)$");
        private static readonly Regex DosLine = new Regex(
            @"^(?<date>\d{2}-\d{2}-\d{2,4})\s+(?<time>\d{1,2}:\d{2}[AaPp][Mm])\s+(?<dirsize><DIR>|\d+)\s+(?<name>.+)$");

        private static ListEntry ParseListLine(string line)
        {
            Match m = UnixLine.Match(line);
            if (m.Success)
            {
                ListEntry e = new ListEntry();
                string type = m.Groups["type"].Value;
                e.Type = type == "d" ? EntryType.Directory : type == "l" ? EntryType.Link : EntryType.File;
                string name = m.Groups["name"].Value;
                if (e.Type == EntryType.Link && name.Contains(" -> ")) name = name.Substring(0, name.IndexOf(" -> "));
                e.Name = name;
                e.TimeStamp = m.Groups["mon"].Value + " " + m.Groups["day"].Value + " " + m.Groups["timeyear"].Value;
                return e;
            }
            m = DosLine.Match(line);
            if (m.Success)
            {
                ListEntry e = new ListEntry { Name = m.Groups["name"].Value };
                string ds = m.Groups["dirsize"].Value;
                e.Type = ds == "<DIR>" ? EntryType.Directory : EntryType.File;
                DateTime ts;
                string[] formats = { "MM-dd-yy h:mmtt", "MM-dd-yyyy h:mmtt" };
                if (DateTime.TryParseExact(m.Groups["date"].Value + " " + m.Groups["time"].Value, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, out ts))
                    e.TimeStamp = ts.ToString(ts > DateTime.Now.AddMonths(-6) ? "MMM dd HH:mm" : "MMM dd yyyy", CultureInfo.InvariantCulture);
                return e;
            }
            return null;
        }
    }
}
