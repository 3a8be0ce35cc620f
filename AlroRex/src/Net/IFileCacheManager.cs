/*
 * Declares a payload file cache: check presence, get the cached path, and copy a cached file to a
 * destination.
 */
using System;
using System.IO;

namespace AlroRex.Net
{
    public interface IFileCacheManager : IDisposable
    {
        void CopyTo(PayloadFile file, FileInfo destination);
        bool Exists(PayloadFile file);
        string GetCachedFilePath(PayloadFile file);
    }
}
