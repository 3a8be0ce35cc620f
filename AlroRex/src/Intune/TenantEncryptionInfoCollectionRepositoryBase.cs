/*
 * Holds the loading logic and default-file location that both repository variants share. Load()
 * builds the path from the install directory, or from the executing assembly's folder when no
 * install directory is set. It returns an empty collection when the file is absent or loading
 * throws. Load(path) parses the XML that the saving repository writes. It logs and skips tenant or
 * package elements that lack required attributes or fail to parse, so one bad entry does not stop
 * the rest. All file access goes through the injected IFileSystemProvider.
 */
using System;
using System.Linq;
using System.Reflection;
using System.IO;
using System.Xml.Linq;
using CylaTra;
using TordeNia.Intune;
using velveren.Logger;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using velveren.Logger.Extensions;

namespace AlroRex.Intune
{
    public class TenantEncryptionInfoCollectionRepositoryBase
    {
        public const string DEFAULT_FILENAME = "IntuneAppEncryptionInfoDB.xml";
        protected readonly IFileSystemProvider _fileSystemProvider;
        protected readonly VelverenLogger _logger;

        /// <summary>
        /// Without an injected provider, a new FileSystemProvider is used.
        /// </summary>
        internal TenantEncryptionInfoCollectionRepositoryBase(VelverenLogger logger = null) : this(new FileSystemProvider(), logger)
        {
        }

        internal TenantEncryptionInfoCollectionRepositoryBase(IFileSystemProvider fileSystemProvider, VelverenLogger logger = null)
        {
            _fileSystemProvider = fileSystemProvider;
            _logger = logger;
        }

        /// <summary>
        /// Any exception, including malformed XML, is logged and an empty collection is returned,
        /// so callers always get a usable collection.
        /// </summary>
        public TenantEncryptionInfoCollection Load()
        {
            try
            {
                var filePath = GetDefaultFilePath();
                if(_fileSystemProvider.FileExists(filePath))
                    return Load(filePath);
            }
            catch(Exception ex)
            {
                _logger?.LogException("while loading an IntuneAppInfoCollection from the default file", ex);
            }
            
            return new TenantEncryptionInfoCollection();
        }
        
        internal string GetDefaultFilePath()
        {
            var installDir = FileSystem.GetInstallDirectory();
            // For example, installDir "C:\App\" is trimmed to "C:\App" and the method returns
            // "C:\App\IntuneAppEncryptionInfoDB.xml".
            var fullInstallDir = string.IsNullOrWhiteSpace(installDir) 
                ? Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) 
                : installDir.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            
            return Path.Combine(fullInstallDir, DEFAULT_FILENAME);            
        }

        public TenantEncryptionInfoCollection Load(string filePath)
        {   
            _logger?.LogDebug("Loading " + filePath + ".");
            var infoCollection = new TenantEncryptionInfoCollection();
            // XDocument.Parse throws on malformed XML. That exception is not caught here, so
            // direct callers of Load(path) receive it, while Load() catches it.
            var doc = XDocument.Parse(_fileSystemProvider.ReadFileContent(filePath));
            // Descendants matches TenantEncryptionInfo elements at any depth under the root, not
            // only direct children.
            foreach(var tenantElement in doc.Root.Descendants("TenantEncryptionInfo"))
            {
                try
                {
                    // A tenant needs both id and lastTimeSeen; without either it is logged and
                    // skipped.
                    if(tenantElement.Attribute("id") != null && tenantElement.Attribute("lastTimeSeen") != null)
                    {
                        // A malformed Guid or date throws into the catch below. The whole tenant
                        // is then skipped, including any packages already parsed for it.
                        var info = new TenantEncryptionInfo(new Guid(tenantElement.Attribute("id").Value))
                        {
                            LastTimeSeen = DateTime.Parse(tenantElement.Attribute("lastTimeSeen").Value)
                        };
                        
                        foreach(var packageElement in tenantElement.Descendants("PackageEncryptionInfo"))
                        {
                            // A package missing any of its three attributes is logged and skipped,
                            // but its tenant is kept. A malformed appId Guid, however, throws and
                            // drops the whole tenant.
                            if(packageElement.Attribute("appId") != null && packageElement.Attribute("encryptionKey") != null && packageElement.Attribute("initializationVector") != null)
                            {
                                info.PackageEncryptionInfos.AddItem(new PackageEncryptionInfo(new Guid(packageElement.Attribute("appId").Value), packageElement.Attribute("encryptionKey").Value, packageElement.Attribute("initializationVector").Value));
                            }
                            else
                            {
                                _logger?.LogWarning($"Required attribute missing for tenant id {info.ID}");
                            }
                        }

                        infoCollection.Add(info);
                    }
                    else
                    {
                        _logger?.LogWarning($"Required attribute missing for {tenantElement}");
                    }
                }
                catch(Exception ex)
                {
                    _logger?.LogException("while parsing " + filePath, ex);
                }
            }
            
            return infoCollection;
        }
    }
}
