/*
 * Extends WebClient with three things: a clamped timeout applied to each HTTP request, a timer
 * that cancels pending async operations once the timeout has passed after construction, and
 * tracking of the final address when a request is redirected.
 */
using System;
using System.Net;
using System.Text;
using System.Timers;
using VellaRix;

namespace AlroRex
{
    public class WebClientException : WebClient
    {
        private int _timeout = 900000;

        public WebClientException() : this(900000)
        {
        }

        public string RedirectedUri { get; private set; } = string.Empty;

        /// <summary>
        /// The timer starts here, not for each request, and Timeout is set first so the timer uses
        /// the clamped value. The handler detaches itself, so the cancellation happens only once.
        /// </summary>
        public WebClientException(int timeout)
        {
            Timeout = timeout;
            Encoding = Encoding.UTF8;
            var timer = new Timer(Timeout);
            ElapsedEventHandler handler = null;

            handler = (sender, args) =>
            {
                timer.Elapsed -= handler;
                CancelAsync();
            };

            timer.Elapsed += handler;
            timer.Enabled = true;
        }


        /// <summary>
        /// The value is clamped to between 10 seconds and one hour. For example, 5000 becomes
        /// 10000, and the default of 900000 is 15 minutes.
        /// </summary>
        public int Timeout
        {
            get => _timeout;

            //minimum value is 10 seconds
            set => _timeout = Math.Min(60 * 60 * 1000, Math.Max(10000, value));
        }

        protected override WebRequest GetWebRequest(Uri address)
        {
            var request = base.GetWebRequest(address);

            if (Timeout != request.Timeout)
            {
                request.Timeout = Timeout;
                Logger.Write($"Configured Download Timeout: {Net.NetUtil.ConvertTimeout(Timeout)}", Logger.Severity.Debug);
            }

            // Because of this cast, addresses must use an HTTP scheme. ReadWriteTimeout covers
            // stream reads and writes, which Timeout alone does not.
            var hwr = (HttpWebRequest) request;
            hwr.ReadWriteTimeout = Timeout;

            return hwr;
        }

        protected override WebResponse GetWebResponse(WebRequest request, IAsyncResult result)
        {
            var response = base.GetWebResponse(request, result);

            // Address holds the final URI after redirects. RedirectedUri keeps the last redirect
            // seen, and later requests that are not redirected leave it unchanged.
            if (request is HttpWebRequest &&
                request.RequestUri.AbsoluteUri != (request as HttpWebRequest).Address.AbsoluteUri)
            {
                Logger.Write(
                    $@"Request to {request.RequestUri.AbsoluteUri} is redirected to {(request as HttpWebRequest).Address
                        .AbsoluteUri}");

                RedirectedUri = (request as HttpWebRequest).Address.AbsoluteUri;
            }

            return response;
        }
    }
}
