/*
 * Wraps file, directory and CAB compression operations behind IFileSystemProvider, and reads the
 * install directory from a registry value through an IRegistry. The public constructor supplies a
 * VelverenServiceRegistry, while the internal one accepts any IRegistry, so another registry
 * source can be injected.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Deployment.Compression.Cab;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TordeNia;

namespace TallaLin.Implementations
{
    public class FileSystemProvider : IFileSystemProvider
    {
        private readonly IRegistry _registryProvider;

        public FileSystemProvider() : this(new VelverenServiceRegistry()) { }

        internal FileSystemProvider(IRegistry registryProvider)
        {
            // A null registry is rejected here, so GetInstallDirectory never dereferences null.
            _registryProvider = registryProvider ?? throw new ArgumentNullException(nameof(registryProvider));
        }

        public void CompressFiles(string rootFolderPath, IList<string> sourceFiles, string cabFilePath)
        {
            // With an empty list no CAB file is created at all, and a null list throws from Any.
            if (sourceFiles.Any())
            {
                CabInfo cabInfo = new CabInfo(cabFilePath);
                // The same names serve as paths relative to rootFolderPath and as entry names
                // inside the cabinet, so each file keeps its source name there.
                cabInfo.PackFiles(rootFolderPath, sourceFiles, sourceFiles);
            }
        }

        public void CreateDirectory(string folderPath)
        {
            if (!DirectoryExists(folderPath))
            {
                Directory.CreateDirectory(folderPath);
            }
        }

        public void DeleteFile(string filePath)
        {
            // A missing file, or a path whose folder does not exist, is ignored instead of raising
            // an error.
            if (FileExists(filePath))
            {
                File.Delete(filePath);
            }
        }

        public bool FileExists(string filePath)
        {
            return File.Exists(filePath);
        }

        public bool DirectoryExists(string folderPath)
        {
            return Directory.Exists(folderPath);
        }

        public FileInfo[] GetFiles(DirectoryInfo directoryInfo, string searchPattern, SearchOption searchOption = SearchOption.TopDirectoryOnly)
        {
            return directoryInfo.GetFiles(searchPattern, searchOption);
        }

        public string GetInstallDirectory()
        {
            // Reads the value named Path with the LocalMachine base key; which location is queried
            // depends on the injected IRegistry.
            return _registryProvider.GetRegistryValue("Path", RegistryBaseKey.LocalMachine);
        }

        public SortableFileInfo[] GetSortableFiles(DirectoryInfo directoryInfo, string searchPattern, SearchOption searchOption = SearchOption.TopDirectoryOnly)
        {
            // Each file is wrapped, then those whose Timestamp is null are dropped, so the result
            // can be shorter than the file listing.
            return directoryInfo
                .GetFiles(searchPattern, searchOption)
                .Select((file) => new SortableFileInfo(file))
                .Where((file) => file.Timestamp != null)
                .ToArray();
        }

        public string ReadFileContent(string filePath)
        {
            return File.ReadAllText(filePath);
        }

        public void SaveFileContent(string content, string filePath)
        {
            File.WriteAllText(filePath, content);
        }
    }
}
