' Holds the outcome of one task (its kind, status, failure cause and error text) together with
' details about the update, package or application involved, and turns those details into message
' text. Constructors fill the fields either directly from a title or from a
' SoftwareDistributionPackage through SetInfoFromSdp, which supplies title, version, id, CVE ids,
' info URL, severity and classification. Each TaskKind carries a NotificationTag attribute naming
' its TaskCategory, which the category helpers read back at run time. Callers then fill
' IntuneAssignments and use the formatting methods to get CVE links and per-intent assignment
' summaries in plain text, Markdown-style or HTML. CompareTo orders notifications by kind, status,
' title and product, and Clone copies the assignment entries.
Imports PelbeFen
Imports PelbeFen.Enums
Imports TorriLor
Imports PriraLix.Markdown

Public Class Notification
    Inherits evlaDex.Shared.Models.Model(Of Notification)
    Implements IComparable

#Region "Trim Characters"
    ''' <summary>
    ''' Used with TrimEnd to strip the trailing ", " that every list entry leaves behind, and the
    ''' space that follows a heading.
    ''' </summary>
    Private ReadOnly trimChars As Char() = New Char() {" "c, ","c}
#End Region

#Region "Enums"
    Public Enum Causes
        DownloadFailed
        DigestFailed
        PublicationFailed
        ExpirationFailed
        LocalFileMissing
        CopyScriptRunnerFailed
        CopyScriptFailed
        PackageFileCreationFailed
        PublishInSCCMFailed
        RevisionNotPossible
        UpdateCommandLineinSCCMFailed
        Success
        LowDiskSpace
        WsusCodeCertificateNearExpiration
        WsusCodeCertificateExpired
        Other
        WsusDeviceCountExceedsLimit
        IntuneDeviceCountExceedsLimit
        SccmDeviceCountExceedsLimit
        NetworkIssue
        Paused
        CodeSigningFailed
        Delayed
        ZipValidation
        CopyAppFailed
        PackagePathMismatch
    End Enum

    ''' <summary>
    ''' Every member carries a NotificationTag, and TestNotificationCategory and
    ''' GetNotificationCategoryDescription read its Category, so a new member without a tag gets
    ''' False or an empty description there.
    ''' </summary>
    Public Enum TaskKind

        <NotificationTag(TaskCategory.IntuneApp)>
        AutoEnrolledIntuneApplication

        <NotificationTag(TaskCategory.IntuneUpdate)>
        AutoEnrolledIntuneUpdate

        <NotificationTag(TaskCategory.ConfigMgrApp)>
        AutoEnrolledConfigMgrApplication

        <NotificationTag(TaskCategory.WsusUpdate)>
        AutoEnrolledUpdate

        <NotificationTag(TaskCategory.WsusUpdate)>
        UpdateExpiration

        <NotificationTag(TaskCategory.WsusUpdate)>
        UpdateRevision

        <NotificationTag(TaskCategory.WsusUpdate)>
        UpdateFullPublicationWithLocalContent

        <NotificationTag(TaskCategory.WsusUpdate)>
        UpdateFullPublicationWithOnlineContent

        <NotificationTag(TaskCategory.WsusUpdate)>
        UpdateMetaPublication

        <NotificationTag(TaskCategory.WsusUpdate)>
        UpdatePaused

        <NotificationTag(TaskCategory.ConfigMgrApp)>
        PackageCreationWithLocalContent

        <NotificationTag(TaskCategory.ConfigMgrApp)>
        PackageCreationWithOnlineContent

        <NotificationTag(TaskCategory.ConfigMgrApp)>
        PackageDelayed

        <NotificationTag(TaskCategory.ConfigMgrApp)>
        PackageRevision

        <NotificationTag(TaskCategory.ConfigMgrApp)>
        PackageUpdateWithLocalContent

        <NotificationTag(TaskCategory.ConfigMgrApp)>
        PackageUpdateWithOnlineContent

        <NotificationTag(TaskCategory.ConfigMgrApp)>
        PackagePaused

        <NotificationTag(TaskCategory.IntuneApp)>
        IntuneAppCreationWithOnlineContent

        <NotificationTag(TaskCategory.IntuneApp)>
        IntuneAppCreationWithLocalContent

        <NotificationTag(TaskCategory.IntuneApp)>
        IntuneAppUpdateWithOnlineContent

        <NotificationTag(TaskCategory.IntuneApp)>
        IntuneAppUpdateWithLocalContent

        <NotificationTag(TaskCategory.IntuneApp)>
        IntuneAppPaused

        <NotificationTag(TaskCategory.IntuneUpdate)>
        IntuneUpdateCreationWithOnlineContent

        <NotificationTag(TaskCategory.IntuneUpdate)>
        IntuneUpdateCreationWithLocalContent

        <NotificationTag(TaskCategory.IntuneUpdate)>
        IntuneUpdateUpdateWithOnlineContent

        <NotificationTag(TaskCategory.IntuneUpdate)>
        IntuneUpdateUpdateWithLocalContent

        <NotificationTag(TaskCategory.IntuneUpdate)>
        IntuneUpdatePaused

        <NotificationTag(TaskCategory.Alert)>
        DiskSpaceChecking

        <NotificationTag(TaskCategory.Alert)>
        WsusCertificateChecking

        <NotificationTag(TaskCategory.Alert)>
        LicenseVerification

        <NotificationTag(TaskCategory.Alert)>
        ConflictingSourcePath

        <NotificationTag(TaskCategory.Alert)>
        IntuneAuthenicationMethodNearExpiration

        <NotificationTag(TaskCategory.Alert)>
        IntuneAuthenicationMethodExpired

        ''' <summary>
        ''' Other is tagged Alert rather than TaskCategory.Other; no member shown here is tagged
        ''' TaskCategory.Other.
        ''' </summary>
        <NotificationTag(TaskCategory.Alert)>
        Other
    End Enum

    Public Enum TaskCategory
        <ComponentModel.Description("Alert")>
        Alert

        <ComponentModel.Description("WSUS Update")>
        WsusUpdate

        <ComponentModel.Description("ConfigMgr Application")>
        ConfigMgrApp

        <ComponentModel.Description("Intune Application")>
        IntuneApp

        <ComponentModel.Description("Intune Update")>
        IntuneUpdate

        <ComponentModel.Description("Other")>
        Other
    End Enum

    Public Enum Result
        Success
        Failed
        Warning
    End Enum


    Public Enum ContentSource
        Local
        Online
    End Enum

#End Region

#Region "Structs"
    ''' <summary>
    ''' CompareTo looks only at Intent, so sorting a list of these groups entries by intent in a
    ''' case-insensitive way, which is the grouping the two assignment formatters need to print one
    ''' heading per intent.
    ''' </summary>
    Public Structure IntuneAssignment
        Implements IComparable

        Public _groupName As String
        Public _intent As String
        Public _source As IntuneAssignmentSource
        Public _mode As TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType

        ''' <summary>
        ''' Source defaults to Dynamic (auto-enrolment) and Mode to IncludedGroup when they are omitted.
        ''' </summary>
        Public Sub New(groupName As String, intent As String, Optional source As IntuneAssignmentSource = IntuneAssignmentSource.Dynamic, Optional mode As TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType = TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup)
            Me.GroupName = groupName
            Me.Intent = intent
            Me.Source = source
            Me.Mode = mode
        End Sub
        Public Property Mode As TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType
            Get
                Return _mode
            End Get
            Set(value As TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType)
                _mode = value
            End Set
        End Property

        Public Property GroupName As String
            Get
                Return _groupName
            End Get
            Set(value As String)
                _groupName = value
            End Set
        End Property

        Public Property Intent As String
            Get
                Return _intent
            End Get
            Set(value As String)
                _intent = value
            End Set
        End Property

        Public Property Source As IntuneAssignmentSource
            Get
                Return _source
            End Get
            Set(value As IntuneAssignmentSource)
                _source = value
            End Set
        End Property

        ''' <summary>
        ''' Group name, Source and Mode play no part, so two entries with the same intent compare as
        ''' equal whatever their groups. Any obj that is not an IntuneAssignment makes DirectCast
        ''' throw.
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Dim ia = DirectCast(obj, IntuneAssignment)
            Return String.Compare(Intent, ia.Intent, True)
        End Function

    End Structure
#End Region

#Region "Private Fields"
    ''' <summary>
    ''' Starts as an empty string, so MoreInfoURL reads as empty until a value gets past the
    ''' setter's filter.
    ''' </summary>
    Private _moreInfoUrl As Object = String.Empty

#End Region

#Region "Constructors"


    Public Sub New(taskType As TaskKind)
        Me.TaskType = taskType
    End Sub
    ''' <summary>
    ''' SetInfoFromSdp reads sdp.Title with no null check, so sdp must not be Nothing.
    ''' </summary>
    Public Sub New(taskType As TaskKind, sdp As Microsoft.UpdateServices.Administration.SoftwareDistributionPackage, operationStatus As Result, failCause As Causes, errMsg As String)
        Me.TaskType = taskType
        Cause = failCause
        Status = operationStatus
        ErrorMessage = errMsg
        SetInfoFromSdp(sdp)
    End Sub
    ''' <summary>
    ''' Adds the matching search pattern's product to what the sdp overload fills in. IconUrl is
    ''' copied from the first display info entry only when that entry exists and has a non-empty
    ''' URL, so otherwise it stays empty.
    ''' </summary>
    Public Sub New(taskType As TaskKind, package As TordeNia.Package, operationStatus As Result, failCause As Causes, errMsg As String)
        Me.New(taskType, package.Sdp, operationStatus, failCause, errMsg)
        Product = package.MatchingSearchPattern.Product
        If package.MatchingSearchPattern.DisplayInfoCollection.Any AndAlso
            Not String.IsNullOrEmpty(package.MatchingSearchPattern.DisplayInfoCollection(0).IconURL) Then
            IconUrl = package.MatchingSearchPattern.DisplayInfoCollection(0).IconURL
        End If
    End Sub
    ''' <summary>
    ''' Unlike the failure overload above, this one sets Product only and leaves IconUrl at its
    ''' empty default.
    ''' </summary>
    Public Sub New(taskType As TaskKind, package As TordeNia.Package, operationStatus As Result)
        Me.New(taskType, package.Sdp, operationStatus)
        Product = package.MatchingSearchPattern.Product
    End Sub

    ''' <summary>
    ''' Cause is always Success here, but Status keeps whatever is passed in, so a Warning status
    ''' with a Success cause is possible.
    ''' </summary>
    Public Sub New(taskType As TaskKind, sdp As Microsoft.UpdateServices.Administration.SoftwareDistributionPackage, operationStatus As Result)
        Me.TaskType = taskType
        Cause = Causes.Success
        Status = operationStatus
        ErrorMessage = String.Empty
        SetInfoFromSdp(sdp)
    End Sub
    ''' <summary>
    ''' No sdp is involved, so Version, UpdateId, CVEids, Severity and Classification keep their
    ''' defaults unless a caller sets them.
    ''' </summary>
    Public Sub New(taskType As TaskKind, title As String, operationStatus As Result, failCause As Causes, errMsg As String)
        Me.TaskType = taskType
        Me.Title = title
        Status = operationStatus
        Cause = failCause
        ErrorMessage = errMsg
    End Sub


    Public Sub New(taskType As TaskKind, updateTitle As String, operationStatus As Result)
        Me.TaskType = taskType
        Me.Title = updateTitle
        Status = operationStatus
        Cause = Causes.Success
        ErrorMessage = String.Empty
    End Sub

#End Region

#Region "Properties"
    Public Property Cause As Causes

    Public Property Classification As String = String.Empty

    ''' <summary>
    ''' Read-only, but the list itself can change: SetInfoFromSdp appends to it and never clears it.
    ''' </summary>
    Public ReadOnly Property CVEids As List(Of String) = New List(Of String)

    Public Property ErrorMessage As String = String.Empty

    Public ReadOnly Property IntuneAssignments As List(Of IntuneAssignment) = New List(Of IntuneAssignment)

    ''' <summary>
    ''' The getter returns the Object field, which is converted to String on the way out.
    ''' </summary>
    Public Property MoreInfoURL As String
        Get
            Return _moreInfoUrl
        End Get
        Set(value As String)
            ' Nothing and one fixed homepage address (compared without regard to case) are
            ' ignored, so the earlier value stays in place.
            If value Is Nothing OrElse String.Compare(value, "http://vendor-homepage.example/", True) = 0 Then
                Return
            End If
            _moreInfoUrl = value
        End Set
    End Property


    Public Property Product As String = String.Empty

    Public Property IconUrl As String = String.Empty

    Public Property ResumeDate As Date

    Public Property Severity As String = String.Empty

    Public Property Status As Result

    Public Property Size As Long

    Public Property TaskType As TaskKind

    Public Property TenantFriendlyName As String = String.Empty

    Public Property TenantId As Guid

    Public Property Title As String = String.Empty

    Public Property UpdateId As Guid = Guid.Empty

    Public Property Vendor As String = String.Empty

    Public Property Version As String = String.Empty

    ''' <summary>
    ''' Set to local time when the object is created, not when the task happened, unless a caller
    ''' overwrites it.
    ''' </summary>
    Public Property WhenHappened As Date = DateTime.Now

    Public Property Win32AppId As String = String.Empty

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Looks up the NotificationTag on the current TaskType and compares its Category. Any
    ''' exception during the lookup is swallowed and gives False. Example: TaskType UpdatePaused is
    ''' tagged WsusUpdate, so passing WsusUpdate returns True and passing Alert returns False.
    ''' </summary>
    Public Function TestNotificationCategory(category As TaskCategory) As Boolean
        Dim boolResult = False
        Try
            boolResult = TaskType.GetAttribute(Of NotificationTag).Category = category
        Catch
        End Try
        Return boolResult
    End Function

    ''' <summary>
    ''' Returns whatever GetDescription gives for the tagged category of TaskType, or an empty
    ''' string if the attribute lookup or GetDescription throws.
    ''' </summary>
    Public Function GetNotificationCategoryDescription() As String
        Dim description = String.Empty
        Try
            description = TaskType.GetAttribute(Of NotificationTag).Category.GetDescription()
        Catch
        End Try
        Return description
    End Function

    ''' <summary>
    ''' Swaps a task kind for its counterpart with the other content source across seven
    ''' Local/Online pairs. Each pair shares a NotificationTag category, so the category never
    ''' changes. Kinds outside these pairs, such as UpdateRevision or UpdateMetaPublication, stay as
    ''' they are. Asking for the source the kind already has also leaves it unchanged.
    ''' </summary>
    Public Sub ChangeContentSource(newSource As ContentSource)
        Select Case newSource
            Case ContentSource.Local
                Select Case TaskType
                    Case TaskKind.PackageCreationWithOnlineContent
                        TaskType = TaskKind.PackageCreationWithLocalContent
                    Case TaskKind.UpdateFullPublicationWithOnlineContent
                        TaskType = TaskKind.UpdateFullPublicationWithLocalContent
                    Case TaskKind.IntuneAppCreationWithOnlineContent
                        TaskType = TaskKind.IntuneAppCreationWithLocalContent
                    Case TaskKind.IntuneAppUpdateWithOnlineContent
                        TaskType = TaskKind.IntuneAppUpdateWithLocalContent
                    Case TaskKind.IntuneUpdateCreationWithOnlineContent
                        TaskType = TaskKind.IntuneUpdateCreationWithLocalContent
                    Case TaskKind.IntuneUpdateUpdateWithOnlineContent
                        TaskType = TaskKind.IntuneUpdateUpdateWithLocalContent
                    Case TaskKind.PackageUpdateWithOnlineContent
                        TaskType = TaskKind.PackageUpdateWithLocalContent
                End Select
            Case ContentSource.Online
                Select Case TaskType
                    Case TaskKind.PackageCreationWithLocalContent
                        TaskType = TaskKind.PackageCreationWithOnlineContent
                    Case TaskKind.UpdateFullPublicationWithLocalContent
                        TaskType = TaskKind.UpdateFullPublicationWithOnlineContent
                    Case TaskKind.IntuneAppCreationWithLocalContent
                        TaskType = TaskKind.IntuneAppCreationWithOnlineContent
                    Case TaskKind.IntuneAppUpdateWithLocalContent
                        TaskType = TaskKind.IntuneAppUpdateWithOnlineContent
                    Case TaskKind.IntuneUpdateCreationWithLocalContent
                        TaskType = TaskKind.IntuneUpdateCreationWithOnlineContent
                    Case TaskKind.IntuneUpdateUpdateWithLocalContent
                        TaskType = TaskKind.IntuneUpdateUpdateWithOnlineContent
                    Case TaskKind.PackageUpdateWithLocalContent
                        TaskType = TaskKind.PackageUpdateWithOnlineContent
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Builds a comma-separated list of HTML anchors, one per CVE id, and returns an empty string
    ''' when there are none. Example: ids CVE-1 and CVE-2 give the CVE-1 anchor, then ", ", then the
    ''' CVE-2 anchor. An id whose link throws is skipped.
    ''' </summary>
    Public Function GetCveLink() As String
        Dim cveString As String = String.Empty
        If CVEids Is Nothing OrElse CVEids.Count <= 0 Then Return cveString
        For Each cveid In CVEids
            Try
                cveString &= $"{GetCveLink(cveid)}, "
            Catch

            End Try
        Next cveid
        ' Each entry ends with ", ", so only the final separator is removed here.
        If cveString.EndsWith(", ") Then
            cveString = cveString.Substring(0, cveString.Length - ", ".Length)
        End If
        Return cveString
    End Function

    ''' <summary>
    ''' Uses the id both as the record query value on the public CVE site and as the visible link
    ''' text.
    ''' </summary>
    Public Shared Function GetCveLink(cveId As String) As String
        Return $"<a href=""https://www.cve.org/CVERecord?id={cveId}"">{cveId}</a>"
    End Function

    ''' <summary>
    ''' Uses the same loop as GetCveLink, but each entry is written as a space, the text of the
    ''' MarkdownLink and a comma. How that text looks depends on MarkdownLink and the converter
    ''' passed in.
    ''' </summary>
    Public Function GetCveMarkdownLink(converter As IMarkdownConverter) As String
        Dim cveString As String = String.Empty
        If CVEids Is Nothing OrElse CVEids.Count <= 0 Then Return cveString
        For Each cveid In CVEids
            Try
                Dim cveLink = New MarkdownLink(cveid, $"https://www.cve.org/CVERecord?id={cveid}", converter)
                cveString &= $" {cveLink},"
            Catch

            End Try
        Next cveid
        ' TrimEnd drops only the last comma, so the leading space stays. Example: two ids give "
        ' [link1], [link2]" when each link renders as shown.
        If cveString.EndsWith(",") Then
            cveString = cveString.TrimEnd(","c)
        End If
        Return cveString
    End Function

    ''' <summary>
    ''' Walks IntuneAssignments in list order and starts a new title-cased, bold heading whenever
    ''' Intent changes (case-insensitive compare). The group lists collected so far are flushed
    ''' through AppendAssignments with CRLF separators. Intents that are not next to each other in
    ''' the list produce repeated headings. Any exception stops the loop, and the partly built text
    ''' is still trimmed and returned.
    ''' </summary>
    Public Function GetTextFormatedIntuneAssignments(provider As Enums.MessagingSystem) As String
        Dim fullString As String = String.Empty
        Dim intent As String = String.Empty

        Dim includedTargets As String = String.Empty

        Dim excludedTargets As String = String.Empty

        Dim alluserTargets As String = String.Empty

        Dim alldeviceTargets As String = String.Empty

        Try
            ' If even one assignment did not come from Dynamic auto-enrolment, every entry, the
            ' Dynamic ones included, gets a " [Source: X]" suffix.
            Dim intuneAssignmentWithoutAE = IntuneAssignments.Any(Function(ia) ia.Source <> IntuneAssignmentSource.Dynamic)
            ' Slack gets a single asterisk for bold, and every other messaging system gets a
            ' double asterisk.
            Dim boldWrapper = GetBoldWrapper(provider)
            For Each assignment In IntuneAssignments
                ' Also true while the current intent is empty. An assignment whose Intent is empty
                ' therefore makes the next one overwrite fullString with a fresh heading, while
                ' the lists collected so far carry over.
                If String.IsNullOrEmpty(intent) Then
                    intent = assignment.Intent
                    fullString = $"   {vbCrLf}{boldWrapper}{Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(assignment.Intent)}{boldWrapper}: "
                ElseIf String.Compare(intent, assignment.Intent, True) <> 0 Then
                    ' The previous heading's trailing space is trimmed only here, when the intent
                    ' changes. The last heading keeps its ": " before the lists that are appended
                    ' after the loop.
                    intent = assignment.Intent
                    ' Strips the space that ends the heading before the lists are appended.
                    fullString = fullString.TrimEnd(trimChars)
                    fullString += AppendAssignments(includedTargets, excludedTargets, alluserTargets, alldeviceTargets, vbCrLf)

                    fullString &= $"   {vbCrLf}{boldWrapper}{Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(assignment.Intent)}{boldWrapper}: "
                    includedTargets = String.Empty
                    excludedTargets = String.Empty
                    alluserTargets = String.Empty
                    alldeviceTargets = String.Empty
                End If
                ' Included entries are written as "[Group name]" without a colon, and the other
                ' three lists use "[Group: name]". Any other Mode value is dropped from the
                ' output.
                If assignment.Mode = TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup Then
                    includedTargets &= $"[Group {assignment.GroupName}]{If(intuneAssignmentWithoutAE, $" [Source: {assignment.Source}]", String.Empty)}, "
                ElseIf assignment.Mode = TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup Then
                    excludedTargets &= $"[Group: {assignment.GroupName}]{If(intuneAssignmentWithoutAE, $" [Source: {assignment.Source}]", String.Empty)}, "
                ElseIf assignment.Mode = TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType.AllDevices Then
                    alldeviceTargets &= $"[Group: {assignment.GroupName}]{If(intuneAssignmentWithoutAE, $" [Source: {assignment.Source}]", String.Empty)}, "
                ElseIf assignment.Mode = TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType.AllUsers Then
                    alluserTargets &= $"[Group: {assignment.GroupName}]{If(intuneAssignmentWithoutAE, $" [Source: {assignment.Source}]", String.Empty)}, "
                End If


            Next
            ' Flushes the lists for the last intent. Example with the Slack provider and two
            ' Dynamic entries with intent "required", A included and B excluded: CRLF-separated
            ' lines "   ", "*Required*: ", "    Included: [Group A]" and "    Excluded: [Group:
            ' B]".
            fullString += AppendAssignments(includedTargets, excludedTargets, alluserTargets, alldeviceTargets, vbCrLf)
        Catch
        End Try
        ' Only trailing spaces and commas are removed, so the leading "   " and CRLF in front of
        ' the first heading remain.
        fullString = fullString.TrimEnd(trimChars)
        Return fullString
    End Function

    ''' <summary>
    ''' Follows the same grouping and list rules as the text version, but with "&lt;/br&gt;" as the
    ''' separator and &lt;b&gt; tags for bold. The first heading is "&lt;b&gt;Intent&lt;/b&gt;: "
    ''' with a colon, while later headings are "&lt;br/&gt;&lt;b&gt;Intent&lt;/b&gt; " with no
    ''' colon. The first heading also has no leading line break.
    ''' </summary>
    Public Function GetHtmlFormatedIntuneAssignments() As String
        Dim fullString As String = String.Empty
        Dim intent As String = String.Empty

        Dim includedTargets As String = String.Empty

        Dim excludedTargets As String = String.Empty

        Dim alluserTargets As String = String.Empty

        Dim alldeviceTargets As String = String.Empty

        Try
            Dim intuneAssignmentWithoutAE = IntuneAssignments.Any(Function(ia) ia.Source <> IntuneAssignmentSource.Dynamic)
            For Each assignment In IntuneAssignments
                If String.IsNullOrEmpty(intent) Then
                    intent = assignment.Intent
                    fullString = $"<b>{Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(assignment.Intent)}</b>: "
                ElseIf String.Compare(intent, assignment.Intent, True) <> 0 Then
                    intent = assignment.Intent
                    fullString = fullString.TrimEnd(trimChars)
                    ' The previous intent's lists are flushed before they are reset and the next
                    ' heading is appended, which keeps each list under its own heading.
                    fullString += AppendAssignments(includedTargets, excludedTargets, alluserTargets, alldeviceTargets, "</br>")

                    includedTargets = String.Empty
                    excludedTargets = String.Empty
                    alluserTargets = String.Empty
                    alldeviceTargets = String.Empty

                    fullString &= $"<br/><b>{Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(assignment.Intent)}</b> "
                End If
                If assignment.Mode = TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup Then
                    includedTargets &= $"[Group {assignment.GroupName}]{If(intuneAssignmentWithoutAE, $" [Source: {assignment.Source}]", String.Empty)}, "
                ElseIf assignment.Mode = TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup Then
                    excludedTargets &= $"[Group: {assignment.GroupName}]{If(intuneAssignmentWithoutAE, $" [Source: {assignment.Source}]", String.Empty)}, "
                ElseIf assignment.Mode = TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType.AllDevices Then
                    alldeviceTargets &= $"[Group: {assignment.GroupName}]{If(intuneAssignmentWithoutAE, $" [Source: {assignment.Source}]", String.Empty)}, "
                ElseIf assignment.Mode = TordeNia.Intune.deviceAndAppManagementAssignmentTarget.GroupType.AllUsers Then
                    alluserTargets &= $"[Group: {assignment.GroupName}]{If(intuneAssignmentWithoutAE, $" [Source: {assignment.Source}]", String.Empty)}, "
                End If
            Next
            fullString += AppendAssignments(includedTargets, excludedTargets, alluserTargets, alldeviceTargets, "</br>")

        Catch

        End Try
        fullString = fullString.TrimEnd(trimChars)
        Return fullString
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Lists are always emitted in this order: Included, Excluded, All Users, All Devices. Empty
    ''' lists are skipped, so all-empty input returns an empty string. Each list loses the
    ''' trailing ", " left by its last entry; TrimEnd also drops any spaces or commas at the end of
    ''' a group name.
    ''' </summary>
    Private Function AppendAssignments(incAssignments As String, excAssignments As String, allUserAssignments As String, allDeviceAssignments As String, seperator As String)
        incAssignments = incAssignments.TrimEnd(trimChars)
        excAssignments = excAssignments.TrimEnd(trimChars)
        allUserAssignments = allUserAssignments.TrimEnd(trimChars)
        allDeviceAssignments = allDeviceAssignments.TrimEnd(trimChars)
        Dim returnValue As String = String.Empty
        ' String.Any counts characters, so a list that is empty after trimming adds no line.
        If incAssignments.Any Then
            returnValue &= $"{seperator}    Included: {incAssignments}"
        End If
        If excAssignments.Any Then
            returnValue &= $"{seperator}    Excluded: {excAssignments}"
        End If
        If allUserAssignments.Any Then
            returnValue &= $"{seperator}    All Users: {allUserAssignments}"
        End If
        If allDeviceAssignments.Any Then
            returnValue &= $"{seperator}    All Devices: {allDeviceAssignments}"
        End If
        Return returnValue
    End Function
    ''' <summary>
    ''' Overwrites Title, Version and UpdateId from the package. It appends CVE ids to the existing
    ''' list and sets the other fields only when the package supplies a value. Version comes from
    ''' ExtractReleaseNumber applied to the title.
    ''' </summary>
    Private Sub SetInfoFromSdp(ByRef sdp As Microsoft.UpdateServices.Administration.SoftwareDistributionPackage)
        Title = sdp.Title
        Version = sdp.Title.ExtractReleaseNumber
        UpdateId = sdp.PackageId

        If Not sdp.CommonVulnerabilitiesIds Is Nothing AndAlso
            sdp.CommonVulnerabilitiesIds.Count > 0 Then
            For Each cveid In sdp.CommonVulnerabilitiesIds
                CVEids.Add(cveid)
            Next
        End If

        ' Only the first additional information URL is used, and it goes through the MoreInfoURL
        ' setter, so a filtered address leaves the old value in place.
        If Not sdp.AdditionalInformationUrls Is Nothing AndAlso
        sdp.AdditionalInformationUrls.Count > 0 Then
            MoreInfoURL = sdp.AdditionalInformationUrls(0).ToString
        End If

        ' A rating of 0 leaves Severity empty. Any other value is stored as its ToString text.
        If sdp.SecurityRating <> 0 Then
            Severity = sdp.SecurityRating.ToString
        End If

        ' A value of 0 leaves Classification empty. Otherwise the ToString text is stored, and 3
        ' and 2 are then replaced by "Security" and "Critical".
        If sdp.PackageUpdateClassification <> 0 Then
            Classification = sdp.PackageUpdateClassification.ToString
            If sdp.PackageUpdateClassification = 3 Then
                Classification = "Security"
            ElseIf sdp.PackageUpdateClassification = 2 Then
                Classification = "Critical"
            End If
        End If
    End Sub
    Private Function GetBoldWrapper(provider As Enums.MessagingSystem) As String
        Select Case provider
            Case MessagingSystem.Slack
                Return "*"
            Case Else
                Return "**"
        End Select
    End Function
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Gives a readable label in which the Local and Online variants of a task share one label.
    ''' Example: both PackageCreation kinds return "ConfigMgr Application Created".
    ''' </summary>
    Public Function TaskKindToString() As String
        Select Case TaskType
            Case TaskKind.PackageCreationWithLocalContent, TaskKind.PackageCreationWithOnlineContent
                Return "ConfigMgr Application Created"
            Case TaskKind.PackageRevision
                Return "ConfigMgr Application Revised"
            Case TaskKind.PackageUpdateWithLocalContent, TaskKind.PackageUpdateWithOnlineContent
                Return "ConfigMgr Application Updated"
            Case TaskKind.UpdateExpiration
                Return "WSUS Update Expired"
            Case TaskKind.UpdateFullPublicationWithLocalContent,
                    TaskKind.UpdateFullPublicationWithOnlineContent,
                    TaskKind.UpdateMetaPublication
                Return "WSUS Update Published"
            Case TaskKind.UpdateRevision
                Return "WSUS Update Revised"
            Case TaskKind.DiskSpaceChecking
                Return "Disk Space Checking"
            Case TaskKind.IntuneAppCreationWithOnlineContent,
                 TaskKind.IntuneAppCreationWithLocalContent
                Return "Intune Application Created"
            Case TaskKind.IntuneAppUpdateWithOnlineContent,
                 TaskKind.IntuneAppUpdateWithLocalContent
                Return "Intune Application Updated"
            Case TaskKind.IntuneUpdateCreationWithOnlineContent,
                 TaskKind.IntuneUpdateCreationWithLocalContent
                Return "Intune Update Created"
            Case TaskKind.IntuneUpdateUpdateWithOnlineContent,
                 TaskKind.IntuneUpdateUpdateWithLocalContent
                Return "Intune Update Updated"
            Case TaskKind.IntuneAppPaused
                Return "Intune Application Paused"
            Case TaskKind.IntuneUpdatePaused
                Return "Intune Update Paused"
            Case TaskKind.UpdatePaused
                Return "WSUS Update Paused"
            Case TaskKind.PackagePaused
                Return "ConfigMgr Application Paused"
            ' Any kind without its own case, such as PackageDelayed or LicenseVerification,
            ' returns its enum member name unchanged.
            Case Else
                Return TaskType.ToString
        End Select
    End Function

    ''' <summary>
    ''' Joins TaskType and Status names, Title and Product into one string per side and compares
    ''' them without regard to case. The other object's string is passed first, so the order is
    ''' reversed. Example: if only the titles differ, "B" against this "A" gives a positive result,
    ''' so "A" sorts after "B". A non-Notification obj makes CType throw, and Nothing causes a null
    ''' dereference on the next line.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim compairingObject = CType(obj, Notification)
        Dim objString As String = $"{compairingObject.TaskType}{compairingObject.Status}{compairingObject.Title}{compairingObject.Product}"
        Dim thisString As String = $"{TaskType}{Status}{Title}{Product}"
        Return [String].Compare(objString, thisString, True)
    End Function

    ''' <summary>
    ''' Takes the base clone, empties its assignment list and then adds this instance's entries one
    ''' by one. IntuneAssignment is a structure, so each Add stores a value copy of the entry.
    ''' CVEids is not handled here.
    ''' </summary>
    Public Overrides Function Clone() As Notification
        Dim clonedNotification = MyBase.Clone
        clonedNotification.IntuneAssignments.Clear()
        For Each assignment As IntuneAssignment In IntuneAssignments
            clonedNotification.IntuneAssignments.Add(assignment)
        Next
        Return clonedNotification
    End Function

#End Region

End Class
