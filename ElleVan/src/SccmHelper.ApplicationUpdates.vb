' Rewrites existing Configuration Manager applications in place. The update and republish paths
' follow the same steps: load the application behind a package ID, rebuild its display info, and
' replace its first deployment type with a newly created one that inherits requirements,
' supersedences and dependencies from the old one. They then save with retries and repoint
' applications that depended on the old deployment type to the new one. The dependent-app list and
' the old deployment type ID must be captured before the save, because clearing DeploymentTypes
' discards the old type. Other helpers swap an application's content folder, copy an application
' with its content placed under a "Retained Apps" folder, and read a retained copy's release date
' and usage counts.
Imports Microsoft.ConfigurationManagement.AdminConsole
Imports Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation
Imports Microsoft.ConfigurationManagement.ApplicationManagement
Imports Microsoft.ConfigurationManagement.ApplicationManagement.Extender
Imports Microsoft.ConfigurationManagement.ManagementProvider
Imports Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine
Imports Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Expressions
Imports Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules
Imports Microsoft.Win32
Imports PelbeFen.Enums
Imports TorriLor
Imports VellaRix
Imports TordeNia.ConfigMgr

Imports System.IO

Partial Public Class SccmHelper

#Region "Application Updates"

    ''' <summary>
    ''' Updates an existing SCCM Application
    ''' </summary>
    ''' <remarks>Note: Not all properties are updated from admin console</remarks>
    Public Sub UpdateSmsApplication(smsApp As SmsApplication)
        Logger.Write($"Updating {smsApp.Title}")
        ' Set first, so that objects created afterwards, such as the new deployment type, take
        ' this connection's authoring scope.
        NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(ConnectionManager)
        Dim applicationModelName = GetApplicationModelNameFromPackage(smsApp.PackageID)
        Dim sccmApp = GetApplicationFromModelName(applicationModelName)
        Dim sccmApplication = CType(sccmApp.InnerAppManObject, Application)
        ' The CI ID comes from the "scope/name" form of the model name. Dependent applications are
        ' looked up now, before the save, while they still reference the old deployment type.
        Dim ciid = ConvertApplicationModelNameToCIID((String.Format("{0}/{1}", sccmApplication.Scope, sccmApplication.Name)))
        Dim dependentAppList = GetDependentAppIdList(ciid)
        ' Auto-install is on only when task sequences are allowed and the behaviour is
        ' TaskSequencesOnly; any other combination turns it off.
        sccmApplication.AutoInstall = smsApp.AllowAppTaskSequence AndAlso smsApp.InstallationBehavior = InstallationBehavior.TaskSequencesOnly
        Dim oldCategoryList As IList(Of String) = New List(Of String)
        ' User categories live on the first display-info entry. They are read before the Clear
        ' below, or they would be lost. With no display info the list stays empty and nothing is
        ' carried over.
        If Not sccmApplication.DisplayInfo Is Nothing AndAlso sccmApplication.DisplayInfo.Any Then
            oldCategoryList = sccmApplication.DisplayInfo.Item(0).UserCategories
        End If
        sccmApplication.DisplayInfo.Clear()
        sccmApplication.DisplayInfo.DefaultLanguage = smsApp.Language
        Dim appDisplayInfo = GetDisplayInfo(smsApp)

        'Carry forward user categories if any
        For Each category In oldCategoryList
            ' A category already in the new display info is skipped, so each name appears once.
            If Not appDisplayInfo.UserCategories.Contains(category) Then appDisplayInfo.UserCategories.Add(category)
        Next

        sccmApplication.DisplayInfo.Add(appDisplayInfo)
        ' When RemoveAppVersion is set, the version is stripped from the title; otherwise the
        ' title is used as given.
        sccmApplication.Title = If(Not smsApp.RemoveAppVersion, smsApp.Title, RemoveVersionFromTitle(smsApp.Title, smsApp.Version))
        sccmApplication.SoftwareVersion = smsApp.Version

        ' Only the first deployment type is treated as the old one, and Item(0) throws if the
        ' application has none. Its ID is kept because the object itself is dropped before the
        ' save.
        Dim oldDeploymentType = sccmApplication.DeploymentTypes.Item(0)
        Dim oldDeploymentTypeId = oldDeploymentType.Id

        Dim newDeploymentType = CreateDeploymentType(smsApp)
        Dim newDeploymentTypeId = newDeploymentType.Id
        ' Passing True empties the new type's requirements first, so operating-system rules come
        ' only from AddOsRequirements, which must run after this copy.
        CopyNonOsRequirements(oldDeploymentType, newDeploymentType, True)    'Carry forward any custom requirements defined by a user
        AddOsRequirements(smsApp, newDeploymentType)
        CopySupersedenceRelationships(oldDeploymentType, newDeploymentType) 'Carry forward supersedences

        Try
            Dim i As Integer = 0
            ' The application still holds the old type here because DeploymentTypes is cleared
            ' further down. A failure part-way is logged, and the update goes on with whatever
            ' dependencies were already added.
            Dim previousDependencies = sccmApplication.DeploymentTypes.Item(0).Dependencies
            For Each item In previousDependencies
                newDeploymentType.Dependencies.Add(item)
                i += 1
            Next

            ' For i = 1 this logs "1 dependency has been carried…"; for i = 3 it logs "3
            ' dependencies have been carried…".
            If i > 0 Then Logger.Write($"{i} dependenc{If(i > 1, "ies have", "y has")} been carried from the previous deployment type.")
        Catch ex As Exception
            Logger.Write($"Unable to preserve the dependencies from the previous release: {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
        End Try

        'Add Additional categories
        For Each categoryID In smsApp.AdminCategories
            Dim catsToAdd As New List(Of String)
            ' A category ID missing from the wrapper is appended by rebuilding the CategoryIds
            ' array. Because the array is updated on each pass, an ID that repeats in
            ' AdminCategories or already exists is added only once.
            If Not sccmApp.CategoryIds.Contains(categoryID) Then
                catsToAdd.Add(categoryID)
            End If

            If catsToAdd.Any Then
                Dim tempList As List(Of String) = sccmApp.CategoryIds.ToList
                tempList.AddRange(catsToAdd)
                sccmApp.CategoryIds = tempList.ToArray
            End If
        Next

        ' Scopes are touched only when both the helper's SecurityScopes and the app's list are
        ' non-empty. A failure is logged and the save still goes ahead.
        If SecurityScopes.Any And smsApp.SecurityScopes.Any Then
            Try
                UpdateSecurityScopes(smsApp.PackageID, smsApp.SecurityScopes, smsApp.EnforceSecurityScopes)
            Catch ex As Exception
                Logger.WriteException($"while updating Security Scopes for {smsApp.Title}", ex, Logger.Severity.Errors, "https://rallatix.example/ui-doc-sms-provider-permissions")
            End Try
        End If

        ' Local time is stored as text in yyyy-MM-dd HH:mm:ss form; GetRetainedAppInfo later reads
        ' this string back with DateTime.Parse.
        sccmApplication.ReleaseDate = $"{Date.Now:yyyy-MM-dd HH:mm:ss}"
        ' Leaves the new deployment type as the only one. From here on the old type survives only
        ' as the ID captured above.
        sccmApplication.DeploymentTypes.Clear()
        sccmApplication.DeploymentTypes.Add(newDeploymentType)

        sccmApplication.Description = $"{ADMIN_COMMENT} {My.Application.Info.Version}"
        ' The edited model is assigned back to the wrapper so the put below sends these changes.
        sccmApp.InnerAppManObject = sccmApplication
        ' Featured is stored as an integer flag: 1 when featured, otherwise 0.
        sccmApp.Featured = If(smsApp.IsFeatured, 1, 0)

        Logger.Write($"Sending {smsApp.Title} to SCCM")
        sccmApp.PutWithRetry()

        ' Runs only after the save has returned, so dependent applications are repointed from the
        ' old ID to the new deployment type that was just saved.
        UpdateDependencies(dependentAppList, oldDeploymentTypeId, newDeploymentTypeId)

    End Sub

    ''' <summary>
    ''' Appends every supersedence rule of the old type to the new one. A null argument throws
    ''' ArgumentNullException before anything is copied.
    ''' </summary>
    Private Shared Sub CopySupersedenceRelationships(ByRef oldDeploymentType As DeploymentType, ByRef newDeploymentType As DeploymentType)
        If oldDeploymentType Is Nothing Then Throw New ArgumentNullException(NameOf(oldDeploymentType), $"Parameter {NameOf(oldDeploymentType)} cannot be null.")
        If newDeploymentType Is Nothing Then Throw New ArgumentNullException(NameOf(newDeploymentType), $"Parameter {NameOf(newDeploymentType)} cannot be null.")

        If oldDeploymentType.Supersedes.Any Then
            For Each rule In oldDeploymentType.Supersedes
                newDeploymentType.Supersedes.Add(rule)
            Next

            Logger.Write($"A total of {oldDeploymentType.Supersedes.Count} supersedence relationships copied forward", Logger.Severity.Debug)
        Else
            Logger.Write($"No supersedence relationships found to copy forward from {oldDeploymentType.Name} with id {oldDeploymentType.Id}", Logger.Severity.Debug)
        End If
    End Sub

    ''' <summary>
    ''' Adds at most one OS rule, chosen in this order: x64 architecture, x86 architecture, then any
    ''' OSRequirement other than None. Only when none of these applies is a standalone Windows 10
    ''' exclusion rule added, and only if RequireWindows10Exclusion is true. Example: an x86 app
    ''' whose OSRequirement is None still gets the 32-bit filtering rule.
    ''' </summary>
    Private Sub AddOsRequirements(smsApp As SmsApplication, ByRef newDeploymentType As DeploymentType)
        If smsApp.Architecture = SmsApplication.OSArchitecture.x64 Then
            newDeploymentType.Requirements.Add(Get64BitOSFilteringRule(smsApp.OSRequirement, smsApp.RequireWindows10Exclusion()))
        ElseIf smsApp.Architecture = SmsApplication.OSArchitecture.x86 Then
            newDeploymentType.Requirements.Add(Get32BitOSFilteringRule(smsApp.OSRequirement, smsApp.RequireWindows10Exclusion()))
        ElseIf smsApp.OSRequirement <> OSRequirement.None Then
            newDeploymentType.Requirements.Add(GetOSFilteringRule(smsApp.OSRequirement, smsApp.RequireWindows10Exclusion()))
        Else
            If smsApp.RequireWindows10Exclusion Then newDeploymentType.Requirements.Add(GetWindows10ExlusionRule())
        End If
    End Sub

    ''' <summary>
    ''' Copies each old requirement whose expression is not an OperatingSystemExpression and that
    ''' the new type does not already contain, so OS rules are left to AddOsRequirements. Any
    ''' exception is logged and swallowed, which keeps the requirements copied before it.
    ''' </summary>
    Private Sub CopyNonOsRequirements(oldDeploymentType As DeploymentType, ByRef newDeploymentType As DeploymentType, Optional clearExisting As Boolean = False)
        Try
            If clearExisting Then newDeploymentType.Requirements.Clear()
            Dim currentCount = 0
            For Each t In oldDeploymentType.Requirements
                If t.Expression.[GetType]() <> GetType(OperatingSystemExpression) AndAlso Not newDeploymentType.Requirements.Contains(t) Then
                    Logger.Write($"Identified requirement to copy: {t.Annotation.DisplayName.Text}", Logger.Severity.Debug)
                    newDeploymentType.Requirements.Add(t)
                    currentCount += 1
                End If
            Next
            ' Example: a count of 1 logs "1 requirement has been carried…" and a count of 2 logs
            ' "2 requirements have been carried…".
            If currentCount > 0 Then Logger.Write($"{currentCount} requirement{If(currentCount > 1, "s have", " has")} been carried from the previous deployment type.", Logger.Severity.Debug)
        Catch exception As Exception
            Logger.WriteException($"while preserving the requirements from the previous deployment type", exception, Logger.Severity.Errors)
        End Try
    End Sub


    ''' <summary>
    ''' Used for republish (does not update publisher) 
    ''' </summary>
    Public Sub RepublishSmsApplication(smsApp As SmsApplication)
        ' Loads the application and rebuilds its display info exactly as UpdateSmsApplication
        ' does. Unlike that method, it adds no OS requirements, leaves admin categories and
        ' security scopes alone, and keeps the requirements CreateDeploymentType produced, since
        ' clearExisting is False.
        NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(ConnectionManager)
        Dim applicationModelName = GetApplicationModelNameFromPackage(smsApp.PackageID)
        Dim sccmApp = GetApplicationFromModelName(applicationModelName)
        Dim sccmApplication = CType(sccmApp.InnerAppManObject, Application)
        Dim ciid = ConvertApplicationModelNameToCIID((String.Format("{0}/{1}", sccmApplication.Scope, sccmApplication.Name)))
        Dim dependentAppList = GetDependentAppIdList(ciid)
        sccmApplication.AutoInstall = smsApp.AllowAppTaskSequence AndAlso smsApp.InstallationBehavior = InstallationBehavior.TaskSequencesOnly
        Dim oldCategoryList As IList(Of String) = New List(Of String)
        If Not sccmApplication.DisplayInfo Is Nothing AndAlso sccmApplication.DisplayInfo.Any Then
            oldCategoryList = sccmApplication.DisplayInfo.Item(0).UserCategories
        End If
        sccmApplication.DisplayInfo.Clear()
        sccmApplication.DisplayInfo.DefaultLanguage = smsApp.Language
        Dim appDisplayInfo = GetDisplayInfo(smsApp)

        'Carry forward user categories if any
        For Each category In oldCategoryList
            If Not appDisplayInfo.UserCategories.Contains(category) Then appDisplayInfo.UserCategories.Add(category)
        Next

        sccmApplication.DisplayInfo.Add(appDisplayInfo)
        sccmApplication.Title = If(Not smsApp.RemoveAppVersion, smsApp.Title, RemoveVersionFromTitle(smsApp.Title, smsApp.Version))
        sccmApplication.SoftwareVersion = smsApp.Version

        Dim oldDeploymentType = sccmApplication.DeploymentTypes.Item(0)
        Dim oldDeploymentTypeId = oldDeploymentType.Id

        Dim newDeploymentType = CreateDeploymentType(smsApp)
        Dim newDeploymentTypeId = newDeploymentType.Id

        'Carry forward supersedences
        For Each dtRule In oldDeploymentType.Supersedes
            newDeploymentType.Supersedes.Add(dtRule)
        Next

        'Carry forward dependencies
        For Each dtRule In oldDeploymentType.Dependencies
            newDeploymentType.Dependencies.Add(dtRule)
        Next

        'Carry forward any custom requirements defined by a user
        CopyNonOsRequirements(oldDeploymentType, newDeploymentType, False)

        sccmApplication.ReleaseDate = $"{Date.Now:yyyy-MM-dd HH:mm:ss}"
        sccmApplication.DeploymentTypes.Clear()
        sccmApplication.DeploymentTypes.Add(newDeploymentType)

        sccmApplication.Description = $"{ADMIN_COMMENT} {My.Application.Info.Version}"
        sccmApp.InnerAppManObject = sccmApplication
        sccmApp.Featured = If(smsApp.IsFeatured, 1, 0)


        ' The save must finish before dependents are repointed to the new deployment type ID.
        sccmApp.PutWithRetry()

        UpdateDependencies(dependentAppList, oldDeploymentTypeId, newDeploymentTypeId)

    End Sub

#End Region

    ''' <summary>
    ''' Replaces the first content entry of the first deployment type's installer with content
    ''' imported from contentPath. The old entry is read before Contents.Clear so its slow-network
    ''' and fallback settings carry over to the new content.
    ''' </summary>
    Public Sub UpdateContentPath(ByRef packageId As String, ByRef contentPath As String)
        NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(ConnectionManager)
        Dim applicationModelName = GetApplicationModelNameFromPackage(packageId)
        Dim appWrapper = GetApplicationFromModelName(applicationModelName)
        Dim application = CType(appWrapper.InnerAppManObject, Application)
        Dim oldScript = CType(application.DeploymentTypes.Item(0).Installer, ScriptInstaller)
        Dim oldContent = oldScript.Contents.Item(0)
        oldScript.Contents.Clear()
        Dim newContent = ContentImporter.CreateContentFromFolder(contentPath)
        newContent.OnSlowNetwork = oldContent.OnSlowNetwork
        newContent.FallbackToUnprotectedDP = oldContent.FallbackToUnprotectedDP
        oldScript.Contents.Add(newContent)
        Dim msiOldScript As MsiInstaller.MsiInstaller = CType(oldScript, MsiInstaller.MsiInstaller)
        ' The installer is cast to the MSI installer type so its InstallContent points at the new
        ' content; the cast throws if the installer is not of that type.
        msiOldScript.InstallContent = New ContentRef(newContent)

        appWrapper.InnerAppManObject = application
        ' Assigning the model back and saving is the only step that sends the new content
        ' reference to the server.
        appWrapper.PutWithRetry()
    End Sub

    ''' <summary>
    ''' Creates a copy of an existing SCCM Application
    ''' </summary>
    Public Function CopyApplication(packageID As String) As String
        ' Copies the application and its first content entry. The copy's content location becomes
        ' <parent>\Retained Apps\<folder name>; for example, D:\Apps\Tool maps to D:\Apps\Retained
        ' Apps\Tool. Only the location value changes here; this method moves no files.
        Logger.Write($"Making a copy of application with PackageID: {packageID}")

        NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(ConnectionManager)
        Dim applicationModelName = GetApplicationModelNameFromPackage(packageID)
        Dim applicationObject = GetApplicationFromModelName(applicationModelName)
        Dim existingApplication = CType(applicationObject.InnerAppManObject, Application)
        Dim orginalContent = CType(existingApplication.DeploymentTypes.Item(0).Installer, ScriptInstaller).Contents(0)
        Dim orginalContentFolder = New DirectoryInfo(orginalContent.Location)
        Dim copyOfApplication = CType(existingApplication.Copy, Application)

        Dim copyContentPath = Path.Combine(orginalContentFolder.Parent.FullName, "Retained Apps", orginalContentFolder.Name)
        Dim copyContent = CType(orginalContent.Copy, Content)
        copyContent.Location = copyContentPath

        ' The copy gets a fresh release date, which GetRetainedAppInfo later reports as the copy's
        ' creation date.
        copyOfApplication.ReleaseDate = $"{Date.Now:yyyy-MM-dd HH:mm:ss}"
        Dim scriptInstaller As ScriptInstaller = CType(copyOfApplication.DeploymentTypes.Item(0).Installer, ScriptInstaller)

        ' The copied installer's contents are replaced with the relocated content, and
        ' InstallContent is repointed, so the copy does not reference the original folder.
        scriptInstaller.Contents.Clear()
        scriptInstaller.Contents.Add(copyContent)

        Dim msiInstaller As MsiInstaller.MsiInstaller = CType(scriptInstaller, MsiInstaller.MsiInstaller)
        msiInstaller.InstallContent = New ContentRef(copyContent)

        ' Validation runs before Store, so an invalid copy throws before anything is stored.
        copyOfApplication.Validate()

        ' The copy is stored with the source wrapper's category IDs; the returned package ID is
        ' converted to a string for the caller.
        Dim newPackageId = Store(copyOfApplication, False, applicationObject.CategoryIds)
        Logger.Write($"PackageID of newly copied package: {newPackageId}")
        Return CStr(newPackageId)
    End Function

    ''' <summary>
    ''' The creation date is the ReleaseDate string parsed with DateTime.Parse, matching the format
    ''' the update and copy methods write. The counts are read as text from the result object's
    ''' property list and parsed with Integer.Parse, which throws on a non-numeric value.
    ''' </summary>
    Public Function GetRetainedAppInfo(appContent As ConfigMgrAppContent) As RetainedAppInfo
        Dim applicationModelName = GetApplicationModelNameFromPackage(appContent.PackageId)
        Dim applicationObject = GetApplicationFromModelName(applicationModelName)
        Dim creationDate = DateTime.Parse(CType(applicationObject.InnerAppManObject, Application).ReleaseDate)
        Return New RetainedAppInfo With {
            .CreationDate = creationDate,
            .ModelName = applicationModelName,
            .PackageID = appContent.PackageId,
            .Path = appContent.PackageDirectory.FullName,
            .NumberOfDependentTaskSequences = Integer.Parse(applicationObject.InnerResultObject.PropertyList("NumberOfDependentTS")),
            .NumberOfDeployments = Integer.Parse(applicationObject.InnerResultObject.PropertyList("NumberOfDeployments"))
        }
    End Function

    ''' <summary>
    ''' UpdateAppDependencyReference logs its own errors, so a failing app does not stop the
    ''' remaining ones, and the errors are only logged.
    ''' </summary>
    Private Sub UpdateDependencies(dependentAppList As List(Of String), oldDTID As ObjectId, newDTID As ObjectId)
        Try
            ' An empty list skips logging and calls entirely. Any exception that escapes, for
            ' example from a null list, is logged as an error and not rethrown.
            If dependentAppList.Count > 0 Then
                Logger.Write($"Updating dependencies… {dependentAppList.Count} dependent applications.")
                For Each app In dependentAppList
                    UpdateAppDependencyReference(app, oldDTID, newDTID)
                Next
            End If
        Catch ex As Exception
            Logger.Write($"An error occurred while updating dependencies for an updated application: {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
        End Try
    End Sub

End Class
