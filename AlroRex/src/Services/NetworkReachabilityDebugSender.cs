using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using System;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services
{
    /// <summary>
    /// Sends a sample network reachability report for one scenario through the channels a sync
    /// uses: the email report (when email reports are on) and the alert webhooks.
    /// </summary>
    public class NetworkReachabilityDebugSender : INetworkReachabilityDebugSender
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly INotificationMailService _mailService;
        private readonly IFactory<IWebProxy> _proxyFactory;
        private readonly ILoggerFactory _loggerFactory;

        public NetworkReachabilityDebugSender(
            ICoreSettingsService coreSettingsService,
            INotificationMailService mailService,
            IFactory<IWebProxy> proxyFactory,
            ILoggerFactory loggerFactory)
        {
            _coreSettingsService = coreSettingsService;
            _mailService = mailService;
            _proxyFactory = proxyFactory;
            _loggerFactory = loggerFactory;
        }

        public async Task<NetworkReachabilityDebugSendResult> SendSampleAsync(
            NetworkReachabilityDebugScenario scenario,
            CancellationToken cancellationToken)
        {
            CoreSettings settings = _coreSettingsService.GetCoreSettings();
            IWebProxy proxy = _proxyFactory.CreateInstance();
            var result = new NetworkReachabilityDebugSendResult { Scenario = scenario };

            using (var notifier = new Notificator(settings, new Uploader(proxy), _loggerFactory))
            {
                notifier.SetNetworkReachability(
                    EndpointReachabilityReport.CreateSample(scenario, Environment.MachineName, proxy != null));
                // A sample is sent whatever its outcome, the Success scenario included.
                notifier.ReportNetworkReachabilityWhenHealthy = true;

                if (!settings.SendEmailReport)
                {
                    result.EmailMessage = "Email reports are turned off.";
                }
                else
                {
                    try
                    {
                        string html = settings.UseModernEmailReport ? notifier.GetModernHtmlReport() : notifier.GetHtmlReport();
                        await _mailService.SendHtmlMailAsync(settings, html, cancellationToken).ConfigureAwait(false);
                        result.EmailSent = true;
                    }
                    catch (Exception ex)
                    {
                        result.EmailMessage = ex.Message;
                    }
                }

                int webhooks = notifier.NetworkReachabilityAlertWebhooks.Count;
                if (webhooks == 0)
                {
                    result.WebhookMessage = "No webhook receives alert notifications.";
                }
                else
                {
                    notifier.SendNetworkReachabilityAlert();
                    result.WebhooksSent = webhooks;
                }
            }

            return result;
        }
    }
}
