/*
 * Applies right-click actions that manage a product's additional configurations: committing the
 * Configuration Wizard's plan, duplicating and deleting configurations, and editing one
 * configuration's blocking-process and script settings. The wizard commit writes the base options,
 * then each existing configuration, then each new one. Each of these writes runs separately and
 * collects failure messages instead of stopping. Afterwards it applies display-info edits directly
 * to the model and shows every failure in one list. The other actions resolve the selected
 * configuration's right-click options, open a prompt or dialog, and write the result back through
 * the configuration overlay callbacks. Each returns a ContextMenuActionResult: Cancelled, Failed,
 * SuccessWithChanges or SuccessNoChanges.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using TordeNia;
using TordeNia.ConfigMgr;
using evlaDex.Shared.Models;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.View;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ConfigurationWizard;
using CalteVan.ViewModel.ConflictingProcess;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;
using CalteVan.View.ConflictingProcess;

namespace CalteVan.Services
{
    /// <summary>
    /// Handles right-click option actions and scripts/processes dialogs for the active product
    /// or additional configuration selected in the tree.
    /// </summary>
    public partial class ProductTreeContextMenuService
        : IProductTreeContextMenuService
    {
        /// <summary>
        /// Commits a <see cref="ConfigurationWizardCommitPlan"/> as one save step.
        ///
        /// Writes go through the same overlay primitives as every other edit path
        /// (<see cref="WriteConfigurationOverlay"/> / <see cref="WriteProductOverlay"/>). A failed
        /// write is reported and skipped, and all failures are listed to the user at the end.
        /// </summary>
        public void CommitConfigurationWizard(Product product, ConfigurationWizardCommitPlan plan, ContextMenuActionContext context)
        {
            // Only product and plan are checked here; context is used later without its own check.
            if (product == null)
            {
                throw new ArgumentNullException(nameof(product));
            }
            if (plan == null)
            {
                throw new ArgumentNullException(nameof(plan));
            }

            // Holds one user-facing message per part that was skipped or threw. It is shown once,
            // after every part has been tried.
            var failures = new List<string>();
            // Filled only while new configurations are created, and only for those that carry a
            // DraftConfigId. The display-info loops further down read it, so they must run after
            // the creation loop.
            var createdConfigurationIdsByDraftId = new Dictionary<Guid, Guid>();

            // A null BaseRco skips the product overlay write entirely, and the product's own
            // options stay as they were.
            if (plan.BaseRco != null)
            {
                // Any exception thrown while writing the product overlay is logged and recorded
                // under the label "Base Configuration"; the remaining parts still run.
                TryCommitWizardPart("Base Configuration", () =>
                {
                    WriteProductOverlay(product, context, target => CopyWizardManagedFields(plan.BaseRco, target));
                }, failures);
            }

            foreach (var entry in plan.ExistingConfigurationRcos)
            {
                // Entries are keyed by ConfigId. A configuration that is no longer on the product
                // is reported directly. It is not sent through TryCommitWizardPart, so nothing is
                // logged for it.
                var configuration = product.AdditionalConfigurations.FirstOrDefault(c => c.ConfigId == entry.Key);
                if (configuration == null)
                {
                    failures.Add($"A configuration was removed before the changes could be saved and was skipped (id {entry.Key}).");
                    continue;
                }

                // Copied into a local so the lambda captures this entry's options rather than the
                // loop variable.
                var sourceRco = entry.Value;
                TryCommitWizardPart(configuration.Name, () =>
                {
                    // The wizard's rename lands in the same step as the overlay.
                    if (plan.Renames.TryGetValue(entry.Key, out var renamedTo))
                    {
                        // The new name is assigned before the overlay write. If that write then
                        // throws, the configuration object keeps the new name even though its
                        // failure is recorded.
                        configuration.Name = renamedTo;
                    }

                    WriteConfigurationOverlay(product, configuration, context, target => CopyWizardManagedFields(sourceRco, target));
                }, failures);
            }

            // Creation happens after the existing configurations are written and before any
            // display-info edit. Those edits may name a new configuration only by its draft ID.
            foreach (var newConfiguration in plan.NewConfigurations)
            {
                var sourceRco = newConfiguration.RightClickOptions;
                TryCommitWizardPart(newConfiguration.Name, () =>
                {
                    // The name comes from the plan as-is; it is not passed through
                    // ValidateConfigurationName here.
                    var created = _productConfigurationService.CreateConfiguration(product, newConfiguration.Name);
                    if (newConfiguration.DraftConfigId.HasValue)
                    {
                        // This uses indexer assignment, so a repeated draft ID overwrites the
                        // earlier mapping. For example, two new rows both drafted as D map D to
                        // the second created ID.
                        createdConfigurationIdsByDraftId[newConfiguration.DraftConfigId.Value] = created.ConfigId;
                    }
                    WriteConfigurationOverlay(product, created, context, target => CopyWizardManagedFields(sourceRco, target));
                }, failures);
            }

            // When a recommended pre- or post-script was accepted and the target is WSUS, MetaData
            // is cleared directly on the product's options. This happens outside
            // TryCommitWizardPart, so an exception here leaves the method.
            if (product.IsRecommendedPreScriptAccepted || product.IsRecommendedPostScriptAccepted)
            {
                if (context.SupportedProductTarget == SupportedProductTarget.WSUS)
                {
                    product.RightClickOptions.MetaData = false;
                }
            }

            // Display info edits are applied directly to the model objects. Default config
            // → product DisplayInfoCollection[0]; each additional configuration resolves its own
            // display info, materialized on the configuration when missing.
            if (plan.ConfigMgrDisplayInfoEdit != null)
            {
                // Expects the product to have at least one display-info entry, because indexing an
                // empty collection throws. This block, like the display-info loops, is not wrapped
                // in TryCommitWizardPart, so an exception escapes after the overlay writes above
                // have already happened.
                product.DisplayInfoCollection[0].CustomLocalizedName = plan.ConfigMgrDisplayInfoEdit.CustomLocalizedName;
                product.DisplayInfoCollection[0].CustomLocalizedDescription = plan.ConfigMgrDisplayInfoEdit.CustomDescription;
                // Description gets the same text as CustomLocalizedDescription, so both fields
                // hold the edited description.
                product.DisplayInfoCollection[0].Description = plan.ConfigMgrDisplayInfoEdit.CustomDescription;
                product.DisplayInfoCollection[0].CustomLocalizedIcon = plan.ConfigMgrDisplayInfoEdit.CustomIconPath;
            }
            foreach (var entry in plan.ExistingConfigurationConfigMgrDisplayInfoEdits)
            {
                // A created row's entry is keyed by its draft ID, so resolve it to the ID of the
                // configuration created above.
                var configId = ResolveCommittedConfigurationId(entry.Key, createdConfigurationIdsByDraftId);
                // For example, an edit keyed by draft ID D, where D was created above as
                // configuration C, is resolved to C and then looked up. An ordinary existing ID
                // passes through unchanged.
                var displayInfo = EnsureConfigurationDisplayInfo(product, configId);
                if (displayInfo == null)
                {
                    failures.Add($"A configuration was removed before its ConfigMgr display settings could be saved and was skipped (id {entry.Key}).");
                    continue;
                }
                // These four assignments mirror the product-level ConfigMgr edit above, here
                // applied to the configuration's first display-info entry.
                displayInfo.CustomLocalizedName = entry.Value.CustomLocalizedName;
                displayInfo.CustomLocalizedDescription = entry.Value.CustomDescription;
                displayInfo.Description = entry.Value.CustomDescription;
                displayInfo.CustomLocalizedIcon = entry.Value.CustomIconPath;
            }
            // The Intune edits run after the ConfigMgr edits. When both are present, the Intune
            // description and icon win for CustomLocalizedDescription and CustomLocalizedIcon. The
            // name and plain Description keep the ConfigMgr values.
            if (plan.IntuneDisplayInfoEdit != null)
            {
                product.DisplayInfoCollection[0].CustomLocalizedDescription = plan.IntuneDisplayInfoEdit.CustomDescription;
                product.DisplayInfoCollection[0].CustomLocalizedIcon = plan.IntuneDisplayInfoEdit.CustomIconPath;
            }
            foreach (var entry in plan.ExistingConfigurationIntuneDisplayInfoEdits)
            {
                // Resolved the same way as the ConfigMgr loop, so an edit to a row created in this
                // commit reaches the new configuration.
                var configId = ResolveCommittedConfigurationId(entry.Key, createdConfigurationIdsByDraftId);
                var displayInfo = EnsureConfigurationDisplayInfo(product, configId);
                if (displayInfo == null)
                {
                    failures.Add($"A configuration was removed before its Intune display settings could be saved and was skipped (id {entry.Key}).");
                    continue;
                }
                displayInfo.CustomLocalizedDescription = entry.Value.CustomDescription;
                displayInfo.CustomLocalizedIcon = entry.Value.CustomIconPath;
            }

            // The dialog appears only when something failed. If the dialog service is null, the
            // failures are dropped without being shown.
            if (failures.Count > 0)
            {
                _messageDialogService?.ShowList(failures, "Some changes were saved, but the following could not be and may need to be re-applied:");
            }
        }

        /// <summary>
        /// Maps a draft configuration ID to the ID of the configuration created for it during the
        /// commit. IDs not in <paramref name="createdConfigurationIdsByDraftId"/> pass through unchanged.
        /// </summary>
        private static Guid ResolveCommittedConfigurationId(Guid configId, Dictionary<Guid, Guid> createdConfigurationIdsByDraftId)
        {
            // For example, with the map {D → C}, input D returns C and any other ID X returns X.
            return createdConfigurationIdsByDraftId.TryGetValue(configId, out var committedId)
                ? committedId
                : configId;
        }

        /// <summary>
        /// Runs one part of the wizard commit, recording a failure rather than aborting the rest so a
        /// single bad row does not discard every other part the user already edited.
        /// </summary>
        private void TryCommitWizardPart(string targetName, Action commit, List<string> failures)
        {
            try
            {
                // Any exception type is caught, so a failure in one part never stops the caller's
                // loop.
                commit();
            }
            catch (Exception ex)
            {
                // The log entry names the part by targetName. The user-facing message pairs that
                // name with the exception's message only.
                _logger?.LogException($"Error committing Configuration Wizard changes for '{targetName}'", ex, "");
                failures.Add($"{targetName}: {ex.Message}");
            }
        }

        /// <summary>
        /// Resolves an additional configuration's <see cref="DisplayInfo"/> for a display-info edit
        /// entry, materializing one from the product's display info first when the configuration
        /// holds a <c>null</c> or empty list.
        /// Returns <c>null</c> only when the configuration itself no longer exists to materialize onto.
        /// </summary>
        private static DisplayInfo EnsureConfigurationDisplayInfo(Product product, Guid configId)
        {
            // Null-conditional access lets a null product or configuration list also yield null,
            // which callers report as a removed configuration.
            var configuration = product?.AdditionalConfigurations?.FirstOrDefault(c => c.ConfigId == configId);
            if (configuration == null)
            {
                return null;
            }
            if (configuration.DisplayInfoCollection == null || configuration.DisplayInfoCollection.Count == 0)
            {
                // Fills the configuration's list from a Clone of each product entry. If the
                // product has no display info either, the new list is empty, FirstOrDefault below
                // returns null, and the caller reports it the same way as a missing configuration.
                configuration.DisplayInfoCollection = product.DisplayInfoCollection?.Select(d => d.Clone())?.ToList() ?? new List<DisplayInfo>();
            }
            // Only the first entry is edited by callers; any further entries in the list are left
            // as they are.
            return configuration.DisplayInfoCollection.FirstOrDefault();
        }

        /// <summary>
        /// Copies the fields the wizard manages onto <paramref name="target"/>: command-line,
        /// install-behavior, script, return-code, logging, naming, distribution, publishing,
        /// delete-shortcut, self-updater and blocking-process-management fields.
        /// </summary>
        private static void CopyWizardManagedFields(RightClickOptions source, RightClickOptions target)
        {
            // Scalar settings are assigned directly. The list-valued settings below are copied
            // into new List instances, so later changes to the source lists do not reach the
            // target.
            target.TransformFile = source.TransformFile;
            target.CabTransformFile = source.CabTransformFile;
            target.SccmAppUpdateMode = source.SccmAppUpdateMode;
            target.EnableSccmAppRetention = source.EnableSccmAppRetention;
            target.SccmAppRetentionRange = source.SccmAppRetentionRange;
            target.SccmAppRetentionRemoveAdminCategories = source.SccmAppRetentionRemoveAdminCategories;
            target.SccmAppRetentionDeleteDeployments = source.SccmAppRetentionDeleteDeployments;
            target.SccmAppUpgradeDelay = source.SccmAppUpgradeDelay;

            // The target keeps its own ReturnCodes collection instance. It is emptied and refilled
            // with a Clone of each source entry.
            target.ReturnCodes.Clear();
            foreach (var returnCode in source.ReturnCodes)
            {
                target.ReturnCodes.Add(returnCode.Clone());
            }
            // LoggingOptions, DistributionOverride and IntuneAssignments are cloned with
            // null-conditional access, so a null source value leaves the target null as well.
            target.LoggingOptions = source.LoggingOptions?.Clone();
            target.CustomName = source.CustomName;
            target.IntuneNamingConvention = source.IntuneNamingConvention;
            target.IsDeleteShortCutEnabled = source.IsDeleteShortCutEnabled;
            target.IsDisableSelfUpdaterEnabled = source.IsDisableSelfUpdaterEnabled;
            target.EnableInstallBehavior = source.EnableInstallBehavior;
            target.AppInstallBehavior = source.AppInstallBehavior;
            target.ConfigMgrAppLogonRequirement = source.ConfigMgrAppLogonRequirement;
            target.ConfigMgrAppProgramVisibility = source.ConfigMgrAppProgramVisibility;
            target.ConfigMgrAppRestartBehavior = source.ConfigMgrAppRestartBehavior;
            target.ConfigMgrAllowUserInteraction = source.ConfigMgrAllowUserInteraction;
            target.MaxRuntime = source.MaxRuntime;
            target.EstimatedRuntime = source.EstimatedRuntime;
            target.AdditionalArg = source.AdditionalArg;
            target.CommandLineOverride = source.CommandLineOverride;
            target.PreCommand = source.PreCommand;
            target.PreCommandArgument = source.PreCommandArgument;
            target.RunPreScriptBeforeSkipOrKill = source.RunPreScriptBeforeSkipOrKill;
            target.AbortOnPreScriptFail = source.AbortOnPreScriptFail;
            target.PostCommand = source.PostCommand;
            target.PostCommandArgument = source.PostCommandArgument;
            target.PreCommandUninstall = source.PreCommandUninstall;
            target.PreCommandArgumentUninstall = source.PreCommandArgumentUninstall;
            target.RunPreScriptBeforeSkipOrKillUninstall = source.RunPreScriptBeforeSkipOrKillUninstall;
            target.AbortOnPreScriptFailUninstall = source.AbortOnPreScriptFailUninstall;
            target.PostCommandUninstall = source.PostCommandUninstall;
            target.PostCommandArgumentUninstall = source.PostCommandArgumentUninstall;
            // A null source list becomes an empty list on the target, never null. For example,
            // null AdditionalFiles gives the target a new, empty list.
            target.AdditionalFiles = new List<string>(source.AdditionalFiles ?? new List<string>());
            target.AdditionalFolders = new List<string>(source.AdditionalFolders ?? new List<string>());
            target.SccmFolder = source.SccmFolder;
            target.SccmAdminCategories = new List<string>(source.SccmAdminCategories ?? new List<string>());
            target.SccmUserCategories = new List<string>(source.SccmUserCategories ?? new List<string>());
            target.SccmRoleScopeTagIDs = new List<string>(source.SccmRoleScopeTagIDs ?? new List<string>());
            target.SccmEnforceRoleScopeTags = source.SccmEnforceRoleScopeTags;
            target.DistributionOverride = source.DistributionOverride?.Clone();
            target.IntuneCategoryIDs = new List<string>(source.IntuneCategoryIDs ?? new List<string>());
            target.IntuneAppEspIDs = new List<string>(source.IntuneAppEspIDs ?? new List<string>());
            target.IntuneAppRoleScopeTagIds = new List<string>(source.IntuneAppRoleScopeTagIds ?? new List<string>());
            // PublishingOptionsOverride, BlockingProcessManagementPolicy and the kill and skip
            // lists are assigned as-is, without Clone.
            target.PublishingOptionsOverride = source.PublishingOptionsOverride;
            target.IntuneAssignments = source.IntuneAssignments?.Clone();
            target.EnforceIntuneAssignments = source.EnforceIntuneAssignments;
            target.BlockingProcessManagementPolicy = source.BlockingProcessManagementPolicy;
            target.CustomizedKillProcessList = source.CustomizedKillProcessList;
            target.CustomizedSkipProcessList = source.CustomizedSkipProcessList;
        }

        /// Duplicates the product's own settings into a new configuration. The name in the prompt
        /// becomes the new configuration's name; <see cref="DuplicateAsConfigurationCore"/> does the work.
        private ContextMenuActionResult DuplicateAsConfiguration(Product product, ContextMenuActionContext context)
        {
            // A null product returns Cancelled without any prompt. Exceptions from resolving the
            // options or from the core step are shown to the user and returned as Failed.
            try
            {
                if (product == null)
                {
                    return ContextMenuActionResult.Cancelled();
                }

                var sourceRco = ResolveProductRco(product, context);
                // The product's name seeds the prompt. For a product named "Foo", the suggested
                // name is "Foo - Copy".
                return DuplicateAsConfigurationCore(product, sourceRco, product.Name);
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError("Error duplicating configuration: " + ex.Message);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Duplicates an existing additional configuration rather than the product itself. A
        /// missing product or configuration cancels before any prompt appears.
        /// </summary>
        private ContextMenuActionResult DuplicateAsConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            try
            {
                if (selection?.Product == null || selection.Configuration == null)
                {
                    return ContextMenuActionResult.Cancelled();
                }

                var defaultName = selection.Configuration.Name + " - Copy";
                // The validator runs as the user types or confirms. It returns null for an
                // acceptable name, or an error message that the dialog shows.
                var newName = _messageDialogService.ShowInput(
                    "Duplicate as New Configuration",
                    "Enter a name for the new configuration. This name is also used as the published display name for this variant.",
                    defaultName,
                    value => ValidateConfigurationName(value, selection.Product));

                // A null or empty result from the prompt is treated as the user backing out.
                if (string.IsNullOrEmpty(newName))
                {
                    return ContextMenuActionResult.Cancelled();
                }

                // Work from the configuration's resolved RCO and its DisplayInfoCollection.
                var source = new ProductConfiguration(selection.Configuration.ConfigId, selection.Configuration.Name)
                {
                    RightClickOptions = ResolveConfigurationRco(selection.Product, selection.Configuration, context),
                    DisplayInfoCollection = selection.Configuration.DisplayInfoCollection
                };
                // Passes a temporary ProductConfiguration that carries the original ID and name,
                // the resolved options, and the original display-info list. This overload receives
                // display info as well, while the product path only passes options.
                _productConfigurationService.DuplicateConfiguration(selection.Product, source, newName);
                return ContextMenuActionResult.SuccessWithChanges();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError("Error duplicating configuration: " + ex.Message);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Has no try/catch of its own. Exceptions from the prompt or from DuplicateConfiguration
        /// reach the caller's catch.
        /// </summary>
        private ContextMenuActionResult DuplicateAsConfigurationCore(Product product, RightClickOptions sourceRco, string sourceName)
        {
            var defaultName = sourceName + " - Copy";

            var newName = _messageDialogService.ShowInput(
                "Duplicate as New Configuration",
                "Enter a name for the new configuration. This name is also used as the published display name for this variant.",
                defaultName,
                value => ValidateConfigurationName(value, product));

            if (string.IsNullOrEmpty(newName))
            {
                return ContextMenuActionResult.Cancelled();
            }

            // Only the resolved options and the new name are passed; no display info is supplied
            // here.
            _productConfigurationService.DuplicateConfiguration(product, sourceRco, newName);
            return ContextMenuActionResult.SuccessWithChanges();
        }

        /// <summary>
        /// Without a deletion service, it confirms and removes the configuration locally. With one,
        /// it first shows the deletion's impact, then deletes and reports any published items that
        /// could not be removed.
        /// </summary>
        private async System.Threading.Tasks.Task<ContextMenuActionResult> DeleteConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            try
            {
                if (selection?.Product == null || selection.Configuration == null)
                {
                    return ContextMenuActionResult.Cancelled();
                }

                // The confirmation text warns that published items stay behind, because this path
                // only removes the configuration locally.
                if (_configurationDeletionService == null)
                {
                    // No deletion service: plain confirm, then the local remove.
                    if (_messageDialogService.ShowQuestion(
                            "Are you sure you want to delete the configuration '" + selection.Configuration.Name + "'? This cannot be undone." + Environment.NewLine + Environment.NewLine
                            + "Any update or application already published for this configuration will not be removed, and will need to be cleaned up manually.",
                            "Delete Configuration",
                            MessageDialogButton.YesNo) != MessageDialogResult.Yes)
                    {
                        return ContextMenuActionResult.Cancelled();
                    }

                    _productConfigurationService.DeleteConfiguration(selection.Product, selection.Configuration.ConfigId);
                    return ContextMenuActionResult.SuccessWithChanges();
                }

                // The deletion impact dialog precedes the deletion.
                var impact = await _configurationDeletionService.GetDeletionImpactAsync(selection.Configuration.ConfigId, selection.Configuration.Name);
                var impactView = _subFormFactory.CreateConfigurationDeletionImpactView(impact);
                // Only an explicit true result proceeds. Both false and null cancel.
                if (impactView.ShowDialog() != true)
                {
                    return ContextMenuActionResult.Cancelled();
                }

                var result = await _configurationDeletionService.DeleteConfigurationAsync(selection.Product, impact, null);
                // A failed local removal is the only case reported as Failed. If only
                // published-item cleanup failed, the result is still SuccessWithChanges.
                if (!result.LocalRemovalSucceeded)
                {
                    _messageDialogService.ShowError("Failed to delete '" + selection.Configuration.Name + "': " + result.LocalRemovalErrorMessage, "Delete Configuration", MessageDialogButton.OK);
                    return ContextMenuActionResult.Failed(result.LocalRemovalErrorMessage);
                }
                if (result.HasPartialFailure)
                {
                    // Each failed item is shown as "Kind: Identifier", with " - message" appended
                    // only when an error message is present.
                    var failedItems = result.ItemResults
                        .Where(r => !r.Success)
                        .Select(r => $"{r.Kind}: {r.Identifier}" + (string.IsNullOrEmpty(r.ErrorMessage) ? string.Empty : " - " + r.ErrorMessage))
                        .ToList();
                    _messageDialogService.ShowList(failedItems, "'" + selection.Configuration.Name + "' was deleted, but the following published item(s) could not be removed and may need manual cleanup:");
                }
                return ContextMenuActionResult.SuccessWithChanges();
            }
            catch (Exception ex)
            {
                _messageDialogService.ShowError("Error deleting configuration: " + ex.Message);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }

        /// <summary>
        /// Returns null when the name is acceptable and an error message otherwise. Empty and
        /// whitespace-only names are both rejected.
        /// </summary>
        private string ValidateConfigurationName(string value, Product product)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return "A configuration name is required.";
            }
            // IsNameTaken receives the untrimmed value, while the error message shows the trimmed
            // name.
            if (_productConfigurationService.IsNameTaken(product, value))
            {
                return "A configuration named '" + value.Trim() + "' already exists for this product.";
            }
            return null;
        }

        private ContextMenuActionResult ManageBlockingProcessesForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            // Reads the selection's product and configuration without a null check, unlike the
            // duplicate and delete handlers.
            Product product = selection.Product;
            ProductConfiguration configuration = selection.Configuration;
            // These settings are changed in place after the dialog closes: the logo path, the
            // organization name and the Intune tenant list.
            CoreSettings coreSettings = _coreSettingsService.GetCoreSettings();
            // True only when the product installs for the user; the dialog receives it as isUserBasedApp.
            bool appOrScriptBased = product.InstallationBehavior == evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior.User;

            var rco = ResolveConfigurationRco(product, configuration, context);

            // ConfigMgr reads the max runtime from the RCO; Intune from the per-app publishing
            // override, falling back to the tenant default.
            int maxRuntime = 0;
            PublishingOptions publishingOptionsOverride = null;
            // The three ConfigMgr product types take max runtime from the options. Intune types
            // use the publishing override. Any other type passes 0 and a null override to the
            // dialog.
            if (context.ProductType is ProductType.ConfigMgrApp or ProductType.ConfigMgrCustomApp or ProductType.ConfigMgrWinGetApp)
            {
                maxRuntime = rco.MaxRuntime;
            }
            else if (IsIntuneProduct(context.ProductType))
            {
                publishingOptionsOverride = rco.PublishingOptionsOverride;
                // For example, with no override and a tenant MaxRunTime of 60, the dialog receives
                // 60. With neither value present, it receives 0.
                maxRuntime = publishingOptionsOverride?.MaxRunTime ?? context.CurrentTenant?.PublishingSettings?.MaxRunTime ?? 0;
            }

            var conflictingProcessOptionView = _subFormFactory.CreateConflictingProcessOptionsView(
                rco.BlockingProcessManagementPolicy,
                coreSettings.CompanyLogoImagePath,
                coreSettings.OrganizationName,
                rco.CustomizedKillProcessList,
                product.KillProcessList,
                rco.CustomizedSkipProcessList,
                product.SkipProcessList,
                context.CurrentTenant,
                context.IsMultitenantEnabled,
                context.ProductType,
                true,
                appOrScriptBased,
                maxRuntime,
                publishingOptionsOverride);
            var dialogResult = conflictingProcessOptionView.ShowDialog();
            // A null dialog result counts as cancel.
            if (dialogResult.GetValueOrDefault())
            {
                // The cast uses as, and viewModel is then dereferenced directly. The dialog's
                // DataContext is expected to be a ConflictingProcessOptionsViewModel.
                var viewModel = conflictingProcessOptionView.DataContext as ConflictingProcessOptionsViewModel;
                coreSettings.CompanyLogoImagePath = viewModel.CompanyLogoPath;
                coreSettings.OrganizationName = viewModel.OrganizationName;

                // Keeps the global tenant list in step with the current tenant's branding. If no
                // stored tenant has the same Id, the current one is added. If a different object
                // with that Id is stored, the branding and notification fields are copied onto it.
                if (IsIntuneProduct(context.ProductType) && context.CurrentTenant != null && coreSettings.IntuneTenants != null)
                {
                    var globalTenant = coreSettings.IntuneTenants.FirstOrDefault(t => t.Id == context.CurrentTenant.Id);
                    if (globalTenant == null)
                    {
                        coreSettings.IntuneTenants.Add(context.CurrentTenant);
                    }
                    else if (!ReferenceEquals(globalTenant, context.CurrentTenant))
                    {
                        globalTenant.CompanyLogoPath = context.CurrentTenant.CompanyLogoPath;
                        globalTenant.OrganizationName = context.CurrentTenant.OrganizationName;
                        globalTenant.OverrideCompanyLogoPath = context.CurrentTenant.OverrideCompanyLogoPath;
                        globalTenant.OverrideEnduserNotificationLocalization = context.CurrentTenant.OverrideEnduserNotificationLocalization;
                        globalTenant.LastSelectedNotificationIntent = context.CurrentTenant.LastSelectedNotificationIntent;
                        globalTenant.LastSelectedNotificationLanguage = context.CurrentTenant.LastSelectedNotificationLanguage;
                    }
                }

                // Read the view model's values before writing the overlay.
                string killList = viewModel.CustomizedKillProcessList;
                string skipList = viewModel.CustomizedSkipProcessList;
                int adjustedMaxRuntime = viewModel.AdjustedMaxRuntime;
                WriteConfigurationOverlay(product, configuration, context, configurationRco =>
                {
                    // The policy is taken from the view model's model and cloned before it is
                    // stored on the configuration's options.
                    configurationRco.BlockingProcessManagementPolicy = viewModel.Policy.Model.Clone();
                    configurationRco.CustomizedKillProcessList = killList;
                    configurationRco.CustomizedSkipProcessList = skipList;
                    // Per-app max runtime: ConfigMgr on the RCO, Intune on the publishing override.
                    if (adjustedMaxRuntime > 0)
                    {
                        if (context.ProductType is ProductType.ConfigMgrApp or ProductType.ConfigMgrCustomApp or ProductType.ConfigMgrWinGetApp)
                        {
                            configurationRco.MaxRuntime = adjustedMaxRuntime;
                        }
                        else if (IsIntuneProduct(context.ProductType))
                        {
                            // Uses a clone of the view model's override when it has one, and
                            // otherwise keeps the configuration's existing override. If both are
                            // null, there is nothing to hold the runtime and it is not written.
                            configurationRco.PublishingOptionsOverride = viewModel.PublishingOptionsOverride?.Clone() ?? configurationRco.PublishingOptionsOverride;
                            if (configurationRco.PublishingOptionsOverride != null)
                            {
                                configurationRco.PublishingOptionsOverride.MaxRunTime = adjustedMaxRuntime;
                            }
                        }
                    }
                });
                // Confirming the dialog always reports SuccessWithChanges, even if no value
                // differs. The scripts handler below checks for actual changes.
                return ContextMenuActionResult.SuccessWithChanges();
            }
            return ContextMenuActionResult.Cancelled();
        }

        /// <summary>
        /// Opens the script management dialog for one additional configuration and writes its
        /// settings back only when they differ.
        /// </summary>
        private ContextMenuActionResult ManageScriptsForConfiguration(ProductConfigurationSelection selection, ContextMenuActionContext context)
        {
            Product product = selection.Product;
            ProductConfiguration configuration = selection.Configuration;
            try
            {
                // The scripts view reads the product's RCO, so point it at this configuration's RCO,
                // then restore the product's own afterwards.
                var configurationRco = ResolveConfigurationRco(product, configuration, context);
                var productRco = product.RightClickOptions;
                // The product's options are swapped for the configuration's resolved options while
                // the view is open. The finally block restores them on confirm, cancel or
                // exception.
                product.RightClickOptions = configurationRco;
                try
                {
                    // The configuration's ID is passed to the view as a string, alongside the
                    // product type and ScriptManagementMode.All.
                    var scriptView = _subFormFactory.CreateManageScriptsView(product, product.CanBeUninstalled, ScriptManagementMode.All, context.ProductType, configuration.ConfigId.ToString());
                    var dialogResult = scriptView.ShowDialog();
                    if (dialogResult.GetValueOrDefault())
                    {
                        var vm = (ManageScriptsViewModel)scriptView.DataContext;
                        // The view model applies its settings to the configuration's options
                        // inside the overlay callback. The returned flag tells whether anything
                        // changed and decides between SuccessWithChanges and SuccessNoChanges.
                        var changed = WriteConfigurationOverlayIfChanged(product, configuration, context, rco => vm.ApplySettingsToRightClickOptions(rco));
                        return changed ? ContextMenuActionResult.SuccessWithChanges() : ContextMenuActionResult.SuccessNoChanges();
                    }
                    return ContextMenuActionResult.Cancelled();
                }
                finally
                {
                    product.RightClickOptions = productRco;
                }
            }
            catch (Exception ex)
            {
                // This catch also covers exceptions from resolving the options, which happen
                // before the swap, so in that case the product's options were never replaced.
                _messageDialogService.ShowError("Error managing scripts: " + ex.Message);
                return ContextMenuActionResult.Failed(ex.Message);
            }
        }
    }
}
