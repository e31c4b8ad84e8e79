// Stand-in for Xceed Zip for .NET (namespace Xceed.Zip), which is not served: a zip archive as a folder, read and
// written through SharpZipLib. Only the members that the restore program (012) and the Exchange 2000/2003 backup
// (013) call. Passwords are taken as their Latin-1 bytes (the Windows ANSI bytes of these characters) for
// traditional PKZIP encryption, and as SharpZipLib takes them (UTF-8) for WinZip AES entries.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using ICSharpCode.SharpZipLib.Encryption;
using ICSharpCode.SharpZipLib.Zip;
using Xceed.FileSystem;

namespace Xceed.Zip
{
    /// <summary>The events raised while a zip archive is read or written.</summary>
    public class ZipEvents : FileSystemEvents
    {
    }

    /// <summary>
    /// A zip archive on a file. A missing file is an empty archive that the first file copied into it creates;
    /// an existing file that is not a zip archive is refused at once (ZipException).
    /// </summary>
    public class ZipArchive : AbstractFolder
    {
        private static readonly Encoding PasswordEncoding = Encoding.GetEncoding(28591);
        private readonly DiskFile _file;
        private ZipFile _update;
        private string _spool;

        public ZipArchive(AbstractFile zipFile)
        {
            _file = zipFile as DiskFile;
            if (_file == null)
                throw new NotSupportedException("A zip archive is kept on a DiskFile here.");
            if (_file.Exists)
                using (ZipFile zip = Open()) { }
        }

        /// <summary>The password that encrypted entries are read with.</summary>
        public string DefaultDecryptionPassword { get; set; }

        /// <summary>The archive's comment ("" when it has none or does not exist yet).</summary>
        public string Comment
        {
            get
            {
                if (!_file.Exists)
                    return "";
                using (ZipFile zip = Open())
                    return zip.ZipFileComment;
            }
        }

        public override string Name
        {
            get { return _file.Name; }
        }

        public override AbstractFile[] GetFiles(bool recursive)
        {
            List<AbstractFile> files = new List<AbstractFile>();
            if (!_file.Exists)
                return files.ToArray();
            using (ZipFile zip = Open())
                foreach (ZipEntry entry in zip)
                    if (entry.IsFile && (recursive || entry.Name.IndexOf('/') < 0))
                        files.Add(new ZippedFile(this, entry.Name, entry.Comment ?? ""));
            return files.ToArray();
        }

        /// <summary>Starts a batch: files copied into the archive are written to it by <see cref="EndUpdate"/>.</summary>
        public void BeginUpdate(ZipEvents events, object userData)
        {
            _spool = Path.Combine(Path.GetTempPath(), "xceedzip-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(_spool);
            _update = _file.Exists ? Open() : ZipFile.Create(_file.FullName);
            _update.BeginUpdate();
        }

        /// <summary>Writes the files copied in since <see cref="BeginUpdate"/> to the archive.</summary>
        public void EndUpdate(ZipEvents events, object userData)
        {
            try
            {
                _update.CommitUpdate();
            }
            finally
            {
                _update.Close();
                _update = null;
                Directory.Delete(_spool, true);
                _spool = null;
            }
        }

        protected internal override AbstractFile Receive(AbstractFile source, bool replaceExisting, FileSystemEvents events, object userData)
        {
            bool batch = _update != null;
            if (!batch)
                BeginUpdate(null, null);
            try
            {
                // The source is copied aside first: the caller may delete it before the batch is written.
                string copy = Path.Combine(_spool, Guid.NewGuid().ToString("N"));
                using (FileStream output = new FileStream(copy, FileMode.Create, FileAccess.Write))
                    source.CopyContent(output, events, userData);
                if (_update.FindEntry(source.Name, true) >= 0 && !replaceExisting)
                    throw new IOException("The archive " + Name + " already holds " + source.Name + ".");
                _update.Add(copy, source.Name);
            }
            finally
            {
                if (!batch)
                    EndUpdate(null, null);
            }
            return new ZippedFile(this, source.Name, "");
        }

        private ZipFile Open()
        {
            return new ZipFile(_file.FullName);
        }

        /// <summary>Opens the stored entry <paramref name="entryName"/>, decrypted with DefaultDecryptionPassword.</summary>
        internal Stream OpenEntry(string entryName)
        {
            ZipFile zip = Open();
            try
            {
                string password = DefaultDecryptionPassword;
                if (!string.IsNullOrEmpty(password))
                {
                    zip.Password = password;
                    zip.KeysRequired += (sender, e) => e.Key = PkzipClassic.GenerateKeys(PasswordEncoding.GetBytes(password));
                }
                ZipEntry entry = zip.GetEntry(entryName);
                if (entry == null)
                    throw new FileNotFoundException("The archive " + Name + " holds no " + entryName + ".");
                return new EntryStream(zip, zip.GetInputStream(entry));
            }
            catch
            {
                zip.Close();
                throw;
            }
        }

        /// <summary>An entry's stream that closes its archive with it.</summary>
        private sealed class EntryStream : Stream
        {
            private readonly ZipFile _zip;
            private readonly Stream _inner;

            internal EntryStream(ZipFile zip, Stream inner)
            {
                _zip = zip;
                _inner = inner;
            }

            public override bool CanRead { get { return true; } }
            public override bool CanSeek { get { return false; } }
            public override bool CanWrite { get { return false; } }
            public override long Length { get { throw new NotSupportedException(); } }
            public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
            public override void Flush() { }
            public override int Read(byte[] buffer, int offset, int count) { return _inner.Read(buffer, offset, count); }
            public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
            public override void SetLength(long value) { throw new NotSupportedException(); }
            public override void Write(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }

            protected override void Dispose(bool disposing)
            {
                if (disposing)
                {
                    _inner.Dispose();
                    _zip.Close();
                }
                base.Dispose(disposing);
            }
        }
    }

    /// <summary>A file stored in a zip archive.</summary>
    public class ZippedFile : AbstractFile
    {
        private readonly ZipArchive _archive;
        private readonly string _entryName;

        internal ZippedFile(ZipArchive archive, string entryName, string comment)
        {
            _archive = archive;
            _entryName = entryName;
            Comment = comment;
        }

        /// <summary>The entry's comment.</summary>
        public string Comment { get; private set; }

        public override string Name
        {
            get { return _entryName.Substring(_entryName.LastIndexOf('/') + 1); }
        }

        protected internal override Stream OpenRead()
        {
            return _archive.OpenEntry(_entryName);
        }
    }
}
