/*
 * A WebClient that applies one clamped timeout to both the request timeout and the read/write
 * timeout, turns on gzip and deflate decompression, and records the final URI after a redirect.
 * The constructor also starts a timer that calls CancelAsync once the timeout elapses. That timer
 * counts from construction, not from the start of any particular request.
 */
using AlroRex.Net;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Net;
using System.Text;
using System.Timers;

namespace AlroRex
{
    public class WebClientExtension : WebClient
    {
        private readonly VelverenLogger _logger;

        /// <summary>
        /// 900000 ms is 15 minutes.
        /// </summary>
        public WebClientExtension(VelverenLogger logger = null) : this(900000, logger)
        {
        }

        /// <summary>
        /// The field initializer runs first, and the constructor then overwrites it through the
        /// clamping setter.
        /// </summary>
        private int _timeout = 900000;

        public string RedirectedUri { get; private set; } = string.Empty;

        public WebClientExtension(int timeout, VelverenLogger logger = null)
        {
            _logger = logger;
            Timeout = timeout;
            Encoding = Encoding.UTF8;

            // The interval uses the already-clamped value, so asking for 5000 ms arms a 10-second
            // timer.
            var killTimer = new Timer(Timeout);

            ElapsedEventHandler handler = null;
            handler = (sender, args) =>
            {
                // The handler detaches itself on its first run, so CancelAsync fires only once
                // even though the timer repeats.
                killTimer.Elapsed -= handler;

                // Stop the request
                CancelAsync();
            };

            killTimer.Elapsed += handler;
            killTimer.Enabled = true;
        }

        public int Timeout
        {
            get => _timeout;
            // Clamps the value to between 10 seconds and 1 hour; for example, 5000 becomes 10000
            // and 7200000 becomes 3600000.
            set => _timeout = Math.Min(3600000, Math.Max(10000, value));
        }

        protected override WebRequest GetWebRequest(Uri address)
        {
            var webRequest = base.GetWebRequest(address);

            // The message is logged only when the configured timeout differs from the request's
            // own default.
            if (Timeout != webRequest.Timeout)
            {
                webRequest.Timeout = Timeout;
                _logger?.LogInformation($"Configured Download Timeout: {NetUtil.ConvertTimeout(Timeout)}");
            }

            ((HttpWebRequest)webRequest).ReadWriteTimeout = Timeout;
            ((HttpWebRequest)webRequest).AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
            return webRequest;
        }

        protected override WebResponse GetWebResponse(WebRequest request, IAsyncResult result)
        {
            var response = base.GetWebResponse(request, result);

            // Address holds the final URI after redirects. RedirectedUri keeps the last redirect
            // seen and is not cleared by a later response that was not redirected.
            if (request is HttpWebRequest && request.RequestUri.AbsoluteUri != (request as HttpWebRequest).Address.AbsoluteUri)
            {
                _logger?.LogDebug(
                    $"Request to {request.RequestUri.AbsoluteUri} is redirected to {(request as HttpWebRequest).Address.AbsoluteUri}");
                RedirectedUri = (request as HttpWebRequest).Address.AbsoluteUri;
            }

            return response;
        }
    }
}
