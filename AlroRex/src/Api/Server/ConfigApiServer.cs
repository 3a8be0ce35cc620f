/*
 * Chooses the port for the Config API server and configures the OWIN pipeline behind it. The port
 * is either the one stored in CoreSettings, which must be free, or the first free one from 9001 to
 * 9010, which is then saved back. Startup switches the listener to Integrated Windows
 * authentication, which gives requests the WindowsPrincipal the authorization attributes test,
 * then maps attribute routes ahead of the conventional routes.
 */
using AlroRex.Settings;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json.Serialization;
using Owin;
using AlroRex.Exceptions;
using VellaRix;
using System.Net;
using System.Web.Http;
using System.Net.Http.Formatting;

namespace AlroRex.Api.Server
{
    public class ConfigApiServer : ApiServerBase<ConfigApiServerStartup>
    {
        public ConfigApiServer(CoreSettings settings) : base(settings)
        {
        }

        public override int ResolvePort() => ResolveConfigApiPort();

        /// <summary>
        /// A configured port that is busy throws at once instead of falling back to the scan.
        /// </summary>
        public static int ResolveConfigApiPort()
        {
            if (CoreSettings.IsConfigApiPortConfigured)
            {
                if (!PortInUse(CoreSettings.ConfigApiPort))
                {
                    Logger.Write($"Using defined port {CoreSettings.ConfigApiPort} for the Config API");
                    return CoreSettings.ConfigApiPort;
                }
                else
                {
                    throw new CloudApiException($"The port {CoreSettings.ConfigApiPort} is already in use. Please configure a different port in the registry as a DWORD [HKEY_LOCAL_MACHINE\\SOFTWARE\\RallaTix Publishing Service: {nameof(CoreSettings.ConfigApiPort)}].");
                }
            }
            else
            {
                // Tries ten ports, 9001 through 9010 inclusive; if 9001 and 9002 are in use, 9003
                // is returned and written to CoreSettings.ConfigApiPort so the next start takes
                // the configured branch.
                int startingPort = 9001;
                for (int port = startingPort; port <= (startingPort + 9); port++)
                {
                    if (!PortInUse(port))
                    {
                        Logger.Write($"Identified unused port {port} for the Config API. This will be saved for future use.");
                        CoreSettings.ConfigApiPort = port;
                        return port;
                    }
                }
            }
            // Reached only when no port is configured and all ten candidates are busy.
            Logger.Write($"Unable to identify an unused port for the ConfigApi. Please define an unused port and set it in the registry as a DWORD [HKEY_LOCAL_MACHINE\\SOFTWARE\\RallaTix Publishing Service: {nameof(CoreSettings.ConfigApiPort)}]", Logger.Severity.Errors);
            throw new CloudApiException($"Unable to identify an unused port for the ConfigApi. Please define an unused port and set it in the registry as a DWORD [HKEY_LOCAL_MACHINE\\SOFTWARE\\RallaTix Publishing Service: {nameof(CoreSettings.ConfigApiPort)}]");
        }
    }

    public class ConfigApiServerStartup
    {
        public void Configuration(IAppBuilder builder)
        {
            // The cast relies on the OWIN HttpListener host exposing its listener in the builder
            // properties under this key.
            var listener = (HttpListener)builder.Properties["System.Net.HttpListener"];
            listener.AuthenticationSchemes = AuthenticationSchemes.IntegratedWindowsAuthentication;

            var config = new HttpConfiguration();
            config.MapHttpAttributeRoutes();
            // The three {controller}/{id} templates have the same shape, so controller constraints
            // keep the product selections and supported products URLs on their own routes, where
            // the id binds under the parameter name those actions take.
            config.Routes.MapHttpRoute(
                name: "CloudConnection",
                routeTemplate: "api/{controller}/{customerId}",
                defaults: new { controller = "CloudConnection", customerId = RouteParameter.Optional },
                constraints: new { controller = "(?!ProductSelections$|SupportedProducts$).*" });
            config.Routes.MapHttpRoute(
                name: "ProductSelections",
                routeTemplate: "api/{controller}/{velverenTenantId}",
                defaults: new { controller = "ProductSelections", velverenTenantId = RouteParameter.Optional },
                constraints: new { controller = "ProductSelections" });
            // Needs no constraint because route order filters it: other controllers match
            // CloudConnection first and ProductSelections matches the route above, so only
            // SupportedProducts URLs get here.
            config.Routes.MapHttpRoute(
                name: "SupportedProducts",
                routeTemplate: "api/{controller}/{productId}",
                defaults: new { controller = "SupportedProducts", productId = RouteParameter.Optional });
            // A request for api/Heartbeat already matches the CloudConnection route with
            // customerId omitted, which selects the Heartbeat controller before this route is
            // tried.
            config.Routes.MapHttpRoute(
                name: "Heartbeat",
                routeTemplate: "api/{controller}",
                defaults: new { controller = "Heartbeat" });
            builder.UseWebApi(config);
        }
    }
}
