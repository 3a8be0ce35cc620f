' Loads a versioned settings XML document into CoreSettings and writes the settings back to disk
' with rolling backups. ProcessCoreSettingsXml checks the root version, then goes through a fixed
' list of element names. For each one, SettingShouldProcess decides, using the filter, whether to
' apply it, and a dedicated setter or direct assignment consumes the element. Save takes a lock,
' archives the existing settings files into a CAB next to SettingsPath, writes the new file
' through SaveTo, and then copies the archive to an optional backup folder. Loading can itself
' call Save when ProductSplitted or _timestampServerUrlRestored is set.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Linq.Enumerable
Imports System.Xml
Imports System.Xml.Linq
Imports TallaLin
Imports PelbeFen
Imports VellaRix
Imports TordeNia
Imports TordeNia.Extensions
Imports TordeNia.Intune
Imports EvriTix
Imports CylaTra

Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

    ''' <summary>
    ''' Only a root whose version attribute equals this exact string is applied. Any other value
    ''' falls to the warning branch, and no settings are changed.
    ''' </summary>
    Private Const VERSION_NUMBER As String = "1.0"
    ''' <summary>
    ''' Passed to the CAB backup manager as the retention count for archived settings files.
    ''' </summary>
    Private Const MAX_SETTINGS_FILE_TO_RETAIN As Integer = 50

    ''' <summary>
    ''' Applies the elements of xmlDoc to this instance, each gated by SettingShouldProcess with the
    ''' same filter. Settings that are not processed keep their current values, except PK1, PK2,
    ''' CustomerId and ConnectionName, which are reset to empty. skipIntuneAppSecretDecryption is
    ''' only forwarded to the two Intune setters.
    ''' </summary>
    Private Sub ProcessCoreSettingsXml(filter As List(Of String), skipIntuneAppSecretDecryption As Boolean, xmlDoc As XDocument)
        ' A document whose root has no version attribute is ignored entirely, with nothing logged.
        If xmlDoc.Root.Attribute("version") IsNot Nothing Then
            Dim versionNumber = xmlDoc.Root.Attribute("version").Value
            Select Case versionNumber
                Case VERSION_NUMBER
                    ' One variable is reused for every setting, and each branch reads it only
                    ' right after its own SettingShouldProcess call, so it holds that call's
                    ' element.
                    Dim xElement As XElement = Nothing
                    If SettingShouldProcess(xElement, "Intune", xmlDoc.Root, filter) Then
                        ' Both this branch and the IntuneTenants branch clear IntuneTenants. If
                        ' both elements are processed, anything added here is discarded at the
                        ' second Clear, so the order of these two blocks matters.
                        IntuneTenants.Clear()
                        SetIntuneOptions(xElement, filter, skipIntuneAppSecretDecryption)
                    End If
                    If SettingShouldProcess(xElement, "IntuneTenants", xmlDoc.Root, filter) Then
                        IntuneTenants.Clear()
                        SetIntuneTenants(xElement, skipIntuneAppSecretDecryption)
                    End If
                    If SettingShouldProcess(xElement, "Schedule", xmlDoc.Root, filter) Then
                        SetScheduleFromXml(xElement)
                    End If
                    If SettingShouldProcess(xElement, "EnableWsusUpdates", xmlDoc.Root, filter) Then
                        SetEnableWsusUpdates(xElement)
                    End If
                    If SettingShouldProcess(xElement, "SearchPatterns", xmlDoc.Root, filter) Then
                        ' Clearing first makes the loaded list replace the current one rather than
                        ' merge with it. When the element is skipped, the existing list is kept as
                        ' is.
                        UpdatableApplications.Clear()
                        SetUpdatableApplicationsFromXml(xElement)
                    End If
                    If SettingShouldProcess(xElement, "CustomSearchPatterns", xmlDoc.Root, filter) Then
                        CustomUpdatableApplications.Clear()
                        SetCustomUpdatableApplicationsFromXml(xElement)
                    End If
                    If SettingShouldProcess(xElement, "UseTrialCatalog", xmlDoc.Root, filter) Then
                        SetTrialCatalogFromXml(xElement)
                    End If
                    If SettingShouldProcess(xElement, "CatalogURL", xmlDoc.Root, filter) Then
                        SetCatalogUrlFromXml(xElement)
                    End If
                    If SettingShouldProcess(xElement, "TimestampServerUrl", xmlDoc.Root, filter) Then
                        SetTimestampServer(xElement)
                    End If
                    If SettingShouldProcess(xElement, "MinimumSeverity", xmlDoc.Root, filter) Then
                        SetMinimumSeverityFromXml(xElement)
                    End If
                    If SettingShouldProcess(xElement, "LogMaxSize", xmlDoc.Root, filter) Then
                        SetLogMaxSize(xElement)
                    End If
                    If SettingShouldProcess(xElement, "LogMaxCount", xmlDoc.Root, filter) Then
                        SetLogMaxCount(xElement)
                    End If
                    If SettingShouldProcess(xElement, "Proxy", xmlDoc.Root, filter) Then
                        SetProxy(xElement)
                    End If
                    If SettingShouldProcess(xElement, "Smtp", xmlDoc.Root, filter) Then
                        SetSmtp(xElement)
                    End If
                    If SettingShouldProcess(xElement, "CompanyLogoImagePath", xmlDoc.Root, filter) Then
                        SetCompanyLogoImagePath(xElement)
                    End If
                    If SettingShouldProcess(xElement, "OrganizationName", xmlDoc.Root, filter) Then
                        SetOrganizationName(xElement)
                    End If
                    If SettingShouldProcess(xElement, "ShowUpdates", xmlDoc.Root, filter) Then
                        SetWsusStandaloneOptions(xElement)
                    End If
                    If SettingShouldProcess(xElement, "ConfigMgrSUPSync", xmlDoc.Root, filter) Then
                        SetConfigMgrSUPSyncOption(xElement)
                    End If
                    If SettingShouldProcess(xElement, "LocalContentRepository", xmlDoc.Root, filter) Then
                        SetLocalContentRepository(xElement)
                    End If
                    If SettingShouldProcess(xElement, "UseLocalContentRepositoryFirst", xmlDoc.Root, filter) Then
                        SetUseLocalContentRepositoryFirst(xElement)
                    End If
                    If SettingShouldProcess(xElement, "LocalSdp", xmlDoc.Root, filter) Then
                        SetLocalSdp(xElement)
                    End If
                    If SettingShouldProcess(xElement, "DeleteLocalContentFile", xmlDoc.Root, filter) Then
                        SetDeleteLocalContentFile(xElement)
                    End If
                    If SettingShouldProcess(xElement, "DisableSelfUpdate", xmlDoc.Root, filter) Then
                        SetDisableSelfUpdate(xElement)
                    End If
                    If SettingShouldProcess(xElement, "Packages", xmlDoc.Root, filter) Then
                        InstallableApplications.Clear()
                        SetInstallableApplicationsFromXml(xElement)
                    End If
                    If SettingShouldProcess(xElement, "CustomPackages", xmlDoc.Root, filter) Then
                        CustomInstallableApplications.Clear()
                        SetCustomInstallableApplicationsFromXml(xElement)
                    End If
                    If SettingShouldProcess(xElement, "AllowPackageCreation", xmlDoc.Root, filter) Then
                        SetAllowPackageCreation(xElement)
                    End If
                    If SettingShouldProcess(xElement, "MoveApplications", xmlDoc.Root, filter) Then
                        SetMoveApplications(xElement)
                    End If
                    If SettingShouldProcess(xElement, "PackageSourceFolder", xmlDoc.Root, filter) Then
                        SetPackageSourceFolder(xElement)
                    End If
                    If SettingShouldProcess(xElement, "SignDetectionScripts", xmlDoc.Root, filter) Then
                        SetSignDetectionScripts(xElement)
                    End If
                    If SettingShouldProcess(xElement, "AllowAppTaskSequence", xmlDoc.Root, filter) Then
                        SetAllowAppTaskSequence(xElement)
                    End If
                    If SettingShouldProcess(xElement, "AllowDPFromSiteDefaultBoundary", xmlDoc.Root, filter) Then
                        SetAllowDPFromSiteDefaultBoundary(xElement)
                    End If
                    If SettingShouldProcess(xElement, "RemoveAdminCategoriesFromRetainedApps", xmlDoc.Root, filter) Then
                        SetRemoveAdminCategoriesFromRetainedApps(xElement)
                    End If
                    If SettingShouldProcess(xElement, "RemoveAppVersion", xmlDoc.Root, filter) Then
                        SetRemoveAppVersion(xElement)
                    End If
                    If SettingShouldProcess(xElement, "SmsCredential", xmlDoc.Root, filter) Then
                        SetSmsCredential(xElement)
                    End If
                    If SettingShouldProcess(xElement, "PackageUpdateOption", xmlDoc.Root, filter) Then
                        SetPackageUpdateOption(xElement)
                    End If
                    If SettingShouldProcess(xElement, "DistributionPointGroups", xmlDoc.Root, filter) Then
                        SetDpGroupList(xElement)
                    End If
                    If SettingShouldProcess(xElement, "AllowPreviewBuilds", xmlDoc.Root, filter) Then
                        SetAllowPreviewBuilds(xElement)
                    End If
                    If SettingShouldProcess(xElement, "ScanSccm", xmlDoc.Root, filter) Then
                        SetScanSccm(xElement)
                    End If
                    If SettingShouldProcess(xElement, "SettingsBackupLocation", xmlDoc.Root, filter) Then
                        SetSettingsBackupLocation(xElement)
                    End If
                    If SettingShouldProcess(xElement, "TemporaryFolderLocation", xmlDoc.Root, filter) Then
                        SetTemporaryFolderLocation(xElement)
                    End If
                    If SettingShouldProcess(xElement, "DisableSccmPublishing", xmlDoc.Root, filter) Then
                        ' CBool on a string accepts "True"/"False" in any case and numeric text
                        ' such as "0" or "1". Any other text throws InvalidCastException and ends
                        ' processing of the remaining settings.
                        DisableSccmFeature = CBool(xElement.Value)
                    End If
                    If SettingShouldProcess(xElement, "DisableWsusPublishing", xmlDoc.Root, filter) Then
                        DisableWsusFeature = CBool(xElement.Value)
                    End If
                    If SettingShouldProcess(xElement, "CveFilePath", xmlDoc.Root, filter) Then
                        SetCveFilePath(xElement)
                    End If
                    If SettingShouldProcess(xElement, "CsvFileLocation", xmlDoc.Root, filter) Then
                        SetCsvFileLocation(xElement)
                    End If
                    If SettingShouldProcess(xElement, "CveToImport", xmlDoc.Root, filter) Then
                        SetCveToImport(xElement)
                    End If
                    If SettingShouldProcess(xElement, "UnknownCVEs", xmlDoc.Root, filter) Then
                        SetUnknownCVEs(xElement)
                    End If
                    If SettingShouldProcess(xElement, "DefaultOptions", xmlDoc.Root, filter) Then
                        SetDefaultOptions(xElement)
                    End If
                    If SettingShouldProcess(xElement, "RepublishedUpdatesAppendDatetime", xmlDoc.Root, filter) Then
                        SetRepublishedUpdatesAppendDatetime(xElement)
                    End If
                    If SettingShouldProcess(xElement, "EnableAutomaticCleanup", xmlDoc.Root, filter) Then
                        SetAutomaticCleanup(xElement)
                    End If
                    If SettingShouldProcess(xElement, "ScriptrunnerLogRetentionDays", xmlDoc.Root, filter) Then
                        SetScriptrunnerLogRetentionDays(xElement)
                    End If
                    If SettingShouldProcess(xElement, "EncryptionKey", xmlDoc.Root, filter) Then
                        ' Stored exactly as the element text, with no conversion or validation
                        ' here.
                        EncryptionKey = xElement.Value
                    End If
                    If SettingShouldProcess(xElement, "InitializationVector", xmlDoc.Root, filter) Then
                        InitializationVector = xElement.Value
                    End If
                    If SettingShouldProcess(xElement, "Teams", xmlDoc.Root, filter) Then
                        SetMSTeams(xElement)
                    End If
                    If SettingShouldProcess(xElement, "Notifications", xmlDoc.Root, filter) Then
                        SetNotifications(xElement)
                    End If
                    If SettingShouldProcess(xElement, "CatalogApiBaseUrl", xmlDoc.Root, filter) Then
                        CatalogApiBaseUrl = xElement.Value
                    End If
                    If SettingShouldProcess(xElement, "GeoApiBaseUrl", xmlDoc.Root, filter) Then
                        GeoApiBaseUrl = xElement.Value
                    End If
                    If SettingShouldProcess(xElement, "SettingsApiBaseUrl", xmlDoc.Root, filter) Then
                        SettingsApiBaseUrl = xElement.Value
                    End If
                    If SettingShouldProcess(xElement, "StorageApiBaseUrl", xmlDoc.Root, filter) Then
                        StorageApiBaseUrl = xElement.Value
                    End If
                    If SettingShouldProcess(xElement, "UsersApiBaseUrl", xmlDoc.Root, filter) Then
                        UsersApiBaseUrl = xElement.Value
                    End If
                    ' Unlike most settings, a missing or filtered-out PK1 clears the current value
                    ' instead of keeping it, and this reset feeds the CustomerId and
                    ' ConnectionName checks below.
                    If SettingShouldProcess(xElement, "PK1", xmlDoc.Root, filter) Then
                        PublicKey1 = xElement.Value
                    Else
                        PublicKey1 = String.Empty
                    End If
                    If SettingShouldProcess(xElement, "PK2", xmlDoc.Root, filter) Then
                        PublicKey2 = xElement.Value
                    Else
                        PublicKey2 = String.Empty
                    End If
                    ' This must stay after the PK1 and PK2 blocks because it reads their results.
                    ' For example, with PK1 set and PK2 absent, CustomerId becomes empty even when
                    ' its element is present.
                    If SettingShouldProcess(xElement, "CustomerId", xmlDoc.Root, filter) AndAlso
                        Not String.IsNullOrWhiteSpace(PublicKey1) AndAlso
                        Not String.IsNullOrWhiteSpace(PublicKey2) Then
                        CustomerId = xElement.Value
                    Else
                        CustomerId = String.Empty
                    End If
                    ' Same gate as CustomerId, so a connection name is kept only alongside both
                    ' public keys.
                    If SettingShouldProcess(xElement, "ConnectionName", xmlDoc.Root, filter) AndAlso
                        Not String.IsNullOrWhiteSpace(PublicKey1) AndAlso
                        Not String.IsNullOrWhiteSpace(PublicKey2) Then
                        ConnectionName = xElement.Value
                    Else
                        ConnectionName = String.Empty
                    End If
                    ' Rewrites the settings file during the load when either flag was raised. Both
                    ' flags are reset only after Save returns, so if Save throws they stay set and
                    ' the next load tries again.
                    If ProductSplitted OrElse _timestampServerUrlRestored Then
                        Save()
                        ProductSplitted = False
                        _timestampServerUrlRestored = False
                    End If
                Case Else
                    ' The unrecognized version text is appended to the resource message, so the
                    ' log shows what was found.
                    Logger.Write(String.Concat(My.Resources.Warning_UnknownSettingsVersion, versionNumber), Logger.Severity.Warning)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Saves current settings back to XML file.
    ''' </summary>
    Public Sub Save()
        ' Writes to the configured SettingsPath, with the same backup behaviour as the overload.
        Save(SettingsPath)
    End Sub

    ''' <summary>
    ''' Saves current settings back to XML file.
    ''' </summary>
    Public Sub Save(ByVal filename As String)
        ' Calls that lock the same _settingSaveLocker object run one at a time, so a backup and
        ' its write cannot interleave with another save.
        SyncLock _settingSaveLocker
            Dim backupFile As FileInfo = Nothing
            ' When no existing settings files are found, no archive is made, backupFile stays
            ' Nothing, and the later copy is skipped.
            Dim settingFiles = GetSettingsFileSet()
            If settingFiles.Any Then
                Dim backupSettingsManager As New AlroRex.Settings.SettingsBackupManager
                ' The archive always goes into the directory of SettingsPath, even when filename
                ' points somewhere else. The returned FileInfo is kept for the copy step below.
                backupFile = backupSettingsManager.BackupSettingsToCAB(settingFiles, "Settings", New FileInfo(SettingsPath).Directory.FullName, MAX_SETTINGS_FILE_TO_RETAIN, 31, 10, 1, 1)
            End If
            ' Runs after the backup so that the archive holds the settings as they were before
            ' this write.
            SaveTo(filename)
            ' The copy happens only when a backup folder is configured and the archive was
            ' actually produced. The destination name is always Settings.cab.
            If Not String.IsNullOrEmpty(SettingsBackupFolder) Then
                If backupFile IsNot Nothing AndAlso backupFile.Exists Then
                    CopySettings(backupFile.FullName, Path.Combine(SettingsBackupFolder, "Settings.cab"))
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' True only when CustomerId and both public keys are non-blank, which matches the rule the
    ''' loader uses before it keeps CustomerId.
    ''' </summary>
    Private Function IsCloudConfigured() As Boolean
        Return Not String.IsNullOrWhiteSpace(CustomerId) AndAlso
               Not String.IsNullOrWhiteSpace(PublicKey1) AndAlso
               Not String.IsNullOrWhiteSpace(PublicKey2)
    End Function

    ''' <summary>
    ''' Omits elements that carry no information. A null, empty or whitespace-only value, or one
    ''' equal to defaultValue under the chosen comparison, writes nothing.
    ''' </summary>
    Private Sub WriteStringIfNonEmptyOrDefault(
        writer As XmlWriter,
        elementName As String,
        value As String,
        defaultValue As String,
        Optional stringComparison As StringComparison = StringComparison.InvariantCultureIgnoreCase
    )
        ' With the default ignore-case comparison, a value of "ABC" against a default of "abc" is
        ' treated as equal and is not written, while "ABD" is written.
        If Not String.IsNullOrWhiteSpace(value) AndAlso Not value.Equals(defaultValue, stringComparison) Then
            writer.WriteElementString(elementName, value)
        End If
    End Sub
End Class
