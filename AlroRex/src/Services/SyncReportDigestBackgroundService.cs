/*
 * Runs a periodic background check that sends the daily sync digest when it is due. Each pass
 * first requires the MultiSchedule feature flag and Daily report mode, then asks the digest
 * service to send if due at the current local time. GetInterval sets the sleep length to the
 * minutes left until the configured daily time. A CoreSettingsSavedEvent subscription releases a
 * one-slot semaphore, and the DelayAsync override races that signal against the normal sleep, so a
 * saved settings change ends the wait early and the due time is re-checked.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Reporting;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using PelbeFen;
using static PelbeFen.Enums;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services;

/// <summary>
/// Polls the daily sync digest eligibility while the core is running.
/// </summary>
public class SyncReportDigestBackgroundService : BaseBackgroundService
{
    private readonly ISyncDigestReportService _syncDigestReportService;
    private readonly IFeatureManagerService _featureManagerService;
    private readonly VelverenLogger? _logger;
    /// <summary>
    /// Starts at zero with a maximum of one, so it holds at most one pending wake-up, however many
    /// saves arrive during a sleep.
    /// </summary>
    private readonly SemaphoreSlim _settingsChangedSignal = new SemaphoreSlim(0, 1);

    public SyncReportDigestBackgroundService(
        ISyncDigestReportService syncDigestReportService,
        IFeatureManagerService featureManagerService,
        IRegistry registry,
        IEventAggregator eventAggregator,
        ICoreSettingsService coreSettingsService,
        ILoggerFactory loggerFactory)
        : base(registry, eventAggregator, coreSettingsService, loggerFactory, () => 60)
    {
        _syncDigestReportService = syncDigestReportService;
        _featureManagerService = featureManagerService;
        _logger = loggerFactory?.CreateInstance(nameof(SyncReportDigestBackgroundService));
    }

    protected override Task<bool> CheckPreConditionAsync(CancellationToken cancellationToken) => Task.FromResult(true);

    /// <summary>
    /// Both gates return quietly without sending, so a disabled flag or a non-Daily mode just lets
    /// the pass end until the next interval.
    /// </summary>
    protected override async Task PerformBackgroundTask(CancellationToken cancellationToken)
    {
        if (!await IsEnabled(cancellationToken).ConfigureAwait(false))
            return;

        var settings = _coreSettingsService.GetCoreSettings();
        if (settings.SyncReportMode != SyncReportMode.Daily)
            return;

        // Passes local time, which matches the local clock that ComputeIntervalMinutes uses for
        // SyncReportDailyTime.
        _syncDigestReportService.SendDailyDigestIfDue(DateTime.Now);
    }

    protected override void SubscribeToEvents(CancellationToken cancellationToken)
    {
    }

    protected override void SubscribeToEarlyEvents(CancellationToken cancellationToken)
    {
        // The subscription token goes into _disposables with the other subscriptions, and it is
        // set up in the early-events hook instead of SubscribeToEvents, which is left empty.
        _disposables.Add(_eventAggregator.Subscribe<CoreSettingsSavedEvent>(_ => OnCoreSettingsSaved()));
    }

    private void OnCoreSettingsSaved()
    {
        try
        {
            // A second save before the signal is consumed finds the count already at one, and
            // Release throws SemaphoreFullException; that is swallowed so repeated saves collapse
            // into a single early wake.
            _settingsChangedSignal.Release();
        }
        catch (SemaphoreFullException)
        {
        }
    }

    protected override async Task DelayAsync(TimeSpan delay, CancellationToken cancellationToken)
    {
        var delayTask = base.DelayAsync(delay, cancellationToken);
        using var waitCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);
        var wakeTask = _settingsChangedSignal.WaitAsync(waitCts.Token);
        // Completes on whichever happens first: the base sleep finishing or a settings-saved
        // signal being taken.
        var completed = await Task.WhenAny(delayTask, wakeTask).ConfigureAwait(false);

        if (completed == wakeTask)
        {
            _logger?.LogInformation("Woke early from sleep because core settings were saved; re-checking digest due time.");
            // The abandoned sleep keeps running; reading its Exception on fault marks any failure
            // as observed so it does not surface as an unobserved task exception.
            _ = delayTask.ContinueWith(
                t => t.Exception,
                TaskContinuationOptions.OnlyOnFaulted | TaskContinuationOptions.ExecuteSynchronously);
        }
        else
        {
            // The sleep ended first. Cancelling the wait removes this waiter so it cannot take a
            // later signal meant for the next sleep.
            waitCts.Cancel();
        }
    }

    protected override int GetInterval()
    {
        var settings = _coreSettingsService.GetCoreSettings();
        return ComputeIntervalMinutes(settings, DateTime.Now);
    }

    /// <summary>
    /// Returns 60 when settings are null or the mode is not Daily. Otherwise it returns whole
    /// minutes, rounded up, until the next occurrence of the daily time. With a daily time of
    /// 09:00: at 08:59:30 it returns 1, at 21:30 it returns 690, and at exactly 09:00 today's slot
    /// counts as passed, giving 1440.
    /// </summary>
    internal static int ComputeIntervalMinutes(AlroRex.Settings.CoreSettings settings, DateTime nowLocal)
    {
        if (settings == null || settings.SyncReportMode != SyncReportMode.Daily)
            return 60;

        var todayDue = nowLocal.Date.Add(settings.SyncReportDailyTime);
        var nextDue = todayDue <= nowLocal ? todayDue.AddDays(1) : todayDue;
        var minutesUntil = (int)Math.Ceiling((nextDue - nowLocal).TotalMinutes);
        // The floor of 1 keeps the interval positive even when rounding would otherwise give zero.
        return Math.Max(minutesUntil, 1);
    }

    /// <summary>
    /// Any exception from the flag lookup is logged at debug level and treated as disabled, so a
    /// failing feature service skips the digest instead of ending the pass with an error.
    /// </summary>
    private async Task<bool> IsEnabled(CancellationToken cancellationToken)
    {
        try
        {
            return await _featureManagerService.GetFeatureEnablement(FeatureFlags.MultiSchedule).ConfigureAwait(false);
        }
        catch (Exception ex)
        {
            _logger?.LogDebug($"Unable to evaluate MultiSchedule feature flag for sync digest: {ex.Message}");
            return false;
        }
    }
}
