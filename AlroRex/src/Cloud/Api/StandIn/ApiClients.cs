// Plain stand-in for the generated clients of the vendor's cloud API (users, catalog, settings, storage, migration, geo),
// written for this project. That sign-in and catalog service can't be had from this machine, so every call fails the way
// an unreachable server does in that client family: an ApiException with status 503. No data is made up.
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Cloud.Api.AppCat;
using AlroRex.Cloud.Api.Geo;
using AlroRex.Cloud.Api.Migration;
using AlroRex.Cloud.Api.Settings;
using AlroRex.Cloud.Api.Storage;
using AlroRex.Cloud.Api.Users;
using ApiException = AlroRex.OpenAPIs.Exceptions.ApiException;
using AlroRex.OpenAPIs.Interfaces;

namespace AlroRex.Cloud.Api
{
    public abstract class CloudApiClientBase : IApiClient
    {
        protected CloudApiClientBase(string baseUrl, HttpClient httpClient)
        {
            BaseUrl = baseUrl;
        }

        public string BaseUrl { get; set; }

        public velveren.Logger.VelverenLogger Logger { get; set; }

        protected Task<T> Unreachable<T>(string operation) =>
            Task.FromException<T>(CreateException($"The vendor cloud service can't be reached from this machine ({operation}, {BaseUrl}).", 503));

        protected virtual ApiException CreateException(string message, int statusCode) => new ApiException(message, statusCode, string.Empty);

        protected Task Unreachable(string operation) => Unreachable<object>(operation);
    }
}

namespace AlroRex.Cloud.Api.Users
{
    public class UsersApiClient(string baseUrl, HttpClient httpClient) : CloudApiClientBase(baseUrl, httpClient)
    {
        public Task<string> InternalTokenAsync(Guid customerId, string apiVersion, CancellationToken cancellationToken) => Unreachable<string>(nameof(InternalTokenAsync));
        public Task<GetPublisherAccessTokenResponseModel> PublisherTokenAsync(string apiVersion, GetPublisherAccessTokenRequestModel body, CancellationToken cancellationToken) => Unreachable<GetPublisherAccessTokenResponseModel>(nameof(PublisherTokenAsync));
        public Task<ConnectPublisherResponseModel> ConnectPublisherAsync(string apiVersion, ConnectPublisherModel body, CancellationToken cancellationToken) => Unreachable<ConnectPublisherResponseModel>(nameof(ConnectPublisherAsync));
    }
}

namespace AlroRex.Cloud.Api.Geo
{
    public class GeoApiClient(string baseUrl, HttpClient httpClient) : CloudApiClientBase(baseUrl, httpClient)
    {
        public Task<ICollection<UserWithAccessPerRegionModel>> CheckUserWithAccessPerRegionAsync(string apiVersion, CancellationToken cancellationToken) => Unreachable<ICollection<UserWithAccessPerRegionModel>>(nameof(CheckUserWithAccessPerRegionAsync));
        public Task<ICollection<Region>> GetRegionsAsync(string apiVersion, CancellationToken cancellationToken) => Unreachable<ICollection<Region>>(nameof(GetRegionsAsync));
    }
}

namespace AlroRex.Cloud.Api.Settings
{
    public class SettingsApiClient(string baseUrl, HttpClient httpClient) : CloudApiClientBase(baseUrl, httpClient)
    {
        public Task<IDictionary<string, bool>> GetIntuneProductSelectionSummaryAsync(Guid tenantId, string productIds, string apiVersion, CancellationToken cancellationToken) => Unreachable<IDictionary<string, bool>>(nameof(GetIntuneProductSelectionSummaryAsync));
        public Task<bool> SetPublisherProductSelectionsAsync(string connectionId, string environmentId, string apiVersion, IEnumerable<AddProductSelectionDto> body, CancellationToken cancellationToken) => Unreachable<bool>(nameof(SetPublisherProductSelectionsAsync));
        public Task EnablePublisherMigrationAsync(string connectionId, string scopeId, string apiVersion, CancellationToken cancellationToken) => Unreachable(nameof(EnablePublisherMigrationAsync));
        public Task UpdatePublisherMigrationEnabledAsync(string connectionId, bool migrationEnabled, string scopeId, string apiVersion, CancellationToken cancellationToken) => Unreachable(nameof(UpdatePublisherMigrationEnabledAsync));
        public Task DeletePublisherConnectionAsync(string connectionId, string apiVersion, CancellationToken cancellationToken) => Unreachable(nameof(DeletePublisherConnectionAsync));
    }
}

namespace AlroRex.Cloud.Api.AppCat
{
    public class CatalogApiClient(string baseUrl, HttpClient httpClient) : CloudApiClientBase(baseUrl, httpClient)
    {
        protected override OpenAPIs.Exceptions.ApiException CreateException(string message, int statusCode) => new AppCat.ApiException(message, statusCode, string.Empty);

        public Task<ProductUpdate> GetLatestCompletedUpdateByProductIdAsync(Guid productId, CatalogFeedType? catalogFeedType, string apiVersion, CancellationToken cancellationToken) => Unreachable<ProductUpdate>(nameof(GetLatestCompletedUpdateByProductIdAsync));
        public Task<Sdp> GetSdpByIdAsync(Guid productId, string apiVersion, CancellationToken cancellationToken) => Unreachable<Sdp>(nameof(GetSdpByIdAsync));
        public Task<SupportedProducts> GetSupportedProductsAsync(bool? decrypt, string apiVersion, CancellationToken cancellationToken) => Unreachable<SupportedProducts>(nameof(GetSupportedProductsAsync));
        public Task<ExternalSupportedProductsDto> GetExternalSupportedProductsAsync(bool? decrypt, string apiVersion, CancellationToken cancellationToken) => Unreachable<ExternalSupportedProductsDto>(nameof(GetExternalSupportedProductsAsync));
        public Task<ICollection<ExternalSdp>> GetSdpsAsync(Guid productId, string apiVersion, CancellationToken cancellationToken) => Unreachable<ICollection<ExternalSdp>>(nameof(GetSdpsAsync));
        public Task<ExternalSdp> GetSdpByCategoryIdAsync(Guid productId, Guid categoryId, string apiVersion, CancellationToken cancellationToken) => Unreachable<ExternalSdp>(nameof(GetSdpByCategoryIdAsync));
        public Task<ExternalSdp> GetSdpByUpdateIdAsync(Guid productId, Guid updateId, string apiVersion, CancellationToken cancellationToken) => Unreachable<ExternalSdp>(nameof(GetSdpByUpdateIdAsync));
    }
}

namespace AlroRex.Cloud.Api.Storage
{
    public class StorageApiClient(string baseUrl, HttpClient httpClient) : CloudApiClientBase(baseUrl, httpClient)
    {
        public Task<InstallUpdateInfo> GetInstallUpdateInfoForRevisionAsync(Guid updateId, int revisionId, string apiVersion, CancellationToken cancellationToken) => Unreachable<InstallUpdateInfo>(nameof(GetInstallUpdateInfoForRevisionAsync));
        public Task<FileResponse> GetIconAsync(string fileName, string apiVersion, CancellationToken cancellationToken) => Unreachable<FileResponse>(nameof(GetIconAsync));
    }
}

namespace AlroRex.Cloud.Api.Migration
{
    public class MigrationApiClient(string baseUrl, HttpClient httpClient) : CloudApiClientBase(baseUrl, httpClient)
    {
        public Task EnableMigrationByConnectionAsync(string publisherConnectionId, string apiVersion, CancellationToken cancellationToken) => Unreachable(nameof(EnableMigrationByConnectionAsync));
        public Task InitializeMigrationAsync(string publisherConnectionId, string productId, Guid? updateId, string apiVersion, CancellationToken cancellationToken) => Unreachable(nameof(InitializeMigrationAsync));
        public Task ApplyMigrationAsync(string publisherConnectionId, string productId, string apiVersion, ProductMigrationDto body, CancellationToken cancellationToken) => Unreachable(nameof(ApplyMigrationAsync));
        public Task ResyncMigrationAsync(string publisherConnectionId, string apiVersion, CancellationToken cancellationToken) => Unreachable(nameof(ResyncMigrationAsync));
        public Task<GetApplicationDtoPaginationDto> GetApplicationsListAsync(string publisherConnectionId, string search, int? skip, int? limit, string app_type, string app_statuses, string apiVersion, CancellationToken cancellationToken) => Unreachable<GetApplicationDtoPaginationDto>(nameof(GetApplicationsListAsync));
        public Task<GetMigrationStatusDto> GetMigrationStatusAsync(string publisherConnectionId, string apiVersion, CancellationToken cancellationToken) => Unreachable<GetMigrationStatusDto>(nameof(GetMigrationStatusAsync));
        public Task CreateApplicationAsync(string apiVersion, CMApplicationDto body, CancellationToken cancellationToken) => Unreachable(nameof(CreateApplicationAsync));
        public Task DeleteApplicationAsync(string productId, string apiVersion, CancellationToken cancellationToken) => Unreachable(nameof(DeleteApplicationAsync));
        public Task<GetProductInfoDto> GetProductAsync(string publisherConnectionId, string productId, string apiVersion, CancellationToken cancellationToken) => Unreachable<GetProductInfoDto>(nameof(GetProductAsync));
        public Task<ICollection<GetMigrationsDto>> GetProductMigrationsAsync(string publisherConnectionId, string productMigrationId, string apiVersion, CancellationToken cancellationToken) => Unreachable<ICollection<GetMigrationsDto>>(nameof(GetProductMigrationsAsync));
        public Task<ICollection<ConfigManagerAssignment>> GetApplicationAssignmentsAsync(string publisherConnectionId, string productId, string apiVersion, CancellationToken cancellationToken) => Unreachable<ICollection<ConfigManagerAssignment>>(nameof(GetApplicationAssignmentsAsync));
        public Task ReportMigrationErrorAsync(string apiVersion, ApplicationMigrationExternalErrorsDto body, CancellationToken cancellationToken) => Unreachable(nameof(ReportMigrationErrorAsync));
        public Task ReportImportErrorAsync(string apiVersion, ApplicationImportExternalErrorsDto body, CancellationToken cancellationToken) => Unreachable(nameof(ReportImportErrorAsync));
    }
}
