/*
 * Declares the file and directory operations used elsewhere, from existence checks and text read
 * and write to listing, compression into a cab file and finding the install directory.
 * Implementations decide how paths are resolved.
 */
using TordeNia;
using System.Collections.Generic;
using System.IO;

namespace TallaLin.Interfaces
{
    public interface IFileSystemProvider
    {
        void CompressFiles(string rootFolderPath, IList<string> sourceFiles, string cabFilePath);

        void CreateDirectory(string folderPath);

        void DeleteFile(string filePath);

        bool DirectoryExists(string folderPath);

        bool FileExists(string filePath);

        /// <summary>
        /// Without an explicit option, only the given directory is searched, not its
        /// subdirectories.
        /// </summary>
        FileInfo[] GetFiles(DirectoryInfo directoryInfo, string searchPattern, SearchOption searchOption = SearchOption.TopDirectoryOnly);

        string GetInstallDirectory();

        SortableFileInfo[] GetSortableFiles(DirectoryInfo directoryInfo, string searchPattern, SearchOption searchOption = SearchOption.TopDirectoryOnly);

        string ReadFileContent(string filePath);

        void SaveFileContent(string content, string filePath);
    }
}
