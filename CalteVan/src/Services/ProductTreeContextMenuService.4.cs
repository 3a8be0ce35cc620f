/*
 * Handles context-menu actions on the product tree, either for a whole product or for one
 * configuration of a product. Most option editors follow the same path: resolve the effective
 * right-click options, open a dialog from _subFormFactory, and on acceptance write the dialog's
 * values through a configuration or product overlay writer. The flag actions (pause, republish,
 * publish-now, recreate detection) read and store flags through _coreSettingsService instead. The
 * public dispatchers pick a handler by testing the selected tree item's type. The command-line and
 * configuration return-code editors temporarily replace product.RightClickOptions and restore it
 * in a finally block.
 */
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json;
using velveren.Logger.Extensions;
using RallaTix.Shared.Interfaces;
using AlroRex.Common.Helpers;
using AlroRex.Constants;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using PelbeFen.Constants;
using static PelbeFen.Enums;
using PelbeFen.Extensions;
using TordeNia;
using CalteVan.DI;
using CalteVan.View;
using CalteVan.ViewModel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace CalteVan.Services
{
    /// <summary>
    /// Service that handles context menu operations for the product tree view
    /// </summary>
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        /// <summary>
        /// Opens the additional-command-line dialog for one configuration, optionally with one
        /// section pre-expanded, and writes the accepted values into that configuration's overlay.
        /// It returns SuccessWithChanges only when WriteConfigurationOverlayIfChanged reports a
        /// difference. It returns SuccessNoChanges when the dialog is accepted with identical
        /// values, Cancelled when the dialog is dismissed, and Failed after an error dialog for any
        /// exception.
        /// </summary>
        private ContextMenuActionResult ModifyCommandLineForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context, CommandLineDialogSection expandSection)
        {
            var product = selection.Product;
            var config = selection.Configuration;

            try
            {
                // Temporarily swap in the configuration's options while the dialog is open
                var contextRco = ResolveConfigurationRco(product, config, context);
                // The product's own options are saved before the swap; without the restore below,
                // the product would keep the configuration's options as its own after the dialog
                // closes.
                var origRco2 = product.RightClickOptions;
                product.RightClickOptions = contextRco;

                try
                {
                    var additionalCommandLineView = _subFormFactory.CreateAdditionalCommandLineView(product, context.ProductType, context.UseProgramDataForLogging);
                    // None leaves the dialog's default expansion alone. Any other value expands
                    // exactly one section and collapses the other; for example, SelfUpdater sets
                    // IsSelfUpdaterSectionExpanded to true and IsLoggingSectionExpanded to false.
                    if (expandSection != CommandLineDialogSection.None)
                    {
                        // The pattern match means a view whose DataContext is some other type
                        // simply skips the pre-expansion instead of throwing.
                        if (additionalCommandLineView.DataContext is AdditionalCommandLineViewModel viewModel)
                        {
                            viewModel.IsLoggingSectionExpanded = expandSection == CommandLineDialogSection.Logging;
                            viewModel.IsSelfUpdaterSectionExpanded = expandSection == CommandLineDialogSection.SelfUpdater;
                        }
                    }

                    // ShowDialog returns bool?, so only an explicit true counts as acceptance;
                    // false and null both fall through to Cancelled.
                    if (additionalCommandLineView.ShowDialog() == true)
                    {
                        var vm = (AdditionalCommandLineViewModel)additionalCommandLineView.DataContext;

                        // The dialog's final values are captured in locals, and the overlay
                        // callback assigns those captured values rather than reading the view
                        // model again.
                        var newAdditionalArgs = vm.AdditionalArguments;
                        var newCommandLineOverride = vm.CommandLineOverride;
                        var newDisableSelfUpdater = vm.IsDisableSelfUpdaterEnabled;
                        var supportsSelfUpdater = vm.SupportsSelfUpdater;

                        // The overlay receives the result of CloneModel, not the
                        // ProductLoggingOptions instance held by the dialog's view model.
                        var cloneLogging = vm.LoggingViewModel.ProductLoggingOptions.CloneModel();
                        var changed = WriteConfigurationOverlayIfChanged(product, config, context, rco =>
                        {
                            rco.AdditionalArg = newAdditionalArgs;
                            rco.CommandLineOverride = newCommandLineOverride;
                            // The self-updater flag is written only when the dialog reports
                            // support for it. Otherwise the overlay keeps whatever value it
                            // already had.
                            if (supportsSelfUpdater)
                                rco.IsDisableSelfUpdaterEnabled = newDisableSelfUpdater;
                            rco.LoggingOptions = cloneLogging;
                        });

                        return changed ? ContextMenuActionResult.SuccessWithChanges() : ContextMenuActionResult.SuccessNoChanges();
                    }

                    return ContextMenuActionResult.Cancelled();
                }
                finally
                {
                    // Runs on acceptance, on cancellation and on exceptions, including one thrown
                    // by the overlay writer, so the product's options are back in place before the
                    // outer catch reports the error.
                    product.RightClickOptions = origRco2;
                }
            }
            catch (Exception ex)
            {
                // Any exception from option resolution, the dialog or the overlay write is shown
                // to the user and returned as Failed with the same message, so the caller receives
                // a result instead of an exception.
                _messageDialogService.ShowError($"Error modifying command line: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Edits the transform and cab paths of one configuration. Unlike the command-line and
        /// return-code editors, this does not swap product.RightClickOptions, because the dialog is
        /// given the resolved paths directly. On acceptance both paths are written and
        /// SuccessWithChanges is returned even when they equal the previous values.
        /// </summary>
        private ContextMenuActionResult ManageMstFileForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var config = selection.Configuration;

            try
            {
                var contextRco = ResolveConfigurationRco(product, config, context);
                // The dialog is keyed by the configuration id as a string, where the product-level
                // ManageMstFile passes the product id.
                var manageMstFileView = _subFormFactory.CreateManageMstFileView(contextRco.TransformFile, contextRco.CabTransformFile, context.ProductType, config.ConfigId.ToString());

                if (manageMstFileView.ShowDialog() == true)
                {
                    var vm = (ManageMstFileViewModel)manageMstFileView.DataContext;

                    var mstPath = vm.MstFilePath;
                    var cabPath = vm.CabFilePath;
                    // Both paths are overwritten together, so a cleared path from the dialog
                    // replaces the stored one instead of leaving it in place.
                    WriteConfigurationOverlay(product, config, context, rco =>
                    {
                        rco.TransformFile = mstPath;
                        rco.CabTransformFile = cabPath;
                    });

                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing MST file: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Edits the return codes of one configuration. The configuration's options are swapped
        /// onto the product for the dialog's lifetime and restored in the finally block, with the
        /// same exception handling as the command-line editor.
        /// </summary>
        private ContextMenuActionResult ManageReturnCodesForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var config = selection.Configuration;

            try
            {
                // Temporarily swap in the configuration's options while the dialog is open
                var contextRco = ResolveConfigurationRco(product, config, context);
                var origRco = product.RightClickOptions;
                product.RightClickOptions = contextRco;

                try
                {
                    // Passes null as the catalog list, the same value ManageReturnCodes receives
                    // when its caller wants the default lookup.
                    var dlg = _subFormFactory.CreateReturnCodeView(product, contextRco.ReturnCodes, null);

                    if (dlg.ShowDialog() == true)
                    {
                        var viewModel = dlg.DataContext as ReturnCodesViewModel;
                        WriteConfigurationOverlay(product, config, context, rco =>
                        {
                            // The overlay list is cleared and refilled with the dialog's entries
                            // in the dialog's order. Unlike the product-level ManageReturnCodes,
                            // there is no HasReturnCodeOverrides check, so every entry the dialog
                            // holds is stored.
                            rco.ReturnCodes.Clear();
                            
                            foreach (var entry in viewModel.ReturnCodes)
                            {
                                rco.ReturnCodes.Add(entry.Model);
                            }
                        });

                        return ContextMenuActionResult.SuccessWithChanges();
                    }

                    return ContextMenuActionResult.Cancelled();
                }
                finally
                {
                    product.RightClickOptions = origRco;
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing return codes: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Flips the delete-shortcut setting for one configuration. A product whose
        /// ShortcutFileName is null or empty is left untouched, and because the method returns
        /// nothing, ToggleDeleteShortcut still reports SuccessWithChanges in that case.
        /// </summary>
        private void SetDeleteShortcutForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var config = selection.Configuration;

            if (string.IsNullOrEmpty(product.ShortcutFileName))
                return;

            var contextRco = ResolveConfigurationRco(product, config, context);
            // The toggle is based on the resolved configuration options, not on
            // product.RightClickOptions. For example, an effective value of true writes false into
            // the configuration overlay.
            var newValue = !contextRco.IsDeleteShortCutEnabled;
            WriteConfigurationOverlay(product, config, context, rco =>
            {
                rco.IsDeleteShortCutEnabled = newValue;
            });
        }

        /// <summary>
        /// Flips the disable-self-updater setting for one configuration. A product with zero
        /// SelfUpdaterActions is left untouched.
        /// </summary>
        private void SetDisableSelfUpdaterForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var config = selection.Configuration;

            if (product.SelfUpdaterActions.Count <= 0)
                return;

            var contextRco = ResolveConfigurationRco(product, config, context);
            // As with the shortcut toggle, the new value is the inverse of the resolved
            // configuration value, not of the product's own options.
            var newValue = !contextRco.IsDisableSelfUpdaterEnabled;
            WriteConfigurationOverlay(product, config, context, rco =>
            {
                rco.IsDisableSelfUpdaterEnabled = newValue;
            });
        }

        /// <summary>
        /// Opens the pause dialog for one configuration's pause flag. Products whose flags are
        /// missing or not selected are stopped first with a save prompt.
        /// </summary>
        private ContextMenuActionResult ManageProductPauseForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var config = selection.Configuration;

            try
            {
                // Flags are looked up by product type, package source, product id, tenant and
                // configuration id, so each configuration has its own flag record.
                var productFlag = _coreSettingsService.GetProductFlags(context.ProductType, context.PackageSource, product.ProductId, context.TenantId, config.ConfigId);

                // The != true comparison treats both a missing flag record (null) and an
                // unselected one as needing a save first.
                if (productFlag?.IsSelected != true)
                {
                    var result = _messageDialogService.ShowQuestion(
                        "You must save before changing settings on a newly selected product. Would you like to save?",
                        "Save Settings?",
                        MessageDialogButton.YesNo);

                    if (result == MessageDialogResult.Yes)
                    {
                        // Yes returns a failed result whose ErrorMessage is SAVE_REQUIRED rather
                        // than Cancelled, which lets the caller tell a request to save apart from
                        // a plain cancel. No save happens in this method.
                        return new ContextMenuActionResult { Success = false, HasChanges = false, ErrorMessage = "SAVE_REQUIRED" };
                    }

                    return ContextMenuActionResult.Cancelled();
                }

                // Create a pause flag for this configuration if none exists
                if (productFlag?.PauseFlag == null)
                {
                    // The fallback builds a ProductFlags from the configuration's identity with an
                    // empty string as its fifth argument, and that record becomes the target of
                    // the new pause flag.
                    var flag = productFlag ?? new ProductFlags(product.ProductId.Value, context.ProductType, context.PackageSource, context.TenantId, "", config.ConfigId);
                    productFlag = flag;
                    // The fresh PauseFlag is attached in memory and handed to the pause dialog as
                    // the object to edit. This method itself makes no settings-service call to
                    // store it.
                    productFlag.PauseFlag = new PauseFlag(product.ProductId, context.ProductType, context.PackageSource, null, context.TenantId, config.ConfigId);
                }

                var pauseView = _subFormFactory.CreateProductPauseView(product, productFlag.PauseFlag, context.ProductType, context.PackageSource, context.TenantId);

                // An accepted dialog returns SuccessNoChanges because whatever changed lives in
                // the pause flag given to the dialog, not in the right-click options.
                if (pauseView.ShowDialog() == true)
                {
                    return ContextMenuActionResult.SuccessNoChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing product pause: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Toggles the republish mark for one configuration and stores a freshly built
        /// RepublishFlag through _coreSettingsService. The prompts differ for ConfigMgr,
        /// Intune-type and other product types. Unselected products get the save prompt, and
        /// metadata-only configurations get a warning; both outcomes return without storing
        /// anything.
        /// </summary>
        private ContextMenuActionResult ManageRepublishForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var config = selection.Configuration;

            // Get existing product flags
            var productFlag = _coreSettingsService.GetProductFlags(context.ProductType, context.PackageSource, product.ProductId, context.TenantId, config.ConfigId);

            if (productFlag?.IsSelected != true)
            {
                var result = _messageDialogService.ShowQuestion(
                    "You must save before selecting Republish on a newly selected product. Would you like to save?",
                    "Save Settings?",
                    MessageDialogButton.YesNo);

                if (result == MessageDialogResult.Yes)
                {
                    return new ContextMenuActionResult { Success = false, HasChanges = false, ErrorMessage = "SAVE_REQUIRED" };
                }

                return ContextMenuActionResult.Cancelled();
            }

            // Cannot republish metadata-only products
            var contextRco = ResolveConfigurationRco(product, config, context);
            // MetaData is read from the resolved configuration options, so a configuration-level
            // value decides. A metadata-only configuration ends in Cancelled with its flags
            // untouched.
            if (contextRco.MetaData)
            {
                _messageDialogService.ShowWarning("Cannot republish metadata-only products.", "Metadata Only");
                return ContextMenuActionResult.Cancelled();
            }

            // The starting values come from the stored flags, and missing records default to
            // false. keepRepublishFlag is the value actually stored and starts at false.
            var republish = productFlag?.RepublishProduct ?? false;
            var keepRepublishFlag = false;
            var recreateAssignments = productFlag?.RepublishFlag?.RecreateAssignments ?? false;
            var supersede = productFlag?.RepublishFlag?.SupersedesOriginalUpdate ?? false;

            // For ConfigMgr, an already marked product gets no prompt, so keepRepublishFlag stays
            // false and the save below clears the mark. For an unmarked product, Yes leads to the
            // supersede question and stores the mark; for example, answering Yes and Yes stores
            // true with supersede true. No cancels without saving.
            if (context.ProductType == ProductType.ConfigMgr)
            {
                if (!republish)
                {
                    var result = _messageDialogService.ShowQuestion(
                        "Are you sure you want to mark these update(s) for republishing?\n\n" +
                        "Scenarios for republishing:\n" +
                        "• Content for the update(s) no longer exists in the WSUSContent folder, causing the updates to fail to download into a deployment package in ConfigMgr.\n" +
                        "• Custom options changed. For example, you added pre/post script(s) that were not enabled when this product was initially published with full content.\n" +
                        "• The WSUS Signing Certificate was updated, and you want to ensure the update(s) are using the new certificate.\n\n" +
                        "Note: Republished update(s) will not appear in ConfigMgr until the next Publishing Service Sync is complete and your ConfigMgr Software Update Point is synchronized.\n\n" +
                        "You can manually initiate a Publishing Service Sync from the Sync Schedule tab.",
                        "Republish Update(s)",
                        MessageDialogButton.YesNo);

                    if (result == MessageDialogResult.Yes)
                    {
                        if (!republish)
                        {
                            supersede = _messageDialogService.ShowQuestion(
                                "Would you like to automatically supersede any previously published update(s) for these product(s) when they are republished as a new update?\n\n" +
                                "Tip: If you prefer to have the previously published update(s) become expired in ConfigMgr/WSUS, you can run the Modify Published Updates wizard in the Updates Options and select the previously published update(s), then choose Decline Selected Updates.\n\n" +
                                "Note: We do not recommend deleting the previously published update(s) because they will republish and may cause hash validation issues if clients attempt to install them. Additionally, note that if you select 'No,' the previously published update(s) will remain active and have identical applicability rules to the new republished updates.",
                                "Supersede Previously Published Update(s)?",
                                MessageDialogButton.YesNo) == MessageDialogResult.Yes;
                        }

                        keepRepublishFlag = !republish;
                    }
                    else
                    {
                        return ContextMenuActionResult.Cancelled();
                    }
                }
            }
            else if (IsIntuneProduct(context.ProductType))
            {
                // For Intune-type products, an already marked product is cleared and its
                // recreate-assignments choice is reset. An unmarked one is marked whatever the
                // answer to the recreate-assignments question, and supersede keeps its stored
                // value.
                if (republish)
                {
                    recreateAssignments = false;
                    keepRepublishFlag = false;
                }
                else
                {
                    recreateAssignments = _messageDialogService.ShowQuestion(
                        "Do you want to recreate the assignment(s) for the republished application?",
                        "Recreate Assignment(s)",
                        MessageDialogButton.YesNo) == MessageDialogResult.Yes;

                    keepRepublishFlag = !republish;
                }
            }
            else
            {
                // Other product types - just toggle
                recreateAssignments = false;
                // Product types other than ConfigMgr and Intune carry neither extra option, so the
                // method forces both to false and only flips the mark.
                supersede = false;
                keepRepublishFlag = !republish;
            }

            // A new flag built from the computed values is handed to UpdateRepublishFlag. The
            // result is SuccessNoChanges because the flag store changed, not the right-click
            // options.
            var republishFlag = new RepublishFlag(product.ProductId, context.ProductType, context.PackageSource, keepRepublishFlag, recreateAssignments, supersede, context.TenantId, config.ConfigId);
            _coreSettingsService.UpdateRepublishFlag(republishFlag);

            return ContextMenuActionResult.SuccessNoChanges();
        }

        /// <summary>
        /// Sets or clears the publish-now mark for one configuration, with no selection check.
        /// Clearing happens without a prompt; setting requires a Yes. A false return from
        /// UpdatePublishNowFlag yields Cancelled on either path, so a rejected update looks the
        /// same as a user cancel.
        /// </summary>
        private ContextMenuActionResult SetPublishNowForConfiguration(ProductConfigurationSelection selection, bool publishNow, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var config = selection.Configuration;

            if (!publishNow)
            {
                // Silent clear — no confirmation.
                var clearFlag = new PublishNowFlag(product.ProductId, context.ProductType, context.PackageSource, publishNow, context.TenantId, config.ConfigId);
                _logger?.LogDebug($"[Bug41393][SetPublishNowForConfiguration] clearing PublishNow flag silently: product={product.Name} config={config.Name} configId={config.ConfigId}");
                // Even the silent clear reports Cancelled when UpdatePublishNowFlag returns false.
                if (_coreSettingsService.UpdatePublishNowFlag(clearFlag))
                    return ContextMenuActionResult.SuccessNoChanges();
                return ContextMenuActionResult.Cancelled();
            }

            var result = _messageDialogService.ShowQuestion(
                "Are you sure you want to mark these product(s) to be processed during the next manual sync? This is a selective sync with a subset of products being processed.",
                $"Selective Sync for {config.Name}",
                MessageDialogButton.YesNo);

            if (result == MessageDialogResult.Yes)
            {
                // publishNow is true here, because the false case returned above.
                var publishFlag = new PublishNowFlag(product.ProductId, context.ProductType, context.PackageSource, publishNow, context.TenantId, config.ConfigId);
                if (_coreSettingsService.UpdatePublishNowFlag(publishFlag))
                    return ContextMenuActionResult.SuccessNoChanges();
            }

            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Toggles the recreate-detection flag for one configuration after the same save gate used
        /// by the pause and republish actions.
        /// </summary>
        private ContextMenuActionResult ManageRecreateDetectionForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var config = selection.Configuration;

            // Get existing product flags
            var productFlag = _coreSettingsService.GetProductFlags(context.ProductType, context.PackageSource, product.ProductId, context.TenantId, config.ConfigId);

            if (productFlag?.IsSelected != true)
            {
                var result = _messageDialogService.ShowQuestion(
                    "You must save before setting flags on a newly selected product. Would you like to save?",
                    "Save Settings?",
                    MessageDialogButton.YesNo);

                if (result == MessageDialogResult.Yes)
                {
                    return new ContextMenuActionResult { Success = false, HasChanges = false, ErrorMessage = "SAVE_REQUIRED" };
                }

                return ContextMenuActionResult.Cancelled();
            }

            // A missing flag record or a stored false becomes true in the new flag; a stored true
            // becomes false.
            var recreateDetection = productFlag?.RecreateDetection ?? false;
            var recreateDetectionFlag = new RecreateDetectionFlag(product.ProductId, context.ProductType, context.PackageSource, !recreateDetection, context.TenantId, config.ConfigId);
            _coreSettingsService.UpdateRecreateDetectionFlag(recreateDetectionFlag);
            return ContextMenuActionResult.SuccessNoChanges();
        }

        /// <summary>
        /// Manages blocking processes for a selected item
        /// </summary>
        public ContextMenuActionResult ManageBlockingProcesses(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                // Types are tested in the order AllVendors, Vendor, Product,
                // ProductConfigurationSelection, and the first match wins. Any other item,
                // including null, returns Cancelled, and exceptions from the level-specific
                // handlers end in the catch below.
                if (selectedItem is AllVendors allVendors)
                    return ManageBlockingProcessesForAllVendors(allVendors, context);

                if (selectedItem is Vendor vendor)
                    return ManageBlockingProcessesForVendor(vendor, context);

                if (selectedItem is Product product)
                {
                    return ManageBlockingProcessesForProduct(product, context);
                }

                if (selectedItem is ProductConfigurationSelection cfgSelection)
                {
                    return ManageBlockingProcessesForConfiguration(cfgSelection, context);
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing blocking processes: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Manages product scripts
        /// </summary>
        public ContextMenuActionResult ManageScripts(Product product, ContextMenuActionContext context)
        {
            try
            {
                // Opens the script dialog in Operational mode, passing the product's own uninstall
                // capability. The product's options are neither resolved nor swapped here.
                var scriptManageViewModel = _subFormFactory.CreateManageScriptsView(product, product.CanBeUninstalled, ScriptManagementMode.Operational, context.ProductType, product.ProductId?.ToString());

                if (scriptManageViewModel.ShowDialog() == true)
                {
                    var vm = (ManageScriptsViewModel)scriptManageViewModel.DataContext;

                    // The view model applies its settings to the options the overlay writer
                    // supplies. The writer's boolean result chooses between SuccessWithChanges and
                    // SuccessNoChanges.
                    var changed = WriteProductOverlayIfChanged(product, context, rco => vm.ApplySettingsToRightClickOptions(rco));
                    return changed ? ContextMenuActionResult.SuccessWithChanges() : ContextMenuActionResult.SuccessNoChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing scripts: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Manages predefined scripts
        /// </summary>
        public ContextMenuActionResult ManagePredefinedScripts(Product product, ContextMenuActionContext context)
        {
            try
            {
                // Predefined mode always passes false for the uninstall argument, and nothing is
                // written through an overlay on acceptance.
                var scriptManageViewModel = _subFormFactory.CreateManageScriptsView(product, false, ScriptManagementMode.Predefined, context.ProductType, product.ProductId?.ToString());

                if (scriptManageViewModel.ShowDialog() == true)
                {
                    // When either recommended script was accepted and the target is Metadata,
                    // MetaData is switched off directly on the product's own options. Any accepted
                    // dialog reports SuccessWithChanges.
                    if (product.IsRecommendedPreScriptAccepted || product.IsRecommendedPostScriptAccepted)
                    {
                        if (context.SupportedProductTarget == SupportedProductTarget.Metadata)
                        {
                            product.RightClickOptions.MetaData = false;
                        }
                    }

                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing predefined scripts: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Modifies additional command line settings
        /// </summary>
        public ContextMenuActionResult ModifyCommandLine(Product product, ContextMenuActionContext context)
        {
            // The public entry opens the dialog with no section pre-expanded.
            return ModifyCommandLine(product, context, CommandLineDialogSection.None);
        }

        /// <summary>
        /// The product-level counterpart of ModifyCommandLineForConfiguration. It resolves options
        /// through ResolveProductRco and writes through WriteProductOverlayIfChanged.
        /// ToggleDisableSelfUpdater also reaches it, with the SelfUpdater section expanded.
        /// </summary>
        private ContextMenuActionResult ModifyCommandLine(Product product, ContextMenuActionContext context, CommandLineDialogSection expandSection)
        {
            try
            {
                var contextRco = ResolveProductRco(product, context);
                var originalProductRco = product.RightClickOptions;
                product.RightClickOptions = contextRco;

                try
                {
                    var additionalCommandLineView = _subFormFactory.CreateAdditionalCommandLineView(product, context.ProductType, context.UseProgramDataForLogging);
                    if (expandSection != CommandLineDialogSection.None)
                    {
                        if (additionalCommandLineView.DataContext is AdditionalCommandLineViewModel viewModel)
                        {
                            viewModel.IsLoggingSectionExpanded = expandSection == CommandLineDialogSection.Logging;
                            viewModel.IsSelfUpdaterSectionExpanded = expandSection == CommandLineDialogSection.SelfUpdater;
                        }
                    }

                    if (additionalCommandLineView.ShowDialog() == true)
                    {
                        var vm = (AdditionalCommandLineViewModel)additionalCommandLineView.DataContext;

                        var newAdditionalArgs = vm.AdditionalArguments;
                        var newCommandLineOverride = vm.CommandLineOverride;
                        var newDisableSelfUpdater = vm.IsDisableSelfUpdaterEnabled;
                        var supportsSelfUpdater = vm.SupportsSelfUpdater;

                        var cloneLogging = vm.LoggingViewModel.ProductLoggingOptions.CloneModel();
                        var changed = WriteProductOverlayIfChanged(product, context, rco =>
                        {
                            rco.AdditionalArg = newAdditionalArgs;
                            rco.CommandLineOverride = newCommandLineOverride;
                            if (supportsSelfUpdater)
                                rco.IsDisableSelfUpdaterEnabled = newDisableSelfUpdater;
                            rco.LoggingOptions = cloneLogging;
                        });

                        return changed ? ContextMenuActionResult.SuccessWithChanges() : ContextMenuActionResult.SuccessNoChanges();
                    }

                    return ContextMenuActionResult.Cancelled();
                }
                finally
                {
                    // Restores the product's own options whether the dialog was accepted,
                    // cancelled or failed.
                    product.RightClickOptions = originalProductRco;
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error modifying command line: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Manages MST file settings
        /// </summary>
        public ContextMenuActionResult ManageMstFile(Product product, ContextMenuActionContext context)
        {
            try
            {
                var contextRco = ResolveProductRco(product, context);
                // A product without an id passes null to the dialog instead of an id string.
                var manageMstFileView = _subFormFactory.CreateManageMstFileView(contextRco.TransformFile, contextRco.CabTransformFile, context.ProductType, product.ProductId?.ToString());

                if (manageMstFileView.ShowDialog() == true)
                {
                    var vm = (ManageMstFileViewModel)manageMstFileView.DataContext;

                    var mstPath = vm.MstFilePath;
                    var cabPath = vm.CabFilePath;
                    WriteProductOverlay(product, context, rco =>
                    {
                        rco.TransformFile = mstPath;
                        rco.CabTransformFile = cabPath;
                    });

                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing MST file: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Manages product return code settings
        /// </summary>
        /// <param name="product">The product to manage return codes for</param>
        /// <param name="context">The context menu action context</param>
        /// <param name="catalogReturnCodes">Optional catalog return codes. Pass null to use the default lookup.</param>
        public ContextMenuActionResult ManageReturnCodes(Product product, ContextMenuActionContext context, List<ReturnCodeEntry> catalogReturnCodes = null)
        {
            try
            {
                var contextRco = ResolveProductRco(product, context);
                var dlg = _subFormFactory.CreateReturnCodeView(product, contextRco.ReturnCodes, catalogReturnCodes);

                if (dlg.ShowDialog() == true)
                {
                    var viewModel = dlg.DataContext as ReturnCodesViewModel;
                    WriteProductOverlay(product, context, rco =>
                    {
                        // The list is always cleared, and entries are copied back only when the
                        // dialog reports overrides. For example, a dialog showing five codes with
                        // HasReturnCodeOverrides false leaves the overlay with zero codes.
                        rco.ReturnCodes.Clear();

                        // Only populate ReturnCodes if user has actual overrides
                        if (viewModel.HasReturnCodeOverrides)
                        {
                            foreach (var entry in viewModel.ReturnCodes)
                            {
                                rco.ReturnCodes.Add(entry.Model);
                            }
                        }
                    });

                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing return codes: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Toggles delete shortcut setting
        /// </summary>
        public ContextMenuActionResult ToggleDeleteShortcut(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                // Every matched level reports SuccessWithChanges, including when the
                // level-specific setter returned early, such as a configuration whose product has
                // no shortcut file.
                if (selectedItem is AllVendors allVendors)
                {
                    SetDeleteShortcutForAllVendors(allVendors, context);
                    return ContextMenuActionResult.SuccessWithChanges();
                }

                if (selectedItem is Vendor vendor)
                {
                    SetDeleteShortcutForVendor(vendor, context);
                    return ContextMenuActionResult.SuccessWithChanges();
                }

                if (selectedItem is Product product)
                {
                    SetDeleteShortcutForProduct(product, context);
                    return ContextMenuActionResult.SuccessWithChanges();
                }

                if (selectedItem is ProductConfigurationSelection cfgSelection)
                {
                    SetDeleteShortcutForConfiguration(cfgSelection, context);
                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error toggling delete shortcut: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Toggles disable self-updater setting
        /// </summary>
        public ContextMenuActionResult ToggleDisableSelfUpdater(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                if (selectedItem is AllVendors allVendors)
                {
                    SetDisableSelfUpdaterForAllVendors(allVendors, context);
                    return ContextMenuActionResult.SuccessWithChanges();
                }

                if (selectedItem is Vendor vendor)
                {
                    SetDisableSelfUpdaterForVendor(vendor, context);
                    return ContextMenuActionResult.SuccessWithChanges();
                }

                if (selectedItem is Product product)
                {
                    // A single product is not toggled directly. The command-line dialog opens with
                    // the self-updater section expanded, and its result is returned as is.
                    return ModifyCommandLine(product, context, CommandLineDialogSection.SelfUpdater);
                }

                if (selectedItem is ProductConfigurationSelection cfgSelection)
                {
                    // Configurations are toggled without a dialog, as the vendor levels are. The
                    // result is SuccessWithChanges even when the product has no self-updater
                    // actions and nothing was written.
                    SetDisableSelfUpdaterForConfiguration(cfgSelection, context);
                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error toggling self-updater: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }
    }
}
