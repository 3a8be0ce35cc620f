/*
 * Handles the product-tree context-menu actions that edit settings for a whole product or for one
 * configuration of a product: command line, transform files, return codes, scripts, blocking
 * processes, shortcut deletion, self-updater, pause, republish, publish-now and detection
 * recreation. Most dialog actions resolve the current effective RightClickOptions, open a view
 * built by _subFormFactory, and on OK pass a lambda that edits an options object to an overlay
 * writer. Flag actions instead build a flag object and hand it to _coreSettingsService. Each
 * action reports a ContextMenuActionResult, and many catch exceptions, show them and return
 * Failed.
 */
using System;
using System.Linq;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using CalteVan.DI;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.View;
using CalteVan.ViewModel;
using CalteVan.Wrapper;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace CalteVan.Services
{
    /// <summary>
    /// Implementation of the product tree context menu service.
    /// </summary>
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        /// <summary>
        /// Edits the command line of one configuration through the Additional Command Line dialog.
        /// expandSection chooses which dialog section starts expanded, and None leaves the view's
        /// defaults alone. The product's RightClickOptions are swapped for the configuration's
        /// resolved options while the dialog is open. On OK the edited values go through
        /// WriteConfigurationOverlayIfChanged, whose boolean picks SuccessWithChanges or
        /// SuccessNoChanges. Cancel returns Cancelled, and any exception is shown and returned as
        /// Failed.
        /// </summary>
        private ContextMenuActionResult ModifyCommandLineForConfiguration(
            ProductConfigurationSelection selection,
            ContextMenuActionContext context,
            CommandLineDialogSection expandSection)
        {
            var product = selection.Product;
            var configuration = selection.Configuration;
            try
            {
                // Seed the dialog from the configuration's effective RCO so an existing override loads.
                var currentRco = ResolveConfigurationRco(product, configuration, context);
                // The product's own options are kept here so the finally block can put them back
                // whether the dialog is accepted, cancelled or throws.
                var originalRco = product.RightClickOptions;
                product.RightClickOptions = currentRco;
                try
                {
                    // The view is built from the product object, so it sees the swapped-in
                    // resolved options and not the product's stored ones.
                    var additionalArgumentsView = _subFormFactory.CreateAdditionalCommandLineView(
                        product,
                        context.ProductType,
                        context.UseProgramDataForLogging);

                    // The pattern match both checks the DataContext type and binds it. If the
                    // DataContext is some other type, nothing is expanded and the dialog still
                    // opens.
                    if (expandSection != CommandLineDialogSection.None &&
                        additionalArgumentsView.DataContext is AdditionalCommandLineViewModel dialogViewModel)
                    {
                        // Exactly one section can end up expanded. For example, SelfUpdater sets
                        // the logging flag false and the self-updater flag true.
                        dialogViewModel.IsLoggingSectionExpanded = expandSection == CommandLineDialogSection.Logging;
                        dialogViewModel.IsSelfUpdaterSectionExpanded = expandSection == CommandLineDialogSection.SelfUpdater;
                    }

                    // ShowDialog returns a nullable bool, so a closed or cancelled dialog (false
                    // or null) falls to the Cancelled branch.
                    if (additionalArgumentsView.ShowDialog() == true)
                    {
                        // Every value is read from the view model into locals before the write, so
                        // the lambda below uses only these captured values.
                        var viewModel = (AdditionalCommandLineViewModel)additionalArgumentsView.DataContext;
                        var addArg = viewModel.AdditionalArguments;
                        var overrideValue = viewModel.CommandLineOverride;
                        var isDisableSelfUpdaterEnabled = viewModel.IsDisableSelfUpdaterEnabled;
                        var supportsSelfUpdater = viewModel.SupportsSelfUpdater;
                        // The logging options are passed through CloneModel before being assigned
                        // to the overlay options in the lambda.
                        var updatedLoggingOptions = viewModel.LoggingViewModel.ProductLoggingOptions.CloneModel();

                        var changed = WriteConfigurationOverlayIfChanged(
                            product,
                            configuration,
                            context,
                            rco =>
                            {
                                rco.AdditionalArg = addArg;
                                rco.CommandLineOverride = overrideValue;
                                // The self-updater setting is written only when the dialog says
                                // the product supports it. Otherwise the lambda leaves that field
                                // as it finds it.
                                if (supportsSelfUpdater)
                                {
                                    rco.IsDisableSelfUpdaterEnabled = isDisableSelfUpdaterEnabled;
                                }
                                rco.LoggingOptions = updatedLoggingOptions;
                            });

                        // The overlay writer reports whether anything differed, so accepting the
                        // dialog without edits yields SuccessNoChanges.
                        return changed
                            ? ContextMenuActionResult.SuccessWithChanges()
                            : ContextMenuActionResult.SuccessNoChanges();
                    }
                    else
                    {
                        return ContextMenuActionResult.Cancelled();
                    }
                }
                finally
                {
                    // Restores the product's own options, undoing the swap made before the dialog.
                    product.RightClickOptions = originalRco;
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error modifying command line: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Lets the user pick the MST and CAB transform files for one configuration. The dialog
        /// starts from the resolved configuration options and is labelled with the configuration
        /// id. On OK the two paths are written unconditionally, so the result is SuccessWithChanges
        /// even if the paths did not change.
        /// </summary>
        private ContextMenuActionResult ManageMstFileForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var configuration = selection.Configuration;
            try
            {
                var rco = ResolveConfigurationRco(product, configuration, context);
                // This view takes the file paths directly rather than the product, so no swap of
                // product.RightClickOptions is needed here.
                var manageMstFileView = _subFormFactory.CreateManageMstFileView(
                    rco.TransformFile,
                    rco.CabTransformFile,
                    context.ProductType,
                    configuration.ConfigId.ToString());

                if (manageMstFileView.ShowDialog() == true)
                {
                    var viewModel = (ManageMstFileViewModel)manageMstFileView.DataContext;
                    var mstFilePath = viewModel.MstFilePath;
                    var cabFilePath = viewModel.CabFilePath;

                    // Both paths are written together, so a path cleared in the dialog replaces
                    // the stored one.
                    WriteConfigurationOverlay(
                        product,
                        configuration,
                        context,
                        rco =>
                        {
                            rco.TransformFile = mstFilePath;
                            rco.CabTransformFile = cabFilePath;
                        });
                    return ContextMenuActionResult.SuccessWithChanges();
                }
                else
                {
                    return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing MST file: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Edits the return-code list of one configuration. The product's options are swapped for
        /// the resolved ones while the view is open and restored in the finally block. On OK the
        /// overlay's list is cleared and refilled with each entry the dialog holds.
        /// </summary>
        private ContextMenuActionResult ManageReturnCodesForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var configuration = selection.Configuration;
            try
            {
                var rco = ResolveConfigurationRco(product, configuration, context);
                var productRco = product.RightClickOptions;
                product.RightClickOptions = rco;
                try
                {
                    // The view gets both the product (with swapped options) and the resolved
                    // return-code collection to start from.
                    var returnCodeView = _subFormFactory.CreateReturnCodeView(product, rco.ReturnCodes);
                    if (returnCodeView.ShowDialog() == true)
                    {
                        var viewModel = returnCodeView.DataContext as ReturnCodesViewModel;
                        WriteConfigurationOverlay(
                            product,
                            configuration,
                            context,
                            r =>
                            {
                                // Clear-then-add replaces the whole list. For example, if the
                                // overlay held codes A and B and the dialog now holds only B, the
                                // overlay ends with just B.
                                r.ReturnCodes.Clear();
                                foreach (var returnCode in viewModel.ReturnCodes)
                                {
                                    // Each entry adds returnCode.Model, the model behind the
                                    // dialog row, and not the row view model.
                                    r.ReturnCodes.Add(returnCode.Model);
                                }
                            });
                        return ContextMenuActionResult.SuccessWithChanges();
                    }
                    else
                    {
                        return ContextMenuActionResult.Cancelled();
                    }
                }
                finally
                {
                    // Puts back the product's own options, which were captured before the swap.
                    product.RightClickOptions = productRco;
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing return codes: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Flips the delete-shortcut setting for one configuration, based on its resolved current
        /// value: resolved true is written as false. Nothing happens when the product has a null or
        /// empty ShortcutFileName. No result is returned, so ToggleDeleteShortcut still reports
        /// SuccessWithChanges in that case.
        /// </summary>
        private void SetDeleteShortcutForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var configuration = selection.Configuration;
            if (!string.IsNullOrEmpty(product.ShortcutFileName))
            {
                var rco = ResolveConfigurationRco(product, configuration, context);
                // The new value is computed outside the lambda, so the overlay gets a fixed value
                // rather than re-inverting whatever the overlay holds.
                var newValue = !rco.IsDeleteShortCutEnabled;

                WriteConfigurationOverlay(
                    product,
                    configuration,
                    context,
                    r => r.IsDeleteShortCutEnabled = newValue);
            }
        }

        /// <summary>
        /// Flips the disable-self-updater setting for one configuration, based on its resolved
        /// value. This happens only when the product has at least one SelfUpdaterActions entry;
        /// with zero entries nothing is written.
        /// </summary>
        private void SetDisableSelfUpdaterForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var configuration = selection.Configuration;
            if (product.SelfUpdaterActions.Count > 0)
            {
                var rco = ResolveConfigurationRco(product, configuration, context);
                var newValue = !rco.IsDisableSelfUpdaterEnabled;

                WriteConfigurationOverlay(
                    product,
                    configuration,
                    context,
                    r => r.IsDisableSelfUpdaterEnabled = newValue);
            }
        }

        /// <summary>
        /// Opens the pause dialog for one configuration. It requires the product to be already
        /// saved as selected, building an empty PauseFlag when none is stored. It returns
        /// SuccessNoChanges on OK because this method writes nothing after the dialog itself.
        /// </summary>
        private ContextMenuActionResult ManageProductPauseForConfiguration(
            ProductConfigurationSelection selection,
            ContextMenuActionContext context)
        {
            var product = selection.Product;
            var configuration = selection.Configuration;
            try
            {
                // Flags are looked up by the full key: product type, package source, product id,
                // tenant and configuration id.
                var flags = _coreSettingsService.GetProductFlags(
                    context.ProductType, context.PackageSource, product.ProductId, context.TenantId, configuration.ConfigId);
                // A null flags object also lands here, because null != true holds. Answering Yes
                // does not save anything in this method. It returns Success=false with the marker
                // text "SAVE_REQUIRED" for the caller to act on, and No returns Cancelled.
                if (flags?.IsSelected != true)
                {
                    var result = _messageDialogService.ShowQuestion("You must save before changing settings on a newly selected product. Would you like to save?", "Save Settings?", MessageDialogButton.YesNo);
                    if (result == MessageDialogResult.Yes)
                    {
                        return new ContextMenuActionResult { Success = false, HasChanges = false, ErrorMessage = "SAVE_REQUIRED" };
                    }
                    else
                    {
                        return ContextMenuActionResult.Cancelled();
                    }
                }

                // When no pause flag is stored yet, a new PauseFlag is created for this product,
                // tenant and configuration so the dialog has an object to edit.
                if (flags?.PauseFlag == null)
                {
                    flags = flags ?? new ProductFlags(product.ProductId.Value, context.ProductType, context.PackageSource, context.TenantId, "", configuration.ConfigId);
                    flags.PauseFlag = new PauseFlag(product.ProductId, context.ProductType, context.PackageSource, null, context.TenantId, configuration.ConfigId);
                }

                // The view receives flags.PauseFlag, which is either the stored one or the one
                // just created above.
                var productPauseView = _subFormFactory.CreateProductPauseView(product, flags.PauseFlag, context.ProductType, context.PackageSource, context.TenantId);
                if (productPauseView.ShowDialog() == true)
                {
                    return ContextMenuActionResult.SuccessNoChanges();
                }
                else
                {
                    return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing product pause: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Marks one configuration for republishing. The product must be saved as selected and not
        /// metadata-only, and the prompts depend on the product type. The collected answers are
        /// written as a RepublishFlag through UpdateRepublishFlag. There is no try/catch here, so
        /// exceptions from the settings service or dialogs reach the caller.
        /// </summary>
        private ContextMenuActionResult ManageRepublishForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            var product = selection.Product;
            var configuration = selection.Configuration;
            var flags = _coreSettingsService.GetProductFlags(
                context.ProductType, context.PackageSource, product.ProductId, context.TenantId, configuration.ConfigId);

            // Same save gate as the pause action: a missing or unselected flag asks to save, and
            // Yes returns the "SAVE_REQUIRED" marker with Success=false.
            if (flags?.IsSelected != true)
            {
                var result = _messageDialogService.ShowQuestion(
                    "You must save before selecting Republish on a newly selected product. Would you like to save?",
                    "Save Settings?",
                    MessageDialogButton.YesNo);

                if (result == MessageDialogResult.Yes)
                {
                    return new ContextMenuActionResult
                    {
                        Success = false,
                        HasChanges = false,
                        ErrorMessage = "SAVE_REQUIRED"
                    };
                }

                return ContextMenuActionResult.Cancelled();
            }

            var rco = ResolveConfigurationRco(product, configuration, context);
            // Metadata-only options, judged from the resolved configuration options, stop the
            // action with a warning and a Cancelled result before any flag is written.
            if (rco.MetaData)
            {
                _messageDialogService.ShowWarning("Cannot republish metadata-only products.", "Metadata Only");
                return ContextMenuActionResult.Cancelled();
            }

            // Defaults come from the stored flags, with false wherever a flag or its RepublishFlag
            // is missing. removeItemFromEnvironment always starts false and is set by the branches
            // below.
            var republishProduct = flags?.RepublishProduct ?? false;
            var removeItemFromEnvironment = false;
            var recreateAssignments = flags?.RepublishFlag?.RecreateAssignments ?? false;
            var supersedesOriginalUpdate = flags?.RepublishFlag?.SupersedesOriginalUpdate ?? false;

            // For WSUS updates already marked for republish, no prompts appear and the stored
            // recreate and supersede values are written with removeItemFromEnvironment false.
            if (context.ProductType == ProductType.WsusUpdate)
            {
                if (!republishProduct)
                {
                    var confirmationResult = _messageDialogService.ShowQuestion(
                        "Are you sure you want to mark these update(s) for republishing?\n\n" +
                        "Scenarios for republishing:\n" +
                        "• Content for the update(s) no longer exists in the WSUSContent folder, causing the updates to fail to download into a deployment package in ConfigMgr.\n" +
                        "• Custom options changed. For example, you added pre/post script(s) that were not enabled when this product was initially published with full content.\n" +
                        "• The WSUS Signing Certificate was updated, and you want to ensure the update(s) are using the new certificate.\n\n" +
                        "Note: Republished update(s) will not appear in ConfigMgr until the next Publishing Service Sync is complete and your ConfigMgr Software Update Point is synchronized.\n\n" +
                        "You can manually initiate a Publishing Service Sync from the Sync Schedule tab.",
                        "Republish Update(s)",
                        MessageDialogButton.YesNo);

                    // On Yes the user is also asked about superseding, and
                    // removeItemFromEnvironment becomes true because republishProduct is false on
                    // this path. No cancels without writing a flag.
                    if (confirmationResult == MessageDialogResult.Yes)
                    {
                        if (!republishProduct)
                        {
                            supersedesOriginalUpdate = _messageDialogService.ShowQuestion(
                                "Would you like to automatically supersede any previously published update(s) for these product(s) when they are republished as a new update?\n\n" +
                                "Tip: If you prefer to have the previously published update(s) become expired in ConfigMgr/WSUS, you can run the Modify Published Updates wizard in the" +
                                " Updates Options and select the previously published update(s), then choose Decline Selected Updates.\n\n" +
                                "Note: We do not recommend deleting the previously published update(s) because they will republish and may cause hash validation issues if clients attempt to" +
                                " install them. Additionally, note that if you select 'No,' the previously published update(s) will remain active and have identical applicability rules to the" +
                                " new republished updates.",
                                "Supersede Previously Published Update(s)?",
                                MessageDialogButton.YesNo) == MessageDialogResult.Yes;
                        }

                        removeItemFromEnvironment = !republishProduct;
                    }
                    else
                    {
                        return ContextMenuActionResult.Cancelled();
                    }
                }
            }
            else if (IsIntuneProduct(context.ProductType))
            {
                // For Intune types, an already-marked product is written with both
                // recreateAssignments and removeItemFromEnvironment false. Otherwise the user is
                // asked about recreating assignments. For example, a product not yet marked where
                // the user answers No gets recreateAssignments false, removeItemFromEnvironment
                // true, and supersede kept from the stored flag.
                if (republishProduct)
                {
                    recreateAssignments = false;
                    removeItemFromEnvironment = false;
                }
                else
                {
                    recreateAssignments = _messageDialogService.ShowQuestion(
                        "Do you want to recreate the assignment(s) for the republished application?",
                        "Recreate Assignment(s)",
                        MessageDialogButton.YesNo) == MessageDialogResult.Yes;

                    removeItemFromEnvironment = !republishProduct;
                }
            }
            else
            {
                // Other product types never recreate assignments or supersede. They only set
                // removal when the product is not already marked.
                recreateAssignments = false;
                supersedesOriginalUpdate = false;
                removeItemFromEnvironment = !republishProduct;
            }

            var republishFlag = new RepublishFlag(
                product.ProductId,
                context.ProductType,
                context.PackageSource,
                removeItemFromEnvironment,
                recreateAssignments,
                supersedesOriginalUpdate,
                context.TenantId,
                configuration.ConfigId);

            // The flag is keyed by product, type, source, tenant and configuration, matching the
            // lookup above.
            _coreSettingsService.UpdateRepublishFlag(republishFlag);

            // The return value reports no changes even though a flag was written, since the write
            // goes through the settings service and not through the options overlay.
            return ContextMenuActionResult.SuccessNoChanges();
        }

        /// <summary>
        /// Sets or clears the publish-now (selective sync) flag for one configuration. Clearing
        /// happens silently with no prompt. Setting asks for confirmation first. Either path
        /// returns SuccessNoChanges only when UpdatePublishNowFlag returns true, and Cancelled
        /// otherwise.
        /// </summary>
        private ContextMenuActionResult SetPublishNowForConfiguration(
            ProductConfigurationSelection selection,
            bool publishNow,
            ContextMenuActionContext context)
        {
            var product = selection.Product;
            var configuration = selection.Configuration;

            if (!publishNow)
            {
                // publishNow is false on this path, so the flag built here carries false.
                var clearFlag = new PublishNowFlag(
                    product.ProductId,
                    context.ProductType,
                    context.PackageSource,
                    publishNow,
                    context.TenantId,
                    configuration.ConfigId);

                // The null-conditional call means a missing logger simply skips this debug line.
                _logger?.LogDebug(
                    $"[Bug41393][SetPublishNowForConfiguration] clearing PublishNow flag silently: product={product.Name} config={configuration.Name} configId={configuration.ConfigId}");

                if (_coreSettingsService.UpdatePublishNowFlag(clearFlag))
                {
                    return ContextMenuActionResult.SuccessNoChanges();
                }

                // A false result from the update call is reported as Cancelled, not Failed.
                return ContextMenuActionResult.Cancelled();
            }

            // The dialog title includes the configuration name so the user can see which
            // configuration is affected.
            var result = _messageDialogService.ShowQuestion(
                "Are you sure you want to mark these product(s) to be processed during the next manual sync? This is a selective sync with a subset of products being processed.",
                $"Selective Sync for {configuration.Name}",
                MessageDialogButton.YesNo);

            if (result == MessageDialogResult.Yes)
            {
                var publishNowFlag = new PublishNowFlag(
                    product.ProductId,
                    context.ProductType,
                    context.PackageSource,
                    publishNow,
                    context.TenantId,
                    configuration.ConfigId);

                if (_coreSettingsService.UpdatePublishNowFlag(publishNowFlag))
                {
                    return ContextMenuActionResult.SuccessNoChanges();
                }
            }

            // Reached when the user answers No or when the update call returns false.
            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Flips the recreate-detection flag for one configuration, behind the same save gate as
        /// the other flag actions. A missing stored value counts as false, so the first use writes
        /// true, and a stored true is written as false.
        /// </summary>
        private ContextMenuActionResult ManageRecreateDetectionForConfiguration(
            ProductConfigurationSelection selection,
            ContextMenuActionContext context)
        {
            var product = selection.Product;
            var configuration = selection.Configuration;
            var flags = _coreSettingsService.GetProductFlags(
                context.ProductType, context.PackageSource, product.ProductId, context.TenantId, configuration.ConfigId);

            if (flags?.IsSelected != true)
            {
                var result = _messageDialogService.ShowQuestion(
                    "You must save before setting flags on a newly selected product. Would you like to save?",
                    "Save Settings?",
                    MessageDialogButton.YesNo);

                if (result == MessageDialogResult.Yes)
                {
                    return new ContextMenuActionResult
                    {
                        Success = false,
                        HasChanges = false,
                        ErrorMessage = "SAVE_REQUIRED"
                    };
                }

                return ContextMenuActionResult.Cancelled();
            }

            var currentValue = flags?.RecreateDetection ?? false;
            var recreateFlag = new RecreateDetectionFlag(
                product.ProductId,
                context.ProductType,
                context.PackageSource,
                !currentValue,
                context.TenantId,
                configuration.ConfigId);

            _coreSettingsService.UpdateRecreateDetectionFlag(recreateFlag);

            return ContextMenuActionResult.SuccessNoChanges();
        }

        // IProductTreeContextMenuService interface implementations

        public ContextMenuActionResult ManageBlockingProcesses(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                switch (selectedItem)
                {
                    case AllVendors allVendors:
                        return ManageBlockingProcessesForAllVendors(allVendors, context);
                    case Vendor vendor:
                        return ManageBlockingProcessesForVendor(vendor, context);
                    case Product product:
                        return ManageBlockingProcessesForProduct(product, context);
                    case ProductConfigurationSelection configurationSelection:
                        return ManageBlockingProcessesForConfiguration(configurationSelection, context);
                    default:
                        return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing blocking processes: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Opens the full script manager for a product, allowing uninstall scripts when
        /// product.CanBeUninstalled is true. On OK the view model applies its settings to the
        /// product overlay through WriteProductOverlayIfChanged, whose boolean picks
        /// SuccessWithChanges or SuccessNoChanges.
        /// </summary>
        public ContextMenuActionResult ManageScripts(Product product, ContextMenuActionContext context)
        {
            try
            {
                var manageScriptsView = _subFormFactory.CreateManageScriptsView(
                    product,
                    product.CanBeUninstalled,
                    ScriptManagementMode.All,
                    context.ProductType,
                    product.ProductId?.ToString());

                if (manageScriptsView.ShowDialog() == true)
                {
                    var vm = (ManageScriptsViewModel)manageScriptsView.DataContext;
                    // The lambda hands the overlay options to the view model, which writes its own
                    // settings into them.
                    var changed = WriteProductOverlayIfChanged(product, context, rco =>
                    {
                        vm.ApplySettingsToRightClickOptions(rco);
                    });
                    return changed
                        ? ContextMenuActionResult.SuccessWithChanges()
                        : ContextMenuActionResult.SuccessNoChanges();
                }
                else
                {
                    return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing scripts: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Opens the script manager limited to catalog scripts. On OK it returns SuccessWithChanges
        /// without writing an overlay in this method.
        /// </summary>
        public ContextMenuActionResult ManagePredefinedScripts(Product product, ContextMenuActionContext context)
        {
            try
            {
                var manageScriptsView = _subFormFactory.CreateManageScriptsView(
                    product,
                    false, // Predefined scripts don't allow uninstall
                    ScriptManagementMode.CatalogScriptsOnly,
                    context.ProductType,
                    product.ProductId?.ToString());

                if (manageScriptsView.ShowDialog() == true)
                {
                    // When a recommended pre- or post-script was accepted and the target is WSUS,
                    // MetaData is cleared directly on product.RightClickOptions, not through an
                    // overlay writer.
                    if (product.IsRecommendedPreScriptAccepted || product.IsRecommendedPostScriptAccepted)
                    {
                        if (context.SupportedProductTarget == SupportedProductTarget.WSUS)
                        {
                            product.RightClickOptions.MetaData = false;
                        }
                    }

                    return ContextMenuActionResult.SuccessWithChanges();
                }
                else
                {
                    return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing predefined scripts: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Public entry point that opens the command-line dialog with no section forced open.
        /// </summary>
        public ContextMenuActionResult ModifyCommandLine(Product product, ContextMenuActionContext context)
        {
            return ModifyCommandLine(product, context, CommandLineDialogSection.None);
        }

        /// <summary>
        /// Product-level version of the configuration command-line edit. Here the options come from
        /// ResolveProductRco and the write goes through WriteProductOverlayIfChanged. The same swap
        /// of product.RightClickOptions and the same restore in finally apply.
        /// </summary>
        private ContextMenuActionResult ModifyCommandLine(Product product, ContextMenuActionContext context, CommandLineDialogSection expandSection)
        {
            try
            {
                // Replace product.RightClickOptions for the dialog session with the resolved options.
                var currentRco = ResolveProductRco(product, context);
                var originalRco = product.RightClickOptions;
                product.RightClickOptions = currentRco;
                try
                {
                    var additionalArgumentsView = _subFormFactory.CreateAdditionalCommandLineView(
                        product,
                        context.ProductType,
                        context.UseProgramDataForLogging);

                    if (expandSection != CommandLineDialogSection.None &&
                        additionalArgumentsView.DataContext is AdditionalCommandLineViewModel dialogViewModel)
                    {
                        dialogViewModel.IsLoggingSectionExpanded = expandSection == CommandLineDialogSection.Logging;
                        dialogViewModel.IsSelfUpdaterSectionExpanded = expandSection == CommandLineDialogSection.SelfUpdater;
                    }

                    // Only an explicit true from ShowDialog reads the edits, and false or null
                    // returns Cancelled.
                    if (additionalArgumentsView.ShowDialog() == true)
                    {
                        var viewModel = (AdditionalCommandLineViewModel)additionalArgumentsView.DataContext;
                        var addArg = viewModel.AdditionalArguments;
                        var overrideValue = viewModel.CommandLineOverride;
                        var isDisableSelfUpdaterEnabled = viewModel.IsDisableSelfUpdaterEnabled;
                        var supportsSelfUpdater = viewModel.SupportsSelfUpdater;
                        // Values are captured before the write, as in the configuration version.
                        // The logging options go through CloneModel.
                        var updatedLoggingOptions = viewModel.LoggingViewModel.ProductLoggingOptions.CloneModel();

                        var changed = WriteProductOverlayIfChanged(product, context, rco =>
                        {
                            rco.AdditionalArg = addArg;
                            rco.CommandLineOverride = overrideValue;
                            // The self-updater flag is written only when the dialog reports
                            // support for it, leaving the overlay's value unchanged otherwise.
                            if (supportsSelfUpdater)
                            {
                                rco.IsDisableSelfUpdaterEnabled = isDisableSelfUpdaterEnabled;
                            }
                            rco.LoggingOptions = updatedLoggingOptions;
                        });

                        return changed
                            ? ContextMenuActionResult.SuccessWithChanges()
                            : ContextMenuActionResult.SuccessNoChanges();
                    }
                    else
                    {
                        return ContextMenuActionResult.Cancelled();
                    }
                }
                finally
                {
                    // Restores the product's stored options regardless of how the dialog ended.
                    product.RightClickOptions = originalRco;
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error modifying command line: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Product-level transform-file action. The dialog starts from the resolved product
        /// options. On OK both paths are written unconditionally through WriteProductOverlay, which
        /// yields SuccessWithChanges.
        /// </summary>
        public ContextMenuActionResult ManageMstFile(Product product, ContextMenuActionContext context)
        {
            try
            {
                var currentRco = ResolveProductRco(product, context);
                var manageMstFileView = _subFormFactory.CreateManageMstFileView(
                    currentRco.TransformFile,
                    currentRco.CabTransformFile,
                    context.ProductType,
                    product.ProductId?.ToString());

                if (manageMstFileView.ShowDialog() == true)
                {
                    var viewModel = (ManageMstFileViewModel)manageMstFileView.DataContext;
                    var mstFilePath = viewModel.MstFilePath;
                    var cabFilePath = viewModel.CabFilePath;

                    WriteProductOverlay(product, context, rco =>
                    {
                        rco.TransformFile = mstFilePath;
                        rco.CabTransformFile = cabFilePath;
                    });
                    return ContextMenuActionResult.SuccessWithChanges();
                }
                else
                {
                    return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing MST file: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Product-level return-code action. The view starts from the resolved product options, and
        /// on OK the overlay's return-code list is rebuilt.
        /// </summary>
        public ContextMenuActionResult ManageReturnCodes(Product product, ContextMenuActionContext context)
        {
            try
            {
                var currentRco = ResolveProductRco(product, context);
                var returnCodeView = _subFormFactory.CreateReturnCodeView(product, currentRco.ReturnCodes);
                if (returnCodeView.ShowDialog() == true)
                {
                    var viewModel = returnCodeView.DataContext as ReturnCodesViewModel;
                    WriteProductOverlay(product, context, rco =>
                    {
                        // The list is always cleared, and entries are added back only when the
                        // view model reports HasReturnCodeOverrides. For example, a dialog with
                        // rows but no overrides leaves the overlay with an empty list.
                        rco.ReturnCodes.Clear();
                        if (viewModel.HasReturnCodeOverrides)
                        {
                            foreach (var returnCode in viewModel.ReturnCodes)
                            {
                                rco.ReturnCodes.Add(returnCode.Model);
                            }
                        }
                    });
                    return ContextMenuActionResult.SuccessWithChanges();
                }
                else
                {
                    return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error managing return codes: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Sends the delete-shortcut toggle to the handler for the selected node type. Any matched
        /// type returns SuccessWithChanges after its handler runs, even when the handler wrote
        /// nothing, such as a configuration whose product has no shortcut file name. Null or
        /// unknown items return Cancelled.
        /// </summary>
        public ContextMenuActionResult ToggleDeleteShortcut(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                switch (selectedItem)
                {
                    case AllVendors allVendors:
                        SetDeleteShortcutForAllVendors(allVendors, context);
                        break;
                    case Vendor vendor:
                        SetDeleteShortcutForVendor(vendor, context);
                        break;
                    case Product product:
                        SetDeleteShortcutForProduct(product, context);
                        break;
                    case ProductConfigurationSelection configurationSelection:
                        SetDeleteShortcutForConfiguration(configurationSelection, context);
                        break;
                    default:
                        return ContextMenuActionResult.Cancelled();
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error toggling delete shortcut: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Sends the self-updater action to the handler for the selected node type. Vendor-level
        /// and configuration-level selections are toggled and report SuccessWithChanges, while a
        /// single product opens a dialog instead.
        /// </summary>
        public ContextMenuActionResult ToggleDisableSelfUpdater(object selectedItem, ContextMenuActionContext context)
        {
            try
            {
                switch (selectedItem)
                {
                    case AllVendors allVendors:
                        SetDisableSelfUpdaterForAllVendors(allVendors, context);
                        break;
                    case Vendor vendor:
                        SetDisableSelfUpdaterForVendor(vendor, context);
                        break;
                    // For a product, the result of the dialog (cancel, changes or no changes) is
                    // returned directly instead of the blanket SuccessWithChanges used by the
                    // other cases.
                    case Product product:
                        // Open the Additional Command Line dialog expanded to the Self-Updater section.
                        return ModifyCommandLine(product, context, CommandLineDialogSection.SelfUpdater);
                    case ProductConfigurationSelection configurationSelection:
                        SetDisableSelfUpdaterForConfiguration(configurationSelection, context);
                        break;
                    default:
                        // A null or unrecognised selection matches no case and returns Cancelled.
                        return ContextMenuActionResult.Cancelled();
                }

                return ContextMenuActionResult.SuccessWithChanges();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError($"Error toggling self-updater: {ex.Message}");
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }
    }
}
