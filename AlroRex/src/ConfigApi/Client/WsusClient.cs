using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using Microsoft.UpdateServices.Administration;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PelbeFen;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using TallaLin.Interfaces;
using TordeNia.Wsus;

namespace AlroRex.ConfigApi.Client
{
    /// <summary>The settings programs' access to the service's WSUS server (WsusController at api/wsus).</summary>
    public class WsusClient : BaseApiClient, IWsusClient
    {
        public WsusClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
            : base(httpClient, "api/wsus", registry, loggerFactory)
        {
        }

        public Task<WsusConfiguration> GetWsusConfiguration() => Get<WsusConfiguration>("configuration");

        public Task ChangeUpdatesVisibility(WsusUpdateDto wsusUpdateDto, Enums.WsusUpdateVisibilityLevel visibilityLevel) =>
            Post<object>($"updates/visibility?visibilityLevel={visibilityLevel}", wsusUpdateDto);

        public Task DeclineUpdates(WsusUpdateDto wsusUpdateDto) => Post<object>("updates/decline", wsusUpdateDto);

        public Task DeleteAllThirdPartyUpdates() => Post<object>("updates/deletethirdparty", null);

        public Task DeleteUnneededUpdateFiles() => Post<object>("updates/deleteunneededfiles", null);

        public Task DeleteUpdates(WsusUpdateDto wsusUpdateDto) => Post<object>("updates/delete", wsusUpdateDto);

        public Task DisableCategory(Guid categoryId) => Post<object>($"categories/{categoryId:D}/disable", null);

        public Task EnableCategory(Guid categoryId) => Post<object>($"categories/{categoryId:D}/enable", null);

        public Task<List<WsusUpdateDto>> GetAllLocallyPublishedUpdates() => Get<List<WsusUpdateDto>>("updates");

        public Task<List<WsusUpdateDto>> GetAllLocallyPublishedUpdates(string companyName) =>
            Get<List<WsusUpdateDto>>("updates?companyName=" + Uri.EscapeDataString(companyName ?? string.Empty));

        public Task<List<UpdateCategoryDto>> GetWsusProducts(string categoryName) =>
            Get<List<UpdateCategoryDto>>("products?categoryName=" + Uri.EscapeDataString(categoryName ?? string.Empty));

        public Task<List<string>> GetContentPaths(Guid updateId, int revisionNumber) =>
            Get<List<string>>($"updates/contentpaths?updateId={updateId:D}&revisionNumber={revisionNumber}");

        public Task<string> GetLocalContentDirPath() => Get<string>("localcontentdir");

        public Task<Dictionary<Guid, bool>> GetVELVERENCategorySelectionState() => Get<Dictionary<Guid, bool>>("categories/selection");

        public async Task<SoftwareDistributionPackage> GetSdpFromUpdate(Guid updateId, int revisionNumber) =>
            ToPackage(await Get<JObject>($"updates/sdp?updateId={updateId:D}&revisionNumber={revisionNumber}").ConfigureAwait(false));

        public Task<WsusUpdateSdpData> GetUpdateSdpData(Guid updateId, int revisionNumber) =>
            Get<WsusUpdateSdpData>($"updates/sdpdata?updateId={updateId:D}&revisionNumber={revisionNumber}");

        public Task<int> GetThirdPartyCategoryCount() => Get<int>("categories/thirdpartycount");

        public Task<int> GetTotalDeviceCount() => Get<int>("devicecount");

        public Task<List<string>> GetUnreferencedPackageFolders() => Get<List<string>>("unreferencedfolders");

        public Task<bool> IsAdminProxyAvailable() => Get<bool>("adminproxy");

        public Task<bool> IsConnected() => Get<bool>("connected");

        public Task ReSignUpdates(WsusUpdateDto wsusUpdateDto) => Post<object>("updates/resign", wsusUpdateDto);

        public Task RestartWsusService() => Post<object>("restart", null);

        public Task<Tuple<int, int, long>> RunUpdateCleanup(bool deleteOnlyVELVERENUpdates) =>
            Post<Tuple<int, int, long>>($"cleanup?deleteOnlyVELVERENUpdates={deleteOnlyVELVERENUpdates}", null);

        public Task<bool> TestVELVERENCategoryExists() => Get<bool>("categories/exists");

        public Task<bool> TestSqlConnection(WsusSqlConnectionTestRequestDto request) => Post<bool>("sqltest", request);

        public Task UndeclineUpdates(WsusUpdateDto wsusUpdateDto) => Post<object>("updates/undecline", wsusUpdateDto);

        public async Task<SoftwareDistributionPackage> UpdateMetaData(SoftwareDistributionPackage sourceSdp, SoftwareDistributionPackage targetSdp) =>
            ToPackage(await Post<JObject>("updates/metadata", new WsusMetaDataUpdateRequest { SourceSdp = sourceSdp, TargetSdp = targetSdp }, WsusMetaDataUpdateRequest.JsonSettings).ConfigureAwait(false));

        /// <summary>Reads a package answered with its installable items' types named (<see cref="WsusMetaDataUpdateRequest.JsonSettings"/>).</summary>
        private static SoftwareDistributionPackage ToPackage(JObject answer) =>
            answer?.ToObject<SoftwareDistributionPackage>(JsonSerializer.Create(WsusMetaDataUpdateRequest.JsonSettings));

        private Task<T> Get<T>(string route) => ExecuteRequest<T>(_httpClient.GetAsync, $"{_baseRoute}/{route}");

        private Task<T> Post<T>(string route, object body, JsonSerializerSettings settings = null) =>
            ExecuteRequest<T>(
                (uri, ct) => _httpClient.PostAsync(uri, new StringContent(JsonConvert.SerializeObject(body, settings), System.Text.Encoding.UTF8, "application/json"), ct),
                $"{_baseRoute}/{route}");
    }
}
