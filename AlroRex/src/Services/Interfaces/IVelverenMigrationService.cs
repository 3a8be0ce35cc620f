using AlroRex.Cloud.Api.Migration;
using AlroRex.OpenAPIs.Interfaces;
using AlroRex.Providers.Interfaces;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;


namespace AlroRex.Services.Interfaces;

/// <summary>
/// Cloud client for application migration. Most calls are scoped by the publisher connection id,
/// which is the tenant id.
/// </summary>
public interface IVelverenMigrationService : IVelverenCloudService<IApiClient, IVelverenTokenProvider>, IVelverenCloudService
{
    /// <summary>
    /// Prepares the environment for intune app migration by creating required entities.
    /// </summary>
    /// <param name="publisherConnectionId">Required publisher connection ID (tenant ID)</param>
    /// <param name="productId">Required product ID to initialize</param>
    /// <param name="updateId">Optional update ID to initialize</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>A completed task (no response body)</returns>
    Task InitializeMigrationAsync(string publisherConnectionId, string productId, Guid? updateId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Applies migration of an application to Configuration Manager.
    /// </summary>
    /// <param name="publisherConnectionId">Required publisher connection ID (tenant ID)</param>
    /// <param name="productId">Required product ID to migrate</param>
    /// <param name="productMigrationDto">Migration request payload</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>A completed task (no response body)</returns>
    Task ApplyMigrationAsync(string publisherConnectionId, string productId, ProductMigrationDto productMigrationDto, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Initiates re-synchronization of migration data for a publisher connection.
    /// </summary>
    /// <param name="publisherConnectionId">Required publisher connection ID (tenant ID)</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>A completed task (no response body)</returns>
    Task ResyncMigrationAsync(string publisherConnectionId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Gets paginated list of applications from ConfigMgr.
    /// </summary>
    /// <param name="publisherConnectionId">Required publisher connection ID (tenant ID)</param>
    /// <param name="search">Optional search term</param>
    /// <param name="app_type">Optional filter by application type</param>
    /// <param name="app_statuses">Optional filter by application statuses (csv)</param>
    /// <param name="skip">Skip count for pagination</param>
    /// <param name="limit">Page size</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>Pagination DTO with items and total</returns>
    Task<GetApplicationDtoPaginationDto> GetApplicationsListAsync(string publisherConnectionId, string search, string app_type, string app_statuses, System.Threading.CancellationToken cancellationToken, int? skip, int? limit);

    /// <summary>
    /// Gets migration status for a publisher connection (Intune graph creation status and updates info).
    /// </summary>
    /// <param name="publisherConnectionId">Required publisher connection ID (tenant ID)</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>Migration status DTO</returns>
    Task<GetMigrationStatusDto> GetMigrationStatusAsync(string publisherConnectionId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Create an application in ConfigMgr and Intune and enroll it for automatic updates.
    /// First, it imports the application definition into ConfigMgr from the catalog using the provided request.
    /// Second, it upserts a corresponding ConfigMgr app migration record.
    /// If a migration record already exists, it re-enables it (idempotent behaviour) and requeues an application import.
    /// </summary>
    /// <param name="body">CMApp create/request payload</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>A completed task</returns>
    Task CreateApplicationAsync(CMApplicationDto body, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Deletes an application/migration (migration/app variant) by migration id.
    /// </summary>
    /// <param name="productMigrationId">The migration id to delete (product migration id)</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>A completed task</returns>
    Task DeleteApplicationAsync(string productMigrationId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Gets a single product info by migration id.
    /// </summary>
    /// <param name="publisherConnectionId">Publisher connection id (tenant id)</param>
    /// <param name="productMigrationId">The migration id (product migration id)</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>GetProductInfoDto</returns>
    Task<GetProductInfoDto> GetProductAsync(string publisherConnectionId, string productMigrationId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Returns the migrations for the given product migration id.
    /// </summary>
    /// <param name="publisherConnectionId">The publisher connection id (tenant id)</param>
    /// <param name="productMigrationId">The migration / product migration id</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>List of migration rows</returns>
    Task<ICollection<GetMigrationsDto>> GetProductMigrationsAsync(string publisherConnectionId, string productMigrationId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Return application migration assignments.
    /// </summary>
    /// <param name="publisherConnectionID">required The publisher connection id (tenant id).</param>
    /// <param name="productId">required The migration id (product migration id).</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>N/A</returns>
    Task<ICollection<ConfigManagerAssignment>> GetApplicationAssignmentsAsync(string publisherConnectionID, string productId, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Report ConfigMgr migration errors to the Cloud (required DTO equivalent).
    /// </summary>
    /// <param name="body">Payload containing the externally reported migration errors.</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>A completed task</returns>
    Task ReportMigrationErrorAsync(ApplicationMigrationExternalErrorsDto body, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Report ConfigMgr import errors to the Cloud (required DTO equivalent).
    /// </summary>
    /// <param name="body">Payload containing the externally reported import errors.</param>
    /// <param name="cancellationToken">A cancellation token to support cancelling the pending operation.</param>
    /// <returns>A completed task</returns>
    Task ReportImportErrorAsync(ApplicationImportExternalErrorsDto body, System.Threading.CancellationToken cancellationToken);

    /// <summary>
    /// Enables migration for the specified connection.
    /// </summary>
    Task EnableMigrationByConnection(string publisherConnectionId, System.Threading.CancellationToken cancellationToken);
}
