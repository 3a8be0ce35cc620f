/*
 * Writes tenant encryption info to an XML file through the file system provider, while loading is
 * inherited. Each tenant becomes a TenantEncryptionInfo element with id and lastTimeSeen
 * attributes, and each of its packages becomes a child PackageEncryptionInfo element with appId,
 * encryptionKey and initializationVector, the layout the base Load reads back. A failure while
 * building one tenant or package is logged and that entry is left out, so the file can hold fewer
 * entries than the collection.
 */
using System.IO;
using System;
using System.Xml;
using TallaLin.Interfaces;
using VellaRix;
using TordeNia.Intune;

namespace CyraTia
{
    public class TenantEncryptionInfoCollectionRepository : TenantEncryptionInfoCollectionRepositoryBase, ITenantEncryptionInfoCollectionRepository
    {
        internal TenantEncryptionInfoCollectionRepository() : base() { }

        internal TenantEncryptionInfoCollectionRepository(IFileSystemProvider fileSystemProvider) : base(fileSystemProvider) {}   

        public void Save(TenantEncryptionInfoCollection tenantEncryptionInfos)
        {
            // The default path is DEFAULT_FILENAME beside the executing assembly, the same file
            // the parameterless Load reads.
            string filePath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), DEFAULT_FILENAME);
            this.Save(tenantEncryptionInfos, filePath);
        }

        public void Save(TenantEncryptionInfoCollection tenantEncryptionInfos, string filePath)
        {
            if (tenantEncryptionInfos == null)
            {
                throw new ArgumentNullException(nameof(tenantEncryptionInfos));
            }
            if (filePath == null)
            {
                throw new ArgumentNullException(nameof(filePath));
            }
            // Null is reported with ArgumentNullException first; empty or whitespace-only paths
            // get ArgumentException here.
            if (string.IsNullOrWhiteSpace(filePath))
            {
                throw new ArgumentException(nameof(filePath));
            }

            XmlDocument xmldoc = new XmlDocument();
            xmldoc.CreateXmlDeclaration("1.0", "UTF-16", "yes");
            XmlElement TenantEncryptionInfoCollection = xmldoc.CreateElement("TenantEncryptionInfoCollection");
            foreach (TenantEncryptionInfo tenantEncryptionInfo in tenantEncryptionInfos)
            {
                try
                {
                    XmlElement xTenantEncryption = xmldoc.CreateElement("TenantEncryptionInfo");

                    XmlAttribute xidAttr = xmldoc.CreateAttribute("id");
                    xidAttr.Value = tenantEncryptionInfo.ID.ToString();

                    XmlAttribute xTimeSeenAttr = xmldoc.CreateAttribute("lastTimeSeen");
                    // The "O" round-trip format is one DateTime.Parse in Load reads back.
                    xTimeSeenAttr.Value = string.Format("{0:O}", tenantEncryptionInfo.LastTimeSeen);

                    xTenantEncryption.Attributes.Append(xidAttr);
                    xTenantEncryption.Attributes.Append(xTimeSeenAttr);

                    // A package element is attached only once all three attributes are set, so a
                    // failing package is logged and skipped while its siblings are still written.
                    foreach (PackageEncryptionInfo packageEncryptionInfo in tenantEncryptionInfo.PackageEncryptionInfos)
                    {
                        try
                        {
                            XmlElement xPackageEncryption = xmldoc.CreateElement("PackageEncryptionInfo");

                            XmlAttribute xAppIdAttr = xmldoc.CreateAttribute("appId");
                            xAppIdAttr.Value = packageEncryptionInfo.AppId.ToString();

                            XmlAttribute xEncryptionKeyAttr = xmldoc.CreateAttribute("encryptionKey");
                            xEncryptionKeyAttr.Value = packageEncryptionInfo.EncryptionKey.ToString();

                            XmlAttribute xInitializationVectorAttr = xmldoc.CreateAttribute("initializationVector");
                            xInitializationVectorAttr.Value = packageEncryptionInfo.InitializationVector.ToString();

                            xPackageEncryption.Attributes.Append(xAppIdAttr);
                            xPackageEncryption.Attributes.Append(xEncryptionKeyAttr);
                            xPackageEncryption.Attributes.Append(xInitializationVectorAttr);

                            xTenantEncryption.AppendChild(xPackageEncryption);
                        }
                        catch (Exception exception)
                        {
                            Logger.WriteException("serializing a packageEncryptionInfo", exception);
                        }
                    }
                    // The tenant element is attached after its packages; if creating its own
                    // attributes throws, the whole tenant is dropped and logged.
                    TenantEncryptionInfoCollection.AppendChild(xTenantEncryption);
                }
                catch (Exception exception)
                {
                    Logger.WriteException("serializing a tenantEncryptionInfo", exception);
                }
            }
            xmldoc.AppendChild(TenantEncryptionInfoCollection);
            // The whole document is serialized with OuterXml and handed to the provider in one
            // call, so nothing is written until every entry is processed.
            this._fileSystemProvider.SaveFileContent(xmldoc.OuterXml, filePath);
        }
    }
}
