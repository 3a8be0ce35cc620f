using System;
using System.Collections.Concurrent;
using System.IO;
using TallaLin.Implementations;

namespace AlroRex.Net
{
    /// <summary>
    /// Represents a chunk of a file, with a unique identifier, starting index, and length.
    /// </summary>
    public class FileChunkInfo(string id, long startIndex, int length)
    {
        public string Id { get; } = id;
        public long StartIndex { get; } = startIndex;
        public int Length { get; } = length;
    }

    /// <summary>
    /// Provides functionality to read specific chunks of a file using a shared array pool.
    /// </summary>
    public class FileChunkProvider : IDisposable
    {
        private readonly BinaryReader _reader;
        private readonly ArrayPool<byte> _arrayPool;

        private readonly object _locker = new();
        /// <summary>
        /// Initializes a new instance of the <see cref="FileChunkProvider"/> class.
        /// </summary>
        /// <param name="filePath">The path to the file to read.</param>
        public FileChunkProvider(string filePath)
        {
            var fileRead = File.Open(filePath, FileMode.Open, FileAccess.Read);
            _reader = new BinaryReader(fileRead);
            _arrayPool = ArrayPool<byte>.Shared;
        }

        /// <summary>
        /// Reads a chunk of bytes from the file.
        /// </summary>
        /// <param name="start">The starting position in the file.</param>
        /// <param name="length">The number of bytes to read.</param>
        /// <returns>A byte array containing the requested chunk of data.</returns>
        public byte[] GetBytes(long start, int length)
        {
            // Seek and read share one stream, so both must happen under the lock or another thread
            // could move the position between them.
            lock (_locker)
            {
                // The pool may hand back an array longer than length; callers must use the length
                // they asked for, not the array's length.
                var chunkBytes = _arrayPool.Rent(length);
                _reader.BaseStream.Position = start;
                // The count actually read is ignored; near end of file fewer bytes arrive and the
                // rest of the buffer keeps stale pooled data.
                _reader.Read(chunkBytes, 0, length);
                return chunkBytes;
            }
        }

        /// <summary>
        /// Returns a chunk of bytes to the shared array pool for reuse.
        /// </summary>
        /// <param name="buffer">The byte array to return to the pool.</param>
        public void ReturnBytes(byte[] buffer)
        {
            // Pass only arrays from GetBytes, and stop using the buffer afterwards because the
            // pool may give it to another caller.
            _arrayPool.Return(buffer);
        }
        /// <summary>
        /// Releases all resources used by the <see cref="FileChunkProvider"/> instance.
        /// </summary>
        public void Dispose()
        {
            // Any failure while closing the reader is swallowed, so Dispose never throws.
            try
            {
                _reader.Dispose();
            }
            catch (Exception)
            {
                return;
            }
            
        }
    }
    /// <summary>
    /// Encapsulates the shared queue and utility methods for tracking and processing file chunks using a thread-safe <see cref="ConcurrentBag{T}"/> implementation.
    /// </summary>
    public class FileChunkQueue
    {
        public int Count => _queue.Count;
        /// <summary>
        /// A bag is unordered, so chunks come out in no particular order, not in the order they
        /// were added.
        /// </summary>
        private readonly ConcurrentBag<FileChunkInfo> _queue = [];
        public void Add(FileChunkInfo fileChunk)
        {
            _queue.Add(fileChunk);
        }
        
        /// <summary>
        /// Returns false with a null chunk when the bag is empty.
        /// </summary>
        public bool Take(out FileChunkInfo fileChunk)
        {
            return _queue.TryTake(out fileChunk);
        }
    }
}
