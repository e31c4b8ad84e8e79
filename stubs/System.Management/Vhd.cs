// Stands in for Hyper-V's virtual hard disk files: writes fixed, dynamic and differencing VHD files
// (footer, dynamic header, block table, parent locator) where the host is told to, and reads them back.
using System.IO;
using System.Text;

namespace System.Management
{
    internal static class Vhd
    {
        internal const ushort Fixed = 2, Dynamic = 3, Differencing = 4;
        private const uint BlockSize = 0x200000, W2ku = 0x57326B75;
        private static readonly DateTime Epoch = new DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        private static void Put(byte[] b, int at, ulong value, int size)
        {
            for (var i = size - 1; i >= 0; i--, value >>= 8)
                b[at + i] = (byte)value;
        }

        private static ulong Get(byte[] b, int at, int size)
        {
            ulong value = 0;
            for (var i = 0; i < size; i++)
                value = value << 8 | b[at + i];
            return value;
        }

        private static void Sum(byte[] b, int at)
        {
            uint sum = 0;
            foreach (var x in b)
                sum += x;
            Put(b, at, ~sum, 4);
        }

        private static byte[] Footer(ushort type, ulong size)
        {
            var f = new byte[512];
            Encoding.ASCII.GetBytes("conectix").CopyTo(f, 0);
            Put(f, 8, 2, 4);
            Put(f, 12, 0x10000, 4);
            Put(f, 16, type == Fixed ? ulong.MaxValue : 512, 8);
            Put(f, 24, (ulong)(DateTime.UtcNow - Epoch).TotalSeconds, 4);
            Encoding.ASCII.GetBytes("win Wi2k").CopyTo(f, 28);
            Put(f, 32, 0x60001, 4);
            Put(f, 40, size, 8);
            Put(f, 48, size, 8);
            // disk geometry, as the format's specification computes it
            ulong sectors = Math.Min(size / 512, 65535UL * 16 * 255), perTrack, heads, cylTimesHeads;
            if (sectors >= 65535UL * 16 * 63)
            {
                perTrack = 255; heads = 16; cylTimesHeads = sectors / perTrack;
            }
            else
            {
                perTrack = 17; cylTimesHeads = sectors / perTrack;
                heads = Math.Max((cylTimesHeads + 1023) / 1024, 4);
                if (cylTimesHeads >= heads * 1024 || heads > 16) { perTrack = 31; heads = 16; cylTimesHeads = sectors / perTrack; }
                if (cylTimesHeads >= heads * 1024) { perTrack = 63; heads = 16; cylTimesHeads = sectors / perTrack; }
            }
            Put(f, 56, cylTimesHeads / heads, 2);
            f[58] = (byte)heads;
            f[59] = (byte)perTrack;
            Put(f, 60, type, 4);
            Guid.NewGuid().ToByteArray().CopyTo(f, 68);
            Sum(f, 64);
            return f;
        }

        internal static void Create(string path, ushort type, ulong size, string parentPath)
        {
            byte[] parent = null;
            if (parentPath != null)
            {
                parentPath = Path.GetFullPath(parentPath);
                size = Read(parentPath, out parent).Size;
            }
            var footer = Footer(type, size);
            using (var file = new FileStream(path, FileMode.CreateNew))
            {
                if (type == Fixed)
                {
                    file.SetLength((long)size);
                    file.Seek(0, SeekOrigin.End);
                    file.Write(footer, 0, 512);
                    return;
                }
                var entries = (uint)((size + BlockSize - 1) / BlockSize);
                var table = new byte[(entries * 4 + 511) / 512 * 512];
                for (var i = 0; i < table.Length; i++)
                    table[i] = 0xFF;
                var locator = parent == null ? new byte[0] : Encoding.Unicode.GetBytes(parentPath);
                var locatorSpace = (locator.Length + 511) / 512 * 512;
                var header = new byte[1024];
                Encoding.ASCII.GetBytes("cxsparse").CopyTo(header, 0);
                Put(header, 8, ulong.MaxValue, 8);
                Put(header, 16, 1536, 8);
                Put(header, 24, 0x10000, 4);
                Put(header, 28, entries, 4);
                Put(header, 32, BlockSize, 4);
                if (parent != null)
                {
                    Array.Copy(parent, 68, header, 40, 16);
                    Array.Copy(parent, 24, header, 56, 4);
                    var name = Encoding.BigEndianUnicode.GetBytes(Path.GetFileName(parentPath));
                    Array.Copy(name, 0, header, 64, Math.Min(name.Length, 512));
                    Put(header, 576, W2ku, 4);
                    Put(header, 580, (ulong)locatorSpace, 4);
                    Put(header, 584, (ulong)locator.Length, 4);
                    Put(header, 592, (ulong)(1536 + table.Length), 8);
                }
                Sum(header, 36);
                file.Write(footer, 0, 512);
                file.Write(header, 0, 1024);
                file.Write(table, 0, table.Length);
                file.Write(locator, 0, locator.Length);
                file.Write(new byte[locatorSpace - locator.Length], 0, locatorSpace - locator.Length);
                file.Write(footer, 0, 512);
            }
        }

        internal sealed class Info
        {
            internal ushort Type;
            internal ulong FileSize, Size;
            internal bool InSavedState;
            internal string ParentPath;
        }

        internal static Info Read(string path, out byte[] footer)
        {
            using (var file = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                footer = ReadAt(file, file.Length - 512, 512);
                if (Encoding.ASCII.GetString(footer, 0, 8) != "conectix")
                    throw NotVhd(path);
                var info = new Info { Type = (ushort)Get(footer, 60, 4), FileSize = (ulong)file.Length, Size = Get(footer, 48, 8), InSavedState = footer[84] != 0 };
                if (info.Type != Differencing)
                    return info;
                var header = ReadAt(file, (long)Get(footer, 16, 8), 1024);
                for (var at = 576; at < 768; at += 24)
                    if (Get(header, at, 4) == W2ku)
                        info.ParentPath = Encoding.Unicode.GetString(ReadAt(file, (long)Get(header, at + 16, 8), (int)Get(header, at + 8, 4)));
                return info;
            }
        }

        private static Exception NotVhd(string path)
        {
            return new InvalidDataException("The file '" + path + "' is not a virtual hard disk.");
        }

        private static byte[] ReadAt(FileStream file, long at, int count)
        {
            var bytes = new byte[count];
            if (at < 0)
                throw NotVhd(file.Name);
            file.Seek(at, SeekOrigin.Begin);
            for (var read = 0; read < count;)
            {
                var n = file.Read(bytes, read, count - read);
                if (n == 0)
                    throw NotVhd(file.Name);
                read += n;
            }
            return bytes;
        }
    }
}
