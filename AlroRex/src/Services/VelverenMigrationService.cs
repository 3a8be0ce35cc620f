/*
 * Wraps the migration API client for the publisher connection. Each public method awaits
 * RefreshToken from the base class, which puts a fresh bearer header on the shared HttpClient, and
 * then forwards its arguments and the configured migration API version to the matching client
 * method, returning the result unchanged. The base URL comes from core settings at construction
 * and then follows cloud config updates. When an update reports the cloud as unconfigured, the
 * cached token and header are dropped.
 */
using velveren.Logger.Extensions;
using velveren.Logger;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers;
using AlroRex.Services.Configuration;
using AlroRex.Services.Interfaces;
using System;
using System.Net.Http;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Cloud.Api.Migration;
using AlroRex.Cloud.Api.Geo;
using static AlroRex.Cloud.Api.Geo.GeoApiClientExtension;

namespace AlroRex.Services
{
    /// <summary>
    /// Each call refreshes the publisher token before using the migration client; these awaits do
    /// not use ConfigureAwait(false).
    /// </summary>
    public class VelverenMigrationService : VelverenCloudService<MigrationApiClient, VelverenPublisherTokenProvider>, IVelverenMigrationService
    {
        public VelverenMigrationService(ICoreSettingsService coreSettingsService, HttpClient httpClient, IEventAggregator eventAggregator, ITokenProviderFactory tokenProviderFactory, Func<HttpClient, MigrationApiClient> apiClientFactory, IApiVersionOptions apiVersionOptions) : base(httpClient, eventAggregator, coreSettingsService, tokenProviderFactory, apiClientFactory, apiVersionOptions)
        {
            // Replaces the base default of "1.0"; every client call below passes this value as the
            // API version.
            _apiVersion = apiVersionOptions.MigrationApiVersion;
            // The configured URL is used until a cloud config update supplies a regional migration
            // URL.
            SetBaseUri(_coreSettingsService.GetCoreSettings().MigrationApiBaseUrl);
        }
        public async Task EnableMigrationByConnection(string publisherConnectionId,  CancellationToken cancellationToken)
        {
            // Refreshing first matters because the header lives on an HttpClient other services
            // may share, so it may have been replaced or cleared since this service last used it.
            await RefreshToken(cancellationToken);

            // Exceptions from the client reach the caller unchanged; unlike IsConnected, nothing
            // here catches them.
            await _apiClient.EnableMigrationByConnectionAsync(publisherConnectionId, _apiVersion, cancellationToken);
        }
        public async Task InitializeMigrationAsync(string publisherConnectionId, string productId, Guid? updateId, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);

            // A null updateId is passed through as null.
            await _apiClient.InitializeMigrationAsync(publisherConnectionId, productId, updateId, _apiVersion, cancellationToken);
        }
        public async Task ApplyMigrationAsync(string publisherConnectionId, string productId, ProductMigrationDto productMigrationDto, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);

            // The body goes after the version in the client call, whereas this method takes it
            // before the cancellation token.
            await _apiClient.ApplyMigrationAsync(publisherConnectionId, productId, _apiVersion, productMigrationDto, cancellationToken);
        }
        public async Task ResyncMigrationAsync(string publisherConnectionId, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);

            await _apiClient.ResyncMigrationAsync(publisherConnectionId, _apiVersion, cancellationToken);
        }
        /// <summary>
        /// The parameter order here differs from the client call: skip and limit move ahead of
        /// app_type and app_statuses.
        /// </summary>
        public async Task<GetApplicationDtoPaginationDto> GetApplicationsListAsync(string publisherConnectionId, string search, string app_type, string app_statuses, CancellationToken cancellationToken, int? skip, int? limit)
        {
            await RefreshToken(cancellationToken);

            // For example, a call with (id, "abc", "t", "s", ct, 0, 50) becomes client(id, "abc",
            // 0, 50, "t", "s", version, ct). A null skip or limit is passed through as null.
            return await _apiClient.GetApplicationsListAsync(publisherConnectionId, search, skip, limit, app_type, app_statuses, _apiVersion, cancellationToken);
        }
        public async Task<GetMigrationStatusDto> GetMigrationStatusAsync(string publisherConnectionId, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);

            return await _apiClient.GetMigrationStatusAsync(publisherConnectionId, _apiVersion, cancellationToken);
        }
        public async Task CreateApplicationAsync(CMApplicationDto body, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);

            // No connection id is sent here, only the version and body.
            await _apiClient.CreateApplicationAsync(_apiVersion, body, cancellationToken);
        }
        public async Task DeleteApplicationAsync(string productId, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);

            // The application is identified by productId alone, with no connection id.
            await _apiClient.DeleteApplicationAsync(productId, _apiVersion, cancellationToken);
        }
        public async Task<GetProductInfoDto> GetProductAsync(string publisherConnectionId, string productId, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);

            return await _apiClient.GetProductAsync(publisherConnectionId, productId, _apiVersion, cancellationToken);
        }
        public async Task<ICollection<GetMigrationsDto>> GetProductMigrationsAsync(string publisherConnectionId, string productMigrationId, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);

            return await _apiClient.GetProductMigrationsAsync(publisherConnectionId, productMigrationId, _apiVersion, cancellationToken);
        }
        public async Task<ICollection<ConfigManagerAssignment>> GetApplicationAssignmentsAsync(string publisherConnectionID, string productId, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);

            // The connection id comes first, as in the other per-connection calls.
            return await _apiClient.GetApplicationAssignmentsAsync(publisherConnectionID, productId, _apiVersion, cancellationToken);
        }
        public async Task ReportMigrationErrorAsync(ApplicationMigrationExternalErrorsDto body, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);

            // Error reports also need a fresh token, so a failed token fetch stops the report as
            // well.
            await _apiClient.ReportMigrationErrorAsync(_apiVersion, body, cancellationToken);
        }
        public async Task ReportImportErrorAsync(ApplicationImportExternalErrorsDto body, CancellationToken cancellationToken)
        {
            await RefreshToken(cancellationToken);

            await _apiClient.ReportImportErrorAsync(_apiVersion, body, cancellationToken);
        }
        /// <summary>
        /// The URL is set before the IsConfigured check, so a null config throws only after
        /// ResolveRegionUrl returns null and the URL is kept.
        /// </summary>
        public override void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
        {
            // The null-forgiving operator only affects compiler warnings. A null result still
            // reaches SetBaseUri, where Uri.TryCreate fails and the current URL stays.
            SetBaseUri(ResolveRegionUrl(cloudConfigDto, GeoApiServiceUrl.migrationBaseUrl)!);
            // An unconfigured cloud drops the cached token so later calls fetch a new one.
            if(cloudConfigDto.IsConfigured == false)
            {
                // This also removes the Bearer header from the shared HttpClient, so the next
                // request made through it carries no token until a RefreshToken call sets one
                // again.
                ClearToken();
            }
        }
    }
}
