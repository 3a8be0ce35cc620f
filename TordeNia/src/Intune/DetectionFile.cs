/*
 * Reads and writes an ApplicationInfo XML file describing a packaged app. It covers name, file
 * name, setup file, unencrypted size, and an EncryptionInfo block of key, IV, MAC, MAC key,
 * profile id and file digest strings. The filename constructor parses such a file, and Save writes
 * the same fields back as indented UTF-8. The empty constructor leaves every field unset, so
 * EncryptionInfo must be assigned before Save, which dereferences it.
 */
using System.IO;
using System.Text;
using System.Xml;

namespace TordeNia.Intune
{
    public class DetectionFile
    {
        public DetectionFile()
        {
        }

        public DetectionFile(string filename)
        {
            // A null XmlResolver keeps Load from resolving external entities or DTDs.
            var document = new XmlDocument
            {
                XmlResolver = null
            };

            document.Load(filename);

            // Paths are relative to the root element, whatever its name. SelectSingleNode returns
            // null for a missing child, so any absent element throws NullReferenceException in
            // this constructor.
            Name = document.DocumentElement.SelectSingleNode("Name").InnerText;
            // long.Parse uses the current culture and throws FormatException on text such as 12kb.
            UnencryptedContentSize = long.Parse(document.DocumentElement.SelectSingleNode("UnencryptedContentSize")
                .InnerText);
            FileName = document.DocumentElement.SelectSingleNode("FileName").InnerText;
            SetupFile = document.DocumentElement.SelectSingleNode("SetupFile").InnerText;

            // Values are copied as text with no decoding; paths such as EncryptionInfo/MacKey
            // address children of the EncryptionInfo element.
            EncryptionInfo = new FileEncryptionInfo
            {
                encryptionKey = document.DocumentElement.SelectSingleNode("EncryptionInfo/EncryptionKey")
                    .InnerText,
                initializationVector = document.DocumentElement.SelectSingleNode("EncryptionInfo/InitializationVector")
                    .InnerText,
                mac = document.DocumentElement.SelectSingleNode("EncryptionInfo/Mac").InnerText,
                macKey = document.DocumentElement.SelectSingleNode("EncryptionInfo/MacKey").InnerText,
                profileIdentifier = document.DocumentElement.SelectSingleNode("EncryptionInfo/ProfileIdentifier")
                    .InnerText,
                fileDigest = document.DocumentElement.SelectSingleNode("EncryptionInfo/FileDigest").InnerText,
                fileDigestAlgorithm = document.DocumentElement.SelectSingleNode("EncryptionInfo/FileDigestAlgorithm")
                    .InnerText
            };
        }

        public string FileName { get; set; }

        public string Name { get; set; }

        public string SetupFile { get; set; }

        // Metadata for the encrypted intunewin file

        public long UnencryptedContentSize { get; set; }

        // Match the syntax of Microsoft Win32 Content Prep Tool - https://github.com/microsoft/Microsoft-Win32-Content-Prep-Tool

        public FileEncryptionInfo EncryptionInfo { get; set; }

        public void Save(string filename)
        {
            var settings = new XmlWriterSettings
            {
                Encoding = Encoding.UTF8,
                Indent = true,
                OmitXmlDeclaration = true
            };

            // FileMode.Create truncates a file that already exists.
            using (var fs = new FileStream(filename, FileMode.Create, FileAccess.ReadWrite))
            using (var writer = XmlWriter.Create(fs, settings))
            {
                // The true flag marks the document standalone, but OmitXmlDeclaration suppresses
                // the declaration that would carry it.
                writer.WriteStartDocument(true);
                writer.WriteStartElement("ApplicationInfo");
                // Declares the xsd and xsi namespace prefixes on the root element.
                writer.WriteAttributeString("xmlns", "xsd", null, "http://www.w3.org/2001/XMLSchema");
                writer.WriteAttributeString("xmlns", "xsi", null, "http://www.w3.org/2001/XMLSchema-instance");
                writer.WriteElementString("Name", Name);
                writer.WriteElementString("UnencryptedContentSize", UnencryptedContentSize.ToString());
                writer.WriteElementString("FileName", FileName);
                writer.WriteElementString("SetupFile", SetupFile);
                writer.WriteStartElement("EncryptionInfo");
                // Child order here differs from the constructor's reading order, which is harmless
                // because the constructor looks each child up by name.
                writer.WriteElementString("EncryptionKey", EncryptionInfo.encryptionKey);
                writer.WriteElementString("MacKey", EncryptionInfo.macKey);
                writer.WriteElementString("InitializationVector", EncryptionInfo.initializationVector);
                writer.WriteElementString("Mac", EncryptionInfo.mac);
                writer.WriteElementString("ProfileIdentifier", EncryptionInfo.profileIdentifier);
                writer.WriteElementString("FileDigest", EncryptionInfo.fileDigest);
                writer.WriteElementString("FileDigestAlgorithm", EncryptionInfo.fileDigestAlgorithm);
                // Closes EncryptionInfo first, then ApplicationInfo.
                writer.WriteEndElement();
                writer.WriteEndElement();
                writer.WriteEndDocument();
            }
        }
    }
}
