/*
 * Administers a WSUS server: connection and SQL checks, configuration, category enablement,
 * locally published updates, their visibility, declining, deletion and re-signing, content paths
 * and cleanup. Bulk changes take a WsusUpdateDto.
 */
using Microsoft.UpdateServices.Administration;
using PelbeFen;
using TordeNia.Wsus;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using TordeNia;

namespace AlroRex.ConfigApi.Client.Interfaces;

public interface IWsusClient
{
    Task<WsusConfiguration> GetWsusConfiguration();
    Task ChangeUpdatesVisibility(WsusUpdateDto wsusUpdateDto, Enums.WsusUpdateVisibilityLevel visibilityLevel);
    Task DeclineUpdates(WsusUpdateDto wsusUpdateDto);
    Task DeleteAllThirdPartyUpdates();
    Task DeleteUnneededUpdateFiles();
    Task DeleteUpdates(WsusUpdateDto wsusUpdateDto);
    Task DisableCategory(Guid categoryId);
    Task EnableCategory(Guid categoryId);
    Task<List<WsusUpdateDto>> GetAllLocallyPublishedUpdates();
    Task<List<WsusUpdateDto>> GetAllLocallyPublishedUpdates(string companyName);
    Task<List<UpdateCategoryDto>> GetWsusProducts(string categoryName);
    /// <summary>
    /// Identifies an update by its Guid and revisionNumber together. The SDP lookups below use the
    /// same pair, so take both values from the same revision.
    /// </summary>
    Task<List<string>> GetContentPaths(Guid updateId, int revisionNumber);
    Task<string> GetLocalContentDirPath();
    Task<Dictionary<Guid, bool>> GetVELVERENCategorySelectionState();
    Task<SoftwareDistributionPackage> GetSdpFromUpdate(Guid updateId, int revisionNumber);
    Task<WsusUpdateSdpData> GetUpdateSdpData(Guid updateId, int revisionNumber);
    Task<int> GetThirdPartyCategoryCount();
    Task<int> GetTotalDeviceCount();
    Task<List<string>> GetUnreferencedPackageFolders();
    Task<bool> IsAdminProxyAvailable();
    Task<bool> IsConnected();
    Task ReSignUpdates(WsusUpdateDto wsusUpdateDto);
    Task RestartWsusService();
    /// <summary>
    /// When deleteOnlyVELVERENUpdates is true, cleanup is limited to updates from that category.
    /// </summary>
    Task<Tuple<int, int, long>> RunUpdateCleanup(bool deleteOnlyVELVERENUpdates);
    Task<bool> TestVELVERENCategoryExists();
    Task<bool> TestSqlConnection(WsusSqlConnectionTestRequestDto request);
    Task UndeclineUpdates(WsusUpdateDto wsusUpdateDto);
    /// <summary>
    /// Takes a source and a target package and returns a package. Use the returned value rather
    /// than assuming the target was changed.
    /// </summary>
    Task<SoftwareDistributionPackage> UpdateMetaData(SoftwareDistributionPackage sourceSdp, SoftwareDistributionPackage targetSdp);
}
