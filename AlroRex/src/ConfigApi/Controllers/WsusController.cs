using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using TordeNia.Wsus;
using static PelbeFen.Enums;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// The WSUS server of the service for the settings programs (WsusClient at api/wsus), each
    /// action handed on to the WSUS service.
    /// </summary>
    [RoutePrefix("api/wsus")]
    public class WsusController : VelverenApiController
    {
        private readonly IWsusService _wsusService;

        public WsusController(IWsusService wsusService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(WsusController)))
        {
            _wsusService = wsusService;
        }

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("configuration")]
        public Task<IHttpActionResult> GetWsusConfigurationAsync() => Answer(() => _wsusService.GetWsusConfiguration(), "while reading the WSUS configuration");

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("connected")]
        public Task<IHttpActionResult> IsConnectedAsync() => Answer(() => _wsusService.IsConnected(), "while checking the WSUS connection");

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("adminproxy")]
        public Task<IHttpActionResult> IsAdminProxyAvailableAsync() => Answer(() => _wsusService.IsAdminProxyAvailable(), "while checking the WSUS administration tools");

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("updates")]
        public Task<IHttpActionResult> GetAllLocallyPublishedUpdatesAsync(string companyName = null) =>
            Answer(() => companyName == null ? _wsusService.GetAllLocallyPublishedUpdates() : _wsusService.GetAllLocallyPublishedUpdates(companyName), "while reading the locally published updates");

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("products")]
        public Task<IHttpActionResult> GetWsusProductsAsync(string categoryName = null) => Answer(() => _wsusService.GetWsusProducts(categoryName), "while reading the WSUS products");

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("updates/contentpaths")]
        public Task<IHttpActionResult> GetContentPathsAsync(Guid updateId, int revisionNumber) => Answer(() => _wsusService.GetContentPaths(updateId, revisionNumber), "while reading an update's content paths");

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("localcontentdir")]
        public Task<IHttpActionResult> GetLocalContentDirPathAsync() => Answer(() => _wsusService.GetLocalContentDirPath(), "while reading the WSUS content folder");

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("categories/selection")]
        public Task<IHttpActionResult> GetCategorySelectionStateAsync() => Answer(() => _wsusService.GetVELVERENCategorySelectionState(), "while reading the category selection");

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("categories/exists")]
        public Task<IHttpActionResult> TestCategoryExistsAsync() => Answer(() => _wsusService.TestVELVERENCategoryExists(), "while checking the publisher category");

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("categories/thirdpartycount")]
        public Task<IHttpActionResult> GetThirdPartyCategoryCountAsync() => Answer(() => _wsusService.GetThirdPartyCategoryCount(null), "while counting the third-party categories");

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("devicecount")]
        public Task<IHttpActionResult> GetTotalDeviceCountAsync() => Answer(() => _wsusService.GetTotalDeviceCount(), "while counting the WSUS devices");

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("unreferencedfolders")]
        public Task<IHttpActionResult> GetUnreferencedPackageFoldersAsync() => Answer(() => _wsusService.GetUnreferencedPackageFolders(), "while listing the unreferenced package folders");

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("updates/sdp")]
        public Task<IHttpActionResult> GetSdpFromUpdateAsync(Guid updateId, int revisionNumber) => ExecuteServiceMethodAsync(async () =>
            Json(await _wsusService.GetSdpFromUpdate(updateId, revisionNumber).ConfigureAwait(false), WsusMetaDataUpdateRequest.JsonSettings), "while reading an update's package");

        [HttpGet, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead), Route("updates/sdpdata")]
        public Task<IHttpActionResult> GetUpdateSdpDataAsync(Guid updateId, int revisionNumber) => Answer(() => _wsusService.GetUpdateSdpData(updateId, revisionNumber), "while reading an update's package data");

        [HttpPost, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite), Route("sqltest")]
        public Task<IHttpActionResult> TestSqlConnectionAsync([FromBody] WsusSqlConnectionTestRequestDto request) =>
            Answer(() => { ApiInputValidation.RequireBody(request, "SQL connection test"); return _wsusService.TestSqlConnection(request); }, "while testing the WSUS database connection");

        [HttpPost, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite), Route("updates/visibility")]
        public Task<IHttpActionResult> ChangeUpdatesVisibilityAsync([FromBody] WsusUpdateDto update, WsusUpdateVisibilityLevel visibilityLevel) =>
            Act(() => _wsusService.ChangeUpdateVisibility(Required(update), visibilityLevel), "while changing the visibility of updates");

        [HttpPost, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite), Route("updates/decline")]
        public Task<IHttpActionResult> DeclineUpdatesAsync([FromBody] WsusUpdateDto update) => Act(() => _wsusService.DeclineUpdates(Required(update)), "while declining updates");

        [HttpPost, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite), Route("updates/undecline")]
        public Task<IHttpActionResult> UndeclineUpdatesAsync([FromBody] WsusUpdateDto update) => Act(() => _wsusService.UndeclineUpdates(Required(update)), "while undeclining updates");

        [HttpPost, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite), Route("updates/delete")]
        public Task<IHttpActionResult> DeleteUpdatesAsync([FromBody] WsusUpdateDto update) => Act(() => _wsusService.DeleteUpdates(Required(update)), "while deleting updates");

        [HttpPost, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite), Route("updates/resign")]
        public Task<IHttpActionResult> ReSignUpdatesAsync([FromBody] WsusUpdateDto update) => Act(() => _wsusService.ReSignUpdates(Required(update)), "while re-signing updates");

        [HttpPost, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite), Route("updates/deletethirdparty")]
        public Task<IHttpActionResult> DeleteAllThirdPartyUpdatesAsync() => Act(() => _wsusService.DeleteAllThirdPartyUpdates(), "while deleting the third-party updates");

        [HttpPost, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite), Route("updates/deleteunneededfiles")]
        public Task<IHttpActionResult> DeleteUnneededUpdateFilesAsync() => Act(() => _wsusService.DeleteUnneededUpdateFiles(), "while deleting unneeded update files");

        [HttpPost, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite), Route("updates/metadata")]
        public Task<IHttpActionResult> UpdateMetaDataAsync([FromBody] JObject body) => ExecuteServiceMethodAsync(async () =>
        {
            var request = body?.ToObject<WsusMetaDataUpdateRequest>(JsonSerializer.Create(WsusMetaDataUpdateRequest.JsonSettings));
            ApiInputValidation.RequireBody(request, "metadata update");
            return Json(await _wsusService.UpdateMetaData(request.SourceSdp, request.TargetSdp).ConfigureAwait(false), WsusMetaDataUpdateRequest.JsonSettings);
        }, "while updating an update's metadata");

        [HttpPost, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite), Route("categories/{categoryId:guid}/enable")]
        public Task<IHttpActionResult> EnableCategoryAsync(Guid categoryId) => Act(() => _wsusService.EnableCategory(categoryId), "while enabling a category");

        [HttpPost, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite), Route("categories/{categoryId:guid}/disable")]
        public Task<IHttpActionResult> DisableCategoryAsync(Guid categoryId) => Act(() => _wsusService.DisableCategory(categoryId), "while disabling a category");

        [HttpPost, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite), Route("cleanup")]
        public Task<IHttpActionResult> RunUpdateCleanupAsync(bool deleteOnlyVELVERENUpdates = true) => Answer(() => _wsusService.RunUpdateCleanup(deleteOnlyVELVERENUpdates), "while cleaning up WSUS");

        [HttpPost, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite), Route("restart")]
        public Task<IHttpActionResult> RestartWsusServiceAsync() => Act(() => _wsusService.RestartWsusService(), "while restarting the WSUS service");

        private static WsusUpdateDto Required(WsusUpdateDto update)
        {
            ApiInputValidation.RequireBody(update, "update");
            return update;
        }

        private Task<IHttpActionResult> Answer<T>(Func<Task<T>> work, string errorMessage)
        {
            return ExecuteServiceMethodAsync(async () => Ok(await work().ConfigureAwait(false)), errorMessage);
        }

        private Task<IHttpActionResult> Act(Func<Task> work, string errorMessage)
        {
            return ExecuteServiceMethodAsync(async () =>
            {
                await work().ConfigureAwait(false);
                return Ok();
            }, errorMessage);
        }
    }
}
