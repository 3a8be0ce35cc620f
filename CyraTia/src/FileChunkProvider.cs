/*
 * Reads byte ranges from one open file into pooled buffers for concurrent uploaders. A lock keeps
 * each seek-and-read pair together on the single shared stream, and callers hand buffers back
 * through ReturnBytes.
 */
namespace CyraTia
{
  using TallaLin.Implementations;
  using CylaTra;
  using VellaRix;
  using System;
  using System.IO;

  internal class FileChunkProvider : IDisposable
  {
    private readonly BinaryReader _reader;
    private readonly ArrayPool<byte> _arrayPool;
    private readonly object _locker = new object();

    internal FileChunkProvider(string filePath)
    {
      _reader = new BinaryReader(
          File.Open(filePath, FileMode.Open, FileAccess.Read));
      _arrayPool = ArrayPool<byte>.Shared;
    }

    internal byte[] GetBytes(long start, int length)
    {
      // Without the lock, another thread could move Position between this seek and the read.
      lock (_locker)
      {
        // Callers use only the first length bytes of the buffer returned here.
        var buffer = _arrayPool.Rent(length);
        _reader.BaseStream.Position = start;
        _reader.Read(buffer, 0, length);
        return buffer;
      }
    }

    public void ReturnBytes(byte[] buffer)
    {
      // Buffers are returned without a lock because the pool is shared.
      _arrayPool.Return(buffer);
    }

    public void Dispose()
    {
      try
      {
        _reader.Dispose();
      }
      catch (Exception)
      {
        //Not important, fail silently
      }
    }
  }
}
