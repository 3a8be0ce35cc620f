/*
 * Reads and writes AppSettings in UTF-8 as a Package root element with one child element per
 * setting, at the instance's FilePath. Save leaves out filters and arguments that still have their
 * default value, and writes the two boolean flags as self-closing elements only when they are
 * true. Load maps non-empty children back by name and treats an empty flag element as true. Some
 * element names differ from property names, such as AppNameFilter for ApplicationNameFilter, so
 * both methods must change together.
 */
using System;
using System.Xml;
using System.IO;
using System.Text;
using evlaDex.Shared.Models;
using evlaDex.Shared.Enums;
using System.Xml.Linq;

namespace evlaDex.Shared.Services
{
    public class AppSettingsRepository : IAppSettingsRepository
    {
        /// <summary>
        /// Assigns only what the file contains, so unknown or missing elements leave current values
        /// unchanged. The two flags are never set back to false, so an instance that already has
        /// them true keeps them true.
        /// </summary>
        public void Load(AppSettings instance)
        {
            using (var streamReader = new StreamReader(instance.FilePath, Encoding.UTF8))
            {
                foreach (var element in XDocument.Load(streamReader).Root.Nodes())
                {
                    if (element.NodeType == XmlNodeType.Element)
                    {
                        if (element is XElement ele)
                        {
                            // IsEmpty is true for a self-closing element, and Save writes one for
                            // any empty string value. Such string elements are skipped here, so
                            // their in-memory values stand.
                            if (!ele.IsEmpty)
                            {
                                switch (ele.Name.LocalName)
                                {
                                    case "VendorName":
                                        instance.VendorName = ele.Value;
                                        break;
                                    case "ProductName":
                                        instance.ProductName = ele.Value;
                                        break;
                                    case "CommandLine":
                                        instance.CommandLine = ele.Value;
                                        break;
                                    case "PackageID":
                                        instance.PackageID = ele.Value;
                                        break;
                                    case "AppNameFilter":
                                        instance.ApplicationNameFilter = ele.Value;
                                        break;
                                    case "AppNameExclude":
                                        instance.ApplicationNameExclude = ele.Value;
                                        break;
                                    case "AppRegExNameFilter":
                                        instance.ApplicationRegExNameFilter = ele.Value;
                                        break;
                                    case "AppVersionFilter":
                                        instance.ApplicationVersionFilter = ele.Value;
                                        break;
                                    case "AppMajorVersionFilter":
                                        instance.ApplicationMajorVersionFilter = ele.Value;
                                        break;
                                    case "SilentUninstallArg":
                                        instance.SilentUninstallArg = ele.Value;
                                        break;
                                    case "EnforcedUninstallArgument":
                                        instance.EnforcedUninstallArgument = ele.Value;
                                        break;
                                    case "InstallationBehavior":
                                        // The parse is case-sensitive. If the text is not a member
                                        // name or number, TryParse yields the enum's zero value,
                                        // and that value is still assigned instead of the current
                                        // setting being kept.
                                        Enum.TryParse(ele.Value, out ScriptRunnerEnums.InstallationBehavior behavior);
                                        instance.InstallationBehavior = behavior;
                                        break;
                                    case "SQLSearchTargets":
                                        Enum.TryParse(ele.Value, out ScriptRunnerEnums.SQLSearchTargets target);
                                        instance.SQLSearchTargets = target;
                                        break;
                                }
                            }
                            else
                            {
                                // Flag elements carry no value, and their presence as an empty
                                // element means true.
                                switch (ele.Name.LocalName)
                                {
                                    case "UninstallUseMainFile":
                                        instance.UninstallUseMainFile = true;
                                        break;
                                    case "UseUninstallString":
                                        instance.UseUninstallString = true;
                                        break;
                                }
                            }
                        }
                    }
                }
            }
        }

        public void Save(AppSettings instance)
        {
            var xmlWriterSettings = new XmlWriterSettings
            {
                Encoding = Encoding.UTF8,
                Indent = true
            };

            // FileMode.Create replaces any existing file. If another handle holds the file, the
            // open throws, and SaveWithRetry catches that and tries again.
            using (var fileStream = new FileStream(instance.FilePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
            using (var writer = XmlWriter.Create(fileStream, xmlWriterSettings))
            {
                writer.WriteStartDocument(true);
                writer.WriteStartElement("Package");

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

                // The comparison with the "%" default is ordinal and case-sensitive.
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

                // Written with an empty value, so the writer emits a self-closing element, the
                // form that Load's IsEmpty branch recognises.
                if (instance.UninstallUseMainFile)
                {
                    writer.WriteElementString("UninstallUseMainFile", string.Empty);
                }

                if (instance.UseUninstallString)
                {
                    writer.WriteElementString("UseUninstallString", string.Empty);
                }

                // These four elements are written even when empty. An empty string comes out
                // self-closing, so Load skips it and the default stays. Enum values are written by
                // name, so Load can parse them back.
                writer.WriteElementString("CommandLine", instance.CommandLine);
                writer.WriteElementString("InstallationBehavior", instance.InstallationBehavior.ToString());
                writer.WriteElementString("SQLSearchTargets", instance.SQLSearchTargets.ToString());
                writer.WriteElementString("PackageID", instance.PackageID);

                writer.WriteEndElement();
                writer.WriteEndDocument();
                writer.Flush();
                writer.Close();
            }
        }
    }
}
