using Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules;
using AlroRex.ConfigMgr;
using AlroRex.Helpers;
using AlroRex.Repositories.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using evlaDex.Shared.Enums;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace AlroRex.Repositories
{
  public partial class SmsProviderConfigMgrRepository : ISmsProviderRepository
  {
    /// <summary>
    /// Refreshes the deployment type 
    /// </summary>
    /// <param name="wrapper"></param>
    /// <param name="dtSelected"></param>
    /// <returns></returns>
    private bool DoRefresh(AppManWrapper wrapper, DeploymentType dtSelected)
    {
      try
      {
        foreach (var content in dtSelected.Installer.Contents)
        {
          // The file list is rebuilt from disk each time, so entries for files that no longer
          // exist are dropped.
          content.Files.Clear();
          content.Id = string.Format("Content_{0}", Guid.NewGuid());
          var folder = content.Location;
          // Slices the content folder prefix off each full path. For "C:\Src\App" (length 10, no
          // trailing separator) this gives 11, so "C:\Src\App\bin\a.dll" becomes "bin\a.dll". For
          // "C:\Src\App\" (length 11) the +0 also gives 11.
          var startPosition = folder.Length + (folder.EndsWith(Path.DirectorySeparatorChar.ToString()) ? 0 : 1);
          var files = Directory.GetFiles(folder, "*", SearchOption.AllDirectories);
          foreach (var file in files)
          {
            var finfo = new FileInfo(file);
            content.Files.Add(new ContentFile()
            {
              Name = file.Substring(startPosition),
              Size = finfo.Length
            });
          }

          var subdirs = Directory.GetDirectories(folder, "*", System.IO.SearchOption.AllDirectories);
          foreach (var subdir in subdirs)
          {
            // Only add the empty folders to the file list. Adding non-empty folders will result in
            // weird order of file installation/execution compared to using "*.*" since ConfigMgr will add it first
            if (Directory.GetFiles(subdir, "*", SearchOption.TopDirectoryOnly).Length == 0)
              content.Files.Add(new ContentFile() { Name = string.Format("{0}{1}", subdir.Substring(startPosition), Path.DirectorySeparatorChar), Size = 0 });
          }
        }
        // Put runs only after every content entry is rebuilt. Only SmsException is caught, so IO
        // errors from Directory.GetFiles or GetDirectories propagate to the caller.
        wrapper.Put();
        return true;
      }
      catch (SmsException ex)
      {
        _logger.LogException(string.Format("while attempting to update content for [Deployment Type Name: {0}] [Deployment Type ID: {1}]", dtSelected.Name, dtSelected.Id), ex);
      }
      // False means the provider rejected the update. The failure is logged, not thrown.
      return false;
    }

    /// <summary>
    /// Publish a new application
    /// </summary>
    /// <param name="smsApp"></param>
    /// <returns></returns>
    public string PublishSMSApplication(TordeNia.ConfigMgr.SmsApplication smsApp)
    {
      smsApp.CheckRequisites();

      _logger.LogInformation("Publishing ConfigMgr application for " + smsApp.Title);

      // DefaultScope is static and is set on each entry, before any Application or DeploymentType
      // is built, so new objects get this connection's authoring scope.
      NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);

      Application application = new Application()
      {
        Title = smsApp.RemoveAppVersion ? RemoveVersionFromTitle(smsApp.Title, smsApp.Version) : smsApp.Title,
        Publisher = smsApp.Manufacturer,
        SoftwareVersion = smsApp.Version,
        AutoInstall = smsApp.AllowAppTaskSequence && smsApp.InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.System,
        ReleaseDate = DateTimeHelper.FormatReleaseDate(DateTime.Now),
        Description = $"Created by RallaTix Version {publishedByVersion}"
      };

      DeploymentType deploymentType = CreateDeploymentType(smsApp);

      application.DeploymentTypes.Add(deploymentType);

      // The list is cleared so the application holds exactly the one display info added below, in
      // the default language.
      application.DisplayInfo.Clear();
      application.DisplayInfo.DefaultLanguage = smsApp.Language;

      AppDisplayInfo di = GetDisplayInfo(smsApp);

      application.DisplayInfo.Add(di);
      // Validate runs before Store, so an invalid application throws before anything is written to
      // the provider.
      application.Validate();

      return Store(application, smsApp);
    }

    /// <summary>
    /// Republish an application with a new deployment type.
    /// Retain user categories and DT requirements etc from previous deployment type.
    /// </summary>
    /// <param name="smsApp"></param>
    public void RepublishSmsApplication(TordeNia.ConfigMgr.SmsApplication smsApp)
    {
      smsApp.CheckRequisites();

      NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);

      var wrapper = GetApplicationFromPackageId(smsApp.PackageID);

      var application = wrapper.InnerAppManObject as Application;

      // Dependents are looked up before the deployment type is replaced, while their rules still
      // name the previous deployment type id. UpdateDependencies at the end repoints them to the
      // new id and must run after PutWithRetry.
      var appModelName = ConvertApplicationModelNameToCIID($"{application.Scope}/{application.Name}");
      var dependantAppsList = GetDependentAppIdList(appModelName);
      application.AutoInstall = smsApp.AllowAppTaskSequence && smsApp.InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.System;

      IList<string> userCategories = new List<string>();
      Icon actualIcon = null;

      // Categories and icon are carried only from the first display info. With none, the list
      // stays empty and the icon null.
      if (application.DisplayInfo != null && application.DisplayInfo.Any())
      {
        userCategories = application.DisplayInfo[0].UserCategories;
        actualIcon = application.DisplayInfo[0].Icon;
      }

      application.DisplayInfo.Clear();
      application.DisplayInfo.DefaultLanguage = smsApp.Language;
      AppDisplayInfo displayInfo = GetDisplayInfo(smsApp);

      if (PreserveExistingIcon(displayInfo, actualIcon))
        _logger.LogInformation("No icon was resolved for " + smsApp.Title + "; keeping the existing application icon.");

      // Apply user category info from previous application version

      foreach (var category in userCategories)
      {
        // Categories are merged without duplicates, and the ones already resolved for the new
        // display info are kept first.
        if (!displayInfo.UserCategories.Contains(category))
          displayInfo.UserCategories.Add(category);
      }


      application.DisplayInfo.Add(displayInfo);
      application.Title = smsApp.RemoveAppVersion ? RemoveVersionFromTitle(smsApp.Title, smsApp.Version) : smsApp.Title;
      application.SoftwareVersion = smsApp.Version;

      // Only the first deployment type is the source for rules and requirements.
      // DeploymentTypes.Clear later drops all existing ones and leaves just the new one. This
      // throws if the application has no deployment type.
      var prevDeploymentType = application.DeploymentTypes[0];
      var prevDeploymentTypeId = prevDeploymentType.Id;
      DeploymentType deploymentType = CreateDeploymentType(smsApp);
      var newDeploymentTypeId = deploymentType.Id;

      foreach (DeploymentTypeRule supercedent in prevDeploymentType.Supersedes)
      {
        deploymentType.Supersedes.Add(supercedent);
      }


      foreach (DeploymentTypeRule dependency in prevDeploymentType.Dependencies)
      {
        deploymentType.Dependencies.Add(dependency);
      }

      CopyNonOsRequirements(prevDeploymentType, deploymentType, false);

      application.ReleaseDate = DateTimeHelper.FormatReleaseDate(DateTime.Now);
      application.DeploymentTypes.Clear();
      application.DeploymentTypes.Add(deploymentType);
      application.Description = $"Created by RallaTix Version {publishedByVersion}";
      wrapper.InnerAppManObject = application;
      // Featured is stored as 1 or 0, not as a bool.
      wrapper.Featured = smsApp.IsFeatured ? 1 : 0;

      // Resend to SCCM
      wrapper.PutWithRetry();

      // Update dependency rules for dependent apps
      UpdateDependencies(dependantAppsList, prevDeploymentTypeId, newDeploymentTypeId);
    }

    /// <summary>
    /// Update an application
    /// </summary>
    /// <param name="smsApp"></param>
    public void UpdateSmsApplication(TordeNia.ConfigMgr.SmsApplication smsApp)
    {
      _logger.LogInformation("Updating " + smsApp.Title);

      NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(_connectionManager);

      var wrapper = GetApplicationFromPackageId(smsApp.PackageID);

      var application = wrapper.InnerAppManObject as Application;

      var appModelName = ConvertApplicationModelNameToCIID($"{application.Scope}/{application.Name}");
      var dependantAppsList = GetDependentAppIdList(appModelName);
      application.AutoInstall = smsApp.AllowAppTaskSequence && smsApp.InstallationBehavior == ScriptRunnerEnums.InstallationBehavior.System;

      IList<string> userCategories = new List<string>();
      Icon actualIcon = null;

      if (application.DisplayInfo != null && application.DisplayInfo.Any())
      {
        userCategories = application.DisplayInfo[0].UserCategories;
        actualIcon = application.DisplayInfo[0].Icon;
      }

      application.DisplayInfo.Clear();
      application.DisplayInfo.DefaultLanguage = smsApp.Language;
      AppDisplayInfo displayInfo = GetDisplayInfo(smsApp);

      if (PreserveExistingIcon(displayInfo, actualIcon))
        _logger.LogInformation("No icon was resolved for " + smsApp.Title + "; keeping the existing application icon.");

      // Apply user category info from previous application version

      foreach (var category in userCategories)
      {
        if (!displayInfo.UserCategories.Contains(category))
          displayInfo.UserCategories.Add(category);
      }


      application.DisplayInfo.Add(displayInfo);
      application.Title = smsApp.RemoveAppVersion ? RemoveVersionFromTitle(smsApp.Title, smsApp.Version) : smsApp.Title;
      application.SoftwareVersion = smsApp.Version;

      var prevDeploymentType = application.DeploymentTypes[0];
      var prevDeploymentTypeId = prevDeploymentType.Id;
      DeploymentType deploymentType = CreateDeploymentType(smsApp);
      var newDeploymentTypeId = deploymentType.Id;

      // Non-OS requirements go on first. OS requirements are added separately right after.
      CopyNonOsRequirements(prevDeploymentType, deploymentType, true);

      // OS Requirement has to be added manually according to SMSProvider SDK
      AddOsRequirements(smsApp, deploymentType);
      CopySupersedenceRelationships(prevDeploymentType, deploymentType);

      try
      {
        var dependencyCount = 0;

        // DeploymentTypes is not cleared until later, so index 0 is still the previous deployment
        // type here.
        var prevDTDependencies = application.DeploymentTypes[0].Dependencies;
        foreach (DeploymentTypeRule dependency in prevDTDependencies)
        {
          deploymentType.Dependencies.Add(dependency);  
          dependencyCount++;
        }

        if (dependencyCount > 0)
          _logger.LogInformation($"{dependencyCount} {(dependencyCount > 1 ? "dependencies have" : "dependency has")} been carried from the previous deployment type.");

      }
      catch (Exception ex)
      {
        // If copying fails partway, dependencies added before the failure stay on the new
        // deployment type and the update continues.
        _logger.LogException("while preserving the dependencies from the previous release", ex);
      }


      // Restore admin categories
      foreach (var category in smsApp.AdminCategories)
      {
        // Admin categories are only appended. Existing ids on the wrapper are never removed, and
        // ids already present are skipped.
        var adminCategoriesToAdd = new List<string>();

        if (!wrapper.CategoryIds.Contains(category))
        {
          adminCategoriesToAdd.Add(category);
        }

        if (adminCategoriesToAdd.Any())
        {
          var newCategories = wrapper.CategoryIds.ToList();
          newCategories.AddRange(adminCategoriesToAdd);
          wrapper.CategoryIds = newCategories.ToArray();
        }
      }

      // Scopes change only when both the repository and the request list at least one. A failure
      // is logged and the update still continues.
      if (SecurityScopes.Any() && smsApp.SecurityScopes.Any())
      {
        try
        {
          UpdateSecurityScopes(smsApp.PackageID, smsApp.SecurityScopes, smsApp.EnforceSecurityScopes);
        }
        catch (Exception ex)
        {
          _logger.LogException("while updating Security Scopes for " + smsApp.Title, ex, "https://docs.example/ui-doc-sms-provider-permissions");
        }
      }

      application.ReleaseDate = DateTimeHelper.FormatReleaseDate(DateTime.Now);
      application.DeploymentTypes.Clear();
      application.DeploymentTypes.Add(deploymentType);
      application.Description = $"Created by RallaTix Version {publishedByVersion}";
      wrapper.InnerAppManObject = application;
      wrapper.Featured = smsApp.IsFeatured ? 1 : 0;

      _logger.LogInformation("Sending " + smsApp.Title + " to SCCM");
      wrapper.PutWithRetry();

      // Update dependency rules for dependent apps
      UpdateDependencies(dependantAppsList, prevDeploymentTypeId, newDeploymentTypeId);

    }

    /// <summary>
    /// Deletes all application versions matching the specified name ID (scoped).
    /// </summary>
    /// <param name="modelName"></param>
    /// <param name="deleteContent"></param>
    public void DeleteApplication(string modelName, bool deleteContent = true)
    {
      // Splits at the first "/" only, so "S/N/X" gives scope "S" and name "N/X". With no "/",
      // IndexOf returns -1 and Substring throws ArgumentOutOfRangeException.
      DeleteApplication(
          modelName.Substring(0, modelName.IndexOf("/")),
          modelName.Substring(modelName.IndexOf("/") + 1),
          deleteContent);
    }

    /// <summary>
    /// Deletes all application versions matching the specified scope ID and name ID
    /// </summary>
    /// <param name="scopeId"></param>
    /// <param name="nameId"></param>
    /// <param name="deleteContent"></param>
    public void DeleteApplication(string scopeId, string nameId, bool deleteContent = true)
    {
      string appTitle = GetApplicationTitleFromModelName(scopeId, nameId);

      // An empty title means no matching application, so the method returns without touching
      // deployments or content.
      if (string.IsNullOrEmpty(appTitle))
      {
        _logger.LogWarning($"Unable to find an application with ScopeId={scopeId} and NameId={nameId}");
        return;
      }

      _logger.LogInformation("Deleting application " + appTitle);
      // LIKE with the trailing "/%" matches every revision of this scope/name pair, and ORDER BY
      // CIVersion visits them oldest first. Both parts are escaped so a quote cannot end the
      // literal early.
      var query = $"SELECT * FROM SMS_Application WHERE CI_UniqueID LIKE '{EscapeWqlString(scopeId)}/{EscapeWqlString(nameId)}/%' ORDER BY CIVersion";
      var result = ExecuteQuery(query);
      var deletedContentLocation = string.Empty;
      var deletedCount = 0;
      bool revisionTypeSetToNewVersion = false;

      // Only attempt deletion of deployments if the root application has a deployment. Otherwise an exception will be thrown.
      if (GetDeploymentCount(scopeId, nameId) > 0)
      {
        DeleteDeployments(scopeId, nameId);
      }

      foreach (WqlResultObject resultObject in result)
      {
        deletedCount++;

        // Only delete content for the latest version. Other versions refer to the same content folder.

        bool isLatestRevision = resultObject.PropertyList["IsLatest"] == "True";
        bool retirementConfirmed = false;

        if (isLatestRevision)
        {
          revisionTypeSetToNewVersion = true;
          _logger.LogInformation($"Retiring latest version of {appTitle} (CIVersion={resultObject.PropertyList["CIVersion"]})");

          try
          {
            var parameters = new Dictionary<string, object> { { "Expired", true } };
            resultObject.ExecuteMethod("SetIsExpired", parameters);

            // ExecuteMethod only returns the output arguments — it does not mutate the
            // local resultObject's PropertyList/embedded properties. We still need a fresh
            // read from the provider to confirm the retirement actually persisted, so
            // Get() here is deliberate rather than a candidate for refactoring. Without
            // it we'd be checking a stale in-memory snapshot.
            resultObject.Get();
            var isExpired = resultObject.PropertyList["IsExpired"]?.ToString() ?? string.Empty;
            retirementConfirmed = IsRetireConfirmed(isExpired);

            if (retirementConfirmed)
            {
              _logger.LogInformation($"Latest version of {appTitle} (CIVersion={resultObject.PropertyList["CIVersion"]}) confirmed retired (IsExpired=True).");
            }
            else
            {
              _logger.LogWarning($"Latest version of {appTitle} (CIVersion={resultObject.PropertyList["CIVersion"]}) still reports IsExpired={isExpired} after calling SetIsExpired. ConfigMgr may not have processed the retirement yet, so the delete below is likely to fail with 'Could not delete active application'.");
            }
          }
          catch (Exception ex)
          {
            // A failed retire does not stop the loop. The delete below is still attempted, and its
            // failure message reflects that retirementConfirmed stayed false.
            _logger.LogException($"Failed to retire the latest version of {appTitle} (CIVersion={resultObject.PropertyList["CIVersion"]}). The delete below is expected to fail because the application is still active.", ex);
          }

          try
          {
            // Get content folder location
            var wrapper = (AppManWrapper)AppManWrapper.WrapExisting(resultObject, new ApplicationFactory());

            Application app = wrapper.InnerAppManObject as Application;
            // Assumes the first deployment type uses a ScriptInstaller with at least one content
            // entry. Any failure leaves deletedContentLocation empty, so the folder cleanup below
            // is skipped with a warning.
            var scriptInstaller = (ScriptInstaller)app.DeploymentTypes[0].Installer;
            deletedContentLocation = scriptInstaller.Contents[0].Location;
          }
          catch
          {
            ; // Discard exception
          }
        }

        try
        {
          resultObject.Delete();
        }
        catch (Exception deleteException)
        {
          // Refine the error message so executions that reach a genuinely actionable ConfigMgr
          // condition surface to the operator a concrete cause instead of a generic
          // "an error has occurred".
          string deleteFailureMessage = string.Empty;
          // The lock check runs before the active-application check. Either match rethrows, which
          // ends the loop, so later revisions stay undeleted and the content folder is kept.
          if (deleteException is WqlQueryException wqlDeleteException)
          {
            if (wqlDeleteException.Details.Contains("lock"))
            {
              deleteFailureMessage = "Lock could not be obtained. Ensure application is not open in ConfigMgr Console.";
            }
            else if (IndicatesApplicationStillActive(wqlDeleteException.Details))
            {
              deleteFailureMessage = isLatestRevision && !retirementConfirmed
                  ? "ConfigMgr reports this content version is still active. The retire step above did not take effect before delete was attempted."
                  : "ConfigMgr reports this content version is still active, even though it was not the version this run attempted to retire.";
            }

            // Surface the actionable message and rethrow so the caller sees a failed execution.
            if (!string.IsNullOrEmpty(deleteFailureMessage))
            {
              _logger.LogException($"{appTitle} content version = {resultObject.PropertyList["CIVersion"]} has NOT been deleted. {deleteFailureMessage}", deleteException);
              throw new InvalidOperationException(deleteFailureMessage, deleteException);
            }
          }

          // Any other exception is logged and rethrown.
          _logger.LogException($"{appTitle} content version = {resultObject.PropertyList["CIVersion"]} has NOT been deleted. Error has occurred. {deleteFailureMessage}", deleteException);
          // A bare throw keeps the original exception and stack trace for the caller.
          throw;
        }
        _logger.LogInformation($"{appTitle} content version = {resultObject.PropertyList["CIVersion"]} has been deleted.");
      }

      // A failed delete always throws, so reaching here with a non-zero count means every matched
      // revision was deleted.
      if (deletedCount == 0)
      {
        _logger.LogWarning("No application has been deleted.");
        return;
      }

      // Surface the ambiguous case instead of silently applying cleanup that may not have
      // happened. If we never retired a version, we have no visibility into whether ConfigMgr
      // still considers one active.
      if (!revisionTypeSetToNewVersion)
      {
        _logger.LogWarning($"{appTitle}: none of the {deletedCount} content version(s) evaluated had IsLatest=True, so no version was retired. ConfigMgr may still treat an existing version as active, which can cause deletion to fail.");
        return;
      }

      // The location is only read from the IsLatest revision, so cleanup relies on the retire
      // branch having run.
      if (string.IsNullOrEmpty(deletedContentLocation))
      {
        _logger.LogWarning("Unable to find the content folder.");
        return;
      }

      DirectoryInfo directiory = new DirectoryInfo(deletedContentLocation);

      if (directiory.Exists)
      {
        if (deleteContent)
        {
          _logger.LogInformation("Deleting content folder: " + deletedContentLocation);

          try
          {
            directiory.Delete(true);
            _logger.LogInformation($"{appTitle} has been fully removed from ConfigMgr.");
          }
          catch (Exception ex)
          {
            // The application is already gone at this point, so a folder failure is only logged
            // and does not throw.
            _logger.LogError("An error occurred while deleting the content folder: " + ex.Message + " " + ex.GetType().FullName);
          }

        }

      }
      else
      {
        // When deleteContent is false, nothing is logged either way and the folder is left on
        // disk.
        if (deleteContent) { _logger.LogWarning("The content folder " + deletedContentLocation + " doesn't exist."); }

      }
    }

    /// <summary>Returns <c>true</c> when the retirement confirmation read-back reported a successful retire.</summary>
    internal static bool IsRetireConfirmed(string isExpiredPropertyValue) => isExpiredPropertyValue == "True";

    /// <summary>
    /// Detects ConfigMgr's refusal to delete an application revision that is still marked active.
    /// ConfigMgr typically phrases this as "Cannot delete ... because it is currently an active application.".
    /// </summary>
    internal static bool IndicatesApplicationStillActive(string wqlExceptionDetails) =>
        !string.IsNullOrEmpty(wqlExceptionDetails) && wqlExceptionDetails.Contains("active application");

    /// <summary>
    /// Writes a new application to the SCCM
    /// </summary>
    /// <param name="application"></param>
    /// <param name="smsApp"></param>
    /// <returns></returns>
    private string Store(Application application, TordeNia.ConfigMgr.SmsApplication smsApp)
    {
      return Store(application, smsApp.IsFeatured, smsApp.AdminCategories.ToArray());
    }

    private string Store(Application application,
        bool isFeatured, string[] adminCategories)
    {
      var appFactory = new ApplicationFactory();

      // Wrap the application object
      AppManWrapper appWrapper = AppManWrapper.Create(_connectionManager, appFactory) as AppManWrapper;

      // Specify folder location if set
      if (adminCategories != null && adminCategories.Length > 0) appWrapper.CategoryIds = adminCategories;

      appWrapper.InnerAppManObject = application;

      // Mark application as featured if checked
      appWrapper.Featured = isFeatured ? 1 : 0;

      // Send to SCCM
      appWrapper.PutWithRetry();

      // Get Application Package Id
      appWrapper.InnerResultObject.Get();

      return appWrapper.InnerResultObject.PropertyList["PackageID"];
    }
  }
}
