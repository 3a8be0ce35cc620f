/*
 * Creates a publisher connection through the cloud users API for a customer. The constructor
 * selects the users API version and starts from the core-settings users URL. Cloud config updates
 * later switch it to the region's users URL and clear the token once the config is no longer
 * configured. CreatePublisherConnectionAsync awaits RefreshToken for the customer, packs its
 * arguments into a ConnectPublisherModel and returns the API's response unchanged.
 */
#region

using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Cloud.Api.Users;
using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers;
using AlroRex.Services.Configuration;
using AlroRex.Services.Interfaces;

#endregion

namespace AlroRex.Services;

public class VelverenUserAuthUsersService
	: VelverenCloudService<UsersApiClient, VelverenUserTokenProvider, Guid>, IVelverenUserAuthUsersService
{
	public VelverenUserAuthUsersService(
		ICoreSettingsService coreSettingsService,
		HttpClient httpClient,
		IEventAggregator eventAggregator,
		ITokenProviderFactory<Guid> tokenProviderFactory,
		Func<HttpClient, UsersApiClient> apiClientFactory,
		IApiVersionOptions apiVersionOptions)
		: base(
			httpClient,
			eventAggregator,
			coreSettingsService,
			tokenProviderFactory,
			apiClientFactory,
			apiVersionOptions)
	{
		// Reads fields that the base constructor has already assigned; the core-settings URL stays
		// in use until the first cloud config update.
		_apiVersion = _apiVersionOptions.UsersApiVersion;
		SetBaseUri(_coreSettingsService.GetCoreSettings().UsersApiBaseUrl);
	}

	public async Task<ConnectPublisherResponseModel> CreatePublisherConnectionAsync(Guid customerId, string displayName, string connectionId, string scopeId,
		string publisherVersion, string licenseId, string publisherPublicKey, bool migrationEnabled, CancellationToken cancellationToken)
	{
		// Runs before the model is built, so if RefreshToken throws, no request is sent.
		await RefreshToken(cancellationToken, customerId).ConfigureAwait(false);

		var connectPublisherModel = new ConnectPublisherModel
		{
			DisplayName = displayName,
			ConnectionId = connectionId,
			ScopeId = scopeId,
			PublisherVersion = publisherVersion,
			LicenseId = licenseId,
			PublisherPublicKey = publisherPublicKey,
			MigrationEnabled = migrationEnabled
		};

		var response = await _apiClient.ConnectPublisherAsync(_apiVersion, connectPublisherModel, cancellationToken).ConfigureAwait(false);

		return response;
	}

	public override void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
	{
		// The address is updated before the token is cleared, as in the settings service, so both
		// services follow the same region after each config change.
		SetBaseUri(ResolveRegionUrl(cloudConfigDto, Cloud.Api.Geo.GeoApiClientExtension.GeoApiServiceUrl.usersBaseUrl));

		// If the cloud config is no longer configured then remove the access token.
		if (!cloudConfigDto.IsConfigured) ClearToken();
	}
}
