using AlroRex.Factories;
using Microsoft.Owin;
using System.Threading.Tasks;
using TallaLin.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using RegistryBaseKey = PelbeFen.Enums.RegistryBaseKey;

namespace AlroRex.ConfigApi.Server
{
    /// <summary>
    /// First stage of the Config API pipeline: a request from this machine always passes; a request
    /// from another machine passes only over HTTPS once a Config API certificate is bound (registry
    /// value ConfigApiCertThumbprint), and is otherwise answered with 403.
    /// </summary>
    public sealed class RemoteAccessGuardMiddleware : OwinMiddleware
    {
        internal const string CertThumbprintValueName = "ConfigApiCertThumbprint";

        private readonly IRegistry _registry;
        private readonly VelverenLogger _logger;

        public RemoteAccessGuardMiddleware(OwinMiddleware next, IRegistry registry, ILoggerFactory loggerFactory)
            : base(next)
        {
            _registry = registry;
            _logger = loggerFactory?.CreateInstance(nameof(RemoteAccessGuardMiddleware));
        }

        public override async Task Invoke(IOwinContext context)
        {
            var remoteIp = context.Request.RemoteIpAddress;
            if (RemoteAccessPolicy.IsLoopback(remoteIp)
                || (context.Request.Scheme == "https"
                    && !string.IsNullOrWhiteSpace(_registry?.GetRegistryValue(CertThumbprintValueName, RegistryBaseKey.LocalMachine))))
            {
                await Next.Invoke(context).ConfigureAwait(false);
                return;
            }

            _logger?.LogWarning($"Rejected remote Config API request from {remoteIp ?? "(unknown)"} ({context.Request.Scheme}, {context.Request.Path.Value}): remote access needs HTTPS with a bound certificate.");
            context.Response.StatusCode = 403;
            context.Response.ReasonPhrase = "Remote access to the Config API is not enabled";
            context.Response.ContentType = "text/plain";
            await context.Response.WriteAsync("Remote access to the Config API is not enabled.").ConfigureAwait(false);
        }
    }

    /// <summary>Tells requests from this machine apart from remote ones.</summary>
    public static class RemoteAccessPolicy
    {
        /// <summary>True for a loopback address (127.0.0.0/8, ::1); false for null or any other text.</summary>
        public static bool IsLoopback(string remoteIp)
        {
            return System.Net.IPAddress.TryParse(remoteIp, out var address) && System.Net.IPAddress.IsLoopback(address);
        }
    }
}
