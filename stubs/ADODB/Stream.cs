// Stand-in for ADODB.Stream (ADO 2.8 COM interop): an item's content in memory; Flush/Close hand it
// to the owner (a CDO item) when there is one.
using System;
using System.IO;
using System.Text;

namespace ADODB
{
    public class Stream : ComStandIn.IComObject
    {
        private MemoryStream _data = new MemoryStream();
        private readonly Action<byte[]> _commit;

        public Stream() : this(null, null) { }

        /// <param name="content">what the stream holds at first</param>
        /// <param name="commit">told the content on Flush and Close, or null</param>
        public Stream(byte[] content, Action<byte[]> commit)
        {
            if (content != null) _data.Write(content, 0, content.Length);
            _data.Position = 0;
            _commit = commit;
            Type = StreamTypeEnum.adTypeBinary;
            State = ObjectStateEnum.adStateOpen;
        }

        public StreamTypeEnum Type { get; set; }
        public ObjectStateEnum State { get; private set; }
        public int Size { get { return (int)_data.Length; } }

        public object Read(int NumBytes)
        {
            byte[] buffer = new byte[Math.Max(0, Math.Min(NumBytes, (int)(_data.Length - _data.Position)))];
            _data.Read(buffer, 0, buffer.Length);
            return buffer;
        }

        public void Write(object Buffer)
        {
            byte[] b = (byte[])Buffer;
            _data.Write(b, 0, b.Length);
        }

        public void WriteText(string Data, StreamWriteEnum Options)
        {
            byte[] b = Encoding.UTF8.GetBytes(Options == StreamWriteEnum.adWriteLine ? Data + "\r\n" : Data);
            _data.Write(b, 0, b.Length);
        }

        public void Flush()
        {
            if (_commit != null) _commit(_data.ToArray());
        }

        public void Close()
        {
            Flush();
            State = ObjectStateEnum.adStateClosed;
        }
    }
}
