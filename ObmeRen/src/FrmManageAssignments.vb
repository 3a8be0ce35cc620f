' Lets a user review and edit an app's assignments in three grids, one each for available,
' required and uninstall intents, and returns them through the Assignments property. Each grid row
' keeps the MobileAppAssignment object in column 1 beside its display columns. PopulateRow draws
' those columns from the object, and cell clicks go through EditAssignment, which changes the
' object before PopulateRow redraws the row. The add buttons open a group selector and append new
' assignments, skipping targets already present. Once the form is shown, a worker thread connects
' to Intune and writes group names over group IDs, passing every grid read and write to the UI
' thread through Invoke.
Imports System.Threading
Imports CyraTia
Imports CyraTia.MobileAppAssignment
Imports CyraTia.mobileAppAssignmentSettingsInstallTimeSettings
Imports VellaRix

Namespace ObmeRen
Public Class FrmManageAssignments

    ''' <summary>
    ''' Connect is called on this instance in ResolveGroupName, on the worker thread. The same
    ''' instance is also handed to each group selector dialog opened by the add buttons.
    ''' </summary>
    Private _intuneSrv As IntuneServer
    ''' <summary>
    ''' Runs ResolveGroupName off the UI thread. It is created and started in the Shown handler, so
    ''' the slow network lookups do not block the form.
    ''' </summary>
    Private _groupNameResolverThread As Thread

    ''' <summary>
    ''' Base constructor. It writes straight into the backing fields of the read-only properties,
    ''' which VB permits inside a constructor. It must finish before any row is added, because
    ''' PopulateRow reads InstallTimeManagementMethod to decide how install times are shown.
    ''' </summary>
    Public Sub New(intuneAuthority As String, intuneAuthUrl As String, intuneBaseUrl As String, ByVal intuneAppId As String, ByVal intuneAppSecret As String, installTimeManagementMethod As mobileAppAssignmentSettingsInstallTime, hideAvailableTab As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _InstallTimeManagementMethod = installTimeManagementMethod
        ' The proxy receives the authority and auth URL, and the server receives the base URL. The
        ' credentials are stored separately and only passed to Connect later, so no network call
        ' happens during construction.
        _intuneSrv = New IntuneServer(New IntuneProxy(intuneAuthority, intuneAuthUrl), intuneBaseUrl)
        _IntuneLogin = intuneAppId
        _IntunePassword = intuneAppSecret

        ' One flag drives both layout and behaviour: the value that hides the available section
        ' also marks the form as targeting an update.
        _IstargetingUpdate = hideAvailableTab
        If hideAvailableTab Then
            Label1.Visible = False
            DgvAvailable.Visible = False
            BtnAddAvailableAssignment.Visible = False
            BtnRemoveAvailableAssignment.Visible = False
            ' Rows 0 to 2 of the layout are switched from their designer sizing to a fixed 1-pixel
            ' height, so the remaining rows take the freed space. The form then drops to its
            ' minimum height.
            TableLayoutPanel1.RowStyles(0).SizeType = SizeType.Absolute
            TableLayoutPanel1.RowStyles(0).Height = 1
            TableLayoutPanel1.RowStyles(1).SizeType = SizeType.Absolute
            TableLayoutPanel1.RowStyles(1).Height = 1
            TableLayoutPanel1.RowStyles(2).SizeType = SizeType.Absolute
            TableLayoutPanel1.RowStyles(2).Height = 1
            Height = MinimumSize.Height
        End If
    End Sub

    ''' <summary>
    ''' Overload that preloads existing assignments. It chains to the base constructor first, so the
    ''' install-time method and the hidden flag are already set when PopulateRow runs for each
    ''' preloaded row.
    ''' </summary>
    Public Sub New(intuneAuthority As String, intuneAuthUrl As String, intuneBaseUrl As String, ByVal intuneAppId As String, ByVal intuneAppSecret As String, 
                   installTimeManagementMethod As mobileAppAssignmentSettingsInstallTime, assignments As List(Of MobileAppAssignment), Optional hideAvailableTab As Boolean = False)
        Me.New(intuneAuthority, intuneAuthUrl, intuneBaseUrl, intuneAppId, intuneAppSecret, installTimeManagementMethod, hideAvailableTab)
        ' Each assignment goes to the grid that matches its intent. An intent outside the three
        ' cases is dropped. While the available section is hidden, available assignments are
        ' dropped as well, so they are also absent from what Assignments returns.
        For Each assignment In assignments
            Select Case assignment.intent
                Case MobileAppAssignment.installIntent.available
                    If Not hideAvailableTab Then
                        AddAssignment(DgvAvailable, assignment)
                    End If
                Case MobileAppAssignment.installIntent.required
                    AddAssignment(DgvRequired, assignment)
                Case MobileAppAssignment.installIntent.uninstall
                    AddAssignment(DgvUninstall, assignment)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Builds a new collection on every read from the objects held in column 1 of each grid. Order
    ''' is available, then required, then uninstall, and within each grid the rows keep their order.
    ''' Clean is called on each assignment taken from a row before it is added.
    ''' </summary>
    Public ReadOnly Property Assignments As MobileAppAssignmentCollection
        Get
            Dim _Assignments As New MobileAppAssignmentCollection
            ' While the available section is hidden, any rows in that grid are left out of the
            ' result.
            If Not IstargetingUpdate Then
                'add the available assignments
                For Each dgvRow As DataGridViewRow In DgvAvailable.Rows
                    Dim assignment As MobileAppAssignment = dgvRow.Cells("AvailableAssignment").Value
                    assignment.Clean()
                    _Assignments.Items.Add(assignment)
                Next
            End If

            'add the required assignments
            For Each dgvRow As DataGridViewRow In DgvRequired.Rows
                Dim assignment As MobileAppAssignment = dgvRow.Cells("RequiredAssignment").Value
                assignment.Clean()
                _Assignments.Items.Add(assignment)
            Next

            'add the uninstall assignments
            For Each dgvRow As DataGridViewRow In DgvUninstall.Rows
                Dim assignment As MobileAppAssignment = dgvRow.Cells("UninstallAssignment").Value
                assignment.Clean()
                _Assignments.Items.Add(assignment)
            Next

            Return _Assignments
        End Get
    End Property

    ''' <summary>
    ''' Set from hideAvailableTab in the base constructor. When true, the available section is
    ''' hidden, available rows are left out of Assignments, and required assignments created by the
    ''' add button start with the showReboot notification.
    ''' </summary>
    Private ReadOnly Property IstargetingUpdate As Boolean = False

    ''' <summary>
    ''' Controls how PopulateRow reads install times. The absolute mode uses startDateTime and
    ''' deadlineDateTime; any other value uses the day and time offsets. The value is also passed to
    ''' the settings editor.
    ''' </summary>
    Private ReadOnly Property InstallTimeManagementMethod As mobileAppAssignmentSettingsInstallTime

    ''' <summary>
    ''' Credentials for Connect on the resolver thread. They start empty and are replaced in the
    ''' base constructor.
    ''' </summary>
    Private ReadOnly Property IntuneLogin As String = String.Empty
    Private ReadOnly Property IntunePassword As String = String.Empty

#Region "Helpers"

    ''' <summary>
    ''' Appends an empty row, fills it from the assignment, and returns the row at the index that
    ''' Add reported. Callers use the returned row to overwrite the group name cell afterwards.
    ''' </summary>
    Private Function AddAssignment(ByRef dgv As DataGridView, ByRef assignment As MobileAppAssignment) As DataGridViewRow
        Dim rowIndex As Integer = dgv.Rows.Add()
        Dim row As DataGridViewRow = dgv.Rows.Item(rowIndex)
        PopulateRow(row, assignment)
        Return dgv.Rows(rowIndex)
    End Function

    ''' <summary>
    ''' Applies a click in column columnIndex to the assignment object only; the caller then redraws
    ''' the row with PopulateRow. Columns 2, 5, 6 and 7 open the settings editor, column 3 toggles
    ''' include and exclude, and column 4 cycles the notification mode. Clicks in any other column
    ''' do nothing. currentCell is read for the text PopulateRow wrote.
    ''' </summary>
    Private Sub EditAssignment(columnIndex As Integer, ByRef currentCell As DataGridViewCell, ByRef assignment As MobileAppAssignment)
        'get the current value
        Select Case columnIndex
            Case 2, 5, 6, 7
                ' Exclusion targets carry no settings, because column 3 sets them to Nothing. The
                ' editor is therefore offered only for a target that is present and is not an
                ' exclusion; every other case gets the information message.
                If Not assignment.target Is Nothing AndAlso assignment.target.TargetType <> deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget Then
                    ' The second argument is True when the assignment's intent is available. The
                    ' editor starts from the assignment's current settings object.
                    Dim fAssignmentEditor As FrmAssignmentEditor = New FrmAssignmentEditor(assignment.settings, assignment.intent = MobileAppAssignment.installIntent.available, InstallTimeManagementMethod)
                    If fAssignmentEditor.ShowDialog() = DialogResult.OK Then
                        ' Only install time and restart settings are copied back on OK;
                        ' notifications keep their current value. If the user cancels, the
                        ' assignment is left unchanged.
                        assignment.settings.installTimeSettings = fAssignmentEditor.AssignmentSettings.installTimeSettings
                        If assignment.settings.restartSettings Is Nothing Then
                            assignment.settings.restartSettings = New mobileAppAssignmentSettingsRestartSettings
                        End If
                        assignment.settings.restartSettings = fAssignmentEditor.AssignmentSettings.restartSettings
                    End If
                Else
                    MessageBox.Show("There are no settings for exclusion groups.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            ' Toggles on the text PopulateRow wrote. Included becomes an exclusion with its
            ' settings cleared. Excluded becomes a plain group target with new default settings,
            ' so earlier install times and notifications do not come back. All Users and All
            ' Devices rows show other text here and are not affected.
            Case 3
                Dim currentValue As String = currentCell.Value.ToString
                If currentValue = "Included" OrElse currentValue = "Excluded" Then
                    If currentValue = "Included" Then
                        assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget
                        assignment.settings = Nothing
                    Else
                        assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.groupAssignmentTarget
                        assignment.settings = New mobileAppAssignmentSettings
                    End If
                End If
            Case 4
                Dim currentValue As String = currentCell.Value.ToString

                ' Each click moves to the next mode, judged by the text on screen. Show all
                ' becomes showReboot, drawn as Show restarts. Show restarts becomes hideAll, drawn
                ' as Hide all. Hide all becomes showAll, drawn as Show all. Exclusion rows show
                ' empty text and fall through, so their Nothing settings are never touched.
                If currentValue = "Show all" OrElse currentValue = "Show restarts" OrElse currentValue = "Hide all" Then
                    If currentValue = "Show all" Then
                        assignment.settings.notifications = mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showReboot
                    ElseIf currentValue = "Show restarts" Then
                        assignment.settings.notifications = mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.hideAll
                    Else
                        assignment.settings.notifications = mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showAll
                    End If
                End If
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Collects the assignment objects from all three grids, including the available grid while it
    ''' is hidden. The add buttons hand this list to the group selector as the groups already in
    ''' use.
    ''' </summary>
    Private Function GetSelectedGroupList() As List(Of MobileAppAssignment)
        Dim groupList As New List(Of MobileAppAssignment)

        For Each dgvRow As DataGridViewRow In DgvAvailable.Rows
            groupList.Add(dgvRow.Cells("AvailableAssignment").Value)
        Next

        For Each dgvRow As DataGridViewRow In DgvRequired.Rows
            groupList.Add(dgvRow.Cells("RequiredAssignment").Value)
        Next

        For Each dgvRow As DataGridViewRow In DgvUninstall.Rows
            groupList.Add(dgvRow.Cells("UninstallAssignment").Value)
        Next
        Return groupList
    End Function

    ''' <summary>
    ''' Draws columns 0 and 2 to 7 from the assignment and stores the object itself in column 1,
    ''' where Assignments and the click handlers read it back. It runs once when a row is added and
    ''' again after every edit. Any exception while drawing, such as an assignment with no target,
    ''' is logged and the row is deleted with a message.
    ''' </summary>
    Private Sub PopulateRow(ByRef row As DataGridViewRow, ByRef assignment As MobileAppAssignment)
        ' Column 2 keeps a name already present, whether set by an add button or by the resolver.
        ' Otherwise it shows the group ID until ResolveGroupName replaces it. The Select below
        ' then overwrites column 2 for All Devices and All Users.
        Try
            'the group ID (first column, GroupId, is always populated when creating the row, next
            row.Cells(0).Value = assignment.target.groupId
            'assignment
            row.Cells(1).Value = assignment
            'group name
            row.Cells(2).Value = If(Not String.IsNullOrEmpty(row.Cells(2).Value), row.Cells(2).Value, assignment.target.groupId)
            'if it's "All Devices" or "All Users"
            Select Case assignment.target.TargetType
                ' For the two built-in targets the same label fills both the name column and the
                ' include column. As a result, a column 3 click on such a row matches neither
                ' Included nor Excluded in EditAssignment.
                Case deviceAndAppManagementAssignmentTarget.GroupType.allDevicesAssignmentTarget
                    row.Cells(2).Value = "All Devices"
                    row.Cells(3).Value = "All Devices"
                Case deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget
                    row.Cells(2).Value = "All Users"
                    row.Cells(3).Value = "All Users"
                Case deviceAndAppManagementAssignmentTarget.GroupType.groupAssignmentTarget
                    row.Cells(3).Value = "Included"
                Case deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget
                    row.Cells(3).Value = "Excluded"
            End Select
            'notifications
            If Not assignment.settings Is Nothing Then
                ' A notification value outside the three cases leaves column 4 as it was.
                Select Case assignment.settings.notifications
                    Case mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showAll
                        row.Cells(4).Value = "Show all"
                    Case mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showReboot
                        row.Cells(4).Value = "Show restarts"
                    Case mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.hideAll
                        row.Cells(4).Value = "Hide all"
                End Select
            Else
                ' Settings are Nothing on exclusion rows, so the cell is blanked. This keeps old
                ' text from lingering after an Included to Excluded toggle.
                row.Cells(4).Value = ""
            End If

            ' Availability counts as set in absolute mode when startDateTime has a value, and in
            ' offset mode when either the day offset or the time offset has one. Missing settings,
            ' or missing install time settings, count as not set.
            Dim isAvailabilitySet As Boolean = False

            If InstallTimeManagementMethod = mobileAppAssignmentSettingsInstallTime.absolute Then
                If Not assignment.settings Is Nothing AndAlso Not assignment.settings.installTimeSettings Is Nothing Then
                    If assignment.settings.installTimeSettings.startDateTime.HasValue Then
                        isAvailabilitySet = True
                    End If
                End If
            Else
                If Not assignment.settings Is Nothing AndAlso Not assignment.settings.installTimeSettings Is Nothing Then
                    If assignment.settings.installTimeSettings.startDateOffset.HasValue OrElse assignment.settings.installTimeSettings.startTimeOffset.HasValue Then
                        isAvailabilitySet = True
                    End If
                End If
            End If

            If isAvailabilitySet Then
                If InstallTimeManagementMethod = mobileAppAssignmentSettingsInstallTime.absolute Then
                    row.Cells(5).Value = assignment.settings.installTimeSettings.startDateTime.Value
                Else
                    ' A missing half of the offset is shown as its default value. For example, a
                    ' day offset of 2 with no time offset renders as "+2 Days at 00:00:00",
                    ' because the default DateTime has a zero TimeOfDay. In absolute mode the cell
                    ' holds the DateTime itself.
                    row.Cells(5).Value = $"+{assignment.settings.installTimeSettings.startDateOffset.GetValueOrDefault()} Days at {assignment.settings.installTimeSettings.startTimeOffset.GetValueOrDefault().TimeOfDay}"
                End If
            Else
                ' Unset availability reads ASAP, except on exclusions, which show n/a because they
                ' carry no settings.
                If Not assignment.target Is Nothing AndAlso assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget Then
                    row.Cells(5).Value = "n/a"
                Else
                    row.Cells(5).Value = "ASAP"
                End If
            End If

            ' Same test as for availability, applied to the deadline fields.
            Dim isDeadlineSet As Boolean = False

            If InstallTimeManagementMethod = mobileAppAssignmentSettingsInstallTime.absolute Then
                If Not assignment.settings Is Nothing AndAlso Not assignment.settings.installTimeSettings Is Nothing Then
                    If assignment.settings.installTimeSettings.deadlineDateTime.HasValue Then
                        isDeadlineSet = True
                    End If
                End If
            Else
                If Not assignment.settings Is Nothing AndAlso Not assignment.settings.installTimeSettings Is Nothing Then
                    If assignment.settings.installTimeSettings.deadlineDateOffset.HasValue OrElse assignment.settings.installTimeSettings.deadlineTimeOffset.HasValue Then
                        isDeadlineSet = True
                    End If
                End If
            End If

            ' Available assignments never show a deadline. Intent is checked before the exclusion
            ' test, so an available exclusion also shows n/a.
            If assignment.intent = installIntent.available Then
                row.Cells(6).Value = "n/a"
            Else
                If Not assignment.target Is Nothing AndAlso assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget Then
                    row.Cells(6).Value = "n/a"
                Else
                    If isDeadlineSet Then
                        If InstallTimeManagementMethod = mobileAppAssignmentSettingsInstallTime.absolute Then
                            row.Cells(6).Value = assignment.settings.installTimeSettings.deadlineDateTime.Value
                        Else
                            ' Uses the same formatting as column 5. For example, a deadline day
                            ' offset of 7 with a time offset whose time of day is 18:00 gives "+7
                            ' Days at 18:00:00".
                            row.Cells(6).Value = $"+{assignment.settings.installTimeSettings.deadlineDateOffset.GetValueOrDefault()} Days at {assignment.settings.installTimeSettings.deadlineTimeOffset.GetValueOrDefault().TimeOfDay}"
                        End If
                    Else
                        row.Cells(6).Value = "ASAP"
                    End If
                End If
            End If

            'grace period restarts
            If Not assignment.settings Is Nothing AndAlso Not assignment.settings.restartSettings Is Nothing AndAlso
                           assignment.settings.restartSettings.gracePeriodInMinutes IsNot Nothing Then
                ' Shows Enabled whenever gracePeriodInMinutes is not Nothing, whatever its value,
                ' including zero.
                row.Cells(7).Value = "Enabled"
            Else
                row.Cells(7).Value = "Disabled"
            End If

        Catch ex As Exception
            ' Only the exception message is logged; the assignment object still exists but is no
            ' longer in any grid, so Assignments will not return it.
            Logger.Write($"An error occurred while adding an assignment to the table: {ex.Message}", Logger.Severity.Errors)
            Try
                ' row.DataGridView is the grid that owns the row. If removal throws, the empty
                ' Catch also skips the message box.
                row.DataGridView.Rows.Remove(row)
                MessageBox.Show("An assignment cannot be displayed. It has been removed.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Runs on _groupNameResolverThread. It connects once, then asks the server for the name behind
    ''' each row's group ID, one grid at a time. Cell reads and writes go through Invoke so they run
    ''' on the UI thread, while GetGroupName runs on the worker. A failure on one row, such as a row
    ''' with no group ID, is swallowed so the other rows still resolve. A connection failure skips
    ''' every row and is reported by the Catch blocks below.
    ''' </summary>
    Private Sub ResolveGroupName()
        Try
            _intuneSrv.Connect(IntuneLogin, IntunePassword)
            ' GetRowsSnapshot copies the row list on the UI thread, so the worker never walks the
            ' grid's live collection while the user adds or removes rows. Rows removed after the
            ' snapshot are still visited, and any error they raise stays inside the per-row Try.
            For Each dgvRow As DataGridViewRow In GetRowsSnapshot(DgvAvailable)
                Try
                    ' Invoke blocks the worker until the UI thread has read the cell and returns
                    ' that value.
                    Dim groupId As String = CStr(Invoke(New Func(Of String)(Function() dgvRow.Cells("AvailableGroupId").Value.ToString)))
                    Dim groupName As String = _intuneSrv.GetGroupName(groupId)
                    ' The resolved name is written both to the visible cell and to the
                    ' assignment's target, so it becomes part of what Assignments returns.
                    Invoke(New MethodInvoker(Sub()
                                                 dgvRow.Cells("AvailableGroupName").Value = groupName
                                                 CType(dgvRow.Cells("AvailableAssignment").Value, MobileAppAssignment).target.groupName = groupName
                                             End Sub))
                Catch
                End Try
            Next
            ' Same per-row lookup for the required grid, reusing the single connection made above.
            For Each dgvRow As DataGridViewRow In GetRowsSnapshot(DgvRequired)
                Try
                    Dim groupId As String = CStr(Invoke(New Func(Of String)(Function() dgvRow.Cells("RequiredGroupId").Value.ToString)))
                    Dim groupName As String = _intuneSrv.GetGroupName(groupId)
                    Invoke(New MethodInvoker(Sub()
                                                 dgvRow.Cells("RequiredGroupName").Value = groupName
                                                 CType(dgvRow.Cells("RequiredAssignment").Value, MobileAppAssignment).target.groupName = groupName
                                             End Sub))
                Catch
                End Try
            Next
            ' Same per-row lookup for the uninstall grid.
            For Each dgvRow As DataGridViewRow In GetRowsSnapshot(DgvUninstall)
                Try
                    Dim groupId As String = CStr(Invoke(New Func(Of String)(Function() dgvRow.Cells("UninstallGroupId").Value.ToString)))
                    Dim groupName As String = _intuneSrv.GetGroupName(groupId)
                    Invoke(New MethodInvoker(Sub()
                                                 dgvRow.Cells("UninstallGroupName").Value = groupName
                                                 CType(dgvRow.Cells("UninstallAssignment").Value, MobileAppAssignment).target.groupName = groupName
                                             End Sub))
                Catch
                End Try
            Next
        Catch ex As ArgumentException
            ' The malformed-authority case is recognised by parameter name and message text. The
            ' MessageBox overload with a help path adds a Help button that opens the guidance page
            ' given as its last argument.
            If ex.ParamName = "authority" AndAlso ex.Message.Contains("should be in Uri format") Then
                Dim errorMessage As String = $"An error occurred while connecting to Intune: {ex.Message}. Please see: https://support.example/authority-should-be-in-uri-format"
                Logger.Write(errorMessage, Logger.Severity.Errors)
                MessageBox.Show(errorMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://support.example/authority-should-be-in-uri-format")
            Else
                Logger.Write($"An error occurred while connecting to Intune: {ex.Message}.", Logger.Severity.Errors)
                MessageBox.Show($"An error occurred while connecting to Intune: {ex.Message}.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Microsoft.IdentityModel.Clients.ActiveDirectory.AdalServiceException
            ' A rejected client secret is singled out by message text and gets the same Help
            ' button. Any other authentication service error gets the plain message.
            If ex.Message.Contains("Invalid client secret is provided") Then
                Dim errorMessage As String = $"An error occurred while connecting to Intune: {ex.Message}. Please see: https://support.example/intune-authentication-using-azure-app-registration#topic3"
                Logger.Write(errorMessage, Logger.Severity.Errors)
                MessageBox.Show(errorMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://support.example/intune-authentication-using-azure-app-registration#topic3 ")
            Else
                Logger.Write($"An error occurred while connecting to Intune: {ex.Message}.", Logger.Severity.Errors)
                MessageBox.Show($"An error occurred while connecting to Intune: {ex.Message}.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            ' Any other failure, whether from Connect or from taking a snapshot, ends resolution
            ' for all three grids.
            Logger.Write($"Cannot connect to Intune: {ex.Message}", Logger.Severity.Errors)
            MessageBox.Show($"Unable to resolve Azure security group name: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the grid's rows into a new list on the UI thread. Invoke waits for the copy to
    ''' finish, so the list is complete when the worker receives it.
    ''' </summary>
    Private Function GetRowsSnapshot(dgv As DataGridView) As List(Of DataGridViewRow)
        Dim rows As New List(Of DataGridViewRow)
        Invoke(New MethodInvoker(Sub()
                                     For Each dgvRow As DataGridViewRow In dgv.Rows
                                         rows.Add(dgvRow)
                                     Next
                                 End Sub))
        Return rows
    End Function

#End Region

#Region "Available Event Handlers"

    ''' <summary>
    ''' The remove button is enabled only while at least one row is selected.
    ''' </summary>
    Private Sub DgvAvailable_SelectionChanged(sender As Object, e As EventArgs) Handles DgvAvailable.SelectionChanged
        BtnRemoveAvailableAssignment.Enabled = Not (DgvAvailable.SelectedRows.Count = 0)
    End Sub

    ''' <summary>
    ''' Clicks on the header arrive with RowIndex -1 and are ignored. The row's assignment is
    ''' changed by EditAssignment, and the row is then redrawn so the display follows the object.
    ''' </summary>
    Private Sub DgvAvailable_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DgvAvailable.CellContentClick
        If e.RowIndex <> -1 Then
            Dim selectedCell As DataGridViewCell = DgvAvailable.Rows(e.RowIndex).Cells(e.ColumnIndex)
            Dim assignment As MobileAppAssignment = DgvAvailable.Rows(e.RowIndex).Cells("AvailableAssignment").Value
            EditAssignment(e.ColumnIndex, selectedCell, assignment)
            PopulateRow(DgvAvailable.Rows(e.RowIndex), assignment)
        End If
    End Sub

#End Region

#Region "Required Event Handlers"

    ''' <summary>
    ''' Same as the available grid handler, for the required remove button.
    ''' </summary>
    Private Sub DgvRequired_SelectionChanged(sender As Object, e As EventArgs) Handles DgvRequired.SelectionChanged
        BtnRemoveRequiredAssignment.Enabled = Not (DgvRequired.SelectedRows.Count = 0)
    End Sub

    ''' <summary>
    ''' Same edit-then-redraw sequence as the available grid, using the required column names.
    ''' </summary>
    Private Sub DgvRequired_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DgvRequired.CellContentClick
        If e.RowIndex <> -1 Then
            Dim selectedCell As DataGridViewCell = DgvRequired.Rows(e.RowIndex).Cells(e.ColumnIndex)
            Dim assignment As MobileAppAssignment = DgvRequired.Rows(e.RowIndex).Cells("RequiredAssignment").Value
            EditAssignment(e.ColumnIndex, selectedCell, assignment)
            PopulateRow(DgvRequired.Rows(e.RowIndex), assignment)
        End If
    End Sub

#End Region

#Region "Uninstall Event Handlers"

    ''' <summary>
    ''' Same as the available grid handler, for the uninstall remove button.
    ''' </summary>
    Private Sub DgvUninstall_SelectionChanged(sender As Object, e As EventArgs) Handles DgvUninstall.SelectionChanged
        BtnRemoveUninstallAssignment.Enabled = Not (DgvUninstall.SelectedRows.Count = 0)
    End Sub

    ''' <summary>
    ''' Same edit-then-redraw sequence, using the uninstall column names.
    ''' </summary>
    Private Sub DgvUninstall_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DgvUninstall.CellContentClick
        If e.RowIndex <> -1 Then
            Dim selectedCell As DataGridViewCell = DgvUninstall.Rows(e.RowIndex).Cells(e.ColumnIndex)
            Dim assignment As MobileAppAssignment = DgvUninstall.Rows(e.RowIndex).Cells("UninstallAssignment").Value
            EditAssignment(e.ColumnIndex, selectedCell, assignment)
            PopulateRow(DgvUninstall.Rows(e.RowIndex), assignment)
        End If
    End Sub

#End Region

#Region "Button Events"

    ''' <summary>
    ''' Opens the group selector with every assignment from the three grids. It adds one available
    ''' assignment for each picked group not already in this grid, plus All Users when that option
    ''' was ticked. This button passes False as the selector's second argument, whereas the other
    ''' two pass True, and it does not check for All Devices.
    ''' </summary>
    Private Sub BtnAddAvailableAssignment_Click(sender As Object, e As EventArgs) Handles BtnAddAvailableAssignment.Click
        Dim fSelector As FrmAzureGroupSelector = New FrmAzureGroupSelector(_intuneSrv, False, GetSelectedGroupList)
        If fSelector.ShowDialog() = DialogResult.OK Then
            For Each selectedGroup In fSelector.SelectedGroups
                Dim alreadyAdded As Boolean = False
                ' Duplicates are found by comparing the row's group ID cell with the picked
                ' group's id, case-sensitively, and only against group and exclusion rows. A group
                ' that is already excluded is therefore not added again as included.
                For Each dgvRow As DataGridViewRow In DgvAvailable.Rows
                    Dim assignment = CType(dgvRow.Cells("AvailableAssignment").Value, MobileAppAssignment)
                    If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.groupAssignmentTarget OrElse
                            assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget Then
                        If String.Compare(dgvRow.Cells("AvailableGroupId").Value.ToString, selectedGroup.id) = 0 Then
                            alreadyAdded = True
                            Exit For
                        End If
                    End If
                Next
                ' A new assignment gets default settings and a target that holds only the group
                ' ID. TargetType is not set here, so it keeps the default of the target class.
                If Not alreadyAdded Then
                    Dim assignment As New MobileAppAssignment With {
                        .intent = MobileAppAssignment.installIntent.available,
                        .settings = New mobileAppAssignmentSettings,
                        .target = New deviceAndAppManagementAssignmentTarget With {
                            .groupId = selectedGroup.id
                        }
                    }
                    Dim newRow As DataGridViewRow = AddAssignment(DgvAvailable, assignment)
                    ' The selector's display name overwrites the group ID that PopulateRow put in
                    ' column 2. target.groupName stays unset until ResolveGroupName fills it.
                    newRow.Cells("AvailableGroupName").Value = selectedGroup.displayName
                End If
            Next
            ' All Users is added at most once per grid, checked by target type rather than by
            ' group ID.
            If fSelector.IsAllUserSelected Then
                Dim alreadyAdded As Boolean = False
                For Each dgvRow As DataGridViewRow In DgvAvailable.Rows
                    If CType(dgvRow.Cells("AvailableAssignment").Value, MobileAppAssignment).target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget Then
                        alreadyAdded = True
                        Exit For
                    End If
                Next
                If Not alreadyAdded Then
                    Dim assignment As New MobileAppAssignment With {
                        .intent = MobileAppAssignment.installIntent.available,
                        .settings = New mobileAppAssignmentSettings,
                        .target = New deviceAndAppManagementAssignmentTarget With {
                            .TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget
                        }
                    }
                    Dim newRow As DataGridViewRow = AddAssignment(DgvAvailable, assignment)
                    newRow.Cells("AvailableGroupName").Value = "All Users"
                End If
            End If
        End If
        ' The selector is disposed whether or not the dialog was accepted.
        fSelector.Dispose()
    End Sub

    ''' <summary>
    ''' Same flow as the available button, but with required intent, and it also handles All
    ''' Devices. The All Users and All Devices blocks come after the group loop and repeat the OK
    ''' check through fSelector.DialogResult.
    ''' </summary>
    Private Sub BtnAddRequiredAssignment_Click(sender As Object, e As EventArgs) Handles BtnAddRequiredAssignment.Click
        Dim fSelector As FrmAzureGroupSelector = New FrmAzureGroupSelector(_intuneSrv, True, GetSelectedGroupList)
        If fSelector.ShowDialog() = DialogResult.OK Then
            For Each selectedGroup In fSelector.SelectedGroups
                Dim alreadyAdded As Boolean = False
                For Each dgvRow As DataGridViewRow In DgvRequired.Rows
                    Dim assignment = CType(dgvRow.Cells("RequiredAssignment").Value, MobileAppAssignment)
                    If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.groupAssignmentTarget OrElse
                            assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget Then
                        If String.Compare(dgvRow.Cells("RequiredGroupId").Value.ToString, selectedGroup.id) = 0 Then
                            alreadyAdded = True
                            Exit For
                        End If
                    End If
                Next
                If Not alreadyAdded Then
                    Dim assignment As New MobileAppAssignment With {
                        .intent = MobileAppAssignment.installIntent.required,
                        .settings = New mobileAppAssignmentSettings,
                        .target = New deviceAndAppManagementAssignmentTarget With {
                            .groupId = selectedGroup.id
                        }
                    }
                    ' When targeting an update, new required assignments start at showReboot,
                    ' which PopulateRow shows as Show restarts. Otherwise they keep the default
                    ' notification of new settings.
                    If IstargetingUpdate = True Then
                        assignment.settings.notifications = mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showReboot
                    End If
                    Dim newRow As DataGridViewRow = AddAssignment(DgvRequired, assignment)
                    newRow.Cells("RequiredGroupName").Value = selectedGroup.displayName
                End If
            Next
        End If
        ' The All Users check works the same way as the group check above, but matches on target
        ' type.
        If fSelector.DialogResult = DialogResult.OK AndAlso fSelector.IsAllUserSelected Then
            Dim alreadyAdded As Boolean = False
            For Each dgvRow As DataGridViewRow In DgvRequired.Rows
                If CType(dgvRow.Cells("RequiredAssignment").Value, MobileAppAssignment).target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget Then
                    alreadyAdded = True
                    Exit For
                End If
            Next
            If Not alreadyAdded Then
                Dim assignment As New MobileAppAssignment With {
                    .intent = MobileAppAssignment.installIntent.required,
                    .settings = New mobileAppAssignmentSettings,
                    .target = New deviceAndAppManagementAssignmentTarget With {
                            .TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget
                        }
                }
                If IstargetingUpdate = True Then
                    assignment.settings.notifications = mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showReboot
                End If
                Dim newRow As DataGridViewRow = AddAssignment(DgvRequired, assignment)
                newRow.Cells("RequiredGroupName").Value = "All Users"
            End If
        End If
        ' All Devices follows the same at-most-once rule, matched on target type.
        If fSelector.DialogResult = DialogResult.OK AndAlso fSelector.IsAllDevicesSelected Then
            Dim alreadyAdded As Boolean = False
            For Each dgvRow As DataGridViewRow In DgvRequired.Rows
                If CType(dgvRow.Cells("RequiredAssignment").Value, MobileAppAssignment).target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allDevicesAssignmentTarget Then
                    alreadyAdded = True
                    Exit For
                End If
            Next
            If Not alreadyAdded Then
                Dim assignment As New MobileAppAssignment With {
                    .intent = MobileAppAssignment.installIntent.required,
                    .settings = New mobileAppAssignmentSettings,
                    .target = New deviceAndAppManagementAssignmentTarget With {
                        .TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allDevicesAssignmentTarget
                    }
                }
                If IstargetingUpdate = True Then
                    assignment.settings.notifications = mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showReboot
                End If
                Dim newRow As DataGridViewRow = AddAssignment(DgvRequired, assignment)
                newRow.Cells("RequiredGroupName").Value = "All Devices"
            End If
        End If
        fSelector.Dispose()
    End Sub

    ''' <summary>
    ''' Same as the required button, but with uninstall intent and no notification preset when
    ''' targeting an update.
    ''' </summary>
    Private Sub BtnAddUninstallAssignment_Click(sender As Object, e As EventArgs) Handles BtnAddUninstallAssignment.Click
        Dim fSelector As FrmAzureGroupSelector = New FrmAzureGroupSelector(_intuneSrv, True, GetSelectedGroupList)
        If fSelector.ShowDialog() = DialogResult.OK Then
            For Each selectedGroup In fSelector.SelectedGroups
                Dim alreadyAdded As Boolean = False
                For Each dgvRow As DataGridViewRow In DgvUninstall.Rows
                    Dim assignment = CType(dgvRow.Cells("UninstallAssignment").Value, MobileAppAssignment)
                    If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.groupAssignmentTarget OrElse
                            assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget Then
                        If String.Compare(dgvRow.Cells("UninstallGroupId").Value.ToString, selectedGroup.id) = 0 Then
                            alreadyAdded = True
                            Exit For
                        End If
                    End If
                Next
                If Not alreadyAdded Then
                    Dim assignment As New MobileAppAssignment With {
                        .intent = MobileAppAssignment.installIntent.uninstall,
                        .settings = New mobileAppAssignmentSettings,
                        .target = New deviceAndAppManagementAssignmentTarget With {
                            .groupId = selectedGroup.id
                        }
                    }
                    Dim newRow As DataGridViewRow = AddAssignment(DgvUninstall, assignment)
                    newRow.Cells("UninstallGroupName").Value = selectedGroup.displayName
                End If
            Next
        End If
        If fSelector.DialogResult = DialogResult.OK AndAlso fSelector.IsAllUserSelected Then
            Dim alreadyAdded As Boolean = False
            For Each dgvRow As DataGridViewRow In DgvUninstall.Rows
                If CType(dgvRow.Cells("UninstallAssignment").Value, MobileAppAssignment).target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget Then
                    alreadyAdded = True
                    Exit For
                End If
            Next
            If Not alreadyAdded Then
                Dim assignment As New MobileAppAssignment With {
                    .intent = MobileAppAssignment.installIntent.uninstall,
                    .settings = New mobileAppAssignmentSettings,
                    .target = New deviceAndAppManagementAssignmentTarget With {
                            .TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget
                        }
                }
                Dim newRow As DataGridViewRow = AddAssignment(DgvUninstall, assignment)
                newRow.Cells("UninstallGroupName").Value = "All Users"
            End If
        End If
        If fSelector.DialogResult = DialogResult.OK AndAlso fSelector.IsAllDevicesSelected Then
            Dim alreadyAdded As Boolean = False
            For Each dgvRow As DataGridViewRow In DgvUninstall.Rows
                If CType(dgvRow.Cells("UninstallAssignment").Value, MobileAppAssignment).target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allDevicesAssignmentTarget Then
                    alreadyAdded = True
                    Exit For
                End If
            Next
            If Not alreadyAdded Then
                Dim assignment As New MobileAppAssignment With {
                    .intent = MobileAppAssignment.installIntent.uninstall,
                    .settings = New mobileAppAssignmentSettings,
                    .target = New deviceAndAppManagementAssignmentTarget With {
                        .TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allDevicesAssignmentTarget
                    }
                }
                Dim newRow As DataGridViewRow = AddAssignment(DgvUninstall, assignment)
                newRow.Cells("UninstallGroupName").Value = "All Devices"
            End If
        End If
        fSelector.Dispose()
    End Sub

    ''' <summary>
    ''' Selected rows are copied to a list first, because removing rows while looping over
    ''' SelectedRows would change that collection during the loop. Any exception is swallowed, and
    ''' rows removed before it stay removed.
    ''' </summary>
    Private Sub BtnRemoveAvailableAssignment_Click(sender As Object, e As EventArgs) Handles BtnRemoveAvailableAssignment.Click
        Dim rowsToDelete As List(Of DataGridViewRow)
        Try
            rowsToDelete = New List(Of DataGridViewRow)
            For Each row As DataGridViewRow In DgvAvailable.SelectedRows
                rowsToDelete.Add(row)
            Next

            For Each row As DataGridViewRow In rowsToDelete
                DgvAvailable.Rows.Remove(row)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same two-pass removal, for the required grid.
    ''' </summary>
    Private Sub BtnRemoveRequiredAssignment_Click(sender As Object, e As EventArgs) Handles BtnRemoveRequiredAssignment.Click
        Dim rowsToDelete As List(Of DataGridViewRow)
        Try
            rowsToDelete = New List(Of DataGridViewRow)
            For Each row As DataGridViewRow In DgvRequired.SelectedRows
                rowsToDelete.Add(row)
            Next

            For Each row As DataGridViewRow In rowsToDelete
                DgvRequired.Rows.Remove(row)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same two-pass removal, for the uninstall grid.
    ''' </summary>
    Private Sub BtnRemoveUninstallAssignment_Click(sender As Object, e As EventArgs) Handles BtnRemoveUninstallAssignment.Click
        Dim rowsToDelete As List(Of DataGridViewRow)

        Try
            rowsToDelete = New List(Of DataGridViewRow)
            For Each row As DataGridViewRow In DgvUninstall.SelectedRows
                rowsToDelete.Add(row)
            Next
            For Each row As DataGridViewRow In rowsToDelete
                DgvUninstall.Rows.Remove(row)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Setting DialogResult closes the modal form. The caller can then read Assignments, which
    ''' reflects the grids as they are.
    ''' </summary>
    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        DialogResult = DialogResult.Cancel

    End Sub

    ''' <summary>
    ''' The resolver starts in Shown rather than in the constructor, because Invoke needs the form's
    ''' window handle, and that handle exists once Shown fires. Group names therefore appear after
    ''' the form is already visible.
    ''' </summary>
    Private Sub FrmManageAssignments_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        _groupNameResolverThread = New Thread(New ThreadStart(AddressOf ResolveGroupName))
        _groupNameResolverThread.Start()
    End Sub

#End Region


End Class
End Namespace
