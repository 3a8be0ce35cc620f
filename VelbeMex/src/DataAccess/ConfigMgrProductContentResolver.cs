using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CylaTra;
using VellaRix;
using TordeNia;
using TordeNia.ConfigMgr;

namespace VelbeMex.DataAccess
{
    /// <summary>
    /// Resolves the local content folders for one package: the latest release, superseded releases
    /// and retained superseded releases. Call Resolve before reading AppContents or the release
    /// properties, which are derived from AppContents on each access.
    /// </summary>
    public class ConfigMgrProductContentResolver
    {
        private readonly string _packageRootFolder;
        private Package _package;

        public ConfigMgrProductContentResolver(string packageSourceFolder, Package package)
        {
            _package = package;
            // All content lives under an "Applications" folder inside the given source folder,
            // arranged as Vendor\Product\PackageId.
            _packageRootFolder = Path.Combine(packageSourceFolder, "Applications");
        }

        public List<ConfigMgrAppContent> AppContents { get; set; } = new List<ConfigMgrAppContent>();

        /// <summary>
        ///     Where the application should be located based upon how the folder structure is arranged by Vendor/Product
        /// </summary>
        public string ExpectedApplicationPath { get; private set; }

        /// <summary>
        ///     Indicates if the latest release has previously been imported into ConfigMgr
        /// </summary>
        public bool LatestReleasedFound => LatestRelease != null;

        /// <summary>
        ///     The ConfigMgrAppContent for the latest release, if it exists
        /// </summary>
        public ConfigMgrAppContent LatestRelease => AppContents.Find(app =>  app.Latest && !string.IsNullOrEmpty(app.PackageId));

        /// <summary>
        ///     Indicates if the top-most superseded release has previously been imported into ConfigMgr. This is typically what customers will scope these types of revocations to
        /// </summary>
        public bool SupersededReleaseFound => SupersededRelease != null;

        /// <summary>
        ///     The ConfigMgrAppContent for the top-most superseded release, if it exists
        /// </summary>
        public ConfigMgrAppContent SupersededRelease =>
            AppContents.Where(app => app.Superseded && !string.IsNullOrEmpty(app.PackageId)).OrderBy(app => app.RetainedApp).FirstOrDefault();

        /// <summary>
        ///     Attempts to resolve all local content for the package. Takes into account several naming convention changes when
        ///     doing so. Should any conflicts be identified, the logic will warn and take appropriate actions to attempt to
        ///     correct
        ///     any issues.
        /// </summary>
        public void Resolve()
        {
            // Resolve clears AppContents first, so calling it again rebuilds the list from disk
            // rather than appending duplicates.
            Logger.Write($"Resolving content paths for {_package.MatchingSearchPattern}");
            //Reset
            AppContents.Clear();

            //Calculate expected path
            var expectedVendorFolder = Path.Combine(_packageRootFolder, FileSystem.SanitizeFolderName(_package.MatchingSearchPattern.Vendor));
            // The leaf folder is the package id itself, so a renamed vendor or product folder
            // still leaves that id available for the fallback search below.
            ExpectedApplicationPath = Path.Combine(expectedVendorFolder, FileSystem.SanitizeFolderName(_package.MatchingSearchPattern.Product), _package.Sdp.PackageId.ToString());

            //Try to resolve. Reasons the app might not exist yet:
            //1. First time releasing this product
            //2. The vendor and/or product has changed
            //3. The update was superseded
            if (Directory.Exists(expectedVendorFolder))
                try
                {
                    var di = new DirectoryInfo(expectedVendorFolder);

                    // The product folders are listed once and reused by both the fallback search
                    // and the superseded scan, so a folder created between the two passes is not
                    // seen.
                    var productFolders = di.GetDirectories();
                    // When the expected path exists, the fallback search is skipped, so at most
                    // one folder is ever marked as the latest release.
                    if (Directory.Exists(ExpectedApplicationPath))
                    {
                        //Expected path to the latest app, as trusted source was used to define name and vendor
                        var configMgrAppContent = new ConfigMgrAppContent(ExpectedApplicationPath, true);
                        AppContents.Add(configMgrAppContent);
                        Logger.Write($"Identified latest release of {_package.MatchingSearchPattern} at the expected path of [{ExpectedApplicationPath}] with [PackageId: {configMgrAppContent.PackageId}]");
                    }
                    else
                    {
                        //This can occur when
                        //1. The app has been renamed or its vendor model changed
                        //2. The user used the LinkedApplicationInfo field to reuse a structure that may have been renamed at some point in the past
                        //3. The first folder that matches this app's release's update id is used
                        var foundFallback = false;
                        // The search only looks under product folders of the expected vendor; a
                        // product moved to another vendor folder is not found here.
                        foreach (var vendorDir in productFolders)
                            try
                            {
                                // A failure in one product folder is logged and skipped, so the
                                // remaining product folders are still searched.
                                var subDirectories = vendorDir.GetDirectories();
                                foreach (var subDirectory in subDirectories)
                                    if (string.Equals(subDirectory.Name, _package.Sdp.PackageId.ToString(), StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        Logger.Write($"Unable to find original calculated path of [{ExpectedApplicationPath}]. A folder with a matching update Id has been found and will be used [{subDirectory.FullName}]. This typically happens if a product is renamed", Logger.Severity.warning);
                                        AppContents.Add(new ConfigMgrAppContent(subDirectory.FullName, true));
                                        foundFallback = true;
                                        break;
                                    }

                                // Stops at the first product folder holding a matching id; the
                                // order follows GetDirectories, which is not guaranteed to be
                                // sorted.
                                if (foundFallback) break;
                            }
                            catch (Exception e)
                            {
                                Logger.WriteException($"while enumerating subdirectories of [{vendorDir.FullName}]", e);
                            }
                    }

                    //Loop through each subdirectory which will result in each ConfigMgr app name being iterated
                    foreach (var vendorDir in productFolders)
                        try
                        {
                            // The second pass runs even when the latest release was found, so
                            // superseded and retained releases are always collected.
                            var subDirectories = vendorDir.GetDirectories();
                            foreach (var directory in subDirectories)
                                if (directory.Name.Equals("Retained Apps", StringComparison.InvariantCultureIgnoreCase))
                                {
                                    //Retained app
                                    try
                                    {
                                        // Retained releases sit one level deeper, under "Retained
                                        // Apps" inside a product folder, and are matched against
                                        // the same superseded id list.
                                        var retainedAppsSubDirectories = directory.GetDirectories();
                                        foreach (var retainedApp in retainedAppsSubDirectories)
                                        foreach (var supersededPackageId in _package.Sdp.SupersededPackages)
                                            if (string.Equals(retainedApp.Name, supersededPackageId.ToString(), StringComparison.InvariantCultureIgnoreCase))
                                            {
                                                // The index in SupersededPackages is passed as an
                                                // ordering value; with duplicate ids in that list,
                                                // IndexOf gives the first position.
                                                var configMgrAppContent = new ConfigMgrAppContent(retainedApp.FullName, false,
                                                    _package.Sdp.SupersededPackages.IndexOf(supersededPackageId), true);
                                                AppContents.Add(configMgrAppContent);
                                                Logger.Write($"Identified a retained, superseded release of {_package.MatchingSearchPattern}" +
                                                                   $" with [UpdateID: {supersededPackageId}] [PackageId: {configMgrAppContent.PackageId}]" +
                                                                   $" at path of [{retainedApp.FullName}]");
                                            }
                                    }
                                    catch (Exception e)
                                    {
                                        Logger.WriteException(
                                            $"while enumerating subdirectories of retained apps folder [{directory.FullName}]", e);
                                    }
                                }
                                else
                                {
                                    //Superseded app
                                    foreach (var supersededPackageId in _package.Sdp.SupersededPackages)
                                        if (string.Equals(directory.Name, supersededPackageId.ToString(), StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            // A folder that matches none of the superseded ids,
                                            // including the latest release folder, is ignored in
                                            // this pass.
                                            var configMgrAppContent = new ConfigMgrAppContent(directory.FullName, false,
                                                _package.Sdp.SupersededPackages.IndexOf(supersededPackageId));
                                            AppContents.Add(configMgrAppContent);
                                            Logger.Write($"Identified a superseded release of {_package.MatchingSearchPattern}" +
                                                               $" with [UpdateID: {supersededPackageId}] [PackageId: {configMgrAppContent.PackageId}]" +
                                                               $" at path of [{directory.FullName}]");
                                        }
                                }
                        }
                        catch (Exception e)
                        {
                            Logger.WriteException(
                                $"while enumerating subdirectories of [{vendorDir.FullName}]", e);
                        }
                }
                catch (Exception e)
                {
                    Logger.WriteException($"while enumerating subdirectories of [{expectedVendorFolder}]", e);
                }

            // The sort uses the ConfigMgrAppContent comparison, so the order of AppContents after
            // Resolve is decided by that type, not by discovery order.
            AppContents.Sort();
            // Entries without a PackageId stay in AppContents and are only warned about;
            // LatestRelease and SupersededRelease filter them out.
            var badApps = AppContents.Where(app => string.IsNullOrEmpty(app.PackageId)).ToList();
            foreach (var app in badApps)
                Logger.Write("Unable to resolve the PackageId for " + app.PackageDirectory.FullName + ". This is likely due to a missing package.xml file, or empty PackageId field in the XML.", Logger.Severity.warning);
            Logger.Write($"Finished resolving content paths for {_package.MatchingSearchPattern}. A total of {AppContents.Count} related content directories were found.");
        }
    }
}
