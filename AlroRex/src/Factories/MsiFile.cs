using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using OpenMcdf;

namespace MsiReader
{
    /// <summary>
    /// Reads the Property table of a Windows Installer package (an OLE compound file) without the
    /// Windows Installer API: ProductCode, ProductVersion and any other property by name.
    /// </summary>
    public sealed class MsiFile : IDisposable
    {
        private const char TablePrefix = (char)0x4840;
        private readonly Dictionary<string, string> _properties = new Dictionary<string, string>(StringComparer.Ordinal);

        public MsiFile(string path)
        {
            MsiReaderLog.Debug?.Invoke($"Reading the properties of {path}");
            try
            {
                using (var root = RootStorage.OpenRead(path))
                {
                    var strings = ReadStrings(ReadTable(root, "_StringPool"), ReadTable(root, "_StringData"), out int refSize);
                    byte[] table = ReadTable(root, "Property");
                    // Columns are stored one after the other: all Property names, then all values.
                    int rows = table.Length / (2 * refSize);
                    for (int row = 0; row < rows; row++)
                    {
                        string name = Lookup(strings, ReadRef(table, row * refSize, refSize));
                        string value = Lookup(strings, ReadRef(table, (rows + row) * refSize, refSize));
                        if (name != null)
                        {
                            _properties[name] = value;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                MsiReaderLog.Exception?.Invoke($"Reading {path}", e);
                throw;
            }
        }

        public string ProductCode => GetProperty("ProductCode");

        public string ProductVersion => GetProperty("ProductVersion");

        public string GetProperty(string name) => _properties.TryGetValue(name, out var value) ? value : null;

        public void Dispose()
        {
            _properties.Clear();
        }

        private static byte[] ReadTable(RootStorage root, string tableName)
        {
            using (var stream = root.OpenStream(EncodeTableName(tableName)))
            using (var buffer = new MemoryStream())
            {
                stream.CopyTo(buffer);
                return buffer.ToArray();
            }
        }

        /// <summary>
        /// The stream name of a table: a prefix, then the name's characters (0-9, A-Z, a-z, '.', '_')
        /// packed two to a character, a lone last one on its own.
        /// </summary>
        internal static string EncodeTableName(string name)
        {
            var encoded = new StringBuilder().Append(TablePrefix);
            for (int i = 0; i < name.Length; i++)
            {
                int first = CharIndex(name[i]);
                int second = i + 1 < name.Length ? CharIndex(name[i + 1]) : -1;
                if (first < 0)
                {
                    encoded.Append(name[i]);
                }
                else if (second < 0)
                {
                    encoded.Append((char)(0x4800 + first));
                }
                else
                {
                    encoded.Append((char)(0x3800 + first + (second << 6)));
                    i++;
                }
            }
            return encoded.ToString();
        }

        private static int CharIndex(char c)
        {
            if (c >= '0' && c <= '9') return c - '0';
            if (c >= 'A' && c <= 'Z') return c - 'A' + 10;
            if (c >= 'a' && c <= 'z') return c - 'a' + 36;
            if (c == '.') return 62;
            if (c == '_') return 63;
            return -1;
        }

        /// <summary>
        /// The string pool: a header (code page, and a flag for 3-byte string references), then a length
        /// and a reference count per string; string 0 is null. A string longer than 64K takes two entries.
        /// </summary>
        private static List<string> ReadStrings(byte[] pool, byte[] data, out int refSize)
        {
            int codePage = BitConverter.ToUInt16(pool, 0);
            int flags = BitConverter.ToUInt16(pool, 2);
            refSize = (flags & 0x8000) != 0 ? 3 : 2;
            Encoding encoding;
            try
            {
                encoding = codePage == 0 ? Encoding.UTF8 : Encoding.GetEncoding(codePage);
            }
            catch (Exception)
            {
                encoding = Encoding.UTF8;
            }

            var strings = new List<string> { null };
            int offset = 0;
            for (int entry = 4; entry + 4 <= pool.Length; entry += 4)
            {
                int length = BitConverter.ToUInt16(pool, entry);
                int references = BitConverter.ToUInt16(pool, entry + 2);
                if (length == 0 && references != 0 && entry + 8 <= pool.Length)
                {
                    length = (references << 16) + BitConverter.ToUInt16(pool, entry + 4);
                    entry += 4;
                }
                strings.Add(encoding.GetString(data, offset, length));
                offset += length;
            }
            return strings;
        }

        private static int ReadRef(byte[] table, int offset, int refSize) =>
            table[offset] | (table[offset + 1] << 8) | (refSize == 3 ? table[offset + 2] << 16 : 0);

        private static string Lookup(List<string> strings, int id) => id > 0 && id < strings.Count ? strings[id] : null;
    }
}
