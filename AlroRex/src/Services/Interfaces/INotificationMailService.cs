/*
 * Sends notifications asynchronously. Most members take the CoreSettings plus the details of one
 * event. The two test members instead take a MailSettings, or a webhook URL with a message. Every
 * member accepts an optional cancellation token that defaults to none.
 */
using System;
using AlroRex.Settings;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Notifications;

namespace AlroRex.Services.Interfaces;

public interface INotificationMailService
{
    Task SendAtRiskNotificationAsync(CoreSettings settings, string suspendedNote, string subscriptionLevel, CancellationToken cancellationToken = default);
    Task SendCertValidationAlertAsync(CoreSettings settings, string identifier, string error, CancellationToken cancellationToken = default);
    /// <summary>
    /// The expiration notice gets its date, subscription level and device count as separate values,
    /// not a prepared body.
    /// </summary>
    Task SendExpirationNotificationAsync(CoreSettings settings, DateTime expirationDate, string subscriptionLevel, int deviceCount, CancellationToken cancellationToken = default);
    Task SendFailedUpgradeNotificationAsync(CoreSettings settings, string releaseNumber, CancellationToken cancellationToken = default);
    Task SendSuccessfulUpgradeNotificationAsync(CoreSettings settings, string releaseNumber, CancellationToken cancellationToken = default);
    Task SendSuspendedNotificationAsync(CoreSettings settings, string suspendedNote, string subscriptionLevel, CancellationToken cancellationToken = default);
    /// <summary>
    /// Unlike the event-specific members, the caller supplies the finished HTML body.
    /// </summary>
    Task SendHtmlMailAsync(CoreSettings settings, string body, CancellationToken cancellationToken = default);
    Task SendTestMailAsync(MailSettings mailSettings, CancellationToken cancellationToken = default);
    Task SendTestWebhookAsync(string webhookUrl, string message, CancellationToken cancellationToken = default);
}
