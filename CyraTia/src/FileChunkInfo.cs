/*
 * Immutable description of one chunk: its block id, its byte offset in the file, and its length.
 */
namespace CyraTia
{
  internal class FileChunkInfo
  {
    internal FileChunkInfo(string id, long startIndex, int length)
    {
      this.Id = id;
      this.StartIndex = startIndex;
      this.Length = length;
    }

    internal string Id { get; }

    internal long StartIndex { get; }

    internal int Length { get; }
  }
}
