/*
 * Writes a TenantEncryptionInfoCollection as XML. There is one TenantEncryptionInfo element per
 * tenant, with id and lastTimeSeen attributes, and PackageEncryptionInfo children that carry
 * appId, encryptionKey and initializationVector. This is the layout the base class's Load reads
 * back. The document is built in memory and passed to the file system provider in one call, either
 * to the default path in the install directory or to a given path.
 */
using System;
using CylaTra;
using TordeNia.Intune;
using velveren.Logger;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using velveren.Logger.Extensions;

namespace AlroRex.Intune
{
    public class TenantEncryptionInfoCollectionRepository : TenantEncryptionInfoCollectionRepositoryBase, ITenantEncryptionInfoCollectionRepository
    {
        internal TenantEncryptionInfoCollectionRepository(VelverenLogger logger = null) : base(logger)
        {
        }

        internal TenantEncryptionInfoCollectionRepository(IFileSystemProvider fileSystemProvider, VelverenLogger logger = null) : base(fileSystemProvider, logger)
        {
        }

        public void Save(TenantEncryptionInfoCollection tenantEncryptionInfos)
        {
            // The default path comes from GetDefaultFilePath in the base class, so this overload
            // writes to the same file that Load() reads.
            Save(tenantEncryptionInfos, GetDefaultFilePath());
        }

        public void Save(TenantEncryptionInfoCollection tenantEncryptionInfos, string filePath)
        {
            if(tenantEncryptionInfos == null)
                throw new ArgumentNullException(nameof(tenantEncryptionInfos));

            if(filePath == null)
                throw new ArgumentNullException(nameof(filePath));
            
            // Null is checked first and gets ArgumentNullException. Empty or whitespace-only paths
            // get ArgumentException, with the parameter name as its message.
            if(string.IsNullOrWhiteSpace(filePath))
                throw new ArgumentException(nameof(filePath));

            var document = new System.Xml.XmlDocument();
            var dec = document.CreateXmlDeclaration("1.0", "UTF-16", "yes");
            var root = document.CreateElement("TenantEncryptionInfoCollection");
            
            foreach (var tenantEncryptionInfo in tenantEncryptionInfos)
            {
                // root.AppendChild is inside the try, so a tenant that throws while being
                // serialized is logged and left out entirely, while the other tenants are still
                // written.
                try
                {
                    var tenantElement = document.CreateElement("TenantEncryptionInfo");

                    var id = document.CreateAttribute("id");
                    id.Value = tenantEncryptionInfo.ID.ToString();
                    var lastTimeSeen = document.CreateAttribute("lastTimeSeen");
                    // The "O" round-trip format keeps the DateTime kind and full precision, and
                    // DateTime.Parse in Load reads it back.
                    lastTimeSeen.Value = $"{tenantEncryptionInfo.LastTimeSeen:O}";
                    tenantElement.Attributes.Append(id);
                    tenantElement.Attributes.Append(lastTimeSeen);
                    
                    foreach (var packageEncryptionInfo in tenantEncryptionInfo.PackageEncryptionInfos)
                    {
                        // A package that throws here, for example because of a null key, is logged
                        // and dropped, while its tenant element is still written.
                        try
                        {
                            var packageElement = document.CreateElement("PackageEncryptionInfo");

                            var appId = document.CreateAttribute("appId");
                            appId.Value = packageEncryptionInfo.AppId.ToString();
                            var encryptionKey = document.CreateAttribute("encryptionKey");
                            // The key and IV strings are written as they are; Load passes these
                            // attribute strings straight back into PackageEncryptionInfo.
                            encryptionKey.Value = packageEncryptionInfo.EncryptionKey.ToString();
                            var initializationVector = document.CreateAttribute("initializationVector");
                            initializationVector.Value = packageEncryptionInfo.InitializationVector.ToString();

                            packageElement.Attributes.Append(appId);
                            packageElement.Attributes.Append(encryptionKey);
                            packageElement.Attributes.Append(initializationVector);

                            tenantElement.AppendChild(packageElement);
                        }
                        catch(Exception ex)
                        {
                            _logger?.LogException("serializing a packageEncryptionInfo", ex);
                        }
                    }
                    root.AppendChild(tenantElement);
                }
                catch(Exception ex)
                {
                    _logger?.LogException("serializing a tenantEncryptionInfo", ex);
                }
            }

            document.AppendChild(root);
            // An empty collection still produces a TenantEncryptionInfoCollection root element
            // with no children.
            _fileSystemProvider.SaveFileContent(document.OuterXml, filePath);
        }
    }
}
