/*
 * Clears the process's cached time-zone data when the host starts, and again after each change
 * Windows reports under the time-zone registry key. ExecuteAsync loops, and each pass opens the
 * key and arms a one-shot change notification tied to an event. It then awaits that event through
 * the thread pool, or until the stopping token is cancelled. The two delegates let other code
 * substitute the clear and wait steps. The public constructor wires in
 * TimeZoneInfo.ClearCachedData and the registry watch.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Hosting;
using Microsoft.Win32;

namespace SelviNo;

/// <summary>
/// Keeps .NET's cached Windows time-zone record synchronized for long-lived services.
/// </summary>
public sealed class TimeZoneCacheSynchronizer : BackgroundService
{
    private readonly Action _refreshTimeZoneCache;
    private readonly Func<CancellationToken, Task> _waitForTimeZoneChange;

    public TimeZoneCacheSynchronizer()
        : this(TimeZoneInfo.ClearCachedData, WaitForTimeZoneChangeAsync)
    {
    }

    internal TimeZoneCacheSynchronizer(
        Action refreshTimeZoneCache,
        Func<CancellationToken, Task> waitForTimeZoneChange)
    {
        // Null delegates are rejected here, so StartAsync and the loop can call them without
        // checks.
        _refreshTimeZoneCache = refreshTimeZoneCache ?? throw new ArgumentNullException(nameof(refreshTimeZoneCache));
        _waitForTimeZoneChange = waitForTimeZoneChange ?? throw new ArgumentNullException(nameof(waitForTimeZoneChange));
    }

    public override Task StartAsync(CancellationToken cancellationToken)
    {
        var startTask = base.StartAsync(cancellationToken);
        // Clearing at start covers any zone change made before the first watch is armed.
        _refreshTimeZoneCache();
        return startTask;
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        // Yields first, so a watch that cannot be armed fails this service alone and not the
        // host's start.
        await Task.Yield();
        while (!stoppingToken.IsCancellationRequested)
        {
            // The native notification fires only once, so each pass re-opens the key and re-arms
            // it. Cancellation makes this await throw OperationCanceledException, which ends the
            // loop.
            await _waitForTimeZoneChange(stoppingToken).ConfigureAwait(false);
            // Skips the clear when the wait finished while stopping.
            if (!stoppingToken.IsCancellationRequested)
            {
                _refreshTimeZoneCache();
            }
        }
    }

    [DllImport("advapi32.dll", EntryPoint = "RegNotifyChangeKeyValue", SetLastError = true)]
    private static extern int RegNotifyChangeKeyValue(
        Microsoft.Win32.SafeHandles.SafeRegistryHandle hKey,
        bool watchSubtree,
        RegistryNotifyFilter notifyFilter,
        Microsoft.Win32.SafeHandles.SafeWaitHandle hEvent,
        bool asynchronous);

    private static async Task WaitForTimeZoneChangeAsync(CancellationToken cancellationToken)
    {
        // The key name is built-in and is opened read-only. Callers cannot
        // redirect the watch to another location.
        using var timeZoneKey = Registry.LocalMachine.OpenSubKey(
            @"SYSTEM\CurrentControlSet\Control\TimeZoneInformation",
            writable: false);
        // A missing key throws, which faults ExecuteAsync.
        if (timeZoneKey == null)
        {
            throw new InvalidOperationException("Windows time-zone registry data is unavailable.");
        }

        // The registry signals this event when a value under the key changes;
        // the event stays alive until the wait for that signal has finished.
        using var changed = new AutoResetEvent(false);
        // With asynchronous set to true, the call returns at once, and the event is signalled on
        // the next change to a value of this key itself, not its subkeys. A nonzero result is a
        // Win32 error code.
        var result = RegNotifyChangeKeyValue(
            timeZoneKey.Handle,
            watchSubtree: false,
            notifyFilter: RegistryNotifyFilter.LastSet,
            hEvent: changed.SafeWaitHandle,
            asynchronous: true);
        if (result != 0)
        {
            throw new Win32Exception(result, "Unable to monitor Windows time-zone changes.");
        }

        await WaitForSignalAsync(changed, cancellationToken).ConfigureAwait(false);
    }

    private static async Task WaitForSignalAsync(
        WaitHandle waitHandle,
        CancellationToken cancellationToken)
    {
        // RunContinuationsAsynchronously keeps the awaiting loop from running inline on the pool's
        // wait callback or on the thread that cancels the token.
        var completion = new TaskCompletionSource<bool>(
            TaskCreationOptions.RunContinuationsAsynchronously);
        // Whichever comes first, the signal or cancellation, completes the task; the later TrySet
        // call does nothing.
        var registration = ThreadPool.RegisterWaitForSingleObject(
            waitHandle,
            static (state, _) => ((TaskCompletionSource<bool>)state!).TrySetResult(true),
            completion,
            millisecondsTimeOutInterval: Timeout.Infinite,
            executeOnlyOnce: true);

        using var cancellationRegistration = cancellationToken.Register(() =>
            completion.TrySetCanceled());

        try
        {
            await completion.Task.ConfigureAwait(false);
        }
        finally
        {
            // Unregistering in finally stops the pool waiting on the handle after cancellation,
            // before the caller disposes the event.
            registration.Unregister(null);
        }
    }

    [Flags]
    private enum RegistryNotifyFilter : uint
    {
        /// <summary>
        /// The only filter requested: changes to values of the watched key.
        /// </summary>
        LastSet = 0x00000004
    }
}
