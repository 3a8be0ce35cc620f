using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.Dtos;
using TordeNia;

namespace AlroRex.Services.ProductTree
{
    /// <summary>
    /// Indexed filter state for products. Contains HashSets of enabled product IDs,
    /// product IDs with configurations, and other indexed properties for fast filtering.
    /// </summary>
    public class ProductFilterIndex
    {
        private readonly HashSet<Guid> _enabledProducts = new HashSet<Guid>();
        private readonly HashSet<Guid> _disabledProducts = new HashSet<Guid>();
        private readonly HashSet<Guid> _pausedProducts = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasConfigurations = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasDependencies = new HashSet<Guid>();
        private readonly HashSet<Guid> _requiresManualDownload = new HashSet<Guid>();
        private readonly HashSet<Guid> _mcpDefaultEnabled = new HashSet<Guid>();
        private readonly HashSet<Guid> _coexists = new HashSet<Guid>();
        private readonly HashSet<Guid> _inPublicCatalog = new HashSet<Guid>();
        private readonly HashSet<Guid> _isExpired = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasMissingCloudContent = new HashSet<Guid>();
        private readonly HashSet<Guid> _msiProducts = new HashSet<Guid>();
        private readonly HashSet<Guid> _exeProducts = new HashSet<Guid>();
        private readonly HashSet<Guid> _mspProducts = new HashSet<Guid>();
        private readonly HashSet<Guid> _updateOnlyProducts = new HashSet<Guid>();
        private readonly HashSet<Guid> _installOnlyProducts = new HashSet<Guid>();
        private readonly HashSet<Guid> _updateAndInstallProducts = new HashSet<Guid>();
        private readonly HashSet<Guid> _systemContextProducts = new HashSet<Guid>();
        private readonly HashSet<Guid> _userContextProducts = new HashSet<Guid>();
        // RightClickOptions properties - products that have these properties populated
        private readonly HashSet<Guid> _hasCustomName = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasPreScript = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasPostScript = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasTransformFile = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasAdditionalArgs = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasCategories = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasConfigMgrSecurityScopes = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasIntuneRoleScopeTags = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasIntuneEsp = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasAssignments = new HashSet<Guid>();
        private readonly HashSet<Guid> _isPersonalized = new HashSet<Guid>();
        private readonly HashSet<Guid> _isFeatured = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasLoggingEnabled = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasBlockingProcessPolicy = new HashSet<Guid>();
        private readonly HashSet<Guid> _excludedFromAutoEnroll = new HashSet<Guid>();
        private readonly HashSet<Guid> _deletesShortcut = new HashSet<Guid>();
        private readonly HashSet<Guid> _disablesSelfUpdater = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasReturnCodes = new HashSet<Guid>();
        private readonly HashSet<Guid> _isMetadataOnly = new HashSet<Guid>();
        private readonly HashSet<Guid> _hasPredefinedScripts = new HashSet<Guid>();
        private readonly HashSet<Guid> _republishProducts = new HashSet<Guid>();
        private readonly HashSet<Guid> _publishNowProducts = new HashSet<Guid>();
        private readonly HashSet<Guid> _recreateDetectionProducts = new HashSet<Guid>();

        // All product IDs in the index (for quick count)
        private readonly HashSet<Guid> _allProductIds = new HashSet<Guid>();

        // Product language map (product ID -> language code)
        private readonly Dictionary<Guid, string> _productLanguages = new Dictionary<Guid, string>();

        // Unique identifier for this index
        public Guid Id { get; private set; }

        // Total count of products in the index
        public int ProductCount { get; private set; }

        /// <summary>
        /// Whether the index has been built (has at least one product)
        /// </summary>
        public bool IsBuilt => ProductCount > 0;

        /// <summary>
        /// Checks if a product is enabled
        /// </summary>
        public bool IsEnabled(Guid productId) => _enabledProducts.Contains(productId);

        /// <summary>
        /// Checks if a product is disabled
        /// </summary>
        public bool HasDisabled(Guid productId) => _disabledProducts.Contains(productId);

        /// <summary>
        /// Checks if a product is paused
        /// </summary>
        public bool IsPaused(Guid productId) => _pausedProducts.Contains(productId);

        /// <summary>
        /// Checks if product matches language filter.
        /// </summary>
        public bool MatchesLanguage(Guid productId, IReadOnlyCollection<string> selectedLanguages)
        {
            // If the product has no language entry, lang stays null, and the filter decides how a
            // null language matches the selection.
            _productLanguages.TryGetValue(productId, out var lang);
            return ProductLanguageFilter.Matches(lang, selectedLanguages);
        }

        /// <summary>
        /// Checks if a product is MSI
        /// </summary>
        public bool IsMsi(Guid productId) => _msiProducts.Contains(productId);

        /// <summary>
        /// Checks if a product is EXE
        /// </summary>
        public bool IsExe(Guid productId) => _exeProducts.Contains(productId);

        /// <summary>
        /// Checks if a product is MSP
        /// </summary>
        public bool IsMsp(Guid productId) => _mspProducts.Contains(productId);

        /// <summary>
        /// Checks if a product is update-only
        /// </summary>
        public bool IsUpdateOnly(Guid productId) => _updateOnlyProducts.Contains(productId);

        /// <summary>
        /// Checks if a product is install only type
        /// </summary>
        public bool IsInstallOnly(Guid productId) => _installOnlyProducts.Contains(productId);

        /// <summary>
        /// Checks if a product is update and install type
        /// </summary>
        public bool IsUpdateAndInstall(Guid productId) => _updateAndInstallProducts.Contains(productId);

        /// <summary>
        /// Checks if a product is system context
        /// </summary>
        public bool IsSystemContext(Guid productId) => _systemContextProducts.Contains(productId);

        /// <summary>
        /// Checks if a product is user context
        /// </summary>
        public bool IsUserContext(Guid productId) => _userContextProducts.Contains(productId);

        /// <summary>
        /// Checks if a product has additional configurations
        /// </summary>
        public bool HasConfigurations(Guid productId) => _hasConfigurations.Contains(productId);

        /// <summary>
        /// Checks if a product has additional software dependencies
        /// </summary>
        public bool HasDependencies(Guid productId) => _hasDependencies.Contains(productId);

        /// <summary>
        /// The filter getters below are plain membership checks. An id the index has never seen
        /// answers false to each of them.
        /// </summary>
        public bool RequiresManualDownload(Guid productId) => _requiresManualDownload.Contains(productId);

        public bool McpDefaultEnabled(Guid productId) => _mcpDefaultEnabled.Contains(productId);

        public bool Coexists(Guid productId) => _coexists.Contains(productId);

        public bool InPublicCatalog(Guid productId) => _inPublicCatalog.Contains(productId);

        public bool IsExpired(Guid productId) => _isExpired.Contains(productId);

        public bool HasMissingCloudContent(Guid productId) => _hasMissingCloudContent.Contains(productId);

        // RightClickOptions indexed properties
        /// <summary>
        /// Checks if a product has a custom name configured
        /// </summary>
        public bool HasCustomName(Guid productId) => _hasCustomName.Contains(productId);

        /// <summary>
        /// Checks if a product has a pre-update script configured
        /// </summary>
        public bool HasPreScript(Guid productId) => _hasPreScript.Contains(productId);

        /// <summary>
        /// Checks if a product has a post-update script configured
        /// </summary>
        public bool HasPostScript(Guid productId) => _hasPostScript.Contains(productId);

        /// <summary>
        /// Checks if a product has a transform file configured
        /// </summary>
        public bool HasTransformFile(Guid productId) => _hasTransformFile.Contains(productId);

        /// <summary>
        /// Checks if a product has additional arguments configured
        /// </summary>
        public bool HasAdditionalArgs(Guid productId) => _hasAdditionalArgs.Contains(productId);

        /// <summary>
        /// Checks if a product has categories configured (Admin or User)
        /// </summary>
        public bool HasCategories(Guid productId) => _hasCategories.Contains(productId);

        /// <summary>
        /// Checks if a product has assignments configured
        /// </summary>
        public bool HasAssignments(Guid productId) => _hasAssignments.Contains(productId);

        /// <summary>
        /// Checks if a product has customization/personalization applied
        /// </summary>
        public bool IsPersonalized(Guid productId) => _isPersonalized.Contains(productId);

        /// <summary>
        /// Checks if a product is marked as featured
        /// </summary>
        public bool IsFeatured(Guid productId) => _isFeatured.Contains(productId);

        /// <summary>
        /// Checks if a product has logging enabled
        /// </summary>
        public bool HasLoggingEnabled(Guid productId) => _hasLoggingEnabled.Contains(productId);

        public bool HasBlockingProcessPolicy(Guid productId) => _hasBlockingProcessPolicy.Contains(productId);

        public bool IsExcludedFromAutoEnroll(Guid productId) => _excludedFromAutoEnroll.Contains(productId);

        public bool DeletesShortcut(Guid productId) => _deletesShortcut.Contains(productId);

        public bool DisablesSelfUpdater(Guid productId) => _disablesSelfUpdater.Contains(productId);

        public bool HasReturnCodes(Guid productId) => _hasReturnCodes.Contains(productId);

        public bool HasConfigMgrSecurityScopes(Guid productId) => _hasConfigMgrSecurityScopes.Contains(productId);

        public bool HasIntuneRoleScopeTags(Guid productId) => _hasIntuneRoleScopeTags.Contains(productId);

        public bool HasIntuneEsp(Guid productId) => _hasIntuneEsp.Contains(productId);

        public bool IsMetadataOnly(Guid productId) => _isMetadataOnly.Contains(productId);

        public bool HasPredefinedScripts(Guid productId) => _hasPredefinedScripts.Contains(productId);

        public bool IsRepublish(Guid productId) => _republishProducts.Contains(productId);

        public bool IsPublishNow(Guid productId) => _publishNowProducts.Contains(productId);

        public bool IsRecreateDetection(Guid productId) => _recreateDetectionProducts.Contains(productId);

        // Computed properties for quick checks
        /// <summary>
        /// True if at least one product is enabled
        /// </summary>
        public bool AnyEnabled => _enabledProducts.Count > 0;

        /// <summary>
        /// True if at least one product is paused
        /// </summary>
        public bool AnyPaused => _pausedProducts.Count > 0;

        /// <summary>
        /// True if at least one product has additional configurations
        /// </summary>
        public bool AnyHasConfigurations => _hasConfigurations.Count > 0;

        /// <summary>
        /// True if at least one product has additional software dependencies
        /// </summary>
        public bool AnyHasDependencies => _hasDependencies.Count > 0;

        /// <summary>
        /// The Any* properties only check whether a set is non-empty. They say nothing about
        /// whether those products are enabled.
        /// </summary>
        public bool AnyRequiresManualDownload => _requiresManualDownload.Count > 0;

        public bool AnyMcpDefaultEnabled => _mcpDefaultEnabled.Count > 0;

        public bool AnyCoexists => _coexists.Count > 0;

        public bool AnyInPublicCatalog => _inPublicCatalog.Count > 0;

        public bool AnyIsExpired => _isExpired.Count > 0;

        public bool AnyHasMissingCloudContent => _hasMissingCloudContent.Count > 0;

        /// <summary>
        /// True if at least one product is MSI
        /// </summary>
        public bool AnyMsi => _msiProducts.Count > 0;

        /// <summary>
        /// True if at least one product is EXE
        /// </summary>
        public bool AnyExe => _exeProducts.Count > 0;

        /// <summary>
        /// True if at least one product is MSP
        /// </summary>
        public bool AnyMsp => _mspProducts.Count > 0;

        /// <summary>
        /// True if at least one product is update-only
        /// </summary>
        public bool AnyUpdateOnly => _updateOnlyProducts.Count > 0;

        /// <summary>
        /// True if at least one product is install only type
        /// </summary>
        public bool AnyInstallOnly => _installOnlyProducts.Count > 0;

        /// <summary>
        /// True if at least one product is update and install type
        /// </summary>
        public bool AnyUpdateAndInstall => _updateAndInstallProducts.Count > 0;

        /// <summary>
        /// True if at least one product is system context
        /// </summary>
        public bool AnySystemContext => _systemContextProducts.Count > 0;

        /// <summary>
        /// True if at least one product is user context
        /// </summary>
        public bool AnyUserContext => _userContextProducts.Count > 0;

        /// <summary>
        /// Gets the count of user context products
        /// </summary>
        public int UserContextCount => _userContextProducts.Count;

        // RightClickOptions indexed properties - "AnyXxx" variants
        public bool AnyHasCustomName => _hasCustomName.Count > 0;

        public bool AnyHasPreScript => _hasPreScript.Count > 0;

        public bool AnyHasPostScript => _hasPostScript.Count > 0;

        public bool AnyHasTransformFile => _hasTransformFile.Count > 0;

        public bool AnyHasAdditionalArgs => _hasAdditionalArgs.Count > 0;

        public bool AnyHasReturnCodes => _hasReturnCodes.Count > 0;

        public bool AnyHasCategories => _hasCategories.Count > 0;

        public bool AnyHasConfigMgrSecurityScopes => _hasConfigMgrSecurityScopes.Count > 0;

        public bool AnyHasIntuneRoleScopeTags => _hasIntuneRoleScopeTags.Count > 0;

        public bool AnyHasIntuneEsp => _hasIntuneEsp.Count > 0;

        public bool AnyHasAssignments => _hasAssignments.Count > 0;

        /// <summary>
        /// True if at least one product has republish scheduled
        /// </summary>
        public bool AnyRepublish => _republishProducts.Count > 0;

        /// <summary>
        /// True if at least one product has publish now scheduled
        /// </summary>
        public bool AnyPublishNow => _publishNowProducts.Count > 0;

        /// <summary>
        /// True if at least one product has recreate detection scheduled
        /// </summary>
        public bool AnyRecreateDetection => _recreateDetectionProducts.Count > 0;

        public bool AnyHasBlockingProcessPolicy => _hasBlockingProcessPolicy.Count > 0;

        public bool AnyHasLoggingEnabled => _hasLoggingEnabled.Count > 0;

        public bool AnyDeletesShortcut => _deletesShortcut.Count > 0;

        public bool AnyDisablesSelfUpdater => _disablesSelfUpdater.Count > 0;

        public bool AnyExcludedFromAutoEnroll => _excludedFromAutoEnroll.Count > 0;

        public bool AnyIsFeatured => _isFeatured.Count > 0;

        public bool AnyIsMetadataOnly => _isMetadataOnly.Count > 0;

        public bool AnyIsPersonalized => _isPersonalized.Count > 0;

        // --- Methods for building the index ---

        internal void AddEnabled(Guid productId)
        {
            // Adding to the enabled set does not touch the disabled set. Use UpdateEnabled when
            // both must stay consistent.
            _enabledProducts.Add(productId);
        }

        internal void RemoveEnabled(Guid productId)
        {
            // Removing an id that is not present is a no-op.
            _enabledProducts.Remove(productId);
        }

        internal void AddDisabled(Guid productId)
        {
            _disabledProducts.Add(productId);
        }

        internal void AddPaused(Guid productId)
        {
            _pausedProducts.Add(productId);
        }

        internal void AddHasConfigurations(Guid productId)
        {
            _hasConfigurations.Add(productId);
        }

        internal void AddHasDependencies(Guid productId)
        {
            _hasDependencies.Add(productId);
        }

        internal void AddRequiresManualDownload(Guid productId)
        {
            _requiresManualDownload.Add(productId);
        }

        internal void AddMcpDefaultEnabled(Guid productId)
        {
            _mcpDefaultEnabled.Add(productId);
        }

        internal void AddCoexists(Guid productId)
        {
            _coexists.Add(productId);
        }

        internal void AddInPublicCatalog(Guid productId)
        {
            _inPublicCatalog.Add(productId);
        }

        internal void AddIsExpired(Guid productId)
        {
            _isExpired.Add(productId);
        }

        internal void AddHasMissingCloudContent(Guid productId)
        {
            _hasMissingCloudContent.Add(productId);
        }

        internal void AddMsi(Guid productId)
        {
            _msiProducts.Add(productId);
        }

        internal void AddExe(Guid productId)
        {
            _exeProducts.Add(productId);
        }

        internal void AddMsp(Guid productId)
        {
            _mspProducts.Add(productId);
        }

        internal void AddUpdateOnly(Guid productId)
        {
            _updateOnlyProducts.Add(productId);
        }

        internal void AddInstallOnly(Guid productId)
        {
            _installOnlyProducts.Add(productId);
        }

        internal void AddUpdateAndInstall(Guid productId)
        {
            _updateAndInstallProducts.Add(productId);
        }

        internal void AddSystemContext(Guid productId)
        {
            _systemContextProducts.Add(productId);
        }

        internal void AddUserContext(Guid productId)
        {
            _userContextProducts.Add(productId);
        }

        internal void AddCustomName(Guid productId)
        {
            _hasCustomName.Add(productId);
        }

        internal void AddPreScript(Guid productId)
        {
            _hasPreScript.Add(productId);
        }

        internal void AddPostScript(Guid productId)
        {
            _hasPostScript.Add(productId);
        }

        internal void AddTransformFile(Guid productId)
        {
            _hasTransformFile.Add(productId);
        }

        internal void AddAdditionalArgs(Guid productId)
        {
            _hasAdditionalArgs.Add(productId);
        }

        internal void AddCategories(Guid productId)
        {
            _hasCategories.Add(productId);
        }

        internal void AddConfigMgrSecurityScopes(Guid productId)
        {
            _hasConfigMgrSecurityScopes.Add(productId);
        }

        internal void AddIntuneRoleScopeTags(Guid productId)
        {
            _hasIntuneRoleScopeTags.Add(productId);
        }

        internal void AddIntuneEsp(Guid productId)
        {
            _hasIntuneEsp.Add(productId);
        }

        internal void AddAssignments(Guid productId)
        {
            _hasAssignments.Add(productId);
        }

        internal void AddPersonalized(Guid productId)
        {
            _isPersonalized.Add(productId);
        }

        internal void AddFeatured(Guid productId)
        {
            _isFeatured.Add(productId);
        }

        internal void AddLoggingEnabled(Guid productId)
        {
            _hasLoggingEnabled.Add(productId);
        }

        internal void AddBlockingProcessPolicy(Guid productId)
        {
            _hasBlockingProcessPolicy.Add(productId);
        }

        internal void AddExcludedFromAutoEnroll(Guid productId)
        {
            _excludedFromAutoEnroll.Add(productId);
        }

        internal void AddDeletesShortcut(Guid productId)
        {
            _deletesShortcut.Add(productId);
        }

        internal void AddDisablesSelfUpdater(Guid productId)
        {
            _disablesSelfUpdater.Add(productId);
        }

        internal void AddReturnCodes(Guid productId)
        {
            _hasReturnCodes.Add(productId);
        }

        internal void AddMetadataOnly(Guid productId)
        {
            _isMetadataOnly.Add(productId);
        }

        internal void AddPredefinedScripts(Guid productId)
        {
            _hasPredefinedScripts.Add(productId);
        }

        internal void AddRepublish(Guid productId)
        {
            _republishProducts.Add(productId);
        }

        internal void AddPublishNow(Guid productId)
        {
            _publishNowProducts.Add(productId);
        }

        internal void AddRecreateDetection(Guid productId)
        {
            _recreateDetectionProducts.Add(productId);
        }

        /// <summary>
        /// This only registers the id for counting and does not place the product in any filter
        /// set.
        /// </summary>
        internal void AddProduct(Guid productId)
        {
            // Registering the same id twice counts once, because the id set deduplicates.
            _allProductIds.Add(productId);
        }

        /// <summary>
        /// Stores the normalized product language.
        /// </summary>
        internal void AddLanguage(Guid productId, string language)
        {
            // Normalizing on the way in means lookups never need to normalize again. A second call
            // for the same product overwrites the earlier language.
            _productLanguages[productId] = ProductLanguageFilter.Normalize(language);
        }

        /// <summary>
        /// Copies base filter properties from source index (MSI/EXE/MSP, context)
        /// </summary>
        internal void CopyBaseFiltersFrom(ProductFilterIndex source)
        {
            // This merges into the existing sets rather than replacing them. Entries already
            // present in this index stay, and duplicates collapse in the HashSets. Only installer
            // type, install mode and context sets are copied. Enabled, paused and option sets are
            // left as they are.
            foreach (var productId in source._msiProducts)
                _msiProducts.Add(productId);
            foreach (var productId in source._exeProducts)
                _exeProducts.Add(productId);
            foreach (var productId in source._mspProducts)
                _mspProducts.Add(productId);
            foreach (var productId in source._updateOnlyProducts)
                _updateOnlyProducts.Add(productId);
            foreach (var productId in source._installOnlyProducts)
                _installOnlyProducts.Add(productId);
            foreach (var productId in source._updateAndInstallProducts)
                _updateAndInstallProducts.Add(productId);
            // The context sets are copied the same way. A product may be in the system set, the
            // user set, both or neither, exactly as in the source.
            foreach (var productId in source._systemContextProducts)
                _systemContextProducts.Add(productId);
            foreach (var productId in source._userContextProducts)
                _userContextProducts.Add(productId);

            // Copy language info
            foreach (var kvp in source._productLanguages)
                _productLanguages[kvp.Key] = kvp.Value;
        }

        /// <summary>
        /// This sets the count directly, independent of how many ids were added. The count can
        /// therefore differ from the size of the sets.
        /// </summary>
        internal void SetProductCount(int count)
        {
            ProductCount = count;
        }

        internal void SetId(Guid id)
        {
            // The id is assigned as given, with no check for an empty Guid.
            Id = id;
        }

        /// <summary>
        /// The count is taken from the ids registered through AddProduct, so call this after all
        /// products are added. An index with no AddProduct calls ends with a count of zero and
        /// reports IsBuilt as false.
        /// </summary>
        internal void FinalizeProductCount()
        {
            ProductCount = _allProductIds.Count;
        }

        internal void Clear()
        {
            // Id is not reset here. A cleared index keeps its identity, and IsBuilt becomes false
            // because the count is zero.
            ProductCount = 0;
            _enabledProducts.Clear();
            _disabledProducts.Clear();
            _pausedProducts.Clear();
            _hasConfigurations.Clear();
            _hasDependencies.Clear();
            _requiresManualDownload.Clear();
            _mcpDefaultEnabled.Clear();
            _coexists.Clear();
            _inPublicCatalog.Clear();
            _isExpired.Clear();
            _hasMissingCloudContent.Clear();
            _msiProducts.Clear();
            _exeProducts.Clear();
            _mspProducts.Clear();
            _updateOnlyProducts.Clear();
            _installOnlyProducts.Clear();
            _updateAndInstallProducts.Clear();
            _systemContextProducts.Clear();
            _userContextProducts.Clear();
            // RightClickOptions
            _hasCustomName.Clear();
            _hasPreScript.Clear();
            _hasPostScript.Clear();
            _hasTransformFile.Clear();
            _hasAdditionalArgs.Clear();
            _hasCategories.Clear();
            _hasConfigMgrSecurityScopes.Clear();
            _hasIntuneRoleScopeTags.Clear();
            _hasIntuneEsp.Clear();
            _hasAssignments.Clear();
            _isPersonalized.Clear();
            _isFeatured.Clear();
            _hasLoggingEnabled.Clear();
            _hasBlockingProcessPolicy.Clear();
            _excludedFromAutoEnroll.Clear();
            _deletesShortcut.Clear();
            _disablesSelfUpdater.Clear();
            _hasReturnCodes.Clear();
            _isMetadataOnly.Clear();
            _hasPredefinedScripts.Clear();
            // Scheduled operations
            _republishProducts.Clear();
            _publishNowProducts.Clear();
            _recreateDetectionProducts.Clear();
            // The id set is cleared too, so a later FinalizeProductCount starts from zero.
            _allProductIds.Clear();
            _productLanguages.Clear();
        }

        /// <summary>
        /// Updates the enabled state for a specific product in the index
        /// </summary>
        /// <param name="productId">The product ID</param>
        /// <param name="isEnabled">Whether the product is enabled</param>
        /// <param name="hasDisabled">True if the product has any disabled configurations (only relevant when isEnabled is true)</param>
        public void UpdateEnabled(Guid productId, bool isEnabled, bool? hasDisabled = null)
        {
            // Adding an id already present, or removing one that is absent, changes nothing, so
            // this can be called repeatedly with the same state.
            if (isEnabled)
                _enabledProducts.Add(productId);
            else
                _enabledProducts.Remove(productId);

            // Update disabled set - a product is considered "disabled" if explicitly disabled OR has disabled configurations
            bool shouldBeInDisabledSet = hasDisabled ?? !isEnabled;
            // With hasDisabled omitted, the disabled set mirrors the inverse of isEnabled. Passing
            // a value decouples the two, so a product can be in both sets at once.
            if (shouldBeInDisabledSet)
                _disabledProducts.Add(productId);
            else
                _disabledProducts.Remove(productId);
        }

        /// <summary>
        /// Updates the index entry for a specific product carried by the UI's
        /// loaded product list. Drives both the main product and its additional
        /// configurations' enabled-state: a product is considered enabled when
        /// its main product OR any of its additional product configurations has
        /// <see cref="ProductConfiguration.Enabled"/> set to <c>true</c>. The
        /// per-item <paramref name="isEnabled"/> flag passed by the caller
        /// already folds that rule in, but we recompute it locally here so the
        /// index stays correct even when a caller forwards the raw main-product
        /// flag.
        /// </summary>
        /// <param name="product">The product whose entry should be refreshed.</param>
        /// <param name="isEnabled">True when the main product OR any of its additional configurations is enabled (effective state).</param>
        /// <param name="isPaused">Whether the product is paused</param>
        public void UpdateProduct(Product product, bool isEnabled, bool isPaused)
        {
            // This also covers a null product, through the null-conditional. Entries without an id
            // are ignored and leave the index unchanged.
            if (product?.ProductId == null) return;

            var productId = product.ProductId.Value;

            // Drive enabled / has-disabled indexes from the product, treating the
            // product as enabled whenever its main record OR any additional
            // configuration is enabled. The effective UI state already does this,
            // but we recompute the configuration side here so the index never
            // disagrees with the underlying Product data.
            bool topLevelEnabled = isEnabled;
            // A null configuration list counts as "none enabled", so only the caller's flag
            // decides.
            bool anyAdditionalEnabled = product.AdditionalConfigurations?
                .Any(c => c.Enabled) ?? false;
            // The effective state is recomputed from the configurations. A caller that passes only
            // the main-product flag still gets the OR rule: false from the caller plus one enabled
            // configuration gives true.
            bool effectiveIsEnabled = topLevelEnabled || anyAdditionalEnabled;

            // A product is considered "disabled" as soon as the main record OR
            // any of its additional configurations is individually disabled.
            var anyAdditionalDisabled = product.AdditionalConfigurations?
                .Any(c => !c.Enabled) ?? false;
            // A product can sit in both the enabled and the disabled sets. For example, if the
            // main record is off and one additional configuration is on, it is enabled (through
            // the configuration) and also disabled (through the main record). If the main record
            // is on and there are no additional configurations, it is enabled only.
            var hasDisabledConfig = !topLevelEnabled || anyAdditionalDisabled;

            // Passing hasDisabledConfig explicitly overrides UpdateEnabled's default of "disabled
            // = not enabled".
            UpdateEnabled(productId, effectiveIsEnabled, hasDisabledConfig);

            // The paused state is set or cleared to match the caller's flag. It is not derived
            // from the product data.
            if (isPaused)
                _pausedProducts.Add(productId);
            else
                _pausedProducts.Remove(productId);

            // Each update rewrites the language entry, normalized the same way as during a build,
            // so later language matches compare like with like.
            AddLanguage(productId, product.Language);

            // The lifted comparison on a null list yields false, so a product without a dependency
            // list is removed from the set.
            UpdateSet(_hasDependencies, productId, product.DependencyIds?.Count > 0);
            UpdateSet(_requiresManualDownload, productId, product.RequiresManualDownload);
            UpdateSet(_mcpDefaultEnabled, productId, product.McpDefaultEnabled);
            // Boolean product flags map directly onto membership: true adds the id, false removes
            // it.
            UpdateSet(_coexists, productId, product.Coexists);
            UpdateSet(_inPublicCatalog, productId, product.InPublicCatalog);
            UpdateSet(_isExpired, productId, product.IsExpired);
            UpdateSet(_hasMissingCloudContent, productId, product.HasMissingCloudContent);

            // When RightClickOptions is null, none of the option sets below are touched. Whatever
            // they held for this product from an earlier build or update stays as it was.
            var options = product.RightClickOptions;
            if (options != null)
            {
                // A custom name counts if either the custom name or the Intune naming convention
                // is non-empty.
                UpdateSet(_hasCustomName, productId, !string.IsNullOrEmpty(options.CustomName) || !string.IsNullOrEmpty(options.IntuneNamingConvention));
                // An empty command string counts the same as no script.
                UpdateSet(_hasPreScript, productId, !string.IsNullOrEmpty(options.PreCommand));
                UpdateSet(_hasPostScript, productId, !string.IsNullOrEmpty(options.PostCommand));
                // Either transform source qualifies: the transform file or the cab transform file.
                UpdateSet(_hasTransformFile, productId, !string.IsNullOrEmpty(options.TransformFile) || !string.IsNullOrEmpty(options.CabTransformFile));
                // Empty additional arguments count as none.
                UpdateSet(_hasAdditionalArgs, productId, !string.IsNullOrEmpty(options.AdditionalArg));
                UpdateSet(_hasCategories, productId, HasCategoriesConfigured(options));
                // A null assignment list counts as no assignments.
                UpdateSet(_hasAssignments, productId, options.IntuneAssignments?.Count > 0);
                // The personalized flag comes from the options' own HasCustomOptions check, not
                // from the individual sets above.
                UpdateSet(_isPersonalized, productId, options.HasCustomOptions());
                UpdateSet(_isFeatured, productId, options.IsFeatured);
                // Missing logging options mean logging is off.
                UpdateSet(_hasLoggingEnabled, productId, options.LoggingOptions?.EnableLogging ?? false);
                // This is a negated property pattern. The product is indexed as having a blocking
                // policy unless the policy object exists and its Policy is exactly None. A
                // null policy object therefore counts as having a policy.
                UpdateSet(_hasBlockingProcessPolicy, productId, options.BlockingProcessManagementPolicy is not { Policy: evlaDex.Shared.Enums.ScriptRunnerEnums.BlockingProcessMgmtPolicy.None });
                UpdateSet(_excludedFromAutoEnroll, productId, options.ExcludedFromAutoEnroll);
                UpdateSet(_deletesShortcut, productId, options.IsDeleteShortCutEnabled);
                UpdateSet(_disablesSelfUpdater, productId, options.IsDisableSelfUpdaterEnabled);
                // Return codes count from either the product itself or its options. A null list on
                // either side is treated as empty.
                UpdateSet(_hasReturnCodes, productId, product.ReturnCodes?.Count > 0 || (options.ReturnCodes?.Count > 0));
            }
        }

        /// <summary>
        /// Keeps set membership in step with a boolean: add when true, remove when false. Both
        /// operations are no-ops when the set is already in the requested state, so repeated
        /// updates are harmless.
        /// </summary>
        private void UpdateSet(HashSet<Guid> set, Guid productId, bool shouldContain)
        {
            if (shouldContain)
                set.Add(productId);
            else
                set.Remove(productId);
        }

        /// <summary>
        /// A product has categories if any one of the SCCM admin, SCCM user or Intune category
        /// lists is non-empty. Null lists count as empty.
        /// </summary>
        private bool HasCategoriesConfigured(RightClickOptions options)
        {
            // Each comparison on a null list yields false rather than throwing.
            return options.SccmAdminCategories?.Count > 0 ||
                   options.SccmUserCategories?.Count > 0 ||
                   options.IntuneCategoryIDs?.Count > 0;
        }

        /// <summary>
        /// Gets filter statistics for display
        /// </summary>
        public Dictionary<string, int> GetStatistics()
        {
            // Every count is a snapshot taken at call time. The returned dictionary does not
            // follow later updates.
            return new Dictionary<string, int>
            {
                { "TotalProducts", ProductCount },
                { "Enabled", _enabledProducts.Count },
                { "Paused", _pausedProducts.Count },
                { "HasConfigurations", _hasConfigurations.Count },
                { "HasDependencies", _hasDependencies.Count },
                { "RequiresManualDownload", _requiresManualDownload.Count },
                { "McpDefaultEnabled", _mcpDefaultEnabled.Count },
                { "Coexists", _coexists.Count },
                { "InPublicCatalog", _inPublicCatalog.Count },
                { "IsExpired", _isExpired.Count },
                { "HasMissingCloudContent", _hasMissingCloudContent.Count },
                { "MSI", _msiProducts.Count },
                { "EXE", _exeProducts.Count },
                { "MSP", _mspProducts.Count },
                { "UpdateOnly", _updateOnlyProducts.Count },
                { "InstallOnly", _installOnlyProducts.Count },
                { "UpdateAndInstall", _updateAndInstallProducts.Count },
                { "SystemContext", _systemContextProducts.Count },
                { "UserContext", _userContextProducts.Count },
                // RightClickOptions statistics
                { "HasCustomName", _hasCustomName.Count },
                { "HasPreScript", _hasPreScript.Count },
                { "HasPostScript", _hasPostScript.Count },
                { "HasTransformFile", _hasTransformFile.Count },
                { "HasAdditionalArgs", _hasAdditionalArgs.Count },
                { "HasCategories", _hasCategories.Count },
                // Content metadata statistics
                { "HasAssignments", _hasAssignments.Count },
                { "IsPersonalized", _isPersonalized.Count },
                { "IsFeatured", _isFeatured.Count },
                { "HasLoggingEnabled", _hasLoggingEnabled.Count },
                { "HasBlockingProcessPolicy", _hasBlockingProcessPolicy.Count },
                { "ExcludedFromAutoEnroll", _excludedFromAutoEnroll.Count },
                { "DeletesShortcut", _deletesShortcut.Count },
                { "DisablesSelfUpdater", _disablesSelfUpdater.Count },
                { "HasReturnCodes", _hasReturnCodes.Count },
                // Scripts + publishing mode
                { "HasPredefinedScripts", _hasPredefinedScripts.Count },
                { "IsMetadataOnly", _isMetadataOnly.Count },
                { "Republish", _republishProducts.Count },
                { "PublishNow", _publishNowProducts.Count },
                { "RecreateDetection", _recreateDetectionProducts.Count },
                // Enabled products statistics
                { "EnabledMsi", _msiProducts.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledExe", _exeProducts.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledMsp", _mspProducts.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledSystem", _systemContextProducts.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledUser", _userContextProducts.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledHasCustomName", _hasCustomName.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledHasPreScript", _hasPreScript.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledHasPostScript", _hasPostScript.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledHasTransformFile", _hasTransformFile.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledHasAdditionalArgs", _hasAdditionalArgs.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledHasCategories", _hasCategories.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledHasConfigurations", _hasConfigurations.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledHasAssignments", _hasAssignments.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledIsFeatured", _isFeatured.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledHasLoggingEnabled", _hasLoggingEnabled.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledHasBlockingProcessPolicy", _hasBlockingProcessPolicy.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledExcludedFromAutoEnroll", _excludedFromAutoEnroll.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledDeletesShortcut", _deletesShortcut.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledDisablesSelfUpdater", _disablesSelfUpdater.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledHasReturnCodes", _hasReturnCodes.Count(id => _enabledProducts.Contains(id)) },
                { "EnabledIsMetadataOnly", _isMetadataOnly.Count(id => _enabledProducts.Contains(id)) }
            };
        }

        /// <summary>
        /// Converts the ProductFilterIndex to a DTO.
        /// </summary>
        public ProductFilterIndexDto ToDto()
        {
            // Every set is copied into a new list, so the DTO can be changed without affecting the
            // index. List order follows HashSet enumeration and is not meaningful.
            var dto = new ProductFilterIndexDto
            {
                ProductFilterIndexId = Id,
                ProductCount = ProductCount,
                EnabledProducts = _enabledProducts.ToList(),
                PausedProducts = _pausedProducts.ToList(),
                DisabledProducts = _disabledProducts.ToList(),
                HasConfigurations = _hasConfigurations.ToList(),
                HasDependencies = _hasDependencies.ToList(),
                RequiresManualDownload = _requiresManualDownload.ToList(),
                McpDefaultEnabled = _mcpDefaultEnabled.ToList(),
                Coexists = _coexists.ToList(),
                InPublicCatalog = _inPublicCatalog.ToList(),
                IsExpired = _isExpired.ToList(),
                HasMissingCloudContent = _hasMissingCloudContent.ToList(),
                MsiProducts = _msiProducts.ToList(),
                ExeProducts = _exeProducts.ToList(),
                MspProducts = _mspProducts.ToList(),
                UpdateOnlyProducts = _updateOnlyProducts.ToList(),
                InstallOnlyProducts = _installOnlyProducts.ToList(),
                UpdateAndInstallProducts = _updateAndInstallProducts.ToList(),
                SystemContextProducts = _systemContextProducts.ToList(),
                UserContextProducts = _userContextProducts.ToList(),
                HasCustomName = _hasCustomName.ToList(),
                HasPreScript = _hasPreScript.ToList(),
                HasPostScript = _hasPostScript.ToList(),
                HasPredefinedScripts = _hasPredefinedScripts.ToList(),
                HasTransformFile = _hasTransformFile.ToList(),
                HasAdditionalArgs = _hasAdditionalArgs.ToList(),
                HasCategories = _hasCategories.ToList(),
                HasAssignments = _hasAssignments.ToList(),
                IsPersonalized = _isPersonalized.ToList(),
                IsFeatured = _isFeatured.ToList(),
                HasLoggingEnabled = _hasLoggingEnabled.ToList(),
                HasBlockingProcessPolicy = _hasBlockingProcessPolicy.ToList(),
                ExcludedFromAutoEnroll = _excludedFromAutoEnroll.ToList(),
                DeletesShortcut = _deletesShortcut.ToList(),
                DisablesSelfUpdater = _disablesSelfUpdater.ToList(),
                HasReturnCodes = _hasReturnCodes.ToList(),
                HasConfigMgrSecurityScopes = _hasConfigMgrSecurityScopes.ToList(),
                HasIntuneRoleScopeTags = _hasIntuneRoleScopeTags.ToList(),
                HasIntuneEsp = _hasIntuneEsp.ToList(),
                IsMetadataOnly = _isMetadataOnly.ToList(),
                RepublishProducts = _republishProducts.ToList(),
                PublishNowProducts = _publishNowProducts.ToList(),
                RecreateDetectionProducts = _recreateDetectionProducts.ToList(),
                ProductLanguages = _productLanguages.Count > 0 ? new Dictionary<Guid, string>(_productLanguages) : null
            };

            return dto;
        }

        /// <summary>
        /// Creates a ProductFilterIndex from a DTO.
        /// </summary>
        public static ProductFilterIndex FromDto(ProductFilterIndexDto dto)
        {
            // A null DTO yields a null index rather than an empty one, so callers must check the
            // result.
            if (dto == null) return null;

            var index = new ProductFilterIndex();
            // The stored count is restored as given and is not recomputed from the restored sets.
            index.SetProductCount(dto.ProductCount);

            // The enabled and disabled ids are restored as two lists, so a product can be in both.
            foreach (var id in dto.EnabledProducts)
                index.AddEnabled(id);
            foreach (var id in dto.DisabledProducts)
                index.AddDisabled(id);
            foreach (var id in dto.PausedProducts)
                index.AddPaused(id);
            // These lists are optional in the DTO, so a null list is skipped and leaves the
            // matching set empty.
            if (dto.HasConfigurations != null)
                foreach (var id in dto.HasConfigurations)
                    index.AddHasConfigurations(id);
            if (dto.HasDependencies != null)
                foreach (var id in dto.HasDependencies)
                    index.AddHasDependencies(id);
            if (dto.RequiresManualDownload != null)
                foreach (var id in dto.RequiresManualDownload)
                    index.AddRequiresManualDownload(id);
            if (dto.McpDefaultEnabled != null)
                foreach (var id in dto.McpDefaultEnabled)
                    index.AddMcpDefaultEnabled(id);
            if (dto.Coexists != null)
                foreach (var id in dto.Coexists)
                    index.AddCoexists(id);
            if (dto.InPublicCatalog != null)
                foreach (var id in dto.InPublicCatalog)
                    index.AddInPublicCatalog(id);
            if (dto.IsExpired != null)
                foreach (var id in dto.IsExpired)
                    index.AddIsExpired(id);
            if (dto.HasMissingCloudContent != null)
                foreach (var id in dto.HasMissingCloudContent)
                    index.AddHasMissingCloudContent(id);
            // Installer type and context lists are read without a null check, so the DTO must
            // always carry them.
            foreach (var id in dto.MsiProducts)
                index.AddMsi(id);
            foreach (var id in dto.ExeProducts)
                index.AddExe(id);
            foreach (var id in dto.MspProducts)
                index.AddMsp(id);
            foreach (var id in dto.UpdateOnlyProducts)
                index.AddUpdateOnly(id);
            foreach (var id in dto.InstallOnlyProducts)
                index.AddInstallOnly(id);
            foreach (var id in dto.UpdateAndInstallProducts)
                index.AddUpdateAndInstall(id);
            foreach (var id in dto.SystemContextProducts)
                index.AddSystemContext(id);
            foreach (var id in dto.UserContextProducts)
                index.AddUserContext(id);
            // The option lists from here on, apart from predefined scripts, are read without a
            // null check in the same way.
            foreach (var id in dto.HasCustomName)
                index.AddCustomName(id);
            foreach (var id in dto.HasPreScript)
                index.AddPreScript(id);
            foreach (var id in dto.HasPostScript)
                index.AddPostScript(id);
            // A null predefined-scripts list is skipped, like the other optional lists.
            if (dto.HasPredefinedScripts != null)
                foreach (var id in dto.HasPredefinedScripts)
                    index.AddPredefinedScripts(id);
            foreach (var id in dto.HasTransformFile)
                index.AddTransformFile(id);
            foreach (var id in dto.HasAdditionalArgs)
                index.AddAdditionalArgs(id);
            foreach (var id in dto.HasCategories)
                index.AddCategories(id);
            foreach (var id in dto.HasAssignments)
                index.AddAssignments(id);
            foreach (var id in dto.IsPersonalized)
                index.AddPersonalized(id);
            foreach (var id in dto.IsFeatured)
                index.AddFeatured(id);
            foreach (var id in dto.HasLoggingEnabled)
                index.AddLoggingEnabled(id);
            foreach (var id in dto.HasBlockingProcessPolicy)
                index.AddBlockingProcessPolicy(id);
            foreach (var id in dto.ExcludedFromAutoEnroll)
                index.AddExcludedFromAutoEnroll(id);
            foreach (var id in dto.DeletesShortcut)
                index.AddDeletesShortcut(id);
            foreach (var id in dto.DisablesSelfUpdater)
                index.AddDisablesSelfUpdater(id);
            foreach (var id in dto.HasReturnCodes)
                index.AddReturnCodes(id);
            foreach (var id in dto.HasConfigMgrSecurityScopes)
                index.AddConfigMgrSecurityScopes(id);
            foreach (var id in dto.HasIntuneRoleScopeTags)
                index.AddIntuneRoleScopeTags(id);
            foreach (var id in dto.HasIntuneEsp)
                index.AddIntuneEsp(id);
            foreach (var id in dto.IsMetadataOnly)
                index.AddMetadataOnly(id);
            foreach (var id in dto.RepublishProducts)
                index.AddRepublish(id);
            foreach (var id in dto.PublishNowProducts)
                index.AddPublishNow(id);
            foreach (var id in dto.RecreateDetectionProducts)
                index.AddRecreateDetection(id);
            // Languages go through AddLanguage, so they are normalized again on load. A null map
            // leaves the index without language entries, and every product then matches as one
            // with no language.
            if (dto.ProductLanguages != null)
                foreach (var kvp in dto.ProductLanguages)
                    index.AddLanguage(kvp.Key, kvp.Value);

            // The restored index keeps the DTO's id, which newfilteravailable compares.
            index.SetId(dto.ProductFilterIndexId);
            return index;
        }
    }
}
