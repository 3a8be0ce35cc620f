#define RELEASE

using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Threading;

namespace AlroRex
{
    public abstract class BaseCertificateValidator : ICertificateValidationManager
    {
        protected readonly VelverenLogger _logger;
        /// <summary>
        /// Static, so the throttle is shared by all validator instances. The key is the error text
        /// and the value is the last UTC send time.
        /// </summary>
        private static readonly ConcurrentDictionary<string, DateTime> telemetrySentForError = new ConcurrentDictionary<string, DateTime>();

        /// <summary>
        /// How long a waiter blocks for a concurrent certificate pinning toggle to finish before
        /// giving up and proceeding with certificate validation anyway. Without this bound, an
        /// unrelated stall or a lost toggle would block all HTTPS validation indefinitely.
        /// </summary>
        private static readonly TimeSpan _resetEventWaitTimeout = TimeSpan.FromSeconds(5);

        /// <summary>
        /// Tracks whether the current async flow is executing inside a
        /// <see cref="ToggleAllowInsecureCertificates"/> block. <see cref="ServicePointManager.ServerCertificateValidationCallback"/>
        /// is instance-agnostic, and <see cref="ConfigureCertPinning"/> /
        /// <see cref="UnconfigureCertPinning"/> mutate that shared handler via +=/-=
        /// WITHOUT taking <see cref="_semaphore"/> (only ToggleAllowInsecureCertificates
        /// does). Two concurrent usages of different validator instances can therefore
        /// interleave +=/-= on the same static handler. Keeping the flag in the AsyncLocal
        /// flow context instead of instance state means an in-flight
        /// ToggleAllowInsecureCertificates applies to the async flow that started it
        /// (ExecutionContext flows through await continuations), and allows callers on
        /// unrelated flows to skip the wait entirely.
        /// </summary>
        private static readonly AsyncLocal<bool> _allowInsecureForCurrentAsyncFlow = new AsyncLocal<bool>();

        protected static bool IsInsecureAllowedForCurrentCall => _allowInsecureForCurrentAsyncFlow.Value;

        /// <summary>
        /// Per instance: toggles on different validator instances are not serialized against each
        /// other.
        /// </summary>
        protected readonly SemaphoreSlim _semaphore = new SemaphoreSlim(1, 1);
        /// <summary>
        /// Starts signaled so validation does not wait before any toggle has run.
        /// </summary>
        protected readonly ManualResetEventSlim _resetEvent = new ManualResetEventSlim(true);

        protected BaseCertificateValidator(VelverenLogger logger)
        {
            _logger = logger;
        }

        public void ConfigureCertPinning()
        {
            ConfigureCertPinningInternal(true);
        }

        public void UnconfigureCertPinning()
        {
            ConfigureCertPinningInternal(false);
        }

        /// <summary>
        /// Calls compile only where RELEASE is defined. The #define at the top of this file keeps
        /// them, and removing it would silently stop the handler from being added or removed.
        /// </summary>
        [Conditional("RELEASE")]
        private void ConfigureCertPinningInternal(bool pin)
        {
            if (pin)
            {
                // Adding twice registers the handler twice. Each -= removes one registration.
                ServicePointManager.ServerCertificateValidationCallback += ValidateServerCertificate;
            }
            else
            {
                ServicePointManager.ServerCertificateValidationCallback -= ValidateServerCertificate;
            }
        }

        public void ToggleAllowInsecureCertificates(Action action)
        {
            // Waits without a timeout, unlike WaitForCertPinningToggle. Reset comes after
            // acquiring so only the holder closes the gate.
            _semaphore.Wait();
            _resetEvent.Reset();

            // Capture whatever the caller had for this flag before we force it on, so we can
            // restore that caller's state when we're done rather than unconditionally
            // clearing a flag the enclosing code may still expect to see as set.
            var wasSet = _allowInsecureForCurrentAsyncFlow.Value;
            try
            {
                _allowInsecureForCurrentAsyncFlow.Value = true;
                action();
            }
            finally
            {
                // Restore the caller's prior view of the flag before releasing the lock /
                // signaling waiters. This runs even if the action throws.
                _allowInsecureForCurrentAsyncFlow.Value = wasSet;
                // Set before Release: releasing first would let the next toggler Reset the event,
                // and this Set would then reopen the gate during its action.
                _resetEvent.Set();
                _semaphore.Release();
            }
        }

        /// <summary>
        /// Blocks a certificate validation callback while a <see cref="ToggleAllowInsecureCertificates"/>
        /// block is running. Bypasses the wait entirely if the caller's own async flow is itself the
        /// one performing the skip (see <see cref="_allowInsecureForCurrentAsyncFlow"/>); otherwise,
        /// if a concurrent toggle never finishes, waits at most <see cref="_resetEventWaitTimeout"/>
        /// and then proceeds rather than blocking validation forever.
        /// </summary>
        protected void WaitForCertPinningToggle()
        {
            // A validation callback inside the toggling flow would otherwise wait on the event its
            // own toggle reset and stall until the timeout.
            if (IsInsecureAllowedForCurrentCall)
            {
                return;
            }

            // On timeout it only logs and returns, and validation continues as if the toggle had
            // finished.
            if (!_resetEvent.Wait(_resetEventWaitTimeout))
            {
                _logger?.LogWarning($"Timed out after {_resetEventWaitTimeout.TotalSeconds}s waiting for a certificate pinning toggle to finish; proceeding with validation.");
            }
        }

        /// <summary>
        /// Checks and records the last time a specific error's telemetry was sent.
        /// Returns true if we should send telemetry for this error (either it's new or past timeframe).
        /// </summary>
        protected bool ShouldProcessErrorNow(string error)
        {
            try
            {
                if (telemetrySentForError.TryGetValue(error, out DateTime lastSent))
                {
                    // Throttles once per 24 hours per distinct error string. Example: sent at
                    // 10:00, the next day's 09:59 returns false and 10:00 returns true.
                    if (DateTime.UtcNow - lastSent >= TimeSpan.FromHours(24))
                    {
                        telemetrySentForError[error] = DateTime.UtcNow;
                        return true;
                    }
                    return false;
                }

                telemetrySentForError.TryAdd(error, DateTime.UtcNow);
                return true;
            }
            catch (Exception ex)
            {
                _logger?.LogException("while checking if certificate pinning telemetry has been sent", ex);
                // Failures return false, so telemetry is skipped instead of the exception reaching
                // the validation callback.
                return false;
            }
        }

        public abstract bool ValidateFileSignature(string filePath);

        public abstract bool ValidateServerCertificate(object request, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors);
    }
}
