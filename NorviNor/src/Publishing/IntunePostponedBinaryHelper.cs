using System;
using System.IO;
using AlroRex.ConfigMgr;
using NorviNor;
using CylaTra;
using TordeNia;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace AlroRex.Publishing.Intune
{
    /// <summary>
    /// The cache of Intune binaries whose publication is delayed: one folder per tenant, kind and
    /// source under the install folder, one sub-folder per package (and configuration).
    /// </summary>
    public static class IntunePostponedBinaryHelper
    {
        public static string ResolveIntunePostponedBinariesFolder(PackageSource source, bool isUpdate, Guid tenantId) =>
            Path.Combine(FileSystem.GetInstallDirectory(), "IntunePostponedBinaries", tenantId.ToString(), isUpdate ? "Updates" : "Applications", source.ToString());

        public static string ResolvePostponedPackageFolder(string rootFolder, Guid packageId, Guid? configId) =>
            Path.Combine(rootFolder, ConfigMgrProductContentResolver.GetPostponedCacheFolderName(packageId, configId));

        public static bool IsAlreadyPostponed(string rootFolder, Guid packageId, Guid? configId, VelverenLogger logger)
        {
            string folder = ResolvePostponedPackageFolder(rootFolder, packageId, configId);
            bool exists = Directory.Exists(folder);
            logger?.LogDebug($"Postponed cache folder [{folder}] {(exists ? "exists" : "does not exist")}.");
            return exists;
        }

        /// <summary>
        /// The delay in days of a cached package: the product's own publishing options when it has
        /// them (read from the cached AppInfo.xml), otherwise the tenant's; 0 when delaying is off.
        /// </summary>
        public static int GetEffectiveDelayForPostponedFolder(string postponedFolder, bool isUpdate, PublishingOptions tenantOptions, VelverenLogger logger)
        {
            var options = tenantOptions;
            string appInfo = Path.Combine(postponedFolder, "AppInfo.xml");
            if (File.Exists(appInfo))
            {
                options = new SearchPattern(appInfo).PublishingOptionsOverride ?? tenantOptions;
            }

            int delay = isUpdate
                ? (options.DelayUpdates ? options.UpdateDelayRange : 0)
                : (options.DelayApplications ? options.ApplicationDelayRange : 0);
            logger?.LogDebug($"Effective delay of [{postponedFolder}]: {delay} day(s).");
            return delay;
        }

        /// <summary>When a cached package is due: the creation of its folder plus its delay; null when it is not cached.</summary>
        public static DateTime? GetPostponedResumeTime(string rootFolder, Guid packageId, Guid? configId, bool isUpdate, PublishingOptions tenantOptions, VelverenLogger logger)
        {
            var folder = new DirectoryInfo(ResolvePostponedPackageFolder(rootFolder, packageId, configId));
            if (!folder.Exists)
            {
                return null;
            }

            return SynchronizationHelper.ComputeResumeDate(folder.CreationTime, GetEffectiveDelayForPostponedFolder(folder.FullName, isUpdate, tenantOptions, logger));
        }

        /// <summary>
        /// Deletes the cached package folders not written to for twice their delay; a missing root is
        /// created.
        /// </summary>
        public static void CleanPostponedBinaryFolder(string rootFolder, bool isUpdate, PublishingOptions tenantOptions, VelverenLogger logger)
        {
            try
            {
                var root = new DirectoryInfo(rootFolder);
                if (!root.Exists)
                {
                    root.Create();
                    return;
                }

                foreach (var folder in root.GetDirectories("*-*-*-*-*", SearchOption.TopDirectoryOnly))
                {
                    try
                    {
                        int delay = GetEffectiveDelayForPostponedFolder(folder.FullName, isUpdate, tenantOptions, logger);
                        if (DateTime.Compare(folder.LastWriteTime, DateTime.Now.AddDays(-2 * delay)) < 0)
                        {
                            logger?.LogInformation($"Deleting expired cached folder: {folder.FullName}");
                            folder.Delete(true);
                        }
                    }
                    catch (Exception ex)
                    {
                        logger?.LogException($"while deleting the cached folder {folder.FullName}", ex);
                    }
                }
            }
            catch (Exception ex)
            {
                logger?.LogException($"while cleaning the postponed binaries folder {rootFolder}", ex);
            }
        }
    }
}
