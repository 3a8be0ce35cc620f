using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Security.Authentication;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>
    /// Helpers for negotiating SignalR hub connections. <see cref="BaseSignalRClient"/> is the main consumer.
    /// </summary>
    internal static class SignalRNegotiationHelper
    {
        /// <summary>
        /// Hub route appended to the host and port when building the hub URL.
        /// </summary>
        internal const string HubPath = "VelverenRealtime";

        /// <summary>
        /// Upper bound for the exponential reconnect backoff (10 minutes).
        /// </summary>
        internal const int MaxNegotiationRetryDelayInSeconds = 600;

        /// <summary>
        /// Cap on the backoff exponent so the power stays finite even after a very long outage.
        /// </summary>
        internal const int MaxNegotiationBackoffExponent = 16;

        /// <summary>
        /// Fraction of the backoff delay added as random jitter. 0.2 spreads a 600s delay over 600-720s.
        /// </summary>
        internal const double NegotiationJitterRatio = 0.2;

        /// <summary>
        /// Consecutive negotiate failures after which guidance on the likely cause is logged.
        /// </summary>
        internal const int ConsecutiveFailuresBeforeGuidance = 3;

        /// <summary>
        /// Delay before retry attempt <paramref name="attempt"/> (1-based): exponential growth from
        /// <paramref name="baseDelayInSeconds"/>, capped at <see cref="MaxNegotiationRetryDelayInSeconds"/>,
        /// plus up to <see cref="NegotiationJitterRatio"/> of the capped delay as additive jitter.
        /// <paramref name="jitterFactor"/> is a 0..1 draw from the caller's random source.
        /// </summary>
        internal static TimeSpan CalculateNegotiationRetryDelay(int attempt, int baseDelayInSeconds, double jitterFactor)
        {
            int exponent = Math.Min(Math.Max(attempt, 1) - 1, MaxNegotiationBackoffExponent);
            double unjittered = Math.Min(Math.Max(baseDelayInSeconds, 1) * Math.Pow(2, exponent), MaxNegotiationRetryDelayInSeconds);
            double jitter = unjittered * NegotiationJitterRatio * Math.Min(Math.Max(jitterFactor, 0), 1);
            return TimeSpan.FromSeconds(unjittered + jitter);
        }

        /// <summary>
        /// Short, human-readable guidance for an HTTP status returned by the hub negotiate call, keyed off the
        /// status code rather than the reason phrase.
        /// </summary>
        internal static string DescribeNegotiationFailure(HttpStatusCode statusCode)
        {
            switch (statusCode)
            {
                case HttpStatusCode.Unauthorized:
                case HttpStatusCode.Forbidden:
                    return "The hub rejected our credentials. The cloud connection may have been revoked or the publisher may not be licensed for this feature. Reconnect the cloud connection in Settings.";
                case HttpStatusCode.NotFound:
                case HttpStatusCode.MethodNotAllowed:
                case HttpStatusCode.NotImplemented:
                    return "The host is not serving this hub at all, which normally means the base URL is wrong for this tenant's region. Check the cloud API base URLs in settings.xml, reconnect the cloud connection in Settings, then restart the RallaTix Publishing Service.";
                case HttpStatusCode.RequestTimeout:
                case HttpStatusCode.BadGateway:
                case HttpStatusCode.ServiceUnavailable:
                case HttpStatusCode.GatewayTimeout:
                    return "The host is reachable but not currently able to serve the hub. This is usually temporary and will clear on its own.";
                default:
                    return "Check that the URL above is correct for this tenant's region and that a proxy or firewall is not intercepting the request.";
            }
        }

        /// <summary>
        /// Reduces a negotiate error response body to a log-friendly one-line summary. An HTML page is
        /// reduced to its title, whitespace is collapsed and the result is truncated.
        /// </summary>
        internal static string SummariseNegotiateErrorBody(string body, int maxLength = 200)
        {
            if (string.IsNullOrWhiteSpace(body))
                return "(no response body)";

            string summary = body.Trim();

            int titleStart = summary.IndexOf("<title>", StringComparison.OrdinalIgnoreCase);
            if (titleStart >= 0)
            {
                int titleEnd = summary.IndexOf("</title>", titleStart, StringComparison.OrdinalIgnoreCase);
                if (titleEnd > titleStart)
                {
                    titleStart += "<title>".Length;
                    summary = summary.Substring(titleStart, titleEnd - titleStart).Trim();
                }
            }

            summary = Regex.Replace(summary, @"\s+", " ").Trim();

            return summary.Length > maxLength ? summary.Substring(0, maxLength) + "..." : summary;
        }

        internal static string BuildHubUrl(bool serviceInstalledLocally, string host, int port)
        {
            if (serviceInstalledLocally || string.IsNullOrEmpty(host) || host == "localhost")
            {
                return string.Format("http://localhost:{0}/{1}", port, HubPath);
            }
            return string.Format("https://{0}:{1}/{2}", host, port, HubPath);
        }

        /// <summary>
        /// True when the exception, or any inner exception, indicates a failed TLS handshake or send,
        /// as happens when an HTTPS request reaches a port that serves plain HTTP. Message matching is
        /// substring-based because the surfaced message differs by .NET version and proxy.
        /// </summary>
        internal static bool IsHandshakeFailure(Exception ex)
        {
            for (Exception current = ex; current != null; current = current.InnerException)
            {
                if (current is WebException webException)
                {
                    if (webException.Status == WebExceptionStatus.TrustFailure)
                        return false;

                    if (webException.Status == WebExceptionStatus.SendFailure ||
                        webException.Status == WebExceptionStatus.SecureChannelFailure)
                        return true;

                    if (webException.Message.IndexOf("unexpected error occurred on a send", StringComparison.OrdinalIgnoreCase) >= 0)
                        return true;
                }

                if (current is AuthenticationException)
                    return current.Message.IndexOf("certificate", StringComparison.OrdinalIgnoreCase) < 0;

                if (current is IOException && current.Message.IndexOf("handshake", StringComparison.OrdinalIgnoreCase) >= 0)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// POSTs the negotiate request to <paramref name="hubUrl"/>. When the hub URL is HTTPS and the
        /// request fails with a handshake failure, retry once over HTTP. onFallback fires before the HTTP
        /// attempt so the downgrade is recorded even when the retry also fails.
        /// </summary>
        internal static async Task<NegotiateOutcome> PostNegotiateWithFallbackAsync(
            HttpClient httpClient, string hubUrl, Action<string, string> onFallback, CancellationToken cancellationToken)
        {
            try
            {
                HttpResponseMessage response = await SendNegotiateAsync(httpClient, hubUrl, cancellationToken).ConfigureAwait(false);
                return new NegotiateOutcome(response, hubUrl);
            }
            catch (Exception ex) when (IsHandshakeFailure(ex) &&
                                       hubUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
            {
                string httpUrl = "http://" + hubUrl.Substring("https://".Length);
                onFallback?.Invoke(hubUrl, httpUrl);
                HttpResponseMessage response = await SendNegotiateAsync(httpClient, httpUrl, cancellationToken).ConfigureAwait(false);
                return new NegotiateOutcome(response, httpUrl);
            }
        }

        private static Task<HttpResponseMessage> SendNegotiateAsync(HttpClient httpClient, string hubUrl, CancellationToken cancellationToken)
        {
            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Post, hubUrl + "/negotiate");
            return httpClient.SendAsync(request, cancellationToken);
        }

        internal sealed class NegotiateOutcome
        {
            public NegotiateOutcome(HttpResponseMessage response, string hubUrl)
            {
                Response = response;
                HubUrl = hubUrl;
            }

            public HttpResponseMessage Response { get; }
            public string HubUrl { get; }
        }
    }
}
