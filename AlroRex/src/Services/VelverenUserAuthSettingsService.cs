/*
 * Calls the cloud settings API on behalf of a customer to delete a publisher connection or switch
 * its migration flag. The constructor picks the settings API version and points the inherited API
 * client at the core-settings base URL; later cloud config updates re-point it at the region's
 * settings URL. Each operation validates the connection id, then awaits RefreshToken for the
 * customer, and only then sends the request.
 */
#region

using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Cloud.Api.Settings;
using AlroRex.Events;
using AlroRex.Factories.Interfaces;
using AlroRex.Providers;
using AlroRex.Services.Configuration;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using ILoggerFactory = AlroRex.Factories.ILoggerFactory;

#endregion

namespace AlroRex.Services;

public class VelverenUserAuthSettingsService
	: VelverenCloudService<SettingsApiClient, VelverenUserTokenProvider, Guid>, IVelverenUserAuthSettingsService
{
	private readonly VelverenLogger _logger;

	public VelverenUserAuthSettingsService(
		ICoreSettingsService coreSettingsService,
		HttpClient httpClient,
		IEventAggregator eventAggregator,
		ITokenProviderFactory<Guid> tokenProviderFactory,
		Func<HttpClient, SettingsApiClient> apiClientFactory,
		IApiVersionOptions apiVersionOptions,
		ILoggerFactory loggerFactory = null)
		: base(
			httpClient,
			eventAggregator,
			coreSettingsService,
			tokenProviderFactory,
			apiClientFactory,
			apiVersionOptions)
	{
		// The logger factory is optional. When it is null, _logger stays null and every log call
		// below is skipped through the null-conditional operator.
		_logger = loggerFactory?.CreateInstance(nameof(VelverenUserAuthSettingsService));
		_apiVersion = _apiVersionOptions.SettingsApiVersion;
		// Uses fields set by the base constructor, which runs first. This sets the starting
		// address until OnCloudConfigUpdated supplies a region URL.
		SetBaseUri(_coreSettingsService.GetCoreSettings().SettingsApiBaseUrl);
	}

	public async Task DeletePublisherConnectionAsync(Guid customerId, string connectionId, CancellationToken cancellationToken)
	{
		// Validation comes first, so a missing id throws before any token work or network call.
		RequireConnectionId(connectionId);
		await RefreshToken(cancellationToken, customerId).ConfigureAwait(false);
		_logger?.LogDebug("Deleting a publisher connection [ConnectionId: " + connectionId + "]");
		await _apiClient.DeletePublisherConnectionAsync(connectionId, _apiVersion, cancellationToken).ConfigureAwait(false);
	}

	public async Task UpdatePublisherMigrationEnabledAsync(Guid customerId, string connectionId, bool migrationEnabled, string scopeId, CancellationToken cancellationToken)
	{
		RequireConnectionId(connectionId);
		await RefreshToken(cancellationToken, customerId).ConfigureAwait(false);
		_logger?.LogDebug($"Updating publisher migration enabled [ConnectionId: {connectionId}, MigrationEnabled: {migrationEnabled}]");
		await _apiClient.UpdatePublisherMigrationEnabledAsync(connectionId, migrationEnabled, scopeId, _apiVersion, cancellationToken).ConfigureAwait(false);
	}

	/// <summary>
	/// Rejects null, empty or whitespace-only ids; for example "  " throws an ArgumentException
	/// naming connectionId.
	/// </summary>
	private static void RequireConnectionId(string connectionId)
	{
		if (string.IsNullOrWhiteSpace(connectionId))
		{
			throw new ArgumentException("A server-supplied publisher connection id is required.", nameof(connectionId));
		}
	}

	public override void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto)
	{
		// Resolves the settings base URL for the region in the new config and applies it before
		// the token check, so the address is updated whether or not the config is still
		// configured.
		SetBaseUri(ResolveRegionUrl(cloudConfigDto, Cloud.Api.Geo.GeoApiClientExtension.GeoApiServiceUrl.settingsBaseUrl));

		// If the cloud config is no longer configured then remove the access token.
		if (!cloudConfigDto.IsConfigured) ClearToken();
	}
}
