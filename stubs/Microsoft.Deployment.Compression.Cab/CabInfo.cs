// Stand-in written for this project for the WiX DTF cabinet library (Microsoft.Deployment.Compression.Cab);
// not the vendor's code. PackFiles writes a real Microsoft cabinet (MSCF) file, stored without compression in
// one folder: at most 65535 files and 65535 data blocks of 32 KiB (about 2 GiB) per cabinet.
// GetFiles, Unpack and UnpackFile read single cabinets whose folders are stored or MSZIP-compressed (deflate per
// data block, each block inflated with the 32 KiB history of the blocks before it); LZX and Quantum folders and
// files continued across a cabinet set throw NotSupportedException. Checksums are not verified.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;

namespace Microsoft.Deployment.Compression.Cab
{
    public class CabInfo
    {
        private const int BlockSize = 32768;
        private const int HeaderSize = 36, FolderSize = 8, FileEntrySize = 16, DataHeaderSize = 8;
        private readonly string _path;

        public CabInfo(string path)
        {
            _path = path ?? throw new ArgumentNullException(nameof(path));
        }

        /// <summary>
        /// Packs each <paramref name="sourceDirectory"/>\sourceFileNames[i] under the name fileNames[i]
        /// (a relative path, stored with backslashes) into this cabinet, replacing any existing file.
        /// </summary>
        public void PackFiles(string sourceDirectory, IList<string> sourceFileNames, IList<string> fileNames)
        {
            var files = sourceFileNames.Select(f => new FileInfo(Path.Combine(sourceDirectory ?? string.Empty, f))).ToList();
            var names = fileNames.Select(n => n.Replace(Path.DirectorySeparatorChar, '\\').Replace(Path.AltDirectorySeparatorChar, '\\')).ToList();
            var nameBytes = names.Select(n => n.All(c => c < 0x80) ? Encoding.ASCII.GetBytes(n) : Encoding.UTF8.GetBytes(n)).ToList();
            long total = files.Sum(f => f.Length);
            long blocks = (total + BlockSize - 1) / BlockSize;
            if (files.Count > ushort.MaxValue || blocks > ushort.MaxValue)
                throw new NotSupportedException("Too many files or bytes for one uncompressed cabinet.");

            long filesOffset = HeaderSize + FolderSize;
            long dataOffset = filesOffset + nameBytes.Sum(n => FileEntrySize + n.Length + 1);
            long cabinetSize = dataOffset + blocks * DataHeaderSize + total;
            if (cabinetSize > uint.MaxValue)
                throw new NotSupportedException("The cabinet would exceed 4 GiB.");

            using (var output = new BinaryWriter(new FileStream(_path, FileMode.Create, FileAccess.Write)))
            {
                // CFHEADER: signature, sizes and offsets, version 1.3, one folder, no flags, set 0, cabinet 0.
                output.Write(Encoding.ASCII.GetBytes("MSCF"));
                output.Write(0u);
                output.Write((uint)cabinetSize);
                output.Write(0u);
                output.Write((uint)filesOffset);
                output.Write(0u);
                output.Write((byte)3);
                output.Write((byte)1);
                output.Write((ushort)1);
                output.Write((ushort)files.Count);
                output.Write((ushort)0);
                output.Write((ushort)0);
                output.Write((ushort)0);

                // CFFOLDER: where its data blocks start, their count, no compression.
                output.Write((uint)dataOffset);
                output.Write((ushort)blocks);
                output.Write((ushort)0);

                // CFFILE: size, offset in the folder's uncompressed data, folder 0, DOS date and time, attributes, name.
                uint offset = 0;
                for (int i = 0; i < files.Count; i++)
                {
                    var time = files[i].LastWriteTime;
                    var attributes = (ushort)(files[i].Attributes & (FileAttributes.ReadOnly | FileAttributes.Hidden | FileAttributes.System | FileAttributes.Archive));
                    output.Write((uint)files[i].Length);
                    output.Write(offset);
                    output.Write((ushort)0);
                    output.Write((ushort)(((time.Year - 1980) << 9) | (time.Month << 5) | time.Day));
                    output.Write((ushort)((time.Hour << 11) | (time.Minute << 5) | (time.Second / 2)));
                    output.Write((ushort)(attributes | (names[i].Any(c => c >= 0x80) ? 0x80 : 0)));
                    output.Write(nameBytes[i]);
                    output.Write((byte)0);
                    offset += (uint)files[i].Length;
                }

                WriteDataBlocks(output, files, total);
            }
        }

        /// <summary>CFDATA blocks: checksum, size, the same size uncompressed, then the bytes of the files in turn.</summary>
        private static void WriteDataBlocks(BinaryWriter output, List<FileInfo> files, long total)
        {
            var block = new byte[BlockSize];
            int filled = 0;
            foreach (var file in files)
            {
                using (var input = file.OpenRead())
                {
                    int read;
                    while ((read = input.Read(block, filled, BlockSize - filled)) > 0)
                    {
                        filled += read;
                        if (filled == BlockSize)
                        {
                            WriteDataBlock(output, block, filled);
                            filled = 0;
                        }
                    }
                }
            }
            if (filled > 0)
                WriteDataBlock(output, block, filled);
        }

        private static void WriteDataBlock(BinaryWriter output, byte[] data, int count)
        {
            var sizes = new byte[4];
            sizes[0] = sizes[2] = (byte)count;
            sizes[1] = sizes[3] = (byte)(count >> 8);
            output.Write(Checksum(sizes, 4, Checksum(data, count, 0)));
            output.Write((ushort)count);
            output.Write((ushort)count);
            output.Write(data, 0, count);
        }

        /// <summary>Lists the files in the cabinet.</summary>
        public IList<CabFileInfo> GetFiles()
        {
            using (var input = new BinaryReader(File.OpenRead(_path)))
                return ReadDirectory(input, out _, out _);
        }

        /// <summary>Extracts every file under destDirectory, keeping its folder in the cabinet and replacing any existing file.</summary>
        public void Unpack(string destDirectory)
        {
            Extract(file => Path.Combine(destDirectory, file.InternalName.Replace('\\', Path.DirectorySeparatorChar)));
        }

        /// <summary>Extracts the file stored as fileName (any letter case) to destFileName, replacing any existing file.</summary>
        public void UnpackFile(string fileName, string destFileName)
        {
            var name = fileName.Replace(Path.DirectorySeparatorChar, '\\').Replace(Path.AltDirectorySeparatorChar, '\\');
            if (Extract(file => string.Equals(file.InternalName, name, StringComparison.OrdinalIgnoreCase) ? destFileName : null) == 0)
                throw new FileNotFoundException($"The cabinet {_path} holds no file {fileName}.", fileName);
        }

        private sealed class Folder
        {
            public long DataOffset;
            public int Blocks, Compression;
        }

        /// <summary>Reads CFHEADER, the CFFOLDER entries and the CFFILE entries.</summary>
        private List<CabFileInfo> ReadDirectory(BinaryReader input, out List<Folder> folders, out int dataReserve)
        {
            if (Encoding.ASCII.GetString(input.ReadBytes(4)) != "MSCF")
                throw new InvalidDataException($"{_path} is not a cabinet file.");
            input.ReadBytes(12);
            uint filesOffset = input.ReadUInt32();
            input.ReadBytes(6);
            int folderCount = input.ReadUInt16(), fileCount = input.ReadUInt16(), flags = input.ReadUInt16();
            input.ReadBytes(4);
            int folderReserve = 0;
            dataReserve = 0;
            if ((flags & 4) != 0)
            {
                int headerReserve = input.ReadUInt16();
                folderReserve = input.ReadByte();
                dataReserve = input.ReadByte();
                input.ReadBytes(headerReserve);
            }
            // The names of the previous and of the next cabinet and disk in a set.
            var setNames = ((flags & 1) != 0 ? 2 : 0) + ((flags & 2) != 0 ? 2 : 0);
            for (int i = 0; i < setNames; i++)
                ReadName(input, false);

            folders = new List<Folder>();
            for (int i = 0; i < folderCount; i++)
            {
                folders.Add(new Folder { DataOffset = input.ReadUInt32(), Blocks = input.ReadUInt16(), Compression = input.ReadUInt16() & 0x0F });
                input.ReadBytes(folderReserve);
            }

            input.BaseStream.Position = filesOffset;
            var files = new List<CabFileInfo>();
            for (int i = 0; i < fileCount; i++)
            {
                uint length = input.ReadUInt32(), offset = input.ReadUInt32();
                int folder = input.ReadUInt16();
                input.ReadBytes(4);
                int attributes = input.ReadUInt16();
                var name = ReadName(input, (attributes & 0x80) != 0);
                if (folder >= folderCount)
                    throw new NotSupportedException($"{name} in {_path} continues in another cabinet of a set, which this stand-in does not read.");
                files.Add(new CabFileInfo(name, folder, offset, length));
            }
            return files;
        }

        private static string ReadName(BinaryReader input, bool utf8)
        {
            var bytes = new List<byte>();
            for (byte b; (b = input.ReadByte()) != 0;)
                bytes.Add(b);
            return (utf8 ? Encoding.UTF8 : Encoding.Default).GetString(bytes.ToArray());
        }

        /// <summary>
        /// Writes each file to the path that destination gives for it (none when null), reading each folder's
        /// blocks once in the order of the files' offsets. Returns how many files were written.
        /// </summary>
        private int Extract(Func<CabFileInfo, string> destination)
        {
            using (var input = new BinaryReader(File.OpenRead(_path)))
            {
                var files = ReadDirectory(input, out var folders, out int dataReserve);
                var targets = files.Select(f => new { File = f, Path = destination(f) }).Where(t => t.Path != null).ToList();
                foreach (var folder in targets.GroupBy(t => t.File.Folder))
                {
                    IEnumerator<byte[]> blocks = null;
                    byte[] block = null;
                    long blockStart = 0;
                    foreach (var target in folder.OrderBy(t => t.File.Offset))
                    {
                        long position = target.File.Offset, end = position + target.File.Length;
                        if (blocks == null || position < blockStart)
                        {
                            blocks = ReadBlocks(input, folders[folder.Key], dataReserve).GetEnumerator();
                            block = new byte[0];
                            blockStart = 0;
                        }
                        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(target.Path)));
                        using (var output = new FileStream(target.Path, FileMode.Create, FileAccess.Write))
                        {
                            while (position < end)
                            {
                                while (position >= blockStart + block.Length)
                                {
                                    blockStart += block.Length;
                                    if (!blocks.MoveNext())
                                        throw new InvalidDataException($"The data of {target.File.InternalName} in {_path} is cut short.");
                                    block = blocks.Current;
                                }
                                int count = (int)(Math.Min(blockStart + block.Length, end) - position);
                                output.Write(block, (int)(position - blockStart), count);
                                position += count;
                            }
                        }
                    }
                }
                return targets.Count;
            }
        }

        /// <summary>The uncompressed bytes of a folder's CFDATA blocks, one block at a time.</summary>
        private IEnumerable<byte[]> ReadBlocks(BinaryReader input, Folder folder, int dataReserve)
        {
            if (folder.Compression > 1)
                throw new NotSupportedException($"{_path} uses {(folder.Compression == 2 ? "Quantum" : "LZX")} compression, which this stand-in does not read (only stored and MSZIP).");
            long next = folder.DataOffset;
            var history = new byte[0];
            for (int i = 0; i < folder.Blocks; i++)
            {
                input.BaseStream.Position = next;
                input.ReadUInt32();
                int size = input.ReadUInt16(), uncompressedSize = input.ReadUInt16();
                input.ReadBytes(dataReserve);
                var data = input.ReadBytes(size);
                next = input.BaseStream.Position;
                if (data.Length < size)
                    throw new EndOfStreamException($"{_path} ends inside a data block.");
                if (folder.Compression == 0)
                {
                    yield return data;
                    continue;
                }
                var inflated = Inflate(data, history, uncompressedSize);
                var block = new byte[uncompressedSize];
                Buffer.BlockCopy(inflated, history.Length, block, 0, uncompressedSize);
                history = new byte[Math.Min(inflated.Length, BlockSize)];
                Buffer.BlockCopy(inflated, inflated.Length - history.Length, history, 0, history.Length);
                yield return block;
            }
        }

        /// <summary>
        /// Inflates an MSZIP block ('CK', then deflate data that may refer back into the 32 KiB before it): the
        /// history goes ahead of the data as a stored, non-final deflate block, so the result is history + block.
        /// </summary>
        private static byte[] Inflate(byte[] data, byte[] history, int uncompressedSize)
        {
            if (data.Length < 2 || data[0] != 'C' || data[1] != 'K')
                throw new InvalidDataException("An MSZIP data block lacks its CK signature.");
            var stream = new MemoryStream();
            int length = history.Length, inverse = ~length;
            stream.Write(new byte[] { 0, (byte)length, (byte)(length >> 8), (byte)inverse, (byte)(inverse >> 8) }, 0, 5);
            stream.Write(history, 0, history.Length);
            stream.Write(data, 2, data.Length - 2);
            stream.Position = 0;
            var result = new byte[history.Length + uncompressedSize];
            using (var inflater = new DeflateStream(stream, CompressionMode.Decompress))
            {
                int total = 0;
                for (int read = 1; total < result.Length && read > 0; total += read)
                    read = inflater.Read(result, total, result.Length - total);
                if (total < result.Length)
                    throw new InvalidDataException("An MSZIP data block inflates to fewer bytes than its header gives.");
            }
            return result;
        }

        /// <summary>
        /// The cabinet checksum: the XOR of the little-endian 32-bit words, with the 1 to 3 bytes left over
        /// taken first byte highest.
        /// </summary>
        private static uint Checksum(byte[] data, int count, uint seed)
        {
            uint sum = seed;
            int i = 0;
            for (; i + 4 <= count; i += 4)
                sum ^= (uint)(data[i] | (data[i + 1] << 8) | (data[i + 2] << 16) | (data[i + 3] << 24));
            uint rest = 0;
            for (; i < count; i++)
                rest = (rest << 8) | data[i];
            return sum ^ rest;
        }
    }
}
