using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Reporting;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using static PelbeFen.Enums;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace AlroRex.Services
{
    /// <summary>
    /// Builds and delivers the Daily Sync Summary: when sync report mode is set to
    /// Daily, every sync completed since the last digest is delivered in one email
    /// and one webhook notification at the configured time of day.
    /// </summary>
    public class SyncDigestReportService : ISyncDigestReportService
    {
        private readonly ISyncResultRepository _syncResultRepository;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly INotificationMailService _mailNotificationService;
        private readonly IFactory<System.Net.IWebProxy> _proxyFactory;
        private readonly ILoggerFactory _loggerFactory;
        private readonly VelverenLogger _logger;

        public SyncDigestReportService(ISyncResultRepository syncResultRepository, ICoreSettingsService coreSettingsService, INotificationMailService mailNotificationService, IFactory<System.Net.IWebProxy> proxyFactory, ILoggerFactory loggerFactory)
        {
            _syncResultRepository = syncResultRepository;
            _coreSettingsService = coreSettingsService;
            _mailNotificationService = mailNotificationService;
            _proxyFactory = proxyFactory;
            _loggerFactory = loggerFactory;
            _logger = loggerFactory?.CreateInstance(nameof(SyncDigestReportService));
        }

        /// <summary>
        /// Sends the digest if the daily digest is due at the supplied local time.
        /// Returns true only when a digest was actually sent.
        /// </summary>
        public bool SendDailyDigestIfDue(DateTime nowLocal)
        {
            var settings = _coreSettingsService?.GetCoreSettings();
            if (settings == null || settings.SyncReportMode != SyncReportMode.Daily || !IsDailyDigestDue(settings, nowLocal))
            {
                return false;
            }

            var nowUtc = nowLocal.ToUniversalTime();
            // With no watermark yet, the first digest covers only the last 24 hours instead of all
            // stored history.
            var fromUtc = settings.SyncReportLastDigestUtc ?? nowUtc.AddDays(-1);
            var results = _syncResultRepository.GetCompletedBetween(fromUtc, nowUtc);

            // On a failed send the watermark stays where it is, so the same window is retried on
            // the next check.
            if (!SendDigest(settings, results))
            {
                return false;
            }

            // The watermark advances even when the window was empty so the next
            // digest only covers syncs completed after this one.
            var currentSettings = _coreSettingsService.GetCoreSettings() ?? settings;
            currentSettings.SyncReportLastDigestUtc = nowUtc;
            _coreSettingsService.SaveCoreSettings(currentSettings);

            // An empty window still advances the watermark but reports false, because nothing was
            // sent.
            return results.Count > 0;
        }

        /// <summary>
        /// True when the current local time is at or past the configured daily time and
        /// no digest has been sent since the configured time of the current day.
        /// </summary>
        public bool IsDailyDigestDue(CoreSettings settings, DateTime nowLocal)
        {
            if (settings == null || settings.SyncReportMode != SyncReportMode.Daily)
            {
                return false;
            }

            var dailyTime = settings.SyncReportDailyTime;
            // SyncReportDailyTime is added to midnight of nowLocal, so 07:30 means 07:30 local
            // time on the current day.
            var dueTimeToday = nowLocal.Date.Add(dailyTime);
            if (nowLocal < dueTimeToday)
            {
                return false;
            }

            var lastDigestUtc = settings.SyncReportLastDigestUtc;
            DateTime? lastDigestLocal = lastDigestUtc?.ToLocalTime();
            // The watermark is stored in UTC and compared by local calendar date, so at most one
            // digest goes out per local day, even after a late send near midnight.
            return !lastDigestLocal.HasValue || lastDigestLocal.Value.Date < nowLocal.Date;
        }

        internal Notificator BuildDigestNotifier(CoreSettings settings, IReadOnlyList<SyncResult> results)
        {
            var notifier = new Notificator(settings, new Uploader(_proxyFactory?.CreateInstance()), _loggerFactory)
            {
                ScheduleContext = GetScheduleContext(results),
                // The single summary outcome in the digest stands in for each sync's
                // individual result, so those are not logged to the history database again.
                SuppressOutcomeLogging = true
            };

            // Stored items for the syncs are preferred. The items already on the results are used
            // only when the repository gives none back, and the two sources are never mixed.
            List<SyncResultItem> items = _syncResultRepository?.GetItems(results.Select(r => r.Id)) ?? new List<SyncResultItem>();

            if (items.Count == 0)
            {
                items = results.SelectMany(r => r.Items ?? new List<SyncResultItem>()).ToList();
            }

            var itemNotifications = items
                .Where(i => i != null)
                .Select(i => i.ToNotification())
                .ToList();

            notifier.AddRange(itemNotifications);

            return notifier;
        }

        private bool SendDigest(CoreSettings settings, IReadOnlyList<SyncResult> results)
        {
            // An empty window counts as success, so the watermark still advances without sending
            // an empty e-mail.
            if (results == null || results.Count == 0)
            {
                return true;
            }

            var notifier = BuildDigestNotifier(settings, results);

            // A notifier with no item notifications sends no e-mail and no webhook, even when both
            // channels are switched on.
            if (settings.SendEmailReport && !notifier.IsEmpty)
            {
                try
                {
                    var htmlReport = settings.UseModernEmailReport
                        ? notifier.GetModernHtmlReport(false)
                        : notifier.GetHtmlReport(false);

                    // Blocks on the async send so that a failure reaches the catch below and the
                    // method can return false.
                    _mailNotificationService.SendHtmlMailAsync(settings, htmlReport, CancellationToken.None).GetAwaiter().GetResult();
                }
                catch (Exception exc)
                {
                    _logger?.LogException("while sending daily sync digest email", exc, "https://rallatix.example/troubleshooting-smtp-email-sending");
                    SendDigestAlert(notifier, "RallaTix sync digest email failed", exc.Message);
                    // Only an e-mail failure fails the digest. A webhook failure further down is
                    // logged and the digest still counts as sent.
                    return false;
                }
            }

            if (settings.WebhookNotifications)
            {
                // The digest goes out only when at least one webhook has per-product notifications
                // turned off; if every webhook is per-product, none is sent here.
                var hasPerProductWebhook = settings.NotificationWebhooks.Any(w => !w.PerProductNotifications);
                if (hasPerProductWebhook && !notifier.IsEmpty)
                {
                    try
                    {
                        notifier.SendWebhookNotifications();
                    }
                    catch (Exception exc)
                    {
                        _logger?.LogWarning("Failed to send daily sync digest webhooks: " + exc.Message);
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Alert errors are swallowed so that they cannot hide the e-mail failure that caused the
        /// alert.
        /// </summary>
        private void SendDigestAlert(Notificator notifier, string title, string message)
        {
            try
            {
                notifier.SendAlert(title, message, PublishingResult.Failed);
            }
            catch (Exception exc)
            {
                _logger?.LogWarning("Failed to send sync digest webhook alert: " + exc.Message);
            }
        }

        /// <summary>
        /// Joins the distinct names of the schedules that triggered the given syncs into
        /// the text shown in the digest email header. A sync without triggering schedules
        /// contributes its trigger type instead.
        /// </summary>
        internal static string GetScheduleContext(IEnumerable<SyncResult> results)
        {
            var names = (results ?? Enumerable.Empty<SyncResult>())
                .SelectMany(r => !(r.TriggeringSchedules?.Count > 0)
                    ? new[] { r.TriggerType }
                    : r.TriggeringSchedules.Select(s => s?.Name))
                .Where(n => !string.IsNullOrWhiteSpace(n))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();

            return string.Join(", ", names);
        }
    }
}
