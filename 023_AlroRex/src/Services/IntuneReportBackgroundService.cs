using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    /// <summary>
    /// Refreshes the cached Intune reports (install status and application list) of every Intune
    /// tenant in the settings on the background interval (60 minutes, registry value
    /// IntuneReportBackgroundServiceInterval overrides it), or at once when asked.
    /// </summary>
    public class IntuneReportBackgroundService : BaseBackgroundService, IIntuneReportBackgroundService
    {
        private readonly IIntuneReportRepository _reportRepository;
        // The report repository is shared and connects to one tenant at a time.
        private readonly SemaphoreSlim _reportLock = new SemaphoreSlim(1, 1);

        public IntuneReportBackgroundService(
            IIntuneReportRepository reportRepository,
            IRegistry registry,
            IEventAggregator eventAggregator,
            ICoreSettingsService coreSettingsService,
            ILoggerFactory loggerFactory) :
            base(registry, eventAggregator, coreSettingsService, loggerFactory)
        {
            _reportRepository = reportRepository;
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

        public async Task GenerateCachedReports(CancellationToken cancellationToken)
        {
            var tenants = _coreSettingsService.GetCoreSettings()?.IntuneTenants?.ToList();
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
                var installStatus = await _reportRepository.GetCachedAppInstallStatus(useCache, tenantId).ConfigureAwait(false);
                var applications = await _reportRepository.GetCachedApplicationListAsync(useCache, tenantId).ConfigureAwait(false);
                _baseBackgroundServiceLogger.LogDebug($"Intune reports of tenant {tenantId} refreshed: {installStatus?.Count ?? 0} install status items, {applications?.Count ?? 0} applications.");
            }
            finally
            {
                _reportLock.Release();
            }
        }
    }
}
