/*
 * Carries out the tree context-menu actions for product, vendor and all-vendors nodes: overriding
 * Intune publishing options across a whole subtree, showing package lists, marking items for
 * republish or for a selective publish-now sync, and editing blocking-process settings. Each
 * action asks the user through _messageDialogService or a dialog built by _subFormFactory. It then
 * stores the answer either as per-node overlays through the Write*Overlay helpers or as flags
 * through _coreSettingsService. Existing overlay values are read through the Resolve*Rco helpers
 * before a dialog opens. Every action returns a ContextMenuActionResult: SuccessWithChanges after
 * overlays are written, SuccessNoChanges after only flags are stored or a view is shown, Cancelled
 * when the user backs out or a flag update returns false, and a failed result carrying
 * SAVE_REQUIRED when the user agrees to save first.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.View;
using CalteVan.View.ConflictingProcess;
using CalteVan.View.Intune;
using CalteVan.ViewModel.ConflictingProcess;
using CalteVan.ViewModel.Intune;
using evlaDex.Shared.Enums;
using System.Windows.Controls;
using velveren.Logger.Extensions;

namespace CalteVan.Services;

/// <summary>
/// Service that handles all PatchTree and context menu related actions
/// Encapsulates business logic for tree interactions, package info, republish, etc.
/// </summary>
public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
{
    #region Intune-Specific Operations

    /// <summary>
    /// Applies one set of publishing options to the all-vendors node and to every vendor and
    /// product beneath it, or clears the override at all of those levels. Which of the two happens
    /// depends on the dialog's IsCustomized.
    /// </summary>
    private ContextMenuActionResult OverrideWin32OptionsForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
    {
        // Without a current tenant there are no tenant PublishingSettings to start from, so the
        // action ends as Cancelled before any dialog opens.
        if (context.CurrentTenant == null)
            return ContextMenuActionResult.Cancelled();

        try
        {
            var existingRco = ResolveAllVendorsRco(allVendors, context);
            // Starts from the all-vendors overlay's own override when it has one. Otherwise it
            // starts from a Clone() of the tenant defaults rather than the tenant's
            // PublishingSettings reference.
            var publishingOptions = existingRco.PublishingOptionsOverride ?? context.CurrentTenant.PublishingSettings.Clone();
            // The last argument comes from a separate Clone() call on the tenant defaults and is
            // passed alongside the options being edited.
            var view = _subFormFactory.CreateIntuneAppOptionsView("All Vendors", context.SupportedProductTarget, publishingOptions, context.CurrentTenant.PublishingSettings.Clone());

            if (view.ShowDialog() == true)
            {
                var vm = (IntuneAppOptionsViewModel)view.DataContext;

                // publishingOptions is the same object handed to the view, and only IsCustomized
                // is read from the view model. The overlays written below therefore receive
                // whatever state that object has when the dialog closes.
                if (vm.IsCustomized)
                {
                    // Write ProductType overlay
                    WriteAllVendorsOverlay(allVendors, context, rco =>
                    {
                        rco.PublishingOptionsOverride = publishingOptions;
                    });

                    // Write any Vendor overlays
                    foreach (var vendor in allVendors.Vendors)
                    {
                        // Each vendor, and each product below, receives the result of its own
                        // Clone() call rather than the publishingOptions reference assigned at the
                        // all-vendors level.
                        var vendorOverride = publishingOptions.Clone();
                        WriteVendorOverlay(vendor, context, rco =>
                        {
                            rco.PublishingOptionsOverride = vendorOverride;
                        });

                        // Write any Product overlays
                        foreach (var product in vendor.Products)
                        {
                            var productOverride = publishingOptions.Clone();
                            WriteProductOverlay(product, context, rco =>
                            {
                                rco.PublishingOptionsOverride = productOverride;
                            });
                        }
                    }
                }
                else
                {
                    // Clear ProductType overlay
                    WriteAllVendorsOverlay(allVendors, context, rco =>
                    {
                        // When the dialog is not customized, the override is set to null at every
                        // level instead of being filled with tenant defaults.
                        rco.PublishingOptionsOverride = null;
                    });

                    // Clear any Vendor overlays
                    foreach (var vendor in allVendors.Vendors)
                    {
                        WriteVendorOverlay(vendor, context, rco =>
                        {
                            rco.PublishingOptionsOverride = null;
                        });

                        // Clear any Product overlays
                        foreach (var product in vendor.Products)
                        {
                            WriteProductOverlay(product, context, rco =>
                            {
                                rco.PublishingOptionsOverride = null;
                            });
                        }
                    }
                }

                // Both branches report SuccessWithChanges because overlays were written either
                // way. Only closing the dialog without confirming gives Cancelled.
                return ContextMenuActionResult.SuccessWithChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }
        catch (Exception ex)
        {
            // Any exception from resolving, showing or writing is shown to the user and returned
            // as Failed with the same message. This method does not undo overlays that were
            // written before the exception.
            _messageDialogService.ShowError(
                $"Error overriding Win32 options for all vendors: {ex.Message}",
                "Override Error");
            return ContextMenuActionResult.Failed(ex.Message);
        }
    }

    #endregion

    /// <summary>
    /// Handles package info for a product
    /// </summary>
    private async Task<ContextMenuActionResult> ShowPackageInfoForProduct(Product product, ContextMenuActionContext context)
    {
        // Asks for the DTOs of this one product under the current ProductType, passing the vendor
        // and product ids as strings.
        var packages = await _subFormFactory.Retrieve<IPackageRepository>()
            .GetPackageDtos(context.ProductType, product.VendorId.ToString(), product.ProductId.ToString());

        // Diagnostic: record how many packages were returned and how many
        // of them are expired.
        int dtoCount = packages?.Count ?? 0;
        // A null result counts as zero packages and zero expired ones, so the log line never fails
        // on a missing list.
        int expiredDtos = packages?.Count(p => p.PublicationState == WsusPublicationState.Expired) ?? 0;
        _logger ?.LogInformation(
            $"[AB#43044][ShowPackageInfoForProduct] product={product.Name} " +
            $"productId={product.ProductId} IsExpired={product.IsExpired} " +
            $"dtoCount={dtoCount} expiredDtos={expiredDtos}");

        // With no packages returned, a product the catalog marks as expired
        // is reported as expired; otherwise the generic "No packages" dialog is shown.
        if ((packages == null || packages.Count == 0) && product.IsExpired)
        {
            _messageDialogService.Show(
                $"{product.Name} has expired in the Contoso catalog and is no longer " +
                "published. Sync requests for this product will complete without publishing " +
                "any content.",
                "Product expired in catalog");
            return ContextMenuActionResult.SuccessNoChanges();
        }

        // Reached with an empty or null list only when the product is not marked expired.
        if (packages == null || packages.Count == 0)
        {
            _messageDialogService.Show(
                $"No packages found for {product.Name}.",
                "No Packages Available");
            return ContextMenuActionResult.SuccessNoChanges();
        }

        // Packages were returned, but every one of them is already expired.
        bool allExpired = packages.All(p => p.PublicationState == WsusPublicationState.Expired);
        // packages is non-empty here, so All cannot be vacuously true. For example, three DTOs
        // with two Expired give false and the details view opens.
        if (allExpired)
        {
            _messageDialogService.Show(
                $"{product.Name} has expired in the Contoso catalog and is no longer " +
                "published. Sync requests for this product will complete without publishing " +
                "any content.",
                "Product expired in catalog");
            return ContextMenuActionResult.SuccessNoChanges();
        }

        var coreSettings = _coreSettingsService.GetCoreSettings();
        // A missing core-settings object and a null repository path both become an empty string
        // before reaching the view.
        string? localContentRepository = coreSettings?.LocalContentRepository ?? string.Empty;

        // The nested interpolation yields a title such as "Package Information for  - Vendor: V1,
        // Product: P1" for vendor V1 and product P1, with two spaces before the dash.
        var sdpDetailsView = _subFormFactory.CreateSdpDetailsView(
            packages,
            $"{$"Package Information for "} - {"Vendor: " + product.VendorName + ", Product: " + product.Name}",
            localContentRepository);

        // The dialog result is not read; the action reports SuccessNoChanges however the view is
        // closed.
        sdpDetailsView.ShowDialog();

        return ContextMenuActionResult.SuccessNoChanges();
    }

    /// <summary>
    /// Handles package info for a vendor
    /// </summary>
    private async Task<ContextMenuActionResult> ShowPackageInfoForVendor(Vendor vendor, ContextMenuActionContext context)
    {
        // Same flow as the product variant, but with null as the product id and without the
        // expired-product checks.
        var packages = await _subFormFactory.Retrieve<IPackageRepository>()
            .GetPackageDtos(context.ProductType, vendor.VendorId.ToString(), null);

        if (packages == null || packages.Count == 0)
        {
            _messageDialogService.Show(
                $"No packages found for {vendor.Name}.",
                "No Packages Available");
            return ContextMenuActionResult.SuccessNoChanges();
        }

        var coreSettings = _coreSettingsService.GetCoreSettings();
        string? localContentRepository = coreSettings?.LocalContentRepository ?? string.Empty;

        var sdpDetailsView = _subFormFactory.CreateSdpDetailsView(
            packages,
            $"{$"Package Information for "} - {"Vendor: " + vendor.Name}",
            localContentRepository);

        sdpDetailsView.ShowDialog();

        return ContextMenuActionResult.SuccessNoChanges();
    }

    /// <summary>
    /// Handles package info for all vendors
    /// </summary>
    private async Task<ContextMenuActionResult> ShowPackageInfoForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
    {
        // Both the vendor and product ids are null, so the request is limited only by the current
        // ProductType.
        var packages = await _subFormFactory.Retrieve<IPackageRepository>()
            .GetPackageDtos(context.ProductType, null, null);

        if (packages == null || packages.Count == 0)
        {
            _messageDialogService.Show(
                "No packages found.",
                "No Packages Available");
            return ContextMenuActionResult.SuccessNoChanges();
        }

        var coreSettings = _coreSettingsService.GetCoreSettings();
        string? localContentRepository = coreSettings?.LocalContentRepository ?? string.Empty;

        var sdpDetailsView = _subFormFactory.CreateSdpDetailsView(
            packages,
            "Package Information for All Vendors",
            localContentRepository);

        sdpDetailsView.ShowDialog();

        return ContextMenuActionResult.SuccessNoChanges();
    }

    /// <summary>
    /// Handles republish toggle for a product
    /// </summary>
    private ContextMenuActionResult ManageRepublishForProduct(Product product, ContextMenuActionContext context)
    {
        // Flags are looked up by product type, package source, product id and tenant id. The
        // RepublishFlag written at the end carries the same four keys.
        var existingFlags = _coreSettingsService.GetProductFlags(
            context.ProductType,
            context.PackageSource,
            product.ProductId,
            context.TenantId);

        // A product with no stored flags, or one not IsSelected, has no saved selection yet.
        // Answering Yes returns a failed result with ErrorMessage SAVE_REQUIRED rather than
        // Cancelled, and no flag is written on either answer.
        if (existingFlags?.IsSelected != true)
        {
            var saveResult = _messageDialogService.ShowQuestion(
                "You must save before selecting Republish on a newly selected product. Would you like to save?",
                "Save Settings?");
            if (saveResult == MessageDialogResult.Yes)
            {
                return new ContextMenuActionResult { Success = false, HasChanges = false, ErrorMessage = "SAVE_REQUIRED" };
            }
            return ContextMenuActionResult.Cancelled();
        }

        bool currentlyMarked = existingFlags?.RepublishProduct ?? false;
        bool markAsRepublish = false;
        // The stored reassign and supersede values become the defaults for the new flag in the
        // branches that leave them untouched.
        bool markToReassign = existingFlags?.RepublishFlag?.RecreateAssignments ?? false;
        bool supersedeUpdates = existingFlags?.RepublishFlag?.SupersedesOriginalUpdate ?? false;

        // For WsusUpdate, an unmarked product is marked only after the user confirms, and the
        // supersede question then decides supersedeUpdates. An already marked product skips every
        // prompt and keeps markAsRepublish false, so it is unmarked. Its stored reassign and
        // supersede values are written back unchanged.
        if (context.ProductType == ProductType.WsusUpdate)
        {
            if (!currentlyMarked)
            {
                var result = _messageDialogService.ShowQuestion(
                    "Are you sure you want to mark these update(s) for republishing?\n\nScenarios for republishing:\n" +
                    "• Content for the update(s) no longer exists in the WSUSContent folder, causing the updates to fail to download into a deployment package in ConfigMgr.\n" +
                    "• Custom options changed. For example, you added pre/post script(s) that were not enabled when this product was initially published with full content.\n" +
                    "• The WSUS Signing Certificate was updated, and you want to ensure the update(s) are using the new certificate.\n\n" +
                    "Note: Republished update(s) will not appear in ConfigMgr until the next Publishing Service Sync is complete and your ConfigMgr Software Update Point is synchronized.\n\n" +
                    "You can manually initiate a Publishing Service Sync from the Sync Schedule tab.",
                    "Republish Update(s)");

                if (result == MessageDialogResult.Yes)
                {
                    if (currentlyMarked == false)
                    {
                        supersedeUpdates = _messageDialogService.ShowQuestion(
                            "Would you like to automatically supersede any previously published update(s) for these product(s) when they are republished as a new update?\n\nTip: If you prefer to have the previously published update(s) become expired in ConfigMgr/WSUS, you can run the Modify Published Updates wizard in the Updates Options and select the previously published update(s), then choose Decline Selected Updates.\n\nNote: We do not recommend deleting the previously published update(s) because they will republish and may cause hash validation issues if clients attempt to install them. Additionally, note that if you select 'No,' the previously published update(s) will remain active and have identical applicability rules to the new republished updates.",
                            "Supersede Previously Published Update(s)?") == MessageDialogResult.Yes;
                    }
                    markAsRepublish = !currentlyMarked; // Toggle republish flag
                }
                else
                {
                    // Answering No to the first question ends the action without touching the
                    // stored flag.
                    return ContextMenuActionResult.Cancelled();
                }
            }
        }
        else if (IsIntuneProduct(context.ProductType))
        {
            // For Intune types, unmarking also clears RecreateAssignments while supersedeUpdates
            // keeps its stored value. Marking asks only whether to recreate assignments.
            if (currentlyMarked)
            {
                markToReassign = false;
                markAsRepublish = false; // Toggle to false
            }
            else
            {
                markToReassign = _messageDialogService.ShowQuestion(
                    "Do you want to recreate the assignment(s) for the republished application?",
                    "Recreate Assignment(s)") == MessageDialogResult.Yes;
                markAsRepublish = !currentlyMarked; // Toggle to true
            }
        }
        else
        {
            // Any other type toggles without prompts and always writes false for reassign and
            // supersede. For example, a marked product is stored as republish false, reassign
            // false, supersede false.
            markToReassign = false;
            supersedeUpdates = false;
            markAsRepublish = !currentlyMarked; // Toggle
        }

        var updateFlag = new RepublishFlag(product.ProductId,
                                           context.ProductType,
                                           context.PackageSource,
                                           markAsRepublish,
                                           markToReassign,
                                           supersedeUpdates,
                                           context.TenantId);
        // Stored through the single-product UpdateRepublishFlag. The result is SuccessNoChanges
        // even though a stored flag changed, as with the other flag-only actions.
        _coreSettingsService.UpdateRepublishFlag(updateFlag);

        return ContextMenuActionResult.SuccessNoChanges();
    }

    /// <summary>
    /// Handles republish for a vendor
    /// </summary>
    private ContextMenuActionResult ManageRepublishForVendor(Vendor vendor, ContextMenuActionContext context)
    {
        // Unsaved tree edits block the action. Here the check is context.HasChanges, not the
        // stored IsSelected flag used by the product variant; Yes again yields the SAVE_REQUIRED
        // result.
        if (context.HasChanges)
        {
            var saveResult = _messageDialogService.ShowQuestion(
                "You must save your product selections before selecting Republish. Would you like to save?",
                "Save Settings?");
            if (saveResult == MessageDialogResult.Yes)
            {
                return new ContextMenuActionResult { Success = false, HasChanges = false, ErrorMessage = "SAVE_REQUIRED" };
            }
            return ContextMenuActionResult.Cancelled();
        }

        bool reassignApps = false;
        bool supersedeUpdates = false;

        // Unlike the product variant there is no toggle, so a confirmed vendor is always marked
        // for republish. Only the WsusUpdate and Intune prompts vary the two options.
        if (context.ProductType == ProductType.WsusUpdate)
        {
            var result = _messageDialogService.ShowQuestion(
                "Are you sure you want to mark these update(s) for republishing?\n\nScenarios for republishing:\n" +
                "• Content for the update(s) no longer exists in the WSUSContent folder, causing the updates to fail to download into a deployment package in ConfigMgr.\n" +
                "• Custom options changed. For example, you added pre/post script(s) that were not enabled when this product was initially published with full content.\n" +
                "• The WSUS Signing Certificate was updated, and you want to ensure the update(s) are using the new certificate.\n\n" +
                "Note: Republished update(s) will not appear in ConfigMgr until the next Publishing Service Sync is complete and your ConfigMgr Software Update Point is synchronized.\n\n" +
                "You can manually initiate a Publishing Service Sync from the Sync Schedule tab.",
                "Republish Update(s)");

            if (result == MessageDialogResult.Yes)
            {
                supersedeUpdates = _messageDialogService.ShowQuestion(
                    "Would you like to automatically supersede any previously published update(s) for these product(s) when they are republished as a new update?\n\nTip: If you prefer to have the previously published update(s) become expired in ConfigMgr/WSUS, you can run the Modify Published Updates wizard in the Updates Options and select the previously published update(s), then choose Decline Selected Updates.\n\nNote: We do not recommend deleting the previously published update(s) because they will republish and may cause hash validation issues if clients attempt to install them.",
                    "Supersede Previously Published Update(s)?") == MessageDialogResult.Yes;
            }
            else
            {
                return ContextMenuActionResult.Cancelled();
            }
        }
        else if (IsIntuneProduct(context.ProductType))
        {
            // Intune types get only the reassign question. Any other type gets no prompt and
            // writes false for both options.
            reassignApps = _messageDialogService.ShowQuestion(
                    "Do you want to recreate the assignment(s) for the republished application?",
                    "Recreate Assignment(s)") == MessageDialogResult.Yes;
        }

        // Built with the vendor id and stored through UpdateRepublishFlags (plural), unlike the
        // single-product UpdateRepublishFlag call.
        var updateFlag = new RepublishFlag(vendor.VendorId,
                                               context.ProductType,
                                               context.PackageSource,
                                               true, // markAsRepublish
                                               reassignApps,
                                               supersedeUpdates,
                                               context.TenantId);
        _coreSettingsService.UpdateRepublishFlags(updateFlag);
        return ContextMenuActionResult.SuccessNoChanges();
    }

    /// <summary>
    /// Handles republish for all vendors
    /// </summary>
    private ContextMenuActionResult ManageRepublishForAllVendors(AllVendors allVendors, ContextMenuActionContext context)
    {
        // Same save gate, prompts and always-mark behaviour as the vendor variant.
        if (context.HasChanges)
        {
            var saveResult = _messageDialogService.ShowQuestion(
                "You must save your product selections before selecting Republish. Would you like to save?",
                "Save Settings?");
            if (saveResult == MessageDialogResult.Yes)
            {
                return new ContextMenuActionResult { Success = false, HasChanges = false, ErrorMessage = "SAVE_REQUIRED" };
            }
            return ContextMenuActionResult.Cancelled();
        }

        bool reassignApps = false;
        bool supersedeUpdates = false;

        if (context.ProductType == ProductType.WsusUpdate)
        {
            var result = _messageDialogService.ShowQuestion(
                "Are you sure you want to mark these update(s) for republishing?\n\nScenarios for republishing:\n" +
                "• Content for the update(s) no longer exists in the WSUSContent folder, causing the updates to fail to download into a deployment package in ConfigMgr.\n" +
                "• Custom options changed. For example, you added pre/post script(s) that were not enabled when this product was initially published with full content.\n" +
                "• The WSUS Signing Certificate was updated, and you want to ensure the update(s) are using the new certificate.\n\n" +
                "Note: Republished update(s) will not appear in ConfigMgr until the next Publishing Service Sync is complete and your ConfigMgr Software Update Point is synchronized.\n\n" +
                "You can manually initiate a Publishing Service Sync from the Sync Schedule tab.",
                "Republish Update(s)");

            if (result == MessageDialogResult.Yes)
            {
                supersedeUpdates = _messageDialogService.ShowQuestion(
                    "Would you like to automatically supersede any previously published update(s) for these product(s) when they are republished as a new update?\n\nTip: If you prefer to have the previously published update(s) become expired in ConfigMgr/WSUS, you can run the Modify Published Updates wizard in the Updates Options and select the previously published update(s), then choose Decline Selected Updates.\n\nNote: We do not recommend deleting the previously published update(s) because they will republish and may cause hash validation issues if clients attempt to install them.",
                    "Supersede Previously Published Update(s)?") == MessageDialogResult.Yes;
            }
            else
            {
                return ContextMenuActionResult.Cancelled();
            }
        }
        else if (IsIntuneProduct(context.ProductType))
        {
            reassignApps = _messageDialogService.ShowQuestion(
                    "Do you want to recreate the assignment(s) for the republished application?",
                    "Recreate Assignment(s)") == MessageDialogResult.Yes;
        }

        // This RepublishFlag constructor takes no vendor or product id, only type, source, the
        // three booleans and tenant.
        var updateFlag = new RepublishFlag(context.ProductType,
                                               context.PackageSource,
                                               true, // markAsRepublish
                                               reassignApps,
                                               supersedeUpdates,
                                               context.TenantId);
        _coreSettingsService.UpdateRepublishFlags(updateFlag);
        return ContextMenuActionResult.SuccessNoChanges();
    }

    /// <summary>
    /// Handles PublishNow for all vendors
    /// </summary>
    private ContextMenuActionResult SetPublishNowForAllVendors(AllVendors allVendors, bool publishNow, ContextMenuActionContext context)
    {
        // The flag is built before asking and written only after Yes. The question is asked
        // whether publishNow is true or false.
        var publishNowFlags = new PublishNowFlag(context.ProductType,
                                                     context.PackageSource,
                                                     publishNow,
                                                     context.TenantId);

        var dialogResult = _messageDialogService.ShowQuestion(
            "Are you sure you want to mark these product(s) to be processed during the next manual sync? This is a selective sync with a subset of products being processed.",
            "Selective Sync for All Products");

        if (dialogResult == MessageDialogResult.Yes)
        {
            // A false return from UpdatePublishNowFlags gives Cancelled, the same result as
            // answering No.
            bool success = _coreSettingsService.UpdatePublishNowFlags(publishNowFlags);
            if (success)
            {
                return ContextMenuActionResult.SuccessNoChanges();
            }
        }

        return ContextMenuActionResult.Cancelled();
    }

    /// <summary>
    /// Handles PublishNow for a vendor
    /// </summary>
    private ContextMenuActionResult SetPublishNowForVendor(Vendor vendor, bool publishNow, ContextMenuActionContext context)
    {
        // Same as the all-vendors variant except that the flag carries the vendor id and the
        // prompt title names the vendor.
        var publishNowFlag = new PublishNowFlag(vendor.VendorId,
                                                    context.ProductType,
                                                    context.PackageSource,
                                                    publishNow,
                                                    context.TenantId);
        var dialogResult = _messageDialogService.ShowQuestion(
            "Are you sure you want to mark these product(s) to be processed during the next manual sync? This is a selective sync with a subset of products being processed.",
            $"Selective Sync for {vendor.Name}");

        if (dialogResult == MessageDialogResult.Yes)
        {
            bool success = _coreSettingsService.UpdatePublishNowFlags(publishNowFlag);
            if (success)
            {
                return ContextMenuActionResult.SuccessNoChanges();
            }
        }

        return ContextMenuActionResult.Cancelled();
    }

    /// <summary>
    /// Handles PublishNow for a product
    /// </summary>
    private ContextMenuActionResult SetPublishNowForProduct(Product product, bool publishNow, ContextMenuActionContext context)
    {
        // Unchecking PublishNow clears the flag silently, without a prompt.
        if (!publishNow)
        {
            var publishNowFlagOff = new PublishNowFlag(product.ProductId,
                                                       context.ProductType,
                                                       context.PackageSource,
                                                       publishNow,
                                                       context.TenantId);
            _logger?.LogDebug($"[Bug41393][SetPublishNowForProduct] clearing PublishNow flag silently: product={product.Name} productId={product.ProductId}");
            // Uses the single-product UpdatePublishNowFlag, as the confirmed path below does. A
            // false return gives Cancelled.
            bool successOff = _coreSettingsService.UpdatePublishNowFlag(publishNowFlagOff);
            if (successOff)
            {
                return ContextMenuActionResult.SuccessNoChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        var dialogResult = _messageDialogService.ShowQuestion(
            "Are you sure you want to mark these product(s) to be processed during the next manual sync? This is a selective sync with a subset of products being processed.",
            $"Selective Sync for {product.Name}");

        if (dialogResult == MessageDialogResult.Yes)
        {
            // On this path publishNow is true, and the flag is built only after the user confirms.
            var publishNowFlag = new PublishNowFlag(product.ProductId,
                                                    context.ProductType,
                                                    context.PackageSource,
                                                    publishNow,
                                                    context.TenantId);
            bool success = _coreSettingsService.UpdatePublishNowFlag(publishNowFlag);
            if (success)
            {
                return ContextMenuActionResult.SuccessNoChanges();
            }
        }

        return ContextMenuActionResult.Cancelled();
    }

    #region Conflicting Process Management

    /// <summary>
    /// Handles manage conflicting process settings for a product.
    /// </summary>
    private ContextMenuActionResult ManageBlockingProcessesForProduct(Product product, ContextMenuActionContext context)
    {
        // The shared core-settings object supplies the branding shown in the dialog and receives
        // the edited branding afterwards.
        var coreSettings = _coreSettingsService.GetCoreSettings();

        // The dialog receives this as isUserBasedApp: true only for products that install for the user.
        bool cpConfigAllowed = product.InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.User;

        // The product's effective overlay supplies the current policy, customized lists and
        // runtime.
        var effective = ResolveProductRco(product, context);
        // The runtime stays 0 for types that are neither ConfigMgr nor Intune.
        int currentMaxRuntime = 0;
        PublishingOptions? currentIntune = null;
        // ConfigMgr is tested before the Intune check, so it always reads MaxRuntime from the
        // overlay rather than from the publishing options.
        if (context.ProductType is ProductType.ConfigMgrApp or ProductType.ConfigMgrCustomApp or ProductType.ConfigMgrWinGetApp)
        {
            currentMaxRuntime = effective.MaxRuntime;
        }
        else if (IsIntuneProduct(context.ProductType))
        {
            currentIntune = effective.PublishingOptionsOverride;
            // For Intune types the runtime falls back from the overlay's override to the tenant
            // defaults, then to 0. For example, a null override and a tenant MaxRunTime of 60 give
            // 60.
            currentMaxRuntime = currentIntune?.MaxRunTime ?? context.CurrentTenant?.PublishingSettings?.MaxRunTime ?? 0;
        }

        // Both the overlay's customized kill and skip lists and the product's own lists are
        // passed, along with the tenant, multitenant flag and the runtime found above.
        var view = _subFormFactory.CreateConflictingProcessOptionsView(
            effective.BlockingProcessManagementPolicy,
            coreSettings.CompanyLogoImagePath,
            coreSettings.OrganizationName,
            effective.CustomizedKillProcessList,
            product.KillProcessList,
            effective.CustomizedSkipProcessList,
            product.SkipProcessList,
            context.CurrentTenant,
            context.IsMultitenantEnabled,
            context.ProductType,
            allowProcessBlock: true,
            isUserBasedApp: cpConfigAllowed,
            currentMaxRuntime: currentMaxRuntime,
            publishingOptionsOverride: currentIntune);

        if (view.ShowDialog() == true)
        {
            var viewModel = view.DataContext as ConflictingProcessOptionsViewModel;

            // Dialog branding is written onto the shared core-settings object for every product
            // type, not only for Intune.
            coreSettings.CompanyLogoImagePath = viewModel.CompanyLogoPath;
            coreSettings.OrganizationName = viewModel.OrganizationName;

            // For Intune with a current tenant, the tenant's branding is carried into
            // coreSettings.IntuneTenants. A tenant not yet listed is added. A listed entry that is
            // a different instance gets six branding and notification fields copied, and the same
            // instance needs no copying.
            if (IsIntuneProduct(context.ProductType) && context.CurrentTenant is not null && coreSettings.IntuneTenants is not null)
            {
                var tenantEntry = coreSettings.IntuneTenants.FirstOrDefault(t => t.Id == context.CurrentTenant.Id);
                if (tenantEntry is null)
                {
                    coreSettings.IntuneTenants.Add(context.CurrentTenant);
                    _logger?.LogDebug(
                        $"[TenantBranding] ManageBlockingProcesses added tenant to IntuneTenants for persistence: tenantId={context.CurrentTenant.Id} " +
                        $"override={context.CurrentTenant.OverrideCompanyLogoPath} path='{context.CurrentTenant.CompanyLogoPath}' " +
                        $"orgName='{context.CurrentTenant.OrganizationName}'.");
                }
                else if (!ReferenceEquals(tenantEntry, context.CurrentTenant))
                {
                    tenantEntry.CompanyLogoPath = context.CurrentTenant.CompanyLogoPath;
                    tenantEntry.OrganizationName = context.CurrentTenant.OrganizationName;
                    tenantEntry.OverrideCompanyLogoPath = context.CurrentTenant.OverrideCompanyLogoPath;
                    tenantEntry.OverrideEnduserNotificationLocalization = context.CurrentTenant.OverrideEnduserNotificationLocalization;
                    tenantEntry.LastSelectedNotificationIntent = context.CurrentTenant.LastSelectedNotificationIntent;
                    tenantEntry.LastSelectedNotificationLanguage = context.CurrentTenant.LastSelectedNotificationLanguage;
                    _logger?.LogDebug(
                        $"[TenantBranding] ManageBlockingProcesses synced branding to IntuneTenants entry: tenantId={tenantEntry.Id} " +
                        $"override={tenantEntry.OverrideCompanyLogoPath} path='{tenantEntry.CompanyLogoPath}' " +
                        $"orgName='{tenantEntry.OrganizationName}' lastIntent={tenantEntry.LastSelectedNotificationIntent} " +
                        $"lastLanguage='{tenantEntry.LastSelectedNotificationLanguage}'.");
                }
            }

            // Captured from the view model before the overlay callback runs, and used inside it.
            var killList = viewModel.CustomizedKillProcessList;
            var skipList = viewModel.CustomizedSkipProcessList;
            var adjustedMaxRuntime = viewModel.AdjustedMaxRuntime;

            WriteProductOverlay(product, context, rco =>
            {
                // The policy is stored as a Clone() of the view model's model rather than the view
                // model's own reference.
                rco.BlockingProcessManagementPolicy = (BlockingProcessManagementPolicy)viewModel.Policy.Model.Clone();
                rco.CustomizedKillProcessList = killList;
                rco.CustomizedSkipProcessList = skipList;

                // An adjusted runtime of 0 leaves any stored runtime as it was. For example, 90 on
                // a ConfigMgr app sets rco.MaxRuntime to 90.
                if (adjustedMaxRuntime > 0)
                {
                    if (context.ProductType is ProductType.ConfigMgrApp or ProductType.ConfigMgrCustomApp or ProductType.ConfigMgrWinGetApp)
                    {
                        rco.MaxRuntime = adjustedMaxRuntime;
                    }
                    else if (IsIntuneProduct(context.ProductType))
                    {
                        // Uses a clone of the dialog's override when it has one, else keeps the
                        // overlay's existing override. If both are null, the runtime has nowhere
                        // to go and is not stored.
                        rco.PublishingOptionsOverride = viewModel.PublishingOptionsOverride?.Clone() ?? rco.PublishingOptionsOverride;
                        if (rco.PublishingOptionsOverride is not null)
                        {
                            rco.PublishingOptionsOverride.MaxRunTime = adjustedMaxRuntime;
                        }
                    }
                }
            });

            // Reported as SuccessWithChanges because an overlay was written, unlike the flag-only
            // actions above.
            return ContextMenuActionResult.SuccessWithChanges();
        }

        return ContextMenuActionResult.Cancelled();
    }

    /// <summary>
    /// Handles manage conflicting process settings for a vendor
    /// </summary>
    private ContextMenuActionResult ManageBlockingProcessesForVendor(Vendor vendor, ContextMenuActionContext context)
    {
        // Supplies the branding shown in the dialog and receives the edited branding when the
        // dialog is confirmed.
        var coreSettings = _coreSettingsService.GetCoreSettings();
        // At vendor level no process lists are shown or edited. Only the policy and branding can
        // change, and the dialog treats the vendor's products as installed for the system.
        var view = _subFormFactory.CreateConflictingProcessOptionsView(
            ResolveVendorRco(vendor, context).BlockingProcessManagementPolicy,
            coreSettings.CompanyLogoImagePath,
            coreSettings.OrganizationName,
            context.CurrentTenant,
            context.IsMultitenantEnabled,
            context.ProductType,
            allowProcessBlock: true,
            isUserBasedApp: false);

        if (view.ShowDialog() == true)
        {
            var viewModel = view.DataContext as ConflictingProcessOptionsViewModel;

            // As at product level, confirmed branding goes straight onto the shared core-settings
            // object.
            coreSettings.CompanyLogoImagePath = viewModel.CompanyLogoPath;
            coreSettings.OrganizationName = viewModel.OrganizationName;

            // Set the vendor overlay
            WriteVendorOverlay(vendor, context, rco =>
            {
                // Only the policy is written on the vendor overlay. Its lists and runtime are left
                // as they were.
                rco.BlockingProcessManagementPolicy = (BlockingProcessManagementPolicy)viewModel.Policy.Model.Clone();
            });

            // Update products
            foreach (var product in vendor.Products)
            {
                // Each product under the vendor is then passed to
                // ApplyBlockingProcessPolicyToProduct with the same view model.
                ApplyBlockingProcessPolicyToProduct(product, viewModel, context);
            }

            return ContextMenuActionResult.SuccessWithChanges();
        }

        // Closing the dialog without confirming leaves both the branding and all overlays
        // unchanged.
        return ContextMenuActionResult.Cancelled();
    }

    #endregion
}
