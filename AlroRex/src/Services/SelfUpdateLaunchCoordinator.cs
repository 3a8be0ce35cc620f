using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Threading;
using CylaTra;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    /// <summary>
    /// Coordinates a self-update launch across user sessions on the same machine.
    ///
    /// Acquisition takes two locks:
    ///
    /// - <see cref="SelfUpdateMutexName"/> (Global\) answers "may this session launch at
    ///   all?" and lives until this session has handed the install off to Windows
    ///   Installer.
    /// - Global\_MSIExecute is Windows Installer's own service mutex. If another install
    ///   is already running the mutex is held and Windows Installer would reject
    ///   anything we start with 1618, so the launcher refuses up front instead. One
    ///   install at a time, and nothing queues.
    /// </summary>
    public static class SelfUpdateLaunchCoordinator
    {
        /// <summary>
        /// Named, machine-wide mutex serialising the self-update launch.
        /// </summary>
        private const string SelfUpdateMutexName = @"Global\RallaTix-Publishing-Service-SelfUpdate";

        /// <summary>
        /// Windows Installer's service mutex. Open-only: we only ask whether an install is
        /// running.
        /// </summary>
        private const string WindowsInstallerMutexName = @"Global\_MSIExecute";

        /// <summary>Base name for the MSI self-update log.</summary>
        private const string UpgradeLogBaseName = "RallaTix-Publishing-Service_Upgrade";

        /// <summary>
        /// How long a lease holder waits, when the lease is disposed, for Windows Installer
        /// to take its mutex before releasing the launch lock anyway.
        /// </summary>
        private static readonly TimeSpan HandoffTimeout = TimeSpan.FromSeconds(15);

        /// <summary>Disambiguates log file names created in the same millisecond.</summary>
        private static long _logFileSequence;

        /// <summary>
        /// Tries to acquire the machine-wide self-update launch lease, with the installer log
        /// in the system temp folder.
        /// </summary>
        /// <remarks>See <see cref="TryAcquire(VelverenLogger, string, out string, out ISelfUpdateLaunchLease, out string)"/>.</remarks>
        public static bool TryAcquire(
            VelverenLogger logger,
            out string logFilePath,
            out ISelfUpdateLaunchLease lease,
            out string failureReason)
            => TryAcquire(logger, null, out logFilePath, out lease, out failureReason);

        /// <summary>
        /// Tries to acquire the machine-wide self-update launch lease and builds a unique
        /// per-launch installer log path.
        /// </summary>
        /// <param name="logger">Optional logger.</param>
        /// <param name="logDirectory">
        /// Directory for the per-launch installer log, or <c>null</c> for the system temp folder.
        /// </param>
        /// <param name="logFilePath">The Windows Installer log file to use for this launch.</param>
        /// <param name="lease">Disposable lease that releases the lock once Windows Installer takes over.</param>
        /// <param name="failureReason">
        /// Why the launch must not proceed, or <c>null</c> when the caller may launch.
        /// Only set when this returns <c>false</c>.
        /// </param>
        public static bool TryAcquire(
            VelverenLogger logger,
            string logDirectory,
            out string logFilePath,
            out ISelfUpdateLaunchLease lease,
            out string failureReason)
        {
            // Unique per launch regardless of lock outcome.
            logFilePath = BuildUniqueLogFilePath(logDirectory);
            // Both outputs are cleared before any failure path, so callers never see values left
            // over from an earlier use of the variables.
            lease = null;
            failureReason = null;

            // The mutex is held outside the try so the catch block can release and dispose
            // whatever was reached before the failure.
            Mutex selfUpdateMutex = null;
            var mutexHeld = false;
            try
            {
                selfUpdateMutex = CreateOrOpenSelfUpdateMutex();

                try
                {
                    // A zero timeout makes this a poll. A second launcher is refused immediately
                    // rather than queued behind the first.
                    mutexHeld = selfUpdateMutex.WaitOne(TimeSpan.Zero);
                }
                catch (AbandonedMutexException)
                {
                    // A prior holder exited without releasing; ownership passes to us.
                    mutexHeld = true;
                }

                // Only the first launcher passes. Others get a user-facing reason and no lease, so
                // they have nothing to dispose.
                if (!mutexHeld)
                {
                    failureReason = "A RallaTix update is already being started. Please wait for it to finish and try again.";
                    logger?.LogWarning(
                        $"Self-update launch blocked: the '{SelfUpdateMutexName}' mutex is already held by another launcher.");
                    return false;
                }

                // The installer mutex is checked only after our own mutex is held. Two launchers
                // can therefore never both see Windows Installer idle and both start.
                if (IsWindowsInstallerBusy(logger))
                {
                    failureReason = "Another installation is currently in progress on this machine. Please wait for it to finish and try again.";
                    logger?.LogWarning(
                        "Self-update launch blocked: Windows Installer is already running an installation (would fail with 1618).");
                    // No lease wraps the mutex on this path, so it must be released here or it
                    // would stay owned until this thread exits.
                    selfUpdateMutex.ReleaseMutex();
                    return false;
                }

                // From here the lease owns the mutex and releases it on Dispose.
                lease = new LaunchLease(selfUpdateMutex, logger);
                return true;
            }
            catch (Exception ex)
            {
                logger?.LogException("while acquiring the self-update launch lease", ex);

                // Releasing is only valid when this thread owns the mutex. ReleaseMutex on an
                // unowned mutex throws.
                if (mutexHeld)
                {
                    try
                    {
                        selfUpdateMutex.ReleaseMutex();
                    }
                    catch
                    {
                        // Best effort while already failing.
                    }
                }

                // Never block an update because of the coordinator itself failing.
                selfUpdateMutex?.Dispose();
                // A coordinator failure yields success with a lease that holds nothing. The update
                // proceeds unserialised instead of being blocked.
                lease = new NoOpLease();
                failureReason = null;
                return true;
            }
        }

        /// <summary>
        /// Whether Windows Installer is already running an installation.
        ///
        /// Open-only. Returns <c>false</c> when the mutex does not exist (nothing installing) or
        /// cannot be evaluated: an unreadable mutex never blocks an update.
        /// </summary>
        public static bool IsWindowsInstallerBusy(VelverenLogger logger)
        {
            Mutex installerMutex = null;
            try
            {
                // A missing mutex means no Windows Installer session currently exists, so the
                // installer is treated as idle.
                if (!Mutex.TryOpenExisting(WindowsInstallerMutexName, out installerMutex))
                {
                    return false;
                }

                var acquired = false;
                try
                {
                    // A zero-timeout wait only probes ownership. If it succeeds we briefly own the
                    // installer's mutex, and the finally block must hand it back.
                    acquired = installerMutex.WaitOne(TimeSpan.Zero);

                    // We could take it, so nothing is holding it right now.
                    return !acquired;
                }
                catch (AbandonedMutexException)
                {
                    // An installer owner that abandoned the mutex no longer holds it; ownership
                    // has passed to us, so the finally block hands it back.
                    acquired = true;
                    return false;
                }
                finally
                {
                    // The mutex is released only when the probe took it, so a busy result never
                    // leaves us holding Windows Installer's lock.
                    if (acquired)
                    {
                        try
                        {
                            installerMutex.ReleaseMutex();
                        }
                        catch
                        {
                            // Best effort.
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Access denied or other errors count as idle. Failing open keeps the update going
                // rather than refusing it on a probe error.
                logger?.LogDebug(
                    $"Could not evaluate the Windows Installer mutex, assuming no installation is in progress: {ex.Message}");
                return false;
            }
            finally
            {
                // Disposing only closes our handle. Ownership was already given back in the inner
                // finally.
                installerMutex?.Dispose();
            }
        }

        /// <summary>
        /// Builds a unique, timestamped-and-sequenced log file path inside
        /// <paramref name="directory"/> (the system temp folder when null or empty).
        /// The timestamp/process-id/sequence suffix guarantees a fresh log per launch even
        /// if two launches start at the same moment.
        /// </summary>
        public static string BuildUniqueLogFilePath(string directory = null)
        {
            // Local time with milliseconds. For example, 14:05:09.123 on 3 March 2025 becomes
            // "20250303_140509_123".
            var timestamp = DateTime.Now.ToString("yyyyMMdd_HHmmss_fff", CultureInfo.InvariantCulture);
            // The process id separates launchers in different processes that start in the same
            // millisecond.
            var processId = Process_GetCurrentProcessId();
            // The counter is per process and only ever increases. Two calls in the same process
            // and millisecond get different numbers, e.g. "_4812_1.log" and "_4812_2.log".
            var sequence = Interlocked.Increment(ref _logFileSequence);
            var fileName = string.Format(
                "{0}_{1}_{2}_{3}.log",
                UpgradeLogBaseName,
                timestamp,
                processId,
                sequence.ToString(CultureInfo.InvariantCulture));
            // A whitespace-only directory is treated like null and falls back to the system temp
            // folder.
            var baseDirectory = string.IsNullOrWhiteSpace(directory)
                ? FileSystem.GetSystemTempFolder()
                : directory;
            return Path.Combine(baseDirectory, fileName);
        }

        private static int Process_GetCurrentProcessId()
        {
            // The Process object wraps a handle and is disposed at once. Only the id is kept.
            using (var process = Process.GetCurrentProcess())
            {
                return process.Id;
            }
        }

        /// <summary>
        /// Creates or opens the self-update mutex with an ACL that lets everyone modify,
        /// read the permissions of and synchronise on it, so every session can take it.
        /// </summary>
        private static Mutex CreateOrOpenSelfUpdateMutex()
        {
            // The mutex lives in the Global\ namespace and is shared by every session. Granting
            // Everyone Synchronize and Modify lets a launcher in another session or under another
            // account open, wait on and release it.
            var everyone = new SecurityIdentifier(WellKnownSidType.WorldSid, null);
            var security = new MutexSecurity();
            security.AddAccessRule(new MutexAccessRule(
                everyone,
                MutexRights.Modify | MutexRights.ReadPermissions | MutexRights.Synchronize,
                AccessControlType.Allow));

            // If the mutex already exists, it is opened and the passed security is ignored.
            // Whichever launcher created it first decides its ACL.
            return new Mutex(initiallyOwned: false, name: SelfUpdateMutexName, createdNew: out _, security);
        }

        /// <summary>
        /// The launcher's hold on <see cref="SelfUpdateMutexName"/>.
        ///
        /// Release waits briefly for Windows Installer to take over before freeing the
        /// mutex, unless the launch was marked as not started.
        /// </summary>
        private sealed class LaunchLease : ISelfUpdateLaunchLease
        {
            private readonly Mutex _mutex;
            private readonly VelverenLogger _logger;
            private bool _disposed;
            /// <summary>
            /// A launch is assumed to have started. Callers must opt out through
            /// MarkLaunchNotStarted to skip the handoff wait.
            /// </summary>
            private bool _launchStarted = true;

            public LaunchLease(Mutex mutex, VelverenLogger logger)
            {
                _mutex = mutex;
                _logger = logger;
            }

            public void MarkLaunchNotStarted() => _launchStarted = false;

            public void Dispose()
            {
                // A second Dispose returns here, so the mutex is never released or disposed twice.
                if (_disposed)
                {
                    return;
                }

                _disposed = true;

                try
                {
                    // The wait keeps our mutex held until Windows Installer holds its own. A
                    // launcher acting in that gap would otherwise see both locks free.
                    if (_launchStarted)
                    {
                        WaitForInstallerHandoff();
                    }
                }
                finally
                {
                    try
                    {
                        // A Mutex is owned by a thread. If Dispose runs on a thread other than the
                        // one that acquired it, this release throws and the exception is
                        // swallowed.
                        _mutex.ReleaseMutex();
                    }
                    catch
                    {
                        // Best effort.
                    }

                    _mutex.Dispose();
                }
            }

            private void WaitForInstallerHandoff()
            {
                // UtcNow keeps the deadline safe from local clock changes such as daylight-saving
                // shifts.
                var deadline = DateTime.UtcNow + HandoffTimeout;
                while (DateTime.UtcNow < deadline)
                {
                    // Busy here means the started installer has taken the installer mutex, so the
                    // handoff is complete and our lock can go.
                    if (IsWindowsInstallerBusy(_logger))
                    {
                        return;
                    }

                    // Polling every 250 ms over the 15 s timeout gives about 60 checks at most.
                    Thread.Sleep(250);
                }

                // Reaching the deadline is not an error. The lock is released anyway so a stuck
                // launch cannot block later updates forever.
                _logger?.LogDebug(
                    "Self-update launch lease released without observing Windows Installer take over; the installer may not have started.");
            }
        }

        /// <summary>
        /// Lease used when the coordinator itself fails to acquire the mutex. There is
        /// nothing to hold or hand off, so disposal does nothing.
        /// </summary>
        private sealed class NoOpLease : ISelfUpdateLaunchLease
        {
            public void MarkLaunchNotStarted()
            {
            }

            public void Dispose()
            {
            }
        }

        /// <summary>
        /// Represents the hold on the self-update launch lock. Dispose once the install has
        /// been handed off to the installer (or the launch has failed).
        /// </summary>
        public interface ISelfUpdateLaunchLease : IDisposable
        {
            /// <summary>
            /// Marks the lease as describing a launch that never happened, so disposing it
            /// does not wait for Windows Installer to take over.
            /// </summary>
            void MarkLaunchNotStarted();
        }
    }
}
