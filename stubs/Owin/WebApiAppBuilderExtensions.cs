// Stand-in written for this project for the Web API–OWIN glue (UseWebApi in namespace Owin); not the vendor's code.
// Requests are handed to ASP.NET Web API through System.Web.Http.HttpServer.
using Microsoft.Owin;
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Principal;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Controllers;

namespace Owin
{
    public static class WebApiAppBuilderExtensions
    {
        public static IAppBuilder UseWebApi(this IAppBuilder builder, HttpConfiguration configuration)
        {
            return builder.Use(typeof(WebApiMiddleware), configuration);
        }
    }

    internal sealed class WebApiMiddleware : OwinMiddleware, IDisposable
    {
        internal const string OwinContextKey = "MS_OwinContext";

        private readonly HttpMessageInvoker _invoker;

        public WebApiMiddleware(OwinMiddleware next, HttpConfiguration configuration) : base(next)
        {
            _invoker = new HttpMessageInvoker(new HttpServer(configuration), true);
        }

        public override async Task Invoke(IOwinContext context)
        {
            var listenerContext = (HttpListenerContext)context.Environment["System.Net.HttpListenerContext"];
            var source = listenerContext.Request;
            using (var request = new HttpRequestMessage(new HttpMethod(source.HttpMethod), source.Url))
            {
                if (source.HasEntityBody)
                {
                    request.Content = new StreamContent(source.InputStream);
                }
                foreach (string name in source.Headers.AllKeys)
                {
                    var values = source.Headers.GetValues(name);
                    if (!request.Headers.TryAddWithoutValidation(name, values))
                    {
                        request.Content?.Headers.TryAddWithoutValidation(name, values);
                    }
                }
                request.Properties[OwinContextKey] = context;
                request.SetRequestContext(new HttpRequestContext
                {
                    Principal = context.Environment["server.User"] as IPrincipal,
                    IsLocal = source.IsLocal,
                    VirtualPathRoot = "/",
                });

                using (var response = await _invoker.SendAsync(request, CancellationToken.None).ConfigureAwait(false))
                {
                    await WriteResponseAsync(response, listenerContext.Response).ConfigureAwait(false);
                }
            }
        }

        private static async Task WriteResponseAsync(HttpResponseMessage response, HttpListenerResponse target)
        {
            target.StatusCode = (int)response.StatusCode;
            if (response.ReasonPhrase != null)
            {
                target.StatusDescription = response.ReasonPhrase;
            }
            var body = response.Content == null ? new byte[0] : await response.Content.ReadAsByteArrayAsync().ConfigureAwait(false);
            var headers = response.Content == null ? response.Headers : response.Headers.Concat(response.Content.Headers);
            foreach (var header in headers)
            {
                if (header.Key.Equals("Content-Length", StringComparison.OrdinalIgnoreCase)
                    || header.Key.Equals("Transfer-Encoding", StringComparison.OrdinalIgnoreCase))
                {
                    continue;
                }
                if (header.Key.Equals("Content-Type", StringComparison.OrdinalIgnoreCase))
                {
                    target.ContentType = string.Join(", ", header.Value);
                    continue;
                }
                foreach (var value in header.Value)
                {
                    target.Headers.Add(header.Key, value);
                }
            }
            target.ContentLength64 = body.Length;
            await target.OutputStream.WriteAsync(body, 0, body.Length).ConfigureAwait(false);
        }

        public void Dispose()
        {
            _invoker.Dispose();
        }
    }
}

namespace System.Net.Http
{
    public static class OwinHttpRequestMessageExtensions
    {
        /// <summary>The OWIN context of the request that the host handed to Web API, or null.</summary>
        public static IOwinContext GetOwinContext(this HttpRequestMessage request)
        {
            return request.Properties.TryGetValue(Owin.WebApiMiddleware.OwinContextKey, out var context)
                ? context as IOwinContext
                : null;
        }
    }
}
