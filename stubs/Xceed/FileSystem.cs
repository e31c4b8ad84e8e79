// Stand-in for Xceed FileSystem for .NET (namespace Xceed.FileSystem), which is not served: files and folders on
// disk and in zip archives, copied with progress events. Only the members that the restore program (012) and the
// Exchange 2000/2003 backup (013) call.
using System;
using System.IO;

namespace Xceed.FileSystem
{
    public abstract class FileSystemItem
    {
        public abstract string Name { get; }
    }

    public abstract class AbstractFile : FileSystemItem
    {
        /// <summary>Opens the file's content for reading.</summary>
        protected internal abstract Stream OpenRead();

        /// <summary>
        /// Copies the file into <paramref name="destinationFolder"/> under its own name, raising the events of
        /// <paramref name="events"/> (which may be null) with <paramref name="userData"/>; an existing file of that
        /// name is replaced only when <paramref name="replaceExisting"/>.
        /// </summary>
        public AbstractFile CopyTo(FileSystemEvents events, object userData, AbstractFolder destinationFolder, bool replaceExisting)
        {
            try
            {
                AbstractFile copy = destinationFolder.Receive(this, replaceExisting, events, userData);
                if (events != null)
                    events.OnItemProgression(this, new ItemProgressionEventArgs(this, userData));
                return copy;
            }
            catch (Exception ex)
            {
                if (events != null)
                    events.OnItemException(this, new ItemExceptionEventArgs(this, userData, ex));
                throw;
            }
        }

        /// <summary>Copies the content into <paramref name="target"/>, raising ByteProgression as it goes.</summary>
        internal void CopyContent(Stream target, FileSystemEvents events, object userData)
        {
            using (Stream source = OpenRead())
            {
                byte[] buffer = new byte[81920];
                int read;
                while ((read = source.Read(buffer, 0, buffer.Length)) > 0)
                {
                    target.Write(buffer, 0, read);
                    if (events != null)
                        events.OnByteProgression(this, new ByteProgressionEventArgs(this, userData));
                }
            }
        }
    }

    public abstract class AbstractFolder : FileSystemItem
    {
        public abstract AbstractFile[] GetFiles(bool recursive);

        /// <summary>Copies every file of this folder (and, if <paramref name="recursive"/>, of its sub-folders) into <paramref name="destinationFolder"/>.</summary>
        public void CopyFilesTo(AbstractFolder destinationFolder, bool recursive, bool replaceExistingFiles)
        {
            foreach (AbstractFile file in GetFiles(recursive))
                file.CopyTo(null, null, destinationFolder, replaceExistingFiles);
        }

        /// <summary>Stores <paramref name="source"/> in this folder under its name and returns the stored file.</summary>
        protected internal abstract AbstractFile Receive(AbstractFile source, bool replaceExisting, FileSystemEvents events, object userData);
    }

    public class DiskFile : AbstractFile
    {
        public DiskFile(string fullName)
        {
            FullName = Path.GetFullPath(fullName);
        }

        internal string FullName { get; private set; }

        public override string Name
        {
            get { return Path.GetFileName(FullName); }
        }

        internal bool Exists
        {
            get { return File.Exists(FullName); }
        }

        public void Delete()
        {
            File.Delete(FullName);
        }

        protected internal override Stream OpenRead()
        {
            return new FileStream(FullName, FileMode.Open, FileAccess.Read, FileShare.Read);
        }
    }

    public class DiskFolder : AbstractFolder
    {
        public DiskFolder(string fullName)
        {
            FullName = Path.GetFullPath(fullName);
        }

        internal string FullName { get; private set; }

        public override string Name
        {
            get { return Path.GetFileName(FullName.TrimEnd(Path.DirectorySeparatorChar)); }
        }

        public override AbstractFile[] GetFiles(bool recursive)
        {
            string[] paths = Directory.GetFiles(FullName, "*", recursive ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
            return Array.ConvertAll(paths, p => (AbstractFile)new DiskFile(p));
        }

        protected internal override AbstractFile Receive(AbstractFile source, bool replaceExisting, FileSystemEvents events, object userData)
        {
            Directory.CreateDirectory(FullName);
            DiskFile target = new DiskFile(Path.Combine(FullName, source.Name));
            if (target.Exists && !replaceExisting)
                throw new IOException("The file " + target.FullName + " already exists.");
            using (FileStream output = new FileStream(target.FullName, FileMode.Create, FileAccess.Write))
                source.CopyContent(output, events, userData);
            return target;
        }
    }

    public delegate void ByteProgressionEventHandler(object sender, ByteProgressionEventArgs e);
    public delegate void ItemProgressionEventHandler(object sender, ItemProgressionEventArgs e);
    public delegate void ItemExceptionEventHandler(object sender, ItemExceptionEventArgs e);

    public class FileSystemEventArgs : EventArgs
    {
        internal FileSystemEventArgs(FileSystemItem currentItem, object userData)
        {
            CurrentItem = currentItem;
            UserData = userData;
        }

        public FileSystemItem CurrentItem { get; private set; }

        public object UserData { get; private set; }
    }

    public class ByteProgressionEventArgs : FileSystemEventArgs
    {
        internal ByteProgressionEventArgs(FileSystemItem currentItem, object userData) : base(currentItem, userData) { }
    }

    public class ItemProgressionEventArgs : FileSystemEventArgs
    {
        internal ItemProgressionEventArgs(FileSystemItem currentItem, object userData) : base(currentItem, userData) { }
    }

    public class ItemExceptionEventArgs : FileSystemEventArgs
    {
        internal ItemExceptionEventArgs(FileSystemItem currentItem, object userData, Exception exception) : base(currentItem, userData)
        {
            Exception = exception;
        }

        public Exception Exception { get; private set; }
    }

    /// <summary>The events raised while files are copied.</summary>
    public class FileSystemEvents
    {
        public event ByteProgressionEventHandler ByteProgression;
        public event ItemProgressionEventHandler ItemProgression;
        public event ItemExceptionEventHandler ItemException;

        internal void OnByteProgression(object sender, ByteProgressionEventArgs e)
        {
            ByteProgression?.Invoke(sender, e);
        }

        internal void OnItemProgression(object sender, ItemProgressionEventArgs e)
        {
            ItemProgression?.Invoke(sender, e);
        }

        internal void OnItemException(object sender, ItemExceptionEventArgs e)
        {
            ItemException?.Invoke(sender, e);
        }
    }
}
