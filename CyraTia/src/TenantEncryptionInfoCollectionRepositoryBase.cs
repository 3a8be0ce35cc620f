/*
 * Shared loading logic and default file name for both repository variants. The parameterless Load
 * looks for DEFAULT_FILENAME beside the executing assembly and returns an empty collection when it
 * is missing or cannot be read. Load(filePath) parses the XML and rebuilds tenants with their
 * packages, logging and skipping malformed entries. All file access goes through the injected
 * IFileSystemProvider, which is set once at construction.
 */
using System;
using System.IO;
using System.Reflection;
using System.Xml.Linq;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using VellaRix; 
using TordeNia.Intune;

namespace CyraTia
{
    public class TenantEncryptionInfoCollectionRepositoryBase 
    {
        public const string DEFAULT_FILENAME = "IntuneAppEncryptionInfoDB.xml";

        protected readonly IFileSystemProvider _fileSystemProvider;


        /// <summary>
        /// The default constructor uses a FileSystemProvider instance.
        /// </summary>
        internal TenantEncryptionInfoCollectionRepositoryBase() : this(new FileSystemProvider())
        {

        }

        internal TenantEncryptionInfoCollectionRepositoryBase(IFileSystemProvider fileSystemProvider)
        {
            _fileSystemProvider = fileSystemProvider;
        }

        public TenantEncryptionInfoCollection Load()
        {
            // Any exception here, including a parse failure inside Load(filePath), is logged and
            // swallowed, so callers always get a collection.
            try
            {
                string filePath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), DEFAULT_FILENAME);

                if (_fileSystemProvider.FileExists(filePath))
                {
                    return this.Load(filePath);
                }                
            }
            catch (Exception exception)
            {
                Logger.WriteException("while loading an IntuneAppInfoCollection from the default file", exception);
            }

            return new TenantEncryptionInfoCollection();
        }

        public TenantEncryptionInfoCollection Load(string filePath)
        {
            Logger.Write("Loading " + filePath + ".");

            TenantEncryptionInfoCollection tenantEncInfos = new TenantEncryptionInfoCollection();

            // A document that fails to parse throws out of this overload; only the parameterless
            // Load catches it.
            var xDoc = XDocument.Parse(this._fileSystemProvider.ReadFileContent(filePath));

            // Iterate over all tenant encryption infos
            foreach (var xTenantEncryption in xDoc.Root.Descendants("TenantEncryptionInfo"))
            {
                try
                {
                    // Both attributes are required; a tenant missing either is logged as a warning
                    // and skipped.
                    if (xTenantEncryption.Attribute("id") != null && xTenantEncryption.Attribute("lastTimeSeen") != null)
                    {
                        // An invalid GUID or date throws here and is caught below, dropping only
                        // this tenant.
                        var tenantEncryptionInfo = new TenantEncryptionInfo(new Guid(xTenantEncryption.Attribute("id").Value))
                        {
                            LastTimeSeen = DateTime.Parse(xTenantEncryption.Attribute("lastTimeSeen").Value)
                        };

                        // Iterate over all package encryption infos
                        foreach (var xEncryptionKey in xTenantEncryption.Descendants("PackageEncryptionInfo"))
                        {
                            // A package missing an attribute is skipped with a warning, but a
                            // malformed appId GUID throws and drops the whole tenant because the
                            // catch is at tenant level.
                            if (xEncryptionKey.Attribute("appId") != null && xEncryptionKey.Attribute("encryptionKey") != null && xEncryptionKey.Attribute("initializationVector") != null)
                            {
                                tenantEncryptionInfo.PackageEncryptionInfos.AddItem(new PackageEncryptionInfo(new Guid(xEncryptionKey.Attribute("appId").Value), xEncryptionKey.Attribute("encryptionKey").Value, xEncryptionKey.Attribute("initializationVector").Value));
                            }
                            else
                            {
                                Logger.Write($"Required attribute missing for tenant id {tenantEncryptionInfo.ID}", Logger.Severity.Warning);
                            }
                        }
                        // The tenant is added only after all its packages are processed.
                        tenantEncInfos.Add(tenantEncryptionInfo);
                    }
                    else
                    {
                        Logger.Write($"Required attribute missing for {xTenantEncryption}", Logger.Severity.Warning);
                    }
                }
                catch (Exception exception)
                {
                    Logger.WriteException("while parsing " + filePath, exception);
                }
            }
            return tenantEncInfos;
        }
    }
}
