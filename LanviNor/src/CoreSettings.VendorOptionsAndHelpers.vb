' Partial CoreSettings helpers that turn settings XML into objects and back, parse loosely
' formatted strings, and recover lost timestamp server settings. ReadVendorOptions walks a vendor
' element's children and fills a RightClickOptions by element name. WriteXmlFormattedSchedule
' serializes the schedule fields into one Schedule element and relies on GetUsFormattedTime for
' its time text. SetBackTimestampServerUrl loads each XML file in the backup folder as its own
' CoreSettings and copies the timestamp fields from the first one that qualifies, otherwise it
' falls back to defaults. Most helpers log or swallow errors and return a default value instead of
' throwing.
Imports TallaLin.IniFileHandler
Imports TordeNia.Intune
Imports EvriTix
Imports System.Globalization
Imports System.Security.Cryptography.X509Certificates
Imports TallaLin
Imports PelbeFen
Imports System.Xml
Imports System.IO
Imports VellaRix
Imports TordeNia
Imports CylaTra
Imports TallaLin.Sccm

Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

#Region "Constants"
#End Region
#Region "Helper methods"

    ''' <summary>
    ''' Helper function to read vendors offset elements
    ''' </summary>
    ''' <param name="currentElement"></param>
    ''' <returns></returns>
    Private Function ReadVendorOptions(ByRef currentElement As XElement) As RightClickOptions
        ' A fresh object is built on each call, so any setting whose element is absent keeps the
        ' default that RightClickOptions gives it.
        Dim vendorOption As New RightClickOptions()

        ' Only direct children are read and unknown names are ignored. A repeated scalar element
        ' overwrites the earlier value, while a repeated list element appends again through
        ' AddRange.
        For Each element In currentElement.Elements()
            ' Matching uses LocalName, so a namespace prefix on the element does not affect which
            ' case is taken.
            Select Case element.Name.LocalName
                Case "EnableInstallBehavior"
                    ' Convert.ToBoolean accepts "True" or "False" in any letter case and throws
                    ' FormatException otherwise. Nothing here catches that exception, so one
                    ' malformed value aborts the whole read and reaches the caller.
                    vendorOption.EnableInstallBehavior = Convert.ToBoolean(element.Value)
                Case "EstimatedRuntime"
                    ' Convert.ToInt32 throws on non-numeric text or on a value outside the Int32
                    ' range, and the exception reaches the caller.
                    vendorOption.EstimatedRuntime = Convert.ToInt32(element.Value)
                Case "AllowUserInteraction"
                    ' The XML name and the property name differ here, so renaming either side
                    ' breaks the mapping without any error.
                    vendorOption.ConfigMgrAllowUserInteraction = Convert.ToBoolean(element.Value)
                Case "InstallationBehavior"
                    ' Enum.Parse without the ignoreCase flag is case-sensitive and also accepts
                    ' numeric strings, so "1" parses even if no member has that value.
                    vendorOption.AppInstallBehavior = CType([Enum].Parse(GetType(InstallationBehavior), element.Value), InstallationBehavior)
                Case "LogonRequirement"
                    vendorOption.ConfigMgrAppLogonRequirement = CType([Enum].Parse(GetType(Enums.LogonRequirement), element.Value), Enums.LogonRequirement)
                Case "ProgramVisibility"
                    vendorOption.ConfigMgrAppProgramVisibility = CType([Enum].Parse(GetType(Enums.ProgramVisibility), element.Value), Enums.ProgramVisibility)
                Case "RestartBehavior"
                    vendorOption.ConfigMgrAppRestartBehavior = CType([Enum].Parse(GetType(Enums.RestartBehavior), element.Value), Enums.RestartBehavior)
                Case "InheritRestartBehavior"
                    vendorOption.InheritRestartBehavior = Convert.ToBoolean(element.Value)
                Case "InheritInstallationBehavior"
                    vendorOption.InheritInstallationBehavior = Convert.ToBoolean(element.Value)
                Case "InheritLogonRequirement"
                    vendorOption.InheritLogonRequirement = Convert.ToBoolean(element.Value)
                Case "InheritProgramVisibility"
                    vendorOption.InheritProgramVisibility = Convert.ToBoolean(element.Value)
                Case "InheritUserInteraction"
                    vendorOption.InheritUserInteraction = Convert.ToBoolean(element.Value)
                Case "InheritMaxRuntime"
                    vendorOption.InheritMaxRuntime = Convert.ToBoolean(element.Value)
                Case "InheritEstimatedRuntime"
                    vendorOption.InheritEstimatedRuntime = Convert.ToBoolean(element.Value)
                Case "ExcludedFromAutoEnroll"
                    vendorOption.ExcludedFromAutoEnroll = Convert.ToBoolean(element.Value)
                Case "IsDisableSelfUpdaterEnabled"
                    vendorOption.IsDisableSelfUpdaterEnabled = Convert.ToBoolean(element.Value)
                Case "IsDeleteShortCutEnabled"
                    vendorOption.IsDeleteShortCutEnabled = Convert.ToBoolean(element.Value)
                Case "BlockingProcessManagementPolicy"
                    ' The whole element is handed over, not its text, because the policy is read
                    ' from nested content.
                    vendorOption.BlockingProcessManagementPolicy = TordeNia.SearchPattern.GetBlockingProcessManagementPolicy(element, True)
                Case "IsLoggingEnabled"
                    ' Logging settings go into the nested LoggingOptions object, not onto
                    ' vendorOption itself.
                    vendorOption.LoggingOptions.EnableLogging = Convert.ToBoolean(element.Value)
                Case "LoggingFolder"
                    vendorOption.LoggingOptions.LoggingFolder = element.Value
                Case "PrefixInstallLog"
                    vendorOption.LoggingOptions.PrefixInstallLog = Convert.ToBoolean(element.Value)
                Case "VerboseLogging"
                    vendorOption.LoggingOptions.VerboseLogging = Convert.ToBoolean(element.Value)
                Case "FailedInstallLogFolder"
                    vendorOption.LoggingOptions.FailedInstallationsLogsFolder = element.Value
                Case "MaxRuntime"
                    vendorOption.MaxRuntime = Convert.ToInt32(element.Value)
                Case "MetaData"
                    vendorOption.MetaData = Convert.ToBoolean(element.Value)
                Case "SccmFolder"
                    vendorOption.SccmFolder = element.Value
                Case "IntuneAssignments"
                    ' Assignments are appended to the existing Items list instead of replacing it.
                    vendorOption.IntuneAssignments.Items.AddRange(TordeNia.SearchPattern.GetIntuneAssignments(element))
                Case "IntuneCategoryIDs"
                    ' The same GetCategories parser also serves the two SCCM category lists below,
                    ' so all three share one element layout.
                    vendorOption.IntuneCategoryIDs.AddRange(TordeNia.SearchPattern.GetCategories(element))
                Case "IntuneAppEspIDs"
                    vendorOption.IntuneAppEspIDs.AddRange(TordeNia.SearchPattern.GetAppEspIDs(element))
                Case "IntuneRoleScopeTagIDs"
                    vendorOption.IntuneAppRoleScopeTagIds.AddRange(TordeNia.SearchPattern.GetRoleScopeTagIDs(element))
                Case "IntuneNamingConvention"
                    vendorOption.IntuneNamingConvention = element.Value
                Case "SccmAdminCategories"
                    vendorOption.SccmAdminCategories.AddRange(TordeNia.SearchPattern.GetCategories(element))
                Case "SccmUserCategories"
                    vendorOption.SccmUserCategories.AddRange(TordeNia.SearchPattern.GetCategories(element))
                Case "SccmAppUpdateMode"
                    vendorOption.SccmAppUpdateMode = CType([Enum].Parse(GetType(Enums.UpdateMode), element.Value), Enums.UpdateMode)
                Case "EnableSccmAppRetention"
                    vendorOption.EnableSccmAppRetention = Convert.ToBoolean(element.Value)
                Case "AppRetentionRange"
                    ' The XML name AppRetentionRange maps to SccmAppRetentionRange; the property
                    ' carries the Sccm prefix and the element does not.
                    vendorOption.SccmAppRetentionRange = Convert.ToInt32(element.Value)
                Case "RemoveAdminCategoriesFromRetainedApps"
                    vendorOption.SccmAppRetentionRemoveAdminCategories = Convert.ToBoolean(element.Value)
                Case "AppRetentionDeleteDeployments"
                    vendorOption.SccmAppRetentionDeleteDeployments = Convert.ToBoolean(element.Value)
                Case "SccmRoleScopeTagIDs"
                    vendorOption.SccmRoleScopeTagIDs.AddRange(TordeNia.SearchPattern.GetRoleScopeTagIDs(element))
                Case "EnforceIntuneAssignments"
                    vendorOption.EnforceIntuneAssignments = Convert.ToBoolean(element.Value)
            End Select
        Next
        Return vendorOption
    End Function

    ''' <summary>
    ''' helper function to convert string to time short culture-independent
    ''' </summary>
    ''' <param name="time"></param>
    ''' <returns></returns>
    Public Shared Function GetTime(ByRef time As String) As Date
        ' The fixed en-US culture makes stored strings parse the same whatever the machine's
        ' regional settings are.
        Dim format As New CultureInfo("en-US")
        ' Now is captured before parsing and returned on any failure, so null or unparsable input
        ' silently becomes the current date and time.
        Dim res As DateTime = Date.Now
        Try
            ' A time-only string such as "7:30 PM" parses to today's date at 19:30.
            res = Date.Parse(time, format)
        Catch
            ' do nothing and keep return current date and time
        End Try

        Return res
    End Function

    ''' <summary>
    ''' helper function to convert string to day culture-independent
    ''' </summary>
    ''' <param name="day"></param>
    ''' <returns></returns>
    Public Shared Function GetDay(ByRef day As String) As DayOfWeek
        ' Friday is returned whenever the input is null, empty or not a day name.
        Dim result As DayOfWeek = DayOfWeek.Friday
        Try
            ' The caller's variable is overwritten because the parameter is ByRef, e.g. "mONDAY"
            ' becomes "Monday". An empty string makes Substring throw, which the Catch turns into
            ' the Friday default.
            day = day.Substring(0, 1).ToUpper() + day.Substring(1).ToLower()
            ' IsDefined with a string checks member names exactly, so "Mon" or a numeric string
            ' such as "3" is not defined and the default is kept.
            If [Enum].IsDefined(GetType(DayOfWeek), day) Then
                result = CType([Enum].Parse(GetType(DayOfWeek), day), DayOfWeek)
            End If
        Catch
            ' do nothing and keep return the default value
        End Try

        Return result
    End Function

    ''' <summary>
    ''' copies the setting file to a new location
    ''' </summary>
    ''' <param name="sourceFilename"></param>
    ''' <param name="destinationFilename"></param>
    Public Sub CopySettings(ByVal sourceFilename As String, ByVal destinationFilename As String)
        ' Both a missing source and a failed copy are only logged, so the caller cannot tell
        ' whether the copy happened.
        Try
            Dim settingFile As New FileInfo(sourceFilename)
            ' Passing True overwrites an existing destination file.
            settingFile.CopyTo(destinationFilename, True)
            Logger.Write(String.Format("{0} {1}", My.Resources.Resources.Debug_SettingsCopiedTo, destinationFilename), Logger.Severity.Information)
        Catch ex As Exception
            Logger.Write(String.Format("{0} {1}", My.Resources.Resources.Err_CopySettingsFile, ex.Message), Logger.Severity.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' writes the Xml formatted schedule entry
    ''' </summary>
    ''' <param name="writer"></param>
    Private Sub WriteXmlFormattedSchedule(ByRef writer As XmlWriter)
        ' The start element is opened outside the Try so that the WriteEndElement below still
        ' closes it after a failure, which keeps the document well formed.
        writer.WriteStartElement("Schedule")
        Try
            ' A ScheduleMethod value not listed here produces an empty Schedule element with no
            ' method attribute.
            Select Case ScheduleMethod
                Case Enums.SyncScheduleType.Never
                    ' Each case writes its attributes before WriteValue, because XmlWriter rejects
                    ' attributes once element content has been written.
                    writer.WriteAttributeString("method", "Never")
                Case Enums.SyncScheduleType.Daily
                    writer.WriteAttributeString("method", "Daily")
                    writer.WriteValue(GetUsFormattedTime(ScheduleTime))
                Case Enums.SyncScheduleType.Hourly
                    writer.WriteAttributeString("method", "Hourly")
                    ' For Hourly the element text is the interval number, not a time.
                    writer.WriteValue(HourlyInterval.ToString())
                Case Enums.SyncScheduleType.Monthly
                    writer.WriteAttributeString("method", "Monthly")
                    writer.WriteAttributeString("date", ScheduleDate.ToString())
                    ' Monthly adds a date attribute, and the text still holds the time of day.
                    writer.WriteValue(GetUsFormattedTime(ScheduleTime))
                Case Enums.SyncScheduleType.Weekly
                    writer.WriteAttributeString("method", "Weekly")
                    writer.WriteAttributeString("day", ScheduleDay.ToString())
                    writer.WriteValue(GetUsFormattedTime(ScheduleTime))
                Case Enums.SyncScheduleType.DayOfTheNthWeek
                    writer.WriteAttributeString("method", "DayOfTheNthWeek")
                    writer.WriteAttributeString("rank", ScheduleRank.ToString())
                    writer.WriteAttributeString("day", ScheduleDay.ToString())
                    ' DayOfTheNthWeek is the only method that writes rank and the two offset
                    ' attributes, together with day.
                    writer.WriteAttributeString("addoffset", AddOffsetDay.ToString())
                    writer.WriteAttributeString("offset", OffsetDay.ToString())
                    writer.WriteValue(GetUsFormattedTime(ScheduleTime))
                Case Enums.SyncScheduleType.LastWeekDayOfTheMonth
                    writer.WriteAttributeString("method", "LastWeekDayOfTheMonth")
                    writer.WriteAttributeString("day", ScheduleDay.ToString())
                    writer.WriteValue(GetUsFormattedTime(ScheduleTime))
                Case Enums.SyncScheduleType.LastDayOfTheMonth
                    writer.WriteAttributeString("method", "LastDayOfTheMonth")
                    writer.WriteValue(GetUsFormattedTime(ScheduleTime))
            End Select
        Catch ex As Exception
            ' After a logged error the element may be missing attributes or text, but it is still
            ' closed below.
            Logger.Write(My.Resources.Resources.Err_GetXmlFormattedSchedule & ex.Message, Logger.Severity.Errors)
        End Try
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' helper function to get US formatted time
    ''' </summary>
    ''' <param name="time"></param>
    ''' <returns></returns>
    Private Function GetUsFormattedTime(ByRef time As DateTime) As String
        ' The fallback is zero-padded, unlike normal output from the "h:m tt" format.
        Dim result As String = "07:00 AM"
        Try
            ' "h:m tt" leaves hour and minute unpadded, so 19:05 becomes "7:5 PM" and 07:00
            ' becomes "7:0 AM".
            result = time.ToString("h:m tt", CultureInfo.CreateSpecificCulture("en-US"))
        Catch ex As Exception
            Logger.Write(My.Resources.Resources.Err_GetUSFormattedTime & ex.Message, Logger.Severity.Errors)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' helper function to find out the calling class
    ''' </summary>
    ''' <returns></returns>
    Private Function GetCallingClassName() As CallingProcess
        Dim result As String = String.Empty

        Try
            ' Frame 0 is this method, so frame 3 is three calls up the stack. The result depends
            ' on the exact call depth, and adding or removing a wrapper between the caller and
            ' this method changes which class is seen.
            result = (New System.Diagnostics.StackTrace().GetFrame(3).GetMethod().ReflectedType.Name)

            ' The comparison ignores letter case, and any class name other than the two checked
            ' yields Other.
            If String.Compare(result, "FrmSettings", True) = 0 Then
                Return CallingProcess.User
            ElseIf String.Compare(result, "Worker", True) = 0 Then
                Return CallingProcess.[Service]
            End If
        Catch
            ' ignore exception to avoid output to error because of stacktrace write
        End Try
        ' default return
        Return CallingProcess.Other
    End Function

    ''' <summary>
    ''' gets the schedule method name by id
    ''' </summary>
    ''' <param name="scheduleMethod">Schedule methods Id</param>
    ''' <returns></returns>
    Public Shared Function GetScheduleMethodName(ByVal scheduleMethod As Enums.SyncScheduleType) As String
        Dim result As String = String.Empty

        Try
            Select Case scheduleMethod
                Case Enums.SyncScheduleType.Never
                    Return "disabled"
                Case Enums.SyncScheduleType.Daily
                    Return "daily"
                Case Enums.SyncScheduleType.Hourly
                    Return "hourly"
                ' Four different monthly variants all collapse to the single name "monthly".
                Case Enums.SyncScheduleType.Monthly, Enums.SyncScheduleType.DayOfTheNthWeek, Enums.SyncScheduleType.LastWeekDayOfTheMonth, Enums.SyncScheduleType.LastDayOfTheMonth
                    Return "monthly"
                Case Enums.SyncScheduleType.Weekly
                    Return "weekly"
                Case Else
                    Logger.Write(String.Format("Schedule method {0} is unknown and won't be reported.", scheduleMethod), Logger.Severity.Warning)
                    ' An undefined enum value prints as its number, e.g. "42".
                    Return scheduleMethod.ToString()
            End Select
        Catch
            ' do not put this in the output
        End Try
        ' Reached only when an exception skips every Return above, so the result is then an empty
        ' string.
        Return result
    End Function

    ''' <summary>
    ''' Decrypts the password safely.
    ''' </summary>
    ''' <param name="encryptedText"></param>
    ''' <returns>ClearText</returns>
    Private Function DecryptPassword(encryptedText As String) As String
        ' Decryption is fully delegated to _cryptoProvider, and any exception it raises is not
        ' caught here.
        Return _cryptoProvider.Decrypt(encryptedText)
    End Function


    ''' <summary>
    ''' Encrypts the password safely.
    ''' </summary>
    ''' <param name="clearText"></param>
    ''' <returns>EncryptedText</returns>
    Private Function EncryptPassword(clearText As String) As String
        ' Encryption is fully delegated to _cryptoProvider and pairs with DecryptPassword above.
        Return _cryptoProvider.Encrypt(clearText)
    End Function

    ''' <summary>
    ''' Tries to find the last settings file for the timestamp server URL and sets that value
    ''' </summary>
    Private Sub SetBackTimestampServerUrl()
        Try
            Logger.Write("Trying to restore the lost timestamp server URL.", Logger.Severity.Debug)
            ' If the backup folder does not exist, GetFiles throws, and the outer Catch leads to
            ' the defaults at the end.
            Dim backupFolder = New DirectoryInfo(Path.Combine(CylaTra.FileSystem.GetCurrentDirectory(), "backup"))
            Dim backupList = New List(Of SettingFile)()
            For Each backupFile As FileInfo In backupFolder.GetFiles("*.xml")
                Try
                    ' Each file has its own Try, so one bad entry is only logged and does not stop
                    ' the scan.
                    backupList.Add(New SettingFile(backupFile.FullName, backupFile.LastWriteTime))
                Catch ex As Exception
                    Logger.Write(String.Format("Ignoring {0} when trying to set back the timestamp server URL. {1}", backupFile.FullName, ex.Message), Logger.Severity.Debug)
                End Try
            Next
            ' The sort uses SettingFile's own comparison. Its order decides which backup wins,
            ' because the loop below stops at the first match.
            backupList.Sort()

            Logger.Write(String.Format("{0} settings files in the backup folder.", backupList.Count), Logger.Severity.Debug)

            For i As Integer = 0 To backupList.Count - 1
                Try
                    ' Each backup is loaded as a complete CoreSettings. A file that fails to load
                    ' is logged as a warning and skipped.
                    Dim backupSetting As CoreSettings = New CoreSettings(backupList(i).Path)
                    ' A backup qualifies if it uses the default server or holds a non-empty URL,
                    ' and both values are then copied together.
                    If backupSetting.UseDefaultTimestampServer OrElse Not String.IsNullOrEmpty(backupSetting.TimestampServerUrl) Then
                        Logger.Write(String.Format("{0} contains valid timestamp server info", backupList(i).Path), Logger.Severity.Debug)
                        UseDefaultTimestampServer = backupSetting.UseDefaultTimestampServer
                        TimestampServerUrl = backupSetting.TimestampServerUrl
                        ' The flag is set on both exit paths, so callers see a restored value
                        ' either way.
                        _timestampServerUrlRestored = True
                        Return
                    End If
                Catch ex As Exception
                    Logger.Write(String.Format("{0} will be ignored. {1}", backupList.Item(i).Path, ex.Message), Logger.Severity.Warning)
                End Try
            Next
        Catch ex As Exception
            Logger.WriteException("when setting back timestamp server URL", ex, Logger.Severity.Errors, "")
        End Try
        ' Reached when no backup qualified or when the folder scan itself failed.
        Logger.Write("We did not find any suitable settings for the timestamp server URL in the backup folder. We'll use the default values.", Logger.Severity.Warning)
        UseDefaultTimestampServer = True
        TimestampServerUrl = DEFAULT_TIMESTAMP_URL
        _timestampServerUrlRestored = True
    End Sub

#End Region

End Class
