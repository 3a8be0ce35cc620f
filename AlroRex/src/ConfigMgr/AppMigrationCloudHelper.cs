/*
 * Turns locally stored application records into cloud migration DTOs and uploads the ones whose
 * revision has moved past the last migrated one. SendDeltasToCloud loads every record through the
 * database helper and decides for each whether it is migratable, using the record's own flag and
 * its deployment types. It then posts the record through the migration service, saves the new
 * migrated revision back to the database and reports import errors for each deployment type.
 * CreateCloudCMApplication builds the DTO through the private list builders, and these call the
 * installer, dependency, supersedence and requirement mappers. Most mappers catch their own
 * exceptions, log them and return null, so one bad sub-object leaves a null field instead of
 * failing the whole DTO.
 */
using AlroRex.Cloud.Api.Migration;
using AlroRex.ConfigApi.Client;
using AlroRex.Events;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Factories;
using AlroRex.OpenAPIs.Exceptions;
using CMApplication = TordeNia.ConfigMgr.CMApplication;
using ApplicationExternalErrorType = TordeNia.ConfigMgr.ApplicationExternalErrorType;

namespace AlroRex.ConfigMgr
{
    /// <summary>
    /// All fields are readonly and set once in the constructor, so an instance carries no state
    /// from one run to the next. Each SendDeltasToCloud call starts from whatever the database
    /// helper returns at that moment.
    /// </summary>
    public class AppMigrationCloudHelper
    {
        /// <summary>
        /// Supplies the application records and stores their migrated revision and flags after each
        /// successful upload.
        /// </summary>
        private readonly AppMigrationDbHelper _appMigrationDbHelper;
        /// <summary>
        /// Receives the progress text sent while records are uploaded and once the run ends.
        /// </summary>
        private readonly AppMigrationHubClient _appMigrationHubClient;
        /// <summary>
        /// Makes the cloud calls that create applications and report import errors. The
        /// ApiException status codes thrown by these calls decide how SendDeltasToCloud continues.
        /// </summary>
        private readonly IVelverenMigrationService _velverenMigrationService;
        /// <summary>
        /// Shared by every method here; each mapper writes its own failure through it before
        /// returning null.
        /// </summary>
        private readonly VelverenLogger _migrationLogger;

        public AppMigrationCloudHelper(AppMigrationDbHelper appMigrationDbHelper, AppMigrationHubClient appMigrationHubClient, IVelverenMigrationService velverenMigrationService, Factories.ILoggerFactory loggerFactory)
        {
            _velverenMigrationService = velverenMigrationService;
            _appMigrationHubClient = appMigrationHubClient;
            _appMigrationDbHelper = appMigrationDbHelper;
            // Every entry from this helper is written under the "AppMigrationService" logger name.
            _migrationLogger = loggerFactory.CreateInstance("AppMigrationService");
        }

        /// <summary>
        /// Creates a CMApplicationDto object from the given CMApplication object.
        /// </summary>
        /// <param name="application">The application model to be converted.</param>
        /// <returns>A CMApplicationDto object representing the application.</returns>
        public CMApplicationDto CreateCloudCMApplication(CMApplication application)
        {
            // The three list builders called in the initializer catch their own exceptions and
            // return null, so this catch mostly sees failures from direct property reads on
            // application. A failure here yields null for the whole DTO.
            try
            {
                // A date equal to DateTime.MinValue counts as unset and is sent as null. For
                // example, a DateCreated of DateTime.MinValue becomes null, while any later date
                // passes through unchanged. Id and SDMPackageLocalizedData get new cloud objects
                // only when they are present; otherwise they are null.
                var tmpApplication = new CMApplicationDto()
                {
                    ApplicabilityCondition = application.ApplicabilityCondition,
                    CategoryInstance_UniqueIDs = application.CategoryInstance_UniqueIDs,
                    CI_ID = application.CI_ID,
                    CI_UniqueID = application.CI_UniqueID,
                    CiType_ID = application.CIType_ID,
                    CiVersion = application.CIVersion,
                    ConfigurationFlags = application.ConfigurationFlags,
                    CreatedBy = application.CreatedBy,
                    DateCreated = application.DateCreated > DateTime.MinValue ? application.DateCreated : null,
                    DateLastModified = application.DateLastModified > DateTime.MinValue ? application.DateLastModified : null,
                    DeploymentTypes = CreateCloudCMDeploymentTypeList(application),
                    DeploymentInfo = CreateCloudCMDeploymentInfoList(application),
                    DisplayInfo = CreateCloudDisplayInfoList(application),
                    EffectiveDate = application.EffectiveDate > DateTime.MinValue ? application.EffectiveDate : null,
                    Enabled = application.Enabled,
                    EulaAccepted = application.EULAAccepted,
                    EulaExists = application.EULAExists,
                    EulaSignoffDate = application.EULASignoffDate > DateTime.MinValue ? application.EULASignoffDate : null,
                    EulaSignoffUser = application.EULASignoffUser,
                    Featured = application.Featured,
                    HasContent = application.HasContent,
                    Id = application.Id == null ? null : new CMAppObjectId
                    {
                        Name = application.Id.Name,
                        Scope = application.Id.Scope,
                        Version = application.Id.Version
                    },
                    IsBundle = application.IsBundle,
                    IsDeployable = application.IsDeployable,
                    IsDeployed = application.IsDeployed,
                    IsDigest = application.IsDigest,
                    IsEnabled = application.IsEnabled,
                    IsExpired = application.IsExpired,
                    IsHidden = application.IsHidden,
                    IsLatest = application.IsLatest,
                    IsMigratable = application.IsMigratable,
                    IsQuarantined = application.IsQuarantined,
                    IsSuperseded = application.IsSuperseded,
                    IsSuperseding = application.IsSuperseding,
                    IsUserDefined = application.IsUserDefined,
                    IsVersionCompatible = application.IsVersionCompatible,
                    LastModifiedBy = application.LastModifiedBy,
                    LogonRequirement = application.LogonRequirement,
                    Manufacturer = application.Manufacturer,
                    ModelID = application.ModelID,
                    ModelName = application.ModelName,
                    NumberOfApplicationGroups = application.NumberOfApplicationGroups,
                    NumberOfDependentDTs = application.NumberOfDependentDTs,
                    NumberOfDependentTS = application.NumberOfDependentTS,
                    NumberOfDeployments = application.NumberOfDeployments,
                    NumberOfDeploymentTypes = application.NumberOfDeploymentTypes,
                    NumberOfDevicesWithApp = application.NumberOfDevicesWithApp,
                    NumberOfDevicesWithFailure = application.NumberOfDevicesWithFailure,
                    NumberOfSettings = application.NumberOfSettings,
                    NumberOfUsersWithApp = application.NumberOfUsersWithApp,
                    NumberOfUsersWithFailure = application.NumberOfUsersWithFailure,
                    NumberOfUsersWithRequest = application.NumberOfUsersWithRequest,
                    NumberOfVirtualEnvironments = application.NumberOfVirtualEnvironments,
                    ObjectPath = application.ObjectPath,
                    PackageID = application.PackageID,
                    PermittedUses = application.PermittedUses,
                    PlatformCategoryInstance_UniqueIDs = application.PlatformCategoryInstance_UniqueIDs,
                    PlatformType = application.PlatformType,
                    SdmPackageVersion = application.SDMPackageVersion,
                    SecuredScopeNames = application.SecuredScopeNames,
                    SedoObjectVersion = application.SedoObjectVersion,
                    SoftwareVersion = application.SoftwareVersion,
                    SourceCIVersion = application.SourceCIVersion,
                    SourceModelName = application.SourceModelName,
                    SourceSite = application.SourceSite,
                    SummarizationTime = application.SummarizationTime > DateTime.MinValue ? application.SummarizationTime : null,
                    SdmPackageLocalizedData = application.SDMPackageLocalizedData == null ? null : new SMS_SDMPackageLocalizedData
                    {
                        LocaleID = application.SDMPackageLocalizedData.LocaleID,
                        LocalizedData = application.SDMPackageLocalizedData.LocalizedData
                    },
                    PublisherVersion = application.PublisherVersion
                };
                return tmpApplication;
            }
            catch (Exception ex)
            {
                // Logs the model name so the failing record can be found, and returns null instead
                // of rethrowing.
                _migrationLogger.LogException($"in CreateCloudCMApplication while creating the CMApplicationDto for application with ModelName: {application.ModelName}", ex);
                return null;
            }
        }

        /// <summary>
        /// Walks every stored record in order. The loop ends early on cancellation or when an
        /// ApiException is rethrown (401, 405 or any unlisted code); in the rethrow case the final
        /// progress message is not sent.
        /// </summary>
        public async Task SendDeltasToCloud(CancellationToken cancellationToken)
        {
            // Counts every record reached, including those skipped as already migrated, so the
            // progress text can jump. With 10 records where only the 3rd and 7th need uploading,
            // it shows "3 of 10" and then "7 of 10".
            int currentAppBeingProcessed = 0;
            List<CMApplication> appsToProcess = new List<CMApplication>();
            // Loads all records, not only the changed ones; the revision check inside the loop
            // picks out the deltas.
            appsToProcess = await _appMigrationDbHelper.GetAllApplicationsAsync(cancellationToken);

            foreach (var application in appsToProcess)
            {
                currentAppBeingProcessed++;
                // Check for cancellation
                if (cancellationToken.IsCancellationRequested)
                {
                    // Cancellation is checked only between records. If an awaited call throws
                    // because of cancellation, the general catch logs it and this check ends the
                    // loop on the next pass. After the break, the finished message is still sent.
                    _migrationLogger.LogWarning("Cancellation requested. Stopping the processing of deleted applications.");
                    break; // Exit the loop
                }
                // ApiException is caught before the general catch so its status code can decide
                // between skipping the record and aborting the run. Any other exception is logged
                // and the loop moves on to the next record.
                try
                {
                    // Only publish the applications that have been updated.  If the revisions are different, upload the newest metadata
                    if (application != null && application.CIVersion > application.LastMigratedRevision && application.IsMetaDataMigrated == false)
                    {
                        // Reached only when the stored revision is newer and the metadata flag is
                        // false. For example, CIVersion 5 with LastMigratedRevision 3 and
                        // IsMetaDataMigrated false uploads, and success sets them to 5 and true. A
                        // later revision is uploaded only if IsMetaDataMigrated is false again.
                        _migrationLogger.LogInformation($"Processing {application.DisplayInfo[0].Title}. Uploading metadata to RallaTix Cloud");
                        _migrationLogger.LogInformation($"{application.DisplayInfo[0].Title}. Current Revision {application.CIVersion}. Last Migrated Revision {application.LastMigratedRevision}. Metadata migrated: {application.IsMetaDataMigrated}.");

                        // The DTO's IsMigratable starts as the record's own value, and this copy
                        // is the one that may be forced to false below. The stored record takes
                        // that value only after the upload succeeds.
                        var appToSend = CreateCloudCMApplication(application);

                        // Uses the running count and the total; because skipped records are
                        // counted too, the numbers show position in the full list rather than
                        // uploads done.
                        _appMigrationHubClient.NotifyMigrationProgress(new AlroRex.Events.DiscoveryProgressChanged($"Uploading metadata for application {currentAppBeingProcessed} of {appsToProcess.Count}."));

                        // Number of deployment types with at least one non-migratable reason. It
                        // stays 0 when the list is null, and then the per-type error reporting
                        // below does not run.
                        int dtWithIssues = 0;
                        // Takes the checking path when the application itself is flagged
                        // non-migratable, has no deployment type list, or has a deployment type
                        // with a reason or an explicit IsMigratable of false. A type with
                        // IsMigratable null and no reasons counts as clean. Otherwise the else
                        // branch uploads the DTO as it is.
                        if (appToSend.IsMigratable == false || application.DeploymentTypes == null || application.DeploymentTypes.Any(dt => dt.NonMigratableReason != null && dt.NonMigratableReason.Any() || dt.IsMigratable.HasValue && dt.IsMigratable.Value == false))
                        {
                            if (application.DeploymentTypes == null || !application.DeploymentTypes.Any())
                            {
                                _migrationLogger.LogWarning($"No deployment types found for {application.DisplayInfo[0].Title}. Application will not be migrated.");
                                appToSend.IsMigratable = false;
                            }
                            else
                            {
                                _migrationLogger.LogInformation($"Checking deployment types for {application.DisplayInfo[0].Title} for migration issues.");
                                // Only reasons are counted here, not IsMigratable false, so a type
                                // flagged false without reasons enters this path but adds nothing
                                // to dtWithIssues.
                                dtWithIssues = application.DeploymentTypes.Count(dt => dt.NonMigratableReason != null && dt.NonMigratableReason.Any());
                                _migrationLogger.LogInformation($"{dtWithIssues} deployment types have migration issues for {application.DisplayInfo[0].Title}.");
                                // found an application with all non-migratable deployment types
                                if (dtWithIssues == application.DeploymentTypes.Count())
                                {
                                    // For example, with three deployment types of which two have
                                    // reasons, dtWithIssues is 2: the application keeps its
                                    // current migratable value and two error reports follow. If
                                    // all three have reasons, it is also marked non-migratable
                                    // here.
                                    _migrationLogger.LogWarning($"All deployment types for {application.DisplayInfo[0].Title} have migration issues. Application will not be migrated.");
                                    // log details here
                                    foreach (var dt in application.DeploymentTypes.Where(dt => dt.NonMigratableReason != null && dt.NonMigratableReason.Any()))
                                    {
                                        // Lists only the reason texts, which are the map's values,
                                        // joined by commas and without their error-type keys.
                                        _migrationLogger.LogWarning($"Deployment Type {dt.Title} has migration issues: {string.Join(", ", dt.NonMigratableReason.Values)}");
                                    }
                                    appToSend.IsMigratable = false;
                                }
                            }
                            // The upload happens for non-migratable applications too, with
                            // IsMigratable false in the DTO.
                            await _velverenMigrationService.CreateApplicationAsync(appToSend, cancellationToken);
                            // Runs only after CreateApplicationAsync returns. If that call throws,
                            // for example with a 409, these lines are skipped and the record stays
                            // eligible for the next run.
                            application.LastMigratedRevision = application.CIVersion;
                            application.IsMetaDataMigrated = true;
                            // Copies the decision made above back to the stored record; the clean
                            // branch below leaves the stored flag untouched.
                            application.IsMigratable = appToSend.IsMigratable;
                            // The record is saved before any error report is sent. A failure while
                            // reporting therefore leaves it marked as migrated, and its reports
                            // are not attempted again on a later run.
                            await _appMigrationDbHelper.UpdateApplicationAsync(application, cancellationToken);

                            // A null list gets one application-level report keyed by ModelName; an
                            // empty list is not reported here.
                            if (application.DeploymentTypes == null)
                                await _velverenMigrationService.ReportImportErrorAsync(new ApplicationImportExternalErrorsDto { ExternalApplicationId = application.ModelName, Errors = new Errors { MissingContent = "No deployment types found for this application.", MissingInstaller = "No deployment types found for this application." } }, cancellationToken).ConfigureAwait(false);

                            // Reports are sent for each affected deployment type, and only for
                            // types that have reasons.
                            if (dtWithIssues > 0)
                            {
                                foreach (var dt in application.DeploymentTypes.Where(dt => dt.NonMigratableReason != null && dt.NonMigratableReason.Any()))
                                {
                                    // ExternalProductId joins scope and name with a slash, so
                                    // scope "S" and name "N" give "S/N". Each Errors field holds
                                    // the reason text stored under the matching error type, or
                                    // null when that type is absent, so one report can carry
                                    // several reasons.
                                    await _velverenMigrationService.ReportImportErrorAsync(new ApplicationImportExternalErrorsDto
                                    {
                                        ExternalProductId = string.Join("/", dt.Id.Scope, dt.Id.Name),
                                        Errors = new Errors
                                        {
                                            FileAccessDenied = dt.NonMigratableReason.ContainsKey(ApplicationExternalErrorType.FileAccessDenied) ? dt.NonMigratableReason[ApplicationExternalErrorType.FileAccessDenied] : null,
                                            FileMissing = dt.NonMigratableReason.ContainsKey(ApplicationExternalErrorType.FileMissing) ? dt.NonMigratableReason[ApplicationExternalErrorType.FileMissing] : null,
                                            HashMismatch = dt.NonMigratableReason.ContainsKey(ApplicationExternalErrorType.HashMismatch) ? dt.NonMigratableReason[ApplicationExternalErrorType.HashMismatch] : null,
                                            MissingContent = dt.NonMigratableReason.ContainsKey(ApplicationExternalErrorType.MissingContent) ? dt.NonMigratableReason[ApplicationExternalErrorType.MissingContent] : null,
                                            IsRetired = dt.NonMigratableReason.ContainsKey(ApplicationExternalErrorType.IsRetired) ? dt.NonMigratableReason[ApplicationExternalErrorType.IsRetired] : null,
                                            MissingInstaller = dt.NonMigratableReason.ContainsKey(ApplicationExternalErrorType.MissingInstaller) ? dt.NonMigratableReason[ApplicationExternalErrorType.MissingInstaller] : null,
                                            RevisionMismatch = dt.NonMigratableReason.ContainsKey(ApplicationExternalErrorType.RevisionMismatch) ? dt.NonMigratableReason[ApplicationExternalErrorType.RevisionMismatch] : null,
                                            ServiceUnavailable = dt.NonMigratableReason.ContainsKey(ApplicationExternalErrorType.ServiceUnavailable) ? dt.NonMigratableReason[ApplicationExternalErrorType.ServiceUnavailable] : null,
                                            Unknown = dt.NonMigratableReason.ContainsKey(ApplicationExternalErrorType.Unknown) ? dt.NonMigratableReason[ApplicationExternalErrorType.Unknown] : null
                                        }
                                    }, cancellationToken).ConfigureAwait(false);
                                }
                            }
                        }
                        else
                        {
                            // Clean path: the same upload and bookkeeping as above, without
                            // changing the stored IsMigratable or sending error reports.
                            await _velverenMigrationService.CreateApplicationAsync(appToSend, cancellationToken);
                            application.LastMigratedRevision = application.CIVersion;
                            application.IsMetaDataMigrated = true;
                            await _appMigrationDbHelper.UpdateApplicationAsync(application, cancellationToken);
                        }
                    }
                }
                catch (ApiException ex)
                {
                    // continue moves on to the next record. throw rethrows the same exception with
                    // its stack, which ends the loop and skips the final progress message.
                    switch (ex.StatusCode)
                    {
                        // The record is not updated here, so it stays unmigrated locally and is
                        // tried again on the next run.
                        case 409: // Conflict
                            {
                                _migrationLogger.LogInformation($"Application {application.DisplayInfo[0].Title} already exists in RallaTix Cloud with revision {application.CIVersion}");
                                continue;
                            }
                        case 401: // Unauthorized
                            {
                                _migrationLogger.LogException("while sending deltas to the cloud. Unauthorized access.", ex);
                                throw;
                            }
                        // Not found and forbidden (below) are handled as failures of one record:
                        // they are logged, the record is left unmigrated, and the loop continues.
                        case 404: // Not Found
                            {
                                _migrationLogger.LogException("while sending deltas to the cloud. Not found.", ex);
                                continue;
                            }
                        case 403: // Forbidden
                            {
                                _migrationLogger.LogException("while sending deltas to the cloud. Forbidden.", ex);
                                continue;
                            }
                        case 405: // Method Not Allowed - publisher connection no longer exists
                            {
                                _migrationLogger.LogError($"Received 405 Method Not Allowed from the migration API while processing '{application.DisplayInfo[0].Title}'. The publisher connection may no longer exist on the cloud. Aborting migration upload.");
                                throw;
                            }
                        // Any status not listed above also ends the run.
                        default:
                            {
                                _migrationLogger.LogException("Unexpected error while sending deltas to the cloud.", ex);
                                throw;
                            }
                    }
                }
                catch (Exception ex)
                {
                    // Catches everything else, including mapping and database update failures. If
                    // the failure came after CreateApplicationAsync, the application may already
                    // exist in the cloud while the local record is still unmigrated.
                    _migrationLogger.LogException("while sending deltas to the cloud.", ex);
                }
            }

            // Sent after normal completion and after a cancellation break, but not when an
            // ApiException is rethrown.
            _appMigrationHubClient.NotifyMigrationProgress(new DiscoveryProgressChanged("Finished uploading app data to RallaTix cloud."));
        }

        /// <summary>
        /// Creates a list of CMDependency objects from the given CMDependency objects.
        /// </summary>
        /// <param name="dependencies">The list of CMDependency objects to be converted.</param>
        /// <returns>A list of CMDependency objects.</returns>
        private List<CMDependency> CreateCloudCMDependency(List<TordeNia.ConfigMgr.CMDependency> dependencies)
        {
            // Created before the try so the loop can add to it. On any failure the partly filled
            // list is dropped and null is returned.
            var cloudCMDependencies = new List<CMDependency>();
            try
            {
                // A null dependencies list throws on enumeration and lands in the catch, so the
                // group gets null Dependencies rather than an empty list.
                foreach (var dependency in dependencies)
                {
                    // The desired state is cast between two enums by numeric value, so both must
                    // keep the same underlying numbers.
                    CMDependency tmpDependency = new CMDependency
                    {
                        Priority = dependency.Priority,
                        EnforceDesiredState = dependency.EnforceDesiredState,
                        ApplicationAuthoringScopeId = dependency.ApplicationAuthoringScopeId,
                        ApplicationLogicalName = dependency.ApplicationLogicalName,
                        DeploymentTypeAuthoringScopeId = dependency.DeploymentTypeAuthoringScopeId,
                        DeploymentTypeDesiredState = (CMDeploymentTypeDesiredState)dependency.DeploymentTypeDesiredState,
                        DeploymentTypeLogicalName = dependency.DeploymentTypeLogicalName,
                    };
                    cloudCMDependencies.Add(tmpDependency);

                }
                return cloudCMDependencies;
            }
            catch (Exception ex)
            {
                _migrationLogger.LogException($"in CreateCloudCMDependency while creating the dependency list for the deployment type", ex);
                return null;
            }
        }

        /// <summary>
        /// Unlike the other list mappers, this one has no try/catch and returns an empty list for
        /// null or empty input. An exception from it reaches CreateCloudCMDeploymentTypeList, whose
        /// catch turns the whole deployment type list into null.
        /// </summary>
        private ICollection<CMSupersedenceInfo> CreateCloudCMSupersedenceInfo(List<TordeNia.ConfigMgr.CMSupersedenceInfo> supersedes)
        {
            if (supersedes == null || !supersedes.Any())
        {
            return new List<CMSupersedenceInfo>();
        }
        // ToList runs the projection at once, so every entry is copied before the method returns.
        return supersedes.Select(supersedence => new CMSupersedenceInfo
        {
            ApplicationModelName = supersedence.ApplicationModelName,
            DeploymentTypeModelName = supersedence.DeploymentTypeModelName,
            Enforce = supersedence.Enforce,
            IsActive = supersedence.IsActive
        })
               .ToList();
            }

        /// <summary>
        /// Creates a list of CMDependencyGroup objects from the given CMDependencyGroup objects.
        /// </summary>
        /// <param name="CMDependencyGroups">The list of CMDependencyGroup objects to be converted.</param>
        /// <returns>A list of CMDependencyGroup objects.</returns>
        private List<CMDependencyGroup> CreateCloudCMDependencyGroup(List<TordeNia.ConfigMgr.CMDependencyGroup> CMDependencyGroups)
        {
            var cmdependencyGroups = new List<CMDependencyGroup>();
            try
            {
                // A null group list is caught the same way as in CreateCloudCMDependency and
                // yields null. Failures inside a group's dependencies null only that group's
                // Dependencies, because CreateCloudCMDependency catches its own errors.
                foreach (var CMDependencyGroup in CMDependencyGroups)
                {
                    CMDependencyGroup tmpCMDependencyGroup = new CMDependencyGroup
                    {
                        DisplayName = CMDependencyGroup.DisplayName,
                        Operator = CMDependencyGroup.Operator,
                        Dependencies = CreateCloudCMDependency(CMDependencyGroup.Dependencies),
                    };
                    cmdependencyGroups.Add(tmpCMDependencyGroup);
                    
                }
                return cmdependencyGroups;
            }
            catch (Exception ex)
            {
                _migrationLogger.LogException($"in CreateCloudCMDependencyGroup while creating the dependency group for the deployment type", ex);
                return null;
            }
        }

        /// <summary>
        /// Creates a list of CMDeploymentInfo objects from the given CMApplication object.
        /// </summary>
        /// <param name="application">The application model containing the deployment information to be converted.</param>
        /// <returns>A list of CMDeploymentInfo objects.</returns>
        private List<CMDeploymentInfo> CreateCloudCMDeploymentInfoList(CMApplication application)
        {
            try
            {
                // A null DeploymentInfo gives null through the ?. operator rather than an empty
                // list. ToList forces the lazy Select inside the try, so mapping errors are caught
                // here instead of later when the list is read. Assignment action and type are cast
                // by numeric value, and MinValue dates become null.
                return application.DeploymentInfo?.Select(deploymentInfo => new CMDeploymentInfo
                {
                    ApplicationName = deploymentInfo.ApplicationName,
                    ApplyToSubTargets = deploymentInfo.ApplyToSubTargets,
                    AppModelID = deploymentInfo.AppModelID,
                    AssignmentID = deploymentInfo.AssignmentID,
                    AssignmentName = deploymentInfo.AssignmentName,
                    AssignedCI_UniqueID = deploymentInfo.AssignedCI_UniqueID,
                    AssignmentAction = (CMAssignmentAction)deploymentInfo.AssignmentAction,
                    AssignmentDescription = deploymentInfo.AssignmentDescription,
                    AssignmentUniqueID = deploymentInfo.AssignmentUniqueID,
                    AssignmenType = (CMAssignmentType)deploymentInfo.AssignmenType,
                    CollectionName = deploymentInfo.CollectionName,
                    ContainsExpiredUpdates = deploymentInfo.ContainsExpiredUpdates,
                    CreationTime = deploymentInfo.CreationTime > DateTime.MinValue ? deploymentInfo.CreationTime : null,
                    DesiredConfigType = deploymentInfo.DesiredConfigType,
                    DisableMomAlerts = deploymentInfo.DisableMomAlerts,
                    DpLocality = deploymentInfo.DPLocality,
                    Enabled = deploymentInfo.Enabled,
                    LastModificationTime = deploymentInfo.LastModificationTime > DateTime.MinValue ? deploymentInfo.LastModificationTime : null,
                    LastModifiedBy = deploymentInfo.LastModifiedBy,
                    LocaleID = deploymentInfo.LocaleID,
                    LogComplianceToWinEvent = deploymentInfo.LogComplianceToWinEvent,
                    NotifyUser = deploymentInfo.NotifyUser,
                    OfferFlags = deploymentInfo.OfferFlags,
                    OfferTypeID = deploymentInfo.OfferTypeID,
                    OverrideServiceWindows = deploymentInfo.OverrideServiceWindows,
                    PersistOnWriteFilterDevices = deploymentInfo.PersistOnWriteFilterDevices,
                    Priority = deploymentInfo.Priority,
                    RaiseMomAlertsOnFailure = deploymentInfo.RaiseMomAlertsOnFailure,
                    RebootOutsideOfServiceWindows = deploymentInfo.RebootOutsideOfServiceWindows,
                    RequireApproval = deploymentInfo.RequireApproval,
                    SendDetailedNonComplianceStatus = deploymentInfo.SendDetailedNonComplianceStatus,
                    SoftDeadlineEnabled = deploymentInfo.SoftDeadlineEnabled,
                    SourceSite = deploymentInfo.SourceSite,
                    StartTime = deploymentInfo.StartTime > DateTime.MinValue ? deploymentInfo.StartTime : null,
                    SuppressReboot = deploymentInfo.SuppressReboot,
                    StateMessagePriority = deploymentInfo.StateMessagePriority,
                    TargetCollectionID = deploymentInfo.TargetCollectionID,
                    UpdateSupersedence = deploymentInfo.UpdateSupersedence,
                    UseGMTTimes = deploymentInfo.UseGMTTimes,
                    UserUIExperience = deploymentInfo.UserUIExperience,
                    WoLEnabled = deploymentInfo.WoLEnabled,
                }).ToList();
            }
            catch (Exception ex)
            {
                _migrationLogger.LogException($"in CreateCloudCMDeploymentInfoList while creating the DeploymentInfoList for application with ModelName: {application.ModelName}", ex);
                return null;
            }
        }

        /// <summary>
        /// Creates a list of CMDeploymentType objects from the given CMApplication object.
        /// </summary>
        /// <param name="application">The application model containing the deployment types to be converted.</param>
        /// <returns>A list of CMDeploymentType objects.</returns>
        private List<CMDeploymentType> CreateCloudCMDeploymentTypeList(CMApplication application)
        {
            try
            {
                // Nested parts go through helpers that catch their own errors, so a failing
                // installer, dependency group or requirement list leaves only that field null. A
                // failure they do not catch, such as reading a null Id or one from the
                // supersedence mapping, turns the whole list into null.
                var cloudCMDeploymentTypes = application.DeploymentTypes?.Select(deploymentType => new CMDeploymentType
                {
                    Description = deploymentType.Description,
                    Id = new CMAppObjectId
                    {
                        Name = deploymentType.Id.Name,
                        Scope = deploymentType.Id.Scope,
                        Version = deploymentType.Id.Version
                    },
                    Installer = CreateCloudCMInstaller(deploymentType.Installer),
                    Languages = deploymentType.Languages,
                    DependencyGroups = CreateCloudCMDependencyGroup(deploymentType.DependencyGroups),
                    Supersedes = CreateCloudCMSupersedenceInfo(deploymentType.Supersedes),
                    Requirements = CreateCloudCMRequirements(deploymentType.Requirements),
                    CI_ID = deploymentType.CI_ID,
                    Title = deploymentType.Title,
                    IsMigratable = deploymentType.IsMigratable
                }).ToList();
                return cloudCMDeploymentTypes;
            }
            catch (Exception ex)
            {
                // A null here means the DTO goes out with null DeploymentTypes. SendDeltasToCloud
                // bases its migratable decisions on the stored record's list, not on this one.
                _migrationLogger.LogException($"in CreateCloudCMDeploymentTypeList while creating the DeploymentTypeList for application with ModelName: {application.ModelName}", ex);
                return null;
            }
        }

        /// <summary>
        /// Creates an Installer object from the given CMInstaller object.
        /// </summary>
        /// <param name="installer">The installer model to be converted.</param>
        /// <returns>An Installer object.</returns>
        private AlroRex.Cloud.Api.Migration.Installer CreateCloudCMInstaller(TordeNia.ConfigMgr.Installer installer)
        {
            try
            {
                // Null input returns null with a warning rather than an exception, so a deployment
                // type without an installer still maps.
                if (installer == null)
                {
                    _migrationLogger.LogWarning("Installer is null, returning null for Cloud Installer.");
                    return null;
                }

                // Each file's Hash is its SHA256 entry, and HashAlgorithm is set to 256 to match.
                // All three hash keys are read with the indexer, and any exception from a lookup
                // ends in the catch below and nulls the whole installer. Script, enhanced
                // detection and content references are built only when present, and the script
                // language is cast by numeric value.
                return new AlroRex.Cloud.Api.Migration.Installer
                {
                    FilesCountPerContent = installer.FilesCountPerContent,
                    Contents = installer.Contents?.Select(content => new AlroRex.Cloud.Api.Migration.CMContent
                    {
                        Files = content.Files?.Select(file => new AlroRex.Cloud.Api.Migration.CMContentFile
                        {
                            Hashes = new AlroRex.Cloud.Api.Migration.Hashes
                            {
                                SCUPDigest = file.Hashes[HashAlgorithm.SCUPDigest],
                                SHA1 = file.Hashes[HashAlgorithm.SHA1],
                                SHA256 = file.Hashes[HashAlgorithm.SHA256],
                            },
                            Hash = file.Hashes[HashAlgorithm.SHA256],
                            HashAlgorithm = 256,
                            Name = file.Name,
                            HashCalcFailed = file.HashCalcFailed,
                            Manufacturer = file.Manufacturer,
                            ProductCode = file.ProductCode,
                            ProductLanguage = file.ProductLanguage,
                            ProductName = file.ProductName,
                            ProductVersion = file.ProductVersion,
                            UpgradeCode = file.UpgradeCode,
                            Size = file.Size,
                            ConflictingProcesses = file.ConflictingProcesses,
                            Icon = file.Icon
                        }).ToList(),
                        Id = content.Id,
                        Location = content.Location,
                    }).ToList(),
                    DetectionMethod = installer.DetectionMethod,
                    DetectionScript = installer.DetectionScript == null ? null : new AlroRex.Cloud.Api.Migration.CMScript
                    {
                        Language = (CMScriptLanguage)installer.DetectionScript.Language,
                        RunAs32Bit = installer.DetectionScript.RunAs32Bit,
                        Text = installer.DetectionScript.Text,
                    },
                    InstallCommandLine = installer.InstallCommandLine,
                    EnhancedDetectionMethod = installer.EnhancedDetectionMethod == null ? null : new AlroRex.Cloud.Api.Migration.CMEnhancedDetectionMethod
                    {
                        Xml = installer.EnhancedDetectionMethod.Xml,
                    },
                    ExecuteTime = installer.ExecuteTime,
                    ExecutionContext = installer.ExecutionContext,
                    ExitCodes = installer.ExitCodes?.Select(exitCode => new AlroRex.Cloud.Api.Migration.CMExitCode
                    {
                        Class = exitCode.Class,
                        Code = exitCode.Code,
                        Description = exitCode.Description
                    }).ToList(),
                    InstallContent = installer.InstallContent == null ? null : new AlroRex.Cloud.Api.Migration.CMContentRef
                    {
                        Id = installer.InstallContent.Id
                    },
                    UninstallCommandLine = installer.UninstallCommandLine,
                    InstallFolder = installer.InstallFolder,
                    InstallProcessDetection = installer.InstallProcessDetection?.Select(processes => new CMProcessInformation
                    {
                        DisplayName = processes.DisplayName,
                        Name = processes.Name,
                    }).ToList(),
                    MaxExecuteTime = installer.MaxExecuteTime,
                    PostInstallBehavior = installer.PostInstallBehavior,
                    ProductCode = installer.ProductCode,
                    ProductVersion = installer.ProductVersion,
                    RedirectCommandLine = installer.RedirectCommandLine,
                    RepairCommandLine = installer.RepairCommandLine,
                    RequiresLogon = installer.RequiresLogon,
                    RequiresUserInteraction = installer.RequiresUserInteraction,
                    SourceUpdateProductCode = installer.SourceUpdateProductCode,
                    Technology = installer.Technology,
                    UninstallContent = installer.UninstallContent == null ? null : new AlroRex.Cloud.Api.Migration.CMContentRef
                    {
                        Id = installer.UninstallContent.Id
                    },
                    UninstallFolder = installer.UninstallFolder,
                    UninstallSetting = installer.UninstallSetting,
                    UserInteractionMode = installer.UserInteractionMode
                };
            }
            catch (Exception ex)
            {
                // Returning null lets the enclosing deployment type mapping carry on with a null
                // Installer.
                _migrationLogger.LogException("in CreateCloudCMInstaller, while creating the Installer for the application.", ex);
                return null;
            }
        }

        /// <summary>
        /// Creates a list of CMRequirement objects from the given CMRequirement objects.
        /// </summary>
        /// <param name="CMRequirements">The list of CMRequirement objects to be converted.</param>
        /// <returns>A list of CMRequirement objects.</returns>
        private List<CMRequirement> CreateCloudCMRequirements(List<TordeNia.ConfigMgr.CMRequirement> CMRequirements)
        {
            var cloudCMRequirements = new List<CMRequirement>();
            try
            {
                // A null requirements list throws here, is logged, and returns null for that
                // deployment type's Requirements.
                foreach (var cmRequirement in CMRequirements)
                {
                    // Severity, category, type, and the global setting's method and source type
                    // are cast by numeric value between the local and cloud enums. The setting
                    // reference is built only when it is present.
                    var tmpCMRequirement = new CMRequirement
                    {
                        DisplayName = cmRequirement.DisplayName,
                        Description = cmRequirement.Description,
                        Id = cmRequirement.Id,
                        NonCompliantWhenSettingIsNotFound = cmRequirement.NonCompliantWhenSettingIsNotFound,
                        Severity = (CMNoncomplianceSeverity)cmRequirement.Severity,
                        Category = (CMRequirementCategory)cmRequirement.Category,
                        Operator = cmRequirement.Operator,
                        Type = (CMGLobalConditionType)cmRequirement.Type,
                        CmRequirementValues = cmRequirement.CMRequirementValues,
                        CmGlobalSettingReference = cmRequirement.CMGlobalSettingReference == null ? null : new CMGlobalSettingReference
                        {
                            AuthoringScopeId = cmRequirement.CMGlobalSettingReference.AuthoringScopeId,
                            DataType = cmRequirement.CMGlobalSettingReference.DataType,
                            LogicalName = cmRequirement.CMGlobalSettingReference.LogicalName,
                            Method = (CMConfigurationItemSettingMethodType)cmRequirement.CMGlobalSettingReference.Method,
                            SettingLogicalName = cmRequirement.CMGlobalSettingReference.SettingLogicalName,
                            SettingSourceType = (CMConfigurationItemSettingSourceType)cmRequirement.CMGlobalSettingReference.SettingSourceType,
                        },
                    };
                    cloudCMRequirements.Add(tmpCMRequirement);

                }
                return cloudCMRequirements;
            }
            catch (Exception ex)
            {
                _migrationLogger.LogException($"in CreateCloudCMRequirements, while creating the list of requirements", ex);
                return null;
            }
        }

        /// <summary>
        /// Creates a list of CMDisplayInfo objects from the given CMApplication object.
        /// </summary>
        /// <param name="application">The application model containing the display information to be converted.</param>
        /// <returns>A list of CMDisplayInfo objects.</returns>
        private List<CMDisplayInfo> CreateCloudDisplayInfoList(CMApplication application)
        {
            try
            {
                // Null DisplayInfo gives null, and a ReleaseDate of DateTime.MinValue becomes
                // null. The titles logged by the upload loop come from the stored record's
                // DisplayInfo, not from this list.
                return application.DisplayInfo?.Select(displayInfo => new CMDisplayInfo
                {
                    Description = displayInfo.Description,
                    Icon = displayInfo.Icon,
                    InfoUrl = displayInfo.InfoUrl,
                    InfoUrlText = displayInfo.InfoUrlText,
                    Language = displayInfo.Language,
                    IsChanged = displayInfo.IsChanged,
                    IsReadOnly = displayInfo.IsReadOnly,
                    PrivacyUrl = displayInfo.PrivacyUrl,
                    Publisher = displayInfo.Publisher,
                    ReleaseDate = displayInfo.ReleaseDate > DateTime.MinValue ? displayInfo.ReleaseDate : null,
                    Tags = displayInfo.Tags,
                    Title = displayInfo.Title,
                    UserCategories = displayInfo.UserCategories,
                    Version = displayInfo.Version,
                }).ToList();
            }
            catch (Exception ex)
            {
                _migrationLogger.LogException($"in CreateCloudDisplayInfoList while creating the DisplayInfoList for application with ModelName: {application.ModelName}", ex);
                return null;
            }
        }
    }
}
