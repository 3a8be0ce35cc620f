' Backs a modal dialog that edits an app's Intune assignments in three grids, one each for
' available, required and uninstall intent. The constructors fill the grids from existing
' assignments. Each row keeps its assignment object in a hidden cell, which PopulateRow renders
' into display text; cell clicks cycle or edit that object and then render the row again. Group
' selection and filter editing go through other dialogs that share one server connection, built in
' the constructor. When the form is shown it checks the API roles, then starts a background thread
' that looks up group and filter names and writes them back on the UI thread; the Assignments
' property rebuilds the result from the rows when the caller reads it.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports AlroRex.Intune
Imports PelbeFen
Imports PelbeFen.Enums
Imports VellaRix
Imports TordeNia.Intune

''' <summary>
''' All three grids share one row layout: cell 0 group id, 1 the assignment object, 2 group name, 3
''' include or exclude, 4 notifications, 5 delivery priority, 6 availability, 7 deadline, 8 restart
''' grace period, 9 filter mode, 10 filter name, 11 filter id. PopulateRow and EditAssignment
''' address cells by these indexes, while other code uses column names prefixed with Available,
''' Required or Uninstall.
''' </summary>
Public Class FrmManageAssignments

    ''' <summary>
    ''' Claims returned when connecting in the Shown handler; their values are checked for the
    ''' group-read and filter-read permissions.
    ''' </summary>
    Private _apiRoles As IEnumerable(Of Security.Claims.Claim)
    ''' <summary>
    ''' True only when the filter-read permission was found. Without it the filter editor is
    ''' blocked, and ResolveFilterName shows the raw filter id instead of a looked-up name.
    ''' </summary>
    Private _filterApiState As Boolean
    ''' <summary>
    ''' Set from showAzureFilters. It controls whether the filter mode and name columns are visible
    ''' and whether the background thread resolves filter names.
    ''' </summary>
    Private _filterVisibleLicenseState As Boolean
    ''' <summary>
    ''' Background worker that runs ResolveGroupName once after the form is shown.
    ''' </summary>
    Private _groupNameResolverThread As Thread
    ''' <summary>
    ''' One connection, used by this form and handed to the group selector and filter editor
    ''' dialogs.
    ''' </summary>
    Private _intuneSrv As IntuneServer

    ''' <summary>
    ''' Does the setup that both public constructors share: title, server connection, flags and
    ''' layout. It adds no rows.
    ''' </summary>
    Public Sub New(tenant As Tenant, installTimeManagementMethod As mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime, enforceAssignments As Boolean, hideAvailableTab As Boolean, hideAdditionalOptions As Boolean, target As String, webProxy As Net.IWebProxy, Optional showAzureFilters As Boolean = False)
        'This call is required by the designer.
        InitializeComponent()

        ' Example: target "AppX" gives "Manage Assignments for AppX", while an empty or null
        ' target leaves only "Manage Assignments".
        Me.Text = $"Manage Assignments{IIf(String.IsNullOrEmpty(target), String.Empty, $" for {target}")}"

        ' Written to the backing field because the property is read-only. It decides whether
        ' PopulateRow shows absolute dates or day and time offsets.
        _InstallTimeManagementMethod = installTimeManagementMethod

        ' Built before any event handler can run, since the Shown handler, the group selector and
        ' the filter editor all use this instance.
        _intuneSrv = IntuneServerBuilder.Create(tenant.AuthenticationSettings) _
            .WithInternetProxy(webProxy) _
            .BuildWithoutContentUploadCapability(True)
        _DisplayedTenant = tenant

        ' Hiding the available tab also turns on targeting-update mode. In that mode Assignments
        ' leaves out the available grid, and new All Users rows start with restart notifications.
        _IsTargetingUpdate = hideAvailableTab
        ' Stored only in the checkbox, so the value the caller reads later is whatever the user
        ' left checked.
        Me.EnforceIntuneAssignments = enforceAssignments
        _filterVisibleLicenseState = showAzureFilters

        ' Collapsing layout rows 3 to 5 to zero height removes the space of the hidden label, grid
        ' and buttons rather than leaving a gap.
        If hideAvailableTab Then
            LblAvailableForEnrolledDevices.Visible = False
            DgvAvailable.Visible = False
            BtnAddAvailableAssignment.Visible = False
            BtnRemoveAvailableAssignment.Visible = False
            TableLayoutPanel1.RowStyles(3).SizeType = SizeType.Absolute
            TableLayoutPanel1.RowStyles(3).Height = 0
            TableLayoutPanel1.RowStyles(4).SizeType = SizeType.Absolute
            TableLayoutPanel1.RowStyles(4).Height = 0
            TableLayoutPanel1.RowStyles(5).SizeType = SizeType.Absolute
            TableLayoutPanel1.RowStyles(5).Height = 0
        End If

        ' Layout row 10 holds the additional options; the group is both disabled and collapsed to
        ' zero height.
        If hideAdditionalOptions Then
            GroupBox1.Enabled = False
            TableLayoutPanel1.RowStyles(10).SizeType = SizeType.Absolute
            TableLayoutPanel1.RowStyles(10).Height = 0
        End If
    End Sub

    ''' <summary>
    ''' After the shared setup, loads existing assignments into the grid that matches each intent.
    ''' An intent outside the three cases is dropped. Available ones are also dropped when the
    ''' available tab is hidden, so they are missing from Assignments afterwards as well.
    ''' </summary>
    Public Sub New(tenant As Tenant, installTimeManagementMethod As mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime, assignments As List(Of MobileAppAssignment), webProxy As Net.IWebProxy, target As String, Optional enforceAssignments As Boolean = False, Optional hideAvailableTab As Boolean = False, Optional hideAdditionalOptions As Boolean = False, Optional showAzureFilters As Boolean = False)
        Me.New(tenant, installTimeManagementMethod, enforceAssignments, hideAvailableTab, hideAdditionalOptions, target, webProxy, showAzureFilters)

        For Each item In assignments
            Select Case item.intent
                Case MobileAppAssignment.installIntent.available
                    If hideAvailableTab Then Continue For
                    AddAssignment(DgvAvailable, item)
                Case MobileAppAssignment.installIntent.required
                    AddAssignment(DgvRequired, item)
                Case MobileAppAssignment.installIntent.uninstall
                    AddAssignment(DgvUninstall, item)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' This constructor is only for use by the designer
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Rebuilt from the grid rows on each read, in available, required, uninstall order, using the
    ''' objects kept in each row's assignment cell; Clean() is called on each one first. Available
    ''' rows are skipped in targeting-update mode. GetSelectedGroupList and SetAvailableTargetType
    ''' read this property too, so those calls also run Clean() on every row's assignment.
    ''' </summary>
    Public ReadOnly Property Assignments As MobileAppAssignmentCollection
        Get
            Dim allAssignments = New MobileAppAssignmentCollection

            If Not _IsTargetingUpdate Then
                For Each availableRow As DataGridViewRow In DgvAvailable.Rows
                    Dim assignment = CType(availableRow.Cells("AvailableAssignment").Value, MobileAppAssignment)
                    assignment.Clean()
                    allAssignments.Items.Add(assignment)
                Next
            End If

            For Each requiredRow As DataGridViewRow In DgvRequired.Rows
                Dim assignment = CType(requiredRow.Cells("RequiredAssignment").Value, MobileAppAssignment)
                assignment.Clean()
                allAssignments.Items.Add(assignment)
            Next

            For Each uninstallRow As DataGridViewRow In DgvUninstall.Rows
                Dim assignment = CType(uninstallRow.Cells("UninstallAssignment").Value, MobileAppAssignment)
                assignment.Clean()
                allAssignments.Items.Add(assignment)
            Next

            Return allAssignments
        End Get
    End Property

    ''' <summary>
    ''' Has no field of its own; get and set go straight to the override checkbox.
    ''' </summary>
    Public Property EnforceIntuneAssignments As Boolean
        Set(value As Boolean)
            ChkBox_OverrideAssignment.Checked = value
        End Set
        Get
            Return ChkBox_OverrideAssignment.Checked
        End Get
    End Property

    ''' <summary>
    ''' Tenant passed to the constructor. Its authentication settings are used again when the form
    ''' is shown, to fetch the API roles.
    ''' </summary>
    Private ReadOnly Property DisplayedTenant As Tenant

    ''' <summary>
    ''' In offset mode, availability and deadline are shown as relative days and a time of day;
    ''' other modes show the stored date and time.
    ''' </summary>
    Private ReadOnly Property InstallTimeManagementMethod As mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime
    Private ReadOnly Property IntuneLogin As String = String.Empty
    Private ReadOnly Property IntunePassword As String = String.Empty
    ''' <summary>
    ''' Set from hideAvailableTab in the constructor.
    ''' </summary>
    Private ReadOnly Property IsTargetingUpdate As Boolean = False
#End Region ' Properties

    ''' <summary>
    ''' Opens the given address with the shell's default handler. Any failure is shown in an error
    ''' box instead of being thrown to the caller.
    ''' </summary>
    Friend Shared Sub StartNewProcess(ByRef url As String)
        Try
            Process.Start(url)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the dialog-side intent type to the assignment's own intent enum. Values outside the
    ''' three known cases throw ArgumentOutOfRangeException.
    ''' </summary>
    Private Function ResolveIntent(intent As IntuneAssignmentIntentType) As MobileAppAssignment.installIntent
        Select Case intent
            Case IntuneAssignmentIntentType.AvailableAssignment
                Return MobileAppAssignment.installIntent.available
            Case IntuneAssignmentIntentType.RequiredAssignment
                Return MobileAppAssignment.installIntent.required
            Case IntuneAssignmentIntentType.UninstallAssignment
                Return MobileAppAssignment.installIntent.uninstall
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(intent), $"Unable to map provided {NameOf(IntuneAssignmentIntentType)} to {NameOf(MobileAppAssignment.installIntent)}")
        End Select
    End Function

    ''' <summary>
    ''' Adds at most one All Devices row to the grid for the intent. The loop stops at the first row
    ''' that already targets all devices, and in that case nothing is added.
    ''' </summary>
    Private Sub AddAllDeviceAssignments(intent As IntuneAssignmentIntentType, groups As List(Of AzureGroup))
        Dim dgvIntent As Tuple(Of String, DataGridView) = GetDgvIntent(intent)
        Dim intentName = dgvIntent.Item1
        Dim dgvView = dgvIntent.Item2

        Dim isAllDevicesAlreadyAdded = False

        For Each item As DataGridViewRow In dgvView.Rows
            Dim assignment = CType(item.Cells($"{intentName}Assignment").Value, MobileAppAssignment)
            If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.AllDevices Then
                isAllDevicesAlreadyAdded = True
                Exit For
            End If
        Next

        If Not isAllDevicesAlreadyAdded Then
            ' Settings are created here, unlike for excluded groups, so the editor columns have an
            ' object to work on.
            Dim assignment As New MobileAppAssignment() With {
                           .intent = ResolveIntent(intent),
                           .settings = New mobileAppAssignmentSettings,
                           .target = New deviceAndAppManagementAssignmentTarget With {
                                 .TargetType = deviceAndAppManagementAssignmentTarget.GroupType.AllDevices
                           }
}

            Dim newRow = AddAssignment(dgvView, assignment)
            newRow.Cells($"{intentName}GroupName").Value = "All Devices"
        End If
    End Sub

    ''' <summary>
    ''' Same rule as AddAllDeviceAssignments, for the All Users target: one such row per grid.
    ''' </summary>
    Private Sub AddAllUserAssignments(intent As IntuneAssignmentIntentType, groups As List(Of AzureGroup))
        Dim dgvIntent As Tuple(Of String, DataGridView) = GetDgvIntent(intent)
        Dim intentName = dgvIntent.Item1
        Dim dgvView = dgvIntent.Item2

        Dim isAllUsersAlreadyAdded = False

        For Each item As DataGridViewRow In dgvView.Rows
            Dim assignment = CType(item.Cells($"{intentName}Assignment").Value, MobileAppAssignment)
            If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.AllUsers Then
                isAllUsersAlreadyAdded = True
                Exit For
            End If
        Next

        If Not isAllUsersAlreadyAdded Then
            Dim assignment As New MobileAppAssignment() With {
                           .intent = ResolveIntent(intent),
                           .settings = New mobileAppAssignmentSettings(),
                           .target = New deviceAndAppManagementAssignmentTarget With {
                                 .TargetType = deviceAndAppManagementAssignmentTarget.GroupType.AllUsers
                           }
}
            ' In targeting-update mode a new All Users row starts with showReboot, which
            ' PopulateRow displays as "Show restarts".
            If Me.IsTargetingUpdate Then
                assignment.settings.notifications = mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showReboot
            End If

            Dim newRow = AddAssignment(dgvView, assignment)
            newRow.Cells($"{intentName}GroupName").Value = "All Users"
        End If


    End Sub

    ''' <summary>
    ''' Appends a blank row and fills it through PopulateRow. The returned row lets callers set the
    ''' group name cell afterwards.
    ''' </summary>
    Private Function AddAssignment(ByRef dgv As DataGridView, ByRef assignment As MobileAppAssignment) As DataGridViewRow
        Dim index = dgv.Rows.Add
        PopulateRow(dgv.Rows(index), assignment)
        Return dgv.Rows(index)
    End Function

    ''' <summary>
    ''' Adds one row per selected group, unless the grid already has an include or exclude row for
    ''' the same group id. The id check uses String.Compare, which is case-sensitive.
    ''' </summary>
    Private Sub AddAssignments(intent As IntuneAssignmentIntentType, groups As List(Of AzureGroup))
        Dim dgvIntent As Tuple(Of String, DataGridView) = GetDgvIntent(intent)
        Dim intentName = dgvIntent.Item1
        Dim dgvView = dgvIntent.Item2

        For Each group In groups
            Dim isGroupAlreadyAdded = False

            For Each item As DataGridViewRow In dgvView.Rows
                Dim assignment = CType(item.Cells($"{intentName}Assignment").Value, MobileAppAssignment)
                ' Only include and exclude rows count as duplicates; All Users and All Devices
                ' rows are not compared.
                If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup OrElse assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup Then
                    If String.Compare(item.Cells($"{intentName}GroupId").Value.ToString(), group.id) = 0 Then
                        isGroupAlreadyAdded = True
                        Exit For
                    End If
                End If
            Next

            If Not isGroupAlreadyAdded Then
                ' The target type comes from SetAvailableTargetType, which looks across all three
                ' grids. Example: if group G is already included in the Required grid, adding G to
                ' the Uninstall grid creates an Excluded row.
                Dim assignment As New MobileAppAssignment() With {
                               .intent = intent,
                               .target = New deviceAndAppManagementAssignmentTarget With {
                               .groupId = group.id,
                               .TargetType = SetAvailableTargetType(group.id)
                               }
                               }

                ' Excluded rows get no settings object. PopulateRow then shows empty
                ' notifications, "n/a" delivery priority, and "n/a" for availability and deadline.
                assignment.settings = CType(IIf(assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup, Nothing, New mobileAppAssignmentSettings), mobileAppAssignmentSettings)

                Dim newRow = AddAssignment(dgvView, assignment)
                ' Written after PopulateRow, which put the group id in this cell. The display name
                ' replaces the id and, once non-empty, is kept when the row is rendered again.
                newRow.Cells($"{intentName}GroupName").Value = group.displayName
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens the group selector with the assignments it should treat as already chosen. It then
    ''' adds the picked groups, followed by the All Users and All Devices rows if those were ticked;
    ''' Cancel leaves the grid unchanged.
    ''' </summary>
    Private Sub BtnAddAvailableAssignment_Click(sender As Object, e As EventArgs) Handles BtnAddAvailableAssignment.Click
        Dim dlgGroupSelector As New FrmAzureGroupSelector(_intuneSrv, GetSelectedGroupList(IntuneAssignmentIntentType.AvailableAssignment))

        If dlgGroupSelector.ShowDialog() = DialogResult.OK Then
            AddAssignments(IntuneAssignmentIntentType.AvailableAssignment, dlgGroupSelector.SelectedGroups)
            If dlgGroupSelector.IsAllUserSelected Then
                AddAllUserAssignments(IntuneAssignmentIntentType.AvailableAssignment, dlgGroupSelector.SelectedGroups)
            End If
            If dlgGroupSelector.IsAllDevicesSelected Then
                AddAllDeviceAssignments(IntuneAssignmentIntentType.AvailableAssignment, dlgGroupSelector.SelectedGroups)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the available button, for the required grid.
    ''' </summary>
    Private Sub BtnAddRequiredAssignment_Click(sender As Object, e As EventArgs) Handles BtnAddRequiredAssignment.Click
        Dim dlgGroupSelector As New FrmAzureGroupSelector(_intuneSrv, GetSelectedGroupList(IntuneAssignmentIntentType.RequiredAssignment))

        If dlgGroupSelector.ShowDialog() = DialogResult.OK Then
            AddAssignments(IntuneAssignmentIntentType.RequiredAssignment, dlgGroupSelector.SelectedGroups)
            If dlgGroupSelector.IsAllUserSelected Then
                AddAllUserAssignments(IntuneAssignmentIntentType.RequiredAssignment, dlgGroupSelector.SelectedGroups)
            End If
            If dlgGroupSelector.IsAllDevicesSelected Then
                AddAllDeviceAssignments(IntuneAssignmentIntentType.RequiredAssignment, dlgGroupSelector.SelectedGroups)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the available button, for the uninstall grid.
    ''' </summary>
    Private Sub BtnAddUninstallAssignment_Click(sender As Object, e As EventArgs) Handles BtnAddUninstallAssignment.Click
        Dim dlgGroupSelector As New FrmAzureGroupSelector(_intuneSrv, GetSelectedGroupList(IntuneAssignmentIntentType.UninstallAssignment))

        If dlgGroupSelector.ShowDialog() = DialogResult.OK Then
            AddAssignments(IntuneAssignmentIntentType.UninstallAssignment, dlgGroupSelector.SelectedGroups)
            If dlgGroupSelector.IsAllUserSelected Then
                AddAllUserAssignments(IntuneAssignmentIntentType.UninstallAssignment, dlgGroupSelector.SelectedGroups)
            End If
            If dlgGroupSelector.IsAllDevicesSelected Then
                AddAllDeviceAssignments(IntuneAssignmentIntentType.UninstallAssignment, dlgGroupSelector.SelectedGroups)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setting DialogResult on a modal form closes it.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Closes the modal form with OK. ValidateFilters keeps this button disabled while any row has
    ''' a filter mode other than None and no filter id.
    ''' </summary>
    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Selected rows are copied to a list first, because removing rows changes the SelectedRows
    ''' collection that would otherwise be enumerated. Errors during removal are ignored.
    ''' </summary>
    Private Sub BtnRemoveAvailableAssignment_Click(sender As Object, e As EventArgs) Handles BtnRemoveAvailableAssignment.Click
        Try
            Dim rowList As New List(Of DataGridViewRow)
            For Each row As DataGridViewRow In DgvAvailable.SelectedRows
                rowList.Add(row)
            Next

            For Each row As DataGridViewRow In rowList
                DgvAvailable.Rows.Remove(row)
            Next
        Catch : End Try
        ' Run again after removal, because the removed row may have been the one keeping OK
        ' disabled.
        ValidateFilters()
    End Sub

    ''' <summary>
    ''' Same removal steps as for the available grid.
    ''' </summary>
    Private Sub BtnRemoveRequiredAssignment_Click(sender As Object, e As EventArgs) Handles BtnRemoveRequiredAssignment.Click
        Try
            Dim rowList As New List(Of DataGridViewRow)
            For Each row As DataGridViewRow In DgvRequired.SelectedRows
                rowList.Add(row)
            Next

            For Each row As DataGridViewRow In rowList
                DgvRequired.Rows.Remove(row)
            Next
        Catch : End Try
        ValidateFilters()
    End Sub

    ''' <summary>
    ''' Same removal steps as for the available grid.
    ''' </summary>
    Private Sub BtnRemoveUninstallAssignment_Click(sender As Object, e As EventArgs) Handles BtnRemoveUninstallAssignment.Click
        Try
            Dim rowList As New List(Of DataGridViewRow)
            For Each row As DataGridViewRow In DgvUninstall.SelectedRows
                rowList.Add(row)
            Next

            For Each row As DataGridViewRow In rowList
                DgvUninstall.Rows.Remove(row)
            Next
        Catch : End Try
        ValidateFilters()
    End Sub

    ''' <summary>
    ''' Header clicks arrive with row index -1 and are ignored. The clicked column decides the edit,
    ''' and the row is then rendered again from the changed assignment, which also re-runs
    ''' ValidateFilters.
    ''' </summary>
    Private Sub DgvAvailable_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DgvAvailable.CellContentClick
        If e.RowIndex = -1 Then Return
        Dim Cell = DgvAvailable.Rows(e.RowIndex).Cells(e.ColumnIndex)
        Dim assignment = CType(DgvAvailable.Rows(e.RowIndex).Cells("AvailableAssignment").Value, MobileAppAssignment)

        EditAssignment(e.ColumnIndex, Cell, assignment)
        PopulateRow(DgvAvailable.Rows(e.RowIndex), assignment)
    End Sub

    ''' <summary>
    ''' The remove button is enabled only while at least one row is selected.
    ''' </summary>
    Private Sub DgvAvailable_SelectionChanged(sender As Object, e As EventArgs) Handles DgvAvailable.SelectionChanged
        BtnRemoveAvailableAssignment.Enabled = DgvAvailable.SelectedRows.Count <> 0
    End Sub

    ''' <summary>
    ''' Same click handling as the available grid.
    ''' </summary>
    Private Sub DgvRequired_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DgvRequired.CellContentClick
        If e.RowIndex = -1 Then Return
        Dim Cell = DgvRequired.Rows(e.RowIndex).Cells(e.ColumnIndex)
        Dim assignment = CType(DgvRequired.Rows(e.RowIndex).Cells("RequiredAssignment").Value, MobileAppAssignment)

        EditAssignment(e.ColumnIndex, Cell, assignment)
        PopulateRow(DgvRequired.Rows(e.RowIndex), assignment)
    End Sub

    Private Sub DgvRequired_SelectionChanged(sender As Object, e As EventArgs) Handles DgvRequired.SelectionChanged
        BtnRemoveRequiredAssignment.Enabled = DgvRequired.SelectedRows.Count <> 0
    End Sub

    ''' <summary>
    ''' Same click handling as the available grid.
    ''' </summary>
    Private Sub DgvUninstall_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DgvUninstall.CellContentClick
        If e.RowIndex = -1 Then Return
        Dim Cell = DgvUninstall.Rows(e.RowIndex).Cells(e.ColumnIndex)
        Dim assignment = CType(DgvUninstall.Rows(e.RowIndex).Cells("UninstallAssignment").Value, MobileAppAssignment)

        EditAssignment(e.ColumnIndex, Cell, assignment)
        PopulateRow(DgvUninstall.Rows(e.RowIndex), assignment)
    End Sub

    Private Sub DgvUninstall_SelectionChanged(sender As Object, e As EventArgs) Handles DgvUninstall.SelectionChanged
        BtnRemoveUninstallAssignment.Enabled = DgvUninstall.SelectedRows.Count <> 0
    End Sub

    ''' <summary>
    ''' Acts on the clicked column's index, following the layout that PopulateRow writes. Columns 3,
    ''' 4 and 9 move the value to the next option in a cycle, chosen by the text currently shown;
    ''' columns 2, 6, 7, 8 and 10 open an editor dialog.
    ''' </summary>
    Private Sub EditAssignment(columnIndex As Integer, currentCell As DataGridViewCell, assignment As MobileAppAssignment)
        Select Case columnIndex
            ' The name, availability, deadline and restart columns open the settings editor, which
            ' is told whether the intent is available. On OK, only the install time and restart
            ' settings are copied back.
            Case 2, 6, 7, 8
                If assignment.target IsNot Nothing AndAlso Not assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup Then
                    Dim dlgAssignmentEditor = New FrmAssignmentEditor(assignment.settings, assignment.intent = MobileAppAssignment.installIntent.available, InstallTimeManagementMethod)
                    If dlgAssignmentEditor.ShowDialog() = DialogResult.OK Then
                        assignment.settings.installTimeSettings = dlgAssignmentEditor.AssignmentSettings.installTimeSettings
                        If assignment.settings.restartSettings Is Nothing Then assignment.settings.restartSettings = New mobileAppAssignmentSettingsRestartSettings
                        assignment.settings.restartSettings = dlgAssignmentEditor.AssignmentSettings.restartSettings
                    End If
                Else
                    MessageBox.Show("There are no settings for exclusion groups.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            ' Included becomes Excluded and drops its settings. Excluded asks
            ' SetAvailableTargetType again, so it returns to Included only when no row in any grid
            ' already includes the same group; otherwise it stays Excluded.
            Case 3
                Select Case currentCell.Value.ToString
                    Case "Included"
                        assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup
                        assignment.settings = Nothing
                    Case "Excluded"
                        assignment.target.TargetType = SetAvailableTargetType(assignment.target.groupId)
                        assignment.settings = CType(IIf(assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup, Nothing, New mobileAppAssignmentSettings), mobileAppAssignmentSettings)
                End Select
            ' Cycles by the displayed text: "Show all" becomes showReboot, shown next as "Show
            ' restarts"; that becomes hideAll, shown as "Hide all"; and that returns to showAll.
            Case 4
                Select Case currentCell.Value.ToString
                    Case "Show all"
                        assignment.settings.notifications = mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showReboot
                    Case "Show restarts"
                        assignment.settings.notifications = mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.hideAll
                    Case "Hide all"
                        assignment.settings.notifications = mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification.showAll
                End Select
            ' Background becomes foreground and Foreground becomes notConfigured. The next label
            ' comes from the enum's description text.
            Case 5
                Select Case currentCell.Value.ToString
                    Case "Background"
                        assignment.settings.deliveryOptimizationPriority = mobileAppAssignmentSettings.win32LobAppDeliveryOptimizationPriority.foreground
                    Case "Foreground"
                        assignment.settings.deliveryOptimizationPriority = mobileAppAssignmentSettings.win32LobAppDeliveryOptimizationPriority.notConfigured
                End Select
            ' Filter mode cycles Include to exclude, Exclude to none, and None to include.
            ' PopulateRow shows the title-cased enum name, and moving to none clears the filter id
            ' and name.
            Case 9
                Select Case currentCell.Value.ToString
                    Case "Include"
                        assignment.target.deviceAndAppManagementAssignmentFilterType = deviceAndAppManagementAssignmentTarget.FilterType.exclude
                    Case "Exclude"
                        assignment.target.deviceAndAppManagementAssignmentFilterType = deviceAndAppManagementAssignmentTarget.FilterType.none
                    Case "None"
                        assignment.target.deviceAndAppManagementAssignmentFilterType = deviceAndAppManagementAssignmentTarget.FilterType.include
                End Select
            ' The filter editor opens only when a filter mode other than none is set, and only if
            ' the filter-read permission was found when the form was shown; otherwise a warning
            ' points to the help page.
            Case 10
                If assignment.target IsNot Nothing AndAlso Not assignment.target.deviceAndAppManagementAssignmentFilterType = deviceAndAppManagementAssignmentTarget.FilterType.none Then
                    If Not _filterApiState Then
                        MessageBox.Show(My.Resources.Warning_ApiPermissionMissing, "Required API permission missing.", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), "https://vendor.example/custom-options-available-for-third-party-updates-and-applications#filters")
                        Return
                    End If
                    Dim dlgFilterEditor = New FrmFilterEditor(_intuneSrv)
                    If dlgFilterEditor.ShowDialog() = DialogResult.OK Then
                        ' Storing the id lets the row pass ValidateFilter once PopulateRow writes
                        ' it to column 11.
                        assignment.target.deviceAndAppManagementAssignmentFilterId = dlgFilterEditor.SelectedFilter.id
                        assignment.target.filterName = dlgFilterEditor.SelectedFilter.displayName
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs once the form is first displayed, so the connection and role lookup happen after the
    ''' window is on screen. A non-empty result from IntuneRoleValidator.Validate is treated as the
    ''' listed permission being missing. Without the group-read permission the form shows an error
    ''' and closes; with it, the filter-read check sets _filterApiState and name resolution starts.
    ''' </summary>
    Private Sub FrmManageAssignments_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            _apiRoles = _intuneSrv.ConnectAndGetRoles(DisplayedTenant.AuthenticationSettings)

            If Not IntuneRoleValidator.Validate(_apiRoles.Select(Function(role) role.Value), New List(Of String)({"GroupMember.Read.All"}), False).Any() Then

                _filterApiState = Not IntuneRoleValidator.Validate(_apiRoles.Select(Function(role) role.Value), New List(Of String)({"DeviceManagementConfiguration.Read.All"}), False).Any()
                ' The filter columns follow the constructor's showAzureFilters flag, not the
                ' filter permission.
                DgvAvailable.Columns("AvailableFilterMode").Visible = _filterVisibleLicenseState
                DgvAvailable.Columns("AvailableFilterName").Visible = _filterVisibleLicenseState
                DgvRequired.Columns("RequiredFilterMode").Visible = _filterVisibleLicenseState
                DgvRequired.Columns("RequiredFilterName").Visible = _filterVisibleLicenseState
                DgvUninstall.Columns("UninstallFilterMode").Visible = _filterVisibleLicenseState
                DgvUninstall.Columns("UninstallFilterName").Visible = _filterVisibleLicenseState

                ' A background thread keeps the network lookups off the UI thread. IsBackground
                ' means the thread does not keep the process alive after the application exits.
                _groupNameResolverThread = New Thread(AddressOf ResolveGroupName)
                _groupNameResolverThread.IsBackground = True
                _groupNameResolverThread.Start()
            Else
                MessageBox.Show(My.Resources.Err_GetAzureGroupsPermissions, "Error while querying for Groups or Filters", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), "https://vendor.example/ui-doc-intune-authentication")

                Me.Close()
            End If
        Catch ex As Exception
            ' Any failure while connecting or reading roles is logged and shown, and the form
            ' closes, just as with a missing permission.
            Logger.WriteException("while connecting to Intune to manage assignments", ex, Logger.Severity.Errors, "https://vendor.example/ui-doc-intune-authentication", False)
            MessageBox.Show(ex.Message, "Error while querying for Groups or Filters", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), "https://vendor.example/ui-doc-intune-authentication")
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Maps an intent to the column-name prefix and grid used by the add methods. An intent outside
    ''' the three cases returns an empty prefix and no grid.
    ''' </summary>
    Private Function GetDgvIntent(intent As IntuneAssignmentIntentType) As Tuple(Of String, DataGridView)
        Dim intentName As String = String.Empty
        Dim dgvView As DataGridView = Nothing

        Select Case intent
            Case IntuneAssignmentIntentType.AvailableAssignment
                intentName = "Available"
                dgvView = DgvAvailable
            Case IntuneAssignmentIntentType.RequiredAssignment
                intentName = "Required"
                dgvView = DgvRequired
            Case IntuneAssignmentIntentType.UninstallAssignment
                intentName = "Uninstall"
                dgvView = DgvUninstall
        End Select

        Return Tuple.Create(intentName, dgvView)
    End Function

    ''' <summary>
    ''' Collects the assignments of the given intent, plus All Devices and All Users assignments
    ''' from any grid, for the group selector to treat as already taken.
    ''' </summary>
    Private Function GetSelectedGroupList(intent As IntuneAssignmentIntentType) As List(Of MobileAppAssignment)
        Dim alreadySelectedGroups As New List(Of MobileAppAssignment)
        alreadySelectedGroups.AddRange(Assignments.Items.Where(Function(x) x.intent = intent))
        alreadySelectedGroups.AddRange(Assignments.Items.Where(Function(x) x.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.AllDevices))
        alreadySelectedGroups.AddRange(Assignments.Items.Where(Function(x) x.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.AllUsers))

        Return alreadySelectedGroups
    End Function

    ''' <summary>
    ''' Opens the help page for this dialog.
    ''' </summary>
    Private Sub lnkLbl_MoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLbl_MoreInfo.LinkClicked
        Dim sUrl As String = "https://vendor.example/ui-doc-manage-assignments"
        StartNewProcess(sUrl)
    End Sub

    ''' <summary>
    ''' Renders an assignment into cells 0 to 11 of the row and stores the object itself in cell 1,
    ''' where Assignments and the click handlers read it back. Any exception is logged, removes the
    ''' row and tells the user; a failure to remove the row is ignored.
    ''' </summary>
    Private Sub PopulateRow(ByRef row As DataGridViewRow, ByRef assignment As MobileAppAssignment)
        Try
            row.Cells(0).Value = assignment.target.groupId
            row.Cells(1).Value = assignment
            ' Keeps a name already in the cell and otherwise falls back to the group id. A new row
            ' first shows the id; once a name has been written by AddAssignments or the resolver
            ' thread, rendering the row again after an edit leaves that name in place.
            row.Cells(2).Value = If(Not String.IsNullOrEmpty(CStr(row.Cells(2).Value)), row.Cells(2).Value, assignment.target.groupId)

            ' All Devices and All Users overwrite both the name and type cells with fixed labels.
            ' A target type not listed here leaves the type cell as it was.
            Select Case assignment.target.TargetType
                Case deviceAndAppManagementAssignmentTarget.GroupType.AllDevices
                    row.Cells(2).Value = "All Devices"
                    row.Cells(3).Value = "All Devices"
                Case deviceAndAppManagementAssignmentTarget.GroupType.AllUsers
                    row.Cells(2).Value = "All Users"
                    row.Cells(3).Value = "All Users"
                Case deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup
                    row.Cells(3).Value = "Included"
                Case deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup
                    row.Cells(3).Value = "Excluded"
            End Select

            ' Rows without settings, such as excluded groups, show an empty notifications cell.
            If assignment.settings IsNot Nothing Then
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

            If assignment.settings IsNot Nothing Then
                row.Cells(5).Value = assignment.settings.deliveryOptimizationPriority.GetDescription
            Else
                row.Cells(5).Value = "n/a"
            End If

            ' Set when the fields for the current install-time mode hold a value. The cell then
            ' shows those values; otherwise it shows "n/a" for excluded groups or "ASAP" when
            ' nothing is set.
            Dim isAvailableSet = False
            ' Availability comes from startDateTime (fixe, or none: the dates an assignment holds
            ' in Intune), in offset mode from the day and time offsets.
            If InstallTimeManagementMethod <> mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.offset Then
                If assignment.settings IsNot Nothing AndAlso assignment.settings.installTimeSettings IsNot Nothing Then
                    If assignment.settings.installTimeSettings.startDateTime.HasValue Then
                        isAvailableSet = True
                    End If
                End If
            Else
                If assignment.settings IsNot Nothing AndAlso assignment.settings.installTimeSettings IsNot Nothing Then
                    If assignment.settings.installTimeSettings.startDateOffset.HasValue OrElse assignment.settings.installTimeSettings.startTimeOffset.HasValue Then
                        isAvailableSet = True
                    End If
                End If
            End If

            If isAvailableSet Then
                If InstallTimeManagementMethod <> mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.offset Then
                    row.Cells(6).Value = assignment.settings.installTimeSettings.startDateTime.Value
                Else
                    ' Example in offset mode: startDateOffset 3 and a startTimeOffset whose time
                    ' of day is 08:00 show "+3 Days at 08:00:00". An unset part falls back to 0
                    ' days or midnight.
                    row.Cells(6).Value = $"+{assignment.settings.installTimeSettings.startDateOffset.GetValueOrDefault()} Days at {assignment.settings.installTimeSettings.startTimeOffset.GetValueOrDefault().TimeOfDay}"
                End If
            Else
                If assignment.target IsNot Nothing AndAlso assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup Then
                    row.Cells(6).Value = "n/a"
                Else
                    row.Cells(6).Value = "ASAP"
                End If
            End If

            ' Same test for the deadline fields.
            Dim isDeadlineSet = False
            If InstallTimeManagementMethod <> mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.offset Then
                If assignment.settings IsNot Nothing AndAlso assignment.settings.installTimeSettings IsNot Nothing Then
                    If assignment.settings.installTimeSettings.deadlineDateTime.HasValue Then
                        isDeadlineSet = True
                    End If
                End If
            Else
                If assignment.settings IsNot Nothing AndAlso assignment.settings.installTimeSettings IsNot Nothing Then
                    If assignment.settings.installTimeSettings.deadlineDateOffset.HasValue OrElse assignment.settings.installTimeSettings.deadlineTimeOffset.HasValue Then
                        isDeadlineSet = True
                    End If
                End If
            End If

            ' Available intents and excluded groups have no deadline, so they show "n/a" even when
            ' deadline fields are set. For other rows, an unset deadline shows "ASAP".
            If assignment.intent = MobileAppAssignment.installIntent.available Then
                row.Cells(7).Value = "n/a"
            ElseIf assignment.target IsNot Nothing AndAlso assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup Then
                row.Cells(7).Value = "n/a"
            ElseIf isDeadlineSet Then
                If InstallTimeManagementMethod <> mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.offset Then
                    row.Cells(7).Value = assignment.settings.installTimeSettings.deadlineDateTime.Value
                Else
                    row.Cells(7).Value = $"+{assignment.settings.installTimeSettings.deadlineDateOffset.GetValueOrDefault()} Days at {assignment.settings.installTimeSettings.deadlineTimeOffset.GetValueOrDefault().TimeOfDay}"
                End If
            Else
                row.Cells(7).Value = "ASAP"
            End If

            ' Restart handling counts as enabled only when a grace period in minutes is set.
            If assignment.settings IsNot Nothing AndAlso assignment.settings.restartSettings IsNot Nothing AndAlso assignment.settings.restartSettings.gracePeriodInMinutes.HasValue Then
                row.Cells(8).Value = "Enabled"
            Else
                row.Cells(8).Value = "Disabled"
            End If

            If assignment.target.deviceAndAppManagementAssignmentFilterType.ToString Is Nothing Then
                row.Cells(9).Value = "None"
            Else
                ' ToTitleCase turns "include" into "Include", which is the text EditAssignment
                ' matches on the next click.
                row.Cells(9).Value = CultureInfo.CurrentCulture.TextInfo.ToTitleCase(assignment.target.deviceAndAppManagementAssignmentFilterType.ToString)
                ' Switching to none drops the stored filter, so the row falls to "n/a" below and
                ' passes ValidateFilter.
                If assignment.target.deviceAndAppManagementAssignmentFilterType = deviceAndAppManagementAssignmentTarget.FilterType.none Then
                    assignment.target.deviceAndAppManagementAssignmentFilterId = Nothing
                    assignment.target.filterName = Nothing
                End If
            End If

            ' Cell 11 holds the filter id that ValidateFilters checks; cell 10 holds the name
            ' shown to the user.
            If assignment.target.deviceAndAppManagementAssignmentFilterId IsNot Nothing Then
                row.Cells(11).Value = assignment.target.deviceAndAppManagementAssignmentFilterId
                row.Cells(10).Value = assignment.target.filterName
            Else
                row.Cells(10).Value = "n/a"
                row.Cells(11).Value = String.Empty
            End If

            ' Checked again after every render, so the OK button follows the latest filter state.
            ValidateFilters()
        Catch ex As Exception
            Logger.Write($"An error occurred while adding an assignment to the table: {ex.Message}", Logger.Severity.Errors)
            Try
                row.DataGridView.Rows.Remove(row)
                MessageBox.Show($"An assignment cannot be displayed. It has been removed.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch : End Try
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the resolver thread: the lookup happens there, and only the final write is sent to
    ''' the UI thread with Invoke. The intent's enum name prefixes the column names. Without the
    ''' filter-read permission the raw filter id is used as the name, and any failure leaves the row
    ''' unchanged.
    ''' </summary>
    Private Sub ResolveFilterName(row As DataGridViewRow, installIntent As MobileAppAssignment.installIntent)
        Try
            Dim Intent = installIntent.ToString

            If row.Cells($"{Intent}FilterId").Value Is Nothing Then Exit Sub

            Dim assignment = CType(row.Cells($"{Intent}Assignment").Value, MobileAppAssignment)
            Dim filterName As String

            If _filterApiState Then
                filterName = CType(_intuneSrv.GetFilterById(assignment.target.deviceAndAppManagementAssignmentFilterId), AzureDirectoryObject).displayName
            Else
                filterName = assignment.target.deviceAndAppManagementAssignmentFilterId
            End If

            ' Both the assignment and the cell get the name, so Assignments returns it and a later
            ' PopulateRow shows it.
            Invoke(New MethodInvoker(Sub()
                                         assignment.target.filterName = filterName
                                         row.Cells($"{Intent}FilterName").Value = filterName
                                     End Sub))
        Catch : End Try
    End Sub

    ''' <summary>
    ''' The rows are listed on the UI thread. Once the dialog is closed, the list is empty.
    ''' </summary>
    Private Function GetRowsSnapshot(dgv As DataGridView) As List(Of DataGridViewRow)
        ' The worker iterates this list rather than the live collection, which the UI thread may
        ' change while lookups run. The exception filter returns the empty list only when the form
        ' is disposed or has no handle; any other failure propagates.
        Dim rows As New List(Of DataGridViewRow)
        Try
            Invoke(New MethodInvoker(Sub() rows.AddRange(dgv.Rows.Cast(Of DataGridViewRow)())))
        Catch When IsDisposed OrElse Not IsHandleCreated
        End Try
        Return rows
    End Function

    ''' <summary>
    ''' Walks the three grids in turn on the background thread. For each row it reads the group id
    ''' on the UI thread, fetches the name from the server on this thread, and writes the name to
    ''' both the row and the assignment target on the UI thread. Each row has its own handler, so a
    ''' failing lookup skips only that row. The outer handlers report other errors, with help text
    ''' for a malformed authority and for an invalid client secret.
    ''' </summary>
    Private Sub ResolveGroupName()
        Try
            For Each row As DataGridViewRow In GetRowsSnapshot(DgvAvailable)
                Try
                    ' Invoke returns the cell value read on the UI thread. A null id skips the
                    ' name lookup but still allows filter resolution.
                    Dim groupId = Invoke(New Func(Of Object)(Function() row.Cells("AvailableGroupId").Value))
                    If groupId IsNot Nothing Then
                        Dim groupName = _intuneSrv.GetGroupName(groupId.ToString)
                        Invoke(New MethodInvoker(Sub()
                                                     row.Cells("AvailableGroupName").Value = groupName
                                                     CType(row.Cells("AvailableAssignment").Value, MobileAppAssignment).target.groupName = groupName
                                                 End Sub))
                    End If

                    ' Filter names are resolved only when the filter columns are shown.
                    If _filterVisibleLicenseState Then
                        ResolveFilterName(row, MobileAppAssignment.installIntent.available)
                    End If
                Catch : End Try
            Next

            For Each row As DataGridViewRow In GetRowsSnapshot(DgvRequired)
                Try
                    Dim groupId = Invoke(New Func(Of Object)(Function() row.Cells("RequiredGroupId").Value))
                    If groupId IsNot Nothing Then
                        Dim groupName = _intuneSrv.GetGroupName(groupId.ToString)
                        Invoke(New MethodInvoker(Sub()
                                                     row.Cells("RequiredGroupName").Value = groupName
                                                     CType(row.Cells("RequiredAssignment").Value, MobileAppAssignment).target.groupName = groupName
                                                 End Sub))
                    End If

                    If _filterVisibleLicenseState Then
                        ResolveFilterName(row, MobileAppAssignment.installIntent.required)
                    End If
                Catch : End Try
            Next

            For Each row As DataGridViewRow In GetRowsSnapshot(DgvUninstall)
                Try
                    Dim groupId = Invoke(New Func(Of Object)(Function() row.Cells("UninstallGroupId").Value))
                    If groupId IsNot Nothing Then
                        Dim groupName = _intuneSrv.GetGroupName(groupId.ToString)

                        Invoke(New MethodInvoker(Sub()
                                                     row.Cells("UninstallGroupName").Value = groupName
                                                     CType(row.Cells("UninstallAssignment").Value, MobileAppAssignment).target.groupName = groupName
                                                 End Sub))
                    End If

                    If _filterVisibleLicenseState Then
                        ResolveFilterName(row, MobileAppAssignment.installIntent.uninstall)
                    End If
                Catch : End Try
            Next
        Catch ae As ArgumentException
            ' A malformed authority in the authentication settings gets its own message with a
            ' help reference.
            If ae.ParamName = "authority" AndAlso ae.Message.Contains("should be in Uri format") Then
                Dim message As String = $"An error occurred while connecting to Intune: {ae.Message}. Please see: https://vendor.example/authority-should-be-in-uri-format"
                Logger.Write(message, Logger.Severity.Errors)

                MessageBox.Show(message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), "https://vendor.example/authority-should-be-in-uri-format")
            Else
                Logger.Write($"An error occurred while connecting to Intune: {ae.Message}.", Logger.Severity.Errors)
                MessageBox.Show($"An error occurred while connecting to Intune: {ae.Message}.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch msx As Microsoft.Identity.Client.MsalServiceException
            ' An MSAL service error naming an invalid client secret gets a message with a help
            ' reference; other MSAL errors are reported plainly.
            If msx.Message.Contains("Invalid client secret is provided") Then
                Dim message As String = $"An error occurred while connecting to Intune: {msx.Message}. Please see: https://vendor.example/intune-authentication-using-azure-app-registration#topic3"
                Logger.Write(message, Logger.Severity.Errors)

                MessageBox.Show(message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), "https://vendor.example/intune-authentication-using-azure-app-registration#topic3 ")
            Else
                Logger.Write($"An error occurred while connecting to Intune: {msx.Message}.", Logger.Severity.Errors)
                MessageBox.Show($"An error occurred while connecting to Intune: {msx.Message}.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            Logger.Write($"Cannot connect to Intune: {ex.Message}", Logger.Severity.Errors)
            MessageBox.Show($"Unable to resolve Azure security group name: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns ExcludedGroup when any assignment in any grid already includes the same group id,
    ''' and IncludedGroup otherwise. Adding or re-including a group that is already included
    ''' elsewhere therefore produces an exclusion.
    ''' </summary>
    Private Function SetAvailableTargetType(groupId As String) As deviceAndAppManagementAssignmentTarget.GroupType
        If Assignments.Items.Where(Function(x) x.target.groupId = groupId).Any(Function(y) y.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup) Then

            Return deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup
        Else
            Return deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup
        End If
    End Function

    ''' <summary>
    ''' A row is valid when its mode reads "None", ignoring case, or when it has a filter id.
    ''' Example: mode "Include" with an empty id fails, while "none" with no id passes. Cell values
    ''' arrive as objects and are converted to strings implicitly.
    ''' </summary>
    Private Function ValidateFilter(filterMode As String, filterId As String) As Boolean
        Return (Not String.IsNullOrWhiteSpace(filterMode) AndAlso String.Compare(filterMode.ToString(), "None", True) = 0) OrElse Not String.IsNullOrWhiteSpace(filterId)
    End Function

    ''' <summary>
    ''' Stops at the first invalid row, skipping any grids not yet checked, and enables OK only if
    ''' no invalid row was found. Empty grids count as valid.
    ''' </summary>
    Private Sub ValidateFilters()
        Dim valid = True

        For Each availableRow As DataGridViewRow In DgvAvailable.Rows
            If Not ValidateFilter(availableRow.Cells("AvailableFilterMode").Value, availableRow.Cells("AvailableFilterId").Value) Then
                valid = False
                Exit For
            End If
        Next

        If valid Then
            For Each requiredRow As DataGridViewRow In DgvRequired.Rows
                If Not ValidateFilter(requiredRow.Cells("RequiredFilterMode").Value, requiredRow.Cells("RequiredFilterId").Value) Then
                    valid = False
                    Exit For
                End If
            Next
        End If

        If valid Then
            For Each uninstallRow As DataGridViewRow In DgvUninstall.Rows
                If Not ValidateFilter(uninstallRow.Cells("UninstallFilterMode").Value, uninstallRow.Cells("UninstallFilterId").Value) Then
                    valid = False
                    Exit For
                End If
            Next
        End If

        BtnOk.Enabled = valid
    End Sub

    ''' <summary>
    ''' One handler serves all three grids. For availability and deadline columns it orders real
    ''' dates by value and puts them after text such as "ASAP" or "n/a"; text against text compares
    ''' as strings. Other columns, non-grid senders and sorting errors fall through to the grid's
    ''' built-in sort by leaving Handled false.
    ''' </summary>
    Private Sub DgvRequired_SortCompare(sender As Object, e As DataGridViewSortCompareEventArgs) Handles DgvRequired.SortCompare, DgvUninstall.SortCompare, DgvAvailable.SortCompare
        If TypeOf sender Is DataGridView Then
            Dim dgv = CType(sender, DataGridView)
            Dim columnName As String = e.Column.Name

            If columnName.Contains("Availability") OrElse columnName.Contains("Deadline") Then
                Try
                    Dim value1 As Object = dgv.Rows(e.RowIndex1).Cells(columnName).Value
                    Dim value2 As Object = dgv.Rows(e.RowIndex2).Cells(columnName).Value

                    Dim date1 As DateTime
                    Dim date2 As DateTime
                    ' Cells hold either a DateTime or display text; TryParse on the text form
                    ' decides which case applies.
                    Dim isDate1 As Boolean = DateTime.TryParse(value1, date1)
                    Dim isDate2 As Boolean = DateTime.TryParse(value2, date2)

                    If isDate1 AndAlso isDate2 Then
                        e.SortResult = DateTime.Compare(date1, date2)
                    ElseIf isDate1 OrElse isDate2 Then
                        ' Example: a date against "ASAP" gives 1, so in ascending order "ASAP"
                        ' comes first.
                        e.SortResult = If(isDate1, 1, -1)
                    Else
                        e.SortResult = String.Compare(value1, value2)
                    End If

                    ' Handled tells the grid to use SortResult instead of its own comparison.
                    e.Handled = True
                Catch ex As Exception
                    Logger.WriteException("while sorting assignments", ex, Logger.Severity.Errors, "", False)
                    GoTo ApplyCorrectSort
                End Try
                ' Returning here skips the label below, which would reset Handled to false.
                Return
            Else
                GoTo ApplyCorrectSort
            End If
        Else
            GoTo ApplyCorrectSort
        End If

ApplyCorrectSort:
        e.Handled = False
    End Sub

End Class
