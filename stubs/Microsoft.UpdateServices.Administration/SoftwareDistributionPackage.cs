// Stand-in written for this project for the WSUS administration API (Microsoft.UpdateServices.Administration):
// the SoftwareDistributionPackage object model, loaded from and saved to a plain XML form of its own in the
// SDP namespace (the element and attribute names the callers query: InstallableItem/OriginFile with Size and
// Digest, AdditionalDigest, UpdateSpecificData/@MsrcSeverity). Not the vendor's code.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;

namespace Microsoft.UpdateServices.Administration
{
    public class SoftwareDistributionPackage
    {
        internal static readonly XNamespace Ns = "http://schemas.microsoft.com/wsus/2005/04/CorporatePublishing/SoftwareDistributionPackage.xsd";

        public SoftwareDistributionPackage()
        {
        }

        public SoftwareDistributionPackage(string path) : this(XDocument.Load(path).Root)
        {
        }

        public SoftwareDistributionPackage(XPathNavigator navigator) : this(XElement.Parse(navigator.OuterXml))
        {
        }

        public SoftwareDistributionPackage(IXPathNavigable navigable) : this(navigable.CreateNavigator())
        {
        }

        private SoftwareDistributionPackage(XElement root)
        {
            PackageId = Xml.Guid(root.Attribute("PackageId")?.Value);
            CreationDate = Xml.Date(root.Attribute("CreationDate")?.Value);
            PackageType = Xml.Enum<PackageType>(root.Attribute("PackageType")?.Value);
            PublicationState = Xml.Enum<PackagePublicationState>(root.Attribute("PublicationState")?.Value);
            CanSourceBeRequired = Xml.Bool(root.Attribute("CanSourceBeRequired")?.Value);
            RestrictToClientServicingApi = Xml.Bool(root.Attribute("RestrictToClientServicingApi")?.Value);
            Title = Xml.Text(root, "Title");
            Description = Xml.Text(root, "Description");
            VendorName = Xml.Text(root, "VendorName");
            CurrentLanguage = Xml.Text(root, "CurrentLanguage");
            DefaultLanguage = Xml.Text(root, "DefaultLanguage");
            KnowledgebaseArticleId = Xml.Text(root, "KnowledgebaseArticleId");
            SecurityBulletinId = Xml.Text(root, "SecurityBulletinId");
            SupportUrl = Xml.Uri(Xml.Text(root, "SupportUrl"));
            IsInstallable = Xml.Rule(root, "IsInstallable");
            IsInstalled = Xml.Rule(root, "IsInstalled");
            ProductNames.AddRange(Xml.Texts(root, "ProductName"));
            SupportedLanguages.AddRange(Xml.Texts(root, "SupportedLanguage"));
            CommonVulnerabilitiesIds.AddRange(Xml.Texts(root, "CveId"));
            AdditionalInformationUrls.AddRange(Xml.Texts(root, "AdditionalInformationUrl").Select(Xml.Uri));
            SupersededPackages.AddRange(Xml.Texts(root, "SupersededPackage").Select(Xml.Guid));
            BundledPackages.AddRange(Xml.Texts(root, "BundledPackage").Select(Xml.Guid));
            Prerequisites.AddRange(root.Elements(Ns + "PrerequisiteGroup").Select(e => new PrerequisiteGroup { Element = new XElement(e) }));

            XElement updateData = root.Element(Ns + "UpdateSpecificData");
            SecurityRating = Xml.Enum<SecurityRating>(updateData?.Attribute("MsrcSeverity")?.Value);
            PackageUpdateClassification = Xml.Enum<PackageUpdateClassification>(updateData?.Attribute("UpdateClassification")?.Value);
            PackageUpdateType = Xml.Enum<PackageUpdateType>(updateData?.Attribute("UpdateType")?.Value);

            InstallableItems.AddRange(root.Elements(Ns + "InstallableItem").Select(InstallableItem.Read));
        }

        public Guid PackageId { get; set; }

        public DateTime CreationDate { get; private set; }

        public string Title { get; set; }

        public string Description { get; set; }

        public string VendorName { get; set; }

        public List<string> ProductNames { get; } = new List<string>();

        public List<InstallableItem> InstallableItems { get; } = new List<InstallableItem>();

        public List<Guid> SupersededPackages { get; } = new List<Guid>();

        public List<Guid> BundledPackages { get; } = new List<Guid>();

        public List<PrerequisiteGroup> Prerequisites { get; } = new List<PrerequisiteGroup>();

        public List<Uri> AdditionalInformationUrls { get; } = new List<Uri>();

        public List<string> CommonVulnerabilitiesIds { get; } = new List<string>();

        public List<string> SupportedLanguages { get; } = new List<string>();

        public PackageUpdateClassification PackageUpdateClassification { get; set; }

        public PackageUpdateType PackageUpdateType { get; set; }

        public PackageType PackageType { get; set; }

        public PackagePublicationState PublicationState { get; set; }

        public SecurityRating SecurityRating { get; set; }

        public string CurrentLanguage { get; set; }

        public string DefaultLanguage { get; set; }

        public bool CanSourceBeRequired { get; set; }

        public bool RestrictToClientServicingApi { get; set; }

        /// <summary>The applicability rule, as XML text.</summary>
        public string IsInstallable { get; set; }

        /// <summary>The applicability rule, as XML text.</summary>
        public string IsInstalled { get; set; }

        public string KnowledgebaseArticleId { get; set; }

        public string SecurityBulletinId { get; set; }

        public Uri SupportUrl { get; set; }

        public void Save(string path)
        {
            var root = new XElement(Ns + "SoftwareDistributionPackage",
                new XAttribute("PackageId", PackageId),
                new XAttribute("CreationDate", CreationDate.ToString("o", CultureInfo.InvariantCulture)),
                new XAttribute("PackageType", PackageType),
                new XAttribute("PublicationState", PublicationState),
                new XAttribute("CanSourceBeRequired", CanSourceBeRequired),
                new XAttribute("RestrictToClientServicingApi", RestrictToClientServicingApi),
                Xml.Element("Title", Title),
                Xml.Element("Description", Description),
                Xml.Element("VendorName", VendorName),
                Xml.Element("CurrentLanguage", CurrentLanguage),
                Xml.Element("DefaultLanguage", DefaultLanguage),
                Xml.Element("KnowledgebaseArticleId", KnowledgebaseArticleId),
                Xml.Element("SecurityBulletinId", SecurityBulletinId),
                Xml.Element("SupportUrl", SupportUrl?.OriginalString),
                Xml.Element("IsInstallable", IsInstallable),
                Xml.Element("IsInstalled", IsInstalled),
                ProductNames.Select(v => Xml.Element("ProductName", v)),
                SupportedLanguages.Select(v => Xml.Element("SupportedLanguage", v)),
                CommonVulnerabilitiesIds.Select(v => Xml.Element("CveId", v)),
                AdditionalInformationUrls.Select(v => Xml.Element("AdditionalInformationUrl", v?.OriginalString)),
                SupersededPackages.Select(v => Xml.Element("SupersededPackage", v.ToString())),
                BundledPackages.Select(v => Xml.Element("BundledPackage", v.ToString())),
                Prerequisites.Select(v => new XElement(v.Element ?? new XElement(Ns + "PrerequisiteGroup"))),
                new XElement(Ns + "UpdateSpecificData",
                    new XAttribute("MsrcSeverity", SecurityRating),
                    new XAttribute("UpdateClassification", PackageUpdateClassification),
                    new XAttribute("UpdateType", PackageUpdateType)),
                InstallableItems.Select(i => i.Write()));
            new XDocument(root).Save(path);
        }
    }

    /// <summary>A group of prerequisites; its XML is kept as it was read.</summary>
    public class PrerequisiteGroup
    {
        internal XElement Element { get; set; }
    }

    public abstract class InstallableItem
    {
        public Guid Id { get; set; }

        public List<string> Languages { get; } = new List<string>();

        public FileForInstallableItem OriginalSourceFile { get; set; }

        public InstallBehavior InstallBehavior { get; set; }

        public InstallBehavior UninstallBehavior { get; set; }

        public string IsInstallableApplicabilityRule { get; set; }

        public string IsInstalledApplicabilityRule { get; set; }

        public string IsSupersededApplicabilityRule { get; set; }

        public string ApplicabilityMetadata { get; set; }

        internal static InstallableItem Read(XElement e)
        {
            InstallableItem item;
            switch (e.Attribute("Type")?.Value)
            {
                case "WindowsInstaller":
                    item = new WindowsInstallerItem();
                    break;
                case "WindowsInstallerPatch":
                    item = new WindowsInstallerPatchItem();
                    break;
                case "CommandLine":
                    item = new CommandLineItem();
                    break;
                default:
                    throw new XmlException("Unknown installable item type: " + e.Attribute("Type")?.Value);
            }

            item.Id = Xml.Guid(e.Attribute("Id")?.Value);
            item.Languages.AddRange(Xml.Texts(e, "Language"));
            item.OriginalSourceFile = FileForInstallableItem.Read(e.Element(SoftwareDistributionPackage.Ns + "OriginFile"));
            item.InstallBehavior = InstallBehavior.Read(e.Element(SoftwareDistributionPackage.Ns + "InstallBehavior"));
            item.UninstallBehavior = InstallBehavior.Read(e.Element(SoftwareDistributionPackage.Ns + "UninstallBehavior"));
            item.IsInstallableApplicabilityRule = Xml.Rule(e, "IsInstallableApplicabilityRule");
            item.IsInstalledApplicabilityRule = Xml.Rule(e, "IsInstalledApplicabilityRule");
            item.IsSupersededApplicabilityRule = Xml.Rule(e, "IsSupersededApplicabilityRule");
            item.ApplicabilityMetadata = Xml.Rule(e, "ApplicabilityMetadata");
            item.ReadDetails(e);
            return item;
        }

        internal XElement Write()
        {
            var e = new XElement(SoftwareDistributionPackage.Ns + "InstallableItem",
                new XAttribute("Id", Id),
                Languages.Select(v => Xml.Element("Language", v)),
                OriginalSourceFile?.Write(),
                InstallBehavior?.Write("InstallBehavior"),
                UninstallBehavior?.Write("UninstallBehavior"),
                Xml.Element("IsInstallableApplicabilityRule", IsInstallableApplicabilityRule),
                Xml.Element("IsInstalledApplicabilityRule", IsInstalledApplicabilityRule),
                Xml.Element("IsSupersededApplicabilityRule", IsSupersededApplicabilityRule),
                Xml.Element("ApplicabilityMetadata", ApplicabilityMetadata));
            WriteDetails(e);
            return e;
        }

        internal abstract void ReadDetails(XElement e);

        internal abstract void WriteDetails(XElement e);
    }

    public class CommandLineItem : InstallableItem
    {
        public string Arguments { get; set; }

        public string CommandLineExecutableName { get; set; }

        public bool RebootByDefault { get; set; }

        public InstallationResult DefaultResult { get; set; }

        public List<ReturnCode> ReturnCodes { get; } = new List<ReturnCode>();

        public List<WindowsInstallerRepairPath> RepairPaths { get; } = new List<WindowsInstallerRepairPath>();

        internal override void ReadDetails(XElement e)
        {
            Arguments = e.Attribute("Arguments")?.Value;
            CommandLineExecutableName = e.Attribute("CommandLineExecutableName")?.Value;
            RebootByDefault = Xml.Bool(e.Attribute("RebootByDefault")?.Value);
            DefaultResult = Xml.Enum<InstallationResult>(e.Attribute("DefaultResult")?.Value);
            ReturnCodes.AddRange(e.Elements(SoftwareDistributionPackage.Ns + "ReturnCode").Select(ReturnCode.Read));
            RepairPaths.AddRange(e.Elements(SoftwareDistributionPackage.Ns + "RepairPath").Select(r => new WindowsInstallerRepairPath
            {
                TargetId = r.Attribute("TargetId")?.Value,
                TargetType = r.Attribute("TargetType")?.Value,
                RelativePathToExe = r.Attribute("RelativePathToExe")?.Value
            }));
        }

        internal override void WriteDetails(XElement e)
        {
            e.Add(new XAttribute("Type", "CommandLine"),
                Xml.Attribute("Arguments", Arguments),
                Xml.Attribute("CommandLineExecutableName", CommandLineExecutableName),
                new XAttribute("RebootByDefault", RebootByDefault),
                new XAttribute("DefaultResult", DefaultResult),
                ReturnCodes.Select(r => r.Write()),
                RepairPaths.Select(r => new XElement(SoftwareDistributionPackage.Ns + "RepairPath",
                    Xml.Attribute("TargetId", r.TargetId),
                    Xml.Attribute("TargetType", r.TargetType),
                    Xml.Attribute("RelativePathToExe", r.RelativePathToExe))));
        }
    }

    public class WindowsInstallerItem : InstallableItem
    {
        public string InstallCommandLine { get; set; }

        public string UninstallCommandLine { get; set; }

        public string WindowsInstallerFile { get; set; }

        public Guid WindowsInstallerProductCode { get; set; }

        internal override void ReadDetails(XElement e)
        {
            InstallCommandLine = e.Attribute("InstallCommandLine")?.Value;
            UninstallCommandLine = e.Attribute("UninstallCommandLine")?.Value;
            WindowsInstallerFile = e.Attribute("WindowsInstallerFile")?.Value;
            WindowsInstallerProductCode = Xml.Guid(e.Attribute("ProductCode")?.Value);
        }

        internal override void WriteDetails(XElement e)
        {
            e.Add(new XAttribute("Type", "WindowsInstaller"),
                Xml.Attribute("InstallCommandLine", InstallCommandLine),
                Xml.Attribute("UninstallCommandLine", UninstallCommandLine),
                Xml.Attribute("WindowsInstallerFile", WindowsInstallerFile),
                new XAttribute("ProductCode", WindowsInstallerProductCode));
        }
    }

    public class WindowsInstallerPatchItem : InstallableItem
    {
        public string InstallCommandLine { get; set; }

        public string UninstallCommandLine { get; set; }

        public string WindowsInstallerPatchFileName { get; set; }

        public Guid WindowsInstallerPatchCode { get; set; }

        public Guid WindowsInstallerFullFilePatchCode { get; set; }

        internal override void ReadDetails(XElement e)
        {
            InstallCommandLine = e.Attribute("InstallCommandLine")?.Value;
            UninstallCommandLine = e.Attribute("UninstallCommandLine")?.Value;
            WindowsInstallerPatchFileName = e.Attribute("WindowsInstallerPatchFileName")?.Value;
            WindowsInstallerPatchCode = Xml.Guid(e.Attribute("PatchCode")?.Value);
            WindowsInstallerFullFilePatchCode = Xml.Guid(e.Attribute("FullFilePatchCode")?.Value);
        }

        internal override void WriteDetails(XElement e)
        {
            e.Add(new XAttribute("Type", "WindowsInstallerPatch"),
                Xml.Attribute("InstallCommandLine", InstallCommandLine),
                Xml.Attribute("UninstallCommandLine", UninstallCommandLine),
                Xml.Attribute("WindowsInstallerPatchFileName", WindowsInstallerPatchFileName),
                new XAttribute("PatchCode", WindowsInstallerPatchCode),
                new XAttribute("FullFilePatchCode", WindowsInstallerFullFilePatchCode));
        }
    }

    public class FileForInstallableItem
    {
        public string FileName { get; set; }

        public long Size { get; set; }

        public DateTime Modified { get; set; }

        public Uri OriginUri { get; set; }

        public string Digest { get; set; }

        public string AdditionalDigest { get; set; }

        internal static FileForInstallableItem Read(XElement e)
        {
            if (e == null)
            {
                return null;
            }

            return new FileForInstallableItem
            {
                FileName = e.Attribute("FileName")?.Value,
                Size = long.Parse(e.Attribute("Size")?.Value ?? "0", CultureInfo.InvariantCulture),
                Modified = Xml.Date(e.Attribute("Modified")?.Value),
                OriginUri = Xml.Uri(e.Attribute("OriginUri")?.Value),
                Digest = e.Attribute("Digest")?.Value,
                AdditionalDigest = Xml.Text(e, "AdditionalDigest")
            };
        }

        internal XElement Write()
        {
            return new XElement(SoftwareDistributionPackage.Ns + "OriginFile",
                Xml.Attribute("FileName", FileName),
                new XAttribute("Size", Size),
                new XAttribute("Modified", Modified.ToString("o", CultureInfo.InvariantCulture)),
                Xml.Attribute("OriginUri", OriginUri?.OriginalString),
                Xml.Attribute("Digest", Digest),
                Xml.Element("AdditionalDigest", AdditionalDigest));
        }
    }

    public class InstallBehavior
    {
        public bool CanRequestUserInput { get; set; }

        public bool RequiresNetworkConnectivity { get; set; }

        public InstallationImpact Impact { get; set; }

        public RebootBehavior RebootBehavior { get; set; }

        internal static InstallBehavior Read(XElement e)
        {
            if (e == null)
            {
                return null;
            }

            return new InstallBehavior
            {
                CanRequestUserInput = Xml.Bool(e.Attribute("CanRequestUserInput")?.Value),
                RequiresNetworkConnectivity = Xml.Bool(e.Attribute("RequiresNetworkConnectivity")?.Value),
                Impact = Xml.Enum<InstallationImpact>(e.Attribute("Impact")?.Value),
                RebootBehavior = Xml.Enum<RebootBehavior>(e.Attribute("RebootBehavior")?.Value)
            };
        }

        internal XElement Write(string name)
        {
            return new XElement(SoftwareDistributionPackage.Ns + name,
                new XAttribute("CanRequestUserInput", CanRequestUserInput),
                new XAttribute("RequiresNetworkConnectivity", RequiresNetworkConnectivity),
                new XAttribute("Impact", Impact),
                new XAttribute("RebootBehavior", RebootBehavior));
        }
    }

    public class ReturnCode
    {
        public int ReturnCodeValue { get; set; }

        public InstallationResult InstallationResult { get; set; }

        public bool IsRebootRequired { get; set; }

        public string Language { get; set; }

        public string Description { get; set; }

        public List<string> SupportedLanguage { get; } = new List<string>();

        internal static ReturnCode Read(XElement e)
        {
            var returnCode = new ReturnCode
            {
                ReturnCodeValue = int.Parse(e.Attribute("Code")?.Value ?? "0", CultureInfo.InvariantCulture),
                InstallationResult = Xml.Enum<InstallationResult>(e.Attribute("Result")?.Value),
                IsRebootRequired = Xml.Bool(e.Attribute("IsRebootRequired")?.Value),
                Language = e.Attribute("Language")?.Value,
                Description = e.Attribute("Description")?.Value
            };
            returnCode.SupportedLanguage.AddRange(Xml.Texts(e, "SupportedLanguage"));
            return returnCode;
        }

        internal XElement Write()
        {
            return new XElement(SoftwareDistributionPackage.Ns + "ReturnCode",
                new XAttribute("Code", ReturnCodeValue),
                new XAttribute("Result", InstallationResult),
                new XAttribute("IsRebootRequired", IsRebootRequired),
                Xml.Attribute("Language", Language),
                Xml.Attribute("Description", Description),
                SupportedLanguage.Select(v => Xml.Element("SupportedLanguage", v)));
        }
    }

    public class WindowsInstallerRepairPath
    {
        public string TargetId { get; set; }

        public string TargetType { get; set; }

        public string RelativePathToExe { get; set; }
    }

    public enum InstallationResult
    {
        Succeeded,
        Failed
    }

    /// <summary>0 is "no classification" (the VB callers compare with 0, 2 and 3).</summary>
    public enum PackageUpdateClassification
    {
        Unknown = 0,
        Update = 1,
        Critical = 2,
        Security = 3,
        UpdateRollup,
        FeaturePack,
        ServicePack,
        Driver,
        Tool,
        Definition,
        Microsoft
    }

    /// <summary>0 is "no rating" (the VB callers compare with 0).</summary>
    public enum SecurityRating
    {
        Unknown = 0,
        None,
        Unspecified,
        Low,
        Moderate,
        Important,
        Critical
    }

    public enum PackagePublicationState
    {
        Published,
        Expired
    }

    /// <summary>Only copied by the callers; its values are kept as numbers.</summary>
    public enum PackageType
    {
    }

    /// <summary>Only copied by the callers; its values are kept as numbers.</summary>
    public enum PackageUpdateType
    {
    }

    /// <summary>Only copied by the callers; its values are kept as numbers.</summary>
    public enum InstallationImpact
    {
    }

    /// <summary>Only copied by the callers; its values are kept as numbers.</summary>
    public enum RebootBehavior
    {
    }

    internal static class Xml
    {
        public static XElement Element(string name, string value)
        {
            return value == null ? null : new XElement(SoftwareDistributionPackage.Ns + name, value);
        }

        public static XAttribute Attribute(string name, string value)
        {
            return value == null ? null : new XAttribute(name, value);
        }

        public static string Text(XElement parent, string name)
        {
            return parent.Element(SoftwareDistributionPackage.Ns + name)?.Value;
        }

        public static IEnumerable<string> Texts(XElement parent, string name)
        {
            return parent.Elements(SoftwareDistributionPackage.Ns + name).Select(e => e.Value);
        }

        /// <summary>A rule is kept as text; a rule given as child elements is kept as their XML.</summary>
        public static string Rule(XElement parent, string name)
        {
            XElement e = parent.Element(SoftwareDistributionPackage.Ns + name);
            if (e == null)
            {
                return null;
            }

            return e.HasElements ? string.Concat(e.Nodes().Select(n => n.ToString(SaveOptions.DisableFormatting))) : e.Value;
        }

        public static Guid Guid(string value)
        {
            return string.IsNullOrEmpty(value) ? System.Guid.Empty : System.Guid.Parse(value);
        }

        public static bool Bool(string value)
        {
            return !string.IsNullOrEmpty(value) && XmlConvert.ToBoolean(value.ToLowerInvariant());
        }

        public static DateTime Date(string value)
        {
            return string.IsNullOrEmpty(value) ? DateTime.MinValue : DateTime.Parse(value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
        }

        public static Uri Uri(string value)
        {
            return string.IsNullOrEmpty(value) ? null : new Uri(value, UriKind.RelativeOrAbsolute);
        }

        public static T Enum<T>(string value) where T : struct
        {
            return string.IsNullOrEmpty(value) ? default(T) : (T)System.Enum.Parse(typeof(T), value);
        }
    }
}
