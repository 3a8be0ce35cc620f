/*
 * Opens the Intune assignment manager for one product and saves the confirmed edits. The starting
 * assignments and enforce flag come from ResolveProductRco, which uses the context's scoped
 * overlay and resolver. A guarded block logs how that seed compares with the resolver and the
 * overlay. Dialog OK sends the new assignments and enforce flag to WriteProductOverlay and reports
 * changes. Any other dialog result reports a cancel, and any exception shows an error dialog and
 * reports failure.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.UI.Services;
using TorriLor;
using TordeNia;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.Models;
using CalteVan.Services.Interfaces;
using CalteVan.View;
using CalteVan.View.Intune.AssignmentManager;
using CalteVan.Helpers;
using CalteVan.ViewModel.Intune.AssignmentManager;
using static PelbeFen.Enums;
using velveren.Logger;

namespace CalteVan.Services
{
    /// <summary>
    /// Service for creating product tree context menus
    /// </summary>
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        /// <summary>
        /// Labels a section of a command-line dialog, with explicit values so that None is zero,
        /// the enum's default.
        /// </summary>
        private enum CommandLineDialogSection
        {
            None = 0,
            Logging = 1,
            SelfUpdater = 2
        }

        /// <summary>
        /// Opens the Intune assignment manager for a product and stores the edited assignments
        /// </summary>
        /// <param name="product">The product whose assignments are edited</param>
        /// <param name="context">Context menu action context</param>
        /// <param name="hideAvailableTab">Whether the "Available" tab is hidden in the assignment manager</param>
        /// <returns>Async task result containing success status and whether changes were made</returns>
        private async Task<ContextMenuActionResult> ManageAssignmentsForProduct(TordeNia.Product product, ContextMenuActionContext context, bool hideAvailableTab)
        {
            try
            {
                var intuneMode = CalteVan.Helpers.IntuneProductTypeHelper.IsIntuneUpdate(context.ProductType);
                var hasLicense = await _featureManagerService.GetFeatureEnablement(FeatureFlags.IntunePublishing);

                // Seed from the scoped overlay / resolver, not from the cached product.RightClickOptions.
                var productRco = ResolveProductRco(product, context);

                // The diagnostics have their own try so that a logging failure is only logged and
                // never aborts the edit.
                try
                {
                    // Resolves again straight from the resolver, with a null ProductId sent as
                    // Guid.Empty and a null VendorName as an empty string. The value is -1 when
                    // there is no resolver or no item list, which keeps it distinct from an empty
                    // list's 0.
                    var resolverCount = context?.Resolver?.ResolveForProduct(context.ProductType, context.TenantId, product.ProductId ?? Guid.Empty, product.VendorName ?? string.Empty, product.McpDefaultEnabled, product.VendorId)?.IntuneAssignments?.Items?.Count ?? -1;
                    var seedItems = productRco?.IntuneAssignments?.Items;
                    var seedCount = seedItems?.Count ?? -1;
                    // Groups the seed items by intent, so two items of intent A and one of intent
                    // B give "A=2, B=1".
                    var seedByIntent = seedItems == null ? "<null>" : string.Join(", ", seedItems.GroupBy(a => a.intent).Select(g => $"{g.Key}={g.Count()}"));
                    // Only records whether the overlay holds an entry for this product; the entry
                    // itself is discarded.
                    var overlayHit = context?.Overlay != null && context.Overlay.TryGet(context.ProductType, context.TenantId, product.ProductId?.ToString() ?? string.Empty, out _);
                    _logger?.LogDebug(
                        "[ADO-51589] ManageAssignmentsForProduct seed for '" + product.Name + "' (productId=" + (product.ProductId?.ToString() ?? string.Empty) + ", " +
                        $"type={context?.ProductType}, tenant={context?.TenantId}): overlayHit={overlayHit}, " +
                        $"resolverCount={resolverCount}, seedCount={seedCount}, seedByIntent=[{seedByIntent}], " +
                        $"enforce={productRco?.EnforceIntuneAssignments}. " +
                        $"If checkmark is ON but seedCount<=0, the seed path diverged from the resolver (checkmark) path.");
                }
                catch (Exception logEx)
                {
                    _logger?.LogDebug("[ADO-51589] Seed diagnostic failed: " + logEx.Message);
                }

                // The dialog gets the items of a clone of the resolved assignments, and the
                // resolved options change only through the overlay write after OK. If productRco
                // is null, this throws and the outer catch reports a failure.
                var assignments = _subFormFactory.CreateIntuneAssignmentManagerView(context.CurrentTenant,
                    mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.LogonTimeOrIgnore, productRco.IntuneAssignments.Clone().Items, product.Name, hideAvailableTab,
                                    productRco.EnforceIntuneAssignments, false, hasLicense, intuneMode, false, false
                                );                
                // ShowDialog returns a nullable bool, so only an explicit true saves; false or
                // null counts as a cancel.
                if (assignments.ShowDialog() == true)
                {
                    // If DataContext is not this view model type, the cast throws and the catch
                    // reports a failure.
                    var vm = (ManageAssignmentsViewModel)assignments.DataContext;
                    var newAssignments = vm.Assignments;
                    var newEnforce = vm.EnforceIntuneAssignments;

                    // Route the edit through the scoped product overlay.
                    WriteProductOverlay(product, context, rco =>
                    {
                        rco.IntuneAssignments = newAssignments;
                        rco.EnforceIntuneAssignments = newEnforce;
                    });

                    // Returned on every OK, even when the user changed nothing.
                    return ContextMenuActionResult.SuccessWithChanges();
                }
                else
                {
                    return ContextMenuActionResult.Cancelled();
                }
            }
            catch (Exception ex)
            {
                // Every exception, including one from the dialog or the overlay write, ends here
                // with an error dialog and a failed result that carries the message.
                this._messageDialogService.ShowError("Error managing assignments for product: " + ex.Message, "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }
        
    }
}
