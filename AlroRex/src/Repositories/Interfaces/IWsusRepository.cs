/*
 * Async contract over a WSUS server covering connection and configuration checks, device and
 * category counts, and the lifecycle of locally published updates: decline, undecline, delete,
 * re-sign and change visibility. It also covers category enable or disable by GUID, reading
 * software distribution packages and content paths, and update cleanup. Every member returns a
 * Task, so callers await each one.
 */
using Microsoft.UpdateServices.Administration;
using static PelbeFen.Enums;
using TordeNia.Wsus;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Repositories.Interfaces
{
    public interface IWsusRepository
    {
        Task DeclineUpdates(WsusUpdateDto wsusUpdateDto);
        Task DeleteAllThirdPartyUpdates();
        Task DeleteUnneededUpdateFiles();
        Task DeleteUpdates(WsusUpdateDto wsusUpdateDto);
        Task DisableCategory(Guid categoryId);
        Task EnableCategory(Guid categoryId);
        Task<List<WsusUpdateDto>> GetAllLocallyPublishedUpdates();
        /// <summary>
        /// Overload that narrows the locally published updates by a company name string.
        /// </summary>
        Task<List<WsusUpdateDto>> GetAllLocallyPublishedUpdates(string companyName);
        Task<List<UpdateCategoryDto>> GetWsusProducts(string categoryName);
        Task<string> GetLocalContentDirPath();
        Task<Dictionary<Guid, bool>> GetVELVERENCategorySelectionState();
        /// <summary>
        /// Both the update GUID and the revision number are passed, so a single revision's package
        /// is addressed.
        /// </summary>
        Task<SoftwareDistributionPackage> GetSdpFromUpdate(Guid updateId, int revisionNumber);
        Task<WsusUpdateSdpData> GetUpdateSdpData(Guid updateId, int revisionNumber);
        /// <summary>
        /// The only member here that takes SQL credentials as input.
        /// </summary>
        Task<int> GetThirdPartyCategoryCount(WsusSqlCredentialDto wsusSqlCredentialDto);
        Task<int> GetTotalDeviceCount();
        Task<List<string>> GetUnreferencedPackageFolders();
        Task<WsusConfiguration> GetWsusConfiguration();
        Task<bool> IsAdminProxyAvailable();
        Task<bool> IsConnected();
        Task ReSignUpdates(WsusUpdateDto wsusUpdateDto);
        Task RestartWsusService();
        Task<Tuple<int, int, long>> RunUpdateCleanup(bool deleteOnlyVELVERENUpdates);
        Task<bool> TestVELVERENCategoryExists();
        Task<bool> TestSqlConnection(WsusSqlConnectionTestRequestDto request);
        Task UndeclineUpdates(WsusUpdateDto wsusUpdateDto);
        Task<SoftwareDistributionPackage> UpdateMetaData(SoftwareDistributionPackage sourceSdp, SoftwareDistributionPackage targetSdp);
        Task<List<string>> GetContentPaths(Guid updateId, int revisionNumber);
        Task ChangeUpdateVisibility(WsusUpdateDto wsusUpdateDto, WsusUpdateVisibilityLevel visibility);
    }
}
