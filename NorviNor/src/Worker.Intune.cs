using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using AlroRex;
using AlroRex.ConfigApi.Client;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Intune;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TordeNia;
using TordeNia.Intune;
using TordeNia.Telemetry;
using NorviNor.Publishing;
using velveren.Logger.Extensions;
using Quartz;
using Quartz.Impl;
using Quartz.Impl.Matchers;
using static PelbeFen.Enums;

namespace NorviNor
{
    /// <summary>
    /// The Intune branch of a run: one <see cref="TenantSynchronizer"/> per tenant, run as Quartz jobs
    /// that <see cref="TenantSynchronizerFactory"/> hands out; their results are folded afterwards.
    /// </summary>
    public partial class Worker
    {
        /// <summary>Publishes the run's packages to every tenant to process; returns the apps and updates changed.</summary>
        internal int PublishToIntune(SyncScope scope, PublishPriorityOptions priorityOptions, Notificator notifier)
        {
            var tenants = Settings.IntuneTenants.Where(tenant => tenant.ShouldProcess() && SyncRunScopePolicy.ShouldProcessIntuneTenant(scope, tenant.Id)).ToList();
            if (tenants.Count == 0)
            {
                _logger?.LogInformation("No Intune tenant to synchronize.");
                return 0;
            }

            _currentRunPriorityOptions = priorityOptions;
            _publisherTelemToPost = _publisherTelemToPost ?? new PublisherUsage(CustomerLicense.ID);
            var encryptionRepository = TenantEncryptionInfoCollectionRepositoryFactory.GetInstance(Settings.RetainIntuneEncryptionInfo, _logger);
            var encryptionInfos = encryptionRepository.Load();
            var synchronizers = tenants.Select(tenant => CreateTenantSynchronizer(tenant, scope, encryptionInfos.GetItemOrCreateNew(tenant.Id), notifier)).ToList();

            RunTenantSynchronizersAsync(synchronizers).GetAwaiter().GetResult();

            encryptionRepository.Save(encryptionInfos);
            ProcessIntuneSynchronizationResults(synchronizers.Select(synchronizer => synchronizer.Result),
                () => _services.GetService<IVelverenCloudCatalogService>()?.IsConnected(_cancellationMgr.CancellationToken).GetAwaiter().GetResult() == true);
            return notifier.GetSuccessfullyChangedIntuneAppNotifications().Count + notifier.GetSuccessfullyChangedIntuneUpdateNotifications().Count;
        }

        private TenantSynchronizer CreateTenantSynchronizer(Tenant tenant, SyncScope scope, TenantEncryptionInfo encryptionInfo, Notificator notifier)
        {
            var packages = new TenantPackagesToProcess(tenant);
            var packageService = _services.GetService<IPackageService>();
            List<Package> Scoped(params ProductType[] types) => SyncScopePackageFilter.Instance.Filter(
                types.SelectMany(type => packageService?.GetPackages(type, tenant.Id.ToString()) ?? new List<Package>()).ToList(),
                scope, _currentRunPriorityOptions, _logger);
            packages.ApplicationsToPublish.AddRange(Scoped(ProductType.IntuneApp));
            packages.CustomApplicationsToPublish.AddRange(Scoped(ProductType.IntuneCustomApp, ProductType.IntuneWinGetApp));
            packages.UpdatesToPublish.AddRange(Scoped(ProductType.IntuneUpdate));
            packages.CustomUpdatesToPublish.AddRange(Scoped(ProductType.IntuneCustomUpdate, ProductType.IntuneWinGetUpdate));
            if (SelectiveSync)
            {
                NarrowToPublishNowProducts(packages.ApplicationsToPublish, tenant.Id, ProductType.IntuneApp);
                NarrowToPublishNowProducts(packages.CustomApplicationsToPublish, tenant.Id, ProductType.IntuneApp);
                NarrowToPublishNowProducts(packages.UpdatesToPublish, tenant.Id, ProductType.IntuneUpdate);
                NarrowToPublishNowProducts(packages.CustomUpdatesToPublish, tenant.Id, ProductType.IntuneUpdate);
            }

            return new TenantSynchronizer(tenant, Settings, packages, encryptionInfo, notifier,
                _services.GetRequiredService<IIntuneRepository>(),
                _coreSettingsService,
                _featureManagerService,
                _services.GetService<IApplicableArchitectureService>(),
                _services.GetService<IVelverenCloudCatalogService>(),
                _services.GetService<IVelverenStorageService>(),
                _services.GetService<IProductConfigurationTrackingRepository>(),
                _services.GetService<WorkerSyncHubClient>(),
                _services.GetService<IFactory<IDownloader>>()?.CreateInstance(),
                _services.GetService<ICertificateValidationManager>(),
                _loggerFactory,
                _cancellationMgr.CancellationToken);
        }

        /// <summary>
        /// Schedules one job a tenant on a scheduler of this run, whose job factory hands out the
        /// prepared synchronizers, and waits until every job has run.
        /// </summary>
        private static async Task RunTenantSynchronizersAsync(List<TenantSynchronizer> synchronizers)
        {
            var properties = new NameValueCollection
            {
                ["quartz.scheduler.instanceName"] = "TenantSynchronization_" + Guid.NewGuid().ToString("N"),
                ["quartz.threadPool.threadCount"] = synchronizers.Count.ToString()
            };
            IScheduler scheduler = await new StdSchedulerFactory(properties).GetScheduler().ConfigureAwait(false);
            scheduler.JobFactory = new TenantSynchronizerFactory(synchronizers);
            foreach (var synchronizer in synchronizers)
            {
                await scheduler.ScheduleJob(
                    JobBuilder.Create<TenantSynchronizer>().WithIdentity(synchronizer.Result.TenantId.ToString()).Build(),
                    TriggerBuilder.Create().StartNow().Build()).ConfigureAwait(false);
            }

            await scheduler.Start().ConfigureAwait(false);
            while ((await scheduler.GetTriggerKeys(GroupMatcher<TriggerKey>.AnyGroup()).ConfigureAwait(false)).Count > 0)
            {
                await Task.Delay(200).ConfigureAwait(false);
            }

            await scheduler.Shutdown(true).ConfigureAwait(false);
        }
    }
}
