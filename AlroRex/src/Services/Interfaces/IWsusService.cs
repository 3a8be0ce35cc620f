using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.UpdateServices.Administration;
using static PelbeFen.Enums;
using Models = TordeNia.Wsus;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Provides an abstraction for Windows Server Update Services (WSUS) operations,
    /// including configuration, update management, and metadata handling.
    /// </summary>
    public interface IWsusService
    {
        /// <summary>
        /// Retrieves the current WSUS server configuration.
        /// </summary>
        Task<Models.WsusConfiguration> GetWsusConfiguration();

        /// <summary>
        /// Changes the visibility level of a WSUS update.
        /// </summary>
        Task ChangeUpdateVisibility(
            Models.WsusUpdateDto wsusUpdateDto,
            WsusUpdateVisibilityLevel visibilityLevel);

        /// <summary>
        /// Declines one or more WSUS updates.
        /// </summary>
        Task DeclineUpdates(Models.WsusUpdateDto wsusUpdateDto);

        /// <summary>
        /// Deletes all third-party updates from WSUS.
        /// </summary>
        Task DeleteAllThirdPartyUpdates();

        /// <summary>
        /// Removes unneeded WSUS update files from disk.
        /// </summary>
        Task DeleteUnneededUpdateFiles();

        /// <summary>
        /// Deletes the specified WSUS updates.
        /// </summary>
        Task DeleteUpdates(Models.WsusUpdateDto wsusUpdateDto);

        /// <summary>
        /// Disables a WSUS update category.
        /// </summary>
        Task DisableCategory(Guid categoryId);

        /// <summary>
        /// Enables a WSUS update category.
        /// </summary>
        Task EnableCategory(Guid categoryId);

        /// <summary>
        /// Retrieves WSUS products, optionally filtered by a category name.
        /// </summary>
        Task<List<Models.UpdateCategoryDto>> GetWsusProducts(string categoryName);

        /// <summary>
        /// Retrieves all locally published updates.
        /// </summary>
        Task<List<Models.WsusUpdateDto>> GetAllLocallyPublishedUpdates();

        /// <summary>
        /// Retrieves all locally published updates filtered by company name.
        /// </summary>
        Task<List<Models.WsusUpdateDto>> GetAllLocallyPublishedUpdates(string companyName);

        /// <summary>
        /// Retrieves the local WSUS content directory path.
        /// </summary>
        Task<string> GetLocalContentDirPath();

        /// <summary>
        /// Retrieves the selection state of VELVEREN categories.
        /// </summary>
        Task<Dictionary<Guid, bool>> GetVELVERENCategorySelectionState();

        /// <summary>
        /// Retrieves the Software Distribution Package (SDP) for a given update.
        /// </summary>
        Task<SoftwareDistributionPackage> GetSdpFromUpdate(Guid updateId, int revisionNumber);

        /// <summary>
        /// Retrieves extended SDP metadata for an update.
        /// </summary>
        Task<Models.WsusUpdateSdpData> GetUpdateSdpData(Guid updateId, int revisionNumber);

        /// <summary>
        /// Retrieves the number of third-party update categories.
        /// </summary>
        Task<int> GetThirdPartyCategoryCount(Models.WsusSqlCredentialDto wsusSqlCredentialDto);

        /// <summary>
        /// Retrieves the total number of devices reporting to WSUS.
        /// </summary>
        Task<int> GetTotalDeviceCount();

        /// <summary>
        /// Retrieves package folders not referenced by WSUS updates.
        /// </summary>
        Task<List<string>> GetUnreferencedPackageFolders();

        /// <summary>
        /// Re-signs WSUS update files using the configured signing certificate.
        /// </summary>
        Task ReSignUpdates(Models.WsusUpdateDto wsusUpdateDto);

        /// <summary>
        /// Determines whether the service is connected to WSUS.
        /// </summary>
        Task<bool> IsConnected();

        /// <summary>
        /// Reports whether the administration proxy can be reached, which is separate from
        /// IsConnected. Callers should check it before any operation that needs the proxy rather
        /// than assume one result implies the other.
        /// </summary>
        Task<bool> IsAdminProxyAvailable();

        /// <summary>
        /// Restarts the WSUS service.
        /// </summary>
        Task RestartWsusService();

        /// <summary>
        /// Executes the WSUS update cleanup routine, returning deletion stats.
        /// </summary>
        Task<Tuple<int, int, long>> RunUpdateCleanup(bool deleteOnlyVELVERENUpdates);

        /// <summary>
        /// Tests whether the VELVEREN category exists on WSUS.
        /// </summary>
        Task<bool> TestVELVERENCategoryExists();

        /// <summary>
        /// Retrieves content paths for a given update revision.
        /// </summary>
        Task<List<string>> GetContentPaths(Guid updateId, int revisionNumber);

        /// <summary>
        /// Updates SDP metadata using source and target packages.
        /// </summary>
        Task<SoftwareDistributionPackage> UpdateMetaData(
            SoftwareDistributionPackage sourceSdp,
            SoftwareDistributionPackage targetSdp);

        /// <summary>
        /// Tests a SQL connection using the provided credentials.
        /// </summary>
        Task<bool> TestSqlConnection(Models.WsusSqlConnectionTestRequestDto request);

        /// <summary>
        /// Undeclines one or more WSUS updates.
        /// </summary>
        Task UndeclineUpdates(Models.WsusUpdateDto wsusUpdateDto);
    }
}
