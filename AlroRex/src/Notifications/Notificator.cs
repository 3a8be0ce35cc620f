/*
 * Collects the outcome notifications of a publishing run in a NotificationCollector and writes
 * failed and warning outcomes to the log as they arrive. It turns the collection into HTML and
 * plain-text reports and into webhook messages. Messages are built per messaging system: MSTeams
 * and Slack go through markdown, fact and section converter strategies into IMessage objects,
 * while MSTeamsWorkflow gets Adaptive Card JSON serialized with Newtonsoft.Json. Most send paths
 * pick target webhooks from Settings.NotificationWebhooks, build one message text per distinct
 * messaging system, and hand both to the NotificationDispatcher, which each instance creates and
 * disposes. AddNotification sends per-product messages as each item is added, while
 * SendWebhookNotifications sends grouped summaries of whatever has been collected when it is
 * called.
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Net;
using AlroRex.Notifications.Helpers;
using AlroRex.Settings;
using static PelbeFen.Enums;
using TorriLor;
using CylaTra;
using TordeNia;
using TordeNia.Licensing;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using Newtonsoft.Json;

namespace AlroRex.Notifications
{
    /// <summary>
    /// Each instance has its own collector and dispatcher. Every report getter builds a new builder
    /// over the collector as it is at that moment, so a report made before more Add calls or after
    /// Clear shows only what was collected then.
    /// </summary>
    public class Notificator : IDisposable
    {
        /// <summary>
        /// Set by Dispose(bool) so the dispatcher is disposed once even when Dispose is called
        /// again.
        /// </summary>
        private bool _disposed;
        private readonly VelverenLogger _logger;
        /// <summary>
        /// The one store of this run's notifications and reachability report. It is passed to every
        /// report builder and read by the counting, filtering and summary-sending methods.
        /// </summary>
        private NotificationCollector _notifCollector = new NotificationCollector();
        /// <summary>
        /// Static, so converters are shared by every Notificator and built at most once per
        /// messaging system for the life of the process.
        /// </summary>
        private static readonly ConcurrentDictionary<MessagingSystem, IMarkdownConverter> _converterCache = new();

        /// <summary>
        /// True as soon as any notification has been collected, whatever its status.
        /// </summary>
        public bool HasNotifications => !_notifCollector.IsEmpty;
        /// <summary>
        /// Unlike HasNotifications, a run with no notifications still counts as not empty when
        /// IsMissingSccmConsole is set, so that condition alone is enough to produce a report.
        /// </summary>
        public bool IsEmpty => _notifCollector.IsEmpty && !IsMissingSccmConsole;

        /// <summary>
        /// Passed to both HTML report builders when they are created, and also makes IsEmpty false.
        /// </summary>
        public bool IsMissingSccmConsole { get; set; }

        public bool IsSelectiveSync { get; set; }

        public NotificationDispatcher NotificationDispatcher { get; }

        public CoreSettings Settings { get; }

        public IUploader Uploader { get; }

        /// <summary>
        /// Passed to the report builders only by the GetHtmlReport and GetModernHtmlReport
        /// overloads that take selectiveSync.
        /// </summary>
        public string UserName { get; set; }

        /// <summary>
        /// Identifies which schedule produced this run's results.
        /// When non-empty it is appended to the report title and notification titles.
        /// </summary>
        public string ScheduleContext { get; set; }

        /// <summary>
        /// settings must not be null, because settings.MessagingTarget is read here to build the
        /// rate-limit factory. The logger factory is optional.
        /// </summary>
        public Notificator(CoreSettings settings, IUploader uploader, ILoggerFactory loggerFactory = null)
        {
            // With no factory _logger stays null, and every log call in this class uses ?. so the
            // class works without logging.
            _logger = loggerFactory?.CreateInstance(nameof(Notificator));

            Settings = settings;
            Uploader = uploader;
            // The dispatcher is built once and used by every send path. The sender factory,
            // uploader, rate-limit enforcer factory and logger are all handed to it here.
            NotificationDispatcher = new NotificationDispatcher(new NotificationSenderFactory(_logger), uploader,
                new RateLimitEnforcerFactory(settings.MessagingTarget, _logger), _logger);
        }

        /// <summary>
        /// Used for the "report generated on" and "Publisher Instance" lines, so messages show the
        /// host the service runs on.
        /// </summary>
        public static string GetComputerName()
        {
            return Environment.MachineName;
        }

        /// <summary>
        /// GetOrAdd caches one converter per system. MSTeamsWorkflow and MSTeams each get their own
        /// cache entry holding a Teams converter. Any other system throws
        /// ArgumentOutOfRangeException, and because the factory threw, nothing is stored for it.
        /// </summary>
        public static IMarkdownConverter GetMarkdownConverter(MessagingSystem msgSystem) =>
            _converterCache.GetOrAdd(msgSystem, system => system switch
            {
                MessagingSystem.MSTeamsWorkflow or MessagingSystem.MSTeams => new TeamsMrkdwnConverterStrategy(),
                MessagingSystem.Slack => new SlackMrkdwnConverterStrategy(),
                _ => throw new ArgumentOutOfRangeException(nameof(system))
            });

        /// <summary>
        /// Wraps text in a MarkdownString that renders with the cached converter for msgSystem.
        /// Unlike the instance overload GetMarkdownString(MessagingSystem), this one also accepts
        /// MSTeamsWorkflow.
        /// </summary>
        public static MarkdownString GetMarkdownString(string text, MessagingSystem msgSystem,
            bool isBold = false, bool isItalic = false, bool isStrike = false, bool isBulletedList = false)
        {
            return new MarkdownString(text, GetMarkdownConverter(msgSystem), isBold, isItalic, isStrike, isBulletedList);
        }

        /// <summary>
        /// Returns the emoji prefix put before a notification's own title. Most kinds choose
        /// between a success text and a failure text on whether the status is Success. The paused,
        /// delayed and disk-space kinds ignore the status. Any kind not listed falls to the generic
        /// report heading.
        /// </summary>
        public static string GetNotificationTitle(PublishingResult notificationStatus, TaskKind notificationType)
        {
            switch (notificationType)
            {
                case TaskKind.UpdateFullPublicationWithOnlineContent:
                case TaskKind.UpdateFullPublicationWithLocalContent:
                case TaskKind.UpdateMetaPublication:
                    // For these kinds any result other than Success, including Warning, gets the
                    // failure title. Only Revise has its own title for Warning.
                    if (notificationStatus != PublishingResult.Success)
                        return "❌ Update Publishing Failed: ";
                    else
                        return "✅ Update Published: ";
                case TaskKind.UpdateExpiration:
                    if (notificationStatus != PublishingResult.Success)
                        return "❌ Update Expiration Failed: ";
                    else
                        return "✅ Update Expired: ";
                case TaskKind.UpdateRevision:
                    if (notificationStatus == PublishingResult.Success)
                        return "✅ Update Revised: ";
                    else if (notificationStatus == PublishingResult.Warning)
                        return "⚠ Update Revision Not Possible: ";
                    else
                        return "❌ Update Revision Failed: ";
                case TaskKind.PackageCreationWithOnlineContent:
                case TaskKind.PackageCreationWithLocalContent:
                    if (notificationStatus != PublishingResult.Success)
                        return "❌ Application Creation Failed: ";
                    else
                        return "✅ Application Created: ";
                // The delayed kind returns the pause icon whatever the status.
                case TaskKind.PackageDelayed:
                    return "⏸ Application Delayed: ";
                case TaskKind.PackageUpdateWithOnlineContent:
                case TaskKind.PackageUpdateWithLocalContent:
                    if (notificationStatus != PublishingResult.Success)
                        return "❌ Application Updating Failed: ";
                    else
                        return "✅ Application Updated: ";
                case TaskKind.PackageRevision:
                    if (notificationStatus != PublishingResult.Success)
                        return "❌ Application Revision Failed: ";
                    else
                        return "✅ Application Revised: ";
                case TaskKind.AutoEnrolledIntuneApplication:
                    if (notificationStatus != PublishingResult.Success)
                        return "❌ Intune Application Auto-enable Failed: ";
                    else
                        return "✅ Intune Application Auto-enabled: ";
                case TaskKind.AutoEnrolledIntuneUpdate:
                    if (notificationStatus != PublishingResult.Success)
                        return "❌ Intune Update Auto-enable Failed: ";
                    else
                        return "✅ Intune Update Auto-enabled: ";
                case TaskKind.AutoEnrolledConfigMgrApplication:
                    if (notificationStatus != PublishingResult.Success)
                        return "❌ Application Auto-enable Failed: ";
                    else
                        return "✅ Application Auto-enabled: ";
                case TaskKind.AutoEnrolledUpdate:
                    if (notificationStatus != PublishingResult.Success)
                        return "❌ Update Auto-enable Failed: ";
                    else
                        return "✅ Update Auto-enabled: ";
                case TaskKind.IntuneAppCreationWithOnlineContent:
                case TaskKind.IntuneAppCreationWithLocalContent:
                    if (notificationStatus != PublishingResult.Success)
                        return "❌ Intune Application Creation Failed: ";
                    else
                        return "✅ Intune Application Created: ";
                case TaskKind.IntuneAppUpdateWithOnlineContent:
                case TaskKind.IntuneAppUpdateWithLocalContent:
                    if (notificationStatus != PublishingResult.Success)
                        return "❌ Intune Application Updating Failed: ";
                    else
                        return "✅ Intune Application Updated: ";
                case TaskKind.IntuneUpdateCreationWithOnlineContent:
                case TaskKind.IntuneUpdateCreationWithLocalContent:
                    if (notificationStatus != PublishingResult.Success)
                        return "❌ Intune Update Creation Failed: ";
                    else
                        return "✅ Intune Update Created: ";
                case TaskKind.IntuneUpdateUpdateWithOnlineContent:
                case TaskKind.IntuneUpdateUpdateWithLocalContent:
                    if (notificationStatus != PublishingResult.Success)
                        return "❌ Intune Update Updating Failed: ";
                    else
                        return "✅ Intune Update Updated: ";
                // The disk-space text is returned for any status.
                case TaskKind.DiskSpaceChecking:
                    return "⚠ Your are running low on disk space ";
                case TaskKind.UpdatePaused:
                    return "⏸ Update Not Processed: ";
                case TaskKind.PackagePaused:
                    return "⏸ Application Not Processed: ";
                case TaskKind.IntuneAppPaused:
                    return "⏸ Intune Application Not Processed: ";
                case TaskKind.IntuneUpdatePaused:
                    return "⏸ Intune Update Not Processed: ";
                case TaskKind.Other:
                    // Here only Failed counts as an error. Success and Warning both show as
                    // information.
                    if (notificationStatus != PublishingResult.Failed)
                        return "✅ Information";
                    else
                        return "❌ An unexpected error occurred";
                // Task kinds with no case of their own, such as LicenseVerification, get this
                // generic heading.
                default:
                    return "Report from Contoso Publishing Service";
            }
        }

        /// <summary>
        /// Builds the same card as GetTeamsAlertMessage, with a fixed test header and Success
        /// styling, for checking an MSTeamsWorkflow webhook. The footer is given an empty tenant
        /// name, so it shows no tenant.
        /// </summary>
        public static string GetTeamsTestMessage(string messageText)
        {
            var message = new TeamsAdaptiveCardMessage();

            message.Attachments = new TeamsMessageAttachment[]
            {
                new TeamsMessageAttachment()
                {
                    Content = new TeamsMessageContent()
                    {
                        Body = new TeamsMessageSetContainer[]
                        {
                            GetTeamsHeaderWithStatusIcon("Test notification from Contoso Publisher", PublishingResult.Success),
                            GetAlertMessageContainer(messageText, PublishingResult.Success),
                            GetTeamsMessageFooter(string.Empty)
                        }
                    }
                }
            };

            // The card objects are turned into the JSON text that is posted to the workflow
            // webhook.
            return JsonConvert.SerializeObject(message);
        }

        /// <summary>
        /// Records and logs one notification without sending anything. AddNotification is the path
        /// that also sends per-product webhook messages.
        /// </summary>
        public void Add(Notification notification)
        {
            LogOutcome(notification);
            _notifCollector.Add(notification);
        }

        /// <summary>
        /// The most recent network endpoint reachability pre-check, or null if the
        /// sync ran without it.
        /// </summary>
        public EndpointReachabilityReport NetworkReachability => _notifCollector.NetworkReachability;

        /// <summary>
        /// Set the network endpoint reachability pre-check results.
        /// </summary>
        public void SetNetworkReachability(EndpointReachabilityReport report)
        {
            // Overwrites any earlier report. Passing null removes it, after which
            // GetNetworkReachabilityAlert returns null and SendNetworkReachabilityAlert does
            // nothing.
            _notifCollector.NetworkReachability = report;
        }

        /// <summary>
        /// Whether the endpoint reachability results are reported even when
        /// all endpoints are reachable.
        /// </summary>
        public bool ReportNetworkReachabilityWhenHealthy
        {
            get => _notifCollector.ReportNetworkReachabilityWhenHealthy;
            set => _notifCollector.ReportNetworkReachabilityWhenHealthy = value;
        }

        /// <summary>
        /// The webhooks targeted to receive the network endpoint reachability alert.
        /// </summary>
        public List<NotificationWebhook> NetworkReachabilityAlertWebhooks => GetAlertWebhooks();

        /// <summary>
        /// The network endpoint reachability alert message for one messaging system.
        /// null when there is no report, or when the results are healthy and healthy
        /// results are not reported.
        /// </summary>
        public string GetNetworkReachabilityAlert(MessagingSystem provider)
        {
            // The report is read from the collector on each call, so the message reflects whatever
            // SetNetworkReachability stored last.
            var report = _notifCollector.NetworkReachability;

            // && binds tighter than ||, so this reads: no report, or (no failures and healthy
            // results not wanted). A healthy report with ReportNetworkReachabilityWhenHealthy set
            // still produces the "all reachable" message.
            if (report == null || !report.HasFailures && !ReportNetworkReachabilityWhenHealthy)
                return null;

            // provider must be MSTeamsWorkflow, MSTeams or Slack, because GetAlertMessage throws
            // for any other system.
            return GetNetworkReachabilityMessage(report, provider);
        }

        /// <summary>
        /// Send the network endpoint reachability alert to the alert webhooks.
        /// Best effort - a delivery failure is logged and does not propagate.
        /// </summary>
        public void SendNetworkReachabilityAlert()
        {
            // Uses the same gate as GetNetworkReachabilityAlert, so both agree on when an alert
            // exists.
            var report = _notifCollector.NetworkReachability;

            if (report == null || !report.HasFailures && !ReportNetworkReachabilityWhenHealthy)
                return;

            // The whole build and send sits in one try, so an unsupported messaging system or a
            // dispatcher error is logged and never reaches the caller.
            try
            {
                var alertWebhooks = GetAlertWebhooks();

                // With no alert webhooks configured, no message text is built at all.
                if (!alertWebhooks.Any())
                    return;

                var webhooksBySystem = new Dictionary<MessagingSystem, string>();

                // Distinct guarantees one key per system, so Dictionary.Add cannot throw on
                // duplicates. Two Slack webhooks and one MSTeams webhook give two entries.
                foreach (var system in alertWebhooks.Select(w => w.MessagingSystem).Distinct())
                {
                    webhooksBySystem.Add(system, GetNetworkReachabilityMessage(report, system));
                }

                // The dispatcher gets every alert webhook together with the per-system texts built
                // above.
                NotificationDispatcher.SendNotification(alertWebhooks, webhooksBySystem);
            }
            catch (Exception ex)
            {
                _logger?.LogException("while sending the network endpoint reachability alert", ex);
            }
        }

        /// <summary>
        /// Add an outcome notification to the report. When per-product webhook
        /// notifications are enabled, it is sent to the configured webhooks as well.
        /// </summary>
        public void AddNotification(Notification notification)
        {
            // Logging and recording happen before any send, so the notification is in the
            // collector and the log even when sending fails or is turned off.
            LogOutcome(notification);
            _notifCollector.Add(notification);

            // Per-product sending needs both the global WebhookNotifications switch and at least
            // one webhook with PerProductNotifications. Once both hold, the webhooks that receive
            // a message are chosen later in FilterWebhooksByNotificationScope.
            if (Settings.NotificationWebhooks.Any(f => f.PerProductNotifications) && Settings.WebhookNotifications)
            {
                // Three task kinds are not product outcomes. Their ErrorMessage is sent as the
                // body of a fixed alert to the alert webhooks, not through per-product filtering.
                switch (notification.TaskType)
                {
                    case TaskKind.LicenseVerification:
                        SendLicenseDeviceCountExceedsLimit(notification.ErrorMessage);
                        break;
                    case TaskKind.ConflictingSourcePath:
                        SendConfigMgrSourceMisconfigured(notification.ErrorMessage);
                        break;
                    case TaskKind.IntuneAuthenicationMethodNearExpiration:
                        SendIntuneAuthenticationExpirationMessage(notification.ErrorMessage);
                        break;
                    default:
                        // Every other kind gets a detailed message to the webhooks that match its
                        // category, tenant and product.
                        SendWebhookNotifications(notification);
                        break;
                }
            }
        }

        /// <summary>
        /// When set, failed or warning outcomes are not written to the log as
        /// notifications are added.
        /// </summary>
        public bool SuppressOutcomeLogging { get; set; }

        /// <summary>
        /// Add multiple notifications to the report at one time.
        /// </summary>
        public void AddRange(IEnumerable<Notification> notifications)
        {
            // A list is used as it is, which avoids a copy. It is enumerated twice, once to log
            // and once to add.
            if (notifications is IList<Notification> list)
            {
                LogOutcomes(list);
                _notifCollector.AddRange(list);
            }
            else
            {
                // Any other sequence is copied once so that logging and adding see the same items
                // and a lazy sequence is not run twice. A null argument stays null. LogOutcomes
                // ignores null, and the collector receives null.
                var replicatedList = notifications?.ToList();
                LogOutcomes(replicatedList);
                _notifCollector.AddRange(replicatedList);
            }
        }

        /// <summary>
        /// Adds multiple notifications to the report at one time.
        /// </summary>
        /// <see cref="AddRange"/>
        /// <param name="notificationList">The list of notifications to be added.</param>
        public void AddRangeNotification(List<Notification> notificationList)
        {
            // Same as AddRange's list path. It exists for callers that already hold a List.
            LogOutcomes(notificationList);
            _notifCollector.AddRange(notificationList);
        }

        /// <summary>
        /// The log line recorded for a content change (WSUS update, ConfigMgr
        /// application, or Intune application or update) that completed with an error or
        /// warning, or null for outcomes that do not belong in the log.
        /// </summary>
        /// <param name="notification">The notification describing the task outcome.</param>
        /// <returns>The text to log, or null when the outcome needs no log entry.</returns>
        internal static string DescribeOutcome(Notification notification)
        {
            // A null notification gives null, which LogOutcome reads as nothing to log.
            if (notification is null)
                return null;

            // Only Failed and Warning outcomes are logged. Success and any other status return
            // null, which LogOutcome treats as nothing to log.
            if (notification.Status != PublishingResult.Failed &&
                notification.Status != PublishingResult.Warning)
                return null;

            // Warning is reported as a warning.
            var outcome = notification.Status == PublishingResult.Failed
                ? "failed"
                : "completed with a warning";

            // The subject falls back to "Vendor Product Version" when there is no title. With
            // Vendor "V", Product "P", Version "1.0" it is "V P 1.0". Trim removes the spaces left
            // by empty parts, so all three empty gives "".
            var subject = !string.IsNullOrWhiteSpace(notification.Title)
                ? notification.Title
                : $"{notification.Vendor} {notification.Product} {notification.Version}".Trim();

            // The tenant part is added only for notifications that carry a tenant name. A leading
            // space keeps it apart from the closing bracket of the subject.
            var tenant = string.IsNullOrWhiteSpace(notification.TenantFriendlyName)
                ? string.Empty
                : $" [Tenant: {notification.TenantFriendlyName}]";

            // An error message that is null or whitespace is replaced by a fixed sentence, so the
            // line never ends in an empty cause.
            var error = string.IsNullOrWhiteSpace(notification.ErrorMessage)
                ? "No error message was recorded."
                : notification.ErrorMessage.Trim();

            // For a Failed item with no title, the example above, no tenant and no error, the
            // result is "<TaskType> failed for [V P 1.0] [Cause: <Cause>] No error message was
            // recorded."
            return $"{notification.TaskType} {outcome} for [{subject}]{tenant} [Cause: {notification.Cause}] {error}";
        }

        /// <summary>
        /// Writes one failed or warning outcome to the log at the level that matches
        /// its severity. A log write never stops the publish - a recording fault is
        /// logged at debug level and swallowed.
        /// </summary>
        /// <param name="notification">The notification to evaluate.</param>
        private void LogOutcome(Notification notification)
        {
            // Checked before anything else, so suppression also skips building the text.
            if (SuppressOutcomeLogging)
                return;

            try
            {
                // DescribeOutcome returns null for a null notification, so the Status read below
                // never runs on null.
                var text = DescribeOutcome(notification);

                // Success and every status other than Failed and Warning end here with nothing
                // written.
                if (text is null)
                    return;

                // Failed is logged as an error. Warning, the only other status DescribeOutcome
                // returns text for, is logged as a warning.
                if (notification.Status == PublishingResult.Failed)
                    _logger?.LogError(text);
                else
                    _logger?.LogWarning(text);
            }
            catch (Exception ex)
            {
                // Any fault while describing or writing is reduced to a debug line, so Add,
                // AddNotification and AddRange keep going and the notification is still stored.
                _logger?.LogDebug($"Unable to log the outcome of a notification: {ex.Message}");
            }
        }

        /// <summary>
        /// Logs every failed or warning outcome in a batch of notifications.
        /// </summary>
        /// <param name="notifications">The notifications to evaluate.</param>
        private void LogOutcomes(IEnumerable<Notification> notifications)
        {
            // Null input is treated as an empty batch.
            if (notifications is null)
                return;

            foreach (var notification in notifications)
            {
                // Each item goes through LogOutcome on its own, so one bad item only loses its own
                // log line.
                LogOutcome(notification);
            }
        }

        /// <summary>
        /// Empties the notification collector. What else the collector resets is up to its own
        /// Clear.
        /// </summary>
        public void Clear()
        {
            _notifCollector.Clear();
        }

        /// <summary>
        /// Does the same as GetStatistics: both ask the dispatcher for its statistics.
        /// </summary>
        public void ComputeStatistics()
        {
            NotificationDispatcher?.Statistics();
        }

        /// <summary>
        /// Counts the collected items of one kind that have exactly this result.
        /// </summary>
        public int Count(TaskKind kind, PublishingResult result)
        {
            return _notifCollector.Count(kind, result);
        }

        public int Count()
        {
            return _notifCollector.Count();
        }

        /// <summary>
        /// Produces a simple indented JSON object with title, text and themeColor. On a
        /// serialization error the fault is logged and an empty string is returned.
        /// SendNotifications(List&lt;string&gt;, string) treats an empty message as nothing to
        /// send.
        /// </summary>
        public string CreateMSTeamsMessage(string title, string text, string themeColor = "0078D4")
        {
            try
            {
                var item = new
                {
                    title = title,
                    text = text,
                    themeColor = themeColor
                };

                return JsonConvert.SerializeObject(item, Formatting.Indented);
            }
            catch (Exception ex)
            {
                _logger?.LogException("creating MS Teams message", ex);
                return string.Empty;
            }
        }

        /// <summary>
        /// Same approach as CreateMSTeamsMessage, with a text and username object. It returns an
        /// empty string on failure.
        /// </summary>
        public string CreateSlackMessage(string text, string username = "RallaTix")
        {
            try
            {
                var message = new
                {
                    text = text,
                    username = username
                };
                return JsonConvert.SerializeObject(message, Formatting.Indented);
            }
            catch (Exception ex)
            {
                _logger?.LogException("creating Slack message", ex);
                return string.Empty;
            }
        }

        /// <summary>
        /// The standard dispose pattern. SuppressFinalize is called after the managed dispatcher
        /// has been disposed.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Keeps webhooks whose category equals notifyLevel plus every webhook set to All. webHooks
        /// must not be null. The result is a new list, so the input is left unchanged.
        /// </summary>
        public List<NotificationWebhook> FilterWebHookByNotifyLevel(List<NotificationWebhook> webHooks,
            NotificationCategory notifyLevel)
        {
            var filteredCollection = webHooks.Where(hook => hook.MessageCategory == notifyLevel ||
                                                            hook.MessageCategory == NotificationCategory.All);
            return filteredCollection.ToList();
        }

        /// <summary>
        /// Builds one alert in the format a system expects. MSTeamsWorkflow gets Adaptive Card JSON
        /// with result-based styling, while MSTeams and Slack get an IMessage rendered to text,
        /// where result plays no part. Any other system throws.
        /// </summary>
        public string GetAlertMessage(string title, string text, MessagingSystem msgSystem, PublishingResult result)
        {
            switch (msgSystem)
            {
                case MessagingSystem.MSTeamsWorkflow:
                    return GetTeamsAlertMessage(title, text, result);
                case MessagingSystem.MSTeams:
                    {
                        var message = new TeamsMessage(title, GetMarkdownString(text, msgSystem));
                        return message.ToString();
                    }
                case MessagingSystem.Slack:
                    {
                        var message = new SlackMessage(title, GetMarkdownString(text, msgSystem));
                        return message.ToString();
                    }
                default:
                    throw new ArgumentOutOfRangeException(nameof(msgSystem));
            }
        }

        /// <summary>
        /// The batch form of GetAlertMessage. The difference is that an unknown system is skipped
        /// instead of throwing, so the dictionary can hold fewer entries than messagingSystems. A
        /// duplicate system in the input makes Dictionary.Add throw.
        /// </summary>
        public Dictionary<MessagingSystem, string> GetAlertMessages(string title, string text,
           IList<MessagingSystem> messagingSystems, PublishingResult result)
        {
            var messages = new Dictionary<MessagingSystem, string>();

            foreach (var messageSystemType in messagingSystems)
            {
                switch (messageSystemType)
                {
                    case MessagingSystem.MSTeamsWorkflow:
                        messages.Add(messageSystemType, GetTeamsAlertMessage(title, text, result));
                        break;
                    case MessagingSystem.MSTeams:
                        {
                            var message = new TeamsMessage(title, GetMarkdownString(text, messageSystemType));
                            messages.Add(messageSystemType, message.ToString());
                            break;
                        }
                    case MessagingSystem.Slack:
                        {
                            var message = new SlackMessage(title, GetMarkdownString(text, messageSystemType));
                            messages.Add(messageSystemType, message.ToString());
                            break;
                        }
                    // Unknown systems get no entry. SendAlert sends nothing only when the
                    // dictionary ends up empty.
                    default:
                        break;
                }
            }

            return messages;
        }

        /// <summary>
        /// A new CVE report builder is made for each call over the current collector. Its totals
        /// and file path come from Settings rather than being counted here.
        /// </summary>
        public string GetCveHtmlReport(License customerLicense)
        {
            var cveReport = new HtmlCveReportBuilder(_notifCollector, _logger);
            return cveReport.GetCveHtmlReport(customerLicense, Settings.CveFilePath, Settings.TotalCVECount,
                Settings.TotalCatalogCVECount, Settings.TotalWsusCVECount, Settings.UnknownCVEs);
        }

        /// <summary>
        /// The same as the licensed overload but without license details. The counts are still
        /// taken from Settings.
        /// </summary>
        public string GetCveHtmlReport()
        {
            var cveReport = new HtmlCveReportBuilder(_notifCollector, _logger);
            return cveReport.GetCveHtmlReport(Settings.CveFilePath, Settings.TotalCVECount,
                Settings.TotalCatalogCVECount, Settings.TotalWsusCVECount, Settings.UnknownCVEs);
        }

        /// <summary>
        /// Plain-text counterpart of GetCveHtmlReport, using the same Settings values.
        /// </summary>
        public string GetCveTextReport(License customerLicense)
        {
            var cveReport = new PlainTextCveReportBuilder(_notifCollector, _logger);
            return cveReport.GetCveTextReport(customerLicense, Settings.CveFilePath, Settings.TotalCVECount,
                Settings.TotalCatalogCVECount, Settings.TotalWsusCVECount, Settings.UnknownCVEs);
        }

        public string GetCveTextReport()
        {
            var cveReport = new PlainTextCveReportBuilder(_notifCollector, _logger);
            return cveReport.GetCveTextReport(Settings.CveFilePath, Settings.TotalCVECount,
                Settings.TotalCatalogCVECount, Settings.TotalWsusCVECount, Settings.UnknownCVEs);
        }

        /// <summary>
        /// Only MSTeams and Slack have fact converters. MSTeamsWorkflow messages are built as
        /// Adaptive Cards and never ask for one, and any system passed here other than those two
        /// throws.
        /// </summary>
        public IFactConverter GetFactConverter(MessagingSystem msgSystem)
        {
            return msgSystem switch
            {
                MessagingSystem.MSTeams => new TeamsFactConverterStrategy(),
                MessagingSystem.Slack => new SlackFactConverterStrategy(),
                _ => throw new ArgumentOutOfRangeException(nameof(msgSystem))
            };
        }

        /// <summary>
        /// Create a report builder wired to this notificator's current state.
        /// </summary>
        private HtmlPublishingReportBuilder CreateLegacyReportBuilder()
        {
            // Each report gets a new builder that reads the current collector, settings text and
            // console flag. A null ScheduleContext is turned into an empty string, so the builder
            // never sees null.
            return new HtmlPublishingReportBuilder(_notifCollector, Settings.AdditionalEmailBodyText, IsMissingSccmConsole, _logger)
            {
                ScheduleContext = ScheduleContext ?? string.Empty
            };
        }

        /// <summary>
        /// Create a modern report builder wired to this notificator's current state.
        /// </summary>
        private ModernHtmlPublishingReportBuilder CreateModernReportBuilder()
        {
            // The modern builder gets the same inputs as the legacy one. Only the rendering class
            // differs.
            return new ModernHtmlPublishingReportBuilder(_notifCollector,
                Settings.AdditionalEmailBodyText, IsMissingSccmConsole, _logger)
            {
                ScheduleContext = ScheduleContext ?? string.Empty
            };
        }

        /// <summary>
        /// Append the schedule context to a title. Returns the title unchanged when no context is set.
        /// </summary>
        public string AppendScheduleContext(string title)
        {
            // Whitespace-only context counts as none. With context "Nightly", "✅ Applications
            // Created" becomes "✅ Applications Created - Schedule: Nightly".
            if (!string.IsNullOrWhiteSpace(ScheduleContext))
                return $"{title} - Schedule: {ScheduleContext}";

            return title;
        }

        /// <summary>
        /// The legacy builder overloads with selectiveSync also pass UserName. The overloads
        /// without it pass neither.
        /// </summary>
        public string GetHtmlReport(bool selectiveSync)
        {
            return CreateLegacyReportBuilder().GetHtmlReport(selectiveSync, UserName);
        }

        public string GetHtmlReport(License customerLicense, bool selectiveSync)
        {
            return CreateLegacyReportBuilder().GetHtmlReport(customerLicense, selectiveSync, UserName);
        }

        public string GetHtmlReport()
        {
            return CreateLegacyReportBuilder().GetHtmlReport();
        }

        public string GetHtmlReport(License customerLicense)
        {
            return CreateLegacyReportBuilder().GetHtmlReport(customerLicense);
        }

        /// <summary>
        /// GetModernHtmlReport mirrors the four GetHtmlReport overloads, only with the modern
        /// builder.
        /// </summary>
        public string GetModernHtmlReport(bool selectiveSync)
        {
            return CreateModernReportBuilder().GetHtmlReport(selectiveSync, UserName);
        }

        public string GetModernHtmlReport(License customerLicense, bool selectiveSync)
        {
            return CreateModernReportBuilder().GetHtmlReport(customerLicense, selectiveSync, UserName);
        }

        public string GetModernHtmlReport()
        {
            return CreateModernReportBuilder().GetHtmlReport();
        }

        public string GetModernHtmlReport(License customerLicense)
        {
            return CreateModernReportBuilder().GetHtmlReport(customerLicense);
        }

        /// <summary>
        /// ToList takes a snapshot, so callers can enumerate it while the collector keeps changing.
        /// </summary>
        public IEnumerable<Notification> GetItems(TaskKind kind, PublishingResult result)
        {
            return _notifCollector.GetItems(kind, result).ToList();
        }

        public IEnumerable<Notification> GetItems()
        {
            return _notifCollector.GetItems().ToList();
        }

        /// <summary>ConfigMgr applications created or updated in this run.</summary>
        public int GetPublishedAppCount() => CountSuccessful(TaskKind.PackageCreationWithLocalContent, TaskKind.PackageCreationWithOnlineContent,
            TaskKind.PackageUpdateWithLocalContent, TaskKind.PackageUpdateWithOnlineContent);

        /// <summary>WSUS updates published in this run, with content or as metadata.</summary>
        public int GetPublishedUpdateCount() => CountSuccessful(TaskKind.UpdateFullPublicationWithLocalContent, TaskKind.UpdateFullPublicationWithOnlineContent,
            TaskKind.UpdateMetaPublication);

        /// <summary>The distinct CVEs that the successful items of this run address.</summary>
        public int GetPublishedCveCount() => GetItems().Where(item => item.Status == PublishingResult.Success)
            .SelectMany(item => item.CVEids).Distinct(StringComparer.OrdinalIgnoreCase).Count();

        /// <summary>
        /// Intune application creations and updates with Success status, from both local and online
        /// content, joined into one list. The order is kind by kind, in the order the kinds are
        /// listed.
        /// </summary>
        public List<Notification> GetSuccessfullyChangedIntuneAppNotifications() => GetSuccessful(TaskKind.IntuneAppCreationWithLocalContent,
            TaskKind.IntuneAppCreationWithOnlineContent, TaskKind.IntuneAppUpdateWithLocalContent, TaskKind.IntuneAppUpdateWithOnlineContent);

        /// <summary>
        /// The same as the Intune application list, for the Intune update kinds.
        /// </summary>
        public List<Notification> GetSuccessfullyChangedIntuneUpdateNotifications() => GetSuccessful(TaskKind.IntuneUpdateCreationWithLocalContent,
            TaskKind.IntuneUpdateCreationWithOnlineContent, TaskKind.IntuneUpdateUpdateWithLocalContent, TaskKind.IntuneUpdateUpdateWithOnlineContent);

        /// <summary>
        /// Adds the Success counts of each kind. With 2 online creations, 1 local creation and 3
        /// online updates, GetPublishedAppCount returns 6.
        /// </summary>
        private int CountSuccessful(params TaskKind[] kinds) => kinds.Sum(kind => Count(kind, PublishingResult.Success));

        /// <summary>
        /// Joins the Success items of each kind into one new list. A kind passed twice would add
        /// its items twice.
        /// </summary>
        private List<Notification> GetSuccessful(params TaskKind[] kinds) => kinds.SelectMany(kind => GetItems(kind, PublishingResult.Success)).ToList();

        /// <summary>
        /// The link uses the cached converter for msgSystem, so MSTeamsWorkflow links work here
        /// too.
        /// </summary>
        public MarkdownLink GetMarkdownLink(string displayText, string url, MessagingSystem msgSystem)
        {
            var converter = GetMarkdownConverter(msgSystem);
            return new MarkdownLink(displayText, url, converter);
        }

        /// <summary>
        /// Gives an empty MarkdownString, used as a blank title or text in sections. Each call
        /// makes a new converter instead of using the cache, and only MSTeams and Slack are
        /// accepted.
        /// </summary>
        public MarkdownString GetMarkdownString(MessagingSystem msgSystem)
        {
            return msgSystem switch
            {
                MessagingSystem.MSTeams => new MarkdownString(new TeamsMrkdwnConverterStrategy()),
                MessagingSystem.Slack => new MarkdownString(new SlackMrkdwnConverterStrategy()),
                _ => throw new ArgumentOutOfRangeException(nameof(msgSystem))
            };
        }

        /// <summary>
        /// Picks the message class whose ToString gives the payload for that system.
        /// MSTeamsWorkflow is not accepted, which is why workflow messages are built as cards
        /// elsewhere.
        /// </summary>
        public IMessage GetMessage(string title, MarkdownElement text, MessagingSystem msgSystem)
        {
            return msgSystem switch
            {
                MessagingSystem.MSTeams => new TeamsMessage(title, text),
                MessagingSystem.Slack => new SlackMessage(title, text),
                _ => throw new ArgumentOutOfRangeException(nameof(msgSystem))
            };
        }

        /// <summary>
        /// The section converter for the MSTeams and Slack message builders. Any other system
        /// throws.
        /// </summary>
        public ISectionConverter GetSectionConverter(MessagingSystem msgSystem)
        {
            return msgSystem switch
            {
                MessagingSystem.MSTeams => new TeamsSectionConverterStrategy(),
                MessagingSystem.Slack => new SlackSectionConverterStrategy(),
                _ => throw new ArgumentOutOfRangeException(nameof(msgSystem))
            };
        }

        /// <summary>
        /// Forwards to the dispatcher's statistics, exactly like ComputeStatistics.
        /// </summary>
        public void GetStatistics()
        {
            NotificationDispatcher?.Statistics();
        }

        public string GetTextReport(LogTextReportType reportType)
        {
            switch (reportType)
            {
                // Every report type uses a new text builder over the same collector.
                case LogTextReportType.WsusUpdate:
                    // Every report type gets its own new builder over the same collector. An
                    // unknown type returns an explanatory string instead of throwing.
                    var wsusUpdatesReport = new PlainTextPublishingReportBuilder(_notifCollector, _logger);
                    return wsusUpdatesReport.CreateWsusUpdatesPlainTextReport();
                case LogTextReportType.ConfigMgrApp:
                    var configMgrAppsReport = new PlainTextPublishingReportBuilder(_notifCollector, _logger);
                    return configMgrAppsReport.CreateConfigMgrAppsPlainTextReport();
                case LogTextReportType.IntuneApp:
                    var intuneAppsReport = new PlainTextPublishingReportBuilder(_notifCollector, _logger);
                    return intuneAppsReport.CreateIntuneAppsPlainTextReport();
                case LogTextReportType.IntuneUpdate:
                    var intuneUpatesReport = new PlainTextPublishingReportBuilder(_notifCollector, _logger);
                    return intuneUpatesReport.CreateIntuneUpdatesPlainTextReport();
                case LogTextReportType.LicenseWarning:
                    var verifyLicense = new PlainTextPublishingReportBuilder(_notifCollector, _logger);
                    return verifyLicense.LicenseVerificationWarning();
                case LogTextReportType.Header:
                    var headerReport = new PlainTextPublishingReportBuilder(_notifCollector, _logger);
                    return headerReport.GetTextReportHeader();
                default:
                    return $"Unable to find specified report type. [GetTextReport] : {reportType}";
            }
        }

        /// <summary>
        /// Same as the other GetTextReport overload, except that the license is passed only to the
        /// header. The section reports ignore it.
        /// </summary>
        public string GetTextReport(LogTextReportType reportType, License customerLicense)
        {
            switch (reportType)
            {
                case LogTextReportType.WsusUpdate:
                    var wsusUpdatesReport = new PlainTextPublishingReportBuilder(_notifCollector, _logger);
                    return wsusUpdatesReport.CreateWsusUpdatesPlainTextReport();
                case LogTextReportType.ConfigMgrApp:
                    var configMgrAppsReport = new PlainTextPublishingReportBuilder(_notifCollector, _logger);
                    return configMgrAppsReport.CreateConfigMgrAppsPlainTextReport();
                case LogTextReportType.IntuneApp:
                    var intuneAppsReport = new PlainTextPublishingReportBuilder(_notifCollector, _logger);
                    return intuneAppsReport.CreateIntuneAppsPlainTextReport();
                case LogTextReportType.IntuneUpdate:
                    var intuneUpatesReport = new PlainTextPublishingReportBuilder(_notifCollector, _logger);
                    return intuneUpatesReport.CreateIntuneUpdatesPlainTextReport();
                case LogTextReportType.LicenseWarning:
                    var verifyLicense = new PlainTextPublishingReportBuilder(_notifCollector, _logger);
                    return verifyLicense.LicenseVerificationWarning();
                case LogTextReportType.Header:
                    var headerReport = new PlainTextPublishingReportBuilder(_notifCollector, _logger);
                    // Only the header takes the license. Every other type produces the same text
                    // as the overload without a license.
                    return headerReport.GetTextReportHeader(customerLicense);
                default:
                    return $"Unable to find specified report type. [GetTextReport] : {reportType}";
            }
        }

        /// <summary>
        /// Alerts go to every webhook with IncludeAlertNotifications, whatever its category or
        /// per-product setting. Only the dispatcher call is guarded. An exception from building the
        /// messages reaches the caller, which is why the Send* wrappers below add their own try.
        /// </summary>
        public void SendAlert(string title, string messageText, PublishingResult result)
        {
            // The alert webhooks are read fresh from Settings on each call.
            var menu = GetAlertWebhooks();

            if (menu.Any())
            {
                // One message per distinct system. Three webhooks on two systems build two
                // messages.
                var messagingSystems = menu.Select(w => w.MessagingSystem).Distinct().ToList();
                var messages = GetAlertMessages(title, messageText, messagingSystems, result);

                if (messages.Any())
                {
                    try
                    {
                        // Reached only when at least one webhook's system produced a message.
                        NotificationDispatcher.SendNotification(menu, messages);
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogError("The notification has been sent to the messaging server which replied with an error: " + ex.Message);
                    }
                }
            }
        }

        /// <summary>
        /// The outer try covers webhook selection and message building, and the inner one covers
        /// delivery, so the two kinds of failure log different texts and neither reaches the
        /// caller.
        /// </summary>
        public void SendCertValidationAlert(CertValidationEvent validationEvent)
        {
            try
            {
                var alertWebhooks = GetAlertWebhooks();

                if (alertWebhooks.Any())
                {
                    var webhooksBySystem = new Dictionary<MessagingSystem, string>();
                    var messagingSystems = alertWebhooks.Select(w => w.MessagingSystem).Distinct().ToList();

                    foreach (var messageSystemType in messagingSystems)
                    {
                        // GetCertValidationMessage formats the event for each system in turn. An
                        // unsupported system throws here and is caught by the outer handler, so
                        // nothing is sent.
                        webhooksBySystem.Add(messageSystemType, GetCertValidationMessage(validationEvent, messageSystemType));
                    }

                    try
                    {
                        NotificationDispatcher.SendNotification(alertWebhooks, webhooksBySystem);
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogError("The notification has been sent to the messaging server which replied with an error: " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures before sending, such as an unsupported system in Settings, end here.
                _logger?.LogError("An error occurred while sending a notification: " + ex.Message);
            }
        }

        /// <summary>
        /// Send an alert to the webhooks that the ConfigMgr source is misconfigured.
        /// </summary>
        /// <param name="errMsg">The message providing more details</param>
        public void SendConfigMgrSourceMisconfigured(string errMsg)
        {
            // SendAlert logs its own delivery errors. This try catches errors from building the
            // messages.
            try
            {
                // Misconfiguration is sent as Warning, so it shows as a warning.
                SendAlert("⚠ ConfigMgr Source misconfigured", errMsg, PublishingResult.Warning);
            }
            catch (Exception ex)
            {
                _logger?.LogError("An error occurred while sending a notification: " + ex.Message);
            }
        }

        /// <summary>
        /// Used when the email report could not be sent, so the SMTP error also reaches chat
        /// through the alert webhooks. It uses the same two-level error handling as
        /// SendCertValidationAlert.
        /// </summary>
        public void SendEmailReportFailureNotification(string exceptionMessage)
        {
            try
            {
                var alertWebhooks = GetAlertWebhooks();

                if (alertWebhooks.Any())
                {
                    var webhooksBySystem = new Dictionary<MessagingSystem, string>();
                    var messagingSystems = alertWebhooks.Select(w => w.MessagingSystem).Distinct().ToList();

                    foreach (var messageSystemType in messagingSystems)
                    {
                        // exceptionMessage is put into the alert text as it is, followed by a link
                        // to troubleshooting notes.
                        webhooksBySystem.Add(messageSystemType, GetSmtpSendErrorMessage(exceptionMessage, messageSystemType));
                    }

                    try
                    {
                        NotificationDispatcher.SendNotification(alertWebhooks, webhooksBySystem);
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogError("The notification has been sent to the messaging server which replied with an error: " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger?.LogError("An error occurred while sending a notification: " + ex.Message);
            }
        }

        /// <summary>
        /// Reports a failed self-upgrade to the alert webhooks, naming the release and this host.
        /// </summary>
        public void SendFailedSelfUpgradeMessage(string releaseNumber)
        {
            try
            {
                var alertWebhooks = GetAlertWebhooks();

                if (alertWebhooks.Any())
                {
                    var webhooksBySystem = new Dictionary<MessagingSystem, string>();
                    var messagingSystems = alertWebhooks.Select(w => w.MessagingSystem).Distinct().ToList();

                    foreach (var messageSystemType in messagingSystems)
                    {
                        webhooksBySystem.Add(messageSystemType, GetUpgradeFailureMessage(releaseNumber, messageSystemType));
                    }

                    try
                    {
                        NotificationDispatcher.SendNotification(alertWebhooks, webhooksBySystem);
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogError("The notification has been sent to the messaging server which replied with an error: " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger?.LogError("An error occurred while sending a notification: " + ex.Message);
            }
        }

        /// <summary>
        /// Called from AddNotification for IntuneAuthenicationMethodNearExpiration, with the
        /// notification's ErrorMessage as the message.
        /// </summary>
        public void SendIntuneAuthenticationExpirationMessage(string message)
        {
            try
            {
                // The title is fixed. The caller's message carries the details, and the result is
                // Warning so the alert shows warning styling.
                SendAlert("⚠ Your Intune authentication method is about to expire", message, PublishingResult.Warning);
            }
            catch (Exception ex)
            {
                _logger?.LogError("An error occurred while sending a notification: " + ex.Message);
            }
        }

        /// <summary>
        /// Send a License Exceed Device Count alert to webhooks
        /// </summary>
        /// <param name="errMsg"></param>
        public void SendLicenseDeviceCountExceedsLimit(string errMsg)
        {
            try
            {
                // Sent with the Failed result, so MSTeamsWorkflow cards get attention styling and
                // the failure icon.
                SendAlert("❌ Contoso License limit exceeded", errMsg, PublishingResult.Failed);
            }
            catch (Exception ex)
            {
                _logger?.LogError("An error occurred while sending a notification: " + ex.Message);
            }
        }

        /// <summary>
        /// The text is built here, but SendAlert picks the webhooks and formats it per system.
        /// customerLicense must not be null; a null license causes a NullReferenceException, which
        /// the outer catch logs.
        /// </summary>
        public void SendLicenseAtRiskMessage(License customerLicense)
        {
            try
            {
                // Each line starts with three spaces and CRLF, the same line-break pattern used in
                // every multi-line alert in this class.
                var messageText = $"   \r\nAt Risk Reason: {customerLicense.SuspendedNote}";
                // Underscores in the subscription level's enum name become spaces, so a value
                // named A_B shows as "A B".
                messageText += $"   \r\nSubscription Level: {customerLicense.SubscriptionLevel.ToString().Replace("_", " ")}";

                try
                {
                    // SendAlert already logs dispatcher errors. This inner catch only sees errors
                    // from building the messages.
                    SendAlert("⚠ Contoso License At Risk of Suspension", messageText, PublishingResult.Warning);
                }
                catch (Exception ex)
                {
                    _logger?.LogError("The notification has been sent to the messaging server which replied with an error: " + ex.Message);
                }
            }
            catch (Exception ex)
            {
                _logger?.LogError("An error occurred while sending a notification: " + ex.Message);
            }
        }

        /// <summary>
        /// Unlike the at-risk and suspended alerts, this builds the per-system text itself through
        /// GetLicenseExpiredMessage and sends it straight to the dispatcher.
        /// </summary>
        public void SendLicenseExpiredMessage(License customerLicense)
        {
            try
            {
                var alertWebhooks = GetAlertWebhooks();

                if (alertWebhooks.Any())
                {
                    var webhooksBySystem = new Dictionary<MessagingSystem, string>();
                    var messagingSystems = alertWebhooks.Select(w => w.MessagingSystem).Distinct().ToList();

                    foreach (var messageSystemType in messagingSystems)
                    {
                        webhooksBySystem.Add(messageSystemType, GetLicenseExpiredMessage(customerLicense, messageSystemType));
                    }

                    try
                    {
                        NotificationDispatcher.SendNotification(alertWebhooks, webhooksBySystem);
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogError("The notification has been sent to the messaging server which replied with an error: " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger?.LogError("An error occurred while sending a notification: " + ex.Message);
            }
        }

        /// <summary>
        /// Same flow as SendLicenseExpiredMessage, with the Warning-styled near-expiration text.
        /// </summary>
        public void SendLicenseNearExpirationMessage(License customerLicense)
        {
            try
            {
                var alertWebhooks = GetAlertWebhooks();

                if (alertWebhooks.Any())
                {
                    var webhooksBySystem = new Dictionary<MessagingSystem, string>();
                    var messagingSystems = alertWebhooks.Select(w => w.MessagingSystem).Distinct().ToList();

                    foreach (var messageSystemType in messagingSystems)
                    {
                        webhooksBySystem.Add(messageSystemType, GetLicenseNearExpirationMessage(customerLicense, messageSystemType));
                    }

                    try
                    {
                        NotificationDispatcher.SendNotification(alertWebhooks, webhooksBySystem);
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogError("The notification has been sent to the messaging server which replied with an error: " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger?.LogError("An error occurred while sending a notification: " + ex.Message);
            }
        }

        /// <summary>
        /// A fixed opening sentence plus the suspension note and level, sent through SendAlert with
        /// the Failed result.
        /// </summary>
        public void SendLicenseSuspendedMessage(License customerLicense)
        {
            try
            {
                var messageText = "We're sorry, the last scheduled synchronization was aborted because your subscription has been suspended.";

                messageText += $"   \r\nSuspension Reason: {customerLicense.SuspendedNote}";
                messageText += $"   \r\nSubscription Level: {customerLicense.SubscriptionLevel.ToString().Replace("_", " ")}";

                try
                {
                    SendAlert("❌ Contoso License Suspended", messageText, PublishingResult.Failed);
                }
                catch (Exception ex)
                {
                    _logger?.LogError("The notification has been sent to the messaging server which replied with an error: " + ex.Message);
                }
            }
            catch (Exception ex)
            {
                _logger?.LogError("An error occurred while sending a notification: " + ex.Message);
            }
        }

        /// <summary>
        /// Sends one text to every configured webhook, with no filter on category, alert flag or
        /// messaging system. message must be non-null; a null message throws inside the try and is
        /// logged.
        /// </summary>
        public void SendMessage(IMessage message)
        {
            try
            {
                // Only the WebHook string of each entry is passed, so every system receives the
                // same message.ToString() text.
                NotificationDispatcher.SendNotification(Settings.NotificationWebhooks.Select(t => t.WebHook).ToList(), message.ToString());
            }
            catch (Exception ex)
            {
                _logger?.LogException("sending message", ex);
            }
        }

        /// <summary>
        /// Does nothing when the list is null or empty or the message is null or empty. When
        /// something is sent, it logs how many webhooks were addressed.
        /// </summary>
        public void SendNotifications(List<string> webhooks, string message)
        {
            try
            {
                // The ?. makes a null list compare as not greater than 0, so null skips the send
                // without throwing.
                if (webhooks?.Count > 0 && !string.IsNullOrEmpty(message))
                {
                    NotificationDispatcher.SendNotification(webhooks, message);
                    _logger?.LogInformation($"Sent notification to {webhooks.Count} webhook(s)");
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("sending notifications", ex);
            }
        }

        /// <summary>
        /// The per-system form of SendNotifications, for callers that already built one text per
        /// messaging system. Null or empty inputs are skipped.
        /// </summary>
        public void SendNotifications(List<NotificationWebhook> webhooks, Dictionary<MessagingSystem, string> messages)
        {
            try
            {
                if (webhooks?.Count > 0 && messages?.Count > 0)
                {
                    NotificationDispatcher.SendNotification(webhooks, messages);
                    _logger?.LogInformation($"Sent notification to {webhooks.Count} webhook(s) with system-specific formatting");
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("sending notifications with messaging system formatting", ex);
            }
        }

        /// <summary>
        /// Announces a successful self-upgrade to the alert webhooks. GetUpgradeSuccessMessage
        /// picks the release-notes link for each system.
        /// </summary>
        public void SendSuccessfulSelfUpgradeMessage(string releaseNumber)
        {
            try
            {
                var alertWebhooks = GetAlertWebhooks();

                if (alertWebhooks.Any())
                {
                    var webhooksBySystem = new Dictionary<MessagingSystem, string>();
                    var messagingSystems = alertWebhooks.Select(w => w.MessagingSystem).Distinct().ToList();

                    foreach (var messageSystemType in messagingSystems)
                    {
                        webhooksBySystem.Add(messageSystemType, GetUpgradeSuccessMessage(releaseNumber, messageSystemType));
                    }

                    try
                    {
                        NotificationDispatcher.SendNotification(alertWebhooks, webhooksBySystem);
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogError("The notification has been sent to the messaging server which replied with an error: " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger?.LogError("An error occurred while sending a notification: " + ex.Message);
            }
        }

        /// <summary>
        /// Sends a detailed notification message for the given notification to all appropriate webhooks.
        /// </summary>
        /// <param name="notif"></param>
        public void SendWebhookNotifications(Notification notif)
        {
            // Builds the detailed per-product message for one notification and sends it to the
            // per-product webhooks that match it.
            try
            {
                // detailed: true keeps only webhooks with PerProductNotifications set, and also
                // checks each webhook's product lists against notif.Product.
                var webhooksFilteredByCategory = FilterWebhooksByNotificationScope(Settings.NotificationWebhooks,
                    detailed: true, notification: notif);

                if (webhooksFilteredByCategory.Any())
                {
                    var webhooksBySystem = new Dictionary<MessagingSystem, string>();
                    var messagingSystems = webhooksFilteredByCategory.Select(w => w.MessagingSystem).Distinct().ToList();

                    foreach (var messageSystemType in messagingSystems)
                    {
                        // MSTeams and Slack share the IMessage builder. Their ToString output
                        // differs through the converters chosen for each system.
                        if (messageSystemType == MessagingSystem.MSTeams || messageSystemType == MessagingSystem.Slack)
                        {
                            webhooksBySystem.Add(messageSystemType, GetNotificationMessage(notif, messageSystemType).ToString());
                        }
                        else if (messageSystemType == MessagingSystem.MSTeamsWorkflow)
                        {
                            // MSTeamsWorkflow gets a full Adaptive Card. Any other system gets no
                            // entry and so receives no text.
                            webhooksBySystem.Add(messageSystemType, GetTeamsProductDeploymentMessage(notif));
                        }
                    }

                    try
                    {
                        NotificationDispatcher.SendNotification(webhooksFilteredByCategory, webhooksBySystem);
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogError("The notification has been sent to the messaging server which replied with an error: " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger?.LogError("An error occurred while sending a notification: " + ex.Message);
            }
        }

        /// <summary>
        /// Sends a summary notification message to all appropriate webhooks.
        /// </summary>
        public void SendWebhookNotifications()
        {
            // Report any network endpoint reachability failures.
            SendNetworkReachabilityAlert();

            // Send any messages about publishing success
            SendWebhookNotification(_notifCollector.GetItems(TaskKind.UpdateFullPublicationWithOnlineContent, PublishingResult.Success).ToList(),
                "✅ Updates Published With Full-Content");

            // Each call below sends one summary for one task kind and result. An empty list sends
            // nothing, and the Schedule context is appended to each title inside
            // SendWebhookNotification. The non-Intune groups run once; the Intune groups run once
            // per tenant further down.
            SendWebhookNotification(_notifCollector.GetItems(TaskKind.UpdateFullPublicationWithLocalContent, PublishingResult.Success).ToList(),
                "✅ Updates Published With Full-Content Using Local-Content");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.UpdateMetaPublication, PublishingResult.Success).ToList(),
                "✅ Updates Published With Meta-Data Only");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.UpdateRevision, PublishingResult.Success).ToList(),
                "✅ Updates Revised");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.UpdateExpiration, PublishingResult.Success).ToList(),
                "✅ Updates Expired");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.PackageCreationWithOnlineContent, PublishingResult.Success).ToList(),
                "✅ Applications Created");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.PackageCreationWithLocalContent, PublishingResult.Success).ToList(),
                "✅ Applications Created Using Local-Content");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.PackageUpdateWithOnlineContent, PublishingResult.Success).ToList(),
                "✅ Applications Updated");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.PackageUpdateWithLocalContent, PublishingResult.Success).ToList(),
                "✅ Applications Updated Using Local-Content");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.PackageRevision, PublishingResult.Success).ToList(),
                "✅ Applications Revised");

            // Send any messages about publishing failures
            SendWebhookNotification(_notifCollector.GetItems(TaskKind.UpdateFullPublicationWithOnlineContent, PublishingResult.Warning).ToList(),
                "⚠ Updates Publishing Failed");

            // Only some kinds have a Warning summary here. Warning items of other kinds, such as
            // UpdateMetaPublication, are not summarized by this method.
            SendWebhookNotification(_notifCollector.GetItems(TaskKind.UpdateRevision, PublishingResult.Warning).ToList(),
                "⚠ Updates Revision Failed");

            // Failure summaries follow the success and warning ones, so chat channels receive them
            // in this order.
            SendWebhookNotification(_notifCollector.GetItems(TaskKind.UpdateFullPublicationWithOnlineContent, PublishingResult.Failed).ToList(),
                "❌ Updates Publishing Failed");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.UpdateFullPublicationWithLocalContent, PublishingResult.Failed).ToList(),
                "❌ Updates Published With Full-Content Using Local-Content Failed");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.UpdateMetaPublication, PublishingResult.Failed).ToList(),
                "❌ Updates Publishing With Meta-Data Only Failed");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.UpdateRevision, PublishingResult.Failed).ToList(),
                "❌ Updates Revision Failed");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.UpdateExpiration, PublishingResult.Failed).ToList(),
                "❌ Updates Expiration Failed");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.PackageCreationWithOnlineContent, PublishingResult.Failed).ToList(),
                "❌ Applications Creation Failed");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.PackageCreationWithLocalContent, PublishingResult.Failed).ToList(),
                "❌ Applications Creation Using Local-Content Failed");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.PackageUpdateWithOnlineContent, PublishingResult.Failed).ToList(),
                "❌ Applications Updating Failed");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.PackageUpdateWithLocalContent, PublishingResult.Failed).ToList(),
                "❌ Applications Updating Using Local-Content Failed");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.PackageRevision, PublishingResult.Failed).ToList(),
                "❌ Applications Revision Failed");

            // Send any messages about auto-enabling

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.AutoEnrolledUpdate).ToList(),
                "✅ Updates Auto-Enabled");

            // The auto-enabled groups are read without a status filter. SendWebhookNotification
            // needs every item in a group to share one Status and TaskType, and throws
            // ArgumentOutOfRangeException out of this method when they differ.
            SendWebhookNotification(_notifCollector.GetItems(TaskKind.AutoEnrolledConfigMgrApplication).ToList(),
                "✅ ConfigMgr Applications Auto-Enabled");

            // Send any messages about not processing
            SendWebhookNotification(_notifCollector.GetItems(TaskKind.UpdatePaused, PublishingResult.Warning).ToList(),
                "⏸ Updates Not Processed");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.PackagePaused, PublishingResult.Warning).ToList(),
                "⏸ Applications Not Processed");

            SendWebhookNotification(_notifCollector.GetItems(TaskKind.PackageDelayed, PublishingResult.Warning).ToList(),
                "⏸ Applications Awaiting Delay");

            // Intune items are grouped per tenant, so each tenant gets its own summaries and the
            // MSTeamsWorkflow footer can show that tenant's name from the first item.
            var tenants = _notifCollector.GetTenants();

            // Every tenant goes through the same sequence of success, failure, auto-enable and
            // paused groups.
            foreach (var tenant in tenants)
            {
                // Send any messages about publishing success
                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneAppCreationWithOnlineContent, PublishingResult.Success, tenant).ToList(),
                    "✅ Intune Applications Created");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneAppCreationWithLocalContent, PublishingResult.Success, tenant).ToList(),
                    "✅ Intune Applications Created Using Local-Content");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneAppUpdateWithOnlineContent, PublishingResult.Success, tenant).ToList(),
                    "✅ Intune Applications Updated");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneAppUpdateWithLocalContent, PublishingResult.Success, tenant).ToList(),
                    "✅ Intune Applications Updated Using Local-Content");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneUpdateCreationWithOnlineContent, PublishingResult.Success, tenant).ToList(),
                    "✅ Intune Updates Created");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneUpdateCreationWithLocalContent, PublishingResult.Success, tenant).ToList(),
                    "✅ Intune Updates Created Using Local-Content");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneUpdateUpdateWithOnlineContent, PublishingResult.Success, tenant).ToList(),
                    "✅ Intune Updates Updated");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneUpdateUpdateWithLocalContent, PublishingResult.Success, tenant).ToList(),
                    "✅ Intune Updates Updated Using Local-Content");

                // Send any messages about publishing failures
                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneAppCreationWithOnlineContent, PublishingResult.Failed, tenant).ToList(),
                    "❌ Intune Applications Creation Failed");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneAppCreationWithLocalContent, PublishingResult.Failed, tenant).ToList(),
                    "❌ Intune Applications Creation Using Local-Content Failed");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneAppUpdateWithOnlineContent, PublishingResult.Failed, tenant).ToList(),
                    "❌ Intune Applications Updating Failed");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneAppUpdateWithLocalContent, PublishingResult.Failed, tenant).ToList(),
                    "❌ Intune Applications Updating Using Local-Content Failed");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneUpdateCreationWithOnlineContent, PublishingResult.Failed, tenant).ToList(),
                    "❌ Intune Updates Creation Failed");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneUpdateCreationWithLocalContent, PublishingResult.Failed, tenant).ToList(),
                    "❌ Intune Updates Creation Using Local-Content Failed");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneUpdateUpdateWithOnlineContent, PublishingResult.Failed, tenant).ToList(),
                    "❌ Intune Updates Updating Failed");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneUpdateUpdateWithLocalContent, PublishingResult.Failed, tenant).ToList(),
                    "❌ Intune Updates Updating Using Local-Content Failed");

                // Send any messages about auto-enabling
                SendWebhookNotification(_notifCollector.GetItems(TaskKind.AutoEnrolledIntuneApplication, tenant).ToList(),
                    "✅ Intune Applications Auto-Enabled");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.AutoEnrolledIntuneUpdate, tenant).ToList(),
                    "✅ Intune Updates Auto-Enabled");

                // Send any messages about not processing
                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneAppPaused, PublishingResult.Warning, tenant).ToList(),
                    "⏸ Intune Applications Not Processed");

                SendWebhookNotification(_notifCollector.GetItems(TaskKind.IntuneUpdatePaused, PublishingResult.Warning, tenant).ToList(),
                    "⏸ Intune Updates Not Processed");
            }
        }

        /// <summary>
        /// Sort the notifications logically.
        /// </summary>
        public void Sort()
        {
            // Sorts the stored notifications in place; the order comes from the collector's own
            // Sort.
            _notifCollector.Sort();
        }

        /// <summary>
        /// Check if a specific notification exists when the status is skipped. An example are jobs being deferred.
        /// </summary>
        /// <param name="taskKind">The task kind of the notification</param>
        /// <param name="title">The expected title of the notification</param>
        /// <returns></returns>
        public bool WarningNotificationExists(TaskKind taskKind, string title)
        {
            // True when the collector holds at least one warning item of this kind with this
            // title. Used to test whether, for example, a deferral has already been recorded.
            return _notifCollector.GetWarningItems(taskKind, title).Any();
        }

        #region "Methods used to create messages in Webhook format"

        /// <summary>
        /// Generate an alert container for Teams Adaptive Card messages
        /// </summary>
        private static TeamsMessageContainer GetAlertMessageContainer(string alertText, PublishingResult result)
        {
            // One container holding a single wrapped, bold TextBlock. Its background style and
            // text color both follow result.
            return new TeamsMessageContainer
            {
                Items = new Element[]
                {
                    new TextBlock
                    {
                        // Each backslash is doubled before it goes into the TextBlock, so C:\temp
                        // appears in the card text as C:\\temp. alertText must not be null, since
                        // Replace runs on it.
                        Text = alertText.Replace("\\", "\\\\"),
                        IsWrapped = true,
                        Color = GetTeamsAlertTextBlockColor(result),
                        Weight = TextBlockWeight.bolder
                    }
                },
                HasSeparatingLine = true,
                Spacing = ElementSpacing.Small,
                ElementStyle = GetTeamsAlertContainerStyle(result),
            };
        }

        /// <summary>
        /// Maps Success, Warning and Failed to one status image address each. Any other result
        /// gives an empty string, which the card's Image then receives as its URL.
        /// </summary>
        private static string GetMessageStatusIcon(PublishingResult result)
        {
            return result switch
            {
                PublishingResult.Success => "https://iili.io/JjeJoEx.png",
                PublishingResult.Warning => "https://iili.io/dzAJopj.png",
                PublishingResult.Failed => "https://iili.io/JjeJnBj.png",
                _ => string.Empty
            };
        }

        /// <summary>
        /// Get the alert message container style per the publishing result
        /// </summary>
        /// <param name="result">Publishing result</param>
        /// <returns>Alert message style</returns>
        private static ContainerStyle? GetTeamsAlertContainerStyle(PublishingResult result)
        {
            // good, warning and attention backgrounds for the three results. Others return null,
            // which leaves the container with its default style.
            return result switch
            {
                PublishingResult.Success => ContainerStyle.good,
                PublishingResult.Warning => ContainerStyle.warning,
                PublishingResult.Failed => ContainerStyle.attention,
                _ => null
            };
        }

        /// <summary>
        /// Get the text color per the publishing result
        /// </summary>
        /// <param name="result">Publishing result</param>
        /// <returns>Text color</returns>
        private static TextBlockColor? GetTeamsAlertTextBlockColor(PublishingResult result)
        {
            // Warning and Failed text both get the attention color. Success and others return
            // null, which keeps the default text color.
            return result switch
            {
                PublishingResult.Failed or PublishingResult.Warning => TextBlockColor.attention,
                _ => null,
            };
        }

        /// <summary>
        /// Generate a message header for Teams Adaptive Card messages
        /// </summary>
        /// <param name="header">Header content</param>
        /// <param name="status">Publishing result</param>
        /// <returns>Teams message container</returns>
        private static TeamsMessageColumnSet GetTeamsHeaderWithStatusIcon(string header, PublishingResult status)
        {
            // Two columns: the stretching header text on the left and the auto-width status icon
            // aligned to the right.
            return new TeamsMessageColumnSet
            {
                Columns = new Column[]
                {
                    new Column
                    {
                        Items = new Element[]
                        {
                            new TextBlock
                            {
                                Text = header,
                                Weight = TextBlockWeight.bolder,
                                Size = FontSize.large,
                                IsWrapped = true,
                            }
                        },
                        Width = "stretch",
                    },
                    new Column
                    {
                        Items = new Element[]
                        {
                            new Image
                            {
                                Url = GetMessageStatusIcon(status),
                                Size = ImageSize.Medium,
                                HorizontalAlignment = ElementAlignment.Right,
                            }
                        },
                        Width = "auto",
                    }
                },
                HasSeparatingLine = true,
            };
        }

        /// <summary>
        /// Shared footer for every MSTeamsWorkflow card: a logo column and a right-aligned column
        /// with the host, optional tenant and local time.
        /// </summary>
        private static TeamsMessageColumnSet GetTeamsMessageFooter(string tenantName)
        {
            // An empty tenantName gives no tenant part. Alerts pass string.Empty, so only product
            // and summary cards name a tenant.
            var tenantLink = !string.IsNullOrEmpty(tenantName)
                ? $". Intune Tenant: {GetMarkdownString(tenantName, MessagingSystem.MSTeamsWorkflow, isBold: true)}" : string.Empty;

            var velverenLogo = new Column
            {
                Items = new Element[]
                {
                    new Image
                   {
                        Url = "https://www.contoso.example/logo-short-landscape-light-background",
                        Size = ImageSize.Medium,
                        Width = "180px"
                    }
                },
                Width = "auto",
                VerticalContentAlignment = ElementAlignment.Center,
            };

            // The standard zone name is used unless daylight saving is in effect at this moment,
            // in which case the daylight name replaces it.
            var timeZone = TimeZone.CurrentTimeZone.StandardName;

            if (TimeZone.CurrentTimeZone.IsDaylightSavingTime(DateTime.Now))
                timeZone = TimeZone.CurrentTimeZone.DaylightName;

            var reportRun = new Column
            {
                Items = new Element[]
                 {
                     new TextBlock
                     {
                         // The host name is bold markdown. The tenant text built above is added
                         // directly after it.
                         Text = $"Report generated on {GetMarkdownString(GetComputerName(), MessagingSystem.MSTeamsWorkflow, isBold: true)}{tenantLink}",
                         Size = FontSize.small,
                         IsSubtle = true,
                         HorizontalAlignment = ElementAlignment.Right,
                         IsWrapped = true,
                         Spacing = ElementSpacing.None,
                     },
                     new TextBlock
                     {
                         Text = $"{DateTime.Now} ({timeZone})",
                         Size = FontSize.small,
                         IsSubtle = true,
                         HorizontalAlignment = ElementAlignment.Right,
                         Spacing = ElementSpacing.None,
                     },
                 },
                Width = "stretch",
                VerticalContentAlignment = ElementAlignment.Center,
            };

            return new TeamsMessageColumnSet
            {
                Columns = new Column[] { velverenLogo, reportRun },
                HasSeparatingLine = true,
                Spacing = ElementSpacing.None,
            };
        }

        #endregion "Methods used to create messages in Webhook format"

        /// <summary>
        /// disposing is true only from Dispose(). When it is false, no managed objects are touched.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    // Dispose managed state (managed objects).
                    NotificationDispatcher?.Dispose();
                }

                // Set even when disposing is false, so a later Dispose() call skips disposing the
                // dispatcher.
                _disposed = true;
            }
        }

        /// <summary>
        /// Filter the collection of webhooks to those that should receive the given notification.
        /// </summary>
        /// <param name="webHooks">The collection to be filtered.</param>
        /// <param name="detailed">Should only webhooks that desire the detailed notifications be included?</param>
        /// <param name="notification">The notification to filter by.</param>
        /// <returns>The collection of webhooks that should receive the given notification.</returns>
        private List<NotificationWebhook> FilterWebhooksByNotificationScope(List<NotificationWebhook> webHooks,
            bool detailed, Notification notification)
        {
            // A webhook is picked in three steps: its per-product setting must equal detailed, its
            // category must accept the status, and then the tenant and product rules are applied.
            var selectedWebhooks = new List<NotificationWebhook>();

            // notification must not be null; its fields are read in the log line before the loop.
            _logger?.LogDebug($"Filtering webhooks for notification {notification.TaskType} with status {notification.Status}");

            foreach (var webHook in webHooks)
            {
                // Per-product webhooks get only detailed messages and the others get only
                // summaries, so no webhook receives both forms of the same outcome.
                if (webHook.PerProductNotifications != detailed)
                {
                    _logger?.LogDebug($"Webhook {webHook.Label} delivery preference (PerProductNotifications={webHook.PerProductNotifications}) does not match notification scope (detailed={detailed}). Skipping...");
                }
                else if (webHook.MessageCategory == NotificationCategory.All ||
                    (webHook.MessageCategory == NotificationCategory.Error &&
                     (notification.Status == PublishingResult.Failed || notification.Status == PublishingResult.Warning)) ||
                    (webHook.MessageCategory == NotificationCategory.Success &&
                     notification.Status == PublishingResult.Success))
                {
                    // Reached when the category is All, or Error with a Failed or Warning status,
                    // or Success with a Success status. A Failed item therefore skips a
                    // Success-only webhook.
                    _logger?.LogDebug($"Webhook {webHook.Label} matches MessageCategory");
                    // A notification can fall into one or more of the four task categories. The
                    // four flags below are tested separately.
                    var isUpdateNotification = notification.TestNotificationCategory(TaskCategory.WsusUpdate);
                    var isConfigMgrNotification = notification.TestNotificationCategory(TaskCategory.ConfigMgrApp);
                    var isIntuneAppNotification = notification.TestNotificationCategory(TaskCategory.IntuneApp);
                    var isIntuneUpdateNotification = notification.TestNotificationCategory(TaskCategory.IntuneUpdate);

                    _logger?.LogDebug($"Notification categories: WSUS: {isUpdateNotification}, ConfigMgr: {isConfigMgrNotification}, IntuneApp: {isIntuneAppNotification}, IntuneUpdate: {isIntuneUpdateNotification}");

                    // A category counts only when the webhook includes that kind of notification
                    // and the notification belongs to it.
                    var webhookWantsUpdateNotification = webHook.IncludeUpdateNotifications && isUpdateNotification;
                    var webhookWantsConfigMgrNotification = webHook.IncludeConfigMgrNotifications && isConfigMgrNotification;
                    var webhookWantsIntuneAppNotification = webHook.IncludeIntuneAppNotifications && isIntuneAppNotification;
                    var webhookWantsIntuneUpdateNotification = webHook.IncludeIntuneUpdateNotifications && isIntuneUpdateNotification;

                    _logger?.LogDebug($"Webhook {webHook.Label} matches notification categories: Update: {webhookWantsUpdateNotification}, ConfigMgr: {webhookWantsConfigMgrNotification}, IntuneApp: {webhookWantsIntuneAppNotification}, IntuneUpdate: {webhookWantsIntuneUpdateNotification}");

                    // Tenant filtering applies only to Intune notifications. A webhook with no
                    // tenants accepts every tenant. A webhook listing tenants T1 and T2 skips an
                    // Intune item whose TenantId is T3, and still accepts any WSUS or ConfigMgr
                    // item.
                    bool matchesTenant = !(isIntuneAppNotification || isIntuneUpdateNotification) ||
                        !webHook.Tenants.Any() ||
                        webHook.Tenants.Any(t => t.Id == notification.TenantId);

                    // A tenant mismatch skips the webhook in both detailed and summary mode.
                    if (!matchesTenant)
                    {
                        _logger?.LogDebug($"Webhook {webHook.Label} does not match tenant. Skipping...");
                    }
                    else if (detailed)
                    {
                        _logger?.LogDebug($"Webhook {webHook.Label} is detailed");
                        // In detailed mode a wanted category also needs a product match: an empty
                        // product list for that category accepts every product, and otherwise
                        // Product must be in the list. A webhook that wants ConfigMgr items with
                        // ConfigMgrProducts ["P1"] takes P1 and skips P2.
                        if ((webhookWantsUpdateNotification && (!webHook.WsusProducts.Any() ||
                                webHook.WsusProducts.Contains(notification.Product))) ||
                            (webhookWantsConfigMgrNotification && (!webHook.ConfigMgrProducts.Any() ||
                                webHook.ConfigMgrProducts.Contains(notification.Product))) ||
                            (webhookWantsIntuneAppNotification && (!webHook.IntuneAppProducts.Any() ||
                                webHook.IntuneAppProducts.Contains(notification.Product))) ||
                            (webhookWantsIntuneUpdateNotification && (!webHook.IntuneUpdateProducts.Any() ||
                                webHook.IntuneUpdateProducts.Contains(notification.Product))))
                        {
                            selectedWebhooks.Add(webHook);
                            _logger?.LogDebug($"Webhook {webHook.Label} matches product.");
                        }
                    }
                    else
                    {
                        _logger?.LogDebug($"Webhook {webHook.Label} is not detailed");
                        // In summary mode products are not checked. One wanted category is enough,
                        // because a summary covers many products.
                        if (webhookWantsUpdateNotification || webhookWantsConfigMgrNotification ||
                            webhookWantsIntuneAppNotification || webhookWantsIntuneUpdateNotification)
                        {
                            selectedWebhooks.Add(webHook);
                            _logger?.LogDebug($"Webhook {webHook.Label} matches product.");
                        }
                    }
                }
            }

            // Returns a new list. The input list is left unchanged.
            _logger?.LogDebug($"Matched webhooks: {selectedWebhooks.Count}. Webhook names: {string.Join(", ", selectedWebhooks.Select(w => w.Label))}.");
            return selectedWebhooks;
        }

        /// <summary>
        /// Alert webhooks are chosen by IncludeAlertNotifications alone, without category, product
        /// or tenant filters.
        /// </summary>
        private List<NotificationWebhook> GetAlertWebhooks()
        {
            return Settings.NotificationWebhooks.Where(w => w.IncludeAlertNotifications).ToList();
        }

        /// <summary>
        /// Generate the network endpoint reachability alert message.
        /// </summary>
        internal string GetNetworkReachabilityMessage(EndpointReachabilityReport report,
            MessagingSystem provider)
        {
            // The failures are copied once; their count is used both in the heading and for the
            // early healthy branch.
            var failures = report.Failures.ToList();
            // Without a server name in the report, a generic phrase is used in the text.
            var targetName = string.IsNullOrWhiteSpace(report.ServerName)
                ? "the Publisher server"
                : report.ServerName;

            // No failures means the report reached here only because healthy results are being
            // reported, so the reachable endpoints are listed instead.
            if (failures.Count == 0)
            {
                // Only reachable results are counted. With 4 results all reachable the heading
                // reads "All 4 required network endpoints checked are reachable …".
                var message = GetMarkdownString($"All {report.Results.Count(r => r.IsReachable)} " +
                    $"required network endpoints checked are reachable from {targetName}", provider, isBold: true).ToString();

                foreach (var result in report.Results.Where(r => r.IsReachable))
                {
                    message += $"   \r\n{GetMarkdownString($"{result.Scheme}://{result.Address}", provider, isBold: true)}" +
                               $" - {GetMarkdownString(result.Reason, provider)}";
                }

                // The proxy line is added in both branches, so the reader can tell whether the
                // checks went through the configured proxy.
                message += $"   \r\nProxy: {(report.ProxyUsed ? "configured proxy used" : "direct connection")}";

                return GetAlertMessage("✅ Network Endpoints Reachable", message,
                    provider, PublishingResult.Success);
            }

            // With 5 results and 2 failures the heading reads "2 of 5 required network endpoints
            // could not be reached from …".
            var failureTextMessage = GetMarkdownString($"{failures.Count} of {report.Results.Count} required " +
                $"network endpoints could not be reached from {targetName}", provider, isBold: true).ToString();

            foreach (var result in failures)
            {
                // Critical failures are marked in their line, so they stand out from optional
                // endpoints.
                var critical = result.IsCritical ? " (required for synchronization)" : string.Empty;
                failureTextMessage += $"   \r\n{GetMarkdownString($"{result.Scheme}://{result.Address}", provider, isBold: true)}" +
                                      $" - {GetMarkdownString($"{result.Reason}{critical}. {result.Status}: {result.Detail}", provider)}";
            }

            failureTextMessage += $"   \r\nProxy: {(report.ProxyUsed ? "configured proxy used" : "direct connection")}";
            failureTextMessage += "   \r\nAllow these addresses through your firewall or proxy, then re-run the " +
                                  "check from the network icon in the Publisher console.";

            // Any critical failure makes the alert a failure. Failures that are all non-critical
            // give a warning, with the Warning styling.
            var alertTitle = report.HasCriticalFailures
                ? "❌ Required Network Endpoints Unreachable"
                : "⚠ Network Endpoints Unreachable";

            // The result follows the title: Failed with attention styling when any failure is
            // critical, otherwise Warning.
            return GetAlertMessage(alertTitle, failureTextMessage, provider,
                report.HasCriticalFailures ? PublishingResult.Failed : PublishingResult.Warning);
        }

        /// <summary>
        /// A bold heading with the certificate identifier, the error text, typical causes and a
        /// help link, sent with the Failed result.
        /// </summary>
        private string GetCertValidationMessage(CertValidationEvent validationEvent, MessagingSystem provider)
        {
            var message = GetMarkdownString($"Certificate validation failed for {validationEvent.Identifier}", provider, isBold: true).ToString();

            message += $"   \r\nError: {GetMarkdownString(validationEvent.Error, provider)}";
            message += $"   \r\nSome typical causes for this include packet inspection, firewall rules or root/intermediate certificate trust.";
            message += $"   \r\n{GetMarkdownLink("Learn more", "https://www.contoso.example/ui-doc-certvalidation", provider)}";

            return GetAlertMessage("❌ Certificate Validation Failed", message, provider, PublishingResult.Failed);
        }

        /// <summary>
        /// Built per provider because the bold and link markdown differ between systems.
        /// </summary>
        private string GetLicenseExpiredMessage(License customerLicense, MessagingSystem provider)
        {
            var messageText = "We're sorry, the last scheduled synchronization of Contoso's Publishing Service was aborted because ";
            // The expiration date is interpolated with the current culture's default formatting
            // and shown in bold.
            messageText += GetMarkdownString($"your subscription expired on {customerLicense.ExpirationDate}", provider, isBold: true).ToString();

            messageText += $"   \r\nSubscription Level: {customerLicense.SubscriptionLevel.ToString().Replace("_", " ")}";
            messageText += $"   \r\nDevice Count: {customerLicense.DevicesCount}";
            messageText += $"   \r\nTo continue to protect your infrastructure, please consider to renew your subscription. You can request a renewal quote here: ";
            messageText += GetMarkdownLink("https://www.contoso.example/request-quote", "https://www.contoso.example/request-quote", provider).ToString();
            messageText += $"   \r\n{GetMarkdownLink("Learn more about subscription levels", "https://www.contoso.example/faq/#subscription-comparisons", provider)}";

            return GetAlertMessage("❌ Contoso License Expired", messageText, provider, PublishingResult.Failed);
        }

        /// <summary>
        /// Uses the same lines as the expired message apart from the heading, the shorter link text
        /// and the title.
        /// </summary>
        private string GetLicenseNearExpirationMessage(License customerLicense, MessagingSystem provider)
        {
            // The near-expiration alert uses Warning so it shows warning styling, not failure
            // styling.
            var expiration = $"Your subscription expires on {customerLicense.ExpirationDate}";

            var message = GetMarkdownString(expiration, provider, isBold: true).ToString();

            message += $"   \r\nSubscription Level: {customerLicense.SubscriptionLevel.ToString().Replace("_", " ")}";
            message += $"   \r\nDevice Count: {customerLicense.DevicesCount}";
            message += $"   \r\nTo continue to protect your infrastructure, please consider to renew your subscription. You can request a renewal quote here: ";
            message += GetMarkdownLink("Request a quote", "https://www.contoso.example/request-quote", provider).ToString();
            message += $"   \r\n{GetMarkdownLink("Learn more about subscription levels", "https://www.contoso.example/faq/#subscription-comparisons", provider)}";

            return GetAlertMessage("⚠ Your License Will Expire Soon", message, provider, PublishingResult.Warning);
        }

        /// <summary>
        /// Builds the detailed MSTeams or Slack message for one notification. The header names the
        /// time, host and optional tenant, optional sections carry pause or delay dates, and one
        /// section holds the facts that have values. It throws for any other system, through
        /// GetFactConverter.
        /// </summary>
        private IMessage GetNotificationMessage(Notification notification, MessagingSystem provider)
        {
            var factConverter = GetFactConverter(provider);
            var sectionConverter = GetSectionConverter(provider);

            var computerName = GetMarkdownString(GetComputerName(), provider, isBold: true).ToString();
            var publicationType = GetPublicationType(notification);

            var timeZone = TimeZone.CurrentTimeZone.IsDaylightSavingTime(DateTime.Now) ?
                TimeZone.CurrentTimeZone.DaylightName : TimeZone.CurrentTimeZone.StandardName;

            var tenantLink = !string.IsNullOrEmpty(notification.TenantFriendlyName)
                ? $" (Tenant: {GetMarkdownString(notification.TenantFriendlyName, provider, isBold: true)})" : string.Empty;

            // The emoji prefix from GetNotificationTitle comes before the notification's own
            // title.
            var title = $"{GetNotificationTitle(notification.Status, notification.TaskType)}"
               + notification.Title;

            var text = $"Report as of {DateTime.Now} ({timeZone}) from {computerName}{tenantLink}";

            // GetMessage decides whether a TeamsMessage or a SlackMessage is built. Its sections
            // are added below.
            var postMessage = GetMessage(title, GetMarkdownString(text, provider), provider);
            // Release-notes link named after the notification title. It is added only when both
            // its text and MoreInfoURL are non-empty.
            var messageLink = GetMarkdownLink(notification.Title, notification.MoreInfoURL, provider);

            if (notification.TaskType == TaskKind.AutoEnrolledIntuneApplication ||
                notification.TaskType == TaskKind.AutoEnrolledIntuneUpdate ||
                notification.TaskType == TaskKind.AutoEnrolledConfigMgrApplication ||
                notification.TaskType == TaskKind.AutoEnrolledUpdate)
            {
                // Auto-enabled items show "Vendor - Product" as the link text instead of their
                // title.
                messageLink.Text = $"{notification.Vendor} - {notification.Product}";
            }

            // Add resume date, if appropriate
            if (notification.TaskType == TaskKind.UpdatePaused ||
                notification.TaskType == TaskKind.PackagePaused ||
                notification.TaskType == TaskKind.IntuneAppPaused ||
                notification.TaskType == TaskKind.IntuneUpdatePaused)
            {
                // A paused item gets its own section with the date publishing resumes, in the
                // short date format of the current culture.
                var section = new Section(this.GetMarkdownString(provider), GetMarkdownString(notification.Title, provider), sectionConverter);
                section.Facts.Add(new Fact("Publishing will resume after", GetMarkdownString(notification.ResumeDate.ToShortDateString(), provider), factConverter));
                postMessage.Sections.Add(section);
            }

            if (notification.TaskType == TaskKind.PackageDelayed)
            {
                var section = new Section(this.GetMarkdownString(provider), GetMarkdownString(notification.Title, provider), sectionConverter);
                section.Facts.Add(new Fact("Delay ends after", GetMarkdownString(notification.ResumeDate.ToShortDateString(), provider), factConverter));
                postMessage.Sections.Add(section);
            }

            // The main section has no title or text of its own. Each fact below is added only when
            // it has a value.
            var publicationSection = new Section(this.GetMarkdownString(provider), this.GetMarkdownString(provider), sectionConverter);

            // An auto-enabled item whose title is empty still gets the link, because its text was
            // replaced above.
            if (!string.IsNullOrEmpty(messageLink.Text) && !string.IsNullOrEmpty(notification.MoreInfoURL))
                publicationSection.Facts.Add(new Fact("Release Notes", messageLink, factConverter));

            // Size 0 or less is left out. Larger sizes are formatted by
            // FileSystem.GetFormattedFileSize.
            if (notification.Size > 0)
                publicationSection.Facts.Add(new Fact("Size", GetMarkdownString(FileSystem.GetFormattedFileSize(notification.Size), provider), factConverter));

            if (notification.IntuneAssignments.Count > 0)
            {
                // Sort reorders the notification's own assignment list in place before it is
                // formatted.
                notification.IntuneAssignments.Sort();
                publicationSection.Facts.Add(new Fact("Assignments", GetMarkdownString(notification.GetTextFormatedIntuneAssignments(provider), provider), factConverter));
            }

            if (!string.IsNullOrEmpty(publicationType))
                publicationSection.Facts.Add(new Fact("Type", GetMarkdownString($"{publicationType}", provider), factConverter));

            if (!string.IsNullOrEmpty(notification.Severity))
                publicationSection.Facts.Add(new Fact("Severity", GetMarkdownString($"{notification.Severity}", provider), factConverter));

            if (!string.IsNullOrEmpty(notification.Classification))
                publicationSection.Facts.Add(new Fact("Classification", GetMarkdownString($"{notification.Classification}", provider), factConverter));

            if (notification.CVEids.Count > 0)
                publicationSection.Facts.Add(new Fact("CVE", GetMarkdownString($"{notification.GetCveMarkdownLink(GetMarkdownConverter(provider))}", provider), factConverter));

            // Only add an error if the status is failed or warning
            if (notification.Status == PublishingResult.Failed || notification.Status == PublishingResult.Warning)
            {
                // The error fact needs a Failed or Warning status and a non-empty message.
                // Backslashes are doubled as in the alert container.
                if (!string.IsNullOrEmpty(notification.ErrorMessage))
                    publicationSection.Facts.Add(new Fact("Error", GetMarkdownString(notification.ErrorMessage.Replace("\\", "\\\\"), provider), factConverter));
            }

            postMessage.Sections.Add(publicationSection);

            return postMessage;
        }

        /// <summary>
        /// The summary form for MSTeams and Slack: a fixed header with time and host, followed by
        /// the grouped sections. The group title goes into the sections, not the message title.
        /// </summary>
        private IMessage GetNotificationMessage(ICollection<Notification> notifications, string title, MessagingSystem provider)
        {
            var factConverter = GetFactConverter(provider);
            var sectionConverter = GetSectionConverter(provider);

            var computerName = GetMarkdownString(GetComputerName(), provider, isBold: true).ToString();

            var timeZone = TimeZone.CurrentTimeZone.StandardName;

            if (TimeZone.CurrentTimeZone.IsDaylightSavingTime(DateTime.Now))
                timeZone = TimeZone.CurrentTimeZone.DaylightName;

            // The message title is the generic report heading. The Schedule-appended group title
            // appears in the first section.
            var postMessage = GetMessage("Report from Contoso Publishing Service",
                GetMarkdownString($"Report as of {DateTime.Now} ({timeZone}) from {computerName}", provider), provider);

            // GetSections applies the per-system item limit, so long groups end with a count of
            // hidden items.
            postMessage.Sections.AddRange(GetSections(notifications.ToList(), title, provider));

            return postMessage;
        }

        /// <summary>
        /// Only the update publication kinds have a type label. Every other kind gives an empty
        /// string, which leaves out the Type fact or row.
        /// </summary>
        private string GetPublicationType(Notification notif)
        {
            var publicationType = string.Empty;

            switch (notif.TaskType)
            {
                case TaskKind.UpdateFullPublicationWithOnlineContent:
                case TaskKind.UpdateFullPublicationWithLocalContent:
                    publicationType = "Full-Content";
                    break;
                case TaskKind.UpdateMetaPublication:
                    publicationType = "Metadata Only";
                    break;
            }

            return publicationType;
        }

        /// <summary>
        /// Lists one section per notification up to a limit, then adds a count of the rest. With
        /// maxItems 10 and showCount 9, 15 items show items 0 to 8 and a line "6 other items have
        /// been processed"; exactly 10 items are all shown with no extra line.
        /// </summary>
        private List<Section> GetSections(List<Notification> notifications, string sectionTitle, MessagingSystem msgSystem, int maxItems, int showCount)
        {
            var sections = new List<Section>();

            var first = true;
            // Above the limit, the last index shown is maxItems - 2, so maxItems - 1 items are
            // shown, which equals showCount for both callers. At or below the limit every item is
            // shown.
            var lastNotificationIndex = notifications.Count > maxItems ? maxItems - 2 : notifications.Count - 1;

            for (var i = 0; i <= lastNotificationIndex; i++)
            {
                var notif = notifications[i];
                try
                {
                    var message = this.GetMarkdownString(msgSystem);

                    // On MSTeams the group heading "Title (count):" becomes the bold text of the
                    // first item's own section.
                    if (first && msgSystem == MessagingSystem.MSTeams)
                    {
                        message.Text = $"{sectionTitle} ({notifications.Count}):";
                        message.IsBold = true;
                    }
                    else if (first && msgSystem == MessagingSystem.Slack)
                    {
                        // On Slack the heading is a separate section added before the first item,
                        // so first is cleared here and the later Teams-only checks do not apply.
                        message = GetMarkdownString($"{sectionTitle} ({notifications.Count}):", msgSystem, isBold: true);
                        sections.Add(new Section(message, null, GetSectionConverter(msgSystem)));
                        first = false;
                    }

                    MarkdownElement markdwonTitle;

                    if (string.IsNullOrEmpty(notif.Title))
                        markdwonTitle = GetMarkdownString($"{notif.Vendor} - {notif.Product}", msgSystem, isBold: true, isBulletedList: true);
                    else
                        markdwonTitle = GetMarkdownString(notif.Title, msgSystem, isBold: true, isBulletedList: true);

                    // The item's link text is the bold bullet form of its title, or "Vendor -
                    // Product" when the title is empty.
                    var messageLink = GetMarkdownLink(markdwonTitle.ToString(), notif.MoreInfoURL, msgSystem);

                    // Only MSTeams sections get the message text; Slack sections carry just the
                    // link.
                    var section = new Section(msgSystem == MessagingSystem.MSTeams ? message : null, messageLink, GetSectionConverter(msgSystem));

                    // Only the first Teams section starts a group. first is still true at this
                    // point only on MSTeams.
                    if (first && msgSystem == MessagingSystem.MSTeams)
                        section.IsStartGroup = true;

                    first = false;
                    sections.Add(section);
                }
                catch
                {
                }
            }

            // The hidden-items line is added only when the list was cut short, that is when the
            // last index shown is not the last item.
            if (lastNotificationIndex != notifications.Count - 1)
            {
                // Hidden count = total - showCount. For Slack, 50 items show 38 and report 12.
                var notificationsRemaining = notifications.Count - showCount;
                var messageHiddenItems = $"{notificationsRemaining} other items have been processed. See the email report for further details.";

                var hiddenMessage = GetMarkdownString(messageHiddenItems, msgSystem, isBold: false);
                var hiddenTitle = this.GetMarkdownString(msgSystem);

                var section = new Section(hiddenMessage, hiddenTitle, GetSectionConverter(msgSystem));

                sections.Add(section);
            }

            return sections;
        }

        /// <summary>
        /// Chooses the item limit for each system. Any other system throws.
        /// </summary>
        private List<Section> GetSections(List<Notification> notifications, string sectionTitle, MessagingSystem msgSystem)
        {
            return msgSystem switch
            {
                MessagingSystem.MSTeams => GetTeamsSections(notifications, sectionTitle),
                MessagingSystem.Slack => GetSlackSections(notifications, sectionTitle),
                _ => throw new ArgumentOutOfRangeException(nameof(msgSystem))
            };
        }

        private List<Section> GetSlackSections(List<Notification> notifications,
            string sectionTitle)
        {
            // Slack groups show at most 38 items before the hidden-items line.
            return GetSections(notifications, sectionTitle, MessagingSystem.Slack, maxItems: 39, showCount: 38);
        }

        /// <summary>
        /// The SMTP error text and a troubleshooting link are put in one paragraph, sent with the
        /// Failed result.
        /// </summary>
        private string GetSmtpSendErrorMessage(string exceptionMessage, MessagingSystem provider)
        {
            var title = "❌ Fail to send the email report";
            var alertText = GetMarkdownString($"An error occurred while sending the email report: {exceptionMessage}." +
                $" Please see our KB to troubleshoot: {GetMarkdownLink("SMTP errors", "https://www.contoso.example/ui-doc-troubleshooting-smtp-email-sending", provider)}", provider).ToString();

            return GetAlertMessage(title, alertText, provider, PublishingResult.Failed);
        }

        /// <summary>
        /// The shared alert card for MSTeamsWorkflow: header with status icon, styled alert text,
        /// and a footer with no tenant.
        /// </summary>
        private string GetTeamsAlertMessage(string title, string alertText, PublishingResult result)
        {
            var message = new TeamsAdaptiveCardMessage();

            message.Attachments = new TeamsMessageAttachment[]{
                new TeamsMessageAttachment
                {
                    Content = new TeamsMessageContent
                    {
                        Body = new TeamsMessageSetContainer[]
                        {
                            GetTeamsHeaderWithStatusIcon(title, result),
                            GetAlertMessageContainer(alertText, result),
                            GetTeamsMessageFooter(string.Empty),
                        }
                    }
                }
            };

            return JsonConvert.SerializeObject(message);
        }

        /// <summary>
        /// Builds the detailed MSTeamsWorkflow card for one product: icon and status columns,
        /// title, a property table, any error box, an assignments table for successful items, and a
        /// footer with the tenant.
        /// </summary>
        private string GetTeamsProductDeploymentMessage(Notification notif)
        {
            var message = new TeamsAdaptiveCardMessage();

            var messageContainers = new List<TextBlock>();
            var messageSets = new List<TeamsMessageSetContainer>();

            var productColumns = new List<Column>();

            // The product icon column is added only for a non-empty IconUrl that IsUrl accepts, so
            // a bad value drops the icon instead of adding a broken image.
            if (!string.IsNullOrEmpty(notif.IconUrl) && notif.IconUrl.IsUrl())
            {
                productColumns.Add(new Column
                {
                    Items = new Element[]
                    {
                        new Image
                        {
                            Url = notif.IconUrl,
                            Size = ImageSize.Medium
                        }
                    },
                    Width = "auto",
                });
            }

            // The status icon column is always present.
            productColumns.Add(new Column
            {
                Items = new Element[]
                {
                    new Image
                    {
                        Url = GetMessageStatusIcon(notif.Status),
                        Size = ImageSize.Medium,
                        HorizontalAlignment = ElementAlignment.Right,
                    }
                },
            });

            var productTitleColumns = new List<Column>();

            // Category description line above the product name in large bold heading style.
            productTitleColumns.Add(new Column
            {
                Items = new Element[]
                {
                    new TextBlock
                    {
                        Text = "Deployment update - " + notif.GetNotificationCategoryDescription(),
                        IsSubtle = true,
                        Size = FontSize.small
                    },
                    new TextBlock
                    {
                        Text = notif.Product,
                        Size = FontSize.large,
                        Weight = TextBlockWeight.bolder,
                        ElementStyle = TextBlockStyle.heading,
                        Spacing = ElementSpacing.None,
                    },
                },
                Width = "auto",
            });

            messageSets.Add(new TeamsMessageColumnSet
            {
                Columns = productColumns.ToArray()
            });

            messageSets.Add(new TeamsMessageColumnSet
            {
                Columns = productTitleColumns.ToArray()
            });

            // Version is always the first row. Type, Paused or Delayed, Classification, Severity
            // and Size follow when they apply, then Time, CVE and Release Notes.
            var rows = new List<TableRow>()
            {
                new TableRow
                {
                    Cells = new TableCell[]
                    {
                        new TableCell("Version:", true, TextBlockStyle.heading, null, null, true),
                        new TableCell(notif.Version, null, null, null, TextBlockWeight.bolder, true),
                    }
                }
            };

            // Adds the Type row only for the update publication kinds, the same rule as the Type
            // fact in GetNotificationMessage.
            var publicationType = GetPublicationType(notif);

            if (!string.IsNullOrEmpty(publicationType))
            {
                rows.Add(new TableRow
                {
                    Cells = new TableCell[]
                    {
                        new TableCell("Type:", true, TextBlockStyle.heading, null, null, true),
                        new TableCell(publicationType, null, null, null, TextBlockWeight.bolder, true),
                    }
                });
            }

            // Add resume date, if appropriate
            if (notif.TaskType == TaskKind.UpdatePaused ||
                notif.TaskType == TaskKind.PackagePaused ||
                notif.TaskType == TaskKind.IntuneAppPaused ||
                notif.TaskType == TaskKind.IntuneUpdatePaused)
            {
                // The resume date uses the short date format of the current culture.
                var messageDeferText = $"Publishing will resume after {GetMarkdownString(notif.ResumeDate.ToShortDateString(), MessagingSystem.MSTeamsWorkflow)}";
                rows.Add(new TableRow
                {
                    Cells = new TableCell[]
                    {
                        new TableCell("Paused:", true, TextBlockStyle.heading, null, null, true),
                        new TableCell(messageDeferText, null, null, true, TextBlockWeight.bolder, true),
                    }
                });
            }

            // Add resume date, if appropriate
            if (notif.TaskType == TaskKind.PackageDelayed)
            {
                var messageDeferText = $"Delay ends after {GetMarkdownString(notif.ResumeDate.ToShortDateString(), MessagingSystem.MSTeamsWorkflow)}";

                rows.Add(new TableRow
                {
                    Cells = new TableCell[]
                    {
                        new TableCell("Delayed:", true, TextBlockStyle.heading, null, null, true),
                        new TableCell(messageDeferText, null, null, true, TextBlockWeight.bolder, true),
                    }
                });
            }

            if (!string.IsNullOrEmpty(notif.Classification))
            {
                rows.Add(new TableRow
                {
                    Cells = new TableCell[]
                    {
                        new TableCell("Classification:", true, TextBlockStyle.heading, null, null, true),
                        new TableCell(
                            notif.Classification, null, null, null, TextBlockWeight.bolder, true),
                    }
                });
            }

            if (!string.IsNullOrEmpty(notif.Severity))
            {
                rows.Add(new TableRow
                {
                    Cells = new TableCell[]
                    {
                        new TableCell("Severity:", true, TextBlockStyle.heading, null, null, true),
                        new TableCell(
                            notif.Severity, null, null, null, TextBlockWeight.bolder, true),
                    }
                });
            }

            if (notif.Size > 0)
            {
                rows.Add(new TableRow
                {
                    Cells = new TableCell[]
                    {
                        new TableCell(
                            "Size:",
                            true, TextBlockStyle.heading, null, null, true),
                        new TableCell(
                            FileSystem.GetFormattedFileSize(notif.Size),
                            null, null, null, TextBlockWeight.bolder, true),
                    }
                });
            }

            // The time row is always added. The time is converted to UTC and formatted with the
            // current culture's date separator and AM/PM designator.
            rows.Add(new TableRow
                {
                    Cells = new TableCell[]
                    {
                        new TableCell(
                            "Time:",
                            true, TextBlockStyle.heading, null, null, true),
                        new TableCell(
                            notif.WhenHappened.ToUniversalTime().ToString("M/d/y h:mm:ss tt UTC"),
                            null, null, null, TextBlockWeight.bolder, true),
                    }
                });

            // The CVE row holds markdown links built with the workflow converter.
            if (notif.CVEids.Count > 0)
            {
                rows.Add(new TableRow
                {
                    Cells = new TableCell[]
                    {
                        new TableCell(
                            "CVE:",
                            true, TextBlockStyle.heading, null, null, true),
                        new TableCell(
                            GetMarkdownString(notif.GetCveMarkdownLink(GetMarkdownConverter(MessagingSystem.MSTeamsWorkflow)),
                            MessagingSystem.MSTeamsWorkflow).ToString(),
                            null, null, true, TextBlockWeight.bolder, true),
                    }
                });
            }

            // The release-notes row needs a non-whitespace URL; the link text is the notification
            // title.
            if (!String.IsNullOrWhiteSpace(notif.MoreInfoURL))
            {
                rows.Add(new TableRow
                {
                    Cells = new TableCell[]
                    {
                        new TableCell(
                            "Release Notes:",
                            true, TextBlockStyle.heading, null, null, true),
                        new TableCell(
                            GetMarkdownLink(notif.Title, notif.MoreInfoURL, MessagingSystem.MSTeamsWorkflow).ToString(),
                            null, null, true, TextBlockWeight.bolder, true),
                    }
                });
            }

            // The property table has two columns, with the value column three times the width of
            // the label column.
            var productTable = new Table
            {
                HasSeparatingLine = true,
                GridStyle = TableGridStyle.emphasis,
                VerticalCellContentAlignment = ElementAlignment.Center,
                FirstRowAsHeader = false,
                Columns = new TableColumn[]
                {
                    // Property column
                    new TableColumn(1),

                    // Value column
                    new TableColumn(3)
                },
                Rows = rows.ToArray()
            };

            messageSets.Add(productTable);

            // Any non-empty error is shown whatever the status. Its container is styled by the
            // status, so a Success item with an error message gets good styling.
            if (!string.IsNullOrEmpty(notif.ErrorMessage))
                messageSets.Add(GetAlertMessageContainer(notif.ErrorMessage, notif.Status));

            // Add assignments table
            if (notif.Status == PublishingResult.Success &&
                notif.IntuneAssignments.Any(a => !string.IsNullOrWhiteSpace(a.GroupName)))
            {
                // The Assignments heading and table are added only for Success items with at least
                // one assignment that names a group.
                messageSets.Add(new TeamsMessageContainer
                {
                    Items = new Element[]
                    {
                        new TextBlock
                        {
                            Text = "Assignments",
                            Size = FontSize.large,
                            ElementStyle = TextBlockStyle.heading,
                            Weight = TextBlockWeight.bolder,
                            IsWrapped = true
                        }
                    },
                    HasSeparatingLine = true,
                });

                // Source, Intent and Mode are default width; Group is given width 4.
                var assignmentTable = new Table
                {
                    Columns = new TableColumn[]
                    {
                        // Source column
                        new TableColumn(),
                        // Intent column
                        new TableColumn(),
                        // Mode column
                        new TableColumn(),
                        // Group column
                        new TableColumn(4)
                    },
                    HasSeparatingLine = true
                };

                // Create assignment table header
                var assignmentRows = new List<TableRow>();

                assignmentRows.Add(new TableRow
                {
                    Cells = new TableCell[]
                    {
                    new TableCell("Source", true, TextBlockStyle.heading, null, null, null),
                    new TableCell("Intent", true, TextBlockStyle.heading, null, null, null),
                    new TableCell("Mode", true, TextBlockStyle.heading, null, null, null),
                    new TableCell("Group", true, TextBlockStyle.heading, null, null, null),
                    }
                });

                // Create assignment table values
                foreach (var assignment in notif.IntuneAssignments.Where(a => !string.IsNullOrWhiteSpace(a.GroupName)))
                {
                    // Intent is title-cased with the current culture, so "required" shows as
                    // "Required". Assignments without a group name are left out.
                    assignmentRows.Add(new TableRow
                    {
                        Cells = new TableCell[]
                        {
                        new TableCell(assignment.Source.ToString(), null, null, null, null, null),
                        new TableCell(CultureInfo.CurrentCulture.TextInfo.ToTitleCase(assignment.Intent), null, null, null, null, null),
                        new TableCell(assignment.Mode.ToString(), null, null, null, null, null),
                        new TableCell(assignment.GroupName, null, null, true, null, null),
                        }
                    });
                }

                assignmentTable.Rows = assignmentRows.ToArray();
                messageSets.Add(assignmentTable);
            }

            // The footer names the notification's tenant when it has one.
            messageSets.Add(GetTeamsMessageFooter(notif.TenantFriendlyName));

            var adaptiveCardMessage = new TeamsAdaptiveCardMessage
            {
                Attachments = new TeamsMessageAttachment[]{
                    new TeamsMessageAttachment
                    {
                        Content = new TeamsMessageContent
                        {
                            Body = messageSets.ToArray()
                        }
                    }
                }
            };

            // The card objects are serialized as the JSON body for the workflow webhook.
            var jsonMessage = JsonConvert.SerializeObject(adaptiveCardMessage);

            return jsonMessage;
        }

        private List<Section> GetTeamsSections(List<Notification> notifications, string sectionTitle)
        {
            // MSTeams groups show at most 9 items before the hidden-items line.
            return GetSections(notifications, sectionTitle, MessagingSystem.MSTeams, maxItems: 10, showCount: 9);
        }

        /// <summary>
        /// Summary card for a group sharing one status: header with the title and count, a sorted
        /// product table, and a footer. notifications must be non-empty because First() is called.
        /// </summary>
        private string GetTeamsSummaryMessage(ICollection<Notification> notifications, string title)
        {
            // The first item's status sets the header icon. SendWebhookNotification has already
            // checked that the whole group shares it.
            var result = notifications.First().Status;

            var message = new TeamsAdaptiveCardMessage();

            var messageContainers = new List<TextBlock>();
            var messageSets = new List<TeamsMessageSetContainer>()
            {
                GetTeamsHeaderWithStatusIcon($"{title} ({notifications.Count})", result)
            };

            var productTable = new Table
            {
                Columns = new TableColumn[]
                {
                    // Icon column
                    new TableColumn(1),
                    // Product column
                    new TableColumn(5),
                    // Severity column
                    new TableColumn(3),
                    // Classification column
                    new TableColumn(3),
                    // CVE column
                    new TableColumn(2),
                },
                HasSeparatingLine = true,
                GridStyle = TableGridStyle.emphasis,
                VerticalCellContentAlignment = ElementAlignment.Center,
            };  

            var rows = new List<TableRow>
            {
                new TableRow
                {
                    Cells = new TableCell[]
                    {
                        new TableCell(string.Empty, true, TextBlockStyle.heading, null, null, null),
                        new TableCell("Product", true, TextBlockStyle.heading, null, null, null),
                        new TableCell("Severity", true, TextBlockStyle.heading, null, null, null),
                        new TableCell("Classification", true, TextBlockStyle.heading, null, null, null),
                        new TableCell("CVEs", true, TextBlockStyle.heading, null, null, null),
                    }
                }
            };

            // Rows are sorted by title, or by "Vendor - Product" when the title is empty, the same
            // text that is shown in the row.
            foreach (var notif in notifications.OrderBy(n => string.IsNullOrEmpty(n.Title) ? $"{n.Vendor} - {n.Product}" : n.Title))
            {
                var iconCellValue = new TableCell(
                    string.Empty, null, null, null, null, null);

                // An invalid or missing IconUrl leaves the icon cell empty instead of dropping the
                // cell, so columns stay aligned.
                if (!string.IsNullOrEmpty(notif.IconUrl) && notif.IconUrl.IsUrl())
                {
                    iconCellValue.Items = new CardElement[]
                    {
                        new Image
                        {
                            Url = notif.IconUrl,
                            Size = ImageSize.Auto
                        }
                    };
                }

                rows.Add(new TableRow
                {
                    Cells = new TableCell[]
                    {
                        iconCellValue,
                        new TableCell(
                            string.IsNullOrEmpty(notif.Title) ?
                            GetMarkdownLink($"{notif.Vendor} - {notif.Product}",
                            notif.MoreInfoURL, MessagingSystem.MSTeamsWorkflow).ToString()
                            : GetMarkdownLink(notif.Title, notif.MoreInfoURL, MessagingSystem.MSTeamsWorkflow).ToString(),
                            null, null, true, null, null),
                        new TableCell(notif.Severity, null, null, null, null, null),
                        new TableCell(notif.Classification, null, null, null, null, null),
                        new TableCell(notif.CVEids.Count.ToString(), null, null, null, null, null)
                    }
                });
            }

            productTable.Rows = rows.ToArray();

            messageSets.Add(productTable);
            // The footer tenant is taken from the first item. The per-tenant loop in
            // SendWebhookNotifications puts every Intune item in a group under one tenant.
            messageSets.Add(GetTeamsMessageFooter(notifications.First().TenantFriendlyName));

            message.Attachments = new TeamsMessageAttachment[]
            {
                new TeamsMessageAttachment
                {
                    Content = new TeamsMessageContent
                    {
                        Body = messageSets.ToArray()
                    }
                }
            };

            var jsonMessage = JsonConvert.SerializeObject(message);

            return jsonMessage;
        }

        /// <summary>
        /// Links to technical support and names this host, sent with the Failed result.
        /// </summary>
        private string GetUpgradeFailureMessage(string releaseNumber, MessagingSystem provider)
        {
            var link = "https://www.contoso.example/technical-support";
            var text = $"   \r\nYou can contact our {GetMarkdownLink("technical support", link, provider)}";

            text += $"   \r\nPublisher Instance: {GetMarkdownString(GetComputerName(), provider, isBold: true)}";

            return GetAlertMessage($"❌ Contoso Publisher has failed to upgrade to version:  {releaseNumber}", text, provider, PublishingResult.Failed);
        }

        private string GetUpgradeSuccessMessage(string releaseNumber, MessagingSystem provider)
        {
            // The release number's last character picks one of two release-notes links. "5.10"
            // ends in 0 and gets the first; "5.11" gets the second.
            var link = releaseNumber.EndsWith("0") ? "https://www.contoso.example/ui-doc-prod-release-notes" : "https://www.contoso.example/ui-doc-preview-release-notes";
            var text = $"   \r\nTo see what exciting new features have been added, read our {GetMarkdownLink("Release Notes", link, provider)}";

            text += $"   \r\nPublisher Instance: {GetMarkdownString(GetComputerName(), provider, isBold: true)}";

            return GetAlertMessage($"✅ Contoso Publisher has been upgraded to version: {releaseNumber}", text, provider, PublishingResult.Success);
        }

        /// <summary>
        /// Sends one grouped summary to the non-per-product webhooks that match. The first
        /// notification stands for the group in filtering, so the group must share TaskType and
        /// Status.
        /// </summary>
        private void SendWebhookNotification(List<Notification> notifications, string title)
        {
            // The Schedule context is appended before anything else, so every system's message
            // carries it.
            title = AppendScheduleContext(title);

            // An empty group sends nothing and does not check anything.
            if (notifications.Any())
            {
                var firstNotification = notifications.FirstOrDefault();

                // Every item must match the first item's Status and TaskType. A mixed group skips
                // the send and throws below.
                if (notifications.All(n => n.Status == firstNotification.Status && n.TaskType == firstNotification.TaskType))
                {
                    try
                    {
                        // The first notification is used for category and tenant matching. In
                        // summary mode products are not compared.
                        var webhooksFilteredByCategory = FilterWebhooksByNotificationScope(Settings.NotificationWebhooks,
                            detailed: false, notification: firstNotification);

                        if (webhooksFilteredByCategory.Any())
                        {
                            var webhooksBySystem = new Dictionary<MessagingSystem, string>();
                            var messagingSystems = webhooksFilteredByCategory.Select(w => w.MessagingSystem).Distinct().ToList();

                            foreach (var messageSystemType in messagingSystems)
                            {
                                // MSTeams and Slack get the section-based message; MSTeamsWorkflow
                                // gets the summary card.
                                if (messageSystemType == MessagingSystem.Slack || messageSystemType == MessagingSystem.MSTeams)
                                {
                                    webhooksBySystem.Add(messageSystemType, GetNotificationMessage(notifications, title, messageSystemType).ToString());
                                }
                                else if (messageSystemType == MessagingSystem.MSTeamsWorkflow)
                                {
                                    webhooksBySystem.Add(messageSystemType, GetTeamsSummaryMessage(notifications, title));
                                }
                                else
                                {
                                    // An unsupported system throws inside the outer try, so it is
                                    // logged and nothing is sent for this group.
                                    throw new ArgumentOutOfRangeException(nameof(MessagingSystem));
                                }
                            }

                            try
                            {
                                NotificationDispatcher.SendNotification(webhooksFilteredByCategory, webhooksBySystem);
                            }
                            catch (Exception ex)
                            {
                                _logger?.LogError("The notification has been sent to the messaging server which replied with an error: " + ex.Message);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        _logger?.LogError("An error occurred while sending a notification: " + ex.Message);
                    }
                }
                else
                {
                    // This exception is raised outside both try blocks, so it reaches the caller,
                    // SendWebhookNotifications.
                    throw new ArgumentOutOfRangeException(nameof(notifications), MethodBase.GetCurrentMethod().Name +
                        " called with notifications that do not have matching TaskType or Status");
                }
            }
        }
    }
}
