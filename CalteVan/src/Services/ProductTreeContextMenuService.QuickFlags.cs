#region using

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ConfigurationWizard;
using velveren.Logger.Extensions;

#endregion


namespace CalteVan.Services
{
    /// <summary>
    /// Service for handling context menu actions for product tree nodes.
    /// </summary>
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        #region Configuration Wizard Quick Flags

        /// <summary>
        /// Builds the quick flag callbacks the configuration wizard uses for the given product or configuration.
        /// </summary>
        private ConfigurationWizardQuickFlagCallbacks BuildConfigurationWizardQuickFlagCallbacks(
            Product product,
            Guid? configId,
            ContextMenuActionContext context,
            bool showFeaturedApp,
            bool isCustomProduct,
            bool showWsusTab,
            bool showConfigMgrTab,
            bool showIntuneTab,
            Action markQuickFlagsChanged)
        {
            // Configuration-level rows read from that configuration's RCO, product-level rows from the product's.
            RightClickOptions ResolveRco()
            {
                // The configuration's options are looked up again on every read instead of being
                // captured once, so each read reflects the latest state.
                if (!configId.HasValue)
                    return ResolveProductRco(product, context);

                // First throws if configId no longer matches any additional configuration. Reads
                // for a removed configuration therefore fail rather than falling back to the
                // product.
                var configuration = product.AdditionalConfigurations.First(c => c.ConfigId == configId.Value);
                return ResolveConfigurationRco(product, configuration, context);
            }

            // Availability is computed once, when the callbacks are built. The Read callbacks
            // below query flags again on every call.
            ProductFlags availabilityFlags = _coreSettingsService.GetProductFlags(
                context.ProductType, context.PackageSource, product.ProductId, context.TenantId, configId);
            bool isProductFlagsAvailable = AreConfigurationWizardQuickFlagsAvailable(
                product, configId, availabilityFlags, context);

            // Each Read/Toggle pair uses the same gating condition, so both members of a pair are
            // either set or null.
            return new ConfigurationWizardQuickFlagCallbacks
            {
                // Featured
                ReadIsFeatured = showFeaturedApp
                    ? () => ResolveRco().IsFeatured
                    : null,
                ToggleFeaturedApp = showFeaturedApp
                    ? () =>
                    {
                        // Targets the configuration named by configId when supplied; otherwise the product row.
                        object target = ResolveTargetFlagObject(product, configId);
                        if (target is Product p)
                            ToggleFeaturedApp(p, context);
                        else if (target is ProductConfigurationSelection sel)
                            ToggleFeaturedAppForConfiguration(sel, context);

                        markQuickFlagsChanged?.Invoke();
                    }
                    : null,

                // Exclude from Auto Enroll — only for the product row of non-custom products.
                ReadExcludedFromAutoEnroll = !isCustomProduct && configId == null
                    ? () => ResolveRco().ExcludedFromAutoEnroll
                    : null,
                ToggleAutoEnroll = !isCustomProduct && configId == null
                    ? () =>
                    {
                        // configId is always null here because of the gating condition, so the
                        // target is always the product itself.
                        ToggleAutoEnroll(ResolveTargetFlagObject(product, configId), context);
                        markQuickFlagsChanged?.Invoke();
                    }
                    : null,

                // Metadata Only
                ReadMetadataOnly = showWsusTab
                    ? () => ResolveRco().MetaData
                    : null,
                SetMetadataOnly = showWsusTab
                    ? (enableMetadata) =>
                    {
                        ToggleMetadataOption(ResolveTargetFlagObject(product, configId), enableMetadata, context);
                        markQuickFlagsChanged?.Invoke();
                    }
                    : null,

                // Recreate Detection
                ReadRecreateDetection = (showConfigMgrTab || showIntuneTab)
                    ? () => _coreSettingsService.GetProductFlags(context.ProductType, context.PackageSource, product.ProductId, context.TenantId, configId)?.RecreateDetection ?? false
                    : null,
                ToggleRecreateDetection = (showConfigMgrTab || showIntuneTab)
                    ? () => ToggleQuickFlagWithSaveAsync(product, configId, context, item => ManageRecreateDetection(item, context), markQuickFlagsChanged)
                    : null,

                // Pause — the target must be saved before the pause settings can be changed.
                EnsurePauseTargetSavedAsync = () => EnsureTargetSavedForQuickFlagsAsync(product, configId, context),
                CreatePauseViewModel = () =>
                {
                    object pauseTarget = ResolveTargetFlagObject(product, configId);
                    Product pauseProduct = null;
                    ProductConfiguration pauseConfig = null;
                    switch (pauseTarget)
                    {
                        case Product p:
                            pauseProduct = p;
                            break;
                        case ProductConfigurationSelection sel:
                            pauseProduct = sel.Product;
                            pauseConfig = sel.Configuration;
                            break;
                    }
                    // This is reached only when ResolveTargetFlagObject returned null, which
                    // happens when product is null and no configId was given.
                    if (pauseProduct == null)
                        return null;

                    ProductFlags flags = _coreSettingsService.GetProductFlags(
                        context.ProductType, context.PackageSource,
                        pauseProduct.ProductId, context.TenantId, pauseConfig?.ConfigId);
                    // When there are no stored flags or no pause flag, an in-memory default is
                    // built so the view model has something to bind to. Nothing is saved at this
                    // point.
                    if (flags?.PauseFlag == null)
                    {
                        // ProductId.Value throws if the product has no id.
                        flags ??= new ProductFlags(pauseProduct.ProductId.Value, context.ProductType, context.PackageSource, context.TenantId, "", pauseConfig?.ConfigId);
                        flags.PauseFlag = new PauseFlag(pauseProduct.ProductId, context.ProductType, context.PackageSource,
                            null,
                            context.TenantId,
                            pauseConfig?.ConfigId);
                    }

                    var pauseVm = new ProductPauseViewModel(pauseProduct, flags.PauseFlag,
                        context.ProductType, context.PackageSource, context.TenantId,
                        _coreSettingsService, _messageDialogService, null);

                    // Only these three properties count as a user change. Other property
                    // notifications do not mark the quick flags as changed.
                    pauseVm.PropertyChanged += (s, e) =>
                    {
                        if (e.PropertyName == nameof(ProductPauseViewModel.IsPauseEnabled)
                            || e.PropertyName == nameof(ProductPauseViewModel.SelectedResumeRange)
                            || e.PropertyName == nameof(ProductPauseViewModel.CustomDate))
                        {
                            markQuickFlagsChanged?.Invoke();
                        }
                    };

                    return pauseVm;
                },

                // Republish
                ReadRepublish = () =>
                {
                    ProductFlags flags = _coreSettingsService.GetProductFlags(context.ProductType, context.PackageSource, product.ProductId, context.TenantId, configId);
                    // A missing flags record reads as not republishing.
                    return flags?.RepublishProduct ?? false;
                },
                ToggleRepublish = () => ToggleQuickFlagWithSaveAsync(product, configId, context, item => ManageRepublish(item, context), markQuickFlagsChanged),

                // PublishNow
                ReadPublishNow = () =>
                {
                    ProductFlags flags = _coreSettingsService.GetProductFlags(context.ProductType, context.PackageSource, product.ProductId, context.TenantId, configId);
                    // A missing flags record reads as not publishing now.
                    return flags?.PublishNow ?? false;
                },
                TogglePublishNow = () => ToggleQuickFlagWithSaveAsync(product, configId, context, item => ManagePublishNow(item, context), markQuickFlagsChanged),

                IsProductFlagsAvailable = isProductFlagsAvailable
            };
        }

        /// <summary>
        /// Applies a quick flag through the given manage function. When the product has to be saved first,
        /// saves through the host's save delegate and applies the flag again.
        /// </summary>
        private async Task ToggleQuickFlagWithSaveAsync(
            Product product,
            Guid? configId,
            ContextMenuActionContext context,
            Func<object, ContextMenuActionResult> manage,
            Action markQuickFlagsChanged)
        {
            try
            {
                var target = ResolveTargetFlagObject(product, configId);
                var result = manage(target);

                // Manage* may return SAVE_REQUIRED if the product hasn't been saved yet.
                if (result?.ErrorMessage == "SAVE_REQUIRED")
                {
                    // With no save delegate, the method returns without applying the flag and
                    // without marking anything changed.
                    if (context.RequestSettingsSaveAsync == null)
                    {
                        var logger = _logger;
                        logger?.LogDebug(
                            $"[QuickFlags] SAVE_REQUIRED but no save delegate is available; flag not applied.");
                        return;
                    }

                    // ConfigureAwait(true) resumes on the WPF UI thread, so the retried manage
                    // call and any error dialog run there.
                    var saveResult = await context.RequestSettingsSaveAsync().ConfigureAwait(true);
                    var saveLogger = _logger;
                    saveLogger?.LogDebug(
                        $"[QuickFlags] Save before quick flag for product={product.Name} configId={configId}: saved={saveResult}");
                    if (!saveResult)
                        return;

                    // The result of the retry is not checked. If it reports SAVE_REQUIRED again,
                    // nothing more is attempted and the changes are still marked below.
                    manage(ResolveTargetFlagObject(product, configId));
                }

                // This also runs when manage returned an error other than SAVE_REQUIRED.
                markQuickFlagsChanged?.Invoke();
            }
            catch (Exception ex)
            {
                // The exception is not rethrown, so the returned task completes normally and the
                // caller cannot tell that the action failed.
                var logger = _logger;
                logger?.LogError(
                    $"[QuickFlags] Quick flag action failed for product={product.Name} configId={configId}: {ex}");
                _messageDialogService.ShowError("Error applying setting: " + ex.Message, "Error", MessageDialogButton.OK);
            }
        }

        /// <summary>
        /// Makes sure the product or configuration is saved before its pause settings are changed.
        /// Asks the user to save a newly selected product and saves through the host's save delegate.
        /// </summary>
        private async Task<bool> EnsureTargetSavedForQuickFlagsAsync(
            Product product,
            Guid? configId,
            ContextMenuActionContext context)
        {
            try
            {
                ProductFlags flags = _coreSettingsService.GetProductFlags(
                    context.ProductType, context.PackageSource,
                    product.ProductId, context.TenantId, configId);
                // A target that is already selected is treated as saved, so no prompt is shown.
                if (flags?.IsSelected == true)
                    return true;

                var answer = _messageDialogService.ShowQuestion(
                    "You must save before changing settings on a newly selected product. Would you like to save?",
                    "Save Settings?",
                    MessageDialogButton.YesNo);
                // Any answer other than Yes cancels the change.
                if (answer != MessageDialogResult.Yes)
                {
                    _logger?.LogDebug(
                        $"[QuickFlags] Pause save declined for product={product.Name} configId={configId}; pause not applied.");
                    return false;
                }

                if (context.RequestSettingsSaveAsync == null)
                {
                    _logger?.LogDebug(
                        "[QuickFlags] Pause needs a save but no save delegate is available; pause not applied.");
                    return false;
                }

                // The method returns whatever the host's save delegate reports, so a failed save
                // blocks the pause change.
                var saved = await context.RequestSettingsSaveAsync().ConfigureAwait(true);
                _logger?.LogDebug(
                    $"[QuickFlags] Save before pause for product={product.Name} configId={configId}: saved={saved}");
                return saved;
            }
            catch (Exception ex)
            {
                _logger?.LogError(
                    $"[QuickFlags] Save before pause failed for product={product.Name} configId={configId}: {ex}");
                _messageDialogService.ShowError("Error applying setting: " + ex.Message, "Error", MessageDialogButton.OK);
                // Any exception here, including one from the save delegate, reports that the
                // target is not saved.
                return false;
            }
        }

        /// <summary>
        /// Resolves the per-context flag/state object — Product or ProductConfigurationSelection —
        /// for read/write helpers that need to target a child config when one was clicked.
        /// </summary>
        private static object ResolveTargetFlagObject(Product product, Guid? configId)
        {
            if (!configId.HasValue)
                return product;

            // First throws for an unknown configId. A new selection object is created on each
            // call, so callers must not rely on getting the same instance back.
            var configuration = product.AdditionalConfigurations
                .First(c => c.ConfigId == configId.Value);
            return new ProductConfigurationSelection(product, configuration);
        }

        #endregion

        #region Return Code / Restart Code Loading

        /// <summary>
        /// Loads the catalog return code entries for a product from its most recent package that carries them.
        /// </summary>
        /// <remarks>
        /// Returns a <c>(Success, ReturnCodes)</c> pair so the caller can distinguish a confirmed load from a
        /// failed one:
        /// <list type="bullet">
        /// <item><description><c>Success</c> = true with a list — confirmed codes.</description></item>
        /// <item><description><c>Success</c> = true with null — nothing to load for this product, or no
        /// package carries codes.</description></item>
        /// <item><description><c>Success</c> = false — the load failed. The codes are UNKNOWN and the caller
        /// must keep whatever it already has.</description></item>
        /// </list>
        /// </remarks>
        private async Task<(bool Success, List<ReturnCodeEntry> ReturnCodes)> TryGetCatalogReturnCodesAsync(
            Product product, ContextMenuActionContext context)
        {
            // Codes the product already holds take precedence over catalog codes. A null product
            // stops at the null check, so product.ReturnCodes is never read.
            if (!CatalogReturnCodes.AppliesTo(context.ProductType)
                || product?.ProductId == null
                || product.ReturnCodes.Any())
            {
                // Nothing to load for this product — the load is N/A, not failed.
                return (true, null);
            }

            try
            {
                // Any exception from this wait or from the repository ends in (false, null), so
                // the caller keeps the codes it already has.
                await WaitForPackagesWithProgress(context.CancellationToken);

                var packages = await _packageRepository.GetPackageDtos(
                    context.ProductType, null, product.ProductId.ToString());

                // Most recent first; take the first package that carries catalog codes.
                var returnCodes = packages?
                    .OrderByDescending(p => p.CreationDate)
                    .Select(p => p.ReturnCodes)
                    .FirstOrDefault(codes => codes != null && codes.Count > 0);

                _logger?.LogDebug(
                    $"[ReturnCodes] Loaded {returnCodes?.Count ?? 0} catalog SDP return code(s) for product [{product.Name}] ({product.ProductId}).");
                return (true, returnCodes);
            }
            catch (Exception ex)
            {
                _logger?.LogException(
                    $"while loading catalog SDP return codes for product [{product.Name}] ({product.ProductId})", ex);
                return (false, null);
            }
        }

        #endregion
    }
}
