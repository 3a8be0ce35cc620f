using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TordeNia;
using TordeNia.ConfigMgr;
using TordeNia.Intune;
using TordeNia.Wsus;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    /// <summary>
    /// Orchestrates the confirmed deletion of a product configuration.
    /// <para>
    /// <see cref="GetDeletionImpactAsync"/> and <see cref="DeleteConfigurationAsync"/> are kept strictly
    /// separate, per the two-stage confirm-then-delete requirement: impact enumeration is a
    /// pure read and must never mutate anything.
    /// </para>
    /// <para>What gets enumerated / deleted:</para>
    /// <list type="bullet">
    ///   <item>Only artifacts already recorded in the per-configuration
    ///   <see cref="ProductConfigurationTrackingEntry"/> ledger (see <c>_trackingRepository</c>) are
    ///   enumerated and therefore enumerable for deletion. Packages that were never published are
    ///   <b>not</b> enumerated (and so not deleted).</item>
    ///   <item>WSUS update: the update id recorded in the ledger, plus its superseded history.</item>
    ///   <item>ConfigMgr application: matched by the exact ModelName recorded at publish time.</item>
    ///   <item>Intune Win32 app: the app ids (primary and update app) recorded against the tenant the
    ///   app was published to, looked up in that tenant only.</item>
    /// </list>
    /// <para>
    /// Artifacts are removed via the platform services (<see cref="IWsusService.DeleteUpdates"/>,
    /// <see cref="IConfigMgrService.DeleteApplication"/>, <see cref="IIntuneRepository.DeleteApplication"/>),
    /// per-item failures are surfaced through <see cref="ConfigurationDeletionResult.ItemResults"/>
    /// rather than aborting the rest of the run, and the local/DB delete runs independently
    /// of the publisher-artifact outcome, per <see cref="ConfigurationDeletionLocalRemoval"/>.
    /// </para>
    /// </summary>
    public class ConfigurationDeletionService : IConfigurationDeletionService
    {
        private const string WsusUpdateLabel = "WSUS Update";
        private const string ConfigMgrApplicationLabel = "ConfigMgr Application";
        private const string IntuneApplicationLabel = "Intune Application";

        private readonly IProductConfigurationTrackingRepository _trackingRepository;
        private readonly IProductConfigurationService _productConfigurationService;
        private readonly IWsusService _wsusService;
        private readonly IConfigMgrService _configMgrService;
        private readonly IFactory<IIntuneRepository> _intuneRepositoryFactory;
        private readonly velveren.Logger.VelverenLogger _logger;

        public ConfigurationDeletionService(
            IProductConfigurationTrackingRepository trackingRepository,
            IProductConfigurationService productConfigurationService,
            IWsusService wsusService,
            IConfigMgrService configMgrService,
            IFactory<IIntuneRepository> intuneRepositoryFactory,
            ILoggerFactory loggerFactory = null)
        {
            _trackingRepository = trackingRepository ?? throw new ArgumentNullException(nameof(trackingRepository));
            _productConfigurationService = productConfigurationService ?? throw new ArgumentNullException(nameof(productConfigurationService));
            _wsusService = wsusService ?? throw new ArgumentNullException(nameof(wsusService));
            _configMgrService = configMgrService ?? throw new ArgumentNullException(nameof(configMgrService));
            _intuneRepositoryFactory = intuneRepositoryFactory ?? throw new ArgumentNullException(nameof(intuneRepositoryFactory));
            _logger = loggerFactory?.CreateInstance(nameof(ConfigurationDeletionService));
        }

        /// <inheritdoc />
        public async Task<ConfigurationDeletionImpact> GetDeletionImpactAsync(Guid configId, string configurationName)
        {
            var impact = new ConfigurationDeletionImpact(configId, configurationName);

            // One tracking row per (configuration, tenant). A configuration that was never
            // published simply has no rows here - the impact is just the local/DB delete,
            // which is still honest feedback for the confirmation dialog.
            List<ProductConfigurationTrackingEntry> rows = _trackingRepository.GetAllByScope(configId);
            if (rows == null || rows.Count == 0)
            {
                _logger?.LogDebug($"No tracking entry found for configuration {configId:D} - impact will show no published artifacts.");
                return impact;
            }

            // The WSUS update and the ConfigMgr application are enumerated once, off the
            // tenant-neutral row (TenantId == null) - falling back to the first row defensively.
            ProductConfigurationTrackingEntry sharedRow = rows.FirstOrDefault(e => !e.TenantId.HasValue) ?? rows[0];

            // Run the three platform enumerations in parallel - none of them share state, and
            // a parallel Intune fan-out across many tenants avoids paying N sequential round-trips.
            var tasks = new List<Task<List<ConfigurationDeletionImpactItem>>>
            {
                GetWsusImpactItemsAsync(sharedRow.WsusUpdateId, sharedRow.WsusUpdateIdHistory, sharedRow.LastUpdatedUtc),
                GetConfigMgrImpactItemsAsync(sharedRow.ConfigMgrModelName, sharedRow.ConfigMgrModelNameHistory, sharedRow.LastUpdatedUtc)
            };
            // Each tenant row gets its own Intune task. The shared row is not repeated here unless
            // it carries a TenantId, which happens only in the rows[0] fallback.
            foreach (var row in rows.Where(e => e.TenantId.HasValue))
            {
                tasks.Add(GetIntuneImpactItemsAsync(row.TenantId.Value, row.IntuneWin32AppId, row.IntuneWin32AppIdHistory, row.IntuneUpdateWin32AppId, row.IntuneUpdateWin32AppIdHistory, row.LastUpdatedUtc));
            }
            // WhenAll rethrows the first fault. Each helper catches its own live-fetch errors, so
            // a fault here can only come from code outside those try blocks.
            await Task.WhenAll(tasks).ConfigureAwait(false);

            // Results are appended in task order: WSUS, then ConfigMgr, then tenants in row order.
            // The deletion loop processes items in the same order.
            foreach (var task in tasks)
            {
                impact.Items.AddRange(task.Result);
            }

            return impact;
        }

        /// <summary>Combines a single latest identifier (if any) with its superseded history, preserving order and removing duplicates.</summary>
        private static List<Guid> CombineWithHistory(Guid? latest, List<Guid> history)
        {
            var combined = new List<Guid>();
            if (latest.HasValue)
            {
                combined.Add(latest.Value);
            }
            if (history != null)
            {
                foreach (Guid id in history)
                {
                    // List.Contains uses Guid equality, so the latest id and its history keep
                    // first-seen order. For example, latest A with history [B, A, C] gives [A, B,
                    // C].
                    if (!combined.Contains(id))
                    {
                        combined.Add(id);
                    }
                }
            }
            return combined;
        }

        /// <summary>Combines a single latest model name (if any) with its superseded history, preserving order and removing duplicates.</summary>
        private static List<string> CombineWithHistory(string latest, List<string> history)
        {
            var combined = new List<string>();
            if (!string.IsNullOrWhiteSpace(latest))
            {
                combined.Add(latest);
            }
            if (history != null)
            {
                foreach (string name in history)
                {
                    // Blank history entries are dropped, and duplicates are compared
                    // case-insensitively, so "App" and "app" count as one model name.
                    if (!string.IsNullOrWhiteSpace(name) && !combined.Contains(name, StringComparer.OrdinalIgnoreCase))
                    {
                        combined.Add(name);
                    }
                }
            }
            return combined;
        }

        private async Task<List<ConfigurationDeletionImpactItem>> GetWsusImpactItemsAsync(Guid? latestUpdateId, List<Guid> history, DateTime fallbackCreatedUtc)
        {
            List<Guid> ids = CombineWithHistory(latestUpdateId, history);
            var items = new List<ConfigurationDeletionImpactItem>();

            // No tracking-derived ids at all means nothing for WSUS on this configuration - skip
            // the (comparatively expensive) WSUS round-trip entirely.
            if (ids.Count == 0)
            {
                return items;
            }

            List<WsusUpdateDto> liveUpdates = null;

            try
            {
                liveUpdates = await _wsusService.GetAllLocallyPublishedUpdates().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _logger?.LogException("Error fetching live WSUS updates for deletion impact enumeration - falling back to the generic label for every tracked update.", ex);
            }

            foreach (Guid updateId in ids)
            {
                WsusUpdateDto match = liveUpdates?.FirstOrDefault(u => u.ID == updateId);

                if (match != null)
                {
                    items.Add(new ConfigurationDeletionImpactItem(ConfigurationDeletionArtifactKind.WsusUpdate, WsusUpdateLabel, updateId.ToString("D"), null, match.Title, match.ArrivalDate));
                }
                else if (liveUpdates != null && updateId != latestUpdateId)
                {
                    // A superseded history id that's no longer found live has nothing left to
                    // delete - skip rather than listing a stale id.
                    continue;
                }
                else
                {
                    items.Add(new ConfigurationDeletionImpactItem(ConfigurationDeletionArtifactKind.WsusUpdate, WsusUpdateLabel, updateId.ToString("D"), null, null, fallbackCreatedUtc));
                }
            }

            return items;
        }

        private async Task<List<ConfigurationDeletionImpactItem>> GetConfigMgrImpactItemsAsync(string latestModelName, List<string> history, DateTime fallbackCreatedUtc)
        {
            List<string> modelNames = CombineWithHistory(latestModelName, history);
            var items = new List<ConfigurationDeletionImpactItem>();

            if (modelNames.Count == 0)
            {
                return items;
            }

            List<SmsApplicationDTO> apps = null;

            try
            {
                apps = await Task.Run(() => _configMgrService.GetApplicationDTOs()).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _logger?.LogException("Error fetching live ConfigMgr applications for deletion impact enumeration - falling back to the generic label for every tracked application.", ex);
            }

            foreach (string modelName in modelNames)
            {
                SmsApplicationDTO match = apps?.FirstOrDefault(a => string.Equals(a.ModelName, modelName, StringComparison.OrdinalIgnoreCase));

                if (match != null)
                {
                    items.Add(new ConfigurationDeletionImpactItem(ConfigurationDeletionArtifactKind.ConfigMgrApplication, ConfigMgrApplicationLabel, modelName, null, match.Name, match.ReleaseDate));
                }
                else if (apps == null || string.Equals(modelName, latestModelName, StringComparison.OrdinalIgnoreCase))
                {
                    items.Add(new ConfigurationDeletionImpactItem(ConfigurationDeletionArtifactKind.ConfigMgrApplication, ConfigMgrApplicationLabel, modelName, null, null, fallbackCreatedUtc));
                }
                // else: a superseded history model name that's no longer found live - nothing left to delete.
            }

            return items;
        }

        private async Task<List<ConfigurationDeletionImpactItem>> GetIntuneImpactItemsAsync(Guid tenantId, string latestAppId, List<string> history, string latestUpdateAppId, List<string> updateHistory, DateTime fallbackCreatedUtc)
        {
            List<string> appIds = CombineWithHistory(latestAppId, history);

            // The Intune-updates app is tracked separately from the primary Win32 app, so its ids
            // are enumerated - and deleted - alongside them. Updates go last.
            foreach (string updateAppId in CombineWithHistory(latestUpdateAppId, updateHistory))
            {
                // Update app ids go after all primary ids. An id already present as a primary id
                // is not added twice, so it is listed and deleted once.
                if (!appIds.Contains(updateAppId, StringComparer.OrdinalIgnoreCase))
                {
                    appIds.Add(updateAppId);
                }
            }

            var items = new List<ConfigurationDeletionImpactItem>();

            // No tracked Intune ids means nothing for this tenant on this configuration - skip
            // the Intune repository round-trip entirely.
            if (appIds.Count == 0)
            {
                return items;
            }

            List<Win32LoBApp> apps = null;

            try
            {
                IIntuneRepository intuneRepository = _intuneRepositoryFactory.CreateInstance();
                // A fresh repository per tenant keeps each Connect bound to its own tenant while
                // tasks run in parallel. Sharing one instance across tenants would race on the
                // connection.
                await intuneRepository.Connect(tenantId).ConfigureAwait(false);

                // Single batched round-trip for every tracked id in the tenant rather than
                // one request per app.
                apps = await intuneRepository.GetApplicationsByIdsAsBatchAsync(appIds).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                _logger?.LogException($"Error fetching live Intune applications for deletion impact enumeration (tenant {tenantId:D}) - falling back to the generic label for every tracked application.", ex);
            }

            foreach (string appId in appIds)
            {
                Win32LoBApp match = apps?.FirstOrDefault(a => string.Equals(a.id, appId, StringComparison.OrdinalIgnoreCase));

                if (match != null)
                {
                    items.Add(new ConfigurationDeletionImpactItem(ConfigurationDeletionArtifactKind.IntuneApplication, IntuneApplicationLabel, appId, tenantId, match.displayName, match.createdDateTime));
                }
                else if (apps == null || string.Equals(appId, latestAppId, StringComparison.OrdinalIgnoreCase)
                         || string.Equals(appId, latestUpdateAppId, StringComparison.OrdinalIgnoreCase))
                {
                    items.Add(new ConfigurationDeletionImpactItem(ConfigurationDeletionArtifactKind.IntuneApplication, IntuneApplicationLabel, appId, tenantId, null, fallbackCreatedUtc));
                }
                // else: a superseded history id that's no longer found in this tenant -
                // nothing live left to delete.
            }

            return items;
        }

        /// <inheritdoc />
        public async Task<ConfigurationDeletionResult> DeleteConfigurationAsync(Product product, ConfigurationDeletionImpact impact, Action<string> onProgress = null)
        {
            if (product == null)
            {
                throw new ArgumentNullException(nameof(product));
            }
            if (impact == null)
            {
                throw new ArgumentNullException(nameof(impact));
            }

            // 1. Publisher artifacts. Per-item failures live on the result rather than aborting
            //    the rest of the deletion.
            ConfigurationDeletionResult result = await DeleteTrackedArtifactsAsync(impact, ConfigurationDeletionArtifactKinds.All, onProgress).ConfigureAwait(false);

            // 2. Local/DB delete - explicitly independent of the publisher-artifact outcome.
            ConfigurationDeletionLocalRemoval.Apply(result, product, impact.ConfigId, _productConfigurationService, onProgress, _logger);

            return result;
        }

        /// <inheritdoc />
        public async Task<ConfigurationDeletionResult> DeleteTrackedArtifactsAsync(
            ConfigurationDeletionImpact impact,
            IReadOnlyCollection<ConfigurationDeletionArtifactKind> deletableKinds,
            Action<string> onProgress = null)
        {
            if (impact == null)
            {
                throw new ArgumentNullException(nameof(impact));
            }
            if (deletableKinds == null)
            {
                throw new ArgumentNullException(nameof(deletableKinds));
            }

            var result = new ConfigurationDeletionResult(impact.ConfigId);

            // Only selected items are acted on. Unselected items produce no ItemResult and are
            // reported later as survivors.
            foreach (ConfigurationDeletionImpactItem item in impact.Items.Where(i => i.IsSelected))
            {
                if (!deletableKinds.Contains(item.Kind))
                {
                    // Defense in depth behind the caller's own filtering: never delete an artifact the
                    // caller isn't entitled to, even if the impact it handed in carries one.
                    _logger?.LogWarning($"Not entitled to delete {item.Kind} '{item.Identifier}' for configuration {impact.ConfigId:D} - skipping it.");
                    // A kind the caller is not entitled to is recorded as a failed result, so it
                    // shows among the survivors and keeps the user informed rather than vanishing
                    // silently.
                    result.ItemResults.Add(new ConfigurationDeletionItemResult(item.Kind, item.Identifier, false, "Not authorized to delete " + item.Platform + " artifacts."));
                    continue;
                }

                try
                {
                    onProgress?.Invoke($"Deleting {item.DisplayLabel}...");

                    switch (item.Kind)
                    {
                        case ConfigurationDeletionArtifactKind.WsusUpdate:
                            await DeleteWsusUpdateAsync(item).ConfigureAwait(false);
                            break;
                        case ConfigurationDeletionArtifactKind.ConfigMgrApplication:
                            await Task.Run(() =>
                            {
                                _configMgrService.DeleteApplication(item.Identifier, true);
                            }).ConfigureAwait(false);
                            break;
                        case ConfigurationDeletionArtifactKind.IntuneApplication:
                            {
                                // Intune items always carry a tenant when built by
                                // GetIntuneImpactItemsAsync. This guards impacts constructed
                                // elsewhere, and the throw is turned into a failed item by the
                                // catch below.
                                if (!item.TenantId.HasValue)
                                {
                                    throw new InvalidOperationException("Tracked Intune application has no tenant id.");
                                }

                                IIntuneRepository intuneRepository = _intuneRepositoryFactory.CreateInstance();
                                await intuneRepository.Connect(item.TenantId.Value).ConfigureAwait(false);
                                await intuneRepository.DeleteApplication(item.Identifier).ConfigureAwait(false);
                                break;
                            }
                    }

                    result.ItemResults.Add(new ConfigurationDeletionItemResult(item.Kind, item.Identifier, true));
                }
                catch (Exception ex) when (ex.Message != null && ex.Message.Contains("Lock could not be obtained"))
                {
                    //Lock issues are specific - dont just pass off the ugly arcane exception
                    _logger?.LogException($"Lock could not be obtained while deleting {item.Kind} '{item.Identifier}' for configuration {impact.ConfigId:D}", ex);
                    result.ItemResults.Add(new ConfigurationDeletionItemResult(item.Kind, item.Identifier, false, "Lock could not be obtained. The application may be open in the ConfigMgr Console. Please check and try again."));
                }
                catch (Exception ex)
                {
                    //General catch to return error message
                    _logger?.LogException($"Error deleting {item.Kind} '{item.Identifier}' for configuration {impact.ConfigId:D}", ex);
                    result.ItemResults.Add(new ConfigurationDeletionItemResult(item.Kind, item.Identifier, false, ex.Message));
                }
            }

            // The tracking ledger is dropped only when the caller was entitled to every kind this
            // configuration is tracked as having published; otherwise it is kept so those artifacts
            // stay attributable. A failure here is logged and swallowed: the ledger rows are merely
            // left behind, which is recoverable.
            try
            {
                // This logs before the keep-or-drop decision, so its warning about the ledger
                // being discarded also appears when the ledger is kept.
                LogSurvivingArtifacts(impact, result);

                // GetTrackedKinds re-reads the ledger after the deletes instead of deriving kinds
                // from impact.Items, so kinds the user left unselected or that the enumeration
                // dropped still count. If the read throws, it returns every kind, so any caller
                // not entitled to all of them keeps the ledger.
                List<ConfigurationDeletionArtifactKind> untouchedKinds = GetTrackedKinds(impact.ConfigId)
                    .Where(kind => !deletableKinds.Contains(kind))
                    .ToList();

                if (untouchedKinds.Count > 0)
                {
                    _logger?.LogWarning(
                        $"Keeping the tracking entries for configuration {impact.ConfigId:D}: the caller is not entitled to delete " +
                        string.Join(", ", untouchedKinds) +
                        " artifacts, which this configuration is still tracked as having published. Dropping the ledger here would leave those artifacts live and unattributable.");
                }
                else
                {
                    // The whole scope is deleted, covering every tenant row, even if some selected
                    // items failed. Those failures are only left in the log by
                    // LogSurvivingArtifacts.
                    _trackingRepository.DeleteScope(impact.ConfigId);
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException($"Error removing tracking entries for configuration {impact.ConfigId:D} - the ledger rows may be left behind.", ex);
            }

            return result;
        }

        // Logs the published artifacts about to be left behind when the tracking ledger gets
        // dropped. Writes each item's kind/identifier/name and whether its delete failed or it was
        // merely unselected so an operator sees exactly what needs manual cleanup.
        // Never throws - logging must not break the delete itself.
        private void LogSurvivingArtifacts(
            ConfigurationDeletionImpact impact,
            ConfigurationDeletionResult result)
        {
            try
            {
                List<ConfigurationDeletionImpactItem> survivors = SelectSurvivingArtifacts(impact, result);

                if (survivors.Count == 0)
                {
                    return;
                }

                _logger?.LogWarning(
                    $"Configuration '{impact.ConfigurationName}' ({impact.ConfigId:D}) is being removed " +
                    $"while {survivors.Count} published artifact(s) remain. The tracking ledger for this " +
                    $"configuration is about to be discarded, so these will no longer be attributable to it and need manual cleanup:");

                foreach (ConfigurationDeletionImpactItem item in survivors)
                {
                    string reason = item.IsSelected ? "delete failed" : "not selected by the user";
                    string tenant = item.TenantId.HasValue ? $", tenant {item.TenantId:D}" : string.Empty;
                    _logger?.LogWarning(
                        $"  Surviving {item.Platform} artifact: id '{item.Identifier}'{tenant}, name '{item.Name}' ({reason}).");
                }
            }
            catch (Exception ex)
            {
                // The null-conditional on impact keeps this catch from throwing a second time.
                _logger?.LogException($"Failed to log surviving artifacts for configuration {impact?.ConfigId:D}", ex);
            }
        }

        // Pure selection of the impact items that were not successfully deleted: everything the
        // user never selected plus any explicitly selected item whose delete produced a failed
        // result. Kept static and side-effect free so it can be unit-tested directly.
        internal static List<ConfigurationDeletionImpactItem> SelectSurvivingArtifacts(
            ConfigurationDeletionImpact impact,
            ConfigurationDeletionResult result)
        {
            if (impact?.Items == null)
            {
                return new List<ConfigurationDeletionImpactItem>();
            }

            var failedIdentifiers = new HashSet<string>(
                (result?.ItemResults ?? new List<ConfigurationDeletionItemResult>())
                    .Where(r => !r.Success)
                    .Select(r => r.Identifier ?? string.Empty),
                StringComparer.OrdinalIgnoreCase);

            return impact.Items
                .Where(i => !i.IsSelected || failedIdentifiers.Contains(i.Identifier ?? string.Empty))
                .ToList();
        }

        /// <summary>
        /// Every artifact kind this configuration's tracking ledger says it ever published - the
        /// union across all of its rows. An empty set means no platform was ever published, so
        /// there is nothing public for this configuration to still hold.
        /// </summary>
        private IReadOnlyCollection<ConfigurationDeletionArtifactKind> GetTrackedKinds(Guid configId)
        {
            List<ProductConfigurationTrackingEntry> rows;

            try
            {
                rows = _trackingRepository.GetAllByScope(configId);
            }
            catch (Exception ex)
            {
                _logger?.LogException($"Error reading the tracking entries for configuration {configId:D} - treating every platform as tracked so the ledger is kept.", ex);
                //In event of an error return all kinds
                return ConfigurationDeletionArtifactKinds.All;
            }

            if (rows == null || rows.Count == 0)
            {
                //No tracking rows returned
                return Array.Empty<ConfigurationDeletionArtifactKind>();
            }

            var kinds = new HashSet<ConfigurationDeletionArtifactKind>();

            foreach (ProductConfigurationTrackingEntry row in rows)
            {
                // Guid.Empty ids and blank names are not counted as published, matching how
                // CombineWithHistory skips blanks.
                if ((row.WsusUpdateId.HasValue && row.WsusUpdateId.Value != Guid.Empty)
                    || (row.WsusUpdateIdHistory != null && row.WsusUpdateIdHistory.Any(id => id != Guid.Empty)))
                {
                    kinds.Add(ConfigurationDeletionArtifactKind.WsusUpdate);
                }

                if (!string.IsNullOrWhiteSpace(row.ConfigMgrModelName)
                    || (row.ConfigMgrModelNameHistory != null && row.ConfigMgrModelNameHistory.Any(n => !string.IsNullOrWhiteSpace(n))))
                {
                    kinds.Add(ConfigurationDeletionArtifactKind.ConfigMgrApplication);
                }

                //Check both the Intune Win32 and the update Win32 app ids, latest and history
                if (!string.IsNullOrWhiteSpace(row.IntuneWin32AppId)
                    || !string.IsNullOrWhiteSpace(row.IntuneUpdateWin32AppId)
                    || (row.IntuneWin32AppIdHistory != null && row.IntuneWin32AppIdHistory.Any(id => !string.IsNullOrWhiteSpace(id)))
                    || (row.IntuneUpdateWin32AppIdHistory != null && row.IntuneUpdateWin32AppIdHistory.Any(id => !string.IsNullOrWhiteSpace(id))))
                {
                    kinds.Add(ConfigurationDeletionArtifactKind.IntuneApplication);
                }
            }

            return kinds;
        }

        private async Task DeleteWsusUpdateAsync(ConfigurationDeletionImpactItem item)
        {
            // Identifiers are produced with ToString("D"), but TryParse accepts any GUID format,
            // so impacts built elsewhere also parse.
            if (!Guid.TryParse(item.Identifier, out Guid updateId))
            {
                throw new InvalidOperationException($"Tracked WSUS update id '{item.Identifier}' is not a valid GUID.");
            }

            // Guard on real existence rather than deleting blindly - a stale id, or one already
            // removed elsewhere, would otherwise throw and be reported as a failure. A missing
            // update is already in the desired end state, so treat that case as a successful
            // delete; any other failure still propagates to the loop's catch.
            List<WsusUpdateDto> updates = await _wsusService.GetAllLocallyPublishedUpdates().ConfigureAwait(false);
            WsusUpdateDto update = updates?.FirstOrDefault(u => u.ID == updateId);
            if (update == null)
            {
                _logger?.LogDebug($"WSUS update {updateId:D} was not found in GetAllLocallyPublishedUpdates() - treating as already deleted.");
                return;
            }

            await _wsusService.DeleteUpdates(update).ConfigureAwait(false);
        }
    }
}
