/*
 * Rejects Config API requests whose Origin or Referer header names a scheme, host or port other
 * than the request's own, and passes every other request on unchanged. Invoke hands the request's
 * scheme, Host header, Origin and Referer to OriginValidationPolicy.IsRequestAllowed, which checks
 * Origin first (a bare origin with no path) and then Referer (a path is allowed). Each header is
 * compared with an origin built from the scheme and Host. On failure the middleware logs only the
 * authority part of each header and ends the pipeline with a plain-text 403.
 */
using Microsoft.Owin;
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Server
{
    public sealed class OriginValidationMiddleware : OwinMiddleware
    {
        private const string DeniedResponseBody = "The Config API request origin is not trusted.";

        private readonly VelverenLogger _logger;

        public OriginValidationMiddleware(OwinMiddleware next, ILoggerFactory loggerFactory)
            : base(next)
        {
            // A null factory leaves the logger null, and every log call uses ?., so logging is
            // simply switched off.
            _logger = loggerFactory?.CreateInstance(nameof(OriginValidationMiddleware));
        }

        public override async Task Invoke(IOwinContext context)
        {
            // A missing or blank header counts as allowed, so a client that sends neither Origin
            // nor Referer passes this check.
            if (OriginValidationPolicy.IsRequestAllowed(
                context?.Request?.Scheme,
                context?.Request?.Host.Value,
                context?.Request?.Headers.Get("Origin"),
                context?.Request?.Headers.Get("Referer")))
            {
                await Next.Invoke(context).ConfigureAwait(false);
                return;
            }

            _logger?.LogWarning(
                "Rejected Config API request with foreign origin. Host: "
                + (context?.Request?.Host.Value ?? "(none)")
                + ", Origin: " + DescribeHeaderForLogging(context?.Request?.Headers.Get("Origin"))
                + ", Referer: " + DescribeHeaderForLogging(context?.Request?.Headers.Get("Referer"))
                + ", Path: " + (context?.Request?.Path.Value ?? "(none)")
                + ".");

            // Next is not invoked on this path, so the rejected request never reaches later
            // middleware or Web API.
            context.Response.StatusCode = 403;
            context.Response.ReasonPhrase = "Config API request origin is not trusted";
            context.Response.ContentType = "text/plain";
            await context.Response.WriteAsync(DeniedResponseBody).ConfigureAwait(false);
        }

        internal static string DescribeHeaderForLogging(string headerValue)
        {
            if (string.IsNullOrWhiteSpace(headerValue))
            {
                return "(none)";
            }

            if (!Uri.TryCreate(headerValue.Trim(), UriKind.Absolute, out var uri))
            {
                return "(present)";
            }

            return uri.GetLeftPart(UriPartial.Authority);
        }
    }

    internal static class OriginValidationPolicy
    {
        internal static bool IsRequestAllowed(
            string requestScheme,
            string requestHost,
            string origin,
            string referer)
        {
            // Origin is checked first and its failure short-circuits, so Referer is read only when
            // Origin is absent or matches.
            if (!IsHeaderAllowed(requestScheme, requestHost, origin, allowPath: false))
            {
                return false;
            }

            return IsHeaderAllowed(requestScheme, requestHost, referer, allowPath: true);
        }

        private static bool IsHeaderAllowed(
            string requestScheme,
            string requestHost,
            string headerValue,
            bool allowPath)
        {
            if (string.IsNullOrWhiteSpace(headerValue))
            {
                return true;
            }

            // A header is present but the request has no usable scheme or host to compare it with,
            // so the request is refused.
            if (!TryBuildOrigin(requestScheme, requestHost, out var expectedOrigin))
            {
                return false;
            }

            if (!TryParseHeaderOrigin(headerValue, allowPath, out var actualOrigin))
            {
                return false;
            }

            return Uri.Compare(
                expectedOrigin,
                actualOrigin,
                UriComponents.SchemeAndServer,
                UriFormat.Unescaped,
                StringComparison.OrdinalIgnoreCase) == 0;
        }

        private static bool TryBuildOrigin(string scheme, string host, out Uri origin)
        {
            origin = null;

            if (string.IsNullOrWhiteSpace(scheme) || string.IsNullOrWhiteSpace(host))
            {
                return false;
            }

            return Uri.TryCreate($"{scheme}://{host}", UriKind.Absolute, out origin);
        }

        private static bool TryParseHeaderOrigin(string headerValue, bool allowPath, out Uri origin)
        {
            origin = null;

            if (!Uri.TryCreate(headerValue.Trim(), UriKind.Absolute, out var uri))
            {
                return false;
            }

            if (!allowPath && !string.IsNullOrEmpty(uri.AbsolutePath) && uri.AbsolutePath != "/")
            {
                return false;
            }

            // Parsing again from the authority part drops path, query and fragment, so only
            // scheme, host and port reach the comparison.
            return Uri.TryCreate(uri.GetLeftPart(UriPartial.Authority), UriKind.Absolute, out origin);
        }
    }
}
