/*
 * Extension methods that read, rewrite and copy WSUS software distribution packages, mostly
 * through the package's first installable item. Reads and writes that depend on the item kind go
 * through GetInstallableItemType, which picks MSI, MSP or command line from that item's exact
 * runtime type. GetMainArg and GetMainFile read the same properties that UpdateCommandLine and
 * UpdateMainFile write, so a value read can be changed and stored back. Other helpers turn the
 * Base64 digest into hex, handle a fixed title prefix, set return codes and make applicability
 * rules readable. Clone builds a new package and rebuilds each installable item as a new object of
 * the same type.
 */
using static PelbeFen.Enums;
using evlaDex.Shared.Enums;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.UpdateServices.Administration;

namespace TorriLor
{
    /// <summary>
    /// Static so its methods can extend the package type; the only member that is not a method is
    /// the title prefix constant.
    /// </summary>
    public static class SoftwareDistributionPackageExtension
    {
        /// <summary>
        /// Matched against the lowercased title, so it must stay all lowercase or
        /// HasBaseInstallPrefix can never be true; its Length is the number of characters
        /// ClearPrependingTitle and GetCleanTitle remove.
        /// </summary>
        public const string _prependString = "baseinstallonlynotforupdating_";

        /// <summary>
        /// Returns the raw digest text of the first item's source file as stored, without decoding
        /// it.
        /// </summary>
        public static string GetScupDigest(this SoftwareDistributionPackage sdp)
        {
            // A package with no items gives an empty string rather than an exception.
            if (sdp.InstallableItems.Count == 0)
                return string.Empty;

            var item = sdp.InstallableItems[0];
            // Both a missing source file and a null digest collapse to string.Empty, so callers
            // never receive null.
            return item.OriginalSourceFile != null ? item.OriginalSourceFile.Digest ?? string.Empty : string.Empty;
        }

        /// <summary>
        /// Gives the same digest as GetScupDigest, written as lowercase hexadecimal.
        /// </summary>
        public static string GetSha1(this SoftwareDistributionPackage sdp)
        {
            if (sdp.InstallableItems.Count == 0)
                return string.Empty;

            var item = sdp.InstallableItems[0];
            // The source-file check matches GetScupDigest's, so a missing file returns empty
            // without formatting being attempted.
            return item.OriginalSourceFile != null ? FormatDigest(sdp.GetScupDigest()) : string.Empty;
        }

        /// <summary>
        /// Decodes Base64 and writes each byte as two lowercase hex digits; for example "AQI="
        /// decodes to bytes 0x01 0x02 and becomes "0102".
        /// </summary>
        private static string FormatDigest(string digest)
        {
            if (string.IsNullOrEmpty(digest))
                return string.Empty;

            try
            {
                // Text that is not valid Base64 makes this throw, and the catch below turns that
                // into an empty string instead of an error.
                var byteArray = Convert.FromBase64String(digest);
                return string.Join("", byteArray.Select(b => b.ToString("x2")));
            }
            catch { return string.Empty; }
        }

        /// <summary>
        /// Returns null both when the collection is null and when it is empty, since FirstOrDefault
        /// on an empty sequence gives null.
        /// </summary>
        public static string GetFirstAdditionalInformationUrl(this SoftwareDistributionPackage sdp)
        {
            var additional = sdp.AdditionalInformationUrls;
            if (additional == null) { return null; }
            return additional.Select(url => url.ToString()).FirstOrDefault();
        }

        /// <summary>
        /// Always returns a new list, empty when the package has no ids; entries are trimmed but
        /// duplicates are kept.
        /// </summary>
        public static List<string> GetCves(this SoftwareDistributionPackage sdp)
        {            
            var cves = new List<string>();
            if (sdp.CommonVulnerabilitiesIds != null)
                foreach (var id in sdp.CommonVulnerabilitiesIds)
                    cves.Add(id.Trim());
            return cves;
        }

        /// <summary>
        /// The raw enum value is cast straight across, so values 1 to 9 of the source enum must
        /// line up with the same numbers in WsusPackageUpdateClassification.
        /// </summary>
        public static WsusPackageUpdateClassification GetClassification(this SoftwareDistributionPackage sdp)
        {
            var classification = (int)sdp.PackageUpdateClassification;
            // Anything outside 1 to 9, for example 0 or 10, becomes Unknown instead of an
            // undefined enum value.
            if (classification >= 1 && classification <= 9)
                return (WsusPackageUpdateClassification)classification;

            return WsusPackageUpdateClassification.Unknown;
        }

        /// <summary>
        /// Only Published and Expired are mapped; any other state throws, so callers must be ready
        /// for ArgumentOutOfRangeException.
        /// </summary>
        public static WsusPublicationState GetPublicationState(this SoftwareDistributionPackage sdp)
        {
            switch (sdp.PublicationState)
            {
                case PackagePublicationState.Published:
                    return WsusPublicationState.Published;
                case PackagePublicationState.Expired:
                    return WsusPublicationState.Expired;
                default:
                    throw new ArgumentOutOfRangeException("PublicationState", string.Format("Unknown publication state: {0}", sdp.PublicationState));
            }
        }

        /// <summary>
        /// A one-to-one mapping by name; unlike GetPublicationState, an unrecognised value falls
        /// back to Unspecified instead of throwing.
        /// </summary>
        public static WsusSecurityRating GetSecurityRating(this SoftwareDistributionPackage sdp)
        {
            switch (sdp.SecurityRating)
            {
                case SecurityRating.Unspecified:
                    return WsusSecurityRating.Unspecified;
                case SecurityRating.Low:
                    return WsusSecurityRating.Low;
                case SecurityRating.Moderate:
                    return WsusSecurityRating.Moderate;
                case SecurityRating.Important:
                    return WsusSecurityRating.Important;
                case SecurityRating.Critical:
                    return WsusSecurityRating.Critical;
                default:
                    return WsusSecurityRating.Unspecified;
            }
        }

        /// <summary>
        /// The other dispatching methods here rely on this. It needs at least one installable item,
        /// because index 0 is read without a count check.
        /// </summary>
        public static InstallableItemType GetInstallableItemType(this SoftwareDistributionPackage sdp)
        {
            var type = sdp.InstallableItems[0].GetType();
            // Exact type equality is used, so a subclass of one of these item types does not match
            // and ends in the exception below.
            if (type == typeof(WindowsInstallerItem))
            {
                return InstallableItemType.MSI;
            }
            if (type == typeof(WindowsInstallerPatchItem))
            {
                return InstallableItemType.MSP;
            }
            if (type == typeof(CommandLineItem))
            {
                return InstallableItemType.CommandLine;
            }
            throw new ArgumentOutOfRangeException("sdp", "Couldn't infer Installable Item type.");
        }

        /// <summary>
        /// Returns the command line of the first item, or empty when there is none or it is null;
        /// amendQn adds " /qn" only for MSI and MSP items.
        /// </summary>
        public static string GetMainArg(this SoftwareDistributionPackage sdp, bool amendQn = false)
        {
            // This count check must stay before GetInstallableItemType, which would throw on an
            // empty list.
            if (sdp.InstallableItems.Count == 0)
                return string.Empty;

            string mainArg = string.Empty;
            switch (sdp.GetInstallableItemType())
            {
                case InstallableItemType.CommandLine:
                    mainArg = ((CommandLineItem)sdp.InstallableItems[0]).Arguments;
                    break;

                case InstallableItemType.MSI:
                    mainArg = ((WindowsInstallerItem)sdp.InstallableItems[0]).InstallCommandLine;
                    // Appends only to a non-empty command line, so "/i app.msi" becomes "/i
                    // app.msi /qn" while an empty one stays empty.
                    if (amendQn && !string.IsNullOrEmpty(mainArg)) { mainArg += string.IsNullOrEmpty(mainArg) ? "/qn" : " /qn"; }
                    break;

                case InstallableItemType.MSP:
                    mainArg = ((WindowsInstallerPatchItem)sdp.InstallableItems[0]).InstallCommandLine;
                    if (amendQn && !string.IsNullOrEmpty(mainArg)) { mainArg += string.IsNullOrEmpty(mainArg) ? "/qn" : " /qn"; }
                    break;

                default:
                    throw new ArgumentOutOfRangeException("sdp", "Couldn't infer Installable Item type.");
            }

            // Turns a null property value into string.Empty so callers can use string methods on
            // the result.
            if (string.IsNullOrEmpty(mainArg))
                return string.Empty;

            return mainArg;
        }

        /// <summary>
        /// Returns null for a package with no items; otherwise it expects the first item to have a
        /// source file.
        /// </summary>
        public static Uri GetOriginUri(this SoftwareDistributionPackage sdp)
        {
            if (sdp.InstallableItems.Count == 0)
                return null;

            return sdp.InstallableItems[0].OriginalSourceFile.OriginUri;
        }

        /// <summary>
        /// Returns 0 both for a package with no items and for a first item with no source file, so
        /// 0 does not prove the file is empty.
        /// </summary>
        public static long GetMainFileSize(this SoftwareDistributionPackage sdp)
        {
            if (sdp.InstallableItems.Count == 0)
                return 0;

            var item = sdp.InstallableItems[0];
            return item.OriginalSourceFile != null ? item.OriginalSourceFile.Size : 0;
        }

        /// <summary>
        /// Picks the file-name property that matches the item kind, using the same dispatch as
        /// GetMainArg, and gives empty for no items or a null name.
        /// </summary>
        public static string GetMainFile(this SoftwareDistributionPackage sdp)
        {
            if (sdp.InstallableItems.Count == 0)
                return string.Empty;

            string mainFile = string.Empty;
            switch (sdp.GetInstallableItemType())
            {
                case InstallableItemType.CommandLine:
                    mainFile = ((CommandLineItem)sdp.InstallableItems[0]).CommandLineExecutableName;
                    break;

                case InstallableItemType.MSI:
                    mainFile = ((WindowsInstallerItem)sdp.InstallableItems[0]).WindowsInstallerFile;
                    break;

                case InstallableItemType.MSP:
                    mainFile = ((WindowsInstallerPatchItem)sdp.InstallableItems[0]).WindowsInstallerPatchFileName;
                    break;

                default:
                    throw new ArgumentOutOfRangeException("sdp", "Couldn't infer Installable Item type.");
            }

            if (string.IsNullOrEmpty(mainFile))
                return string.Empty;

            return mainFile;
        }

        /// <summary>
        /// The name is lowercased before the extension is taken, so "Setup.MSI" gives ".msi" and an
        /// empty main file gives an empty extension.
        /// </summary>
        public static string GetMainFileExtension(this SoftwareDistributionPackage sdp)
            => Path.GetExtension(sdp.GetMainFile().ToLower());

        /// <summary>
        /// Returns the source file's name unchanged in case; the first item is expected to have a
        /// source file.
        /// </summary>
        public static string GetOriginFileName(this SoftwareDistributionPackage sdp)
        {
            if (sdp.InstallableItems.Count == 0)
                return string.Empty;

            return sdp.InstallableItems[0].OriginalSourceFile.FileName;
        }

        public static string GetOriginFileExtension(this SoftwareDistributionPackage sdp)
            => Path.GetExtension(sdp.GetOriginFileName().ToLower());

        /// <summary>
        /// Compares the lowercased origin extension with the description of the Zip file type,
        /// ignoring case.
        /// </summary>
        public static bool OriginFileIsZip(this SoftwareDistributionPackage sdp)
            => sdp.GetOriginFileExtension().Equals(ScriptRunnerEnums.FileType.Zip.GetDescription(), StringComparison.InvariantCultureIgnoreCase);

        /// <summary>
        /// Tests the file type that the FileType extension reports for the origin URI, not its file
        /// name.
        /// </summary>
        public static bool OriginUriIsZip(this SoftwareDistributionPackage sdp)
            => sdp.GetOriginUri().FileType().Equals(ScriptRunnerEnums.FileType.Zip);

        /// <summary>
        /// True when either the source file name or the origin URI shows a zip; GetZipFile uses the
        /// same two tests.
        /// </summary>
        public static bool IsZippedContent(this SoftwareDistributionPackage sdp)
            => sdp.OriginFileIsZip() || sdp.OriginUriIsZip();

        /// <summary>
        /// The URI is checked first; when it is a zip, its last path segment is returned in
        /// lowercase, so a path ending "/files/App.ZIP" gives "app.zip".
        /// </summary>
        public static string GetZipFile(this SoftwareDistributionPackage sdp)
        {
            if (sdp.OriginUriIsZip())
            {
                return sdp.GetOriginUri().Segments.Last().ToLower();
            }
            else if (sdp.OriginFileIsZip())
            {
                // Used only when the URI is not a zip; this name keeps its original case.
                return sdp.GetOriginFileName();
            }
            else
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Writes the new command line to the same property GetMainArg reads for each item kind.
        /// Only the first item changes, and an unknown item kind throws before anything is written.
        /// </summary>
        public static void UpdateCommandLine(this SoftwareDistributionPackage sdp, string newCommandLine)
        {
            switch (sdp.GetInstallableItemType())
            {
                case InstallableItemType.CommandLine:
                    ((CommandLineItem)sdp.InstallableItems[0]).Arguments = newCommandLine;
                    break;

                case InstallableItemType.MSI:
                    ((WindowsInstallerItem)sdp.InstallableItems[0]).InstallCommandLine = newCommandLine;
                    break;

                case InstallableItemType.MSP:
                    ((WindowsInstallerPatchItem)sdp.InstallableItems[0]).InstallCommandLine = newCommandLine;
                    break;

                default:
                    throw new ArgumentOutOfRangeException("sdp", "Couldn't infer Installable Item type.");
            }
        }

        /// <summary>
        /// Counterpart of GetMainFile: stores the new name in the property that matches the first
        /// item's kind and leaves any other items unchanged.
        /// </summary>
        public static void UpdateMainFile(this SoftwareDistributionPackage sdp, string newMainFile)
        {
            switch (sdp.GetInstallableItemType())
            {
                case InstallableItemType.CommandLine:
                    ((CommandLineItem)sdp.InstallableItems[0]).CommandLineExecutableName = newMainFile;
                    break;

                case InstallableItemType.MSI:
                    ((WindowsInstallerItem)sdp.InstallableItems[0]).WindowsInstallerFile = newMainFile;
                    break;

                case InstallableItemType.MSP:
                    ((WindowsInstallerPatchItem)sdp.InstallableItems[0]).WindowsInstallerPatchFileName = newMainFile;
                    break;

                default:
                    throw new ArgumentOutOfRangeException("sdp", "Couldn't infer Installable Item type.");
            }
        }

        /// <summary>
        /// Case-insensitive because the title is lowercased first, so any mix of upper and lower
        /// case in the prefix still counts.
        /// </summary>
        public static bool HasBaseInstallPrefix(this SoftwareDistributionPackage sdp)
            => sdp.Title.ToLower().StartsWith(_prependString);

        /// <summary>
        /// Changes the title in place, keeping the case of the text after the prefix; a title
        /// without the prefix is left as is.
        /// </summary>
        public static void ClearPrependingTitle(this SoftwareDistributionPackage sdp)
        {
            if (sdp.HasBaseInstallPrefix())
            {
                // Cuts by the prefix length from the original title, which works because
                // lowercasing did not change the length of the prefix part.
                sdp.Title = sdp.Title.Substring(_prependString.Length);
            }
        }

        /// <summary>
        /// Same result as ClearPrependingTitle without changing the package.
        /// </summary>
        public static string GetCleanTitle(this SoftwareDistributionPackage sdp)
            => sdp.HasBaseInstallPrefix() ? sdp.Title.Substring(_prependString.Length) : sdp.Title;

        /// <summary>
        /// Returns a new list of the first item's return codes for command-line items, and an empty
        /// list for MSI and MSP items.
        /// </summary>
        public static IList<ReturnCode> GetConfiguredReturnCodes(this SoftwareDistributionPackage sdp)
        {
            if (sdp.GetInstallableItemType() == InstallableItemType.CommandLine)
                if (sdp.InstallableItems[0] is CommandLineItem commandLineItem)
                    return commandLineItem.ReturnCodes.ToList();

            return new List<ReturnCode>();
        }

        /// <summary>
        /// Rebuilds the return codes of a command-line item: the fixed codes 0, 1641 and 3010 come
        /// first, then the codes that were there before in their old order, except any whose value
        /// matches one already present.
        /// </summary>
        public static void SetStandardReturnCodes(this SoftwareDistributionPackage sdp)
        {
            if (sdp.GetInstallableItemType() == InstallableItemType.CommandLine)
            {
                if (sdp.InstallableItems[0] is CommandLineItem commandLineItem)
                {
                    // The existing codes are copied before Clear, because clearing would otherwise
                    // lose the codes to be added back.
                    var customerCodes = commandLineItem.ReturnCodes.ToList();

                    commandLineItem.ReturnCodes.Clear();
                    // Code 0 counts as success without a reboot; 1641 and 3010 below count as
                    // success with a reboot.
                    commandLineItem.ReturnCodes.Add(GetReturnCode(0, InstallationResult.Succeeded, false));
                    commandLineItem.ReturnCodes.Add(GetReturnCode(1641, InstallationResult.Succeeded, true));
                    commandLineItem.ReturnCodes.Add(GetReturnCode(3010, InstallationResult.Succeeded, true));

                    // Add customer codes that weren't already standard codes
                    foreach (var returnCode in customerCodes)
                    {
                        // Each previous code is checked against the list as it grows. For example,
                        // [0 Failed, 5 Failed, 5 Succeeded] becomes [0, 1641, 3010, 5 Failed]: the
                        // old 0 and the second 5 are dropped.
                        bool duplicate = false;
                        foreach (var standard in commandLineItem.ReturnCodes)
                        {
                            if (standard.ReturnCodeValue == returnCode.ReturnCodeValue)
                            {
                                duplicate = true;
                                break;
                            }
                        }
                        if (!duplicate) { commandLineItem.ReturnCodes.Add(returnCode); }
                    }
                }
            }
        }

        /// <summary>
        /// Replaces all return codes of a command-line item with one entry per dictionary key. Each
        /// value sets the result and reboot flag; MSI and MSP items are left unchanged.
        /// </summary>
        public static void SetCustomerReturnCodes(this SoftwareDistributionPackage sdp, Dictionary<int, ReturnCodeType> returnCodes)
        {
            if (sdp.GetInstallableItemType() == InstallableItemType.CommandLine)
            {
                if (sdp.InstallableItems[0] is CommandLineItem commandLineItem)
                {
                    // Clearing first means no earlier code, including the standard ones, survives
                    // unless it is in the dictionary.
                    commandLineItem.ReturnCodes.Clear();
                    foreach (var item in returnCodes)
                    {
                        // The result is Succeeded when the value is Success or its integer value
                        // is 1641 or 3010, and a reboot is required only in those two integer
                        // cases.
                        commandLineItem.ReturnCodes.Add(new ReturnCode()
                        {
                            ReturnCodeValue = item.Key,
                            InstallationResult = item.Value == ReturnCodeType.Success || (int)item.Value == 1641 || (int)item.Value == 3010 ?
                                InstallationResult.Succeeded :
                                InstallationResult.Failed,
                            IsRebootRequired = (int)item.Value == 1641 || (int)item.Value == 3010
                        });
                    }
                }
            }
        }

        /// <summary>
        /// Small factory used by SetStandardReturnCodes to build one code with its result and
        /// reboot flag.
        /// </summary>
        private static ReturnCode GetReturnCode(int code, InstallationResult result, bool rebootRequired)
        {
            var returnCode = new ReturnCode();
            returnCode.ReturnCodeValue = code;
            returnCode.InstallationResult = result;
            returnCode.IsRebootRequired = rebootRequired;
            return returnCode;
        }

        /// <summary>
        /// Reads the first item's is-installed rule and gives empty for a null rule. Unlike the
        /// getters above, it has no count check, so an empty item list throws.
        /// </summary>
        public static string GetRawIsInstalledRule(this SoftwareDistributionPackage sdp)
        {
            var installableItem = sdp.InstallableItems[0];
            return installableItem != null ? installableItem.IsInstalledApplicabilityRule ?? string.Empty : string.Empty;
        }

        /// <summary>
        /// The same rule, laid out on indented lines by FormatApplicabilityRule.
        /// </summary>
        public static string GetFormattedIsInstalledRule(this SoftwareDistributionPackage sdp)
            => FormatApplicabilityRule(sdp.GetRawIsInstalledRule());

        /// <summary>
        /// Same as GetRawIsInstalledRule but for the installable rule, with the same need for at
        /// least one item.
        /// </summary>
        public static string GetRawIsInstallableRule(this SoftwareDistributionPackage sdp)
        {
            var installableItem = sdp.InstallableItems[0];
            return installableItem != null ? installableItem.IsInstallableApplicabilityRule ?? string.Empty : string.Empty;
        }

        public static string GetFormattedIsInstallableRule(this SoftwareDistributionPackage sdp)
            => FormatApplicabilityRule(sdp.GetRawIsInstallableRule());

        /// <summary>
        /// Puts each tag on its own line and indents lines inside "lar:" elements by two spaces.
        /// For example, "&lt;lar:And&gt;&lt;bar:X/&gt;&lt;/lar:And&gt;" gives three lines, with the
        /// middle one indented two spaces.
        /// </summary>
        private static string FormatApplicabilityRule(string unformattedRule)
        {
            if (string.IsNullOrEmpty(unformattedRule))
                return string.Empty;

            try
            {
                // Attempt to parse and arrange rule in a readable fashion
                var splitRule = unformattedRule.Replace(">", ">\r\n").Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                var indent = 0;
                var output = string.Empty;
                foreach (var rule in splitRule)
                {
                    // A closing "lar:" tag is outdented before it is written, and an opening one
                    // indents the lines after it, so a pair lines up at the same depth.
                    if (rule.ToLower().StartsWith("</lar:"))
                        indent -= 2;
                    output += new string(' ', indent) + rule.TranslateRule() + "\r\n";
                    if (rule.ToLower().StartsWith("<lar:"))
                        indent += 2;
                }
                // The last CRLF is removed so the result does not end with an empty line.
                if (output.EndsWith("\r\n"))
                    output = output.Substring(0, output.Length - 2);
                return output;
            }
            catch { return unformattedRule; }
        }

        /// <summary>
        /// Replaces known tags from the "msiar" namespace with readable labels. A matching line is
        /// returned fully lowercased, and a line that matches nothing keeps its original case.
        /// </summary>
        private static string TranslateRule(this string rule)
        {
            var ruleToLower = rule.ToLower();

            // Checks run in order and the first Contains match returns, so for names that share a
            // start, moving a check can change which label is used.
            if (ruleToLower.Contains("<msiar:msipatchinstallable"))
                return ruleToLower.Replace("<msiar:msipatchinstallable />", "<WSUS Generated MSP Installable Rule/>");
            if (ruleToLower.Contains("<msiar:msipatchinstalled"))
                return ruleToLower.Replace("<msiar:msipatchinstalled />", "<WSUS Generated MSP Installed Rule/>");
            if (ruleToLower.Contains("<msiar:msiapplicationinstallable"))
                return ruleToLower.Replace("<msiar:msiapplicationinstallable />", "<WSUS Generated MSI Installable Rule/>");
            if (ruleToLower.Contains("<msiar:msiapplicationinstalled"))
                return ruleToLower.Replace("<msiar:msiapplicationinstalled />", "<WSUS Generated MSI Installed Rule/>");
            // These product, feature and component checks replace only the opening tag name, so
            // any attributes after it remain.
            if (ruleToLower.Contains("<msiar:msiproductinstalled"))
                return ruleToLower.Replace("<msiar:msiproductinstalled", "<WSUS Generated MSI Product Installed Rule");
            if (ruleToLower.Contains("<msiar:msifeatureinstalledforproduct"))
                return ruleToLower.Replace("<msiar:msifeatureinstalledforproduct", "<WSUS Generated MSI Feature Installed For Product Rule");
            if (ruleToLower.Contains("<msiar:msicomponentinstalledforproduct"))
                return ruleToLower.Replace("<msiar:msicomponentinstalledforproduct", "<WSUS Generated MSI Component Installed For Product Rule");
            if (ruleToLower.Contains("<msiar:msipatchinstalledforproduct"))
                return ruleToLower.Replace("<msiar:msipatchinstalledforproduct", "<WSUS Generated MSP Installed For Product Rule");
            if (ruleToLower.Contains("<msiar:msipatchsuperseded"))
                return ruleToLower.Replace("<msiar:msipatchsuperseded />", "<WSUS Generated MSP Superseded Rule/>");
            if (ruleToLower.Contains("<msiar:msiapplicationsuperseded"))
                return ruleToLower.Replace("<msiar:msiapplicationsuperseded />", "<WSUS Generated MSI Superseded Rule/>");

            return rule;
        }

        /// <summary>
        /// Copies package-level values from source to destination and then rebuilds the installable
        /// items. The list properties are added to, not replaced, so a destination that is not new
        /// ends up with merged lists.
        /// </summary>
        public static void CloneSdpProperties(SoftwareDistributionPackage destinationSdp, SoftwareDistributionPackage sourceSdp)
        {
            // Clone the SoftwareDistributionPackage
            if (sourceSdp.AdditionalInformationUrls != null)
                foreach (var item in sourceSdp.AdditionalInformationUrls)
                    destinationSdp.AdditionalInformationUrls.Add(item);

            if (sourceSdp.BundledPackages != null)
                foreach (var item in sourceSdp.BundledPackages)
                    destinationSdp.BundledPackages.Add(item);

            destinationSdp.CanSourceBeRequired = sourceSdp.CanSourceBeRequired;

            if (sourceSdp.CommonVulnerabilitiesIds != null)
                foreach (var item in sourceSdp.CommonVulnerabilitiesIds)
                    destinationSdp.CommonVulnerabilitiesIds.Add(item);

            if (sourceSdp.CurrentLanguage != null)
                destinationSdp.CurrentLanguage = sourceSdp.CurrentLanguage;

            if (sourceSdp.DefaultLanguage != null)
                destinationSdp.DefaultLanguage = sourceSdp.DefaultLanguage;

            destinationSdp.Description = sourceSdp?.Description;
            destinationSdp.IsInstallable = sourceSdp?.IsInstallable;
            destinationSdp.IsInstalled = sourceSdp?.IsInstalled;
            destinationSdp.KnowledgebaseArticleId = sourceSdp?.KnowledgebaseArticleId;

            destinationSdp.PackageId = sourceSdp.PackageId;
            destinationSdp.PackageUpdateClassification = sourceSdp.PackageUpdateClassification;
            destinationSdp.PackageUpdateType = sourceSdp.PackageUpdateType;
            destinationSdp.PackageType = sourceSdp.PackageType;

            if (sourceSdp.Prerequisites != null)
                foreach (var item in sourceSdp.Prerequisites)
                    destinationSdp.Prerequisites.Add(item);

            if (sourceSdp.ProductNames != null)
                foreach (var item in sourceSdp.ProductNames)
                    destinationSdp.ProductNames.Add(item);

            destinationSdp.PublicationState = sourceSdp.PublicationState;
            destinationSdp.RestrictToClientServicingApi = sourceSdp.RestrictToClientServicingApi;
            destinationSdp.SecurityBulletinId = sourceSdp?.SecurityBulletinId;
            destinationSdp.SecurityRating = sourceSdp.SecurityRating;

            if (sourceSdp.SupersededPackages != null)
                foreach (var item in sourceSdp.SupersededPackages)
                    destinationSdp.SupersededPackages.Add(item);

            if (sourceSdp.SupportedLanguages != null)
            {
                // Supported languages are the only package list cleared first, so the
                // destination's own default entries are not kept next to the copied ones.
                destinationSdp.SupportedLanguages.Clear();
                foreach (var item in sourceSdp.SupportedLanguages)
                    destinationSdp.SupportedLanguages.Add(item);
            }

            destinationSdp.SupportUrl = sourceSdp?.SupportUrl;
            destinationSdp.Title = sourceSdp?.Title;
            destinationSdp.VendorName = sourceSdp?.VendorName;

            // Items are copied last, after all package properties are set.
            CloneInstallableItems(destinationSdp, sourceSdp);
        }

        /// <summary>
        /// Clears the destination items and adds a new item of the same exact type for each source
        /// item. Any other type throws partway through, leaving the items already copied in place.
        /// </summary>
        public static void CloneInstallableItems(SoftwareDistributionPackage destinationSdp, SoftwareDistributionPackage sourceSdp)
        {
            // Clone the InstallableItems
            destinationSdp.InstallableItems.Clear();
            foreach (InstallableItem sourceInstallableItem in sourceSdp.InstallableItems)
            {
                if (sourceInstallableItem.GetType() == typeof(CommandLineItem))
                {
                    var item = new CommandLineItem();
                    CloneInstallableItem(item, sourceInstallableItem);
                    destinationSdp.InstallableItems.Add(item);
                }
                else if (sourceInstallableItem.GetType() == typeof(WindowsInstallerItem))
                {
                    var item = new WindowsInstallerItem();
                    CloneInstallableItem(item, sourceInstallableItem);
                    destinationSdp.InstallableItems.Add(item);
                }
                else if (sourceInstallableItem.GetType() == typeof(WindowsInstallerPatchItem))
                {
                    var item = new WindowsInstallerPatchItem();
                    CloneInstallableItem(item, sourceInstallableItem);
                    destinationSdp.InstallableItems.Add(item);
                }
                else
                {
                    throw new ArgumentOutOfRangeException("sourceItem", "Couldn't infer Installable Item type.");
                }
            }
        }

        /// <summary>
        /// Makes a new behavior object so later changes to the clone do not reach the source; null
        /// stays null.
        /// </summary>
        private static InstallBehavior CloneInstallBehavior(InstallBehavior source)
        {
            return source == null ? null : new InstallBehavior
            {
                CanRequestUserInput = source.CanRequestUserInput,
                RequiresNetworkConnectivity = source.RequiresNetworkConnectivity,
                Impact = source.Impact,
                RebootBehavior = source.RebootBehavior
            };
        }

        /// <summary>
        /// Copies the source-file record into a new object; the digests are set only when they are
        /// not null.
        /// </summary>
        private static FileForInstallableItem CloneOriginalSourceFile(FileForInstallableItem source)
        {
            if (source == null)
                return null;

            var clone = new FileForInstallableItem
            {
                FileName = source.FileName,
                Size = source.Size,
                Modified = source.Modified,
                OriginUri = source.OriginUri
            };
            if (source.Digest != null)
                clone.Digest = source.Digest;
            if (source.AdditionalDigest != null)
                clone.AdditionalDigest = source.AdditionalDigest;

            return clone;
        }

        /// <summary>
        /// Copies the properties that every item kind has. The type-specific CloneInstallableItem
        /// overloads call it first and then set their own properties.
        /// </summary>
        private static void CloneInstallableItemBase(InstallableItem destinationItem, InstallableItem sourceItem)
        {
            destinationItem.Id = sourceItem.Id;
            destinationItem.InstallBehavior = CloneInstallBehavior(sourceItem.InstallBehavior);
            destinationItem.UninstallBehavior = CloneInstallBehavior(sourceItem.UninstallBehavior);

            // When the source has languages, the destination's own list is cleared first, so it
            // ends up exactly matching the source.
            if (sourceItem.Languages != null)
            {
                destinationItem.Languages.Clear();
                foreach (var item in sourceItem.Languages)
                    destinationItem.Languages.Add(item);
            }

            destinationItem.OriginalSourceFile = CloneOriginalSourceFile(sourceItem.OriginalSourceFile);

            destinationItem.IsInstallableApplicabilityRule = sourceItem.IsInstallableApplicabilityRule;
            destinationItem.IsInstalledApplicabilityRule = sourceItem.IsInstalledApplicabilityRule;
            destinationItem.IsSupersededApplicabilityRule = sourceItem.IsSupersededApplicabilityRule;
            destinationItem.ApplicabilityMetadata = sourceItem.ApplicabilityMetadata;
        }

        /// <summary>
        /// The cast expects the source to be an MSP item; CloneInstallableItems only calls this
        /// overload in that case.
        /// </summary>
        public static void CloneInstallableItem(WindowsInstallerPatchItem destinationItem, InstallableItem sourceItem)
        {
            CloneInstallableItemBase(destinationItem, sourceItem);
            destinationItem.InstallCommandLine = ((WindowsInstallerPatchItem)sourceItem).InstallCommandLine;
            destinationItem.UninstallCommandLine = ((WindowsInstallerPatchItem)sourceItem).UninstallCommandLine;
            destinationItem.WindowsInstallerPatchFileName = ((WindowsInstallerPatchItem)sourceItem).WindowsInstallerPatchFileName;
            destinationItem.WindowsInstallerPatchCode = ((WindowsInstallerPatchItem)sourceItem).WindowsInstallerPatchCode;
            destinationItem.WindowsInstallerFullFilePatchCode = ((WindowsInstallerPatchItem)sourceItem).WindowsInstallerFullFilePatchCode;
        }

        /// <summary>
        /// As with the MSP overload, the source must really be an MSI item or the casts throw.
        /// </summary>
        public static void CloneInstallableItem(WindowsInstallerItem destinationItem, InstallableItem sourceItem)
        {
            CloneInstallableItemBase(destinationItem, sourceItem);
            destinationItem.InstallCommandLine = ((WindowsInstallerItem)sourceItem).InstallCommandLine;
            destinationItem.UninstallCommandLine = ((WindowsInstallerItem)sourceItem).UninstallCommandLine;
            destinationItem.WindowsInstallerFile = ((WindowsInstallerItem)sourceItem).WindowsInstallerFile;
            destinationItem.WindowsInstallerProductCode = ((WindowsInstallerItem)sourceItem).WindowsInstallerProductCode;
        }

        /// <summary>
        /// The pattern match means a source that is not a command-line item gets only the shared
        /// properties, and nothing is thrown.
        /// </summary>
        public static void CloneInstallableItem(CommandLineItem destinationItem, InstallableItem sourceItem)
        {
            CloneInstallableItemBase(destinationItem, sourceItem);
            if (sourceItem is CommandLineItem commandLineItem)
            {
                destinationItem.CommandLineExecutableName = commandLineItem.CommandLineExecutableName;
                destinationItem.Arguments = commandLineItem.Arguments;
                destinationItem.RebootByDefault = commandLineItem.RebootByDefault;
                destinationItem.DefaultResult = commandLineItem.DefaultResult;

                if (commandLineItem.ReturnCodes != null)
                {
                    // Each return code is rebuilt as a new object rather than added from the
                    // source, so the clone's codes can be edited on their own.
                    destinationItem.ReturnCodes.Clear();
                    foreach (var item in commandLineItem.ReturnCodes)
                    {
                        ReturnCode clone = new ReturnCode();
                        foreach (var lang in item.SupportedLanguage)
                        {
                            clone.SupportedLanguage.Add(lang);
                        }
                        // Language is set before Description, and Description is copied only when
                        // that language is not null.
                        clone.Language = item.Language;
                        if (clone.Language != null)
                        {
                            clone.Description = item.Description;
                        }
                        clone.InstallationResult = item.InstallationResult;
                        clone.IsRebootRequired = item.IsRebootRequired;
                        clone.ReturnCodeValue = item.ReturnCodeValue;
                        destinationItem.ReturnCodes.Add(clone);
                    }
                }

                if (commandLineItem.RepairPaths != null)
                {
                    destinationItem.RepairPaths.Clear();
                    foreach (var item in commandLineItem.RepairPaths)
                    {
                        // Repair paths are also rebuilt one by one with their target id, type and
                        // relative path.
                        destinationItem.RepairPaths.Add(new WindowsInstallerRepairPath
                        {
                            TargetId = item.TargetId,
                            TargetType = item.TargetType,
                            RelativePathToExe = item.RelativePathToExe
                        });
                    }
                }
            }
        }

        /// <summary>
        /// Returns a new package filled from the source by CloneSdpProperties, which also rebuilds
        /// the items.
        /// </summary>
        public static SoftwareDistributionPackage Clone(this SoftwareDistributionPackage sourceSdp)
        {
            var clone = new SoftwareDistributionPackage();
            CloneSdpProperties(clone, sourceSdp);
            
            return clone;
        }

    }
}
