using velveren.Logger;
using velveren.Logger.Extensions;
using TorriLor;
using CylaTra;
using TordeNia.ConfigMgr;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace AlroRex.ConfigMgr
{
    /// <summary>
    /// Resolves the latest, superseded and retained content folders of one package, using vendor
    /// and product folders under the package source share's Applications folder. Each call to
    /// Resolve rebuilds AppContents from the file system.
    /// </summary>
    public class ConfigMgrProductContentResolver
    {
        readonly string _packageRootFolder;
        VelverenLogger _logger = null;

        // The folder, under a product's folder, holding the content of each configured configuration.
        public const string ConfigurationsFolderName = "Configs";

        // The folder holding retained releases of a product.
        public const string RetainedAppsFolderName = "Retained Apps";

        // A configured configuration's content folder is named with the first eight hex characters of its ConfigId.
        public const int ConfigIdSegmentLength = 8;

        /* Content paths can exceed the Windows directory path limit once the vendor, product and release folders
        are combined with the package source share. The share location is not under our control, so this only
        warns rather than changing anything. */
        public const int MaxDirectoryPathLength = 247;

        // Upper bound on the number of content folders tracked by TryClaimConfigContentRoot.
        private const int _maxTrackedConfigContentRoots = 20000;

        private TordeNia.Package _package;

        /// <summary>
        /// The first eight hex characters of a ConfigId, used to name its content folder.
        /// </summary>
        public static string GetConfigFolderSegment(System.Guid configId)
        {
            // "N" formats the Guid as 32 hex digits with no hyphens, so the first eight characters
            // are the start of the first group.
            return configId.ToString("N").Substring(0, ConfigIdSegmentLength);
        }

        /// <summary>
        /// True when the supplied directory path exceeds the directory path length limit.
        /// </summary>
        public static bool ExceedsDirectoryPathLimit(string directoryPath)
            => !string.IsNullOrEmpty(directoryPath)
            && directoryPath.Length > MaxDirectoryPathLength;

        /// <summary>
        /// Claims the configuration content root for a ConfigId. The first <see cref="ConfigIdSegmentLength"/>
        /// characters of a ConfigId are all that name its content folder, so two configurations that share them
        /// would resolve one folder between them and overwrite each other. Returns false when a different
        /// configuration already uses the folder; the claim of a configuration that already holds it is kept.
        /// Claims are remembered for the lifetime of the process only.
        /// </summary>
        public static bool TryClaimConfigContentRoot(string configContentRoot, System.Guid configId, out System.Guid conflictingConfigId)
        {
            // An empty or null root is never recorded and is always treated as claimed.
            conflictingConfigId = System.Guid.Empty;

            if (string.IsNullOrEmpty(configContentRoot))
                return true;

            /* Refuse to record a claim once the table is full rather than evicting one: evicting would have the
            next run of that configuration claim again, and be rejected as a conflict with itself. The table only
            drives a warning, so unrecorded configurations cannot do harm. */
            if (_configContentRootOwners.Count >= _maxTrackedConfigContentRoots && !_configContentRootOwners.ContainsKey(configContentRoot))
                return true;

            // GetOrAdd returns the existing owner when another thread or an earlier run recorded
            // one first, so the first ConfigId to resolve a folder keeps it for the rest of the
            // process.
            var owner = _configContentRootOwners.GetOrAdd(configContentRoot, configId);

            // A repeat claim by the same configuration returns its own ConfigId here and so is
            // never reported as a conflict.
            if (owner == configId)
                return true;

            conflictingConfigId = owner;
            return false;
        }

        /// <summary>
        /// True when a content folder segment is of the form a configuration content folder is named - the first
        /// eight hex characters of a ConfigId.
        /// </summary>
        public static bool IsConfigFolderSegment(string folderName)
            => !string.IsNullOrEmpty(folderName)
            && folderName.Length == ConfigIdSegmentLength
            && folderName.All(System.Uri.IsHexDigit);

        /// <summary>
        /// Name of the postponed content cache folder: the package id, suffixed with the configuration's folder
        /// segment when a configuration is given.
        /// </summary>
        public static string GetPostponedCacheFolderName(System.Guid packageId, System.Guid? configId)
        {
            // An unconfigured configuration shares the plain package-id folder name.
            if (!configId.HasValue)
                return packageId.ToString();

            // For example a package id followed by "-" and the eight-character segment, 45
            // characters in all.
            return $"{packageId}-{GetConfigFolderSegment(configId.Value)}";
        }

        public List<ConfigMgrAppContent> AppContents { get; set; } = new List<ConfigMgrAppContent>();

        public ConfigMgrProductContentResolver(string packageSourceFolder, TordeNia.Package package, AlroRex.Factories.ILoggerFactory loggerFactory = null)
        {
            _logger = loggerFactory?.CreateInstance("ConfigMgrProductContentResolver");
            _package = package;

            // Every content path is built under this Applications folder, so its length counts
            // toward MaxDirectoryPathLength.
            _packageRootFolder = Path.Combine(packageSourceFolder, "Applications");
        }

        public string ExpectedApplicationPath { get; private set; }

        public bool LatestReleasedFound
            => LatestRelease != null;

        /// <summary>
        /// An entry with no PackageId is never returned as the latest release, even when it was
        /// found at the expected path.
        /// </summary>
        public ConfigMgrAppContent LatestRelease
            => AppContents.Find(app => app.Latest && !string.IsNullOrEmpty(app.PackageId));

        public bool SupersededReleaseFound
            => SupersededRelease != null;

        /// <summary>
        /// OrderBy on a bool puts false first, so a superseded release in the product folder is
        /// preferred over a retained one.
        /// </summary>
        public ConfigMgrAppContent SupersededRelease
            => AppContents.Where(app => app.Superseded && !string.IsNullOrEmpty(app.PackageId)).OrderBy(app => app.RetainedApp).FirstOrDefault();

        public void Resolve()
        {
            // Resolve needs _package, its MatchingSearchPattern and Sdp to be non-null, and the
            // constructor does not check them.
            _logger?.LogInformation($"Resolving content paths for {_package.MatchingSearchPattern} version {_package.Sdp.Title.ExtractReleaseNumber()}");

            //Setup defaults
            AppContents.Clear();

            var vendorFolder = Path.Combine(_packageRootFolder, FileSystem.SanitizeFolderName(_package.MatchingSearchPattern.Vendor));
            var productFolderPath = Path.Combine(vendorFolder, FileSystem.SanitizeFolderName(_package.MatchingSearchPattern.Product));

            /* A configured configuration resolves its content beneath a Configs subfolder of the product folder,
            named after its ConfigId. An unconfigured configuration (ConfigId null) keeps the product folder. */
            var configContentRoot = _package.MatchingSearchPattern.ConfigId.HasValue
                ? Path.Combine(productFolderPath, ConfigurationsFolderName, GetConfigFolderSegment(_package.MatchingSearchPattern.ConfigId.Value))
                : productFolderPath;

            // The release folder is named with the update's PackageId, which is what both the
            // fallback search and the retained search compare folder names with.
            ExpectedApplicationPath = Path.Combine(configContentRoot, _package.Sdp.PackageId.ToString());

            if (_package.MatchingSearchPattern.ConfigId.HasValue)
            {
                var configId = _package.MatchingSearchPattern.ConfigId.Value;

                _logger?.LogDebug($"Configuration {configId:D} of {_package.MatchingSearchPattern} resolves content under [{configContentRoot}] ({ConfigurationsFolderName}\\{GetConfigFolderSegment(configId)}).");

                /* The first ConfigIdSegmentLength characters of a ConfigId are all that name its content folder,
                so two configurations that share them would resolve this one folder between them and overwrite
                each other. Vanishingly unlikely - 4,294,967,296 combinations - yet nothing rules it
                out, so it is reported rather than left to surface as content nobody can explain. */
                if (!TryClaimConfigContentRoot(configContentRoot, configId, out var conflictingConfigId))
                {
                    _logger?.LogWarning($"Configuration {configId:D} and configuration {conflictingConfigId:D} of {_package.MatchingSearchPattern} both derive the content folder [{configContentRoot}]. Only {ConfigIdSegmentLength} characters of each ConfigId are used to name the folder, so these two configurations will SHARE content and overwrite each other. Recreate one of the two configurations to mint a new ConfigId.");
                }
            }

            if (ExceedsDirectoryPathLimit(ExpectedApplicationPath))
            {
                // The extra length is the folder name, the eight-character segment and two
                // separators: 7 + 8 + 2 = 17 characters.
                var configGuidance = _package.MatchingSearchPattern.ConfigId.HasValue
                    ? $" {ConfigurationsFolderName}\\{GetConfigFolderSegment(_package.MatchingSearchPattern.ConfigId.Value)}\\ accounts for {ConfigurationsFolderName.Length + ConfigIdSegmentLength + 2} of those characters, so this product's default configuration may still publish while this configured variant does not."
                    : string.Empty;

                _logger?.LogWarning($"The content path for {_package.MatchingSearchPattern} is [{ExpectedApplicationPath}], which is {ExpectedApplicationPath.Length} characters and exceeds the {MaxDirectoryPathLength} character limit for a directory path. Content operations for this application are expected to fail. Shorten the package source share path.{configGuidance}");
            }

            //Build Definitions
            if (Directory.Exists(vendorFolder))
            {
                try
                {
                    var vendorRootFolder = new DirectoryInfo(vendorFolder);
                    // The product folders are listed once here and used by both the
                    // expected-folder search and the superseded search.
                    var productsFolders = vendorRootFolder.GetDirectories();

                    #region Expected Folder

                    if (Directory.Exists(ExpectedApplicationPath))
                    {
                        var appContent = new ConfigMgrAppContent(ExpectedApplicationPath, true, -1, false);
                        AppContents.Add(appContent);

                        _logger?.LogInformation($"Identified latest release of {_package.MatchingSearchPattern} at the expected path of [{ExpectedApplicationPath}] with [PackageId: {appContent.PackageId}]");
                    }
                    else
                    {
                        // Set on the first folder whose name matches the update id, so the search
                        // stops there and at most one renamed folder is added.
                        var discoveryInProgress = false;

                        /* A higher level folder structure rename has occurred and the release number has changed.
                        Try to match the application by enumerating the product folders. */
                        foreach (var productFolder in productsFolders)
                        {
                            // A product folder that cannot be read is logged and skipped, and the
                            // rest of the product folders are still searched.
                            try
                            {
                                // A configured configuration only matches inside its own Configs
                                // segment folder, so it never picks up another configuration's
                                // content.
                                var contentScanFolder = ResolveContentScanFolder(productFolder);
                                if (contentScanFolder == null)
                                    continue;

                                foreach (var releaseFolder in contentScanFolder.GetDirectories())
                                {
                                    if (string.Equals(releaseFolder.Name, _package.Sdp.PackageId.ToString(), StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        _logger?.LogWarning($"Unable to find original calculated path of [{ExpectedApplicationPath}]. A folder with a matching update Id has been found and will be used [{releaseFolder.FullName}]. This typically happens if a product is renamed");
                                        AppContents.Add(new ConfigMgrAppContent(releaseFolder.FullName, true, -1, false));
                                        discoveryInProgress = true;
                                        break;
                                    }
                                }

                                if (discoveryInProgress)
                                    break;
                            }
                            catch (Exception ex)
                            {
                                _logger?.LogException($"while enumerating subdirectories of [{productFolder.FullName}]", ex);
                            }
                        }
                    }

                    #endregion Expected Folder

                    #region Superseded Folder

                    // All product folders are scanned, not just the expected one, so superseded
                    // releases left under an older product name are still found.
                    foreach (var productFolder in productsFolders)
                    {
                        try
                        {
                            // Scan the product's unconfigured releases, or only this configuration's own content folder.
                            var contentScanFolder = ResolveContentScanFolder(productFolder);
                            if (contentScanFolder == null)
                                continue;

                            foreach (var releaseFolder in contentScanFolder.GetDirectories())
                            {
                                //Retained apps release superseded release folder check
                                if (releaseFolder.Name.Equals(RetainedAppsFolderName, StringComparison.InvariantCultureIgnoreCase))
                                {
                                    try
                                    {
                                        foreach (var supersededReleaseFolder in releaseFolder.GetDirectories())
                                        {
                                            // A folder whose name matches several superseded ids
                                            // is added once for each match.
                                            foreach (var supersededAppId in _package.Sdp.SupersededPackages)
                                                if (string.Equals(supersededReleaseFolder.Name, supersededAppId.ToString(), StringComparison.InvariantCultureIgnoreCase))
                                                {
                                                    // The index into SupersededPackages is passed to
                                                    // ConfigMgrAppContent, presumably as an ordering
                                                    // rank, and the final flag marks the entry as
                                                    // retained.
                                                    var appContent = new ConfigMgrAppContent(supersededReleaseFolder.FullName, false, _package.Sdp.SupersededPackages.IndexOf(supersededAppId), true);

                                                    AppContents.Add(appContent);

                                                    _logger?.LogInformation($"Identified a retained, superseded release of {_package.MatchingSearchPattern} with [UpdateID: {supersededAppId}] [PackageId: {appContent.PackageId}] at path of [{supersededReleaseFolder.FullName}]");
                                                }
                                            //This is the retained product folder
                                            if (string.Equals(supersededReleaseFolder.Name, _package.Sdp.PackageId.ToString(), StringComparison.InvariantCultureIgnoreCase))
                                            {
                                                // A retained copy of the current release is marked
                                                // latest with index -1. The expected-path entry may
                                                // be marked latest as well, and LatestRelease then
                                                // takes whichever comes first after the sort.
                                                var appContent = new ConfigMgrAppContent(supersededReleaseFolder.FullName, true, -1, true);

                                                AppContents.Add(appContent);

                                                _logger?.LogWarning($"Identified a retained, latest release of {_package.MatchingSearchPattern} at path of [{supersededReleaseFolder.FullName}] with [PackageId: {appContent.PackageId}]");
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        _logger?.LogException($"while enumerating subdirectories of retained apps folder [{releaseFolder.FullName}]", ex);
                                    }

                                    // The Retained Apps folder is never compared as a release
                                    // folder itself.
                                    continue; //to the next folder
                                }

                                //templated application release superseded release folder check
                                foreach (var supersededAppId in _package.Sdp.SupersededPackages)
                                    if (string.Equals(releaseFolder.Name, supersededAppId.ToString(), StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        var appContent = new ConfigMgrAppContent(releaseFolder.FullName, false, _package.Sdp.SupersededPackages.IndexOf(supersededAppId), false);

                                        AppContents.Add(appContent);

                                        _logger?.LogInformation($"Identified a superseded release of {_package.MatchingSearchPattern} with [UpdateID: {supersededAppId}] [PackageId: {appContent.PackageId}] at path of [{releaseFolder.FullName}]");
                                    }
                            }
                        }
                        catch (Exception ex)
                        {
                            _logger?.LogException($"while enumerating subdirectories of [{productFolder.FullName}]", ex);
                        }
                    }

                    #endregion Superseded Folder
                }
                catch (Exception ex)
                {
                    _logger?.LogException($"while enumerating subdirectories of [{vendorFolder}]", ex);
                }

            }

            // The order comes from ConfigMgrAppContent's comparison. LatestRelease and the logs
            // depend on it.
            AppContents.Sort();

            // Entries with no PackageId stay in AppContents, but LatestRelease and
            // SupersededRelease skip them.
            foreach (var nopackageId in AppContents.Where(app => string.IsNullOrEmpty(app.PackageId)))
            {
                _logger?.LogWarning($"Unable to resolve the PackageId for {nopackageId.PackageDirectory.FullName}. This is likely due to a missing package.xml file, or empty PackageId field in the XML.");
            }

            _logger?.LogInformation($"Finished resolving content paths for {_package.MatchingSearchPattern}. A total of {AppContents.Count} related content directories were found.");
        }

        /// <summary>
        /// Resolves the folder beneath a product folder that holds the content this configuration is scanned for:
        /// the product folder itself for an unconfigured configuration, or only this configuration's
        /// Configs\ConfigId folder for a configured one. Returns null where that configuration holds no content yet.
        /// </summary>
        DirectoryInfo ResolveContentScanFolder(System.IO.DirectoryInfo productFolder)
        {
            // Unconfigured content lives directly under each product folder, next to Configs and
            // Retained Apps.
            if (!_package.MatchingSearchPattern.ConfigId.HasValue)
                return productFolder;

            var configFolderPath = Path.Combine(productFolder.FullName, ConfigurationsFolderName, GetConfigFolderSegment(_package.MatchingSearchPattern.ConfigId.Value));
            // This returns null rather than throwing, so callers skip product folders that have no
            // content for this configuration.
            return Directory.Exists(configFolderPath) ? new DirectoryInfo(configFolderPath) : null;
        }

        /* Records the ConfigId that first resolved each configuration content folder this process run, so two
        configurations that share enough of their ConfigId characters to name the same folder are reported
        rather than left to overwrite each other. */
        static readonly ConcurrentDictionary<string, System.Guid> _configContentRootOwners = new ConcurrentDictionary<string, System.Guid>(StringComparer.OrdinalIgnoreCase);
    }
}
