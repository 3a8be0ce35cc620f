using System;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.ConfigApi.Client;
using AlroRex.Events;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using velveren.Logger.Extensions;

namespace NorviNor
{
    public partial class Worker
    {
        /// <summary>
        /// A certificate that failed validation is reported as it happens: to the alert webhooks when
        /// webhook notifications are on, and by e-mail when the e-mail report is on. It runs beside
        /// the validation that raised it, so a slow server never holds that up.
        /// </summary>
        private void SendCertValidationAlert(CertValidationEvent validationEvent)
        {
            CoreSettings settings = Settings;
            Task.Run(() =>
            {
                try
                {
                    if (settings.WebhookNotifications)
                    {
                        using (var notifier = new Notificator(settings, new Uploader(_proxyFactory.CreateInstance()), _loggerFactory))
                        {
                            notifier.SendCertValidationAlert(validationEvent);
                        }
                    }

                    if (settings.SendEmailReport)
                    {
                        _services.GetService<INotificationMailService>()?.SendCertValidationAlertAsync(settings, validationEvent.Identifier, validationEvent.Error).GetAwaiter().GetResult();
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while sending the certificate validation alert", ex);
                }
            });
        }

        /// <summary>
        /// The first pass after the restart that a self-upgrade causes: NextVersion names the release
        /// that was installed, and the running version tells whether it took. The tag is cleared, the
        /// alert webhooks (when webhook notifications are on) and the connected settings programs are told.
        /// </summary>
        private void ReportCompletedSelfUpgrade()
        {
            try
            {
                var selfUpdateService = _services.GetService<ISelfUpdateService>();
                Version nextVersion = selfUpdateService?.GetNextVersion();
                if (nextVersion == null)
                {
                    return;
                }

                Version runningVersion = selfUpdateService.GetCurrentServiceVersion();
                bool success = runningVersion >= nextVersion;
                selfUpdateService.UntagRegistryForAutoUpgrade();
                _logger?.LogInformation(success
                    ? $"The self-upgrade to version {runningVersion} completed."
                    : $"The self-upgrade to version {nextVersion} failed: version {runningVersion} still runs.");
                if (Settings.WebhookNotifications)
                {
                    using (var notifier = new Notificator(Settings, Uploader, _loggerFactory))
                    {
                        if (success)
                        {
                            notifier.SendSuccessfulSelfUpgradeMessage(runningVersion.ToString());
                        }
                        else
                        {
                            notifier.SendFailedSelfUpgradeMessage(nextVersion.ToString());
                        }
                    }
                }

                _services.GetService<SelfUpdateHubClient>()?.NotifyServiceUpdateComplete(new ServiceUpdateCompleteEvent
                {
                    NewVersion = success ? runningVersion.ToString() : null,
                    Success = success,
                    ErrorMessage = success ? null : $"The upgrade to version {nextVersion} did not take: version {runningVersion} still runs."
                });
            }
            catch (Exception ex)
            {
                _logger?.LogException("while checking the outcome of the last self-upgrade", ex);
            }
        }
    }
}
