/*
 * Declares a local file source. It retrieves files by name and expected digest, and it removes
 * files in two steps: MarkForDeletion first, then DeleteUsedFiles.
 */
using System;
using System.IO;

namespace AlroRex.Net
{
    public interface ILocalContentManager
    {
        bool IsPrimarySource { get; }
        void DeleteUsedFiles();
        void MarkForDeletion(string filePath);
        bool RequiresManualDownload(Uri uri);
        FileInfo RetrieveFile(string filename, string expectedDigest);
        void ConfigureLocalContentManager();
        string RootPath { get; }
        int UsedFilesCount { get; }
    }
}
