/*
 * Applies saved search patterns to a catalog of vendors and their products: it marks which
 * products match, enables them and copies pattern settings onto them.
 * ApplySearchPatternsToProductsAsync first indexes the patterns three ways: by (VendorId,
 * ProductId), by ProductId alone for product-level rows, and into a name-only list. It then walks
 * every product of every vendor. For each product, FindMatchingPattern picks at most one
 * product-level pattern, ApplySearchPatternToProduct copies that pattern's settings onto the
 * product, and ApplyConfigurationPatterns rebuilds the product's extra configurations from the
 * configuration-level rows. Both paths share ApplyPatternToRightClickOptions, which reads the
 * product's installation behaviour, so the product must be updated before its configurations.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using PelbeFen;
using TordeNia;
using velveren.Logger.Extensions;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;

namespace AlroRex.Services
{
    /// <summary>
    /// Service for applying search patterns to products during vendor loading.
    /// </summary>
    public class ProductMatchingService : IProductMatchingService
    {
        /// <summary>
        /// Named logger created once in the constructor; every method here writes its debug, info
        /// or warning lines through it.
        /// </summary>
        private readonly velveren.Logger.VelverenLogger _logger;

        /// <summary>
        /// Throws ArgumentNullException when no factory is given, so _logger is set on every
        /// constructed instance.
        /// </summary>
        public ProductMatchingService(ILoggerFactory loggerFactory)
        {
            if (loggerFactory == null)
                throw new ArgumentNullException(nameof(loggerFactory));

            _logger = loggerFactory.CreateInstance("ProductMatchingService");
        }

        /// <summary>
        /// Changes the given products and patterns in place and returns the names of matched
        /// products whose root or any configuration is enabled. The work runs synchronously, so the
        /// task is already complete when returned. A null productCoexistenceData leaves every
        /// product's Coexists false. When allowArmSupport is false, ARM-only products are skipped
        /// before matching, so they are never selected or given configurations.
        /// </summary>
        public Task<IList<string>> ApplySearchPatternsToProductsAsync(
            IList<Vendor> vendors,
            IList<SearchPattern> searchPatterns,
            bool allowArmSupport = true,
            IDictionary<string, bool> productCoexistenceData = null)
        {
            // Only the two lists are checked; each vendor and its Products collection are
            // enumerated without further null checks.
            if (vendors == null)
                throw new ArgumentNullException(nameof(vendors));
            if (searchPatterns == null)
                throw new ArgumentNullException(nameof(searchPatterns));

            _logger.LogInformation($"Starting product matching. Vendors: {vendors.Count}, SearchPatterns: {searchPatterns.Count}, AllowARM: {allowArmSupport}");

            // Filled in vendor order, then product order; names are not deduplicated, so two
            // matched products with the same name both appear.
            var selectedProducts = new List<string>();

            // Products that have been fully matched (pattern or configurations applied).
            var matchedProductIds = new HashSet<Guid?>();

            // ProductIds of patterns that have already been applied to a product, so the same
            // pattern is not applied to a second product.
            var matchedByProductConfigIds = new HashSet<Guid?>();

            // (VendorId, ProductId) -> all patterns for that product, both product-level
            // (ConfigId is null) and configuration-level (ConfigId has a value).
            var patternsById = new Dictionary<(Guid VendorId, Guid ProductId), List<SearchPattern>>();

            // ProductId lookup for product-level patterns, plus the patterns lacking a VendorId or ProductId
            // that can only be matched by name.
            var patternByProductId = new Dictionary<Guid, SearchPattern>();
            // Receives every pattern that lacks a VendorId or a ProductId, whether it is
            // product-level or configuration-level.
            var nameOnlyPatterns = new List<SearchPattern>();

            // One pass builds all three indexes. A pattern with both IDs and a null ConfigId lands
            // in patternsById and patternByProductId; one with only a ProductId and a null
            // ConfigId lands in patternByProductId and nameOnlyPatterns.
            foreach (var pattern in searchPatterns)
            {
                // Only ConfigId-null rows can match a product by ProductId alone.
                if (pattern.ProductId != null && pattern.ConfigId == null && !patternByProductId.ContainsKey(pattern.ProductId.Value))
                {
                    // The ContainsKey guard keeps the first product-level pattern seen for a
                    // ProductId. Later ones with the same ProductId, even under another VendorId,
                    // can only be reached through patternsById.
                    patternByProductId[pattern.ProductId.Value] = pattern;
                }

                // Patterns keep their input order within each key's list, and that order decides
                // which product-level row FindMatchingPattern takes first.
                if (pattern.VendorId != null && pattern.ProductId != null)
                {
                    var key = (pattern.VendorId.Value, pattern.ProductId.Value);
                    if (!patternsById.TryGetValue(key, out var list))
                    {
                        list = new List<SearchPattern>();
                        patternsById[key] = list;
                    }
                    list.Add(pattern);
                }
                else
                {
                    nameOnlyPatterns.Add(pattern);
                }
            }

            // The timer covers only the product loop, not the index building above; it stops when
            // the using block is left.
            using (_logger.StartPerfTimer("Matching SearchPatterns to Products"))
            {
                foreach (var vendor in vendors)
                {
                    foreach (Product product in vendor.Products)
                    {
                        // WinGet products are looked up in the coexistence data by ProductId only,
                        // while other products may also match through CatalogProductId. Keys are
                        // the Guid's default lowercase string form, for example
                        // 1a2b3c4d-0000-0000-0000-000000000000, and only a stored true sets
                        // Coexists.
                        bool isWinGetProduct = product is WinGetProduct;

                        // Set coexistence status from loaded fetch data
                        product.Coexists = productCoexistenceData != null &&
                            ((product.ProductId.HasValue && productCoexistenceData.TryGetValue(product.ProductId.ToString(), out var coexistsWithProduct) && coexistsWithProduct) ||
                             (!isWinGetProduct && product.CatalogProductId.HasValue && productCoexistenceData.TryGetValue(product.CatalogProductId.ToString(), out var coexistsWithCatalogProduct) && coexistsWithCatalogProduct));

                        // Coexists is set before this check, so a product skipped as a repeat
                        // still gets its flag. Products without a ProductId are never added to
                        // matchedProductIds, so they are never skipped here.
                        if (product.ProductId.HasValue && matchedProductIds.Contains(product.ProductId))
                        {
                            _logger.LogDebug($"Skipping already matched product: {product.Name} (ID: {product.ProductId})");
                            continue;
                        }

                        // Filter out ARM64-only products when ARM support is disabled
                        if (!allowArmSupport && product.IsArmOnly)
                        {
                            _logger.LogDebug($"Skipping ARM64-only product: {product.Name} (ARM support disabled)");
                            continue;
                        }

                        // matchedByProductConfigIds is passed in so that a pattern whose ProductId
                        // was already used for an earlier product is not handed out again.
                        SearchPattern matchedPattern = FindMatchingPattern(product, patternsById, patternByProductId, nameOnlyPatterns, matchedByProductConfigIds);

                        if (matchedPattern != null)
                        {
                            // Writes names back onto the shared pattern object, so a pattern that
                            // matches several products (a name-only one with no ProductId) ends up
                            // carrying the names of the last product it matched.
                            matchedPattern.Product = product.Name;
                            matchedPattern.Vendor = vendor.Name;

                            // When the pattern carries IDs that differ from the product's, update them to this product.
                            if (matchedPattern.ProductId != null && (matchedPattern.ProductId != product.ProductId || matchedPattern.VendorId != product.VendorId))
                            {
                                // Runs only for patterns that carry a ProductId but disagree with
                                // the product on ProductId or VendorId. This happens when a
                                // pattern is found by ProductId alone under another vendor, or by
                                // name.
                                matchedPattern.UpdateIdValues(product);
                            }

                            // Must run before ApplyConfigurationPatterns, because the shared
                            // right-click step reads product.InstallationBehavior, which this call
                            // may change.
                            ApplySearchPatternToProduct(product, matchedPattern, productCoexistenceData);
                            if (matchedPattern.ProductId != null)
                            {
                                // Recorded after UpdateIdValues, so the value stored is whatever
                                // ProductId the pattern holds after that call. Name-only patterns
                                // with a null ProductId are never recorded and can match any
                                // number of products.
                                matchedByProductConfigIds.Add(matchedPattern.ProductId);
                            }
                        }

                        // Configuration-level patterns are always applied, whether or not a product-level pattern matched.
                        ApplyConfigurationPatterns(product, patternsById);

                        // AdditionalConfigurations was just rebuilt, so a product counts as
                        // matched if it got a product-level pattern or at least one
                        // configuration-level pattern.
                        if (matchedPattern != null || product.AdditionalConfigurations.Any())
                        {
                            if (product.ProductId != null)
                            {
                                matchedProductIds.Add(product.ProductId);
                            }

                            // A product whose root is disabled is still selected when any one of
                            // its configurations is enabled.
                            if (product.Enabled || product.AdditionalConfigurations.Any(c => c.Enabled))
                            {
                                selectedProducts.Add(product.Name);
                                _logger.LogDebug($"Matched and enabled: {vendor.Name} / {product.Name}");
                            }
                            else
                            {
                                _logger.LogDebug($"Matched but not enabled: {vendor.Name} / {product.Name} (ExcludedFromAutoEnroll: {product.RightClickOptions.ExcludedFromAutoEnroll})");
                            }
                        }
                    }
                }
            }

            _logger.LogInformation($"Product matching complete. Matched: {matchedProductIds.Count}, Selected: {selectedProducts.Count}");

            // When nothing matched, the returned list is empty rather than null.
            return Task.FromResult<IList<string>>(selectedProducts);
        }

        /// <summary>
        /// Returns the first usable product-level pattern from three tiers, or null: exact
        /// (VendorId, ProductId), then ProductId alone, then the name-only list. matchedPatternIds
        /// holds ProductIds already consumed; a candidate whose ProductId is in it is passed over
        /// and the next tier is tried.
        /// </summary>
        private SearchPattern FindMatchingPattern(
            Product product,
            Dictionary<(Guid VendorId, Guid ProductId), List<SearchPattern>> patternsById,
            Dictionary<Guid, SearchPattern> patternByProductId,
            List<SearchPattern> nameOnlyPatterns,
            HashSet<Guid?> matchedPatternIds)
        {
            // 1. (VendorId, ProductId) -> ConfigId IS NULL pattern.
            if (product.VendorId.HasValue && product.ProductId.HasValue
                && patternsById.TryGetValue((product.VendorId.Value, product.ProductId.Value), out var exactPatterns))
            {
                // Only the first ConfigId-null row for this key is considered; if it is already
                // consumed, a second such row in the same list is not tried here.
                var configNullMatch = exactPatterns.FirstOrDefault(p => p.ConfigId == null);
                if (configNullMatch != null && !matchedPatternIds.Contains(configNullMatch.ProductId))
                {
                    return configNullMatch;
                }
            }

            // 2. ProductId-only lookup of ConfigId-null patterns.
            if (product.ProductId.HasValue && patternByProductId.TryGetValue(product.ProductId.Value, out var productIdMatch) && !matchedPatternIds.Contains(productIdMatch.ProductId))
            {
                // The pattern returned here may be stored under a different VendorId; the caller
                // then rebinds it with UpdateIdValues.
                return productIdMatch;
            }

            // 3. Name+Vendor fallback
            foreach (var pattern in nameOnlyPatterns)
            {
                // Patterns without a ProductId bypass this check, so they stay available for any
                // number of products.
                if (pattern.ProductId != null && matchedPatternIds.Contains(pattern.ProductId))
                    continue;

                // The name-only list is tried in input order and the first MatchesProduct hit
                // wins; this tier does not look at ConfigId.
                if (pattern.MatchesProduct(product))
                {
                    return pattern;
                }
            }

            // Null tells the caller to skip the product-level apply; configuration rows are still
            // applied afterwards.
            return null;
        }

        /// <summary>
        /// Rebuilds product.AdditionalConfigurations from the configuration-level rows stored under
        /// the product's exact (VendorId, ProductId). Rows that could only be matched by name never
        /// become configurations.
        /// </summary>
        private void ApplyConfigurationPatterns(Product product, Dictionary<(Guid VendorId, Guid ProductId), List<SearchPattern>> patternsById)
        {
            // Always start clean, then re-add the current pattern snapshot so re-running doesn't accumulate duplicates.
            product.AdditionalConfigurations.Clear();

            // The clear above has already run, so a product lacking either ID ends up with no
            // configurations at all.
            if (!product.VendorId.HasValue || !product.ProductId.HasValue)
            {
                return;
            }

            if (!patternsById.TryGetValue((product.VendorId.Value, product.ProductId.Value), out var patterns))
            {
                return;
            }

            // ConfigId-null rows are product-level and are handled by FindMatchingPattern, so only
            // rows with a ConfigId become configurations, one per row, in list order.
            var configPatterns = patterns.Where(p => p.ConfigId.HasValue).ToList();
            _logger.LogDebug($"ApplyConfigurationPatterns: product='{product.Name}' ({product.ProductId:D}) found {configPatterns.Count} configuration pattern(s): " + string.Join(", ", configPatterns.Select(p => $"[configId={p.ConfigId:D} ConfigurationName='{p.ConfigurationName}' CustomName='{p.CustomName}' Product='{p.Product}']")));

            foreach (var pattern in configPatterns)
            {
                ApplyPatternToConfiguration(product, pattern);
            }
        }

        /// <summary>
        /// Copies a product-level pattern onto the product. Most fields are overwritten
        /// unconditionally. Registry detection, self-updater actions, script paths, process lists,
        /// the shortcut name and the enforced uninstall argument are replaced only when the pattern
        /// has a non-empty value; otherwise the catalog value stays.
        /// </summary>
        private void ApplySearchPatternToProduct(Product product, SearchPattern pattern, IDictionary<string, bool> productCoexistenceData)
        {
            // Apply pattern to the main product
            product.Enabled = !pattern.ExcludedFromAutoEnroll;

            // Base Properties equivalent of packaging options. Set before the root options below,
            // so a per-user behaviour forces their interaction settings as for a configuration.
            if (pattern.SetInstallBehavior || pattern.AppInstallBehavior != ScriptRunnerEnums.InstallationBehavior.System)
            {
                // A pattern holding System without SetInstallBehavior leaves the product's current
                // behaviour untouched, so System on its own never overwrites it.
                product.InstallationBehavior = pattern.AppInstallBehavior;
            }

            // Apply pattern settings directly to the product (root level)
            ApplyPatternToRightClickOptions(product.RightClickOptions, pattern, product);

            // These scalar settings are copied even when the pattern's value is false, null or
            // empty.
            product.RunAs32On64 = pattern.RunAs32On64;

            product.UninstallUseMainFile = pattern.UninstallUseMainFile;
            product.UseUninstallString = pattern.UseUninstallString;
            product.SystemComponent = pattern.SystemComponent;

            product.SqlSearchInclude = pattern.SqlSearchInclude;
            product.SqlSearchExclude = pattern.SqlSearchExclude;
            product.SqlSearchVersionInclude = pattern.SqlSearchVersionInclude;
            product.SqlSearchTarget = pattern.SqlSearchTarget;

            product.SkipRegistryKeyValidation = pattern.SkipRegistryKeyValidation;
            product.SkipMsiCodeValidation = pattern.SkipMsiCodeValidation;

            // Replace registry detection entries on the product
            if (pattern.RegKeyDetection != null && pattern.RegKeyDetection.Any())
            {
                // The pattern's entries are added as they are, without cloning, so the product and
                // the pattern share the same detection objects.
                product.RegKeyDetection.Clear();
                product.RegKeyDetection.AddRange(pattern.RegKeyDetection);
            }

            // Applicable Architectures: keep the previous flags when the pattern defines none
            if (pattern.ApplicableArchitectures != null)
            {
                // Example: the product had flags 3 and the pattern's clone has 0, so the product
                // ends with 3. A pattern with 5 gives 5. A product with no prior architectures
                // falls back to 0.
                var oldFlags = product.ApplicableArchitectures?.DefinedApplicableArchitectures ?? 0;
                product.ApplicableArchitectures = pattern.ApplicableArchitectures.Clone();

                if (product.ApplicableArchitectures.DefinedApplicableArchitectures == 0)
                {
                    product.ApplicableArchitectures.DefinedApplicableArchitectures = oldFlags;
                }
            }

            // Merge DisplayInfo (custom localized Name, Description, Icon)
            if (pattern.DisplayInfoCollection != null && pattern.DisplayInfoCollection.Any() && product.DisplayInfoCollection != null && product.DisplayInfoCollection.Any())
            {
                // Only the first entry of each collection is used, and only these three custom
                // fields are copied; other entries and fields on the product stay as loaded.
                product.DisplayInfoCollection[0].CustomLocalizedDescription = pattern.DisplayInfoCollection[0].CustomLocalizedDescription;
                product.DisplayInfoCollection[0].CustomLocalizedIcon = pattern.DisplayInfoCollection[0].CustomLocalizedIcon;
                product.DisplayInfoCollection[0].CustomLocalizedName = pattern.DisplayInfoCollection[0].CustomLocalizedName;
            }

            // Merge SelfUpdater actions
            if (pattern.SelfUpdaterActions != null && pattern.SelfUpdaterActions.Any())
            {
                // Actions are cloned, so later edits to the product's actions do not change the
                // pattern.
                product.SelfUpdaterActions.Clear();
                product.SelfUpdaterActions.AddRange(pattern.SelfUpdaterActions.Select(a => a.Clone()));
            }

            // Check for special cases where we do not want to overwrite catalog defaults with empty search pattern values
            if (!string.IsNullOrEmpty(pattern.RecommendedPreScriptPath))
            {
                // An empty pattern path leaves both the product's path and argument untouched,
                // even if the pattern has an argument.
                product.RecommendedPreScriptPath = pattern.RecommendedPreScriptPath;

                if (!string.IsNullOrEmpty(pattern.RecommendedPreScriptArgument))
                {
                    // When the pattern has a path but no argument, the product keeps its existing
                    // argument and only a debug line notes it. The same rule holds for the three
                    // script pairs below.
                    product.RecommendedPreScriptArgument = pattern.RecommendedPreScriptArgument;
                }
                else if (!string.IsNullOrEmpty(product.RecommendedPreScriptArgument))
                {
                    // Keep native config arg because the user saved the Script Path, but the pattern has no argument.
                    _logger?.LogDebug($"Preserving catalog default RecommendedPreScriptArgument for '{product.VendorName}\\{product.Name}' (saved pattern value was empty).");
                }
            }

            // The skip-on-bad-exit flags are copied outside the path checks, so they apply even
            // when the path was not replaced.
            product.RecommendedPreScriptSkipOnBadExit = pattern.RecommendedPreScriptSkipOnBadExit;

            if (!string.IsNullOrEmpty(pattern.RecommendedPostScriptPath))
            {
                product.RecommendedPostScriptPath = pattern.RecommendedPostScriptPath;

                if (!string.IsNullOrEmpty(pattern.RecommendedPostScriptArgument))
                {
                    product.RecommendedPostScriptArgument = pattern.RecommendedPostScriptArgument;
                }
                else if (!string.IsNullOrEmpty(product.RecommendedPostScriptArgument))
                {
                    _logger?.LogDebug($"Preserving catalog default RecommendedPostScriptArgument for '{product.VendorName}\\{product.Name}' (saved pattern value was empty).");
                }
            }

            if (!string.IsNullOrEmpty(pattern.RequiredPreScriptPath))
            {
                product.RequiredPreScriptPath = pattern.RequiredPreScriptPath;

                if (!string.IsNullOrEmpty(pattern.RequiredPreScriptArgument))
                {
                    product.RequiredPreScriptArgument = pattern.RequiredPreScriptArgument;
                }
                else if (!string.IsNullOrEmpty(product.RequiredPreScriptArgument))
                {
                    _logger?.LogDebug($"Preserving catalog default RequiredPreScriptArgument for '{product.VendorName}\\{product.Name}' (saved pattern value was empty).");
                }
            }

            product.RequiredPreScriptSkipOnBadExit = pattern.RequiredPreScriptSkipOnBadExit;

            if (!string.IsNullOrEmpty(pattern.RequiredPostScriptPath))
            {
                product.RequiredPostScriptPath = pattern.RequiredPostScriptPath;

                if (!string.IsNullOrEmpty(pattern.RequiredPostScriptArgument))
                {
                    product.RequiredPostScriptArgument = pattern.RequiredPostScriptArgument;
                }
                else if (!string.IsNullOrEmpty(product.RequiredPostScriptArgument))
                {
                    _logger?.LogDebug($"Preserving catalog default RequiredPostScriptArgument for '{product.VendorName}\\{product.Name}' (saved pattern value was empty).");
                }
            }

            // The acceptance flags are copied as-is, whether or not the matching script path
            // changed.
            product.IsRecommendedPreScriptAccepted = pattern.IsRecommendedPreScriptAccepted;
            product.IsRecommendedPostScriptAccepted = pattern.IsRecommendedPostScriptAccepted;

            // Process lists follow the same rule: a non-empty pattern value replaces the product's
            // list, while an empty one leaves the catalog value and is only logged.
            if (!string.IsNullOrEmpty(pattern.KillProcessList))
            {
                product.KillProcessList = pattern.KillProcessList;
            }
            else if (!string.IsNullOrEmpty(product.KillProcessList))
            {
                _logger?.LogDebug($"Preserving catalog default KillProcessList for '{product.VendorName}\\{product.Name}' (saved pattern value was empty).");
            }

            if (!string.IsNullOrEmpty(pattern.SkipProcessList))
            {
                product.SkipProcessList = pattern.SkipProcessList;
            }
            else if (!string.IsNullOrEmpty(product.SkipProcessList))
            {
                _logger?.LogDebug($"Preserving catalog default SkipProcessList for '{product.VendorName}\\{product.Name}' (saved pattern value was empty).");
            }

            // An empty ShortcutFileName keeps the product's old name but still turns the
            // delete-shortcut option off, because that flag is set from the pattern alone.
            if (!string.IsNullOrEmpty(pattern.ShortcutFileName))
            {
                product.ShortcutFileName = pattern.ShortcutFileName;
            }

            // The "delete shortcut" option is on only when a shortcut filename is configured.
            product.RightClickOptions.IsDeleteShortCutEnabled = !string.IsNullOrEmpty(pattern.ShortcutFileName);
            // RegexAppToSearch is overwritten even when the pattern's value is empty.
            product.RegexAppToSearch = pattern.RegexAppToSearch;

            if (!string.IsNullOrEmpty(pattern.EnforcedUninstallArgument))
            {
                product.EnforcedUninstallArgument = pattern.EnforcedUninstallArgument;
            }
            else if (!string.IsNullOrEmpty(product.EnforcedUninstallArgument))
            {
                _logger?.LogDebug($"Preserving catalog EnforcedUninstallArgument for '{product.VendorName}\\{product.Name}' (saved pattern value was empty).");
            }

            // RandomByteCount is copied as-is. For the override set after it: a null pattern value
            // with two self-updater actions gives true, null with no actions gives null, and an
            // explicit false stays false even when actions exist.
            product.RandomByteCount = pattern.RandomByteCount;

            // The pattern's explicit value wins; otherwise any self-updater actions turn it on, else it stays unset.
            product.RightClickOptions.DisableSelfUpdaterOverride =
                pattern.DisableSelfUpdaterOverride
                ?? (pattern.SelfUpdaterActions?.Any() == true ? true : (bool?)null);
        }

        /// <summary>
        /// Applies SearchPattern fields onto a RightClickOptions target.
        /// Shared by the root product and every ProductConfiguration, which holds its own RightClickOptions.
        /// </summary>
        private void ApplyPatternToRightClickOptions(RightClickOptions target, SearchPattern pattern, Product product)
        {
            // === Behavior Flags ===
            target.AbortOnPreScriptFail = pattern.AbortOnPreScriptFail;
            target.AbortOnPreScriptFailUninstall = pattern.AbortOnPreScriptFailUninstall;
            target.RunPreScriptBeforeSkipOrKill = pattern.RunPreScriptBeforeSkipOrKill;
            target.RunPreScriptBeforeSkipOrKillUninstall = pattern.RunPreScriptBeforeSkipOrKillUninstall;

            // === Install & Command Line ===
            target.AdditionalArg = pattern.AdditionalArg;
            target.CommandLineOverride = pattern.CommandLineOverride;

            // Copying into new lists gives the target its own collections, so later edits do not
            // touch the pattern. The List constructor throws ArgumentNullException on a null
            // source, so these pattern collections must be non-null.
            target.AdditionalFiles = new List<string>(pattern.AdditionalFiles);
            target.AdditionalFolders = new List<string>(pattern.AdditionalFolders);
            // Nullable objects are cloned when present, and a null pattern value clears the
            // target's value.
            target.BlockingProcessManagementPolicy = pattern.BlockingProcessManagementPolicy?.Clone();
            target.CabTransformFile = pattern.CabTransformFile;
            target.TransformFile = pattern.TransformFile;

            target.CustomizedKillProcessList = pattern.CustomizedKillProcessList;
            target.CustomizedSkipProcessList = pattern.CustomizedSkipProcessList;

            target.CustomName = pattern.CustomName;

            // === ConfigMgr Specific ===
            target.EnableSccmAppRetention = pattern.EnableSccmAppRetention;
            target.SccmAppRetentionRange = pattern.SccmAppRetentionRange;
            target.SccmAppRetentionRemoveAdminCategories = pattern.SccmAppRetentionRemoveAdminCategories;
            target.SccmAppRetentionDeleteDeployments = pattern.SccmAppRetentionDeleteDeployments;
            target.SccmAppUpdateMode = pattern.SccmAppUpdateMode;
            target.SccmAppUpgradeDelay = pattern.SccmAppUpgradeDelay;

            // === Intune Specific ===
            target.EnforceIntuneAssignments = pattern.EnforceIntuneAssignments;
            target.EstimatedRuntime = pattern.EstimatedRuntime;
            // ExcludedFromAutoEnroll is also stored here; the main loop reads it from the
            // product's options when logging matched but disabled products.
            target.ExcludedFromAutoEnroll = pattern.ExcludedFromAutoEnroll;
            target.IntuneCategoryIDs = new List<string>(pattern.IntuneCategoryIDs);
            target.IntuneAppEspIDs = new List<string>(pattern.IntuneAppEspIDs);
            target.IntuneNamingConvention = pattern.IntuneNamingConvention;
            target.IntuneAppRoleScopeTagIds = new List<string>(pattern.IntuneAppRoleScopeTagIDs);

            // Like the other cloned objects, assignments are copied so that configurations built
            // from different patterns do not share instances.
            target.IntuneAssignments = pattern.IntuneAssignments?.Clone();

            target.IsFeatured = pattern.IsFeatured;
            target.MaxRuntime = pattern.MaxRuntime;
            target.MetaData = pattern.MetaData;

            target.PostCommand = pattern.PostCommand;
            target.PostCommandArgument = pattern.PostCommandArgument;

            target.PostCommandUninstall = pattern.PostCommandUninstall;
            target.PostCommandArgumentUninstall = pattern.PostCommandArgumentUninstall;

            target.PreCommand = pattern.PreCommand;
            target.PreCommandArgument = pattern.PreCommandArgument;

            target.PreCommandUninstall = pattern.PreCommandUninstall;
            target.PreCommandArgumentUninstall = pattern.PreCommandArgumentUninstall;

            target.PublishingOptionsOverride = pattern.PublishingOptionsOverride?.Clone();
            target.DistributionOverride = pattern.DistributionOverride?.Clone();

            target.SccmFolder = pattern.SccmFolder;

            target.SccmAdminCategories = new List<string>(pattern.SccmAdminCategories);
            target.SccmUserCategories = new List<string>(pattern.SccmUserCategories);

            target.SccmEnforceRoleScopeTags = pattern.SccmEnforceRoleScopeTags;
            target.SccmRoleScopeTagIDs = new List<string>(pattern.SccmAppRoleScopeTagIds);

            // Logging Options
            var logOptions = pattern.GetLoggingOptions();
            // When the pattern yields no logging options, the target keeps its current ones,
            // unlike the nullable settings above, which are overwritten with null.
            if (logOptions != null)
            {
                target.LoggingOptions = logOptions.Clone();
            }

            // === ConfigMgr Return Codes ===
            if (pattern.ReturnCodes != null && pattern.ReturnCodes.Any())
            {
                // Return codes are replaced with clones only when the pattern has some; a null or
                // empty pattern list leaves the target's codes in place.
                target.ReturnCodes.Clear();
                foreach (var rc in pattern.ReturnCodes)
                {
                    target.ReturnCodes.Add(rc.Clone());
                }
            }

            // === User Interaction / ConfigMgr Deployment Settings ===
            if (product.InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.User)
            {
                // This reads the product's behaviour, not the pattern's. A product set to User by
                // ApplySearchPatternToProduct therefore forces these three values on the root and
                // on every configuration built afterwards, overriding what each configuration's
                // own pattern says.
                target.ConfigMgrAllowUserInteraction = true;
                target.AppInstallBehavior = ScriptRunnerEnums.InstallationBehavior.User;
                target.ConfigMgrAppLogonRequirement = PelbeFen.Enums.LogonRequirement.OnlyLoggedOn;
            }
            else
            {
                // In every other case, all three values come straight from the pattern.
                target.ConfigMgrAllowUserInteraction = pattern.ConfigMgrAllowUserInteraction;
                target.AppInstallBehavior = pattern.AppInstallBehavior;
                target.ConfigMgrAppLogonRequirement = pattern.ConfigMgrAppLogonRequirement;
            }
            target.ConfigMgrAppProgramVisibility = pattern.ConfigMgrAppProgramVisibility;
            target.ConfigMgrAppRestartBehavior = pattern.ConfigMgrAppRestartBehavior;

            // EnableInstallBehavior mirrors SetInstallBehavior even when the product's behaviour
            // was not changed.
            target.EnableInstallBehavior = pattern.SetInstallBehavior;

            // The "delete shortcut" option is anchored to ShortcutFileName being set.
            target.IsDeleteShortCutEnabled = !string.IsNullOrEmpty(pattern.ShortcutFileName);

            // Same logic as ApplySearchPatternToProduct: the explicit value takes priority,
            // otherwise non-empty self-updater actions turn it on.
            target.DisableSelfUpdaterOverride =
                pattern.DisableSelfUpdaterOverride
                ?? (pattern.SelfUpdaterActions?.Any() == true ? true : (bool?)null);
        }

        /// <summary>
        /// Builds a ProductConfiguration from a configuration-level search pattern and adds it to the product.
        /// </summary>
        private void ApplyPatternToConfiguration(Product product, SearchPattern pattern)
        {
            // Repeats the ConfigId filter already applied in ApplyConfigurationPatterns, so the
            // Value reads below are always backed.
            if (pattern.ConfigId == null)
                return;

            // ConfigurationName identifies the row. Fallbacks:
            //   (a) Empty ConfigurationName: use CustomName.
            //   (b) Both empty: build a placeholder name from the product name and the start of the ConfigId,
            //       and log a warning.
            string effectiveName;
            if (!string.IsNullOrWhiteSpace(pattern.ConfigurationName))
            {
                // A name that is all whitespace counts as missing and moves on to the next
                // fallback.
                effectiveName = pattern.ConfigurationName;
            }
            else if (!string.IsNullOrWhiteSpace(pattern.CustomName))
            {
                effectiveName = pattern.CustomName;
                _logger?.LogDebug($"SearchPattern with ConfigId={pattern.ConfigId:D} for product '{pattern.Product}' has no ConfigurationName (saved before this field existed) - falling back to CustomName '{effectiveName}'. This self-heals to ConfigurationName on the next save.");
            }
            else
            {
                // Example: Product 'Foo' with ConfigId 1a2b3c4d-0000-0000-0000-000000000000 gives
                // 'Foo - Unnamed Configuration (1a2b3c4d)', using the first eight characters of
                // the D-format Guid.
                effectiveName = $"{pattern.Product} - Unnamed Configuration ({pattern.ConfigId.Value.ToString("D").Substring(0, 8)})";
                _logger?.LogWarning($"SearchPattern with ConfigId={pattern.ConfigId:D} for product '{pattern.Product}' persisted without a ConfigurationName or CustomName - reconstructing with placeholder name '{effectiveName}'. Rename this configuration to clear this warning.");
            }

            // The ConfigId becomes the configuration's identity. Enabled comes from
            // ConfigurationEnabled, which is separate from the product-level
            // ExcludedFromAutoEnroll.
            var configuration = new ProductConfiguration(pattern.ConfigId.Value, effectiveName)
            {
                Enabled = pattern.ConfigurationEnabled
            };

            // Passing the product lets a User install behaviour on the product override this
            // configuration's own interaction settings.
            ApplyPatternToRightClickOptions(configuration.RightClickOptions, pattern, product);

            // Display info entries are cloned only when the pattern has any; otherwise the
            // configuration keeps whatever its constructor gave it.
            if (pattern.DisplayInfoCollection?.Count > 0)
            {
                configuration.DisplayInfoCollection = pattern.DisplayInfoCollection
                    .Select(d => d.Clone()).ToList();
            }

            _logger?.LogDebug($"ApplyPatternToConfiguration: product='{product.Name}' configId={pattern.ConfigId:D} pattern.ConfigurationName='{pattern.ConfigurationName}' pattern.CustomName='{pattern.CustomName}' pattern.Product='{pattern.Product}' => configuration.Name='{configuration.Name}' configuration.RightClickOptions.CustomName='{configuration.RightClickOptions.CustomName}'");
            // The configuration is added only after all its settings are in place; the main loop
            // then checks these entries' Enabled flags to decide whether to select the product.
            product.AdditionalConfigurations.Add(configuration);
        }
    }
}
