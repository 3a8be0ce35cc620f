/*
 * Thread-safe holder for pending chunks, backed by a ConcurrentBag. Take hands out chunks in no
 * guaranteed order and returns false once the bag is empty.
 */
namespace CyraTia
{
  using System.Collections.Concurrent;

  internal class FileChunkQueue
  {
    internal int Count => _queue.Count;

    readonly ConcurrentBag<FileChunkInfo> _queue = new ConcurrentBag<FileChunkInfo>();

    internal void Add(FileChunkInfo fileChunk)
    {
      _queue.Add(fileChunk);
    }

    internal bool Take(out FileChunkInfo fileChunk)
    {
      return _queue.TryTake(out fileChunk);
    }
  }
}
