/*
 * Adds extension methods that read and change a WSUS SoftwareDistributionPackage through the first
 * entry of its InstallableItems list, map its library enums to the Wsus* enum types, manage
 * command-line return codes, pretty-print applicability rules and make deep copies.
 * GetInstallableItemType decides by exact runtime type whether that first item is a
 * CommandLineItem, WindowsInstallerItem or WindowsInstallerPatchItem, and the getters and setters
 * switch on its answer before casting. The return-code helpers turn between WSUS ReturnCode
 * objects and ReturnCodeType values keyed by exit code. Cloning runs Clone, then
 * CloneSdpProperties, then CloneInstallableItems, then the per-type CloneInstallableItem
 * overloads, which share CloneInstallableItemBase.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.UpdateServices.Administration;
using PelbeFen;
using evlaDex.Shared.Enums;
using static PelbeFen.Enums;
using ReturnCode = Microsoft.UpdateServices.Administration.ReturnCode;

namespace TorriLor
{
    /// <summary>
    /// Stateless helpers; nothing is cached, so each call re-reads the package and most members
    /// look only at InstallableItems[0].
    /// </summary>
    public static class SoftwareDistributionPackageExtension
    {
        /// <summary>
        /// Title marker matched case-insensitively by HasBaseInstallPrefix; it is all lowercase, so
        /// comparing against the lowercased title works, and its length is what gets cut from the
        /// front of a title.
        /// </summary>
        public const string _prependString = "baseinstallonlynotforupdating_";

        /// <summary>
        /// Returns the first item's OriginalSourceFile.Digest string as stored, or empty when there
        /// are no items, no source file or no digest.
        /// </summary>
        public static string GetScupDigest(this SoftwareDistributionPackage sdp)
        {
            if (sdp.InstallableItems.Count == 0)
            {
                return string.Empty;
            }

            InstallableItem item = sdp.InstallableItems[0];
            return item.OriginalSourceFile?.Digest ?? string.Empty;
        }

        /// <summary>
        /// Returns the same digest as GetScupDigest, re-encoded by FormatDigest as lowercase hex;
        /// empty when there are no items or no source file.
        /// </summary>
        public static string GetSha1(this SoftwareDistributionPackage sdp)
        {
            if (sdp.InstallableItems.Count == 0)
            {
                return string.Empty;
            }

            InstallableItem item = sdp.InstallableItems[0];
            // The digest is read again through GetScupDigest rather than from item, so both
            // methods always agree on which digest they use.
            return item.OriginalSourceFile != null ? FormatDigest(GetScupDigest(sdp)) : string.Empty;
        }

        /// <summary>
        /// Turns a Base64 digest into lowercase hex, two characters per byte; for example "AAEC"
        /// decodes to bytes 0, 1, 2 and becomes "000102".
        /// </summary>
        private static string FormatDigest(string digest)
        {
            if (string.IsNullOrEmpty(digest))
            {
                return string.Empty;
            }

            // Input that isn't valid Base64 makes FromBase64String throw; the catch turns that
            // into an empty string rather than passing the error to the caller.
            try
            {
                byte[] data = System.Convert.FromBase64String(digest);
                return string.Join("", data.Select(b => b.ToString("x2")));
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Returns the first URL as a string, or null both when the list is null and when it is
        /// empty, because FirstOrDefault yields null for an empty sequence.
        /// </summary>
        public static string GetFirstAdditionalInformationUrl(this SoftwareDistributionPackage sdp)
        {
            IList<Uri> urls = sdp.AdditionalInformationUrls;
            if (urls == null)
            {
                return null;
            }

            return urls.Select(url => url.ToString()).FirstOrDefault();
        }

        /// <summary>
        /// Always returns a new list, empty when the package has no ids, so callers can enumerate
        /// it without a null check; each id is trimmed of surrounding whitespace.
        /// </summary>
        public static List<string> GetCves(this SoftwareDistributionPackage sdp)
        {
            var result = new List<string>();

            if (sdp.CommonVulnerabilitiesIds != null)
            {
                foreach (string cve in sdp.CommonVulnerabilitiesIds)
                {
                    result.Add(cve.Trim());
                }
            }

            return result;
        }

        /// <summary>
        /// Maps the package classification onto the Wsus enum; Definition and any value not listed
        /// both become Unknown.
        /// </summary>
        public static WsusPackageUpdateClassification GetClassification(this SoftwareDistributionPackage sdp)
        {
            switch (sdp.PackageUpdateClassification)
            {
                case PackageUpdateClassification.Update:
                    return WsusPackageUpdateClassification.Updates;
                case PackageUpdateClassification.UpdateRollup:
                    return WsusPackageUpdateClassification.UpdateRollups;
                case PackageUpdateClassification.FeaturePack:
                    return WsusPackageUpdateClassification.FeaturePacks;
                case PackageUpdateClassification.ServicePack:
                    return WsusPackageUpdateClassification.ServicePacks;
                case PackageUpdateClassification.Critical:
                    return WsusPackageUpdateClassification.CriticalUpdates;
                case PackageUpdateClassification.Security:
                    return WsusPackageUpdateClassification.SecurityUpdates;
                case PackageUpdateClassification.Driver:
                    return WsusPackageUpdateClassification.Drivers;
                case PackageUpdateClassification.Tool:
                    return WsusPackageUpdateClassification.Tools;
                case PackageUpdateClassification.Definition:
                    return WsusPackageUpdateClassification.Unknown;
                default:
                    return WsusPackageUpdateClassification.Unknown;
            }
        }

        /// <summary>
        /// Only Published and Expired are accepted; any other state throws
        /// ArgumentOutOfRangeException instead of falling back to a default.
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
                    throw new ArgumentOutOfRangeException("PublicationState", $"Unknown publication state: {sdp.PublicationState}");
            }
        }

        /// <summary>
        /// Maps rating names one to one; an unlisted value falls back to None rather than throwing.
        /// </summary>
        public static WsusSecurityRating GetSecurityRating(this SoftwareDistributionPackage sdp)
        {
            switch (sdp.SecurityRating)
            {
                case SecurityRating.None:
                    return WsusSecurityRating.None;
                case SecurityRating.Low:
                    return WsusSecurityRating.Low;
                case SecurityRating.Moderate:
                    return WsusSecurityRating.Moderate;
                case SecurityRating.Important:
                    return WsusSecurityRating.Important;
                case SecurityRating.Critical:
                    return WsusSecurityRating.Critical;
                default:
                    return WsusSecurityRating.None;
            }
        }

        /// <summary>
        /// Compares exact runtime types, so a subclass of one of the three item types is not
        /// recognised and ends in the exception; an empty InstallableItems list also throws, from
        /// the [0] index, before any comparison.
        /// </summary>
        public static InstallableItemType GetInstallableItemType(this SoftwareDistributionPackage sdp)
        {
            Type installableItemType = sdp.InstallableItems[0].GetType();

            if (installableItemType == typeof(WindowsInstallerItem))
            {
                return InstallableItemType.MSI;
            }

            if (installableItemType == typeof(WindowsInstallerPatchItem))
            {
                return InstallableItemType.MSP;
            }

            if (installableItemType == typeof(CommandLineItem))
            {
                return InstallableItemType.EXE;
            }

            throw new ArgumentOutOfRangeException("sdp", "Couldn't infer Installable Item type.");
        }

        /// <summary>
        /// Returns the install arguments of the first item: Arguments for an EXE,
        /// InstallCommandLine for an MSI or MSP; empty when there are no items or the value is
        /// null.
        /// </summary>
        public static string GetMainArg(this SoftwareDistributionPackage sdp, bool amendQn = false)
        {
            if (sdp.InstallableItems.Count == 0)
            {
                return string.Empty;
            }

            string mainArgs = string.Empty;

            // The count check above keeps an empty package from reaching GetInstallableItemType,
            // which would throw on it.
            switch (GetInstallableItemType(sdp))
            {
                case InstallableItemType.EXE:
                    mainArgs = ((CommandLineItem)sdp.InstallableItems[0]).Arguments;
                    break;
                case InstallableItemType.MSI:
                    mainArgs = ((WindowsInstallerItem)sdp.InstallableItems[0]).InstallCommandLine;
                    // With amendQn set, " /qn" is appended only to a non-empty command line;
                    // inside this branch mainArgs is never empty, so the leading-space form is the
                    // one used, e.g. "REBOOT=R" becomes "REBOOT=R /qn". A null or empty command
                    // line stays as it is.
                    if (amendQn && !string.IsNullOrEmpty(mainArgs))
                    {
                        mainArgs += string.IsNullOrEmpty(mainArgs) ? "/qn" : " /qn";
                    }

                    break;
                case InstallableItemType.MSP:
                    mainArgs = ((WindowsInstallerPatchItem)sdp.InstallableItems[0]).InstallCommandLine;

                    // Same rule as the MSI branch: an MSP command line gets " /qn" appended only
                    // when amendQn is set and it already holds text.
                    if (amendQn && !string.IsNullOrEmpty(mainArgs))
                    {
                        mainArgs += string.IsNullOrEmpty(mainArgs) ? "/qn" : " /qn";
                    }

                    break;
                default:
                    throw new ArgumentOutOfRangeException("sdp", "Couldn't infer Installable Item type.");
            }

            // Normalises a null property value to an empty string so callers never receive null.
            if (string.IsNullOrEmpty(mainArgs))
            {
                return string.Empty;
            }

            return mainArgs;
        }

        /// <summary>
        /// Returns the download origin of the first item's source file, or null when there are no
        /// items; the first item is expected to have an OriginalSourceFile set.
        /// </summary>
        public static Uri GetOriginUri(this SoftwareDistributionPackage sdp)
        {
            if (sdp.InstallableItems.Count == 0)
            {
                return null;
            }

            return sdp.InstallableItems[0].OriginalSourceFile.OriginUri;
        }

        /// <summary>
        /// Size in bytes of the first item's source file, or 0 when there are no items or no source
        /// file.
        /// </summary>
        public static long GetMainFileSize(this SoftwareDistributionPackage sdp)
        {
            if (sdp.InstallableItems.Count == 0)
            {
                return 0;
            }

            InstallableItem item = sdp.InstallableItems[0];
            return item.OriginalSourceFile != null ? item.OriginalSourceFile.Size : 0;
        }

        /// <summary>
        /// Returns the name of the file the first item runs: CommandLineExecutableName,
        /// WindowsInstallerFile or WindowsInstallerPatchFileName by item type, with null turned
        /// into an empty string.
        /// </summary>
        public static string GetMainFile(this SoftwareDistributionPackage sdp)
        {
            if (sdp.InstallableItems.Count == 0)
            {
                return string.Empty;
            }

            string mainFile = string.Empty;

            switch (GetInstallableItemType(sdp))
            {
                case InstallableItemType.EXE:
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
            {
                return string.Empty;
            }

            return mainFile;
        }

        /// <summary>
        /// Lowercases before taking the extension, so "Setup.MSI" gives ".msi" with its leading
        /// dot; a name with no extension, or no items at all, gives "".
        /// </summary>
        public static string GetMainFileExtension(this SoftwareDistributionPackage sdp)
        {
            return Path.GetExtension(GetMainFile(sdp).ToLower());
        }

        /// <summary>
        /// File name of the first item's source file, or empty when there are no items; like
        /// GetOriginUri it expects OriginalSourceFile to be set.
        /// </summary>
        public static string GetOriginFileName(this SoftwareDistributionPackage sdp)
        {
            if (sdp.InstallableItems.Count == 0)
            {
                return string.Empty;
            }

            return sdp.InstallableItems[0].OriginalSourceFile.FileName;
        }

        /// <summary>
        /// Lowercased extension of the origin file name with its leading dot, for example ".zip";
        /// empty when the name has no extension.
        /// </summary>
        public static string GetOriginFileExtension(this SoftwareDistributionPackage sdp)
        {
            return Path.GetExtension(GetOriginFileName(sdp).ToLower());
        }

        /// <summary>
        /// True when the origin file's extension equals the description of the ZIP file type,
        /// compared ignoring case.
        /// </summary>
        public static bool OriginFileIsZip(this SoftwareDistributionPackage sdp)
        {
            return GetOriginFileExtension(sdp)
                .Equals(ScriptRunnerEnums.FileType.ZIP.GetDescription(), StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>
        /// Classifies the origin URI with the FileType extension method and checks the result
        /// against the ZIP file type.
        /// </summary>
        public static bool OriginUriIsZip(this SoftwareDistributionPackage sdp)
        {
            return GetOriginUri(sdp).FileType().Equals(ScriptRunnerEnums.FileType.ZIP);
        }

        /// <summary>
        /// Because || short-circuits, the URI check runs only when the origin file name does not
        /// already look like a zip.
        /// </summary>
        public static bool IsZippedContent(this SoftwareDistributionPackage sdp)
        {
            return OriginFileIsZip(sdp) || OriginUriIsZip(sdp);
        }

        /// <summary>
        /// The URI is checked first; when it points at a zip, its last path segment is returned
        /// lowercased, so a URI ending in "/Setup.ZIP" gives "setup.zip".
        /// </summary>
        public static string GetZipFile(this SoftwareDistributionPackage sdp)
        {
            if (OriginUriIsZip(sdp))
            {
                return GetOriginUri(sdp).Segments.Last().ToLower();
            }

            // Otherwise the origin file name is returned with its original casing.
            if (OriginFileIsZip(sdp))
            {
                return GetOriginFileName(sdp);
            }

            // Neither source is a zip: empty string.
            return string.Empty;
        }

        /// <summary>
        /// Writes to the same property that GetMainArg reads for each item type, so a value set
        /// here is what GetMainArg returns afterwards; an empty or unrecognised package throws
        /// through GetInstallableItemType.
        /// </summary>
        public static void UpdateCommandLine(this SoftwareDistributionPackage sdp, string newCommandLine)
        {
            switch(GetInstallableItemType(sdp))
            {
                case InstallableItemType.EXE:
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
        /// Counterpart of GetMainFile: sets the executable, MSI or MSP file name on the first item,
        /// picked by the same type dispatch.
        /// </summary>
        public static void UpdateMainFile(this SoftwareDistributionPackage sdp, string newMainFile)
        {
            switch (GetInstallableItemType(sdp))
            {
                case InstallableItemType.EXE:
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
        /// Lowercases the title before testing, so any casing of the marker matches; the title must
        /// not be null.
        /// </summary>
        public static bool HasBaseInstallPrefix(this SoftwareDistributionPackage sdp)
        {
            return sdp.Title.ToLower().StartsWith(_prependString);
        }

        /// <summary>
        /// Removes the marker from the package title in place; the cut is made by length, so the
        /// prefix's casing doesn't matter, e.g. "BaseInstallOnlyNotForUpdating_App" becomes "App".
        /// </summary>
        public static void ClearPrependingTitle(this SoftwareDistributionPackage sdp)
        {
            if (sdp.HasBaseInstallPrefix())
            {
                sdp.Title = sdp.Title.Substring(_prependString.Length);
            }
        }

        /// <summary>
        /// Same stripping as ClearPrependingTitle, but returns the result and leaves the package
        /// title unchanged.
        /// </summary>
        public static string GetCleanTitle(this SoftwareDistributionPackage sdp)
        {
            if (sdp.HasBaseInstallPrefix())
            {
                return sdp.Title.Substring(_prependString.Length);
            }

            return sdp.Title;
        }

        /// <summary>
        /// Returns a new list copied from the EXE item's return codes; MSI and MSP packages yield
        /// an empty list. The ReturnCode objects themselves are shared with the package, only the
        /// list is new.
        /// </summary>
        public static IList<ReturnCode> GetConfiguredReturnCodes(this SoftwareDistributionPackage sdp)
        {
            if (sdp.GetInstallableItemType() == InstallableItemType.EXE)
            {
                if (sdp.InstallableItems[0] is CommandLineItem exeItem)
                {
                    return exeItem.ReturnCodes.ToList();
                }
            }

            return new List<ReturnCode>();
        }

        /// <summary>
        /// Compares by position, so the same codes in a different order count as different; each
        /// entry is matched on value, result and reboot flag only. Two MSI or MSP packages both
        /// give empty lists and so compare as equal.
        /// </summary>
        public static bool HasSameReturnCodes(this SoftwareDistributionPackage sdp, SoftwareDistributionPackage other)
        {
            IList<ReturnCode> thisReturnCodes = sdp.GetConfiguredReturnCodes();
            IList<ReturnCode> otherReturnCodes = other.GetConfiguredReturnCodes();

            if (thisReturnCodes.Count != otherReturnCodes.Count)
            {
                return false;
            }

            for (int i = 0; i < thisReturnCodes.Count; i++)
            {
                if (thisReturnCodes[i].ReturnCodeValue != otherReturnCodes[i].ReturnCodeValue
                    || thisReturnCodes[i].InstallationResult != otherReturnCodes[i].InstallationResult
                    || thisReturnCodes[i].IsRebootRequired != otherReturnCodes[i].IsRebootRequired)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Replaces an EXE item's return codes with the standardized set; other item types are left
        /// alone.
        /// </summary>
        public static void SetStandardReturnCodes(this SoftwareDistributionPackage sdp)
        {
            if (sdp.GetInstallableItemType() == InstallableItemType.EXE)
            {
                if (sdp.InstallableItems[0] is CommandLineItem exeItem)
                {
                    // The standardized list is built before Clear because
                    // GetStandardizedReturnCodes reads the item's current codes; clearing first
                    // would drop every custom code and keep only the three defaults.
                    IList<ReturnCode> standardReturnCodes = sdp.GetStandardizedReturnCodes();

                    exeItem.ReturnCodes.Clear();
                    foreach (ReturnCode newCode in standardReturnCodes)
                    {
                        exeItem.ReturnCodes.Add( newCode );
                    }
                }
            }
        }

        /// <summary>
        /// Builds the default success codes followed by the item's own codes; returns an empty list
        /// when the first item is missing or is not a CommandLineItem.
        /// </summary>
        public static IList<ReturnCode> GetStandardizedReturnCodes(this SoftwareDistributionPackage sdp)
        {
            var returnCodes = new List<ReturnCode>();
            var exeItem = sdp.InstallableItems.FirstOrDefault() as CommandLineItem;

            if (exeItem == null)
            {
                return returnCodes;
            }

            // 0 is success with no reboot, while 1641 and 3010 are success with a reboot;
            // ToReturnCodeType later reads 1641 as HardReboot and 3010 as SoftReboot.
            returnCodes.Add(GetReturnCode(0, InstallationResult.Succeeded, false));
            returnCodes.Add(GetReturnCode(1641, InstallationResult.Succeeded, true));
            returnCodes.Add(GetReturnCode(3010, InstallationResult.Succeeded, true));

            // Existing codes are kept only when their value isn't already listed, so the defaults
            // win: item codes {0 Failed, 5 Failed} give {0, 1641, 3010, 5 Failed}, with 0 now
            // counted as success.
            foreach (ReturnCode returnCode in exeItem.ReturnCodes)
            {
                if (!returnCodes.Any(existing => existing.ReturnCodeValue == returnCode.ReturnCodeValue))
                {
                    returnCodes.Add(returnCode);
                }
            }

            return returnCodes;
        }

        /// <summary>
        /// Classifies a return code: success without reboot is Success; success with reboot is
        /// HardReboot for 1641 and SoftReboot for any other value; any result other than Succeeded
        /// is Retry for 1618 and Failed otherwise.
        /// </summary>
        public static ReturnCodeType ToReturnCodeType(this ReturnCode returnCode)
        {
            if (returnCode.InstallationResult == InstallationResult.Succeeded)
            {
                if (!returnCode.IsRebootRequired)
                {
                    return ReturnCodeType.Success;
                }
                else
                {
                    if (returnCode.ReturnCodeValue == 1641)
                    {
                        return ReturnCodeType.HardReboot;
                    }
                    else
                    {
                        return ReturnCodeType.SoftReboot;
                    }
                }
            }
            else
            {
                if (returnCode.ReturnCodeValue == 1618)
                {
                    return ReturnCodeType.Retry;
                }
                else
                {
                    return ReturnCodeType.Failed;
                }
            }
        }

        /// <summary>
        /// Replaces an EXE item's return codes with one entry per dictionary pair, built by
        /// ToWsusReturnCode; the old list is cleared first, so codes missing from the dictionary
        /// are dropped. MSI and MSP packages are left unchanged.
        /// </summary>
        public static void SetCustomerReturnCodes(this SoftwareDistributionPackage sdp, Dictionary<int, ReturnCodeType> returnCodes)
        {
            if (sdp.GetInstallableItemType() == InstallableItemType.EXE)
            {
                if (sdp.InstallableItems[0] is CommandLineItem exeItem)
                {
                    exeItem.ReturnCodes.Clear();

                    foreach (KeyValuePair<int, ReturnCodeType> pair in returnCodes)
                    {
                        exeItem.ReturnCodes.Add( ToWsusReturnCode(pair.Key, pair.Value) );
                    }
                }
            }
        }

        /// <summary>
        /// Reverses ToReturnCodeType as far as the flags allow: Success, HardReboot and SoftReboot
        /// become Succeeded, with the reboot flag set for the two reboot kinds; Retry and Failed
        /// become Failed without reboot. The two reboot kinds produce identical flags, so
        /// converting back relies on the code value, and 5 marked HardReboot comes back as
        /// SoftReboot.
        /// </summary>
        public static ReturnCode ToWsusReturnCode(int code, ReturnCodeType type)
        {
            bool isRebootCode = type == ReturnCodeType.HardReboot || type == ReturnCodeType.SoftReboot;
            bool isSuccessCode = type == ReturnCodeType.Success || isRebootCode;

            return GetReturnCode(code, isSuccessCode ? InstallationResult.Succeeded : InstallationResult.Failed, isRebootCode);
        }

        /// <summary>
        /// Creates a new ReturnCode carrying only value, result and reboot flag; language and
        /// description keep the constructor's defaults.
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
        /// Raw is-installed XML of the first item, or empty when it is null; the [0] index needs at
        /// least one item to be present.
        /// </summary>
        public static string GetRawIsInstalledRule(this SoftwareDistributionPackage sdp)
        {
            InstallableItem item = sdp.InstallableItems[0];
            return item?.IsInstalledApplicabilityRule ?? string.Empty;
        }

        /// <summary>
        /// Same rule after FormatApplicabilityRule has indented it and renamed generated MSI/MSP
        /// elements.
        /// </summary>
        public static string GetFormattedIsInstalledRule(this SoftwareDistributionPackage sdp)
        {
            return FormatApplicabilityRule(GetRawIsInstalledRule(sdp));
        }

        /// <summary>
        /// Raw is-installable XML of the first item, or empty when it is null; at least one item
        /// must be present.
        /// </summary>
        public static string GetRawIsInstallableRule(this SoftwareDistributionPackage sdp)
        {
            InstallableItem item = sdp.InstallableItems[0];
            return item?.IsInstallableApplicabilityRule ?? string.Empty;
        }

        public static string GetFormattedIsInstallableRule(this SoftwareDistributionPackage sdp)
        {
            return FormatApplicabilityRule(GetRawIsInstallableRule(sdp));
        }

        /// <summary>
        /// Puts each tag on its own line and indents by two spaces per open "lar:" element; for
        /// example "&lt;lar:And&gt;&lt;x /&gt;&lt;/lar:And&gt;" becomes "&lt;lar:And&gt;", then "
        /// &lt;x /&gt;" indented by two spaces, then "&lt;/lar:And&gt;".
        /// </summary>
        private static string FormatApplicabilityRule(string unformattedRule)
        {
            if (string.IsNullOrEmpty(unformattedRule))
            {
                return string.Empty;
            }

            try
            {
                // Every ">" starts a new line, and RemoveEmptyEntries drops the blank piece left
                // after the final tag, so each entry holds at most one tag plus any text before
                // it.
                string[] firstPass = unformattedRule.Replace(">", ">\r\n").Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);

                int indentLevel = 0;
                string formattedRule = string.Empty;

                foreach (string fp in firstPass)
                {
                    //check if closing tag and remove indent level
                    if(fp.ToLower().StartsWith("</lar:"))
                    {
                        // A closing tag is outdented before it is written so it lines up with its
                        // opening tag.
                        indentLevel -= 2;
                    }

                    //append line with proper formatting and char translation
                    formattedRule += new string(' ', indentLevel) + TranslateRule(fp) + "\r\n";

                    //check if opening tag and append proper indent level
                    if (fp.ToLower().StartsWith("<lar:"))
                    {
                        // The indent grows after the line is written, so an opening tag stays at
                        // its parent's level and its children move in by two.
                        indentLevel += 2;
                    }
                }

                //trim end of trailing formatting characters
                if(formattedRule.EndsWith("\r\n"))
                {
                    // Drops only the final line break, so the result has no trailing newline.
                    formattedRule = formattedRule.Substring(0, formattedRule.Length - 2);
                }

                return formattedRule;
            }
            catch
            {
                //something is wrong in the formatting, just return default
                return unformattedRule;
            }
        }

        /// <summary>
        /// Replaces a known generated MSI/MSP rule element with a readable label; checks run in
        /// order and the first one whose text is contained in the line decides the result.
        /// </summary>
        private static string TranslateRule(string rule)
        {
            // Matching is done on the lowercased line, and a line that matches any check comes
            // back lowercased even when its Replace finds nothing to change; only unmatched lines
            // keep their original case.
            string lowerRule = rule.ToLower();

            if (lowerRule.Contains("<msiar:msipatchinstallable"))
            {
                return lowerRule.Replace("<msiar:msipatchinstallable />", "<WSUS Generated MSP Installable Rule/>");
            }

            if (lowerRule.Contains("<msiar:msipatchinstalled"))
            {
                return lowerRule.Replace("<msiar:msipatchinstalled />", "<WSUS Generated MSP Installed Rule/>");
            }

            if (lowerRule.Contains("<msiar:msiapplicationinstallable"))
            {
                return lowerRule.Replace("<msiar:msiapplicationinstallable />", "<WSUS Generated MSI Installable Rule/>");
            }

            if (lowerRule.Contains("<msiar:msiapplicationinstalled"))
            {
                return lowerRule.Replace("<msiar:msiapplicationinstalled />", "<WSUS Generated MSI Installed Rule/>");
            }

            if (lowerRule.Contains("<msiar:msiproductinstalled"))
            {
                return lowerRule.Replace("<msiar:msiproductinstalled", "<WSUS Generated MSI Product Installed Rule");
            }

            if (lowerRule.Contains("<msiar:msifeatureinstalledforproduct"))
            {
                return lowerRule.Replace("<msiar:msifeatureinstalledforproduct", "<WSUS Generated MSI Feature Installed For Product Rule");
            }

            if (lowerRule.Contains("<msiar:msicomponentinstalledforproduct"))
            {
                return lowerRule.Replace("<msiar:msicomponentinstalledforproduct", "<WSUS Generated MSI Component Installed For Product Rule");
            }

            if (lowerRule.Contains("<msiar:msipatchinstalledforproduct"))
            {
                return lowerRule.Replace("<msiar:msipatchinstalledforproduct", "<WSUS Generated MSP Installed For Product Rule");
            }

            if (lowerRule.Contains("<msiar:msipatchsuperseded"))
            {
                return lowerRule.Replace("<msiar:msipatchsuperseded />", "<WSUS Generated MSP Superseded Rule/>");
            }

            if (lowerRule.Contains("<msiar:msiapplicationsuperseded"))
            {
                return lowerRule.Replace("<msiar:msiapplicationsuperseded />", "<WSUS Generated MSI Superseded Rule/>");
            }

            // Unmatched lines are returned exactly as given.
            return rule;
        }

        /// <summary>
        /// Applies source SDP properties to the destination SDP
        /// </summary>
        /// <param name="destinationSdp">Object to be updated</param>
        /// <param name="sourceSdp">Object containing new values</param>
        /// <remarks>
        ///     Excludes SDP properties used in the Unique Key: DownloadManifestUrl, IsEditable, UpdateId, and RevisionNumber.
        ///     Also excludes Delta information that is exposed by GetLatestRevision: DeploymentProgress, DeploymentState,
        ///     DownloadProgress, Exclude, FlagForSync, Include, IsApproved, IsSuperseded, IsWsusInfrastructureUpdate,
        ///     IsDeclined, UpdateApprovals, and IsBeta.
        /// </remarks>
        public static void CloneSdpProperties(SoftwareDistributionPackage destinationSdp,
            SoftwareDistributionPackage sourceSdp)
        {
            // URLs are appended to whatever the destination already holds rather than replacing
            // it; the same holds for bundled packages, vulnerability ids, prerequisites, product
            // names and superseded packages below.
            if (sourceSdp.AdditionalInformationUrls != null)
            {
                foreach (Uri item in sourceSdp.AdditionalInformationUrls)
                {
                    destinationSdp.AdditionalInformationUrls.Add(item);
                }
            }

            if (sourceSdp.BundledPackages != null)
            {
                foreach (Guid item in sourceSdp.BundledPackages)
                {
                    destinationSdp.BundledPackages.Add(item);
                }
            }

            destinationSdp.CanSourceBeRequired = sourceSdp.CanSourceBeRequired;

            if (sourceSdp.CommonVulnerabilitiesIds != null)
            {
                foreach (string item in sourceSdp.CommonVulnerabilitiesIds)
                {
                    destinationSdp.CommonVulnerabilitiesIds.Add(item);
                }
            }

            // Languages are copied only when the source has one, so a null source value never
            // overwrites the destination's setting.
            if (sourceSdp.CurrentLanguage != null)
            {
                destinationSdp.CurrentLanguage = sourceSdp.CurrentLanguage;
            }

            if (sourceSdp.DefaultLanguage != null)
            {
                destinationSdp.DefaultLanguage = sourceSdp.DefaultLanguage;
            }

            // The null-conditional has no effect on sourceSdp here, because earlier lines already
            // dereference it and would have thrown on null.
            destinationSdp.Description = sourceSdp?.Description;
            destinationSdp.IsInstallable = sourceSdp?.IsInstallable;
            destinationSdp.IsInstalled = sourceSdp?.IsInstalled;
            destinationSdp.KnowledgebaseArticleId = sourceSdp?.KnowledgebaseArticleId;
            destinationSdp.PackageId = sourceSdp.PackageId;
            destinationSdp.PackageUpdateClassification = sourceSdp.PackageUpdateClassification;
            destinationSdp.PackageUpdateType = sourceSdp.PackageUpdateType;
            destinationSdp.PackageType = sourceSdp.PackageType;

            if (sourceSdp.Prerequisites != null)
            {
                // The same PrerequisiteGroup objects are added, not copies, so both packages then
                // hold those instances.
                foreach (PrerequisiteGroup item in sourceSdp.Prerequisites)
                {
                    destinationSdp.Prerequisites.Add(item);
                }
            }

            if (sourceSdp.ProductNames != null)
            {
                foreach (string item in sourceSdp.ProductNames)
                {
                    destinationSdp.ProductNames.Add(item);
                }
            }

            destinationSdp.PublicationState = sourceSdp.PublicationState;
            destinationSdp.RestrictToClientServicingApi = sourceSdp.RestrictToClientServicingApi;
            destinationSdp.SecurityBulletinId = sourceSdp?.SecurityBulletinId;
            destinationSdp.SecurityRating = sourceSdp.SecurityRating;

            if (sourceSdp.SupersededPackages != null)
            {
                foreach (Guid item in sourceSdp.SupersededPackages)
                {
                    destinationSdp.SupersededPackages.Add(item);
                }
            }

            // Unlike the other collections, supported languages are cleared first, so the
            // destination ends with exactly the source's list.
            if (sourceSdp.SupportedLanguages != null)
            {
                destinationSdp.SupportedLanguages.Clear();
                foreach (string item in sourceSdp.SupportedLanguages)
                {
                    destinationSdp.SupportedLanguages.Add(item);
                }
            }

            destinationSdp.SupportUrl = sourceSdp?.SupportUrl;
            destinationSdp.Title = sourceSdp?.Title;
            destinationSdp.VendorName = sourceSdp?.VendorName;

            // Installable items are rebuilt as new objects rather than shared with the source.
            CloneInstallableItems(destinationSdp, sourceSdp);
        }

        /// <summary>
        /// Empties the destination's items, then adds a fresh copy of each source item in order,
        /// built by the CloneInstallableItem overload for its exact type.
        /// </summary>
        public static void CloneInstallableItems(SoftwareDistributionPackage destinationSdp,
            SoftwareDistributionPackage sourceSdp)
        {
            destinationSdp.InstallableItems.Clear();

            foreach (InstallableItem item in sourceSdp.InstallableItems)
            {
                if (item.GetType() == typeof(CommandLineItem))
                {
                    var newItem = new CommandLineItem();
                    CloneInstallableItem(newItem, item);
                    destinationSdp.InstallableItems.Add(newItem);
                }
                else if (item.GetType() == typeof(WindowsInstallerItem))
                {
                    var newItem = new WindowsInstallerItem();
                    CloneInstallableItem(newItem, item);
                    destinationSdp.InstallableItems.Add(newItem);
                }
                else if (item.GetType() == typeof(WindowsInstallerPatchItem))
                {
                    var newItem = new WindowsInstallerPatchItem();
                    CloneInstallableItem(newItem, item);
                    destinationSdp.InstallableItems.Add(newItem);
                }
                else
                {
                    // Any other item type throws here; items earlier in the list have already been
                    // added to the destination by then.
                    throw new ArgumentOutOfRangeException("sourceItem", "Couldn't infer Installable Item type.");
                }
            }
        }

        /// <summary>
        /// Copies the four behavior settings into a new object; a null behavior stays null.
        /// </summary>
        private static InstallBehavior CloneInstallBehavior(InstallBehavior source)
        {
            if (source == null)
            {
                return null;
            }

            return new InstallBehavior
            {
                CanRequestUserInput = source.CanRequestUserInput,
                RequiresNetworkConnectivity = source.RequiresNetworkConnectivity,
                Impact = source.Impact,
                RebootBehavior = source.RebootBehavior
            };
        }

        /// <summary>
        /// Builds a new file description with name, size, modified time and origin; a null source
        /// file stays null.
        /// </summary>
        private static FileForInstallableItem CloneOriginalSourceFile(FileForInstallableItem source)
        {
            if (source == null)
            {
                return null;
            }

            var destination = new FileForInstallableItem
            {
                FileName = source.FileName,
                Size = source.Size,
                Modified = source.Modified,
                OriginUri = source.OriginUri
            };

            // Digests are set only when present, leaving the new object's default value otherwise.
            if (source.Digest != null)
            {
                destination.Digest = source.Digest;
            }

            if (source.AdditionalDigest != null)
            {
                destination.AdditionalDigest = source.AdditionalDigest;
            }

            return destination;
        }

        /// <summary>
        /// Copies the fields every installable item type has; each typed CloneInstallableItem
        /// overload calls this first and then copies its own fields.
        /// </summary>
        private static void CloneInstallableItemBase(InstallableItem destinationItem, InstallableItem sourceItem)
        {
            destinationItem.Id = sourceItem.Id;
            destinationItem.InstallBehavior = CloneInstallBehavior(sourceItem.InstallBehavior);
            destinationItem.UninstallBehavior = CloneInstallBehavior(sourceItem.UninstallBehavior);

            // The destination's languages are replaced only when the source list is non-null;
            // otherwise they are left as they were.
            if (sourceItem.Languages != null)
            {
                destinationItem.Languages.Clear();
                foreach (string item in sourceItem.Languages)
                {
                    destinationItem.Languages.Add(item);
                }
            }

            destinationItem.OriginalSourceFile = CloneOriginalSourceFile(sourceItem.OriginalSourceFile);
            destinationItem.IsInstallableApplicabilityRule = sourceItem.IsInstallableApplicabilityRule;
            destinationItem.IsInstalledApplicabilityRule = sourceItem.IsInstalledApplicabilityRule;
            destinationItem.IsSupersededApplicabilityRule = sourceItem.IsSupersededApplicabilityRule;
            destinationItem.ApplicabilityMetadata = sourceItem.ApplicabilityMetadata;
        }

        /// <summary>
        /// The source must really be a WindowsInstallerPatchItem; each explicit cast throws
        /// InvalidCastException otherwise.
        /// </summary>
        public static void CloneInstallableItem(WindowsInstallerPatchItem destinationItem, InstallableItem sourceItem)
        {
            CloneInstallableItemBase(destinationItem, sourceItem);
            destinationItem.InstallCommandLine = ((WindowsInstallerPatchItem)sourceItem).InstallCommandLine;
            destinationItem.UninstallCommandLine = ((WindowsInstallerPatchItem)sourceItem).UninstallCommandLine;
            destinationItem.WindowsInstallerPatchFileName =
                ((WindowsInstallerPatchItem)sourceItem).WindowsInstallerPatchFileName;
            destinationItem.WindowsInstallerPatchCode =
                ((WindowsInstallerPatchItem)sourceItem).WindowsInstallerPatchCode;
            destinationItem.WindowsInstallerFullFilePatchCode =
                ((WindowsInstallerPatchItem)sourceItem).WindowsInstallerFullFilePatchCode;
        }

        /// <summary>
        /// The source must really be a WindowsInstallerItem; the explicit casts throw
        /// InvalidCastException otherwise.
        /// </summary>
        public static void CloneInstallableItem(WindowsInstallerItem destinationItem, InstallableItem sourceItem)
        {
            CloneInstallableItemBase(destinationItem, sourceItem);
            destinationItem.InstallCommandLine = ((WindowsInstallerItem)sourceItem).InstallCommandLine;
            destinationItem.UninstallCommandLine = ((WindowsInstallerItem)sourceItem).UninstallCommandLine;
            destinationItem.WindowsInstallerFile = ((WindowsInstallerItem)sourceItem).WindowsInstallerFile;
            destinationItem.WindowsInstallerProductCode =
                ((WindowsInstallerItem)sourceItem).WindowsInstallerProductCode;
        }

        /// <summary>
        /// Uses a type test instead of a cast, so a source of another type gets only the shared
        /// fields copied and no command-line fields.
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

                // Each return code is rebuilt as a new object so that later edits to one package's
                // codes leave the other's alone.
                if (commandLineItem.ReturnCodes != null)
                {
                    destinationItem.ReturnCodes.Clear();
                    foreach (ReturnCode item in commandLineItem.ReturnCodes)
                    {
                        var newItem = new ReturnCode();
                        foreach (string lang in item.SupportedLanguage)
                        {
                            newItem.SupportedLanguage.Add(lang);
                        }

                        newItem.Language = item.Language;
                        // The description is copied only when a language is set, and it is read
                        // after the language has been copied.
                        if (newItem.Language != null)
                        {
                            newItem.Description = item.Description;
                        }

                        newItem.InstallationResult = item.InstallationResult;
                        newItem.IsRebootRequired = item.IsRebootRequired;
                        newItem.ReturnCodeValue = item.ReturnCodeValue;
                        destinationItem.ReturnCodes.Add(newItem);
                    }
                }

                // Repair paths are recreated as new objects holding the same three values.
                if (commandLineItem.RepairPaths != null)
                {
                    destinationItem.RepairPaths.Clear();
                    foreach (WindowsInstallerRepairPath item in commandLineItem.RepairPaths)
                    {
                        destinationItem.RepairPaths.Add(
                            new WindowsInstallerRepairPath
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
        /// Builds a new package and copies everything into it; since the target starts fresh, the
        /// appending collection copies in CloneSdpProperties add only the source's entries.
        /// </summary>
        public static SoftwareDistributionPackage Clone(this SoftwareDistributionPackage sourceSdp)
        {
            var targetSdp = new SoftwareDistributionPackage();
            CloneSdpProperties(targetSdp, sourceSdp);
            return targetSdp;
        }
    }
}
