/*
 * Runs one settings save from the settings window, with each stage feeding the next. It normalizes
 * repository paths, migrates additional content, and copies the view models into the core settings
 * object. It then logs a diagnostic snapshot, persists the settings, and handles a conflict, a
 * failure or warnings. After a successful save it resets change tracking and tells the service to
 * reload. Every exit, including early returns and exceptions, clears the loading and in-progress
 * flags in the finally block and completes the save gate.
 */
using AlroRex.Settings;
using TordeNia.Intune;
using System;
using System.Threading.Tasks;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel.Settings
{
    /// <summary>
    /// ViewModel for the main settings window
    /// </summary>
    public partial class MainSettingsWindowViewModel : ViewModelBase
    {
        /// <summary>
        /// Saves the current settings
        /// </summary>
        public async Task<bool> SaveSettings()
        {
            // Any exception from the stages below is caught at the end, shown as an error dialog
            // and logged, and the method returns false.
            try
            {
                // This one settings object is changed by migration and apply, and then sent to the
                // service, so every stage works on the same instance.
                var coreSettings = _coreSettingsService.GetCoreSettings();

                // Normalize the content repository paths before anything reads the settings.
                AdvancedOptionsViewModel?.NormalizeAdditionalContentRepositoryPath();
                // Both normalizations happen before migration, so migration and the later apply
                // see the normalized paths.
                AdvancedOptionsViewModel?.NormalizeLocalContentRepositoryPath();

                // One stopwatch is restarted for each stage so the timing log can report migrate,
                // apply and persist separately.
                var migrationTiming = System.Diagnostics.Stopwatch.StartNew();
                // When migration reports failure, the save stops before anything is applied or
                // persisted, and the finally block still resets the save state.
                if (AdvancedOptionsViewModel != null &&
                    !await AdvancedOptionsViewModel.TryMigrateAdditionalContentAsync(coreSettings).ConfigureAwait(true))
                {
                    return false;
                }
                var migrationMs = migrationTiming.ElapsedMilliseconds;

                migrationTiming.Restart();
                // The view models' values are written into the settings only after migration has
                // succeeded.
                ApplyViewModelsToSettings(coreSettings);
                var applyMs = migrationTiming.ElapsedMilliseconds;

                // Any setting edited while the save is persisting sets this flag again.
                _settingsDirtiedDuringPersist = false;

                // Summarize what this save is sending.
                try
                {
                    // Each list may be null and then counts as zero, so 3 built-in plus a null
                    // custom list gives 3.
                    var wsusUpdateCount = (coreSettings.UpdatableApplications?.Count ?? 0)
                        + (coreSettings.CustomUpdatableApplications?.Count ?? 0);
                    var configMgrAppCount = (coreSettings.InstallableApplications?.Count ?? 0)
                        + (coreSettings.CustomInstallableApplications?.Count ?? 0);

                    var tenantDescriptions = new System.Text.StringBuilder();
                    if (coreSettings.IntuneTenants != null)
                    {
                        foreach (Tenant tenant in coreSettings.IntuneTenants)
                        {
                            // The label falls back from the friendly name to the tenant Id. It
                            // becomes "<null>" only when the tenant itself is null.
                            var tenantName = tenant?.AuthenticationSettings?.FriendlyName ?? tenant?.Id.ToString() ?? "<null>";
                            var tenantApps = (tenant?.EnabledApplications?.Count ?? 0) + (tenant?.EnabledCustomApplications?.Count ?? 0);
                            var tenantUpdates = (tenant?.EnabledUpdates?.Count ?? 0) + (tenant?.EnabledCustomUpdates?.Count ?? 0);
                            tenantDescriptions.Append(
                                System.FormattableString.Invariant($"[{tenantName} apps={tenantApps} updates={tenantUpdates}] "));
                        }
                    }

                    _uiLogger?.LogDebug(System.FormattableString.Invariant($"SaveSettings payload snapshot: WSUS updates={wsusUpdateCount}, ConfigMgr apps={configMgrAppCount}, Intune tenants={tenantDescriptions.ToString().TrimEnd()}."));
                }
                catch (Exception snapshotException)
                {
                    // Snapshot errors are swallowed here so the save itself carries on.
                    _uiLogger?.LogDebug(System.FormattableString.Invariant($"SaveSettings payload snapshot failed (diagnostic only, save unaffected): {snapshotException.Message}"));
                }

                migrationTiming.Restart();
                // ConfigureAwait(true) resumes on the captured context, which the dialogs and
                // bound properties updated below rely on.
                var result = await _coreSettingsService.SaveCoreSettingsAsync(coreSettings).ConfigureAwait(true);
                var persistMs = migrationTiming.ElapsedMilliseconds;

                _uiLogger?.LogDebug(System.FormattableString.Invariant($"[SaveTiming] UI SaveSettings (ms): migrate={migrationMs}, apply={applyMs}, persist(round-trip)={persistMs}."));

                // The conflict branch and the generic failure branch both end by returning false
                // without resetting change tracking, so the user's edits stay marked as unsaved.
                if (!result)
                {
                    // Another session replaced the settings since they were loaded:
                    // offer an in-place reload instead of a generic failure.
                    if (result != null && result.FailureKind == SettingsSaveFailureKind.Conflict)
                    {
                        _uiLogger?.LogWarning(result.ToLogString());

                        // Stop further modifications until the settings are reloaded.
                        _reloadRequiredBeforeSave = true;

                        // A blank or whitespace message from the service is replaced by a built-in
                        // conflict explanation.
                        var conflictMessage = string.IsNullOrWhiteSpace(result.UserMessage)
                            ? "Another session changed the settings after you loaded them, so your save was not applied."
                            : result.UserMessage;

                        await PromptToReloadSettingsAsync(
                            conflictMessage + "\n\nReload the latest settings now? Your unsaved changes will be replaced.",
                            "Settings Changed by Another User",
                            true).ConfigureAwait(true);
                    }
                    else
                    {
                        // A null result is logged with a fixed message, because there is no log
                        // string to use.
                        _uiLogger?.LogError(result?.ToLogString() ?? "Settings save failed and no result was returned by the settings service.");
                        MessageDialogService.ShowError(
                            string.IsNullOrWhiteSpace(result?.UserMessage)
                                ? "Settings could not be saved. Please check the log for details."
                                : result.UserMessage,
                            "Save Failed");
                    }

                    // Falling through after a failure would clear the dirty state and reload the
                    // service with edits that were never saved.
                    return false;
                }

                // Persist succeeded, possibly with warnings — surface them.
                if (result != null && result.Warnings?.Count > 0)
                {
                    // Warnings do not fail the save. They are logged, then shown together with a
                    // blank line between each one.
                    _uiLogger?.LogWarning(result.ToLogString());
                    MessageDialogService.ShowWarning(
                        string.Join(Environment.NewLine + Environment.NewLine, result.Warnings),
                        "Settings Saved With Warnings");
                }

                var syncScheduleTiming = System.Diagnostics.Stopwatch.StartNew();
                SyncScheduleViewModel?.UpdateSyncScheduleFromSettings();
                var syncScheduleMs = syncScheduleTiming.ElapsedMilliseconds;

                syncScheduleTiming.Restart();
                // The flag was cleared before persisting, so it is true only if an edit arrived
                // while persisting. Clearing HasChanges then would silently drop that edit.
                if (_settingsDirtiedDuringPersist)
                {
                    // Edits made while the save was persisting are not in these settings,
                    // so keep everything dirty; "Apply" saves them.
                    _uiLogger?.LogWarning("Settings changed while the previous save was still persisting; keeping the window dirty so the concurrent edit is not lost. Re-apply to persist it.");
                }
                else
                {
                    // Every tracked view model is reset, so their current values become the new
                    // baseline.
                    foreach (var viewModel in _viewModels.Values)
                    {
                        viewModel.ResetChangeTracking();
                    }

                    HasChanges = false;
                }
                var resetChangeTrackingMs = syncScheduleTiming.ElapsedMilliseconds;

                syncScheduleTiming.Restart();
                // The service reload comes after persisting, so the service reads the settings
                // that were just saved.
                await NotifyServiceToReloadSettingsAsync().ConfigureAwait(true);
                var notifyReloadMs = syncScheduleTiming.ElapsedMilliseconds;

                _uiLogger?.LogDebug(System.FormattableString.Invariant($"[SaveTiming] UI post-persist (ms): syncSchedule={syncScheduleMs}, resetChangeTracking={resetChangeTrackingMs}, notifyReload={notifyReloadMs}."));

                // The Intune options banner is refreshed only after a successful save.
                RefreshIntuneOptionsBanner();
                return true;
            }
            catch (Exception ex)
            {
                MessageDialogService.ShowError("An error occurred while saving settings: " + ex.Message, "Save Error");
                _uiLogger?.LogException("Error saving settings: " + ex.Message, ex);
                return false;
            }
            finally
            {
                // This runs on every exit path, so the save command is always re-enabled and
                // anything waiting on the gate is released.
                IsLoading = false;
                IsSaveInProgress = false;
                RaiseSaveCommandCanExecuteChanged();
                _saveInProgressGate?.TrySetResult(true);
            }
        }
    }
}
