using AlroRex.ConfigApi.Controllers;
using System;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Dispatcher;

namespace AlroRex.ConfigApi.Server
{
    /// <summary>
    /// Route set-up of the Config API beside its attribute routes.
    /// </summary>
    public static class SwaggerConfigurator
    {
        /// <summary>
        /// Serves only the controllers of this namespace (the legacy AlroRex.Api controllers carry
        /// the same names) and adds the conventional routes of the actions without [Route]:
        /// GET api/productselections/{velverenTenantId}, GET api/heartbeat and GET api/uisession.
        /// </summary>
        public static void ConfigureRoutes(HttpConfiguration config)
        {
            config.Services.Replace(typeof(IHttpControllerTypeResolver), new DefaultHttpControllerTypeResolver(type =>
                type != null && type.IsClass && type.IsPublic && !type.IsAbstract
                && type.Namespace == typeof(VelverenApiController).Namespace
                && type.Name.EndsWith(DefaultHttpControllerSelector.ControllerSuffix, StringComparison.OrdinalIgnoreCase)
                && typeof(IHttpController).IsAssignableFrom(type)));

            config.Routes.MapHttpRoute(
                name: "ProductSelections",
                routeTemplate: "api/productselections/{velverenTenantId}",
                defaults: new { controller = "ProductSelections" });
            config.Routes.MapHttpRoute(
                name: "DefaultApi",
                routeTemplate: "api/{controller}");
        }

        /// <summary>
        /// Swagger documents need Swashbuckle's generator, which this build does not include.
        /// </summary>
        public static void EnableSwagger(HttpConfiguration config)
        {
            throw new NotSupportedException("Swagger documents need Swashbuckle's generator, which this build does not include.");
        }
    }
}
