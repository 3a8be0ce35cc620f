using AlroRex.ConfigApi.Client;
using AlroRex.ConfigMgr;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Repositories;
using AlroRex.Resiliency;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    /// <summary>
    /// ConfigMgr application migration: while migration is enabled and the cloud is connected it
    /// uploads the changed applications on the background interval, and it runs the enable, resync
    /// and full resync commands that the hub queues through the inbox.
    /// </summary>
    public class AppMigrationService : BaseBackgroundService, IMigrationCommandService
    {
        private readonly AppMigrationCloudHelper _cloudHelper;
        private readonly AppMigrationHelper _migrationHelper;
        private readonly AppMigrationHubClient _hubClient;
        private readonly VelverenLogger _logger;
        /// <summary>
        /// One-permit lock that makes the background upload and any inbox resync take turns, so two
        /// uploads never run at once.
        /// </summary>
        private readonly SemaphoreSlim _uploadLock = new SemaphoreSlim(1, 1);
        /// <summary>
        /// Starts at DateTime.MinValue, so the first resync request always passes the staleness
        /// check.
        /// </summary>
        private DateTime _lastResyncStartUtc = DateTime.MinValue;

        public AppMigrationService(
            AppMigrationCloudHelper cloudHelper,
            AppMigrationHelper migrationHelper,
            AppMigrationHubClient hubClient,
            IRegistry registry,
            IEventAggregator eventAggregator,
            ICoreSettingsService coreSettingsService,
            ILoggerFactory loggerFactory) :
            base(registry, eventAggregator, coreSettingsService, loggerFactory)
        {
            _cloudHelper = cloudHelper;
            _migrationHelper = migrationHelper;
            _hubClient = hubClient;
            _logger = loggerFactory.CreateInstance(nameof(AppMigrationService));
        }

        /// <summary>
        /// Background uploads run only when the connection policy reports app migration enabled and
        /// the cloud is also configured.
        /// </summary>
        protected override Task<bool> CheckPreConditionAsync(CancellationToken cancellationToken)
        {
            return Task.FromResult(ConfigMgrConnectionPolicy.IsAppMigrationEnabled(_coreSettingsService.GetCoreSettings())
                && _coreSettingsService.IsCloudConfigured());
        }

        /// <summary>
        /// Each background tick uses the same locked upload path as the resync commands.
        /// </summary>
        protected override Task PerformBackgroundTask(CancellationToken cancellationToken)
        {
            return UploadDeltasAsync(cancellationToken);
        }

        public async Task<InboxProcessResult> EnableMigrationAsync(EnableMigrationEvent enableMigrationEvent, CancellationToken cancellationToken)
        {
            var settings = _coreSettingsService.GetCoreSettings();
            // The settings are saved only when the flag is off, so a redelivered enable command
            // skips the save but still logs and notifies the hub again.
            if (!settings.MigrationEnabled)
            {
                settings.MigrationEnabled = true;
                var saved = await _coreSettingsService.SaveCoreSettingsAsync(settings).ConfigureAwait(false);
                // A failed save returns Retry before the hub is notified.
                if (!saved.Success)
                {
                    return InboxProcessResult.Retry("The settings that enable app migration could not be saved.");
                }
            }

            _logger.LogInformation("App migration enabled by the console.");
            _hubClient.NotifyEnableMigration(enableMigrationEvent);
            return InboxProcessResult.Success();
        }

        public Task<InboxProcessResult> ResyncAsync(DateTime requestedUtc, CancellationToken cancellationToken)
        {
            return RunResyncAsync(requestedUtc, fullResync: false, cancellationToken);
        }

        public Task<InboxProcessResult> FullResyncAsync(DateTime requestedUtc, CancellationToken cancellationToken)
        {
            return RunResyncAsync(requestedUtc, fullResync: true, cancellationToken);
        }

        /// <summary>
        /// A request received before the last resync started is already covered by it, so a
        /// redelivered request does no second upload.
        /// </summary>
        private async Task<InboxProcessResult> RunResyncAsync(DateTime requestedUtc, bool fullResync, CancellationToken cancellationToken)
        {
            // Returning Retry rather than Success keeps a request that arrives before migration is
            // enabled from being dropped.
            if (!ConfigMgrConnectionPolicy.IsAppMigrationEnabled(_coreSettingsService.GetCoreSettings()))
            {
                return InboxProcessResult.Retry("App migration is not enabled, so the requested resync cannot be carried out yet.");
            }

            // Example: the last resync started at 10:00:05. A request stamped 10:00:00 returns
            // Success with no upload. One stamped exactly 10:00:05 is not earlier, so it runs.
            if (requestedUtc < _lastResyncStartUtc)
            {
                return InboxProcessResult.Success();
            }

            try
            {
                // Taken before any work starts. A request received while this run is uploading is
                // therefore newer than the stamp and causes another pass.
                _lastResyncStartUtc = DateTime.UtcNow;
                if (fullResync)
                {
                    // A full resync runs the helper's marking step first, inside the same try, and
                    // then the ordinary delta upload.
                    await _migrationHelper.MarkAllForResyncAsync(cancellationToken).ConfigureAwait(false);
                }
                await UploadDeltasAsync(cancellationToken).ConfigureAwait(false);
                return InboxProcessResult.Success();
            }
            catch (OperationCanceledException)
            {
                // Cancellation is rethrown so the general catch below cannot turn it into a Retry.
                throw;
            }
            catch (Exception ex)
            {
                // With fullResync true the context reads "while running the full migration
                // resync"; otherwise the word "full" is left out.
                _logger.LogException($"while running the {(fullResync ? "full " : string.Empty)}migration resync", ex);
                return InboxProcessResult.Retry(ex.Message);
            }
        }

        private async Task UploadDeltasAsync(CancellationToken cancellationToken)
        {
            // If cancellation ends the wait, the exception is thrown before the try. Release is
            // then skipped, which matches no permit having been taken.
            await _uploadLock.WaitAsync(cancellationToken).ConfigureAwait(false);
            try
            {
                await _cloudHelper.SendDeltasToCloud(cancellationToken).ConfigureAwait(false);
            }
            finally
            {
                // Released in finally so a failed or cancelled upload does not block later ones.
                _uploadLock.Release();
            }
        }
    }
}
