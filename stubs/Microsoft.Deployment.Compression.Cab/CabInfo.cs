// Stand-in written for this project for the WiX DTF cabinet library (Microsoft.Deployment.Compression.Cab);
// not the vendor's code. PackFiles writes a real Microsoft cabinet (MSCF) file, stored without compression in
// one folder: at most 65535 files and 65535 data blocks of 32 KiB (about 2 GiB) per cabinet.
using System;
using System.Collections.Generic;
using System.IO;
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
