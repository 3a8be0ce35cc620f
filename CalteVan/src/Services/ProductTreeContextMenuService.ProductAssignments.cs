/*
 * Lets a user edit a product's Intune assignments in a modal dialog and stages the result on the
 * context's overlay. Before the dialog opens, a debug log compares three sources of the seed
 * assignments: the overlay, the context resolver and the resolved right-click options. Only the
 * resolved options seed the dialog. Confirming the dialog writes the edited assignments and
 * enforcement flag through WriteProductOverlay. Every outcome comes back as a
 * ContextMenuActionResult: success with changes, cancelled, or failed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using CalteVan.Helpers;
using CalteVan.View.Intune.AssignmentManager;
using CalteVan.ViewModel.Intune.AssignmentManager;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using velveren.Logger.Extensions;
using CalteVan.Services.Interfaces;

namespace CalteVan.Services
{
    public partial class ProductTreeContextMenuService : IProductTreeContextMenuService
    {
        private enum CommandLineDialogSection
        {
            None,
            Logging,
            SelfUpdater
        }

        #region Public Methods (Context Menu Handler)

        /// <summary>
        /// Opens the Intune assignment manager for a product and stages the edited
        /// assignments and enforcement setting on the product's overlay.
        /// </summary>
        public async Task<ContextMenuActionResult> ManageAssignmentsForProduct(Product product, ContextMenuActionContext context, bool hideAvailableTab)
        {
            try
            {
                // Passed straight to the dialog factory, along with the filter feature flag read
                // next.
                bool isIntuneUpdate = IntuneProductTypeHelper.IsIntuneUpdate(context.ProductType);
                bool featureEnabled = await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntuneFilters);

                // The view creation below dereferences this without a null check, so a null result
                // ends in the outer catch as a failure.
                RightClickOptions productRco = ResolveProductRco(product, context);

                // Diagnostics run in their own try, so any error here is only logged and the
                // dialog still opens.
                try
                {
                    string productIdText = product.ProductId?.ToString("D") ?? string.Empty;
                    bool overlayHit = context?.Overlay != null
                        && context.Overlay.TryGet(context.ProductType, context.TenantId, productIdText, out _);

                    // A count of -1 means some link in the chain was null, which keeps it distinct
                    // from a resolver that returned zero items.
                    int resolverCount = context?.Resolver?.ResolveForProduct(
                        context.ProductType,
                        context.TenantId,
                        product.ProductId ?? Guid.Empty,
                        product.VendorName ?? string.Empty,
                        product.McpDefaultEnabled,
                        product.VendorId)?.IntuneAssignments?.Items?.Count ?? -1;

                    List<MobileAppAssignment> seedItems = productRco?.IntuneAssignments?.Items;
                    int seedCount = seedItems?.Count ?? -1;
                    // Groups the seed by intent for the log; three items with intents A, A and B
                    // give "A=2, B=1".
                    string seedByIntent = seedItems == null
                        ? "<null>"
                        : string.Join(", ", seedItems.GroupBy(a => a.intent).Select(g => string.Format("{0}={1}", g.Key, g.Count())));

                    _logger?.LogDebug(
                        "[ADO-51589] ManageAssignmentsForProduct seed for '" + product.Name + "' (productId=" + productIdText + ", "
                        + string.Format("type={0}, tenant={1}): overlayHit={2}, ", context?.ProductType, context?.TenantId, overlayHit)
                        + string.Format("resolverCount={0}, seedCount={1}, seedByIntent=[{2}], ", resolverCount, seedCount, seedByIntent)
                        + string.Format("enforce={0}. ", productRco?.EnforceIntuneAssignments)
                        + "If checkmark is ON but seedCount<=0, the seed path diverged from the resolver (checkmark) path.");
                }
                catch (Exception ex)
                {
                    _logger?.LogDebug("[ADO-51589] Seed diagnostic failed: " + ex.Message);
                }

                // The dialog is seeded with the Items of the Clone() result, the product name and
                // the current enforcement flag.
                ManageAssignmentsView view = _subFormFactory.CreateIntuneAssignmentManagerView(
                    context.CurrentTenant,
                    mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.none,
                    productRco.IntuneAssignments.Clone().Items,
                    product.Name,
                    hideAvailableTab,
                    productRco.EnforceIntuneAssignments,
                    false,
                    featureEnabled,
                    isIntuneUpdate,
                    false,
                    false);

                // ShowDialog returns a nullable bool, so both false and null fall through to
                // Cancelled.
                if (view.ShowDialog() == true)
                {
                    // The edited values are read into locals from the view model before the
                    // overlay write, which captures them in its lambda.
                    var viewModel = (ManageAssignmentsViewModel)view.DataContext;
                    MobileAppAssignmentCollection assignments = viewModel.Assignments;
                    bool enforce = viewModel.EnforceIntuneAssignments;

                    WriteProductOverlay(product, context, option =>
                    {
                        option.IntuneAssignments = assignments;
                        option.EnforceIntuneAssignments = enforce;
                    });

                    return ContextMenuActionResult.SuccessWithChanges();
                }

                return ContextMenuActionResult.Cancelled();
            }
            catch (Exception ex)
            {
                // Any exception, including one from opening the dialog, is shown to the user and
                // also returned as the failure message.
                _messageDialogService.ShowError("Error managing assignments for product: " + ex.Message, "Error", MessageDialogButton.OK);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }
        #endregion
    }
}
