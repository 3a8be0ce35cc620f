/*
 * Reads and writes the Package.xml settings file for AppSettings. Load fills an existing instance
 * from the root-level elements of the file at its FilePath, and Save rewrites that file from the
 * instance's properties. The two methods share one element vocabulary, so a name changed in one
 * must change in the other, and several XML names differ from property names (AppNameFilter maps
 * to ApplicationNameFilter). Save leaves out some values that equal their defaults, and Load
 * leaves a property untouched when its element is missing, so a round trip relies on the instance
 * starting from its property defaults. FilePath must be set before either call.
 */
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using VellaRix;
using evlaDex.Shared.Enums;

namespace TordeNia
{
    /// <summary>
    /// Holds no state of its own; each call opens the file fresh, so one instance can serve any
    /// number of AppSettings objects.
    /// </summary>
    public class AppSettingsRepository : IAppSettingsRepository
    {
        /// <summary>
        /// Loads up our app settings for us from the path specified in the given app.xml instance.
        /// </summary>
        /// <param name="instance">Instance of AppSettings that will be populated with settings from disk</param>
        public void Load(AppSettings instance)
        {
            // UTF-8 here matches the encoding Save writes with. The file must already exist,
            // because opening a missing path throws; that is why the AppSettings constructor calls
            // Load only after the file is found or created.
            using (var reader = new StreamReader(instance.FilePath, Encoding.UTF8))
            {
                // DTDs are ignored and no resolver is set, so entities or documents referenced by
                // the file are not fetched while parsing.
                var doc = XDocument.Load(XmlReader.Create(reader, new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null }));

                // We only care about root level nodes
                var nodes = doc.Root.Nodes();
                // Only direct children of the root are read; nested elements, comments and text
                // nodes are skipped. Unknown names are ignored, and if a name appears twice the
                // later value overwrites the earlier one.
                foreach (var node in nodes)
                {
                    if (node.NodeType == XmlNodeType.Element)
                    {
                        var element = node as XElement;
                        if (element != null)
                        {
                            // Elements with content set the string and enum properties. Elements
                            // with no content go to the else branch, where only the two flag names
                            // mean anything, so a self-closing VendorName element leaves
                            // VendorName at its current value instead of clearing it.
                            if (!element.IsEmpty)
                            {
                                // Matching uses LocalName, so any namespace is ignored, and the
                                // comparison is case-sensitive: "vendorname" would not match.
                                switch (element.Name.LocalName ?? "")
                                {
                                    case "VendorName":
                                        {
                                            instance.VendorName = element.Value;
                                            break;
                                        }
                                    case "ProductName":
                                        {
                                            instance.ProductName = element.Value;
                                            break;
                                        }
                                    case "CommandLine":
                                        {
                                            instance.CommandLine = element.Value;
                                            break;
                                        }
                                    case "PackageID":
                                        {
                                            instance.PackageID = element.Value;
                                            break;
                                        }
                                    case "AppNameFilter":
                                        {
                                            instance.ApplicationNameFilter = element.Value;
                                            break;
                                        }
                                    case "AppNameExclude":
                                        {
                                            instance.ApplicationNameExclude = element.Value;
                                            break;
                                        }
                                    case "AppRegExNameFilter":
                                        {
                                            instance.ApplicationRegExNameFilter = element.Value;
                                            break;
                                        }
                                    case "AppVersionFilter":
                                        {
                                            instance.ApplicationVersionFilter = element.Value;
                                            break;
                                        }
                                    // When this element is absent, ApplicationMajorVersionFilter
                                    // keeps its "%" property default, which is why Save omits the
                                    // element when the value is "%".
                                    case "AppMajorVersionFilter":
                                        {
                                            instance.ApplicationMajorVersionFilter = element.Value;
                                            break;
                                        }
                                    case "SilentUninstallArg":
                                        {
                                            instance.SilentUninstallArg = element.Value;
                                            break;
                                        }
                                    case "EnforcedUninstallArgument":
                                        {
                                            instance.EnforcedUninstallArgument = element.Value;
                                            break;
                                        }
                                    case "InstallationBehavior":
                                        {
                                            // The text is parsed as an enum name or number, the
                                            // form Save writes with ToString. TryParse reports
                                            // failure instead of throwing, and its out value is
                                            // assigned to the property either way.
                                            var installationBehavior = ScriptRunnerEnums.InstallationBehavior.System;
                                            System.Enum.TryParse(element.Value, out installationBehavior);
                                            instance.InstallationBehavior = installationBehavior;
                                            break;
                                        }
                                    case "SQLSearchTargets":
                                        {
                                            var searchTargets = ScriptRunnerEnums.SQLSearchTargets.TargetDefault;
                                            System.Enum.TryParse(element.Value, out searchTargets);
                                            instance.SQLSearchTargets = searchTargets;
                                            break;
                                        }
                                }
                            }
                            else
                            {
                                switch (element.Name.LocalName ?? "")
                                {
                                    // These flags are stored by presence alone. An empty
                                    // UninstallUseMainFile or UseUninstallString element turns the
                                    // flag on, nothing here turns it off, and a false value comes
                                    // only from the element being absent.
                                    case "UninstallUseMainFile":
                                        {
                                            instance.UninstallUseMainFile = true;
                                            break;
                                        }
                                    case "UseUninstallString":
                                        {
                                            instance.UseUninstallString = true;
                                            break;
                                        }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Saves the current state of the given instance to the instance's file path.
        /// </summary>
        /// <param name="instance">Instance of AppSettings to save.</param>
        public void Save(AppSettings instance)
        {
            // Indent puts each element on its own line; UTF-8 matches what Load reads.
            var xmlSettings = new XmlWriterSettings() { Encoding = Encoding.UTF8, Indent = true };

            // FileMode.Create creates the file or truncates an existing one, so each save replaces
            // the whole document. With FileShare.None the open fails if another handle holds the
            // file, and it blocks other opens while writing; AppSettings.SaveWithRetry catches
            // such exceptions and tries again.
            using (var outputStream = new FileStream(instance.FilePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
            {

                using (var writer = XmlWriter.Create(outputStream, xmlSettings))
                {
                    // Passing true writes standalone="yes" in the XML declaration.
                    writer.WriteStartDocument(true);
                    writer.WriteStartElement("Package");

                    // VendorName and ProductName are always written, even when empty, unlike the
                    // optional filters below, which are skipped when null or empty.
                    writer.WriteElementString("VendorName", instance.VendorName);
                    writer.WriteElementString("ProductName", instance.ProductName);

                    if (!string.IsNullOrEmpty(instance.ApplicationNameFilter))
                    {
                        writer.WriteElementString("AppNameFilter", instance.ApplicationNameFilter);
                    }

                    if (!string.IsNullOrEmpty(instance.ApplicationNameExclude))
                    {
                        writer.WriteElementString("AppNameExclude", instance.ApplicationNameExclude);
                    }

                    if (!string.IsNullOrEmpty(instance.ApplicationRegExNameFilter))
                    {
                        writer.WriteElementString("AppRegExNameFilter", instance.ApplicationRegExNameFilter);
                    }

                    if (!string.IsNullOrEmpty(instance.ApplicationVersionFilter))
                    {
                        writer.WriteElementString("AppVersionFilter", instance.ApplicationVersionFilter);
                    }

                    // This filter is compared with its "%" default rather than checked for
                    // emptiness, so "%" is left out while an empty string is still written.
                    if (!string.Equals(instance.ApplicationMajorVersionFilter, "%"))
                    {
                        writer.WriteElementString("AppMajorVersionFilter", instance.ApplicationMajorVersionFilter);
                    }

                    if (!string.IsNullOrEmpty(instance.SilentUninstallArg))
                    {
                        writer.WriteElementString("SilentUninstallArg", instance.SilentUninstallArg);
                    }

                    if (!string.IsNullOrEmpty(instance.EnforcedUninstallArgument))
                    {
                        writer.WriteElementString("EnforcedUninstallArgument", instance.EnforcedUninstallArgument);
                    }

                    // Each flag is written only when true, as an element with empty content, to
                    // pair with the empty-element branch of Load.
                    if (instance.UninstallUseMainFile == true)
                    {
                        writer.WriteElementString("UninstallUseMainFile", string.Empty);
                    }

                    if (instance.UseUninstallString == true)
                    {
                        writer.WriteElementString("UseUninstallString", string.Empty);
                    }

                    // CommandLine, the two enums and PackageID are always written; the enums go
                    // out as ToString text, which Load parses back with Enum.TryParse.
                    writer.WriteElementString("CommandLine", instance.CommandLine);
                    writer.WriteElementString("InstallationBehavior", instance.InstallationBehavior.ToString());
                    writer.WriteElementString("SQLSearchTargets", instance.SQLSearchTargets.ToString());
                    writer.WriteElementString("PackageID", instance.PackageID);

                    // Close tags
                    writer.WriteEndElement();

                    // Close document
                    writer.WriteEndDocument();

                    // Flush
                    writer.Flush();

                    // Be sure to close the XmlTextWriter; if we don't flush it first, it won't
                    //  ever make it to disk
                    writer.Close();
                }
            }
        }
    }
}
