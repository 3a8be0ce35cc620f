using System;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using AlroRex.Factories;
using AlroRex.Notifications;
using AlroRex.Providers;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Mail sent through Microsoft Graph with the OAuth settings (SmtpAuthMethod OAuth2).
    /// </summary>
    public interface IGraphMailService : IMailService
    {
    }
}

namespace AlroRex.Services
{
    /// <summary>
    /// Sends mail as the sender's mailbox through Graph's sendMail action, authenticated by
    /// <see cref="GraphMailTokenProvider"/>.
    /// </summary>
    public class GraphMailService : IGraphMailService
    {
        private readonly HttpClient _httpClient;
        private readonly GraphMailTokenProvider _tokenProvider;
        private readonly VelverenLogger _logger;

        public GraphMailService(HttpClient httpClient, GraphMailTokenProvider tokenProvider, ILoggerFactory loggerFactory = null)
        {
            _httpClient = httpClient ?? throw new ArgumentNullException(nameof(httpClient));
            _tokenProvider = tokenProvider ?? throw new ArgumentNullException(nameof(tokenProvider));
            _logger = loggerFactory?.CreateInstance(nameof(GraphMailService));
        }

        /// <summary>
        /// True once the token provider has been set up from the OAuth settings.
        /// </summary>
        public bool IsConfigured => _tokenProvider.IsConfigured;

        public async Task SendMailAsync(string from, string[] to, string[] cc, string subject, string body, bool isHtml, CancellationToken cancellationToken = default)
        {
            if (string.IsNullOrWhiteSpace(from))
                throw new ArgumentException("A sender is required.", nameof(from));
            if (to == null || to.Length == 0)
                throw new ArgumentException("At least one recipient is required.", nameof(to));

            string token = await _tokenProvider.GetTokenAsync(cancellationToken).ConfigureAwait(false);
            if (string.IsNullOrEmpty(token))
                throw new InvalidOperationException("No Graph token could be acquired; check the OAuth mail settings.");

            var message = new
            {
                message = new
                {
                    subject,
                    body = new { contentType = isHtml ? "HTML" : "Text", content = body },
                    toRecipients = to.Select(Recipient).ToArray(),
                    ccRecipients = (cc ?? new string[0]).Select(Recipient).ToArray()
                }
            };

            string url = $"{_tokenProvider.MailApiBaseUrl}/users/{Uri.EscapeDataString(from.Trim())}/sendMail";
            using (var request = new HttpRequestMessage(HttpMethod.Post, url))
            {
                request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
                request.Content = new StringContent(JsonConvert.SerializeObject(message), Encoding.UTF8, "application/json");
                using (var response = await _httpClient.SendAsync(request, cancellationToken).ConfigureAwait(false))
                {
                    if (!response.IsSuccessStatusCode)
                    {
                        string detail = response.Content == null ? string.Empty : await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                        _logger?.LogWarning($"Graph sendMail failed with {(int)response.StatusCode}: {detail}");
                        throw new HttpRequestException($"Graph sendMail failed with {(int)response.StatusCode} {response.ReasonPhrase}");
                    }
                }
            }
        }

        public Task SendMailAsync(MailSettings mailSettings, CancellationToken cancellationToken = default)
        {
            if (mailSettings == null)
                throw new ArgumentNullException(nameof(mailSettings));

            var cc = !string.IsNullOrWhiteSpace(mailSettings.CcRecipients)
                ? MailHelper.GetRecipientsFromList(mailSettings.CcRecipients)
                : null;
            return SendMailAsync(mailSettings.Sender, MailHelper.GetRecipientsFromList(mailSettings.Recipients), cc,
                mailSettings.Subject, mailSettings.Body, mailSettings.IsHtml, cancellationToken);
        }

        private static object Recipient(string address) => new { emailAddress = new { address = address.Trim() } };
    }
}
