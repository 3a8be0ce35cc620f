using AlroRex.Events;
using AlroRex.Exceptions;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.OpenAPIs.Exceptions;
using AlroRex.Services.Interfaces;
using velveren.Logger.Extensions;
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// The routes under "api/supportedproducts" that SupportedProductsClient calls: the customer's custom and WinGet
    /// supported products from the cloud catalog, custom product icons from cloud storage and catalog icons.
    /// A cloud error keeps its status code; an icon that can't be found is a 404.
    /// </summary>
    [RoutePrefix("api/supportedproducts")]
    public class SupportedProductsController : VelverenApiController
    {
        private readonly IVelverenCloudCatalogService _cloudCatalogService;
        private readonly IVelverenStorageService _storageService;
        private readonly ICatalogIconService _catalogIconService;

        public SupportedProductsController(IVelverenCloudCatalogService cloudCatalogService, IVelverenStorageService storageService, ICatalogIconService catalogIconService,
            IEventAggregator eventAggregator, ILoggerFactory loggerFactory, CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(SupportedProductsController)))
        {
            _cloudCatalogService = cloudCatalogService;
            _storageService = storageService;
            _catalogIconService = catalogIconService;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.SupportedProductsRead)]
        [Route("")]
        public Task<IHttpActionResult> GetSupportedProductsAsync() =>
            ExecuteServiceMethodAsync(() => FromCloudAsync(async () => Ok(await _cloudCatalogService.GetSupportedProductsAsync(null, _cancellationToken).ConfigureAwait(false))),
                "while getting the list of supported products");

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.SupportedProductsRead)]
        [Route("winget")]
        public Task<IHttpActionResult> GetWinGetSupportedProductsAsync() =>
            ExecuteServiceMethodAsync(() => FromCloudAsync(async () => Ok(await _cloudCatalogService.GetWinGetSupportedProductsAsync(null, _cancellationToken).ConfigureAwait(false))),
                "while getting the list of WinGet supported products");

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.SupportedProductsRead)]
        [Route("icon")]
        public Task<IHttpActionResult> GetCustomProductIconAsync(string fileName) =>
            ExecuteServiceMethodAsync(() => FromCloudAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(fileName, nameof(fileName));
                using var icon = await _storageService.GetIconAsync(fileName, _cancellationToken).ConfigureAwait(false);
                if (icon?.Stream == null) return NotFound();
                using var memoryStream = new MemoryStream();
                await icon.Stream.CopyToAsync(memoryStream).ConfigureAwait(false);
                return Ok(memoryStream.ToArray());
            }), $"while getting the custom product icon {fileName}");

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.SupportedProductsRead)]
        [Route("catalogicon")]
        public Task<IHttpActionResult> GetCatalogIconAsync(string url) =>
            ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireNonEmpty(url, nameof(url));
                var icon = await _catalogIconService.GetCatalogIconAsync(url, _cancellationToken).ConfigureAwait(false);
                return icon == null ? NotFound() : Ok(icon);
            }, $"while getting the catalog icon {url}");

        private static async Task<IHttpActionResult> FromCloudAsync(Func<Task<IHttpActionResult>> cloudCall)
        {
            try
            {
                return await cloudCall().ConfigureAwait(false);
            }
            catch (ApiException ex)
            {
                throw new ConfigApiException(ex.Message, ex.StatusCode >= 400 && ex.StatusCode <= 599 ? ex.StatusCode : 502);
            }
        }
    }
}
