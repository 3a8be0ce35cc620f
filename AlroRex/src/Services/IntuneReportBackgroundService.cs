using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Helpers;
using AlroRex.Repositories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using LiteDB;
using TordeNia;
using TordeNia.ApplicationDiscovery;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace AlroRex.Services
{
    /// <summary>
    /// Refreshes the cached Intune reports (install status and app inventory) of every Intune
    /// tenant in the settings on the background interval (60 minutes, registry value
    /// IntuneReportBackgroundServiceInterval overrides it), or at once when asked, also through a
    /// GenerateTenantReportRequest.
    /// </summary>
    public class IntuneReportBackgroundService : BaseBackgroundService, IIntuneReportBackgroundService
    {
        private readonly IIntuneReportRepository _reportRepository;
        private readonly IIntuneReportDatabaseFactory _databaseFactory;
        // The report repository is shared and connects to one tenant at a time.
        private readonly SemaphoreSlim _reportLock = new SemaphoreSlim(1, 1);

        public IntuneReportBackgroundService(
            IIntuneReportRepository reportRepository,
            IRegistry registry,
            IEventAggregator eventAggregator,
            ICoreSettingsService coreSettingsService,
            ILoggerFactory loggerFactory,
            IIntuneReportDatabaseFactory databaseFactory) :
            base(registry, eventAggregator, coreSettingsService, loggerFactory)
        {
            _reportRepository = reportRepository;
            _databaseFactory = databaseFactory;
        }

        protected override Task<bool> CheckPreConditionAsync(CancellationToken cancellationToken)
        {
            var tenants = _coreSettingsService.GetCoreSettings()?.IntuneTenants;
            return Task.FromResult(tenants != null && tenants.Count > 0);
        }

        protected override Task PerformBackgroundTask(CancellationToken cancellationToken)
        {
            return GenerateCachedReports(cancellationToken);
        }

        protected override void SubscribeToEarlyEvents(CancellationToken cancellationToken)
        {
            // The Intune report repository awaits this request's completion, so it is answered
            // whether or not the refresh loop's pre-condition holds.
            _disposables.Add(_eventAggregator.Subscribe<GenerateTenantReportRequest>(async request =>
            {
                try
                {
                    await GenerateReportForTenantAsync(request.TenantId, request.UseCache, cancellationToken).ConfigureAwait(false);
                    request.Completion.TrySetResult(true);
                }
                catch (Exception ex)
                {
                    request.Completion.TrySetException(ex);
                }
            }));
        }

        public async Task GenerateCachedReports(CancellationToken cancellationToken)
        {
            // Only tenants whose sign-in is configured can be connected to.
            var tenants = _coreSettingsService.GetCoreSettings()?.IntuneTenants?.Where(tenant => tenant.AuthenticationSettings.IsProperlyConfigured()).ToList();
            if (tenants == null)
            {
                return;
            }

            foreach (var tenant in tenants)
            {
                cancellationToken.ThrowIfCancellationRequested();
                try
                {
                    await GenerateReportForTenantAsync(tenant.Id, false, cancellationToken).ConfigureAwait(false);
                }
                catch (Exception ex) when (!(ex is OperationCanceledException))
                {
                    // One tenant's failure does not keep the others' reports from refreshing.
                    _baseBackgroundServiceLogger.LogException($"while refreshing the cached Intune reports of tenant {tenant.Id}", ex);
                }
            }
        }

        public async Task GenerateReportForTenantAsync(Guid tenantId, bool useCache, CancellationToken cancellationToken)
        {
            await _reportLock.WaitAsync(cancellationToken).ConfigureAwait(false);
            try
            {
                await _reportRepository.Connect(tenantId).ConfigureAwait(false);
                // The reports run in Graph here: the repository's cached reads would ask this
                // service again for the report.
                var installStatus = await _reportRepository.GetAppInstallStatus(useCache).ConfigureAwait(false);
                var inventory = await _reportRepository.GetAppInventoryRawData(useCache).ConfigureAwait(false);
                // The report holds no notes, assignment, description or dates: each row takes them
                // from its app in the tenant's app list, which the cached application list reads.
                if (installStatus?.Any() == true)
                {
                    var applications = (await _reportRepository.GetApplicationListAsync("$filter=isOf('microsoft.graph.win32LobApp')").ConfigureAwait(false)).ToLookup(app => app.id, StringComparer.OrdinalIgnoreCase);
                    foreach (var item in installStatus)
                    {
                        var app = applications[item.ApplicationId].FirstOrDefault();
                        if (app != null)
                        {
                            (item.Notes, item.IsAssigned, item.Description, item.CreatedDateTime, item.LastModifiedDateTime) = (app.notes, app.isAssigned, app.description, app.createdDateTime, app.lastModifiedDateTime);
                        }
                    }
                }
                // The install status is what the repository's cached reads take from the tenant's database.
                var database = _databaseFactory.GetOrCreate(tenantId);
                var installStatusCollection = database.GetCollection<AppInstallationStatusItem>(IntuneReportDatabaseHelper.AppInstallStatusCollection);
                installStatusCollection.DeleteAll();
                installStatusCollection.InsertBulk(installStatus ?? Enumerable.Empty<AppInstallationStatusItem>());
                // The app inventory is what the scan reads: the apps and updates collections take
                // the rows that match the Intune apps and Intune updates catalogues.
                var apps = await StoreAppInventoryAsync(database, inventory, ProductType.IntuneApp, IntuneReportDatabaseHelper.AppInventoryAppsCollection, IntuneReportDatabaseHelper.AppInventoryAppsDevicesCollection).ConfigureAwait(false);
                var updates = await StoreAppInventoryAsync(database, inventory, ProductType.IntuneUpdate, IntuneReportDatabaseHelper.AppInventoryUpdatesCollection, IntuneReportDatabaseHelper.AppInventoryUpdatesDevicesCollection).ConfigureAwait(false);
                _baseBackgroundServiceLogger.LogDebug($"Intune reports of tenant {tenantId} refreshed: {installStatus?.Count() ?? 0} install status items, {inventory?.Count ?? 0} detected apps, {apps} supported apps and {updates} supported updates.");
            }
            finally
            {
                _reportLock.Release();
            }
        }

        /// <summary>
        /// Replaces a product type's app inventory collections with the report rows aggregated
        /// against that product type's supported-products catalogue, and returns the number of
        /// entries stored.
        /// </summary>
        private async Task<int> StoreAppInventoryAsync(LiteDatabase database, List<DetectedApp> inventory, ProductType productType, string entriesCollectionName, string devicesCollectionName)
        {
            var catalogue = new List<ManagedApp>();
            // An empty report matches nothing, so the catalogue is asked for only when there are rows.
            if (inventory?.Count > 0)
            {
                var request = new GetSupportedProductsRequest(productType);
                _eventAggregator.Publish(request);
                catalogue = await request.Completion.Task.ConfigureAwait(false);
            }

            var entries = IntuneReportRepository.AggregateAppInventory(inventory ?? new List<DetectedApp>(), catalogue);
            var entriesCollection = database.GetCollection<AggregatedAppInventoryEntry>(entriesCollectionName);
            var devicesCollection = database.GetCollection<DeviceAppInstance>(devicesCollectionName);
            entriesCollection.DeleteAll();
            devicesCollection.DeleteAll();
            entriesCollection.InsertBulk(entries);
            devicesCollection.InsertBulk(entries.SelectMany(entry => entry.Devices));
            return entries.Count;
        }
    }
}
