using System;
using System.Diagnostics;
using System.Linq;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Audit;
using AlroRex.Cloud.Api.Settings;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Notifications;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using TallaLin.Implementations;
using TordeNia.Internet;
using License = TordeNia.Licensing.License;
using TordeNia.Telemetry;
using NorviNor.Publishing;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace NorviNor
{
    /// <summary>
    /// The state a run shares with the reports, the audit trail and the telemetry.
    /// </summary>
    public partial class Worker
    {
        private readonly ILoggerFactory _loggerFactory;
        private readonly ISyncResultRepository _syncResultRepository;
        private readonly IWsusAdministrationToolsChecker _wsusAdministrationToolsChecker;
        private readonly ReaderWriterLockSlimProvider<CoreSettings> _settingsLockSlimProvider;
        private PublisherUsage _publisherTelemToPost;
        private PublishPriorityOptions _currentRunPriorityOptions = PublishPriorityOptions.Disabled;

        /// <summary>Joins the metrics of the end of a run: "label{separator}value" pairs separated by "; ".</summary>
        private static string FormatSyncEndMetrics(TimeSpan elapsed, int publishedApps, int publishedUpdates, int publishedCves, int intuneApps, int intuneUpdates,
            string separator, string durationLabel, string appsLabel, string updatesLabel, string cvesLabel, string intuneAppsLabel, string intuneUpdatesLabel)
        {
            return string.Join("; ",
                durationLabel + separator + elapsed.ToString(@"hh\:mm\:ss"),
                appsLabel + separator + publishedApps,
                updatesLabel + separator + publishedUpdates,
                cvesLabel + separator + publishedCves,
                intuneAppsLabel + separator + intuneApps,
                intuneUpdatesLabel + separator + intuneUpdates);
        }

        /// <summary>Sends the run's report: webhooks when enabled, and the HTML e-mail report when enabled.</summary>
        private void GenerateReports(Notificator notifier, bool selectiveSync, License customerLicense)
        {
            if (Settings.WebhookNotifications)
            {
                notifier.SendWebhookNotifications();
            }

            if (Settings.SendEmailReport)
            {
                var mailService = _services.GetService<INotificationMailService>();
                string report = Settings.UseModernEmailReport
                    ? notifier.GetModernHtmlReport(customerLicense, selectiveSync)
                    : notifier.GetHtmlReport(customerLicense, selectiveSync);
                try
                {
                    mailService?.SendHtmlMailAsync(Settings, report).GetAwaiter().GetResult();
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while sending the e-mail report", ex);
                    notifier.SendEmailReportFailureNotification(ex.Message);
                }
            }
        }

        private static System.Collections.Generic.List<string> GetPublishedItemNames(Notificator notifier) =>
            notifier?.GetItems().Where(item => item.Status == PelbeFen.Enums.PublishingResult.Success).Select(item => item.Title).Distinct().ToList()
            ?? new System.Collections.Generic.List<string>();

        private void RecordAudit(AuditRecord record)
        {
            try
            {
                _services.GetService<IAuditService>()?.Record(record);
            }
            catch (Exception ex)
            {
                _logger?.LogException("while recording an audit entry", ex);
            }
        }

        /// <summary>One event log entry for each Intune app and update that the run changed.</summary>
        private void WriteIntuneSyncEventLog(Notificator notifier)
        {
            if (notifier == null)
            {
                return;
            }

            foreach (var item in notifier.GetSuccessfullyChangedIntuneAppNotifications())
            {
                WriteEventLog($"Intune application changed: {item.Title} ({item.TenantFriendlyName})", EventLogEntryType.Information, VelverenEventIds.SuccessfullyChangedIntuneApp);
            }

            foreach (var item in notifier.GetSuccessfullyChangedIntuneUpdateNotifications())
            {
                WriteEventLog($"Intune update changed: {item.Title} ({item.TenantFriendlyName})", EventLogEntryType.Information, VelverenEventIds.SuccessfullyChangedIntuneUpdate);
            }
        }

        /// <summary>Hands the tenant's selected products to the vendor cloud; a failure is logged.</summary>
        private bool TrySetPublisherProductSelections(SynchronizationResult result)
        {
            try
            {
                var tenant = Settings.IntuneTenants.FirstOrDefault(t => t.Id == result.TenantId);
                var service = _services.GetService<IVelverenPublisherAuthSettingsService>();
                if (tenant == null || service == null)
                {
                    return false;
                }

                var selections = tenant.EnabledApplications.Concat(tenant.EnabledUpdates)
                    .Where(pattern => pattern.ProductId.HasValue)
                    .Select(pattern => new AddProductSelectionDto { ProductId = pattern.ProductId.Value })
                    .ToList();
                return service.SetPublisherProductSelectionsAsync(tenant.Id.ToString(), selections, _cancellationMgr.CancellationToken).GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                _logger?.LogException($"while sending the product selections of tenant {result.TenantId}", ex);
                return false;
            }
        }
    }
}
