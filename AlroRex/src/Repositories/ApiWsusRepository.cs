/*
 * Implements the WSUS repository contract as a thin asynchronous adapter over an injected WSUS
 * client. Each method awaits one call on that client and hands back its result or exception
 * unchanged. The repository adds no caching, validation or state of its own beyond the client
 * reference, so connection handling and retries are whatever the client provides.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Repositories.Interfaces;
using static PelbeFen.Enums;
using TordeNia.Wsus;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Repositories;

public class ApiWsusRepository : IWsusRepository
{
    /// <summary>
    /// This single client is set once by the constructor and shared by every call, and nothing here
    /// replaces it.
    /// </summary>
    private readonly IWsusClient _wsusClient;

    /// <summary>
    /// The passed client is stored as is, so every later call goes straight to that same instance.
    /// </summary>
    public ApiWsusRepository(IWsusClient wsusClient)
    {
        _wsusClient = wsusClient;
    }

    /// <summary>
    /// ConfigureAwait(false) lets the continuation run without the caller's synchronization
    /// context. That keeps a caller on a UI or request context from deadlocking if it blocks on the
    /// returned task, and the same holds for every method below.
    /// </summary>
    public async Task DeclineUpdates(WsusUpdateDto wsusUpdateDto)
        => await _wsusClient.DeclineUpdates(wsusUpdateDto).ConfigureAwait(false);

    public async Task UndeclineUpdates(WsusUpdateDto wsusUpdateDto)
        => await _wsusClient.UndeclineUpdates(wsusUpdateDto).ConfigureAwait(false);

    public async Task DeleteAllThirdPartyUpdates()
        => await _wsusClient.DeleteAllThirdPartyUpdates().ConfigureAwait(false);

    public async Task DeleteUnneededUpdateFiles()
        => await _wsusClient.DeleteUnneededUpdateFiles().ConfigureAwait(false);

    public async Task DeleteUpdates(WsusUpdateDto wsusUpdateDto)
        => await _wsusClient.DeleteUpdates(wsusUpdateDto).ConfigureAwait(false);

    public async Task DisableCategory(Guid categoryId)
        => await _wsusClient.DisableCategory(categoryId).ConfigureAwait(false);

    public async Task EnableCategory(Guid categoryId)
        => await _wsusClient.EnableCategory(categoryId).ConfigureAwait(false);

    public async Task<List<UpdateCategoryDto>> GetWsusProducts(string categoryName)
        => await _wsusClient.GetWsusProducts(categoryName).ConfigureAwait(false);

    public async Task<List<WsusUpdateDto>> GetAllLocallyPublishedUpdates()
        => await _wsusClient.GetAllLocallyPublishedUpdates().ConfigureAwait(false);

    /// <summary>
    /// This overload sits beside the parameterless version, and any filtering by company name
    /// happens in the client rather than here.
    /// </summary>
    public async Task<List<WsusUpdateDto>> GetAllLocallyPublishedUpdates(string companyName)
        => await _wsusClient.GetAllLocallyPublishedUpdates(companyName).ConfigureAwait(false);

    public async Task<string> GetLocalContentDirPath()
        => await _wsusClient.GetLocalContentDirPath().ConfigureAwait(false);

    public async Task<Dictionary<Guid, bool>> GetVELVERENCategorySelectionState()
        => await _wsusClient.GetVELVERENCategorySelectionState().ConfigureAwait(false);

    /// <summary>
    /// An update id together with a revision number selects one specific revision. The returned
    /// package type comes straight from the WSUS administration library.
    /// </summary>
    public async Task<Microsoft.UpdateServices.Administration.SoftwareDistributionPackage> GetSdpFromUpdate(Guid updateId, int revisionNumber)
        => await _wsusClient.GetSdpFromUpdate(updateId, revisionNumber).ConfigureAwait(false);

    public async Task<WsusUpdateSdpData> GetUpdateSdpData(Guid updateId, int revisionNumber)
        => await _wsusClient.GetUpdateSdpData(updateId, revisionNumber).ConfigureAwait(false);

    public async Task<int> GetThirdPartyCategoryCount(WsusSqlCredentialDto wsusSqlCredentialDto)
        => await _wsusClient.GetThirdPartyCategoryCount().ConfigureAwait(false);

    public async Task<int> GetTotalDeviceCount()
        => await _wsusClient.GetTotalDeviceCount().ConfigureAwait(false);

    public async Task<List<string>> GetUnreferencedPackageFolders()
        => await _wsusClient.GetUnreferencedPackageFolders().ConfigureAwait(false);

    public async Task<WsusConfiguration> GetWsusConfiguration()
        => await _wsusClient.GetWsusConfiguration().ConfigureAwait(false);

    public async Task<bool> IsAdminProxyAvailable()
        => await _wsusClient.IsAdminProxyAvailable().ConfigureAwait(false);

    public async Task<bool> IsConnected()
        => await _wsusClient.IsConnected().ConfigureAwait(false);

    public async Task ReSignUpdates(WsusUpdateDto wsusUpdateDto)
        => await _wsusClient.ReSignUpdates(wsusUpdateDto).ConfigureAwait(false);

    public async Task RestartWsusService()
        => await _wsusClient.RestartWsusService().ConfigureAwait(false);

    /// <summary>
    /// The flag is forwarded as is, and the three tuple values come back from the client untouched.
    /// </summary>
    public async Task<Tuple<int, int, long>> RunUpdateCleanup(bool deleteOnlyVELVERENUpdates)
        => await _wsusClient.RunUpdateCleanup(deleteOnlyVELVERENUpdates).ConfigureAwait(false);

    public async Task<bool> TestVELVERENCategoryExists()
        => await _wsusClient.TestVELVERENCategoryExists().ConfigureAwait(false);

    public async Task<bool> TestSqlConnection(WsusSqlConnectionTestRequestDto request)
        => await _wsusClient.TestSqlConnection(request).ConfigureAwait(false);

    /// <summary>
    /// Both packages are handed to the client and whichever package it returns is passed back.
    /// Nothing here copies or compares them.
    /// </summary>
    public async Task<Microsoft.UpdateServices.Administration.SoftwareDistributionPackage> UpdateMetaData(Microsoft.UpdateServices.Administration.SoftwareDistributionPackage sourceSdp, Microsoft.UpdateServices.Administration.SoftwareDistributionPackage targetSdp)
        => await _wsusClient.UpdateMetaData(sourceSdp, targetSdp).ConfigureAwait(false);

    /// <summary>
    /// This forwards to the client's ChangeUpdatesVisibility, whose name differs from this
    /// method's, with the same two arguments.
    /// </summary>
    public async Task ChangeUpdateVisibility(WsusUpdateDto wsusUpdateDto, WsusUpdateVisibilityLevel visibility)
        => await _wsusClient.ChangeUpdatesVisibility(wsusUpdateDto, visibility).ConfigureAwait(false);

    /// <summary>
    /// This returns the client's list for the given update revision unchanged, including an empty
    /// list.
    /// </summary>
    public async Task<List<string>> GetContentPaths(Guid updateId, int revisionNumber)
        => await _wsusClient.GetContentPaths(updateId, revisionNumber).ConfigureAwait(false);
}
