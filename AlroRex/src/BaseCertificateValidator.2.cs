using AlroRex;
using AlroRex.Services.Interfaces;
using Polly;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using AlroRex.Repositories.Interfaces;
using TallaLin.Interfaces;
using PelbeFen;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using AlroRex.Events;
using Newtonsoft.Json;
using TordeNia.Telemetry;
using System.Net.Security;

namespace AlroRex
{
    /// <summary>
    /// Summary:
    ///     Responsible for performing certificate pinning validation or file signature validation
    /// </summary>
    public abstract class BaseCertificateValidator : ICertificateValidationManager
    {
        /// <summary>
        /// Static, so the 24-hour suppression is shared by every validator instance in the process.
        /// </summary>
        private static readonly ConcurrentDictionary<string, DateTime> telemetrySentForError = new ConcurrentDictionary<string, DateTime>();
        protected readonly VelverenLogger _logger;
        /// <summary>
        /// Semaphore serializes unpinned windows; the reset event blocks validation callbacks while
        /// pinning is off.
        /// </summary>
        protected readonly SemaphoreSlim _semaphore = new SemaphoreSlim(1, 1);
        protected readonly ManualResetEventSlim _resetEvent = new ManualResetEventSlim(true);

        protected BaseCertificateValidator(VelverenLogger logger)
        {
            _logger = logger;
        }

        /// <summary>
        /// Summary:
        ///     Enable cert pinning
        /// </summary>
        public void ConfigureCertPinning()
        {
            ConfigureCertPinningInternal(true);
        }

        /// <summary>
        /// Summary:
        ///     Disable cert pinning
        /// </summary>
        public void UnconfigureCertPinning()
        {
            ConfigureCertPinningInternal(false);
        }

        /// <summary>
        /// Compiled out of every build without RELEASE, so pinning is never attached in debug
        /// builds.
        /// </summary>
        [Conditional("RELEASE")]
        private void ConfigureCertPinningInternal(bool pin)
        {
            if (pin)
            {
                // Repeated calls attach the handler more than once; each Unconfigure removes only
                // one copy.
                ServicePointManager.ServerCertificateValidationCallback += ValidateServerCertificate;
            }
            else
            {
                ServicePointManager.ServerCertificateValidationCallback -= ValidateServerCertificate;
            }
        }

        /// <summary>
        /// Runs action with the pinning callback detached, then reattaches it even if action
        /// throws. Validations wait on _resetEvent until it is set again.
        /// </summary>
        public void ToggleAllowInsecureCertificates(Action action)
        {
            _semaphore.Wait();
            _resetEvent.Reset();
            try
            {
                UnconfigureCertPinning();
                action.Invoke();
            }
            finally
            {
                ConfigureCertPinning();
                _resetEvent.Set();
                _semaphore.Release();
            }
        }

        #region Helper Functions

        /// <summary>
        /// Summary:
        ///     Determines whether an error should be processed or if it has been recently processed.
        /// </summary>
        /// <param name="error">The error message.</param>
        /// <returns>True if the error should be processed, otherwise false.</returns>
        protected bool ShouldProcessErrorNow(string error)
        {
            try
            {
                if (telemetrySentForError.TryGetValue(error, out DateTime lastSent))
                {
                    // Suppresses the same error text for 24 hours after it was last reported.
                    if ((DateTime.UtcNow - lastSent) < TimeSpan.FromHours(24))
                    {
                        return false;
                    }
                    telemetrySentForError[error] = DateTime.UtcNow;
                    return true;
                }
                // If a concurrent caller added the key first, both callers still return true.
                telemetrySentForError.TryAdd(error, DateTime.UtcNow);
                return true;
            }
            catch (System.Exception ex)
            {
                _logger?.LogException("while checking if certificate pinning telemetry has been sent", ex);
                // On failure the error is suppressed rather than reported.
                return false;
            }
        }

        #endregion

        /// <summary>
        /// Validates the file signature of the specified file.
        /// </summary>
        /// <param name="filePath">The path to the file.</param>
        /// <returns>True if the file signature is valid; otherwise, false.</returns>
        public abstract bool ValidateFileSignature(string filePath);

        public abstract bool ValidateServerCertificate(object request, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors);
    }
}
