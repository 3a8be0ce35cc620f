/*
 * Turns the update catalog into processed state and keeps product settings in step with it.
 * ProcessCatalog works in one of two ways. It either parses a locally configured SDP source
 * directly, or it downloads the catalog, checks its signature and signing time, records that time
 * in the registry, and then extracts and parses it. UpdateSettingsFromSupportedProducts copies
 * catalog product data into the matching search patterns of the core settings in four passes and
 * saves the settings once. The Update* helpers publish package lists by swapping in freshly built
 * immutable collections, while HasPendingChanges and NeedsSettingsBasedRefresh use file timestamps
 * and snapshots of previously processed settings to decide whether another processing cycle is
 * due.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Hosting;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Dtos;
using velveren.Logger;
using velveren.Logger.Extensions;
using Polly;
using System.Collections.Concurrent;
using System.Collections.Immutable;
using AlroRex.Settings;
using evlaDex.Shared.Enums;

namespace AlroRex.Services
{
    /// <summary>
    /// Service responsible for discovering, parsing, and managing update packages from shared catalog or local paths.
    /// Performs intelligent change detection, maintains an up-to-date list of packages and package DTOs, and processes packages against
    /// product configuration settings.
    /// </summary>
    public partial class PackageService : BaseBackgroundService, IPackageService
    {
        /// <summary>
        /// The core settings, not a parameter, decide the catalog source. A trusted catalog with a
        /// valid signing time ends up parsed and an untrusted one throws. A catalog with no signing
        /// time only logs an error and returns without extracting or parsing, so the caller sees no
        /// exception in that case.
        /// </summary>
        private async Task ProcessCatalog(CancellationToken cancellationToken)
        {
            var settings = _coreSettingsService.GetCoreSettings();

            // A non-blank LocalSdp replaces the whole download path: no download, signature check,
            // registry write or Extract call happens, only ParseAsync.
            if (!string.IsNullOrWhiteSpace(settings.LocalSdp))
            {
                _baseBackgroundServiceLogger.LogWarning($"Using local SDP override: {settings.LocalSdp}");
                using (_baseBackgroundServiceLogger.StartPerfTimer("Parsing the local SDP catalog...", 0,
                           true, true, true))
                {
                    await _velverenCatalogService.ParseAsync(cancellationToken).ConfigureAwait(false);
                }

                return;
            }

            // Download the Catalog
            await _velverenCatalogService.DownloadAsync().ConfigureAwait(false);

            // SigningTime is read after DownloadAsync. When it has no value, none of the trust
            // checks below run and the method falls through to the error log at the end.
            if (_velverenCatalogService.SigningTime.HasValue)
            {
                var localTime = DateTime.Now;
                // Age only picks the log level and never blocks processing. A catalog signed 5
                // days before DateTime.Now gives TotalDays 5 > 4 and a warning, while one signed
                // exactly 4.0 days before is logged as information.
                if (localTime.Subtract(_velverenCatalogService.SigningTime.Value).TotalDays > 4)
                {
                    _baseBackgroundServiceLogger.LogWarning($@"Catalog has been signed on: {_velverenCatalogService.SigningTime} UTC");
                }
                else
                {
                    _baseBackgroundServiceLogger.LogInformation($@"Catalog signing time: {_velverenCatalogService.SigningTime} UTC");
                }
                
                // Both checks must pass before anything is extracted or parsed; if either fails,
                // control goes to the else branch, which throws.
                if (_velverenCatalogService.IsTrusted() && _velverenCatalogService.SignTimeIsValid())
                {
                    _baseBackgroundServiceLogger.LogInformation(@"The Catalog file is signed by RallaTix");

                    // Store Catalog Signing Time to Registry
                    if (_velverenCatalogService.SigningTime.HasValue)
                    {
                        // The "s" format with the invariant culture writes a sortable
                        // yyyy-MM-ddTHH:mm:ss string, so the stored text does not depend on
                        // regional settings. It is written before extraction, so it is stored even
                        // if Extract or ParseAsync later fails.
                        _registry.SetRegistryValue(CatalogSigningTimeRegKey,
                            _velverenCatalogService.SigningTime.Value.ToString(@"s",
                                System.Globalization.CultureInfo.InvariantCulture), RegistryBaseKey.LocalMachine);
                    }

                    _baseBackgroundServiceLogger.LogInformation(@"Extracting Catalog and preparing to parse, please wait...");
                    // Extract is called before ParseAsync on this path, while the local SDP path
                    // above parses without calling it.
                    _velverenCatalogService.Extract();
                    using (_baseBackgroundServiceLogger.StartPerfTimer(@"Parsing the Catalog and preparing updates for synchronization...", 0,
                               true, true, true))
                    {
                        await _velverenCatalogService.ParseAsync(cancellationToken).ConfigureAwait(false);
                    }
                }
                else
                {
                    _baseBackgroundServiceLogger.LogError("The Catalog file is not trusted or the signing time is not valid. " +
                             "Supported Products and Packages will not be processed.");
                    // The exception propagates out of ProcessCatalog after the error has already
                    // been logged, so whoever awaits this method sees the failure as well as the
                    // log entry.
                    throw new InvalidOperationException("The Catalog file is not trusted or the signing time is not valid. "+
                         @"Supported Products and Packages will not be processed.");
                }
            }
            else
            {
                // Unlike the untrusted case, this path returns normally without parsing anything.
                _baseBackgroundServiceLogger.LogError("Catalog signing time is not available.");
            }
        }

        /// <summary>
        /// Builds a new immutable list from newPackages and publishes it with Interlocked.Exchange.
        /// A reader that already holds the old list keeps an unchanging snapshot, and later readers
        /// see the whole new list, never a half-filled one. targetList is passed by ref so the
        /// caller's field itself is replaced; an empty sequence publishes an empty list.
        /// </summary>
        private static void UpdatePackages(IEnumerable<Package> newPackages, ref ImmutableList<Package> targetList)
        {
            // Create new immutable list with new content
            var newList = ImmutableList.CreateRange(newPackages);

            // Atomically replace the entire list
            Interlocked.Exchange(ref targetList, newList);
        }

        /// <summary>
        /// Same swap as UpdatePackages, applied to the DTO list.
        /// </summary>
        private static void UpdatePackageDtos(IEnumerable<PackageDto> newPackageDtos, ref ImmutableList<PackageDto> targetList)
        {
            // Create new immutable list with new content
            var newList = ImmutableList.CreateRange(newPackageDtos);

            // Atomically replace the entire list
            Interlocked.Exchange(ref targetList, newList);
        }

        /// <summary>
        /// SetItem returns a new dictionary in which tenantId maps to the new list, adding the key
        /// if absent or replacing its list if present. Other tenants' entries carry over unchanged,
        /// the dictionary read through targetDictionary is not modified, and only the reference is
        /// swapped.
        /// </summary>
        private static void UpdateTenantPackages(Guid tenantId, IEnumerable<Package> newPackages,
            ref ImmutableDictionary<Guid, ImmutableList<Package>> targetDictionary)
        {
            // Create new immutable list with new content
            var newList = ImmutableList.CreateRange(newPackages);

            // Create new dictionary with updated entry
            var newDictionary = targetDictionary.SetItem(tenantId, newList);

            // Atomically replace the entire dictionary
            Interlocked.Exchange(ref targetDictionary, newDictionary);
        }

        /// <summary>
        /// Runs the static overload once for each settings list that has a matching catalog list,
        /// mutating the SearchPattern objects held by the loaded settings in place, and then saves
        /// those settings. Each pass needs both sides to be non-empty; otherwise it is skipped.
        /// </summary>
        private void UpdateSettingsFromSupportedProducts()
        {
            var settings = _coreSettingsService.GetCoreSettings();

            using (_baseBackgroundServiceLogger.StartPerfTimer("Updating settings from supported products",
                       0,
                       true, true, true))
            {
                // Local update patterns are paired with the update catalog list under the Update
                // capability, with acceptIntuneInstallOnly false; installable patterns below
                // follow the same shape with Install.
                if (settings.UpdatableApplications.Any() && _supportedProductsService.SupportedProductsForUpdate.Any())
                {
                    UpdateSettingsFromSupportedProducts(settings.UpdatableApplications, _supportedProductsService.SupportedProductsForUpdate.ToList(),
                        Product.Capabilities.Update, false, _baseBackgroundServiceLogger);
                }

                if (settings.InstallableApplications.Any() && _supportedProductsService.SupportedProductsForInstallation.Any())
                {
                    UpdateSettingsFromSupportedProducts(settings.InstallableApplications, _supportedProductsService.SupportedProductsForInstallation.ToList(),
                        Product.Capabilities.Install, false, _baseBackgroundServiceLogger);
                }

                // Intune tenants get two separate passes, applications and then updates, both with
                // acceptIntuneInstallOnly true. A tenant whose authentication settings are not
                // properly configured is skipped in both.
                foreach (var tenant in settings.IntuneTenants)
                {
                    if (tenant.AuthenticationSettings.IsProperlyConfigured() &&
                        tenant.EnabledApplications.Any() && _supportedProductsService.SupportedProductsForIntuneApps.Any())
                    {
                        UpdateSettingsFromSupportedProducts(tenant.EnabledApplications,
                            _supportedProductsService.SupportedProductsForIntuneApps.ToList(),
                            Product.Capabilities.Install, true, _baseBackgroundServiceLogger);
                    }
                }

                foreach (var tenant in settings.IntuneTenants)
                {
                    if (tenant.AuthenticationSettings.IsProperlyConfigured() &&
                        tenant.EnabledUpdates.Any() && _supportedProductsService.SupportedProductsForIntuneUpdates.Any())
                    {
                        UpdateSettingsFromSupportedProducts(tenant.EnabledUpdates,
                            _supportedProductsService.SupportedProductsForIntuneUpdates.ToList(),
                            Product.Capabilities.Update, true, _baseBackgroundServiceLogger);
                    }
                }

                // Saved unconditionally, even when every pass was skipped and nothing changed.
                _coreSettingsService.SaveCoreSettings(settings);
            }
        }

        /// <summary>
        /// For each settings pattern, walks vendors and then their products until it finds the
        /// first product that is not ignored for the capability and that the pattern matches, then
        /// copies the catalog data onto the pattern. Patterns with no match are left as they were.
        /// Some fields are always overwritten, some only when the settings already hold a value,
        /// and some only when the settings hold none, as noted below.
        /// </summary>
        private static void UpdateSettingsFromSupportedProducts(List<SearchPattern> productsInSettings, List<Vendor> supportedVendors,
            Product.Capabilities capability, bool acceptIntuneInstallOnly, VelverenLogger logger)
        {
            try
            {
                foreach (var settingsProduct in productsInSettings)
                {
                    // Despite its name, this flag is set to true once a catalog product matches;
                    // it is what makes the vendor loop stop after the product loop ends.
                    bool productNotFound = false;
                    foreach (var supportedVendor in supportedVendors)
                    {
                        foreach (var supportedProduct in supportedVendor.Products)
                        {
                            // This try covers one pattern/product pair, so a failure is logged and
                            // the loop moves on to the next catalog product instead of abandoning
                            // the remaining patterns.
                            try
                            {
                                // ShouldBeIgnored filters by capability; acceptIntuneInstallOnly
                                // is passed through and is true only for the Intune passes.
                                if (supportedProduct.ShouldBeIgnored(capability, acceptIntuneInstallOnly))
                                    continue;

                                if (!settingsProduct.MatchesProduct(supportedProduct))
                                    continue;

                                productNotFound = true;

                                // IDs are filled from the catalog only when either ProductId or
                                // VendorId is null or Guid.Empty; a pattern that already has both
                                // keeps them.
                                if ((settingsProduct.ProductId ?? Guid.Empty) == Guid.Empty ||
                                    (settingsProduct.VendorId ?? Guid.Empty) == Guid.Empty)
                                {
                                    settingsProduct.UpdateIdValues(supportedProduct);
                                }

                                // The name, include/exclude rules, SQL search values and the two
                                // skip flags always take the catalog values, discarding any
                                // settings edits to them.
                                settingsProduct.Product = supportedProduct.Name;
                                settingsProduct.Include = supportedProduct.IncludeRule;
                                settingsProduct.Exclude = supportedProduct.ExcludeRule;
                                settingsProduct.SqlSearchInclude = supportedProduct.SqlSearchInclude;
                                settingsProduct.SqlSearchExclude = supportedProduct.SqlSearchExclude;
                                settingsProduct.SqlSearchTarget = supportedProduct.SqlSearchTarget;
                                settingsProduct.SqlSearchVersionInclude = supportedProduct.SqlSearchVersionInclude;
                                settingsProduct.SkipRegistryKeyValidation = supportedProduct.SkipRegistryKeyValidation;
                                settingsProduct.SkipMsiCodeValidation = supportedProduct.SkipMsiCodeValidation;
                                // This and the following string fields are replaced only when the
                                // settings value is non-empty. An empty or null settings value
                                // stays as it is, whatever the catalog holds.
                                if (!string.IsNullOrEmpty(settingsProduct.KillProcessList))
                                {
                                    settingsProduct.KillProcessList = supportedProduct.KillProcessList;
                                }

                                if (!string.IsNullOrEmpty(settingsProduct.SkipProcessList))
                                {
                                    settingsProduct.SkipProcessList = supportedProduct.SkipProcessList;
                                }

                                if (!string.IsNullOrEmpty(settingsProduct.LoggingSwitch))
                                {
                                    settingsProduct.LoggingSwitch = supportedProduct.LoggingSwitch;
                                }

                                if (!string.IsNullOrEmpty(settingsProduct.RecommendedPreScriptPath))
                                {
                                    settingsProduct.RecommendedPreScriptPath =
                                        supportedProduct.RecommendedPreScriptPath;
                                }

                                if (!string.IsNullOrEmpty(settingsProduct.RecommendedPostScriptPath))
                                {
                                    settingsProduct.RecommendedPostScriptPath =
                                        supportedProduct.RecommendedPostScriptPath;
                                }

                                if (!string.IsNullOrEmpty(settingsProduct.RequiredPreScriptPath))
                                {
                                    settingsProduct.RequiredPreScriptPath = supportedProduct.RequiredPreScriptPath;
                                }

                                if (!string.IsNullOrEmpty(settingsProduct.RequiredPostScriptPath))
                                {
                                    settingsProduct.RequiredPostScriptPath = supportedProduct.RequiredPostScriptPath;
                                }

                                if (!string.IsNullOrEmpty(settingsProduct.RequiredPostScriptPath))
                                {
                                    settingsProduct.RequiredPostScriptPath = supportedProduct.RequiredPostScriptPath;
                                }

                                // The actions are replaced wholesale only when the pattern already
                                // has at least one; an empty list stays empty.
                                if (settingsProduct.SelfUpdaterActions.Count > 0)
                                {
                                    settingsProduct.SelfUpdaterActions.Clear();
                                    settingsProduct.SelfUpdaterActions.AddRange(supportedProduct.SelfUpdaterActions);
                                }

                                // Headers, and registry-key detection below, are cleared first and
                                // then refilled, so the result mirrors the catalog exactly,
                                // including becoming empty when the catalog has none.
                                settingsProduct.AdditionalDownloadHeaders.Clear();
                                if (supportedProduct.AdditionalDownloadHeaders.Any())
                                {
                                    foreach (var header in supportedProduct.AdditionalDownloadHeaders)
                                    {
                                        settingsProduct.AdditionalDownloadHeaders.Add(header.Key, header.Value);
                                    }
                                }

                                settingsProduct.RegKeyDetection.Clear();
                                if (supportedProduct.RegKeyDetection.Any())
                                {
                                    settingsProduct.RegKeyDetection.AddRange(supportedProduct.RegKeyDetection);
                                }

                                // Return codes work the other way round: they are copied only into
                                // a pattern that has none, so codes already in settings are kept
                                // and never merged with the catalog's.
                                if (supportedProduct.ReturnCodes.Any() && !settingsProduct.ReturnCodes.Any())
                                {
                                    foreach (var item in supportedProduct.ReturnCodes)
                                    {
                                        settingsProduct.ReturnCodes.Add(item);
                                    }
                                }

                                // RunAs32On64 is always overwritten, while ShortcutFileName
                                // follows the non-empty-only rule used above.
                                settingsProduct.RunAs32On64 = supportedProduct.RunAs32On64;
                                if (!string.IsNullOrEmpty(settingsProduct.ShortcutFileName))
                                {
                                    settingsProduct.ShortcutFileName =
                                        supportedProduct.ShortcutFileName;
                                }

                                // The comparison is ordinal, so a difference in case alone counts
                                // as a change and is logged and overwritten; equal values produce
                                // no log line.
                                if (!string.Equals(
                                        settingsProduct.SilentUninstallArg,
                                        supportedProduct.SilentUninstallArgument,
                                        StringComparison.Ordinal))
                                {
                                    logger.LogInformation(
                                        $"Updating SilentUninstallArgument for product '{settingsProduct.Product}' " +
                                        $"from '{settingsProduct.SilentUninstallArg}' to the catalog value " +
                                        $"'{supportedProduct.SilentUninstallArgument}'");
                                    settingsProduct.SilentUninstallArg = supportedProduct.SilentUninstallArgument;
                                }

                                if (!string.Equals(
                                        settingsProduct.EnforcedUninstallArgument,
                                        supportedProduct.EnforcedUninstallArgument,
                                        StringComparison.Ordinal))
                                {
                                    logger.LogInformation(
                                        $"Updating EnforcedUninstallArgument for product '{settingsProduct.Product}' " +
                                        $"from '{settingsProduct.EnforcedUninstallArgument}' to the catalog value " +
                                        $"'{supportedProduct.EnforcedUninstallArgument}'");
                                    settingsProduct.EnforcedUninstallArgument =
                                        supportedProduct.EnforcedUninstallArgument;
                                }

                                // The uninstall flags, and later RandomByteCount, SystemComponent
                                // and RegexAppToSearch, are always taken from the catalog.
                                settingsProduct.UninstallUseMainFile = supportedProduct.UninstallUseMainFile;
                                settingsProduct.UseUninstallString = supportedProduct.UseUninstallString;

                                // ClampInstallationBehavior receives the catalog behavior and the
                                // current setting. When its result differs from the setting, the
                                // setting is corrected and the change is logged.
                                var clampedBehavior = Product.ClampInstallationBehavior(
                                    supportedProduct.InstallationBehavior,
                                    settingsProduct.AppInstallBehavior);
                                if (clampedBehavior != settingsProduct.AppInstallBehavior)
                                {
                                    logger.LogInformation(
                                        $"Correcting install context for product '{settingsProduct.Product}' " +
                                        $"from '{settingsProduct.AppInstallBehavior}' to '{clampedBehavior}' to match the catalog capability " +
                                        $"'{supportedProduct.InstallationBehavior}'");
                                    settingsProduct.AppInstallBehavior = clampedBehavior;
                                }

                                // A System install context also forces the logon requirement to
                                // LoggedOnOrOff and allows user interaction, whatever the settings
                                // held before.
                                if (clampedBehavior == ScriptRunnerEnums.InstallationBehavior.System)
                                {
                                    settingsProduct.ConfigMgrAppLogonRequirement = LogonRequirement.LoggedOnOrOff;
                                    settingsProduct.ConfigMgrAllowUserInteraction = true;
                                }

                                // Merging needs at least one entry on both sides. The result is a
                                // clone of the catalog's first entry carrying the settings' custom
                                // localized name, description and icon. It becomes the only entry,
                                // so any further settings entries are dropped.
                                if (supportedProduct.DisplayInfoCollection?.Count > 0
                                    && settingsProduct.DisplayInfoCollection?.Count > 0)
                                {
                                    var merged = supportedProduct.DisplayInfoCollection[0].Clone();
                                    merged.CustomLocalizedDescription = settingsProduct.DisplayInfoCollection[0].CustomLocalizedDescription;
                                    merged.CustomLocalizedIcon = settingsProduct.DisplayInfoCollection[0].CustomLocalizedIcon;
                                    merged.CustomLocalizedName = settingsProduct.DisplayInfoCollection[0].CustomLocalizedName;
                                    settingsProduct.DisplayInfoCollection.Clear();
                                    settingsProduct.DisplayInfoCollection.Add(merged);
                                }
                                else
                                {
                                    logger.LogDebug(
                                        $"Skipping DisplayInfoCollection merge for product '{settingsProduct.Product}': " +
                                        $"supportedProduct has {supportedProduct.DisplayInfoCollection?.Count ?? 0} entries, " +
                                        $"settingsProduct has {settingsProduct.DisplayInfoCollection?.Count ?? 0} entries");
                                }

                                settingsProduct.RandomByteCount = supportedProduct.RandomByteCount;
                                settingsProduct.SystemComponent = supportedProduct.SystemComponent;
                                settingsProduct.RegexAppToSearch = supportedProduct.RegexAppToSearch;

                                // Architecture handling runs only when the catalog defines
                                // ApplicableArchitectures; otherwise the settings value is left as
                                // it is. Three cases follow, chosen by which catalog values differ
                                // from None.
                                if (supportedProduct.ApplicableArchitectures is { } supportedArch)
                                {
                                    var hasCustomerArchRequirement = settingsProduct
                                                                      .ApplicableArchitectures is { } customerArch
                                                                  && customerArch.IsConfigured();
                                    var catalogPublishesDefined = supportedArch
                                                                      .DefinedApplicableArchitectures
                                                                  != ApplicationRequirementArchitecture.None;
                                    var catalogRequiresNarrowing = supportedArch.RequirementArchitecture
                                                                   != ApplicationRequirementArchitecture.None;

                                    // When the catalog defines both values, a configured customer architecture
                                    // requirement is kept; catalog values only fill in what the customer hasn't set.
                                    if (catalogRequiresNarrowing && catalogPublishesDefined)
                                    {
                                        // With no configured customer requirement, the settings
                                        // take a Clone of the whole catalog object.
                                        if (!hasCustomerArchRequirement)
                                        {
                                            logger.LogDebug(
                                                $"Applying catalog ApplicableArchitectures '{supportedArch.DefinedApplicableArchitectures}' " +
                                                $"(RequirementArchitecture '{supportedArch.RequirementArchitecture}') to product '{settingsProduct.Product}' " +
                                                $"with no customer architecture requirement");
                                            settingsProduct.ApplicableArchitectures = supportedArch.Clone();
                                        }
                                        else if (settingsProduct.ApplicableArchitectures!.SupportedArchitectures == ApplicationRequirementArchitecture.None)
                                        {
                                            // A configured customer object whose
                                            // SupportedArchitectures is still None gets only that
                                            // field filled from the catalog's defined
                                            // architectures; any other customer value is kept.
                                            settingsProduct.ApplicableArchitectures.SupportedArchitectures =
                                                supportedArch.DefinedApplicableArchitectures;
                                        }
                                        else
                                        {
                                            logger.LogDebug(
                                                $"Keeping customer architecture requirement '{settingsProduct.ApplicableArchitectures.SupportedArchitectures}' " +
                                                $"for product '{settingsProduct.Product}' (catalog ApplicableArchitectures '{supportedArch.DefinedApplicableArchitectures}')");
                                        }
                                    }
                                    else if (catalogRequiresNarrowing)
                                    {
                                        // When the catalog sets only RequirementArchitecture, that
                                        // value overrides the customer's SupportedArchitectures,
                                        // even one the customer had configured. The existing
                                        // object is edited, or a new one is created if the
                                        // settings had none.
                                        if (settingsProduct.ApplicableArchitectures is { } editable)
                                        {
                                            editable.SupportedArchitectures = supportedProduct.ApplicableArchitectures.RequirementArchitecture;
                                        }
                                        else
                                        {
                                            settingsProduct.ApplicableArchitectures =
                                                new ApplicableArchitectures
                                                {
                                                    SupportedArchitectures =
                                                        supportedProduct.ApplicableArchitectures.RequirementArchitecture
                                                };
                                        }
                                    }
                                    else if (settingsProduct.ApplicableArchitectures is { } existingArch
                                             && !existingArch.IsConfigured()
                                             && supportedProduct.ApplicableArchitectures is { }
                                             && supportedProduct.ApplicableArchitectures.DefinedApplicableArchitectures !=
                                             ApplicationRequirementArchitecture.None)
                                    {
                                        // With no catalog requirement, an existing but
                                        // unconfigured settings object is replaced by the catalog
                                        // object itself, not a Clone as in the first case,
                                        // provided the catalog defines architectures. A null
                                        // settings value stays null.
                                        settingsProduct.ApplicableArchitectures =
                                            supportedProduct.ApplicableArchitectures;
                                    }
                                }

                                // After a successful match we should exit from the loop.
                                break;
                            }
                            catch (Exception e)
                            {
                                // Logs both sides' names and IDs, plus the counts and null states
                                // that the merge and architecture steps depend on. Because the
                                // break above is skipped, the product loop continues, and another
                                // catalog product may still match and be applied to the same
                                // pattern.
                                logger.LogException("while updating a product information in Settings from supportedProducts file. " +
                                                    $"SettingsProduct='{settingsProduct?.Product}' (ProductId={settingsProduct?.ProductId}), " +
                                                    $"SupportedProduct='{supportedProduct?.Name}' (ProductId={supportedProduct?.ProductId}), " +
                                                    $"settingsProduct.DisplayInfoCollection.Count={settingsProduct?.DisplayInfoCollection?.Count}, " +
                                                    $"supportedProduct.DisplayInfoCollection.Count={supportedProduct?.DisplayInfoCollection?.Count}, " +
                                                    $"settingsProduct.ApplicableArchitectures is null={settingsProduct?.ApplicableArchitectures == null}, " +
                                                    $"supportedProduct.ApplicableArchitectures is null={supportedProduct?.ApplicableArchitectures == null}", e);
                            }
                        }

                        // Ends the vendor loop once a match has been flagged, even if applying it
                        // threw, so a pattern takes data from at most one vendor.
                        if (productNotFound)
                        {
                            // After a successful match we should exit from the loop.
                            break;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Reached when something outside the per-pair try fails; the remaining settings
                // patterns are then not processed.
                logger.LogException("while updating Settings with information from the SupportedProducts file", e);
            }
        }

        /// <summary>
        /// Determines if catalog processing should be triggered based on file timestamp changes.
        /// Used to detect when we need to reprocess packages due to file modifications.
        /// </summary>
        private bool HasPendingChanges()
        {
            // Returns true on the first reason found, so the checks run only up to that point.
            try
            {
                // Always reprocess if any file has pending changes (timestamps only)
                var timestampSnapshot = _timestamps.Values.ToList();
                // Iterates a list copy of the values rather than the live collection; a single
                // file with HasChanged is enough to return true.
                foreach (var timestamp in timestampSnapshot)
                {
                    if (timestamp.HasChanged)
                    {
                        _baseBackgroundServiceLogger.LogDebug($"Pending change detected: {timestamp.FileName}");
                        return true;
                    }
                }

                // Also check if the active catalog contains files not yet processed:
                // active files absent from _timestamps or with UsedLast == false force reprocessing.
                foreach (var hash in _hashFilter)
                {
                    // An active hash with no timestamp entry, or one whose entry was not used in
                    // the last run, counts as unprocessed. With an empty _hashFilter and no
                    // changed timestamp, the method returns false.
                    if (!_timestamps.TryGetValue(hash, out var ts) || !ts.UsedLast)
                    {
                        _baseBackgroundServiceLogger.LogInformation(
                            $"Active file '{hash}' not yet processed — catalog switch detected, processing required");
                        return true;
                    }
                }

                // Reached only when no timestamp has changed and every active hash was used last
                // time.
                return false;
            }
            catch (Exception e)
            {
                _baseBackgroundServiceLogger.LogException("while checking for pending changes", e);
                // On error this returns false, so a failed check does not by itself start
                // processing; NeedsSettingsBasedRefresh takes the opposite default.
                return false;
            }
        }

        /// <summary>
        /// Compares the last-processed settings snapshots against current settings to determine
        /// whether a re-processing cycle is needed (e.g. tenant added/removed, apps enabled/disabled, products changed).
        /// </summary>
        private bool NeedsSettingsBasedRefresh()
        {
            try
            {
                var settings = _coreSettingsService.GetCoreSettings();

                // If no snapshot exists (first run), always process
                if (_lastProcessedWsusSettings.Count == 0 && _lastProcessedConfigMgrSettings.Count == 0
                    && _lastProcessedIntuneAppSettings.Count == 0 && _lastProcessedIntuneUpdateSettings.Count == 0)
                {
                    // With all four snapshots empty there is nothing to compare, so the answer
                    // depends only on whether any product is eligible: at least one pattern not
                    // excluded from auto-enroll, either in the local lists or in any tenant. This
                    // check looks at every tenant, while the comparisons below consider only
                    // properly configured ones.
                    var hasLocalProducts = settings.UpdatableApplications.Any(sp => !sp.ExcludedFromAutoEnroll)
                                          || settings.InstallableApplications.Any(sp => !sp.ExcludedFromAutoEnroll);
                    var hasIntuneProducts = settings.IntuneTenants.Any(t =>
                        t.EnabledApplications.Any(sp => !sp.ExcludedFromAutoEnroll) ||
                        t.EnabledUpdates.Any(sp => !sp.ExcludedFromAutoEnroll));

                    if (hasLocalProducts || hasIntuneProducts)
                    {
                        _baseBackgroundServiceLogger.LogInformation("No previous processing snapshot — refresh needed");
                        return true;
                    }

                    // No eligible product and no snapshot means no refresh; this state is
                    // re-evaluated on each call for as long as all snapshots stay empty.
                    return false;
                }

                // Compare WSUS settings snapshot
                if (ListNeedsRefresh("WSUS", _lastProcessedWsusSettings,
                        settings.UpdatableApplications.Where(sp => !sp.ExcludedFromAutoEnroll)))
                    return true;

                // Compare ConfigMgr settings snapshot
                if (ListNeedsRefresh("ConfigMgr", _lastProcessedConfigMgrSettings,
                        settings.InstallableApplications.Where(sp => !sp.ExcludedFromAutoEnroll)))
                    return true;

                // Compare Intune tenant settings snapshots
                foreach (var tenant in settings.IntuneTenants.Where(t => t.AuthenticationSettings.IsProperlyConfigured()))
                {
                    // Each tenant list is compared only when its publishing flag is on, so a
                    // disabled list never triggers a refresh.
                    if (tenant.EnableApplicationsPublishing)
                    {
                        // A tenant with no stored snapshot is compared against an empty
                        // collection, so a newly added tenant is still checked by ListNeedsRefresh
                        // rather than skipped.
                        _lastProcessedIntuneAppSettings.TryGetValue(tenant.Id, out var lastApps);
                        if (ListNeedsRefresh($"Intune apps for tenant {tenant.Id}", lastApps ?? [],
                                tenant.EnabledApplications.Where(sp => !sp.ExcludedFromAutoEnroll)))
                            return true;
                    }

                    if (tenant.EnableUpdatesPublishing)
                    {
                        _lastProcessedIntuneUpdateSettings.TryGetValue(tenant.Id, out var lastUpdates);
                        if (ListNeedsRefresh($"Intune updates for tenant {tenant.Id}", lastUpdates ?? [],
                                tenant.EnabledUpdates.Where(sp => !sp.ExcludedFromAutoEnroll)))
                            return true;
                    }
                }

                // Reached only when the WSUS list, the ConfigMgr list and every enabled tenant
                // list compare as unchanged.
                return false;
            }
            catch (Exception e)
            {
                _baseBackgroundServiceLogger.LogException("while checking for settings-based refresh needs", e);
                _baseBackgroundServiceLogger.LogWarning("Error during settings check - assuming refresh needed");
                // Failure is treated as needing a refresh, so an error while reading or comparing
                // settings causes another processing cycle rather than skipping one.
                return true;
            }
        }
    }
}
