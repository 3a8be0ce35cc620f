' Holds the settings that decide which titles a product rule matches and how a matched update is
' built and run, and moves them to and from an XML SearchPattern element. An instance is filled
' either from XML or by copying fields from a Product. For XML, InitializePatternFromXml walks the
' child elements and hands Intune, self-updater and file-list nodes to the shared Get helpers.
' IsMatch turns the SQL LIKE style Include and Exclude rules into anchored, case-insensitive
' regular expressions through GetRegExpPattern and EscapeCharacters. WriteXmlFormattedPattern
' writes the element back in the shape the reader expects, and anything it leaves out returns to
' the property defaults on reload.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports CyraTia
Imports VellaRix
Imports CydeVex

Public Class SearchPattern

    ''' <summary>
    ''' Seeds one DisplayInfo built for "en" so that index 0 exists; the XML reader replaces that
    ''' slot rather than adding to the list.
    ''' </summary>
    Sub New()
        DisplayInfoCollection.Add(New DisplayInfo("en"))

    End Sub


    ''' <summary>
    ''' Loads the file and treats its first node as the pattern element; if that node is a comment
    ''' or processing instruction, TryCast yields Nothing and initialization fails when it reads the
    ''' vendor attribute.
    ''' </summary>
    Sub New(filename As String)
        DisplayInfoCollection.Add(New DisplayInfo("en"))
        Dim node = TryCast(XDocument.Load(filename).Nodes(0), XElement)
        InitializePatternFromXml(patternNode:= node)

    End Sub

    ''' <summary>
    ''' Seeds the "en" display entry first, because a DisplayInfo child in the XML overwrites index
    ''' 0 instead of appending.
    ''' </summary>
    Sub New(patternNode As XElement)
        DisplayInfoCollection.Add(New DisplayInfo("en"))
        InitializePatternFromXml(patternNode:= patternNode)
    End Sub

    ''' <summary>
    ''' Copies rules, scripts, logging and display settings from a Product. No "en" entry is seeded
    ''' here, so DisplayInfoCollection holds only the product's entries, in its order. Include and
    ''' Exclude go through their setters, so an empty product rule keeps the empty default. MetaData
    ''' is forced to False, and settings a Product does not carry, such as runtimes and transforms,
    ''' keep their defaults.
    ''' </summary>
    Sub New(ByRef product As Product)
        killProcessList = product.KillProcessList
        skipProcessList = product.SkipProcessList
        exclude = product.ExcludeRule
        include = product.IncludeRule
        SqlSearchInclude = product.SqlSearchInclude
        SqlSearchExclude = product.SqlSearchExclude
        Vendor = product.VendorName
        Me.Product = product.Name
        ' Logging on/off and the logging folder come from the product's right-click options, not
        ' from the product's own properties.
        EnableLogging = product.RightClickOptions.IsLoggingEnabled
        LoggingFolder = product.RightClickOptions.LoggingFolder
        LoggingSwitch = product.LoggingSwitch
        MetaData = False
        RecommendedPreScriptPath = product.RecommendedPreScriptPath
        RecommendedPreScriptArgument = product.RecommendedPreScriptArgument
        RecommendedPostScriptPath = product.RecommendedPostScriptPath
        RecommendedPostScriptArgument = product.RecommendedPostScriptArgument
        PackagesOnly = product.PackagesOnly
        RequiredPostScriptPath = product.RequiredPostScriptPath
        RequiredPostScriptArgument = product.RequiredPostScriptArgument
        RequiredPreScriptPath = product.RequiredPreScriptPath
        RequiredPreScriptArgument = product.RequiredPreScriptArgument
        SelfUpdaterActions.AddRange(product.SelfUpdaterActions)
        ShortcutFileName = product.ShortcutFileName
        UseUninstallString = product.UseUninstallString
        DisplayInfoCollection.AddRange(product.DisplayInfoCollection)
        SqlSearchTarget = product.SqlSearchTarget

    End Sub

    Public Property AbortOnPreScriptFail As Boolean = False
    Public Property AdditionalArg As String = String.Empty
    ''' <summary>
    ''' Filled from the AdditionalFiles element's children and written back as File elements; the
    ''' property is read-only, so callers add to the list rather than replace it.
    ''' </summary>
    Public ReadOnly Property AdditionalFiles As New List(Of String)
    Public ReadOnly Property AdditionalFolders As New List(Of String)
    Public Property CabTransformFile As String = String.Empty
    Public Property CustomName As String = String.Empty
    ''' <summary>
    ''' Index 0 is the entry the XML reader overwrites; entries whose IsEmpty is true are skipped on
    ''' write.
    ''' </summary>
    Public Property DisplayInfoCollection As New List(Of DisplayInfo)
    Public Property EstimatedRuntime As Integer = 5
    Public Property ExcludedFromAutoEnroll As Boolean = False

    ''' <summary>
    ''' Only ever holds the initial empty string or a non-empty value, because the setter drops null
    ''' and empty input, so Include never returns Nothing.
    ''' </summary>
    Private _include As Object = String.Empty

    ''' <summary>
    ''' LIKE-style rule used by IsMatch; assigning null or an empty string leaves the current rule
    ''' unchanged, so the rule cannot be reset to empty through this property.
    ''' </summary>
    Public Property Include As String
        Get
            Return _include
        End Get
        Set
            If Not String.IsNullOrEmpty(value) Then _include = value
        End Set
    End Property
    ''' <summary>
    ''' Filled from the IntuneAssignments XML element and written back only when it holds items.
    ''' </summary>
    ReadOnly Property IntuneAssignments As New MobileAppAssignmentCollection

    Public Property IsFeatured As Boolean = False
    Public Property EnableLogging As Boolean = False

    Private _exclude As Object = String.Empty

    ''' <summary>
    ''' Same drop-empty rule as Include; while Exclude stays empty, IsMatch excludes nothing.
    ''' </summary>
    Public Property Exclude As String
        Get
            Return _exclude
        End Get
        Set
            If Not String.IsNullOrEmpty(value) Then _exclude = value
        End Set
    End Property

    Public Property FailedInstallLogFolder As String = String.Empty
    Public Property KillProcessList As String = String.Empty
    ''' <summary>
    ''' Used when the XML has no LoggingFolder element; the writer emits LoggingFolder only while
    ''' EnableLogging is true, so with logging off a custom folder reverts to this value on reload.
    ''' </summary>
    Public Property LoggingFolder As String = "C:\windows\ccm\logs\RallaTixInstallLogs"
    Public Property LoggingSwitch As String = String.Empty
    Public Property MaxRuntime As Integer = 120
    ''' <summary>
    ''' No initializer, so it is False unless XML or the Product constructor sets it; the writer
    ''' always saves it as True or False.
    ''' </summary>
    Public Property MetaData As Boolean
    Public Property SccmFolder As String = String.Empty
    Public Property PackagesOnly As Boolean = False
    Public Property PreCommand As String = String.Empty
    Public Property PreCommandArgument As String = String.Empty
    Public Property PrefixInstallLog As Boolean = False
    Public Property PostCommand As String = String.Empty
    Public Property PostCommandArgument As String = String.Empty
    Public Property Product As String
    Public Property RepublishUpdate As Boolean = False
    Public Property RunPreScriptBeforeSkipOrKill As Boolean = False
    ReadOnly Property SelfUpdaterActions As New List(Of SelfUpdaterAction)
    Public Property SetInstallBehavior As Boolean = False
    Public Property SilentUninstallArg As String = String.Empty
    Public Property ShortcutFileName As String = String.Empty
    Public Property SkipProcessList As String = String.Empty
    Public Property SqlSearchInclude As String = String.Empty
    Public Property SqlSearchExclude As String = String.Empty
    ''' <summary>
    ''' Starts as the enum member whose value is 2; XML supplies it as text that Enum.Parse
    ''' converts.
    ''' </summary>
    Public Property SqlSearchTarget As Product.SQLSearchTargets = 2
    Public Property SupersedesOriginalUpdate As Boolean = False
    Public Property TransformFile As String = String.Empty
    Public Property UseUninstallString As Boolean = False
    Public Property Vendor As String
    Public Property VerboseLogging As Boolean = False


    ''' <summary>
    ''' Recommended scripts count as accepted by default; only a ...Declined element in the XML
    ''' turns this off, and the writer then emits that element instead of the script path.
    ''' </summary>
    Public Property IsRecommendedPreScriptAccepted As Boolean = True
    Public Property RecommendedPreScriptPath As String = String.Empty
    Public Property RecommendedPreScriptArgument As String = String.Empty
    Public Property RecommendedPreScriptSkipOnBadExit As Boolean = True

    Public Property IsRecommendedPostScriptAccepted As Boolean = True
    Public Property RecommendedPostScriptPath As String = String.Empty
    Public Property RecommendedPostScriptArgument As String = String.Empty


    Public Property RequiredPreScriptPath As String = String.Empty
    Public Property RequiredPreScriptArgument As String = String.Empty
    Public Property RequiredPreScriptSkipOnBadExit As Boolean = True

    Public Property RequiredPostScriptPath As String = String.Empty
    Public Property RequiredPostScriptArgument As String = String.Empty


    ''' <summary>
    ''' Answers whether anything beyond a plain install is configured, returning True at the first
    ''' such setting. isMsiFile is only read: with logging enabled, an MSI counts as custom even
    ''' without a LoggingSwitch, while a non-MSI needs one; a transform file counts only for an MSI.
    ''' A recommended script counts only if accepted and given a path, a required one whenever its
    ''' path is set. Example: a non-MSI with EnableLogging True, an empty LoggingSwitch and nothing
    ''' else set returns False.
    ''' </summary>
    Public Function IsCustomUpdate(ByRef isMsiFile As Boolean) As Boolean
        ' SelfUpdaterActions.Count is converted to Boolean, so any non-zero count makes the update
        ' custom.
        If Not String.IsNullOrEmpty(preCommand) OrElse Not String.IsNullOrEmpty(postCommand) OrElse
           Not String.IsNullOrEmpty(KillProcessList) OrElse
           Not String.IsNullOrEmpty(SkipProcessList) OrElse Not String.IsNullOrEmpty(ShortcutFileName) OrElse
           SelfUpdaterActions.Count Then Return True
        If enableLogging AndAlso (isMsiFile OrElse Not String.IsNullOrEmpty(LoggingSwitch)) Then Return True
        If Not String.IsNullOrEmpty(AdditionalArg) Then Return True

        If isRecommendedPreScriptAccepted AndAlso Not String.IsNullOrEmpty(RecommendedPreScriptPath) Then Return True
        If isRecommendedPostScriptAccepted AndAlso Not String.IsNullOrEmpty(RecommendedPostScriptPath) Then Return True
        If Not String.IsNullOrEmpty(RequiredPreScriptPath) OrElse
           Not String.IsNullOrEmpty(RequiredPostScriptPath) Then Return True

        If isMsiFile AndAlso Not String.IsNullOrEmpty(TransformFile) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Both patterns are anchored with ^ and $, so the whole title must match, ignoring case.
    ''' Example: Include "Tool 1.2%" becomes ^Tool 1\.2.*$, which matches "tool 1.2.5 x64" but not
    ''' "My Tool 1.2".
    ''' </summary>
    Public Function IsMatch(ByVal title As String) As Boolean

        ' Both regexes are constructed on every call, so a caller matching many titles pays that
        ' cost for each title.
        Dim includeRegex As New Regex("^" & GetRegExpPattern(Me.Include) & "$", RegexOptions.IgnoreCase)
        Dim excludeRegex As New Regex("^" & GetRegExpPattern(Me.Exclude) & "$", RegexOptions.IgnoreCase)
        includeRegex.IsMatch(title)
        excludeRegex.IsMatch(title)

        ' An empty Exclude would become ^$ and match only an empty title, so the IsNullOrEmpty
        ' test treats it as excluding nothing; otherwise a title that matches Exclude is rejected
        ' even when Include matches.
        Return includeRegex.IsMatch(title) And (String.IsNullOrEmpty(Me.Exclude) OrElse Not excludeRegex.IsMatch(title))
    End Function

    ''' <summary>
    ''' Converts a SQL LIKE style rule to a regex: specials are escaped first, then % becomes .* and
    ''' _ becomes a single-character dot. The order matters, because escaping after the replacement
    ''' would turn the inserted . and * into literals. Example: "App_%" becomes "App..*", which
    ''' matches "AppX" and "AppX 2".
    ''' </summary>
    Public Shared Function GetRegExpPattern(ByVal pattern As String) As String
        Return EscapeCharacters(pattern).Replace("%", ".*").Replace("_", ".")
    End Function

    ''' <summary>
    ''' Prefixes each listed regex special with a backslash, one character at a time; % and _ are
    ''' not in the list, so they remain for GetRegExpPattern to translate. Example: "C++ (x64)"
    ''' becomes "C\+\+ \(x64\)".
    ''' </summary>
    Public Shared Function EscapeCharacters(ByVal pattern As String) As String
        Dim specials() As String = New String() {"^", "$", "(", ")", "<", ">", "[", "{", "|", "*", "?", ".", "+"}

        ' iterate through the specials and escape them with a "\"
        For Each [char] As String In specials
            pattern = pattern.Replace([char], "\" & [char])
        Next
        Return pattern
    End Function

    ''' <summary>
    ''' The vendor and product attributes must exist: a missing one makes Attribute return Nothing,
    ''' and the resulting exception reaches the constructor. Child elements are then applied in
    ''' document order by name. Unknown names are ignored, and a repeated scalar element keeps the
    ''' last value. Repeated list elements (Self-Updater, AdditionalFiles, AdditionalFolders,
    ''' IntuneAssignments) append.
    ''' </summary>
    Private Sub InitializePatternFromXml(ByRef patternNode As XElement)
        Vendor = patternNode.Attribute("vendor").Value
        Product = patternNode.Attribute("product").Value
        Try
            ' The excluded text is converted to Boolean; text that does not convert is swallowed
            ' and the flag stays False.
            If patternNode.Attribute("excluded") IsNot Nothing Then _
                ExcludedFromAutoEnroll = patternNode.Attribute("excluded").Value
        Catch ex As Exception

        End Try

        For Each currentElement In patternNode.Elements
            Select Case currentElement.Name.ToString
                Case "Include"
                    ' Empty Include or Exclude text is ignored by the property setters, which
                    ' leaves the previous rule in place.
                    Include = currentElement.Value
                Case "SqlSearchInclude"
                    SqlSearchInclude = currentElement.Value
                Case "Exclude"
                    Exclude = currentElement.Value
                Case "SqlSearchExclude"
                    SqlSearchExclude = currentElement.Value
                Case "SqlSearchTarget"
                    ' Not wrapped in a Try, so text naming no member of the enum throws out of the
                    ' constructor; Enum.Parse also accepts a numeric string.
                    SqlSearchTarget = DirectCast([Enum].Parse(GetType(Product.SQLSearchTargets), currentElement.Value),
                                                 Product.SQLSearchTargets)
                Case "SilentUninstallArg"
                    SilentUninstallArg = currentElement.Value
                Case "DisplayInfo"
                    ' Overwrites the seeded entry at index 0; several DisplayInfo elements each
                    ' overwrite the same slot, so only the last one remains.
                    DisplayInfoCollection(0) = New DisplayInfo(currentElement)
                Case "MetaData"

                    ' Boolean and Integer properties in this loop take the element text through
                    ' Visual Basic's implicit conversion, so "True", "False" or a number are
                    ' accepted, and other text throws out of the constructor.
                    MetaData = currentElement.Value

                Case "KillProcessList"
                    KillProcessList = currentElement.Value
                Case "SkipProcessList"
                    SkipProcessList = currentElement.Value
                Case "PreCommand"
                    PreCommand = currentElement.Value
                    ' RunBeforeSkipOrKill is optional; when it is absent, Attribute returns
                    ' Nothing, the access throws, and the catch leaves the flag at its current
                    ' value.
                    Try
                        RunPreScriptBeforeSkipOrKill =
                            currentElement.Attribute("RunBeforeSkipOrKill").Value
                    Catch ex As Exception

                    End Try
                Case "PreCommandArg"
                    PreCommandArgument = currentElement.Value
                Case "PostCommand"
                    PostCommand = currentElement.Value
                Case "PostCommandArg"
                    PostCommandArgument = currentElement.Value
                Case "ShortcutFileName"
                    ShortcutFileName = currentElement.Value
                Case "Self-Updater"
                    ' Problems inside individual self-updater actions are logged and skipped by
                    ' GetSelfUpdaterActions, so one bad action does not stop the rest.
                    SelfUpdaterActions.AddRange(GetSelfUpdaterActions(currentElement))
                Case "AbortOnPreScriptFail"
                    AbortOnPreScriptFail = currentElement.Value
                Case "EnableLogging"
                    EnableLogging = currentElement.Value
                    ' Expects prefixInstallLog whenever EnableLogging carries attributes, as the
                    ' writer emits it; Boolean.Parse accepts only true or false text, in any case.
                    If currentElement.HasAttributes Then _
                        PrefixInstallLog = Boolean.Parse(currentElement.Attribute("prefixInstallLog").Value)
                Case "VerboseLogging"
                    VerboseLogging = currentElement.Value
                Case "LoggingFolder"
                    LoggingFolder = currentElement.Value
                Case "LoggingSwitch"
                    LoggingSwitch = currentElement.Value
                Case "FailedInstallLogFolder"
                    FailedInstallLogFolder = currentElement.Value
                Case "RepublishRequested"
                    RepublishUpdate = currentElement.Value
                    ' Same pattern for Supersedes, which the writer always adds to
                    ' RepublishRequested.
                    If currentElement.HasAttributes Then _
                        SupersedesOriginalUpdate = Boolean.Parse(currentElement.Attribute("Supersedes").Value)
                Case "AdditionalArg"
                    AdditionalArg = currentElement.Value
                Case "TransformFile"
                    TransformFile = currentElement.Value
                    ' The writer adds CabFile only when CabTransformFile is set, so an element
                    ' without attributes leaves CabTransformFile empty.
                    If currentElement.HasAttributes Then _
                        CabTransformFile = currentElement.Attribute("CabFile").Value
                Case "RecommendedPreScriptPath"
                    RecommendedPreScriptPath = currentElement.Value
                    ' Giving a path re-accepts the script, so a Declined element takes effect only
                    ' when it follows the path or the path is absent; the writer never emits both.
                    IsRecommendedPreScriptAccepted = True
                Case "RecommendedPreScriptAbortOnFail"
                    ' The AbortOnFail element feeds the SkipOnBadExit property, and the writer
                    ' uses the same pairing, so the value keeps its meaning across a save and
                    ' reload.
                    RecommendedPreScriptSkipOnBadExit = currentElement.Value
                Case "RecommendedPreScriptArgument"
                    RecommendedPreScriptArgument = currentElement.Value
                Case "RecommendedPreScriptDeclined"
                    IsRecommendedPreScriptAccepted = False
                Case "RecommendedPostScriptPath"
                    RecommendedPostScriptPath = currentElement.Value
                    IsRecommendedPostScriptAccepted = True
                Case "RecommendedPostScriptArgument"
                    RecommendedPostScriptArgument = currentElement.Value
                Case "RecommendedPostScriptDeclined"
                    IsRecommendedPostScriptAccepted = False
                Case "RequiredPreScriptPath"
                    RequiredPreScriptPath = currentElement.Value
                Case "RequiredPreScriptAbortOnFail"
                    RequiredPreScriptSkipOnBadExit = currentElement.Value
                Case "RequiredPreScriptArgument"
                    RequiredPreScriptArgument = currentElement.Value
                Case "RequiredPostScriptPath"
                    RequiredPostScriptPath = currentElement.Value
                Case "RequiredPostScriptArgument"
                    RequiredPostScriptArgument = currentElement.Value

                Case "AdditionalFiles"
                    AdditionalFiles.AddRange(GetAdditionalFileSystemItems(currentElement))
                Case "AdditionalFolders"
                    AdditionalFolders.AddRange(GetAdditionalFileSystemItems(currentElement))
                Case "MaxRuntime"
                    MaxRuntime = currentElement.Value
                Case "EstimatedRuntime"
                    EstimatedRuntime = currentElement.Value
                Case "SetInstallBehavior"
                    SetInstallBehavior = currentElement.Value
                Case "UseUninstallString"
                    ' Presence alone sets the flag; the element's text is ignored, matching the
                    ' empty element the writer emits.
                    UseUninstallString = True
                Case "CustomName"
                    CustomName = currentElement.Value
                Case "SccmFolder"
                    SccmFolder = currentElement.Value
                Case "IntuneAssignments"
                    ' Assignments that fail to parse are logged and skipped inside
                    ' GetIntuneAssgnments, so the remaining assignments still load.
                    IntuneAssignments.Items.AddRange(GetIntuneAssgnments(currentElement))
                Case "IsFeatured"
                    IsFeatured = currentElement.Value
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Collects the text of every child element whatever its name, so the same reader serves both
    ''' File and Folder children. On an exception it logs and returns whatever it has gathered so
    ''' far.
    ''' </summary>
    Private Function GetAdditionalFileSystemItems(ByVal parentElement As XElement)
        Dim fileSystemItems As New List(Of String)
        Try
            For Each additionalItem As XElement In parentElement.Elements()
                If additionalItem IsNot Nothing Then
                    fileSystemItems.Add(additionalItem.Value)
                End If
            Next
        Catch ex As Exception
            Logger.Write(String.Format("{0} {1} {2}", My.Resources.Err_SetSettingsFromXml, ex.TargetSite, ex.Message), Logger.Severity.Errors)
        End Try
        Return fileSystemItems
    End Function

    ''' <summary>
    ''' Reads only IntuneAssignment children and ignores other names. Each assignment is parsed in
    ''' its own Try, so a missing or invalid required attribute drops just that assignment and logs
    ''' the message.
    ''' </summary>
    Friend Shared Function GetIntuneAssgnments(currentElement As XElement) As List(Of MobileAppAssignment)
        Dim assignmentList As New List(Of MobileAppAssignment)
        For Each elem As XElement In currentElement.Elements()
            If elem.Name = "IntuneAssignment" Then
                Try
                    assignmentList.Add(GetIntuneAssignment(elem))
                Catch ex As Exception
                    Logger.Write($"An error occurred while reading an IntuneAssignment node: {ex.Message}", Logger.Severity.Errors)
                End Try
            End If
        Next
        Return assignmentList

    End Function

    ''' <summary>
    ''' The Intent attribute is required and parsed as an enum; a missing or unknown value throws to
    ''' GetIntuneAssgnments. Target and Settings children are optional. Without them, those members
    ''' stay as the MobileAppAssignment constructor leaves them, and other child names are ignored.
    ''' </summary>
    Private Shared Function GetIntuneAssignment(assignmentElement As XElement) As MobileAppAssignment
        Dim intuneAssignment As New MobileAppAssignment
        intuneAssignment.intent = [Enum].Parse(GetType(MobileAppAssignment.installIntent), assignmentElement.Attribute("Intent").Value)
        For Each elem As XElement In assignmentElement.Elements
            Select Case elem.Name.ToString
                Case "Target"
                    intuneAssignment.target = GetAssignmentTarget(targetElement:=elem)
                Case "Settings"
                    intuneAssignment.settings = GetAssignmentSettings(settingsElement:=elem)

            End Select
        Next

        Return intuneAssignment
    End Function

    ''' <summary>
    ''' Type is required. After parsing, a stored 2 becomes 3 and a stored 0 becomes 1, and the
    ''' writer later saves the mapped value. GroupId is optional: a missing attribute throws inside
    ''' the Try, groupId stays unset, and the writer omits it while it is Nothing.
    ''' </summary>
    Private Shared Function GetAssignmentTarget(targetElement As XElement) As deviceAndAppManagementAssignmentTarget
        Dim assignmentTarget As New deviceAndAppManagementAssignmentTarget
        assignmentTarget.TargetType = [Enum].Parse(GetType(deviceAndAppManagementAssignmentTarget.GroupType), targetElement.Attribute("Type").Value)
        If assignmentTarget.TargetType = 2 Then assignmentTarget.TargetType = 3 'Devices are now CDevice
        'the UI had simplified this to All Devices which has a numerical value of 1.
        If assignmentTarget.TargetType = 0 Then assignmentTarget.TargetType = 1

        Try
            assignmentTarget.groupId = targetElement.Attribute("GroupId").Value
        Catch ex As Exception

        End Try
        Return assignmentTarget
    End Function

    ''' <summary>
    ''' Notifications is required. RestartSettings is built only when GracePeriod converts to an
    ''' integer. InstallSettings needs UseLocalTime outside any Try, so a missing or non-Boolean
    ''' value throws up to GetIntuneAssgnments and drops the whole assignment.
    ''' </summary>
    Private Shared Function GetAssignmentSettings(settingsElement As XElement) As mobileAppAssignmentSettings
        Dim mobileAppAssignmentSettings As New mobileAppAssignmentSettings
        mobileAppAssignmentSettings.notifications = [Enum].Parse(GetType(mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification), settingsElement.Attribute("Notifications").Value)
        For Each elem In settingsElement.Elements
            Select Case elem.Name.ToString
                Case "RestartSettings"
                    'gracePeriod is the only mandatory restart property-countdown and snooze are optional. If this fails, we can skip it.
                    Try
                        Dim gracePeriod As Integer = elem.Attribute("GracePeriod").Value
                        mobileAppAssignmentSettings.restartSettings = New mobileAppAssignmentSettingsRestartSettings
                        mobileAppAssignmentSettings.restartSettings.gracePeriodInMinutes = gracePeriod
                        Try
                            mobileAppAssignmentSettings.restartSettings.countdownDisplayBeforeRestartInMinutes = elem.Attribute("Countdown").Value
                        Catch ex As Exception

                        End Try
                        Try
                            mobileAppAssignmentSettings.restartSettings.restartNotificationSnoozeDurationInMinutes = elem.Attribute("Snooze").Value
                        Catch ex As Exception

                        End Try
                    Catch ex As Exception
                        ' Reached only when GracePeriod is missing or not an integer, before
                        ' restartSettings is created, so the restart block is left unset.
                        Continue For
                    End Try
                Case "InstallSettings"
                    Dim utcTime As Boolean = elem.Attribute("UseLocalTime").Value


                    mobileAppAssignmentSettings.installTimeSettings = New mobileAppAssignmentSettingsInstallTimeSettings
                    mobileAppAssignmentSettings.installTimeSettings.useLocalTime = utcTime

                    Try
                        ' StartDateOffset and StartTimeOffset share one Try: if the offset
                        ' converts but the time does not, the offset stays set without a time; if
                        ' the offset fails, neither is set.
                        mobileAppAssignmentSettings.installTimeSettings.startDateOffset = Convert.ToInt32(elem.Attribute("StartDateOffset").Value)
                        ' ToUniversalTime treats text without a zone as local time, so the stored
                        ' value is UTC either way.
                        mobileAppAssignmentSettings.installTimeSettings.startTimeOffset = Convert.ToDateTime(elem.Attribute("StartTimeOffset").Value).ToUniversalTime
                    Catch ex As Exception

                    End Try
                    Try
                        'If the deadline exists in the XML, we know the admin picked those times. In that event, just use them.
                        'Convert the date to new UTC time from local time
                        mobileAppAssignmentSettings.installTimeSettings.deadlineDateOffset = Convert.ToInt32(elem.Attribute("DeadlineDateOffset").Value)
                        mobileAppAssignmentSettings.installTimeSettings.deadlineTimeOffset = Convert.ToDateTime(elem.Attribute("DeadlineTimeOffset").Value).ToUniversalTime
                    Catch ex As Exception
                    End Try

                    ' A StartDate or Deadline later than now replaces the offsets read above. The
                    ' day offset is the rounded whole-day distance: a start 2.6 days ahead gives
                    ' CInt(2.6) = 3, and 2.5 gives 2 because CInt rounds halves to even. When the
                    ' date is not later, the absolute value is still stored but the offsets stay
                    ' as read.
                    Dim currentDateTime = DateTime.Now
                    Try
                        mobileAppAssignmentSettings.installTimeSettings.startDateTime = Convert.ToDateTime(elem.Attribute("StartDate").Value).ToUniversalTime
                        If mobileAppAssignmentSettings.installTimeSettings.startDateTime > currentDateTime Then
                            mobileAppAssignmentSettings.installTimeSettings.startDateOffset = CInt(mobileAppAssignmentSettings.installTimeSettings.startDateTime.Value.Subtract(currentDateTime).TotalDays)
                            ' The time offset receives the full absolute UTC date and time.
                            ' WriteIntuneAssignments saves only the offsets, so StartDate itself
                            ' is not written back.
                            mobileAppAssignmentSettings.installTimeSettings.startTimeOffset = mobileAppAssignmentSettings.installTimeSettings.startDateTime
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        ' Deadline follows the same rules as StartDate, filling the deadline
                        ' offsets.
                        mobileAppAssignmentSettings.installTimeSettings.deadlineDateTime = Convert.ToDateTime(elem.Attribute("Deadline").Value).ToUniversalTime
                        If mobileAppAssignmentSettings.installTimeSettings.deadlineDateTime > currentDateTime Then
                            mobileAppAssignmentSettings.installTimeSettings.deadlineDateOffset = CInt(mobileAppAssignmentSettings.installTimeSettings.deadlineDateTime.Value.Subtract(currentDateTime).TotalDays)
                            mobileAppAssignmentSettings.installTimeSettings.deadlineTimeOffset = mobileAppAssignmentSettings.installTimeSettings.deadlineDateTime
                        End If
                    Catch ex As Exception

                    End Try

            End Select
        Next
        Return mobileAppAssignmentSettings
    End Function

    ''' <summary>
    ''' Get the value of the self update action
    ''' </summary>
    ''' <param name="currentElement">The SelfUpdateAction element in the XML file</param>
    Public Shared Function GetSelfUpdaterActions(ByRef currentElement As XElement) _
        As List(Of SelfUpdaterAction)
        ' Builds one action per recognised child: Registry, Service or Task. Each child has its
        ' own Try, so a missing attribute or bad value logs the error and skips only that child;
        ' an unrecognised name logs a warning. Actions keep document order.
        Dim actions As New List(Of SelfUpdaterAction)
        For Each childElement As XElement In currentElement.Elements()
            Try
                Dim updaterAction As SelfUpdaterAction = Nothing
                Select Case childElement.Name.ToString
                    ' Registry needs the Action, Key, Value and WOW6432Node attributes, plus Type
                    ' when Action is Update; the element text is passed as a separate constructor
                    ' argument.
                    Case "Registry"

                        Dim action = childElement.Attribute("Action")
                        Dim actionValue = action.Value


                        Dim keyAttribute = childElement.Attribute("Key")
                        Dim keyAttributeValue = keyAttribute.Value

                        Dim keyValueNode = childElement.Attribute("Value")
                        Dim keyValue = keyValueNode.Value

                        Dim keyXmlValue = childElement.Value
                        Dim is3264 = childElement.Attribute("WOW6432Node")
                        ' The WOW6432Node text is converted to Boolean here, so "1" or "True" is
                        ' accepted and other text throws into the catch.
                        Dim is3264Value As Boolean = is3264.Value
                        ' Type is read only for Update actions; any other action passes the empty
                        ' string.
                        Dim keyDwordValue As String = If(childElement.Attribute("Action").Value = "Update",
                                                         childElement.Attribute("Type").Value, String.Empty)


                        Dim tmp As New RegistryAction(actionValue, keyAttributeValue, keyValue, keyXmlValue, is3264Value,
                                                      keyDwordValue)
                        ' Writing the values back rewrites the caller's element: the WOW6432Node
                        ' attribute is reset from the Boolean, so "1" becomes "True", while the
                        ' other values are put back as they were read.
                        is3264.Value = is3264Value

                        childElement.Value = keyXmlValue
                        keyValueNode.Value = keyValue

                        keyAttribute.Value = keyAttributeValue

                        action.Value = actionValue

                        updaterAction = tmp
                    Case "Service"

                        Dim action = childElement.Attribute("Action")
                        Dim actionValue = action.Value

                        Dim serviceName = childElement.Value


                        ' Service and Task take the Action attribute and use the element text as
                        ' the name; both values are put back on the element unchanged after
                        ' construction.
                        Dim tmp As New ServiceAction(actionValue, serviceName)
                        childElement.Value = serviceName
                        action.Value = actionValue



                        updaterAction = tmp

                    Case "Task"

                        Dim action = childElement.Attribute("Action")
                        Dim actionValue = action.Value

                        Dim taskName = childElement.Value


                        Dim tmp As New TaskAction(actionValue, taskName)
                        childElement.Value = taskName
                        action.Value = actionValue


                        updaterAction = tmp
                    Case Else
                        ' An unknown name leaves updaterAction as Nothing, so no action is added
                        ' for it.
                        Logger.Write(String.Format("{0} {1}", My.Resources.Warning_UnknownSelfUpdaterAction,
                                                   childElement.Name), Logger.Severity.Warning)
                End Select
                If Not updaterAction Is Nothing Then actions.Add(updaterAction)
            Catch ex As Exception
                Logger.Write(String.Format("{0} {1} {2}", My.Resources.Err_SetSettingsFromXml, ex.TargetSite, ex.Message), Logger.Severity.Errors)
            End Try

        Next
        Return actions
    End Function


    ''' <summary>
    ''' Writes one SearchPattern element with vendor and product attributes. When
    ''' ExcludedFromAutoEnroll is set, only the excluded attribute and CustomName follow, so every
    ''' other setting is left out of the saved form and returns to its default on reload. Otherwise
    ''' the children are written in a fixed order, and most optional values are emitted only when
    ''' they are non-empty or enabled.
    ''' </summary>
    Public Sub WriteXmlFormattedPattern(ByRef writer As XmlWriter)
        writer.WriteStartElement("SearchPattern")
        writer.WriteAttributeString("vendor", Vendor)
        writer.WriteAttributeString("product", Product)
        If ExcludedFromAutoEnroll Then writer.WriteAttributeString("excluded", ExcludedFromAutoEnroll.ToString)
        If Not String.IsNullOrEmpty(CustomName) Then writer.WriteElementString("CustomName", CustomName)
        If Not ExcludedFromAutoEnroll Then
            ' Include and Exclude are always written, even when empty; the reader's setters ignore
            ' empty text, which leaves the same empty default.
            writer.WriteElementString("Include", Include)
            writer.WriteElementString("SqlSearchInclude", SqlSearchInclude)

            writer.WriteElementString("Exclude", Exclude)
            writer.WriteElementString("SqlSearchExclude", SqlSearchExclude)
            If Not String.IsNullOrEmpty(SilentUninstallArg) Then _
                writer.WriteElementString("SilentUninstallArg", SilentUninstallArg)


            ' An empty element is enough, because the reader checks only for presence.
            If UseUninstallString Then writer.WriteElementString("UseUninstallString", String.Empty)

            ' ReSharper disable once PossibleNullReferenceException
            For Each info As DisplayInfo In DisplayInfoCollection
                If info.IsEmpty Then Continue For
                info.WriteXmlFormattedObject(writer)
            Next

            ' MetaData is written on every save, as True or False, unlike most flags here.
            writer.WriteElementString("MetaData", MetaData.ToString)
            If Not String.IsNullOrEmpty(AdditionalArg) Then _
                writer.WriteElementString("AdditionalArg", AdditionalArg)

            ' Accepted with a path writes the path, the abort flag and any argument; accepted
            ' without a path writes nothing; declined writes only the Declined marker, so the path
            ' and argument are not saved.
            If IsRecommendedPreScriptAccepted Then
                If Not String.IsNullOrEmpty(RecommendedPreScriptPath) Then
                    writer.WriteElementString("RecommendedPreScriptPath", RecommendedPreScriptPath)
                    writer.WriteElementString("RecommendedPreScriptAbortOnFail",
                                              RecommendedPreScriptSkipOnBadExit.ToString)
                    If Not String.IsNullOrEmpty(RecommendedPreScriptArgument) Then _
                        writer.WriteElementString("RecommendedPreScriptArgument", RecommendedPreScriptArgument)

                End If
            Else
                writer.WriteStartElement("RecommendedPreScriptDeclined")
                writer.WriteEndElement()
            End If

            If Not String.IsNullOrEmpty(RequiredPreScriptPath) Then
                writer.WriteElementString("RequiredPreScriptPath", RequiredPreScriptPath)
                writer.WriteElementString("RequiredPreScriptAbortOnFail",
                                          RequiredPreScriptSkipOnBadExit.ToString)
                If Not String.IsNullOrEmpty(RequiredPreScriptArgument) Then _
                    writer.WriteElementString("RequiredPreScriptArgument", RequiredPreScriptArgument)
            End If

            ' PreCommand uses WriteStartElement so the optional RunBeforeSkipOrKill attribute can
            ' precede its text; AbortOnPreScriptFail is saved only alongside a PreCommand.
            If Not String.IsNullOrEmpty(PreCommand) Then
                writer.WriteStartElement("PreCommand")
                If RunPreScriptBeforeSkipOrKill Then writer.WriteAttributeString("RunBeforeSkipOrKill", RunPreScriptBeforeSkipOrKill.ToString)
                writer.WriteValue(PreCommand)
                writer.WriteEndElement()
                writer.WriteElementString("AbortOnPreScriptFail", AbortOnPreScriptFail.ToString)
                If Not String.IsNullOrEmpty(PreCommandArgument) Then _
                    writer.WriteElementString("PreCommandArg", PreCommandArgument)
            End If

            If IsRecommendedPostScriptAccepted Then
                If Not String.IsNullOrEmpty(RecommendedPostScriptPath) Then
                    writer.WriteElementString("RecommendedPostScriptPath", RecommendedPostScriptPath)
                    If Not String.IsNullOrEmpty(RecommendedPostScriptArgument) Then _
                        writer.WriteElementString("RecommendedPostScriptArgument", RecommendedPostScriptArgument)
                End If
            Else
                writer.WriteStartElement("RecommendedPostScriptDeclined")
                writer.WriteEndElement()
            End If

            If Not String.IsNullOrEmpty(RequiredPostScriptPath) Then
                writer.WriteElementString("RequiredPostScriptPath", RequiredPostScriptPath)
                If Not String.IsNullOrEmpty(RequiredPostScriptArgument) Then _
                    writer.WriteElementString("RequiredPostScriptArgument", RequiredPostScriptArgument)
            End If
            If Not String.IsNullOrEmpty(PostCommand) Then
                ' ReSharper disable PossibleNullReferenceException
                writer.WriteElementString("PostCommand", PostCommand)
                If Not String.IsNullOrEmpty(PostCommandArgument) Then _
                    writer.WriteElementString("PostCommandArg", PostCommandArgument)
            End If
            If Not String.IsNullOrEmpty(SkipProcessList) _
                Then writer.WriteElementString("SkipProcessList", SkipProcessList)

            If Not String.IsNullOrEmpty(KillProcessList) _
                Then writer.WriteElementString("KillProcessList", KillProcessList)
            If Not String.IsNullOrEmpty(ShortcutFileName) Then _
                writer.WriteElementString("ShortcutFileName", ShortcutFileName)
            ' Count converts to Boolean, so the Self-Updater wrapper appears only when at least
            ' one action exists, and each action writes its own child element.
            If SelfUpdaterActions.Count Then
                writer.WriteStartElement("Self-Updater")
                For Each updaterAction As SelfUpdaterAction In SelfUpdaterActions
                    ' ReSharper disable once PossibleNullReferenceException
                    updaterAction.WriteXmlFormattedAction(writer)
                Next
                ' ReSharper restore PossibleNullReferenceException
                writer.WriteEndElement()
            End If

            ' The logging folder, switch, verbosity and failed-install folder are saved only while
            ' logging is enabled, so with logging off they are lost on reload. EnableLogging uses
            ' WriteStartElement so that prefixInstallLog can be added as an attribute.
            If EnableLogging Then
                writer.WriteStartElement("EnableLogging")
                If PrefixInstallLog Then writer.WriteAttributeString("prefixInstallLog", "True")
                writer.WriteValue("True")
                writer.WriteEndElement()
                If VerboseLogging Then _
                    writer.WriteElementString("VerboseLogging", "True")
                writer.WriteElementString("LoggingFolder", LoggingFolder)
                If Not String.IsNullOrEmpty(LoggingSwitch) _
                    Then writer.WriteElementString("LoggingSwitch", LoggingSwitch)
                If Not String.IsNullOrEmpty(FailedInstallLogFolder) _
                    Then writer.WriteElementString("FailedInstallLogFolder", FailedInstallLogFolder)
            End If
            ' Supersedes is always added here, which the reader's HasAttributes check depends on.
            If RepublishUpdate Then
                writer.WriteStartElement("RepublishRequested")
                writer.WriteAttributeString("Supersedes", SupersedesOriginalUpdate.ToString)
                writer.WriteValue(RepublishUpdate)
                writer.WriteEndElement()
            End If
            If Not String.IsNullOrEmpty(TransformFile) Then
                writer.WriteStartElement("TransformFile")
                If Not String.IsNullOrEmpty(CabTransformFile) _
                    Then writer.WriteAttributeString("CabFile", CabTransformFile)

                writer.WriteValue(TransformFile)
                writer.WriteEndElement()
            End If
            ' The File and Folder child names are fixed here, while the reader accepts any child
            ' name.
            If AdditionalFiles.Count > 0 Then
                writer.WriteStartElement("AdditionalFiles")
                For Each additionalFile As String In AdditionalFiles
                    writer.WriteElementString("File", additionalFile)

                Next
                writer.WriteEndElement()
            End If
            If AdditionalFolders.Count > 0 Then
                writer.WriteStartElement("AdditionalFolders")
                For Each additionalFolder As String In AdditionalFolders
                    writer.WriteElementString("Folder", additionalFolder)
                Next
                writer.WriteEndElement()
            End If
            'WriteElementString writes an end element by default
            writer.WriteElementString("EstimatedRuntime", EstimatedRuntime.ToString)
            ' EstimatedRuntime, MaxRuntime and SetInstallBehavior are written on every save, so
            ' their values survive a reload even when they equal the defaults.
            writer.WriteElementString("MaxRuntime", MaxRuntime.ToString)

            If Not String.IsNullOrEmpty(SccmFolder) Then _
                 writer.WriteElementString("SccmFolder", SccmFolder)

            'WriteElementString writes an end element by default
            writer.WriteElementString("SetInstallBehavior", SetInstallBehavior.ToString)
            ' Written only when True; on reload a missing element leaves the False default, so the
            ' value comes back the same either way.
            If IsFeatured Then writer.WriteElementString("IsFeatured", IsFeatured.ToString)
            If IntuneAssignments.Items.Count > 0 Then
                WriteIntuneAssignments(writer, IntuneAssignments)
            End If
        End If
        'Write the end node
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes the IntuneAssignments wrapper with one IntuneAssignment per item, in the shape
    ''' GetIntuneAssgnments reads. Enum values are written with ToString, which Enum.Parse accepts
    ''' on reload. Every assignment needs a non-null target, since its TargetType is read
    ''' unconditionally; Settings is optional.
    ''' </summary>
    Friend Shared Sub WriteIntuneAssignments(ByRef writer As XmlWriter, ByRef assignments As MobileAppAssignmentCollection)
        writer.WriteStartElement("IntuneAssignments")
        For Each assignment In assignments.Items
            writer.WriteStartElement("IntuneAssignment")
            writer.WriteAttributeString("Intent", assignment.intent.ToString)
            writer.WriteStartElement("Target")
            writer.WriteAttributeString("Type", assignment.target.TargetType.ToString)
            If assignment.target.groupId IsNot Nothing Then writer.WriteAttributeString("GroupId", assignment.target.groupId.ToString)
            writer.WriteEndElement()
            If assignment.settings IsNot Nothing Then
                writer.WriteStartElement("Settings")
                writer.WriteAttributeString("Notifications", assignment.settings.notifications.ToString)
                If assignment.settings.restartSettings IsNot Nothing Then
                    writer.WriteStartElement("RestartSettings")
                    ' Countdown and Snooze are written only together with a GracePeriod, matching
                    ' the reader, which skips the whole RestartSettings element when GracePeriod
                    ' is missing.
                    If assignment.settings.restartSettings.gracePeriodInMinutes.HasValue Then
                        writer.WriteAttributeString("GracePeriod", assignment.settings.restartSettings.gracePeriodInMinutes.ToString)
                        If assignment.settings.restartSettings.countdownDisplayBeforeRestartInMinutes.HasValue Then
                            writer.WriteAttributeString("Countdown", assignment.settings.restartSettings.countdownDisplayBeforeRestartInMinutes.ToString)
                        End If
                        If assignment.settings.restartSettings.restartNotificationSnoozeDurationInMinutes.HasValue Then
                            writer.WriteAttributeString("Snooze", assignment.settings.restartSettings.restartNotificationSnoozeDurationInMinutes.ToString)
                        End If
                    End If
                    writer.WriteEndElement()
                End If

                If assignment.settings.installTimeSettings IsNot Nothing Then
                    writer.WriteStartElement("InstallSettings")
                    writer.WriteAttributeString("UseLocalTime", assignment.settings.installTimeSettings.useLocalTime.ToString)
                    ' Only the offsets are saved, never the absolute StartDate or Deadline. The
                    ' time uses the u format, which prints the stored value unchanged followed by
                    ' Z, and the reader converts that text back with Convert.ToDateTime and
                    ' ToUniversalTime.
                    If assignment.settings.installTimeSettings.startDateOffset.HasValue Then
                        writer.WriteAttributeString("StartDateOffset", assignment.settings.installTimeSettings.startDateOffset.Value)
                        writer.WriteAttributeString("StartTimeOffset", $"{assignment.settings.installTimeSettings.startTimeOffset.Value:u}")
                    End If
                    If assignment.settings.installTimeSettings.deadlineDateOffset.HasValue Then
                        writer.WriteAttributeString("DeadlineDateOffset", assignment.settings.installTimeSettings.deadlineDateOffset.Value)
                        writer.WriteAttributeString("DeadlineTimeOffset", $"{assignment.settings.installTimeSettings.deadlineTimeOffset.Value:u}")
                    End If
                    writer.WriteEndElement()
                End If
                writer.WriteEndElement()
            End If

            writer.WriteEndElement()
        Next
        writer.WriteEndElement()

    End Sub

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy: the lists and the Intune collection are shared with
    ''' the original, so adding to AdditionalFiles, DisplayInfoCollection, SelfUpdaterActions or
    ''' IntuneAssignments on one shows up on the other. Scalar properties are independent.
    ''' </summary>
    Public Function Copy() As SearchPattern
        Return DirectCast(MemberwiseClone(), SearchPattern)
    End Function

    ''' <summary>
    ''' Joins vendor and product with a colon; for example, Vendor "Alpha" and Product "Beta" give
    ''' "Alpha:Beta".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Vendor}:{Product}"
    End Function

End Class
