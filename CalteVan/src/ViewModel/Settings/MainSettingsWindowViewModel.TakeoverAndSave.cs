/*
 * Handles three operator actions in the settings window: forcibly taking the edit lock from
 * another UI session, refreshing the update-available link, and saving the edited settings. A
 * takeover re-checks idleness only for a remote UI, then asks for confirmation and requests the
 * lock. On success it switches the window to editing and reloads the service's settings. A save
 * normalizes and migrates content, then copies view-model values into a CoreSettings instance and
 * persists it. Afterwards it offers a reload on conflict, reports other failures, or clears change
 * tracking and notifies the service. On every exit the save clears IsLoading and IsSaveInProgress
 * and completes _saveInProgressGate.
 */
using System;
using System.Diagnostics;
using System.Security.Principal;
using System.Text;
using System.Threading.Tasks;
using velveren.Logger.Extensions;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Settings;
using static PelbeFen.Enums;
using TordeNia.Intune;

namespace CalteVan.ViewModel.Settings;

public partial class MainSettingsWindowViewModel : ViewModelBase
{
    /// <summary>
    /// Force-takeover path. Re-checks idleness before evicting the current owner;
    /// a takeover that cannot proceed leaves the window in read-only mode.
    /// </summary>
    private async void TakeOverSessionAndCloseAsync(bool skipConfirm = false)
    {
        // Because the method is async void, a caller cannot observe its failures, so all
        // exceptions are caught here and turned into a log entry and an error dialog.
        try
        {
            // Fallback names keep the dialog and log text readable when no lock-holder details are
            // known.
            string holderUser = LockHolderInfo?.UserName ?? "another user";
            string holderMachine = LockHolderInfo?.MachineName ?? "unknown";

            // The idle re-check runs only for a remote UI; otherwise the flow goes straight to
            // confirmation.
            if (IsRemoteUI)
            {
                TimeSpan requiredIdle = TimeSpan.FromMinutes(GetIdleTimeoutMinutes());
                UiSessionLockResponse? current = await _uiSessionClient.GetStatusAsync().ConfigureAwait(true);
                // A null status or a missing idle duration counts as not idle enough, so the
                // takeover is refused in those cases too.
                if (current is null
                    || !current.IdleDuration.HasValue
                    || current.IdleDuration.Value < requiredIdle)
                {
                    // Example: with a 30 minute timeout and 12 minutes idle, the dialog asks for
                    // about 18 more minutes; with no status the full 30 is shown.
                    double remainingMinutes = requiredIdle.TotalMinutes
                        - (current?.IdleDuration?.TotalMinutes ?? 0);
                    MessageDialogService?.ShowWarning(
                        $"The session held by {holderUser} on {holderMachine} has not been idle long enough to take over.\n\n"
                        + $"A session must be idle for at least {requiredIdle.TotalMinutes:F0} minutes before it can be forcefully disconnected.\n"
                        + $"Please wait approximately {remainingMinutes:F0} more minute(s).",
                        "Session Not Yet Idle");
                    // Leave the window open in read-only mode.
                    return;
                }
            }

            _UILogger?.LogInformation($"User initiated session takeover from {holderUser} on {holderMachine}");

            if (!skipConfirm)
            {
                var confirmResult = MessageDialogService?.ShowQuestion(
                    $"Are you sure you want to take over the session from {holderUser} on {holderMachine}?\n\n"
                    + "The other user will lose edit access and their unsaved changes will not be applied. "
                    + "This window will reload with the latest saved settings.",
                    "Take Over Session");
                // If MessageDialogService is null the result is null, which is not Yes, so the
                // takeover is abandoned rather than done without confirmation.
                if (confirmResult != MessageDialogResult.Yes) return;
            }

            // The identity sent to the service prefers the Windows account name and falls back to
            // the environment user name.
            UiSessionInfo sessionInfo = new()
            {
                SessionId = _sessionId,
                UserName = WindowsIdentity.GetCurrent()?.Name ?? Environment.UserName,
                MachineName = Environment.MachineName
            };

            // No particular session is named for eviction; success is judged only by IsLockHolder,
            // so a null response is treated as failure.
            var result = await _uiSessionClient.TakeoverAsync(sessionInfo, sessionIdToEvict: null).ConfigureAwait(true);
            if (result?.IsLockHolder == true)
            {
                _UILogger?.LogInformation($"Session takeover successful — evicted {holderUser} on {holderMachine}");

                _UILogger?.LogEvent(
                    $"UI session forcefully taken over. Evicted: {holderUser} on {holderMachine}. New holder: {sessionInfo.UserName} on {sessionInfo.MachineName}.",
                    System.Diagnostics.EventLogEntryType.Warning,
                    new Microsoft.Extensions.Logging.EventId(3011, "UiSessionForceTakeover"));

                // Switch to editing, register this session and load the
                // service's saved settings into the controls.
                IsReadOnly = false;
                // The lock holder is cleared and LockHolderSummary is raised explicitly so
                // bindings showing the previous holder are refreshed.
                LockHolderInfo = null;
                RaisePropertyChanged(nameof(LockHolderSummary));
                // The session is registered with the SignalR client before the settings reload is
                // awaited.
                _uiSessionSignalRClient.RegisterSession(_sessionId);
                await RefreshSettingsFromServiceAsync().ConfigureAwait(true);
            }
            else
            {
                MessageDialogService?.ShowError(
                    "Unable to take over the session. Please try again.",
                    "Session Takeover Failed");
            }
        }
        catch (Exception ex)
        {
            // Any failure in the status check, takeover or reload ends here; the window state set
            // before the failure is left as it was.
            _UILogger?.LogException($"Session takeover error: {ex.Message}", ex);
            MessageDialogService?.ShowError(
                $"An error occurred while taking over the session: {ex.Message}",
                "Session Takeover Error");
        }
    }

    /// <summary>
    /// Errors are only logged, so the link keeps its previous state. ConfigureAwait(false) means
    /// the rest may run off the UI thread, which is why the property writes go through the
    /// dispatcher.
    /// </summary>
    public async Task RefreshUpdateAvailableLinkAsync()
    {
        try
        {
            // A null status means the service could not be reached.
            SelfUpdateStatusResponse? status = await _selfUpdateClient
                .GetStatusAsync()
                .ConfigureAwait(false);

            // A null status skips the refresh entirely instead of clearing the link.
            if (status is null)
            {
                _UILogger?.LogDebug("Skipping update-link refresh: the service is unreachable.");
                return;
            }

            // Leave the link as it is while an update is in progress.
            if (status.IsUpdateInProgress)
            {
                return;
            }

            // The text and the flag are both computed here and written together in one dispatcher
            // call. If _uiDispatcher is null, neither property changes.
            bool updateAvailable = TryGetUpdateAvailableText(status, out string? text);

            _UILogger?.LogDebug(
                $"Update-link refresh: available={updateAvailable}, text={text ?? "null"}, "
                + $"ui={GetLocalUiVersion()}, service={status.ServiceVersion ?? "null"}, "
                + $"preview={_previewBuildsPreference?.ToString() ?? "service"}");

            _uiDispatcher?.Invoke(() =>
            {
                UpdateAvailableText = text;
                UpdateAvailable = updateAvailable;
            });
        }
        catch (Exception ex)
        {
            _UILogger?.LogException("while refreshing the update-available link", ex);
        }
    }

    /// <summary>
    /// Returns true only after the service accepted the settings and the post-save steps ran. A
    /// migration refusal, conflict, other failure or exception returns false.
    /// </summary>
    private async Task<bool> SaveSettingsAsync(bool skipConfirm = false)
    {
        try
        {
            // The view-model values are written into this instance, and it is this instance that
            // gets persisted.
            CoreSettings settings = _coreSettingsService.GetCoreSettings();

            // Path normalization runs before the migration and apply steps below.
            AdvancedOptionsViewModel?.NormalizeAdditionalContentRepositoryPath();
            AdvancedOptionsViewModel?.NormalizeLocalContentRepositoryPath();

            // PERF: time the migrate, apply and persist steps separately.
            Stopwatch _saveSw = Stopwatch.StartNew();

            // A false migration result aborts before anything is applied or persisted; the finally
            // block still resets the busy flags.
            if (AdvancedOptionsViewModel != null
                && !await AdvancedOptionsViewModel.TryMigrateAdditionalContentAsync(settings).ConfigureAwait(true))
            {
                return false;
            }

            // The migrate time is read before the restart, so each timing covers exactly one step.
            long _saveMigrateMs = _saveSw.ElapsedMilliseconds;
            _saveSw.Restart();

            ApplyViewModelsToSettings(settings);

            long _saveApplyMs = _saveSw.ElapsedMilliseconds;

            // A save after this point must re-sync the VMs instead of clearing the
            // baseline — anything a handler flags from here on post-dates the settings
            // instance this save persists.
            _settingsDirtiedDuringPersist = false;

            // Baseline for SMS conflict merging, taken from the values this save persists;
            // it becomes the current baseline only once the save succeeds.
            SmsSettingsSnapshot smsBaseline = SmsSettingsSnapshot.Capture(settings);

            // ------------------------------------------------------------
            // Diagnostic: payload summary + ConfigMgr tenant composition.
            // Wrapped in try/catch — it logs counts only, never fails the save.
            // ------------------------------------------------------------
            try
            {
                // Built-in and custom lists are summed, and a missing list counts as zero.
                int _dbgUpdatableApps = (settings.UpdatableApplications?.Count ?? 0)
                    + (settings.CustomUpdatableApplications?.Count ?? 0);
                int _dbgInstallableApps = (settings.InstallableApplications?.Count ?? 0)
                    + (settings.CustomInstallableApplications?.Count ?? 0);

                StringBuilder _dbgTenants = new();
                if (settings.IntuneTenants != null)
                {
                    foreach (Tenant? _tenant in settings.IntuneTenants)
                    {
                        // The name falls back to the tenant Id text, then to <null>. Each tenant
                        // adds one entry such as "[Lab apps=3 updates=2]", where apps adds enabled
                        // and enabled custom applications.
                        string _name = _tenant?.AuthenticationSettings?.FriendlyName
                            ?? _tenant?.Id.ToString()
                            ?? "<null>";
                        int _apps = (_tenant?.EnabledApplications?.Count ?? 0)
                            + (_tenant?.EnabledCustomApplications?.Count ?? 0);
                        int _updates = (_tenant?.EnabledUpdates?.Count ?? 0)
                            + (_tenant?.EnabledCustomUpdates?.Count ?? 0);
                        _dbgTenants.Append($"[{_name} apps={_apps} updates={_updates}] ");
                    }
                }

                _uiLogger?.LogDebug(
                    $"SaveSettings payload snapshot: WSUS updates={_dbgUpdatableApps}, "
                    + $"ConfigMgr apps={_dbgInstallableApps}, Intune tenants={_dbgTenants.ToString().TrimEnd()}.");
            }
            catch (Exception _dbgEx)
            {
                _uiLogger?.LogDebug($"SaveSettings payload snapshot failed (diagnostic only, save unaffected): {_dbgEx.Message}");
            }

            // Restart the stopwatch to isolate the persist round-trip.
            _saveSw.Restart();
            // This await has no ConfigureAwait, so it resumes on the captured context before the
            // dialogs below are shown.
            SettingsSaveResult saveResult = await _coreSettingsService.SaveCoreSettingsAsync(settings);
            long _saveIpcMs = _saveSw.ElapsedMilliseconds;
            _uiLogger?.LogDebug(
                $"[SaveTiming] UI SaveSettings (ms): migrate={_saveMigrateMs}, apply={_saveApplyMs}, persist(round-trip)={_saveIpcMs}.");

            // Failure is split into a conflict, handled by offering a reload, and every other
            // cause, handled by an error dialog.
            if (!saveResult)
            {
                // Another session saved first. The in-memory VMs hold stale values,
                // so offer a reload of the latest settings instead of a retry.
                if (saveResult?.FailureKind == SettingsSaveFailureKind.Conflict)
                {
                    _uiLogger?.LogWarning(saveResult.ToLogString());

                    // Marks that a reload is required before saving again; it is set before the
                    // reload prompt is shown.
                    _reloadRequiredBeforeSave = true;

                    // A blank service message is replaced with a generic explanation of the
                    // conflict.
                    string conflictMessage = string.IsNullOrWhiteSpace(saveResult.UserMessage)
                        ? "Another session changed the settings after you loaded them, so your save was not applied."
                        : saveResult.UserMessage;

                    await PromptToReloadSettingsAsync(
                        $"{conflictMessage}\n\nReload the latest settings now? Your unsaved changes will be replaced.",
                        "Settings Changed by Another User",
                        showCancelButton: true);

                    return false;
                }

                // A null result still produces a log line, via the fallback text.
                _uiLogger?.LogError(saveResult?.ToLogString()
                    ?? "Settings save failed and no result was returned by the settings service.");

                MessageDialogService.ShowError(
                    string.IsNullOrWhiteSpace(saveResult?.UserMessage)
                        ? "Settings could not be saved. Please check the log for details."
                        : saveResult.UserMessage,
                    "Save Failed");

                return false;
            }

            // The baseline captured before persisting becomes current only here, so failed or
            // conflicting saves keep the previous baseline.
            _smsSettingsBaseline = smsBaseline;

            // Non-fatal issues: the settings WERE saved — surface them so the operator knows what was dropped/altered.
            if (saveResult?.Warnings?.Count > 0)
            {
                // The warnings are shown one per paragraph, joined by blank lines, after the save
                // has already succeeded.
                _uiLogger?.LogWarning(saveResult.ToLogString());
                MessageDialogService.ShowWarning(
                    string.Join(Environment.NewLine + Environment.NewLine, saveResult.Warnings),
                    "Settings Saved With Warnings");
            }

            Stopwatch _postSw = Stopwatch.StartNew();
            // The sync schedule view model is refreshed from the saved settings before change
            // tracking is reset.
            SyncScheduleViewModel?.UpdateSyncScheduleFromSettings();
            long _saveSyncMs = _postSw.ElapsedMilliseconds;
            _postSw.Restart();

            if (_settingsDirtiedDuringPersist)
            {
                // A control event fired during the persist await: the concurrent edit
                // post-dates this save's persisted instance, so it stays dirty for a
                // re-save instead of being silently cleared.
                _uiLogger?.LogWarning(
                    "Settings changed while the previous save was still persisting; keeping the window dirty so the concurrent edit is not lost. Re-apply to persist it.");
            }
            else
            {
                // Only when no edit arrived during the persist are all child view models reset and
                // HasChanges cleared.
                foreach (ViewModelBase vm in _viewModels.Values)
                {
                    vm.ResetChangeTracking();
                }

                HasChanges = false;
            }
            long _saveResetMs = _postSw.ElapsedMilliseconds;
            _postSw.Restart();

            // The service is told to reload only after local tracking has been settled.
            await NotifyServiceToReloadSettingsAsync();
            _uiLogger?.LogDebug(
                $"[SaveTiming] UI post-persist (ms): syncSchedule={_saveSyncMs}, resetChangeTracking={_saveResetMs}, notifyReload={_postSw.ElapsedMilliseconds}.");

            RefreshIntuneOptionsBanner();
            return true;
        }
        catch (Exception ex)
        {
            // Any exception, including one from migration or from the post-save steps, is shown to
            // the user and logged. False is returned even if the persist itself had already
            // succeeded.
            MessageDialogService.ShowError(
                $"An error occurred while saving settings: {ex.Message}", 
                "Save Error");
            _uiLogger?.LogException($"Error saving settings: {ex.Message}", ex);
            return false;
        }
        finally
        {
            // Runs on every exit, including the early migration return and conflict returns, so
            // the save command's availability is re-evaluated and waiters on the gate are
            // released.
            IsLoading = false;
            IsSaveInProgress = false;
            RaiseSaveCommandCanExecuteChanged();

            // Release anything that was waiting for this save to finish.
            _saveInProgressGate?.TrySetResult(true);
        }
    }
}
