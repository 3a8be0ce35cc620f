' A dialog for editing an app's install assignments, split into three grids by intent: available,
' required and uninstall. Either constructor files each incoming assignment into the grid for its
' intent, and PopulateRow renders every row from the assignment object stored in the row. Cell
' clicks change that object through EditAssignment and then redraw the row. The Add buttons open a
' group selector and the Remove buttons delete selected rows. After the form is shown, a
' background thread swaps the group ids shown in the rows for group names fetched from the server,
' and callers read the result back through the Assignments property.
Imports System.ComponentModel
Imports System.Linq
Imports System.Threading
Imports CyraTia
Imports CyraTia.mobileAppAssignmentSettingsInstallTimeSettings
Imports VellaRix

Namespace ObmeRen
Public Class FrmManageAssignments
    ''' <summary>
    ''' Server connection shared by the name resolver thread and every group selector dialog opened
    ''' from this form; it is created in the constructor but connected only in ResolveGroupName.
    ''' </summary>
    Private _intuneSrv As IntuneServer
    ''' <summary>
    ''' Holds the thread started in the Shown handler so the resolver runs outside the UI thread; it
    ''' is never joined.
    ''' </summary>
    Private _groupNameResolverThread As Thread
    ''' <summary>
    ''' Passed to every FrmAssignmentEditor opened from EditAssignment; it is fixed for the lifetime
    ''' of the form.
    ''' </summary>
    Private ReadOnly _InstallTimeManagementMethod As mobileAppAssignmentSettingsInstallTime
    ''' <summary>
    ''' App id and secret handed to _intuneSrv.Connect on the resolver thread; both are set once in
    ''' the constructor.
    ''' </summary>
    Private ReadOnly _IntuneLogin As String = String.Empty
    Private ReadOnly _IntunePassword As String = String.Empty

    ''' <summary>
    ''' Builds the server object from the three URLs but does not connect; the grids start empty
    ''' until the overload below fills them.
    ''' </summary>
    Public Sub New(intuneAuthority As String, intuneAuthUrl As String, intuneBaseUrl As String, intuneAppId As String,
                   intuneAppSecret As String, installTimeManagementMethod As mobileAppAssignmentSettingsInstallTime)
        ' This call is required by the designer.
        InitializeComponent()
        Me._InstallTimeManagementMethod = installTimeManagementMethod
        _intuneSrv = New IntuneServer(intuneAuthority, intuneAuthUrl, intuneBaseUrl)
        _IntuneLogin = intuneAppId
        _IntunePassword = intuneAppSecret
    End Sub

    ''' <summary>
    ''' Chains to the base constructor first so the grids and server exist, then fills the grids
    ''' before the form is shown, which means the Shown resolver sees every one of these rows.
    ''' </summary>
    Public Sub New(intuneAuthority As String, intuneAuthUrl As String, intuneBaseUrl As String, intuneAppId As String, 
                   intuneAppSecret As String, installTimeManagementMethod As mobileAppAssignmentSettingsInstallTime,
                   assignments As List(Of MobileAppAssignment))
        Me.New(intuneAuthority, intuneAuthUrl, intuneBaseUrl, intuneAppId, intuneAppSecret, installTimeManagementMethod)
        ' add assignments
        For Each assignment As MobileAppAssignment In assignments
            ' Assignments whose intent is not one of the three cases match no branch and are left
            ' out of every grid, so Assignments will not return them.
            Select Case assignment.intent
                Case MobileAppAssignment.installIntent.available
                    AddAssignment(DgvAvailable, assignment)
                Case MobileAppAssignment.installIntent.required
                    AddAssignment(DgvRequired, assignment)
                Case MobileAppAssignment.installIntent.uninstall
                    AddAssignment(DgvUninstall, assignment)
            End Select
        Next
    End Sub


#Region "Properties"

    ''' <summary>
    ''' Rebuilds a new collection on every read, in grid order: available rows first, then required,
    ''' then uninstall; an empty grid simply adds nothing.
    ''' </summary>
    Public ReadOnly Property Assignments As MobileAppAssignmentCollection
        Get
            Dim ret As New MobileAppAssignmentCollection()
            ' add available assignment
            For Each row As DataGridViewRow In DgvAvailable.Rows
                Dim a As MobileAppAssignment = DirectCast(row.Cells("AvailableAssignment").Value, MobileAppAssignment)
                ' Clean is called on each assignment as it is collected, and again every time the
                ' property is read.
                a.Clean()
                ret.Items.Add(a)
            Next

            ' add required
            For Each row As DataGridViewRow In DgvRequired.Rows
                Dim a As MobileAppAssignment = DirectCast(row.Cells("RequiredAssignment").Value, MobileAppAssignment)
                a.Clean()
                ret.Items.Add(a)
            Next

            ' add uninstall
            For Each row As DataGridViewRow In DgvUninstall.Rows
                Dim a As MobileAppAssignment = DirectCast(row.Cells("UninstallAssignment").Value, MobileAppAssignment)
                a.Clean()
                ret.Items.Add(a)
            Next

            Return ret
        End Get
    End Property

    Private ReadOnly Property InstallTimeManagementMethod As mobileAppAssignmentSettingsInstallTime
        Get
            Return _InstallTimeManagementMethod
        End Get
    End Property

    Private ReadOnly Property IntuneLogin As String
        Get
            Return _IntuneLogin
        End Get
    End Property

    Private ReadOnly Property IntunePassword As String
        Get
            Return _IntunePassword
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Appends an empty row and fills it with PopulateRow. The row is returned so callers can
    ''' overwrite the group name cell, because PopulateRow leaves the group id there and the
    ''' resolver thread only visits rows that existed when the form was shown.
    ''' </summary>
    Private Function AddAssignment(ByRef dgv As DataGridView, ByRef assignment As MobileAppAssignment) As DataGridViewRow
        Dim idx As Integer = dgv.Rows.Add()
        Dim row As DataGridViewRow = dgv.Rows(idx)
        PopulateRow(row, assignment)
        Return dgv.Rows(idx)
    End Function


    ''' <summary>
    ''' Applies the click on one cell to the assignment, dispatching on column index (2 group, 3
    ''' included/excluded, 4 notification). Clicks on other columns do nothing. The caller redraws
    ''' the row afterwards with PopulateRow.
    ''' </summary>
    Private Sub EditAssignment(columnIndex As Integer, ByRef currentCell As DataGridViewCell, ByRef assignment As MobileAppAssignment)
        Select Case columnIndex
            Case 2 ' group
                ' Settings can be edited only for a target that exists and is not an exclusion.
                ' Exclusion rows carry no settings, because column 3 sets them to Nothing.
                If assignment.target IsNot Nothing AndAlso Not assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget Then
                    Dim editor As New FrmAssignmentEditor(assignment.settings, assignment.intent = MobileAppAssignment.installIntent.available, InstallTimeManagementMethod)
                    If editor.ShowDialog() = DialogResult.OK Then
                        ' Only the install time and restart parts of the editor's result are
                        ' copied back; the notification setting stays as it was.
                        assignment.settings.installTimeSettings = editor.AssignmentSettings.installTimeSettings
                        If assignment.settings.restartSettings Is Nothing Then assignment.settings.restartSettings = New mobileAppAssignmentSettingsRestartSettings
                        assignment.settings.restartSettings = editor.AssignmentSettings.restartSettings
                    End If
                Else
                    MessageBox.Show("There are no settings for exclusion groups.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            ' Column 3 works as a toggle driven by the text it currently shows. For example, a row
            ' showing "Included" becomes an exclusion with its settings cleared, and the redraw
            ' then shows "Excluded". "All Users" and "All Devices" rows fall through to Exit Sub
            ' unchanged.
            Case 3 ' Included/Excluded
                Dim mode As String = currentCell.Value.ToString()
                Select Case mode
                    Case "Included"
                        assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget
                        assignment.settings = Nothing
                    ' Switching back to an inclusion starts from fresh default settings, so
                    ' settings edited before the row was excluded are not restored.
                    Case "Excluded"
                        assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.groupAssignmentTarget
                        assignment.settings = New mobileAppAssignmentSettings
                    Case Else
                        Exit Sub
                End Select
            ' Each click moves the notification to the next value in a cycle. Read through the
            ' labels PopulateRow prints, the order is "Show all" to "Show restarts" to "Hide all"
            ' and back to "Show all". Exclusion rows show an empty cell, which reaches Case Else,
            ' so their Nothing settings are never touched.
            Case 4 ' Notification
                Dim mode As String = currentCell.Value.ToString()
                Select Case mode
                    Case "Show all"
                        assignment.settings.notifications = mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showReboot
                        Exit Select
                    Case "Show restarts"
                        assignment.settings.notifications = mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.hideAll
                        Exit Select
                    Case "Hide all"
                        assignment.settings.notifications = mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showAll
                        Exit Select
                    Case Else
                        Exit Sub
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Collects the assignment object from every row of all three grids without calling Clean. The
    ''' Add handlers pass this list to the group selector, whatever the intent of the grid being
    ''' added to.
    ''' </summary>
    Private Function GetSelectedGroupList() As List(Of MobileAppAssignment)
        'initialize the return object
        Dim ret As New List(Of MobileAppAssignment)
        ' add available assignment
        For Each row As DataGridViewRow In DgvAvailable.Rows
            ret.Add(DirectCast(row.Cells("AvailableAssignment").Value, MobileAppAssignment))
        Next

        ' add required
        For Each row As DataGridViewRow In DgvRequired.Rows
            ret.Add(DirectCast(row.Cells("RequiredAssignment").Value, MobileAppAssignment))
        Next
        ' uninstall
        For Each row As DataGridViewRow In DgvUninstall.Rows
            ret.Add(DirectCast(row.Cells("UninstallAssignment").Value, MobileAppAssignment))
        Next

        Return ret
    End Function

    Private Sub PopulateRow(ByRef row As DataGridViewRow, ByRef assignment As MobileAppAssignment)
        ' Cell layout used by index here: 0 group id, 1 assignment object, 2 group name, 3 mode, 4
        ' notification, 5 availability, 6 deadline, 7 restart grace period. The handlers read the
        ' same cells back by column name. The name cell is overwritten with the id only when it is
        ' empty. For example, a row already showing a resolved name keeps that name when a click
        ' redraws it, instead of reverting to the id.
        Try
            ' add group id
            row.Cells(0).Value = assignment.target.groupId

            ' add assignment
            row.Cells(1).Value = assignment

            ' group name, the id until it is resolved
            row.Cells(2).Value = If(String.IsNullOrEmpty(row.Cells(2).Value), assignment.target.groupId, row.Cells(2).Value)
            ' Tenant-wide targets get fixed labels in both the name and mode cells, so column 3
            ' clicks on them match no case in EditAssignment.
            If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allDevicesAssignmentTarget Then
                ' specific group type
                row.Cells(2).Value = "All Devices"
                row.Cells(3).Value = "All Devices"
            ElseIf assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget Then
                ' specific group type
                row.Cells(2).Value = "All Users"
                row.Cells(3).Value = "All Users"
            ElseIf assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.groupAssignmentTarget Then
                ' mode Included/Excluded
                row.Cells(3).Value = "Included"
            ElseIf assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget Then
                ' mode Included/Excluded
                row.Cells(3).Value = "Excluded"
            End If

            ' Notification
            If assignment.settings IsNot Nothing Then
                ' A notification value outside the three handled cases leaves the cell's previous
                ' text as it was.
                Select Case assignment.settings.notifications
                    Case mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showAll
                        row.Cells(4).Value = "Show all"
                    Case mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showReboot
                        row.Cells(4).Value = "Show restarts"
                    Case mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.hideAll
                        row.Cells(4).Value = "Hide all"
                End Select
            Else
                row.Cells(4).Value = ""
            End If

            ' availability
            If assignment.settings IsNot Nothing AndAlso assignment.settings.installTimeSettings IsNot Nothing AndAlso assignment.settings.installTimeSettings.startDateTime.HasValue Then
                ' A start time shows as the date value. Without one the cell reads "ASAP", except
                ' for exclusions, which get an empty cell because they have no schedule.
                row.Cells(5).Value = assignment.settings.installTimeSettings.startDateTime.Value
            Else
                If assignment.target IsNot Nothing AndAlso assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget Then
                    row.Cells(5).Value = ""
                Else
                    row.Cells(5).Value = "ASAP"
                End If
            End If

            ' deadline
            If assignment.intent = MobileAppAssignment.installIntent.available Then
                ' Available assignments and exclusions show no deadline. Other rows show the
                ' deadline date, or "ASAP" when none is set.
                row.Cells(6).Value = ""
            ElseIf assignment.target IsNot Nothing AndAlso assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget Then
                row.Cells(6).Value = ""
            Else
                If assignment.settings IsNot Nothing AndAlso assignment.settings.installTimeSettings IsNot Nothing AndAlso assignment.settings.installTimeSettings.deadlineDateTime.HasValue Then
                    row.Cells(6).Value = assignment.settings.installTimeSettings.deadlineDateTime.Value
                Else
                    row.Cells(6).Value = "ASAP"
                End If
            End If

            ' restart gp
            If assignment.settings IsNot Nothing Then
                ' "Enabled" means a grace period value is present. Missing settings, missing
                ' restart settings and a missing grace period all show "Disabled".
                If assignment.settings.restartSettings IsNot Nothing AndAlso assignment.settings.restartSettings.gracePeriodInMinutes IsNot Nothing Then
                    row.Cells(7).Value = "Enabled"
                Else
                    row.Cells(7).Value = "Disabled"
                End If
            Else
                row.Cells(7).Value = "Disabled"
            End If

        Catch ex As Exception
            ' Any failure while filling, such as an assignment with no target, is logged, and the
            ' half-filled row is removed so Assignments never reads a broken row. This also
            ' applies when a click redraws an existing row.
            Logger.Write($"An error occurred while adding an assignment to the table: {ex.Message}", Logger.Severity.errr)
            Try
                ' The removal is wrapped on its own so that a failure there, such as a row not
                ' attached to any grid, is ignored and the message is skipped.
                row.DataGridView.Rows.Remove(row)
                MessageBox.Show("An assignment cannot be displayed. It has been removed.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch exRemoveError As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the background thread. It connects once, then resolves every row of all three grids
    ''' in turn. Cell reads and writes go through Me.Invoke so they run on the UI thread, while the
    ''' server lookups themselves run on this thread.
    ''' </summary>
    Private Sub ResolveGroupName()
        ' connect to intune and resolve the group names
        Try
            ' A connect failure skips every lookup and goes straight to the outer handler, so the
            ' rows keep showing ids or the labels set by PopulateRow.
            _intuneSrv.Connect(IntuneLogin, IntunePassword)

            ' available
            For Each row As DataGridViewRow In SnapshotRows(DgvAvailable)
                ' Each row has its own error handling, so a row whose id cannot be read or
                ' resolved keeps its current name and the loop carries on with the next row.
                Try
                    Dim id As String = CStr(Me.Invoke(New Func(Of String)(Function() row.Cells("AvailableGroupId").Value.ToString())))
                    ' The lookup runs between two UI calls, so the grid stays responsive while the
                    ' server answers.
                    Dim name = _intuneSrv.GetGroupName(id)
                    ' The captured row is updated in place. A row removed by the user in the
                    ' meantime is no longer in the grid, so the write does not show.
                    Me.Invoke(New MethodInvoker(Sub() row.Cells("AvailableGroupName").Value = name))
                Catch
                End Try
            Next

            ' required
            For Each row As DataGridViewRow In SnapshotRows(DgvRequired)
                Try
                    Dim id As String = CStr(Me.Invoke(New Func(Of String)(Function() row.Cells("RequiredGroupId").Value.ToString())))
                    Dim name = _intuneSrv.GetGroupName(id)
                    Me.Invoke(New MethodInvoker(Sub() row.Cells("RequiredGroupName").Value = name))
                Catch
                End Try
            Next

            ' uninstall
            For Each row As DataGridViewRow In SnapshotRows(DgvUninstall)
                Try
                    Dim id As String = CStr(Me.Invoke(New Func(Of String)(Function() row.Cells("UninstallGroupId").Value.ToString())))
                    Dim name = _intuneSrv.GetGroupName(id)
                    Me.Invoke(New MethodInvoker(Sub() row.Cells("UninstallGroupName").Value = name))
                Catch ex As Exception
                End Try
            Next

        Catch ex As Exception
            ' Exception means that couldn't connect to intune
            Logger.Write($"Cannot connect to Intune: {ex.Message}", Logger.Severity.errr)
            MessageBox.Show($"Unable to resolve Azure security group name: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the row list on the UI thread, so the resolver loops over a fixed list even if rows
    ''' are added or removed while it runs. Rows added after the copy are not resolved, which is why
    ''' the Add handlers set names themselves.
    ''' </summary>
    Private Function SnapshotRows(dgv As DataGridView) As List(Of DataGridViewRow)
        Return DirectCast(Me.Invoke(New Func(Of List(Of DataGridViewRow))(Function() dgv.Rows.Cast(Of DataGridViewRow)().ToList())), List(Of DataGridViewRow))
    End Function


    ''' <summary>
    ''' The Remove button is usable only while at least one row is selected; the other two grids
    ''' follow the same rule.
    ''' </summary>
    Private Sub DgvAvailable_SelectionChanged(sender As Object, e As EventArgs) Handles DgvAvailable.SelectionChanged
        ' enable/disabled remove button
        BtnRemoveAvailableAssignment.Enabled = DgvAvailable.SelectedRows.Count <> 0
    End Sub

    ''' <summary>
    ''' Edits the clicked row's assignment, then redraws the whole row so cells that depend on each
    ''' other stay consistent, for example mode, notification and schedule after an exclusion
    ''' toggle.
    ''' </summary>
    Private Sub DgvAvailable_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DgvAvailable.CellContentClick
        ' Row index -1 is the column header row, which has no assignment to edit.
        If e.RowIndex <> -1 Then
            Dim currentCell As DataGridViewCell = DgvAvailable.Rows(e.RowIndex).Cells(e.ColumnIndex)
            Dim assignment As MobileAppAssignment = DirectCast(DgvAvailable.Rows(e.RowIndex).Cells("AvailableAssignment").Value, MobileAppAssignment)
            EditAssignment(e.ColumnIndex, currentCell, assignment)
            PopulateRow(DgvAvailable.Rows(e.RowIndex), assignment)
        End If
    End Sub

    Private Sub DgvRequired_SelectionChanged(sender As Object, e As EventArgs) Handles DgvRequired.SelectionChanged
        ' enable/disabled remove button
        BtnRemoveRequiredAssignment.Enabled = DgvRequired.SelectedRows.Count <> 0
    End Sub

    ''' <summary>
    ''' Same edit-and-redraw flow as the available grid, using the required grid's columns.
    ''' </summary>
    Private Sub DgvRequired_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DgvRequired.CellContentClick
        If e.RowIndex <> -1 Then
            Dim currentCell As DataGridViewCell = DgvRequired.Rows(e.RowIndex).Cells(e.ColumnIndex)
            Dim assignment As MobileAppAssignment = DirectCast(DgvRequired.Rows(e.RowIndex).Cells("RequiredAssignment").Value, MobileAppAssignment)
            EditAssignment(e.ColumnIndex, currentCell, assignment)
            PopulateRow(DgvRequired.Rows(e.RowIndex), assignment)
        End If
    End Sub

    Private Sub DgvUninstall_SelectionChanged(sender As Object, e As EventArgs) Handles DgvUninstall.SelectionChanged
        ' enable/disabled remove button
        BtnRemoveUninstallAssignment.Enabled = DgvUninstall.SelectedRows.Count <> 0
    End Sub

    ''' <summary>
    ''' Same edit-and-redraw flow as the available grid, using the uninstall grid's columns.
    ''' </summary>
    Private Sub DgvUninstall_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DgvUninstall.CellContentClick
        If e.RowIndex <> -1 Then
            Dim currentCell As DataGridViewCell = DgvUninstall.Rows(e.RowIndex).Cells(e.ColumnIndex)
            Dim assignment As MobileAppAssignment = DirectCast(DgvUninstall.Rows(e.RowIndex).Cells("UninstallAssignment").Value, MobileAppAssignment)
            EditAssignment(e.ColumnIndex, currentCell, assignment)
            PopulateRow(DgvUninstall.Rows(e.RowIndex), assignment)
        End If
    End Sub

    ''' <summary>
    ''' Adds the groups picked in the selector to the available grid. A group is skipped when a
    ''' group or exclusion row with the same id is already in this grid, and All Users is added at
    ''' most once. This handler consults only IsAllUserSelected and never the All Devices choice.
    ''' </summary>
    Private Sub BtnAddAvailableAssignment_Click(sender As Object, e As EventArgs) Handles BtnAddAvailableAssignment.Click
        ' show group selector, filter will show groups that are not selected
        Dim frm As New FrmAzureGroupSelector(_intuneSrv, False, GetSelectedGroupList())
        If frm.ShowDialog() = DialogResult.OK Then
            ' add selected group (if not existing)
            For Each group As AzureGroup In frm.SelectedGroups
                Dim exists As Boolean = False
                For Each row As DataGridViewRow In DgvAvailable.Rows
                    Dim assignment As MobileAppAssignment = DirectCast(row.Cells("AvailableAssignment").Value, MobileAppAssignment)

                    ' Only group and exclusion rows take part in the id check; rows for
                    ' tenant-wide targets are passed over.
                    If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.groupAssignmentTarget OrElse assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget Then
                        ' String.Compare with no options is case-sensitive, so ids that differ
                        ' only in letter case count as different groups.
                        If String.Compare(row.Cells("AvailableGroupId").Value.ToString(), group.id) = 0 Then
                            exists = True
                            Exit For
                        End If
                    End If
                Next
                If Not exists Then
                    ' add
                    Dim newAssignment = New MobileAppAssignment() With
                        {
                            .intent = MobileAppAssignment.installIntent.available,
                            .settings = New mobileAppAssignmentSettings,
                            .target = New deviceAndAppManagementAssignmentTarget With {.groupId = group.id}
                        }
                    Dim addRow As DataGridViewRow = AddAssignment(DgvAvailable, newAssignment)
                    ' The selector already knows the display name, so it is written straight away
                    ' over the id that PopulateRow placed in the name cell.
                    addRow.Cells("AvailableGroupName").Value = group.displayName
                End If
            Next

            ' A tenant-wide row is matched by its target type, not by id, so a second All Users
            ' row cannot be added.
            If frm.IsAllUserSelected Then
                Dim exists As Boolean = False
                For Each row As DataGridViewRow In DgvAvailable.Rows
                    Dim assignment As MobileAppAssignment = DirectCast(row.Cells("AvailableAssignment").Value, MobileAppAssignment)
                    If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget Then
                        exists = True
                        Exit For
                    End If
                Next
                If Not exists Then
                    ' add
                    Dim newAssignment = New MobileAppAssignment() With
                        {
                            .intent = MobileAppAssignment.installIntent.available,
                            .settings = New mobileAppAssignmentSettings,
                            .target = New deviceAndAppManagementAssignmentTarget With {.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget}
                        }
                    Dim addRow As DataGridViewRow = AddAssignment(DgvAvailable, newAssignment)
                    addRow.Cells("AvailableGroupName").Value = "All Users"
                End If
            End If
        End If
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Same flow as the available handler, creating required assignments. It also handles the All
    ''' Devices choice, with the same one-row-per-target-type rule.
    ''' </summary>
    Private Sub BtnAddRequiredAssignment_Click(sender As Object, e As EventArgs) Handles BtnAddRequiredAssignment.Click
        Dim frm As New FrmAzureGroupSelector(_intuneSrv, True, GetSelectedGroupList())
        If frm.ShowDialog = DialogResult.OK Then
            ' add selected group (if not existing)
            For Each group As AzureGroup In frm.SelectedGroups
                Dim exists As Boolean = False
                For Each row As DataGridViewRow In DgvRequired.Rows
                    Dim assignment As MobileAppAssignment = DirectCast(row.Cells("RequiredAssignment").Value, MobileAppAssignment)
                    If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.groupAssignmentTarget OrElse assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget Then
                        If String.Compare(row.Cells("RequiredGroupId").Value.ToString(), group.id) = 0 Then
                            exists = True
                            Exit For
                        End If
                    End If
                Next
                If Not exists Then
                    ' add
                    Dim newAssignment = New MobileAppAssignment() With
                        {
                            .intent = MobileAppAssignment.installIntent.required,
                            .settings = New mobileAppAssignmentSettings,
                            .target = New deviceAndAppManagementAssignmentTarget With {.groupId = group.id}
                        }
                    Dim addRow As DataGridViewRow = AddAssignment(DgvRequired, newAssignment)
                    addRow.Cells("RequiredGroupName").Value = group.displayName
                End If
            Next
        End If

        ' This check and the All Devices one below run only when the selector returned OK.
        If frm.DialogResult = DialogResult.OK AndAlso frm.IsAllUserSelected Then
            Dim exists As Boolean = False
            For Each row As DataGridViewRow In DgvRequired.Rows
                Dim assignment As MobileAppAssignment = DirectCast(row.Cells("RequiredAssignment").Value, MobileAppAssignment)
                If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget Then
                    exists = True
                    Exit For
                End If
            Next
            If Not exists Then
                ' add
                Dim newAssignment = New MobileAppAssignment() With {
                    .intent = MobileAppAssignment.installIntent.required,
                    .settings = New mobileAppAssignmentSettings,
                    .target = New deviceAndAppManagementAssignmentTarget With {.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget}
                    }
                Dim addRow As DataGridViewRow = AddAssignment(DgvRequired, newAssignment)
                addRow.Cells("RequiredGroupName").Value = "All Users"
            End If
        End If

        ' Same once-only check as All Users, keyed on the all-devices target type.
        If frm.DialogResult = DialogResult.OK AndAlso frm.IsAllDevicesSelected Then
            Dim exists As Boolean = False
            For Each row As DataGridViewRow In DgvRequired.Rows
                Dim assignment As MobileAppAssignment = DirectCast(row.Cells("RequiredAssignment").Value, MobileAppAssignment)
                If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allDevicesAssignmentTarget Then
                    exists = True
                    Exit For
                End If
            Next
            If Not exists Then
                ' add
                Dim newAssignment = New MobileAppAssignment() With {
                    .intent = MobileAppAssignment.installIntent.required,
                    .settings = New mobileAppAssignmentSettings,
                    .target = New deviceAndAppManagementAssignmentTarget With {.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allDevicesAssignmentTarget}
                    }
                Dim addRow As DataGridViewRow = AddAssignment(DgvRequired, newAssignment)
                addRow.Cells("RequiredGroupName").Value = "All Devices"
            End If
        End If
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Same flow as the required handler, creating uninstall assignments in the uninstall grid.
    ''' </summary>
    Private Sub BtnAddUninstallAssignment_Click(sender As Object, e As EventArgs) Handles BtnAddUninstallAssignment.Click
        Dim frm As New FrmAzureGroupSelector(_intuneSrv, True, GetSelectedGroupList())
        If frm.ShowDialog = DialogResult.OK Then
            ' add selected group (if not existing)
            For Each group As AzureGroup In frm.SelectedGroups
                Dim exists As Boolean = False
                For Each row As DataGridViewRow In DgvUninstall.Rows
                    Dim assignment As MobileAppAssignment = DirectCast(row.Cells("UninstallAssignment").Value, MobileAppAssignment)
                    If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.groupAssignmentTarget OrElse assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget Then
                        If String.Compare(row.Cells("UninstallGroupId").Value.ToString(), group.id) = 0 Then
                            exists = True
                            Exit For
                        End If
                    End If
                Next
                If Not exists Then
                    ' add
                    Dim newAssignment = New MobileAppAssignment() With {
                        .intent = MobileAppAssignment.installIntent.uninstall,
                        .settings = New mobileAppAssignmentSettings,
                        .target = New deviceAndAppManagementAssignmentTarget With {.groupId = group.id}
                    }
                    Dim addRow As DataGridViewRow = AddAssignment(DgvUninstall, newAssignment)
                    addRow.Cells("UninstallGroupName").Value = group.displayName
                End If
            Next
        End If

        ' This check and the All Devices one below run only when the selector returned OK.
        If frm.DialogResult = DialogResult.OK AndAlso frm.IsAllUserSelected Then
            Dim exists As Boolean = False
            For Each row As DataGridViewRow In DgvUninstall.Rows
                Dim assignment As MobileAppAssignment = DirectCast(row.Cells("UninstallAssignment").Value, MobileAppAssignment)
                If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget Then
                    exists = True
                    Exit For
                End If
            Next
            If Not exists Then
                ' add
                Dim newAssignment = New MobileAppAssignment() With {
                    .intent = MobileAppAssignment.installIntent.uninstall,
                    .settings = New mobileAppAssignmentSettings,
                    .target = New deviceAndAppManagementAssignmentTarget With {.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget}
                }
                Dim addRow As DataGridViewRow = AddAssignment(DgvUninstall, newAssignment)
                addRow.Cells("UninstallGroupName").Value = "All Users"
            End If
        End If

        If frm.DialogResult = DialogResult.OK AndAlso frm.IsAllDevicesSelected Then
            Dim exists As Boolean = False
            For Each row As DataGridViewRow In DgvUninstall.Rows
                Dim assignment As MobileAppAssignment = DirectCast(row.Cells("UninstallAssignment").Value, MobileAppAssignment)
                If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allDevicesAssignmentTarget Then
                    exists = True
                    Exit For
                End If
            Next
            If Not exists Then
                ' add
                Dim newAssignment = New MobileAppAssignment() With {
                    .intent = MobileAppAssignment.installIntent.uninstall,
                    .settings = New mobileAppAssignmentSettings,
                    .target = New deviceAndAppManagementAssignmentTarget With {.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allDevicesAssignmentTarget}
                }
                Dim addRow As DataGridViewRow = AddAssignment(DgvUninstall, newAssignment)
                addRow.Cells("UninstallGroupName").Value = "All Devices"
            End If
        End If
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Removes every selected row from the available grid. Any exception is swallowed, leaving
    ''' whatever rows were not yet removed.
    ''' </summary>
    Private Sub BtnRemoveAvailableAssignment_Click(sender As Object, e As EventArgs) Handles BtnRemoveAvailableAssignment.Click
        Try
            ' Selected rows are copied to a list first, because removing rows while looping over
            ' SelectedRows would change that collection during the loop.
            Dim rows As New List(Of DataGridViewRow)
            For Each row As DataGridViewRow In DgvAvailable.SelectedRows
                rows.Add(row)
            Next

            ' remove
            For Each row As DataGridViewRow In rows
                DgvAvailable.Rows.Remove(row)
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnRemoveRequiredAssignment_Click(sender As Object, e As EventArgs) Handles BtnRemoveRequiredAssignment.Click
        Try
            Dim rows As New List(Of DataGridViewRow)
            For Each row As DataGridViewRow In DgvRequired.SelectedRows
                rows.Add(row)
            Next

            ' remove
            For Each row As DataGridViewRow In rows
                DgvRequired.Rows.Remove(row)
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnRemoveUninstallAssignment_Click(sender As Object, e As EventArgs) Handles BtnRemoveUninstallAssignment.Click
        Try
            Dim rows As New List(Of DataGridViewRow)
            For Each row As DataGridViewRow In DgvUninstall.SelectedRows
                rows.Add(row)
            Next

            ' remove
            For Each row As DataGridViewRow In rows
                DgvUninstall.Rows.Remove(row)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Setting DialogResult on a form shown modally closes it. The caller then reads Assignments.
    ''' </summary>
    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Starts the resolver only once the form is shown, so the grids are filled and the form has a
    ''' window handle that Me.Invoke can marshal calls to.
    ''' </summary>
    Private Sub FrmManageAssignments_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' need to resolve group name if exists
        _groupNameResolverThread = New Thread(AddressOf ResolveGroupName)
        ' The thread is not set as a background thread, and nothing in this form stops it when the
        ' dialog closes.
        _groupNameResolverThread.Start()
    End Sub
End Class
End Namespace
