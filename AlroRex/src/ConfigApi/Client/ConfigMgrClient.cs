/*
 * A typed HTTP client for a configuration-manager service. Each method builds a route under the
 * "api/configmgr" base route and picks an HTTP verb, usually as a method group or a small lambda.
 * It then hands the route, the verb and the expected result type to the inherited ExecuteRequest.
 * Three bulk application reads use ExecuteRequestWithJobPolling instead, passing the jobs client,
 * the string "ConfigMgrJobTimeout" and a one-second TimeSpan. Beyond the base class, the only
 * state the class holds is the jobs client, and no method keeps per-call state, so calls have no
 * required order.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.ApplicationDiscovery;
using TordeNia.ConfigMgr;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using TallaLin.Interfaces;

namespace AlroRex.ConfigApi.Client;

public class ConfigMgrClient : BaseApiClient, IConfigMgrClient
{
	/// <summary>
	/// Used only by the three job-polling calls; the constructor guarantees it is never null.
	/// </summary>
	private readonly IJobsClient _jobsClient;

	/// <summary>
	/// The constructor hands "api/configmgr" to the base class, and every route below starts from
	/// _baseRoute.
	/// </summary>
	public ConfigMgrClient(HttpClient httpClient, IJobsClient jobsClient, IRegistry registry, ILoggerFactory loggerFactory) : base(httpClient, "api/configmgr",  registry, loggerFactory)
	{
		// Rejecting null here means a missing jobs client fails at construction rather than on the
		// first polling call.
		_jobsClient = jobsClient ?? throw new ArgumentNullException(nameof(jobsClient));
	}

	public async Task EnsureConnection()
	{
		// The result type is object and the value is discarded, so the call matters only for
		// whether it completes or throws.
		await ExecuteRequest<object>(_httpClient.GetAsync, $"{_baseRoute}/heartbeat").ConfigureAwait(false);
	}

	public async Task<SmsProviderTestResultDto> TestConnection(SmsProviderTestRequestDto request)
	{
		var result = await ExecuteRequest<SmsProviderTestResultDto>((uri, ct) => _httpClient.PostAsJsonAsync(uri, request, ct),
			$"{_baseRoute}/testconnection").ConfigureAwait(false);

		// A null result is replaced by a failure DTO, so callers always get an object with Success
		// set.
		return result ?? new SmsProviderTestResultDto { Success = false, ErrorMessage = "No response from the service." };
	}
	public async Task<ConfigMgrSite> GetConfigMgrSiteInfo()
	{
		return await ExecuteRequest<ConfigMgrSite>(_httpClient.GetAsync, $"{_baseRoute}/siteinfo").ConfigureAwait(false);
	}

	public async Task<string> GetSiteScopeId()
	{
		return await ExecuteRequest<string>(_httpClient.GetAsync, $"{_baseRoute}/siteinfo/scopeid").ConfigureAwait(false);
	}

	public async Task<bool> IsConnected()
	{
		try
		{
			// Any exception from the heartbeat, whatever its cause, ends in the catch below.
			await EnsureConnection().ConfigureAwait(false);
			return true;
		}
		catch
		{
			// A bare catch maps every failure to false, so callers cannot tell an unreachable
			// service from any other error.
			return false;
		}
	}

	public async Task<bool> IsConfigured()
	{
		return await ExecuteRequest<bool>(_httpClient.GetAsync, $"{_baseRoute}/isconfigured").ConfigureAwait(false);
	}

	public async Task<List<SmsDistributionPointGroup>> GetDistributionPointGroupsAsync()
	{
		return await ExecuteRequest<List<SmsDistributionPointGroup>>(_httpClient.GetAsync, $"{_baseRoute}/distributionpointgroups").ConfigureAwait(false);
	}

	public async Task<List<SmsSecuredCategory>> GetSecurityScopesAsync()
	{
		return await ExecuteRequest<List<SmsSecuredCategory>>(_httpClient.GetAsync, $"{_baseRoute}/securityscopes").ConfigureAwait(false);
	}

	public async Task<List<SmsCategory>> GetAdminCategoriesAsync()
	{
		return await ExecuteRequest<List<SmsCategory>>(_httpClient.GetAsync, $"{_baseRoute}/categories/admin").ConfigureAwait(false);
	}

	public async Task<SmsCategory?> CreateAdminCategoryAsync(string categoryName)
	{
		// This is a POST with no body; the category name travels only in the query string.
		return await ExecuteRequest<SmsCategory?>(uri => _httpClient.PostAsync(uri, null), $"{_baseRoute}/categories/admin?categoryName={categoryName}").ConfigureAwait(false);
	}

	public async Task<List<SmsCategory>> GetUserCategoriesAsync()
	{
		return await ExecuteRequest<List<SmsCategory>>(_httpClient.GetAsync, $"{_baseRoute}/categories/user").ConfigureAwait(false);
	}

	public async Task<SmsCategory?> CreateUserCategoryAsync(string categoryName)
	{
		return await ExecuteRequest<SmsCategory?>(uri => _httpClient.PostAsync(uri, null), $"{_baseRoute}/categories/user?categoryName={categoryName}").ConfigureAwait(false);
	}

	public async Task<List<ConfigMgrCollection>> GetDeviceCollectionsAsync(string collectionId = "")
	{
		// The suffix is added only when collectionId is not null or empty: "" gives
		// ".../collections", while "ABC" gives ".../collections/ABC".
		return await ExecuteRequest<List<ConfigMgrCollection>>(_httpClient.GetAsync,
			$"{_baseRoute}/collections{(string.IsNullOrEmpty(collectionId) ? "" : $"/{Uri.EscapeUriString(collectionId)}")}").ConfigureAwait(false);
	}

	public async Task<List<DirectoryContentInfo>> GetConfigMgrDirectoryContentInfo(CancellationToken cancellationToken = default)
	{
		// The caller's token reaches the base call and the lambda's ct is forwarded to GetAsync;
		// only this method and the next accept a token.
		return await ExecuteRequest<List<DirectoryContentInfo>>((uri, ct) => _httpClient.GetAsync(uri, ct), $"{_baseRoute}/applications/directorycontentinfo", cancellationToken).ConfigureAwait(false);
	}

	public async Task<List<ConfigMgrAppInfo>> GetConfigMgrAppContentInfo(CancellationToken cancellationToken = default)
	{
		return await ExecuteRequest<List<ConfigMgrAppInfo>>((uri, ct) => _httpClient.GetAsync(uri, ct), $"{_baseRoute}/applications/appcontentinfo", cancellationToken).ConfigureAwait(false);
	}

	public async Task UpdateContentPath(string packageId, string contentPath)
	{
		// This is a PUT with no body; packageId and contentPath are each escaped with
		// Uri.EscapeUriString before going into the query string.
		await ExecuteRequest<object>(uri => _httpClient.PutAsync(uri, null), $"{_baseRoute}/applications/movecontent?packageId={Uri.EscapeUriString(packageId)}&contentPath={Uri.EscapeUriString(contentPath)}").ConfigureAwait(false);
	}

	public async Task<List<ManagedApp>> GetManagedConfigMgrApplicationsAsync(List<ManagedApp> currentManagedApps)
	{
		// The current managed app list is posted as the JSON body, and the result comes back
		// through the job-polling path rather than a single response.
		return await ExecuteRequestWithJobPolling<List<ManagedApp>>(uri => _httpClient.PostAsJsonAsync(uri, currentManagedApps), $"{_baseRoute}/applications/managed", _jobsClient, "ConfigMgrJobTimeout", TimeSpan.FromSeconds(1)).ConfigureAwait(false);
	}

	public async Task<List<DeviceAppInstance>> GetDiscoveredConfigMgrApplicationsAsync(List<ManagedApp> currentManagedApps)
	{
		// The request shape matches the managed-apps call, with the same list as body but a
		// different route and result type.
		return await ExecuteRequestWithJobPolling<List<DeviceAppInstance>>(uri => _httpClient.PostAsJsonAsync(uri, currentManagedApps), $"{_baseRoute}/applications/discovered", _jobsClient, "ConfigMgrJobTimeout", TimeSpan.FromSeconds(1)).ConfigureAwait(false);
	}

	public async Task<List<SmsConsoleFolder>> GetApplicationFoldersAsync()
	{
		return await ExecuteRequest<List<SmsConsoleFolder>>(_httpClient.GetAsync, $"{_baseRoute}/applications/folders").ConfigureAwait(false);
	}

	public async Task<int> CreateApplicationFolderAsync(string folderPath)
	{
		// The int result is whatever the service returns for the created folder; the path is sent
		// escaped in the query string.
		return await ExecuteRequest<int>(uri => _httpClient.PostAsync(uri, null), $"{_baseRoute}/applications/folders?folderPath={Uri.EscapeUriString(folderPath)}").ConfigureAwait(false);
	}

	public async Task<List<SmsApplicationDTO>> GetApplicationsAsync()
	{
		// A plain GET that still goes through job polling, unlike the other GETs in this class.
		return await ExecuteRequestWithJobPolling<List<SmsApplicationDTO>>(_httpClient.GetAsync, $"{_baseRoute}/applications", _jobsClient, "ConfigMgrJobTimeout", TimeSpan.FromSeconds(1)).ConfigureAwait(false);
	}

	public async Task<List<SmsContent>> GetApplicationContentAsync(string modelName)
	{
		return await ExecuteRequest<List<SmsContent>>(_httpClient.GetAsync, $"{_baseRoute}/applications/contentlocations?modelName={Uri.EscapeUriString(modelName)}").ConfigureAwait(false);
	}

	public async Task DeleteApplicationAsync(string modelName, bool deleteContent = true)
	{
		// Interpolating a bool writes "True" or "False", so the default sends
		// "&deleteContent=True".
		await ExecuteRequest<object>(_httpClient.DeleteAsync, $"{_baseRoute}/applications?modelName={Uri.EscapeUriString(modelName)}&deleteContent={deleteContent}").ConfigureAwait(false);
	}

	public async Task<int> DeleteApplicationDeploymentsAsync(string modelName)
	{
		// This uses DELETE with the model name in the query string and returns the service's int
		// result.
		return await ExecuteRequest<int>(_httpClient.DeleteAsync, $"{_baseRoute}/applications/deployments?modelName={Uri.EscapeUriString(modelName)}").ConfigureAwait(false);
	}

	public async Task<List<SmsUpdateCategoryInstance>> GetUpdateCategoriesAsync(string productName)
	{
		return await ExecuteRequest<List<SmsUpdateCategoryInstance>>(_httpClient.GetAsync, $"{_baseRoute}/updates/categories?productName={Uri.EscapeUriString(productName)}").ConfigureAwait(false);
	}

	public async Task SetUpdateCategoryStateAsync(string categoryId, bool enabled)
	{
		// enabled is written into the query string as "True" or "False"; the PUT itself carries no
		// body.
		await ExecuteRequest<object>(uri => _httpClient.PutAsync(uri, null), $"{_baseRoute}/updates/categories?categoryId={Uri.EscapeUriString(categoryId)}&enabled={enabled}").ConfigureAwait(false);
	}

	public async Task<List<SmsSoftwareUpdatesPackage>> GetConflictingDeploymentPackagesAsync(string sourcePath)
	{
		return await ExecuteRequest<List<SmsSoftwareUpdatesPackage>>(_httpClient.GetAsync, $"{_baseRoute}/updates/packages/conflict?sourcePath={Uri.EscapeUriString(sourcePath)}").ConfigureAwait(false);
	}

	public async Task<List<SmsComponent>> GetComponentsAsync()
	{
		return await ExecuteRequest<List<SmsComponent>>(_httpClient.GetAsync, $"{_baseRoute}/components").ConfigureAwait(false);
	}

	public async Task<SmsComponentState> QueryComponent(SmsComponent smsComponent)
	{
		return await ExecuteRequest<SmsComponentState>(uri => _httpClient.PostAsJsonAsync(uri, smsComponent), $"{_baseRoute}/components/query").ConfigureAwait(false);
	}

	public async Task<int> RestartComponent(SmsComponent smsComponent)
	{
		// The int from the service is returned unchanged; no code here checks its value.
		var result = await ExecuteRequest<int>(uri => _httpClient.PostAsJsonAsync(uri, smsComponent), $"{_baseRoute}/components/restart").ConfigureAwait(false);

		return result;
	}

	public async Task<int> StartComponent(SmsComponent smsComponent)
	{
		// This matches RestartComponent except for the route, so the service route alone selects
		// the action.
		return await ExecuteRequest<int>(uri => _httpClient.PostAsJsonAsync(uri, smsComponent), $"{_baseRoute}/components/start").ConfigureAwait(false);
	}

	public async Task<int> StopComponent(SmsComponent smsComponent)
	{
		return await ExecuteRequest<int>(uri => _httpClient.PostAsJsonAsync(uri, smsComponent), $"{_baseRoute}/components/stop").ConfigureAwait(false);
	}

	public async Task<bool> TestCertManagement()
	{
		return await ExecuteRequest<bool>(_httpClient.GetAsync, $"{_baseRoute}/components/certmanagement").ConfigureAwait(false);
	}

	public async Task<List<string>> GetDistributionPointsForPackageId(string packageId)
	{
		return await ExecuteRequest<List<string>>(_httpClient.GetAsync, $"{_baseRoute}/distributionpoints?packageId={Uri.EscapeUriString(packageId)}").ConfigureAwait(false);
	}

	public async Task<List<DistributionPointInfo>> GetDistributionPoints(string dpNameFilter = null)
	{
		var route = $"{_baseRoute}/distributionpoints/search";
		// A null or empty filter searches without any query string; for example, "dp1" gives
		// ".../search?dpNameFilter=dp1".
		if (!string.IsNullOrEmpty(dpNameFilter))
		{
			route += $"?dpNameFilter={Uri.EscapeUriString(dpNameFilter)}";
		}

		return await ExecuteRequest<List<DistributionPointInfo>>(_httpClient.GetAsync, route).ConfigureAwait(false);
	}

	public async Task<int> TriggerSupSyncNow(bool isFullSync)
	{
		// For example, isFullSync false produces "?fullSync=False".
		var result = await ExecuteRequest<int>(uri => _httpClient.PutAsync(uri, null), $"{_baseRoute}/updates/sync?fullSync={isFullSync}").ConfigureAwait(false);

		return result;
	}

	public async Task<CmWsusSyncManagerConfig> GetWsusSyncManagerConfig()
	{
		return await ExecuteRequest<CmWsusSyncManagerConfig>(_httpClient.GetAsync, $"{_baseRoute}/updates/wsusSyncManagerConfig").ConfigureAwait(false);
	}

	public async Task<bool> TestAdminRoleExists(string roleName)
	{
		// A null roleName becomes "roleName=" instead of throwing. Uri.EscapeDataString also
		// encodes characters such as '&' and '=', which keeps them inside the value.
		return await ExecuteRequest<bool>(_httpClient.GetAsync, $"{_baseRoute}/adminroles/exists?roleName={Uri.EscapeDataString(roleName ?? string.Empty)}").ConfigureAwait(false);
	}

	public async Task<int> ImportAdminRole(string rolesXml, bool overwrite)
	{
		// The XML string is sent as a JSON string body, while overwrite goes in the query string
		// as "True" or "False".
		return await ExecuteRequest<int>(uri => _httpClient.PostAsJsonAsync(uri, rolesXml),
			$"{_baseRoute}/adminroles/import?overwrite={overwrite}").ConfigureAwait(false);
	}
}
