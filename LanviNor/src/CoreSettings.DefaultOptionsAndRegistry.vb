' Serializes per-vendor default right-click options to XML, writing only values that differ from
' built-in defaults, and only for vendors whose options differ from the "AllVendors" entry. It
' also lists the settings files to export, applies registry values (endpoint overrides, publishing
' switches, parse method, history CSV folder) to this instance's properties, imports Intune
' tenants from another instance, and parses schedule and WSUS elements from settings XML. All
' registry access goes through _velverenRegistryProvider. Most failures are logged through Logger
' rather than thrown, so a caller can get partly written output or partly applied settings without
' an exception.
Imports System.IO
Imports System.Xml
Imports TallaLin
Imports PelbeFen
Imports PelbeFen.Enums
Imports VellaRix
Imports TordeNia
Imports TordeNia.Intune

Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

#Region "Vendor"

    ''' <summary>
    ''' Writes one Options element for the given target, with a Vendor child for "AllVendors" and
    ''' for each vendor whose options differ from that baseline. If there is no "AllVendors" key,
    ''' vendors are compared against a new RightClickOptions instead, so they are written only when
    ''' they differ from a fresh instance. Equality is whatever RightClickOptions.Equals decides.
    ''' </summary>
    Private Sub WriteDefaultOptions(ByRef writer As XmlWriter, ByRef options As Dictionary(Of String, RightClickOptions), ByRef target As String)
        Try

            Dim inherittedOption As RightClickOptions

            ' If evaluates only the chosen branch, so a fresh RightClickOptions is built only when
            ' needed. When there is no "AllVendors" key, that default instance becomes the
            ' baseline for comparison.
            inherittedOption = CType(If(options.ContainsKey("AllVendors"), options("AllVendors"), New RightClickOptions), 
                                    RightClickOptions)

            ' The Options element is opened before the loop and closed after it, so every Vendor
            ' element ends up nested inside it.
            writer.WriteStartElement("Options")
            writer.WriteAttributeString("target", target)
            For Each optionKVP As KeyValuePair(Of String, RightClickOptions) In options
                Try
                    Dim vendorName As String
                    Dim vendorOption As RightClickOptions

                    vendorName = optionKVP.Key
                    vendorOption = optionKVP.Value
                    ' isInherit is False for "AllVendors" itself. For other vendors it is True
                    ' only when their options equal the baseline. Because of the test below, the
                    ' "inherited" attribute is written as False on every Vendor element that gets
                    ' emitted.
                    Dim isInherit = vendorOption.Equals(inherittedOption) AndAlso vendorName <> "AllVendors"

                    ' "AllVendors" is always written. Another vendor is skipped when its options
                    ' equal the baseline, which keeps the output down to vendor-specific
                    ' differences.
                    If Not isInherit OrElse vendorName = "AllVendors" Then
                        writer.WriteStartElement("Vendor")
                        writer.WriteAttributeString("name", vendorName)
                        writer.WriteAttributeString("inherited", isInherit.ToString)

                        WriteDefaultOptionsForVendor(writer, vendorName, vendorOption)

                        writer.WriteEndElement()
                    End If

                Catch ex As Exception
                    ' A failure for one vendor is logged and the loop goes on to the next entry,
                    ' so one bad vendor does not stop the rest.
                    Logger.Write(String.Format("An error occurred while saving default options for a vendor: {0}", ex.Message),
                                 Logger.Severity.Errors)

                End Try
            Next

            writer.WriteEndElement()

        Catch ex As Exception
            Logger.Write(String.Format("An error occurred while saving default options for {0}: {1}", target, ex.Message), 
                            Logger.Severity.Errors)

        End Try
    End Sub

    ''' <summary>
    ''' Emits child elements into the Vendor element the caller has already opened, and only for
    ''' values that differ from their defaults. A reader therefore has to fill in the same defaults
    ''' for any missing element. Any exception is logged, and the elements after the failing one are
    ''' not written for that vendor.
    ''' </summary>
    Private Sub WriteDefaultOptionsForVendor(writer As XmlWriter, vendorName As String, options As RightClickOptions)
        Try
            ' Booleans go through CStr, which writes "True" or "False". A flag that is false by
            ' default is written only when true. An Inherit* flag that is true by default is
            ' written only when false.
            If options.EnableInstallBehavior Then writer.WriteElementString(NameOf(RightClickOptions.EnableInstallBehavior), CStr(options.EnableInstallBehavior))
            If Not options.InheritInstallationBehavior Then writer.WriteElementString(NameOf(RightClickOptions.InheritInstallationBehavior), CStr(options.InheritInstallationBehavior))
            ' 120 and 5 are the defaults for MaxRuntime and EstimatedRuntime. For example, a
            ' MaxRuntime of 90 writes "90", while 120 writes nothing.
            If options.MaxRuntime <> 120 Then writer.WriteElementString(NameOf(RightClickOptions.MaxRuntime), CStr(options.MaxRuntime))
            If Not options.InheritMaxRuntime Then writer.WriteElementString(NameOf(RightClickOptions.InheritMaxRuntime), CStr(options.InheritMaxRuntime))
            If options.EstimatedRuntime <> 5 Then writer.WriteElementString(NameOf(RightClickOptions.EstimatedRuntime), CStr(options.EstimatedRuntime))
            If Not options.InheritEstimatedRuntime Then writer.WriteElementString(NameOf(RightClickOptions.InheritEstimatedRuntime), CStr(options.InheritEstimatedRuntime))
            ' Here the element name is "AllowUserInteraction", not the property name. Any code
            ' that reads this XML back must use the same literal.
            If options.ConfigMgrAllowUserInteraction Then writer.WriteElementString("AllowUserInteraction", CStr(options.ConfigMgrAllowUserInteraction))
            If Not options.InheritUserInteraction Then writer.WriteElementString(NameOf(RightClickOptions.InheritUserInteraction), CStr(options.InheritUserInteraction))

            ' CStr on an enum writes its underlying numeric value, not its name. The same applies
            ' to the visibility, restart and logon elements below, and they also use literal names
            ' instead of property names.
            If options.AppInstallBehavior <> InstallationBehavior.User Then writer.WriteElementString("InstallationBehavior", CStr(options.AppInstallBehavior))
            If options.ConfigMgrAppProgramVisibility <> ProgramVisibility.Normal Then writer.WriteElementString("ProgramVisibility", CStr(options.ConfigMgrAppProgramVisibility))
            If Not options.InheritProgramVisibility Then writer.WriteElementString(NameOf(RightClickOptions.InheritProgramVisibility), CStr(options.InheritProgramVisibility))
            If options.ConfigMgrAppRestartBehavior <> RestartBehavior.BasedOnExitCode Then writer.WriteElementString("RestartBehavior", CStr(options.ConfigMgrAppRestartBehavior))
            If options.ConfigMgrAppLogonRequirement <> LogonRequirement.LoggedOnOrOff Then writer.WriteElementString("LogonRequirement", CStr(options.ConfigMgrAppLogonRequirement))
            If Not options.InheritLogonRequirement Then writer.WriteElementString(NameOf(RightClickOptions.InheritLogonRequirement), CStr(options.InheritLogonRequirement))

            If options.ExcludedFromAutoEnroll Then writer.WriteElementString(NameOf(RightClickOptions.ExcludedFromAutoEnroll), CStr(options.ExcludedFromAutoEnroll))

            If options.IsDisableSelfUpdaterEnabled = True Then writer.WriteElementString(NameOf(RightClickOptions.IsDisableSelfUpdaterEnabled), CStr(options.IsDisableSelfUpdaterEnabled))

            If options.IsDeleteShortCutEnabled = True Then writer.WriteElementString(NameOf(RightClickOptions.IsDeleteShortCutEnabled), CStr(options.IsDeleteShortCutEnabled))

            ' The blocking-process policy is always passed to SearchPattern, which decides for
            ' itself what to write.
            Call SearchPattern.WriteBlockingProcessManagementPolicy(writer, options.BlockingProcessManagementPolicy)

            ' The logging folder, prefix, verbose and failed-log elements are written only when
            ' logging is enabled, even if they hold non-default values.
            If options.LoggingOptions.EnableLogging Then
                writer.WriteElementString("IsLoggingEnabled", CStr(options.LoggingOptions.EnableLogging))
                ' The folder is omitted when it equals this literal path, so that literal acts as
                ' the default value.
                If options.LoggingOptions.LoggingFolder <> "C:\windows\ccm\logs\RallaTixInstallLogs" Then
                    writer.WriteElementString(NameOf(options.LoggingOptions.LoggingFolder), options.LoggingOptions.LoggingFolder)
                End If
                If options.LoggingOptions.PrefixInstallLog = True Then writer.WriteElementString(NameOf(options.LoggingOptions.PrefixInstallLog), CStr(options.LoggingOptions.PrefixInstallLog))
                If options.LoggingOptions.VerboseLogging = True Then writer.WriteElementString(NameOf(options.LoggingOptions.VerboseLogging), CStr(options.LoggingOptions.VerboseLogging))
                ' FailedInstallationsLogsFolder is written under the name
                ' "FailedInstallLogFolder", and only when it is neither null nor empty.
                If Not String.IsNullOrEmpty(options.LoggingOptions.FailedInstallationsLogsFolder) Then
                    writer.WriteElementString("FailedInstallLogFolder", options.LoggingOptions.FailedInstallationsLogsFolder)
                End If
            End If

            If options.MetaData Then writer.WriteElementString(NameOf(options.MetaData), CStr(options.MetaData))

            ' SCCM
            If Not String.IsNullOrEmpty(options.SccmFolder) Then writer.WriteElementString(NameOf(RightClickOptions.SccmFolder), options.SccmFolder)
            ' Unlike the CStr enums above, this one uses ToString, so the enum member name is
            ' written instead of its number.
            If options.SccmAppUpdateMode <> UpdateMode.Update Then _
                writer.WriteElementString(NameOf(RightClickOptions.SccmAppUpdateMode), options.SccmAppUpdateMode.ToString())
            ' A null EnableSccmAppRetention means the value is unset, and no retention elements
            ' are written. A False value is written explicitly.
            If options.EnableSccmAppRetention.HasValue Then
                writer.WriteElementString(NameOf(RightClickOptions.EnableSccmAppRetention), options.EnableSccmAppRetention.Value.ToString())
                If options.EnableSccmAppRetention.Value Then
                    ' When retention is True, the three nullable retention values must have
                    ' values. Calling .Value on an empty one throws, the outer Catch logs it, and
                    ' no later elements are written for this vendor.
                    writer.WriteElementString("AppRetentionRange", options.SccmAppRetentionRange.Value.ToString())
                    writer.WriteElementString("RemoveAdminCategoriesFromRetainedApps", options.SccmAppRetentionRemoveAdminCategories.Value.ToString())
                    writer.WriteElementString("AppRetentionDeleteDeployments", options.SccmAppRetentionDeleteDeployments.Value.ToString())
                End If
            End If

            If options.IntuneAssignments.Items.Count > 0 Then
                Call SearchPattern.WriteIntuneAssignments(writer, options.IntuneAssignments)
            End If

            If options.IntuneCategoryIDs.Count > 0 Then
                Call SearchPattern.WriteCategories(writer, NameOf(RightClickOptions.IntuneCategoryIDs), options.IntuneCategoryIDs)
            End If

            If options.IntuneAppEspIDs.Count > 0 Then
                Call SearchPattern.WriteEspIDs(writer, NameOf(RightClickOptions.IntuneAppEspIDs), options.IntuneAppEspIDs)
            End If

            ' A list that is empty, or that holds only "0" entries, is left out. One entry other
            ' than "0" causes the whole list to be written.
            If options.IntuneAppRoleScopeTagIds.Any(Function(t) t <> "0") Then
                Call SearchPattern.WriteRoleScopeTagIDs(writer, "IntuneRoleScopeTagIDs", options.IntuneAppRoleScopeTagIds)
            End If

            If Not String.IsNullOrEmpty(options.IntuneNamingConvention) Then
                writer.WriteElementString(NameOf(RightClickOptions.IntuneNamingConvention), options.IntuneNamingConvention)
            End If

            If options.SccmAdminCategories.Count > 0 Then
                Call SearchPattern.WriteCategories(writer, NameOf(RightClickOptions.SccmAdminCategories), options.SccmAdminCategories)
            End If

            ' The same rule applies here with the "SMS00UNA" literal. A list holding only that
            ' value is not written.
            If options.SccmRoleScopeTagIDs.Any(Function(r) r <> "SMS00UNA") Then
                Call SearchPattern.WriteRoleScopeTagIDs(writer, NameOf(RightClickOptions.SccmRoleScopeTagIDs), options.SccmRoleScopeTagIDs)
            End If

            If options.SccmEnforceRoleScopeTags Then
                writer.WriteElementString(NameOf(RightClickOptions.SccmEnforceRoleScopeTags), CStr(options.SccmEnforceRoleScopeTags))
            End If

            If options.SccmUserCategories.Count > 0 Then
                Call SearchPattern.WriteCategories(writer, NameOf(RightClickOptions.SccmUserCategories), options.SccmUserCategories)
            End If

            If options.EnforceIntuneAssignments Then
                writer.WriteElementString(NameOf(RightClickOptions.EnforceIntuneAssignments), CStr(options.EnforceIntuneAssignments))
            End If

        Catch ex As Exception
            ' vendorName appears only in this log message, so the error can be traced to the
            ' vendor being written.
            Logger.Write(String.Format("An error occurred while saving default value for {0}: {1}", vendorName, ex.Message),
                            Logger.Severity.Errors)

        End Try
    End Sub

#End Region

#Region "Exporting/Importing Settings"

    ''' <summary>
    ''' Get the settings files that need to be exported
    ''' </summary>
    ''' <returns></returns>
    Public Function GetSettingsFileSet() As List(Of String)
        ' Returns file names relative to the settings directory: GUID-named files at the top
        ' level, then the settings file if it exists, then XML files from "Notification
        ' Localizations" with that subfolder prefixed.
        Dim fileSet As List(Of String)

        fileSet = New List(Of String)

        Dim settingFileInfo As FileInfo
        Dim settingsDir As String
        Dim localizationDir As DirectoryInfo

        ' The directory is taken from SettingsPath even when the file itself is missing. If that
        ' directory is missing, the GetFiles call below throws, and this method does not catch it.
        settingFileInfo = New FileInfo(SettingsPath)
        settingsDir = settingFileInfo.Directory.FullName
        localizationDir = New DirectoryInfo(Path.Combine(settingsDir, "Notification Localizations"))

        ' Only the top level of the directory is scanned. A file counts when its name without
        ' extension parses as a GUID. For example, "3f2504e0-4f89-11d3-9a0c-0305e82c3301.xml" is
        ' included, but "settings.xml" is not.
        For Each fi As FileInfo In New DirectoryInfo(settingsDir).GetFiles()
            ' Match all files containing a GUID as name
            Dim archiveGuid As Guid

            If Guid.TryParse(Path.GetFileNameWithoutExtension(fi.Name), archiveGuid) Then
                fileSet.Add(fi.Name)
            End If
        Next

        ' The settings file is added by its plain name, so it is reached through the GUID scan
        ' above only if its own name parses as a GUID.
        If settingFileInfo.Exists Then
            fileSet.Add(settingFileInfo.Name)
        End If

        If localizationDir.Exists Then
            For Each locfile As FileInfo In localizationDir.GetFiles("*.xml")
                ' The subfolder prefix keeps each entry relative to settingsDir, so entries from
                ' both folders can be resolved against the same base.
                fileSet.Add($"Notification Localizations\{locfile.Name}")
            Next
        End If

        Return fileSet
    End Function

#End Region

#Region "Registry"

#Disable Warning BC42105

    ''' <summary>
    ''' Reads CloudUriOverride from registry and overrides saas endpoints base URL/>.
    ''' </summary>
    <Conditional("DEBUG")>
    Private Sub ReadRegistryCloudUriOverride()
        ' Because of Conditional("DEBUG"), calls to this Sub are compiled only into builds that
        ' define DEBUG. A missing or empty registry value leaves the matching property unchanged.
        Dim cloudUriOverride As String

        cloudUriOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("CloudUriOverride", String.Empty)

        If Not String.IsNullOrEmpty(cloudUriOverride) Then
            Logger.Write($"CloudUriOverride registry value found: {cloudUriOverride}", Logger.Severity.Information)

            ' CloudUriOverride sets all six base URLs first, and the specific overrides below then
            ' replace single entries. For example, CloudUriOverride=A and CatalogApiUriOverride=B
            ' leave the Catalog URL at B and the other five at A.
            CloudBaseUrl = cloudUriOverride
            SettingsApiBaseUrl = cloudUriOverride
            CatalogApiBaseUrl = cloudUriOverride
            GeoApiBaseUrl = cloudUriOverride
            StorageApiBaseUrl = cloudUriOverride
            UsersApiBaseUrl = cloudUriOverride
        End If

        Dim settingsApiUriOverride As String

        settingsApiUriOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("SettingsApiUriOverride", String.Empty)

        If Not String.IsNullOrEmpty(settingsApiUriOverride) Then
            Logger.Write($"SettingsApiUriOverride registry value found: {settingsApiUriOverride}", Logger.Severity.Information)

            SettingsApiBaseUrl = settingsApiUriOverride
        End If

        Dim catalogApiUriOverride As String

        catalogApiUriOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("CatalogApiUriOverride", String.Empty)

        If Not String.IsNullOrEmpty(catalogApiUriOverride) Then
            Logger.Write($"CatalogApiUriOverride registry value found: {catalogApiUriOverride}", Logger.Severity.Information)

            CatalogApiBaseUrl = catalogApiUriOverride
        End If

        Dim geoApiUriOverride As String

        geoApiUriOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("GeoApiUriOverride", String.Empty)

        If Not String.IsNullOrEmpty(geoApiUriOverride) Then
            Logger.Write($"GeoApiUriOverride registry value found: {geoApiUriOverride}", Logger.Severity.Information)

            GeoApiBaseUrl = geoApiUriOverride
        End If

        Dim storageApiUriOverride As String

        storageApiUriOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("StorageApiUriOverride", String.Empty)

        If Not String.IsNullOrEmpty(storageApiUriOverride) Then
            Logger.Write($"StorageApiUriOverride registry value found: {storageApiUriOverride}", Logger.Severity.Information)

            StorageApiBaseUrl = storageApiUriOverride
        End If

        Dim usersApiUriOverride As String

        usersApiUriOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("UsersApiUriOverride", String.Empty)

        If Not String.IsNullOrEmpty(usersApiUriOverride) Then
            Logger.Write($"UsersApiUriOverride registry value found: {usersApiUriOverride}", Logger.Severity.Information)

            UsersApiBaseUrl = usersApiUriOverride
        End If

        Dim aadClientIdOverride As String

        aadClientIdOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("AadClientIdOverride", String.Empty)

        If Not String.IsNullOrEmpty(aadClientIdOverride) Then
            Logger.Write($"AadClientIdOverride registry value found: {aadClientIdOverride}", Logger.Severity.Information)

            AadClientId = aadClientIdOverride
        End If

        Dim aadUserImpersonationScopeOverride As String

        aadUserImpersonationScopeOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("AadUserImpersonationScope", String.Empty)

        If Not String.IsNullOrEmpty(aadUserImpersonationScopeOverride) Then
            Logger.Write($"AadUserImpersonationScope registry value found: {aadUserImpersonationScopeOverride}", Logger.Severity.Information)

            AadUserImpersonationScope = aadUserImpersonationScopeOverride
        End If

        ' Unlike the other overrides, the log message for this one omits the value.
        Dim saasApiKeyOverride As String

        saasApiKeyOverride = _velverenRegistryProvider.GetRegistryValueOrDefault("SaaSApiKeyOverride", String.Empty)

        If Not String.IsNullOrEmpty(saasApiKeyOverride) Then
            Logger.Write("SaaSApiKeyOverride registry value found", Logger.Severity.Information)

            CloudApiKey = saasApiKeyOverride
        End If
    End Sub

#Enable Warning BC42105

    ''' <summary>
    ''' Any registry value other than "0" turns a publishing feature off, and a missing value falls
    ''' back to "0". A value of "0" never sets the flag back to False, so an earlier True stays in
    ''' place.
    ''' </summary>
    Private Sub ReadRegistryDisabledFeatures()
        Try
            Dim enableWsusFeatureRegValue As String

            enableWsusFeatureRegValue = _velverenRegistryProvider.GetRegistryValueOrDefault("DisableWsusPublishing", "0")

            ' The comparison is an exact string match. For example, "1", "yes" and "00" all
            ' disable the feature, and only "0" leaves the flag alone.
            If enableWsusFeatureRegValue <> "0" Then
                DisableWsusFeature = True

                Logger.Write("Wsus Publishing is disabled by registry value", Logger.Severity.Debug)
            End If

            Dim enableSccmFeatureRegValue As String

            enableSccmFeatureRegValue = _velverenRegistryProvider.GetRegistryValueOrDefault("DisableSccmPublishing", "0")

            If enableSccmFeatureRegValue <> "0" Then
                DisableSccmFeature = True

                Logger.Write("Sccm Publishing is disabled by registry value", Logger.Severity.Debug)
            End If
        Catch ex As Exception
            Logger.Write($"An error occurred while reading disabled features in registry: {ex.Message}", Logger.Severity.Errors)
        End Try

    End Sub

    Public Sub WriteRegistryDisabledFeatures()
        Try
            ' Each flag is stored as "1" or "0", which ReadRegistryDisabledFeatures reads back to
            ' the same state.
            _velverenRegistryProvider.SetRegistryValue("DisableSccmPublishing", CStr(If(DisableSccmFeature, 1, 0)))
            _velverenRegistryProvider.SetRegistryValue("DisableWsusPublishing", CStr(If(DisableWsusFeature, 1, 0)))
        Catch ex As Exception
            Logger.Write($"An error occurred while setting disabled features in registry: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

#End Region

#Region "Extra"

    ''' <summary>
    ''' Unlike the disabled-feature reads, this both sets and clears the flag: "0" or a missing
    ''' value gives False, and anything else gives True.
    ''' </summary>
    Private Sub ReadRegistryParseMethod()
        Dim useSequentialMethodRegValue As String

        useSequentialMethodRegValue = _velverenRegistryProvider.GetRegistryValueOrDefault("UseSequentialMethod", "0")

        UseSequentialMethod = Not (useSequentialMethodRegValue = "0")
    End Sub

#End Region

#Region "Publishing History CSV Selector"


    Private Sub ReadRegistryPublishingHistoryCsvFilePath()
        ' The current location is passed as the fallback, so a missing registry value leaves
        ' PublishingHistoryCsvFileLocation as it was.
        PublishingHistoryCsvFileLocation = _velverenRegistryProvider.GetRegistryValueOrDefault("PublishingHistoryCSVFolder", PublishingHistoryCsvFileLocation)
    End Sub

    Private Sub WriteRegistryPublishingHistoryCsvFilePath()
        ' Stores the current location under the same value name the read uses, so a later read
        ' returns it.
        _velverenRegistryProvider.SetRegistryValue("PublishingHistoryCSVFolder", PublishingHistoryCsvFileLocation)
    End Sub

#End Region

#Region "Intune"

    ''' <summary>
    ''' Import the given tenants in the current settings instance.
    ''' </summary>
    ''' <param name="settings">CoreSettings instance containing one or more tenants to import.</param>
    ''' <returns>List of valid imported tenants</returns>
    Public Function ImportIntuneTenants(settings As CoreSettings) As List(Of Tenant)
        ' Only tenants added here are returned. Skipped tenants are logged, not returned.
        Dim result As List(Of Tenant)

        result = New List(Of Tenant)

        For Each t As Tenant In settings.IntuneTenants
            ' Tenants whose authentication settings still hold default values are dropped without
            ' a log entry.
            If Not t.AuthenticationSettings.HasDefaultValues Then
                ' The check runs against the list that grows as tenants are imported. If two
                ' incoming tenants share an Id, the second is reported as already listed. Shared
                ' Equals also handles a Nothing Id.
                If IntuneTenants.Any(Function(i) Equals(i.Id, t.Id)) Then
                    Logger.Write($"{t.AuthenticationSettings.FriendlyName} is already listed in the current settings.", 
                                 Logger.Severity.Warning)
                Else
                    ' The secret is cleared on the same tenant object that is then added to
                    ' IntuneTenants and to the result.
                    Logger.Write($"Importing: {t.AuthenticationSettings.FriendlyName}", Logger.Severity.Debug)

                    ' Prevent import of secret
                    t.AuthenticationSettings.ApplicationSecret = String.Empty
                    ' Add to current settings
                    IntuneTenants.Add(t)
                    ' Add to result
                    result.Add(t)
                End If
            End If
        Next

        Return result
    End Function

#End Region

#Region "Settings Parse"

    ''' <summary>
    ''' Applies the schedule element's "method" attribute and its text content, which holds the
    ''' interval or time, to the schedule properties. A missing "method" attribute throws, and the
    ''' outer Catch logs it. An unknown method matches no Case and changes nothing.
    ''' </summary>
    Private Sub SetScheduleFromXml(currentElement As XElement)
        Try
            Select Case currentElement.Attribute("method").Value
                Case "Never" : ScheduleMethod = SyncScheduleType.Never
                Case "Hourly"
                    ScheduleMethod = SyncScheduleType.Hourly
                    ' Int32.TryParse sets interval to 0 when parsing fails, and the clamp then
                    ' lifts it to 4. The result always falls in 4..23. For example, "30" gives 23,
                    ' "2" gives 4, "6" gives 6, and "abc" gives 4.
                    Dim interval As Integer = 4
                    Int32.TryParse(currentElement.Value, interval)
                    HourlyInterval = Math.Max(Math.Min(interval, 23), 4)
                Case "Daily"
                    ScheduleMethod = SyncScheduleType.Daily
                    Dim timeValue As String = currentElement.Value
                    ScheduleTime = GetTime(timeValue)
                Case "Weekly"
                    ScheduleMethod = SyncScheduleType.Weekly
                    Dim timeValue As String = currentElement.Value
                    ' The default day is set before the attribute is read. If "day" is missing or
                    ' bad, Friday stays in place, the error is logged, and the time is still
                    ' applied.
                    ScheduleDay = DayOfWeek.Friday
                    Try
                        ScheduleDay = GetDay(currentElement.Attribute("day").Value)
                    Catch ex As Exception
                        Logger.Write(My.Resources.Err_SetSettingsFromXml & ex.Message, Logger.Severity.Errors)
                    End Try
                    ScheduleTime = GetTime(timeValue)
                Case "Monthly"
                    ScheduleMethod = SyncScheduleType.Monthly
                    Dim timeValue As String = currentElement.Value
                    ' Integer.Parse either succeeds or throws before it assigns anything, so a
                    ' missing or non-numeric "date" leaves 15. A parsed value is used as it
                    ' stands, with no range check.
                    ScheduleDate = 15
                    Try
                        ScheduleDate = Integer.Parse(currentElement.Attribute("date").Value)
                    Catch ex As Exception
                        Logger.Write(My.Resources.Err_SetSettingsFromXml & ex.Message, Logger.Severity.Errors)
                    End Try
                    ScheduleTime = GetTime(timeValue)
                Case "DayOfTheNthWeek"
                    ScheduleMethod = SyncScheduleType.DayOfTheNthWeek
                    Dim timeValue As String = currentElement.Value
                    ScheduleDay = DayOfWeek.Friday
                    ScheduleRank = 1
                    Try
                        ' Day and rank share one Try. If "day" fails, rank stays at 1 and the
                        ' offset attributes are not read.
                        ScheduleDay = GetDay(currentElement.Attribute("day").Value)
                        ScheduleRank = Int32.Parse(currentElement.Attribute("rank").Value)

                        ' Get offset attributes if available (fails if not available)
                        Try
                            ' Missing offset attributes are ignored silently. If "addoffset"
                            ' parses but "offset" fails, AddOffsetDay is updated while OffsetDay
                            ' keeps its previous value.
                            AddOffsetDay = Boolean.Parse(currentElement.Attribute("addoffset").Value)
                            OffsetDay = Int32.Parse(currentElement.Attribute("offset").Value)
                        Catch
                        End Try

                    Catch ex As Exception
                        Logger.Write(My.Resources.Err_SetSettingsFromXml & ex.Message, Logger.Severity.Errors)
                    End Try
                    ScheduleTime = GetTime(timeValue)
                Case "LastWeekDayOfTheMonth"
                    Dim timeValue As String = currentElement.Value
                    ScheduleMethod = SyncScheduleType.LastWeekDayOfTheMonth
                    ' Friday is the fallback here as well, for a missing or invalid "day"
                    ' attribute.
                    ScheduleDay = DayOfWeek.Friday
                    Try
                        ScheduleDay = GetDay(currentElement.Attribute("day").Value)
                    Catch ex As Exception
                        Logger.Write(My.Resources.Err_SetSettingsFromXml & ex.Message, Logger.Severity.Errors)
                    End Try
                    ScheduleTime = GetTime(timeValue)
                Case "LastDayOfTheMonth"
                    ' This method needs only the time. Day, date and rank keep their previous
                    ' values.
                    Dim timeValue As String = currentElement.Value
                    ScheduleMethod = SyncScheduleType.LastDayOfTheMonth
                    ScheduleTime = GetTime(timeValue)
            End Select
        Catch ex As Exception
            ' This catches any failure that the inner Try blocks did not handle. Properties
            ' assigned before the failure keep their new values.
            Logger.Write(My.Resources.Err_SetSettingsFromXml & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetEnableWsusUpdates(currentElement As XElement)
        Try
            ' CBool accepts "True" or "False" in any letter case, and numeric strings, where "0"
            ' is False and any other number is True. Other text throws, the error is logged, and
            ' EnableWsusUpdates keeps its previous value.
            EnableWsusUpdates = CBool(currentElement.Value)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting EnableWsusUpdates: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

#End Region

End Class
