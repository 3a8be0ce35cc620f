' Lets the user pick security groups, plus the "All Users" and "All Devices" targets, for an app
' assignment, while hiding targets the assignment already has. The constructor records the
' existing targets and fills the small DgvAllGroup grid. When the form is first shown, a worker
' thread fetches groups from the IntuneServer, and LoadGroups refills the shared _groupTable on
' the UI thread. Search, reload and load-more all go through DisplayGroups, and the two filter
' boxes narrow the bound view without removing rows. After the dialog closes, callers read
' SelectedGroups, IsAllUserSelected and IsAllDevicesSelected.
Imports System.Threading
Imports CyraTia
Imports VellaRix

Namespace ObmeRen
Public Class FrmAzureGroupSelector

    Private _intuneSrv As IntuneServer
    Private _loadGroupThread As Thread
    Private _groupTable As DataTable
    Private ReadOnly _AllowAllDevices As Boolean
    ''' <summary>
    ''' IDs of groups the assignment already targets. DisplayGroups checks this list so those groups
    ''' are never offered again.
    ''' </summary>
    Private ReadOnly _AlreadySelectedGroupIds As New List(Of String)
    Private ReadOnly _IsAllDevicesAlreadySelected As Boolean
    Private ReadOnly _IsAllUsersAlreadySelected As Boolean

    Public Sub New(ByRef intuneSrv As IntuneServer, ByVal allowAllDevices As Boolean, ByVal alreadySelectedAssignment As List(Of MobileAppAssignment))

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        _groupTable = DataSet1.Tables.Add("Groups")
        ' Binds by table name so the grid rows and the filter expressions in FilterResult act on
        ' _groupTable.
        BindingSource1.DataMember = _groupTable.TableName
        InitializeDataTable()
        For Each assignment As MobileAppAssignment In alreadySelectedAssignment
            ' Inclusion and exclusion group targets both count as already used, so a group
            ' assigned either way is left out of the list.
            If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.exclusionGroupAssignmentTarget OrElse
                        assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.groupAssignmentTarget Then
                AlreadySelectedGroupIds.Add(assignment.target.groupId)
            ElseIf assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignmentTarget Then
                _IsAllUsersAlreadySelected = True
            ElseIf assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allDevicesAssignmentTarget Then
                _IsAllDevicesAlreadySelected = True
            End If
        Next

        _AllowAllDevices = allowAllDevices
        ' Row order in DgvAllGroup is "All Users" first when present, then "All Devices". The
        ' selection properties find these rows by index, so this order must be kept.
        If Not IsAllUsersAlreadySelected Then
            DgvAllGroup.Rows.Add(False, "All Users")
        End If
        If Not IsAllDevicesAlreadySelected AndAlso allowAllDevices Then
            DgvAllGroup.Rows.Add(False, "All Devices")
        End If
        DgvAzureGroups.Select()
        ' Stored last, before Shown can start the fetch thread that reads it.
        _intuneSrv = intuneSrv
    End Sub

    Private ReadOnly Property AllowAllDevices As Boolean
        Get
            Return _AllowAllDevices
        End Get
    End Property

    Private ReadOnly Property AlreadySelectedGroupIds As List(Of String)
        Get
            Return _AlreadySelectedGroupIds
        End Get
    End Property

    Private ReadOnly Property IsAllDevicesAlreadySelected As Boolean
        Get
            Return _IsAllDevicesAlreadySelected
        End Get
    End Property

    Private ReadOnly Property IsAllUsersAlreadySelected As Boolean
        Get
            Return _IsAllUsersAlreadySelected
        End Get
    End Property


    ''' <summary>
    ''' Returns False when the "All Devices" row was never added. Its index depends on the "All
    ''' Users" row. If all users are already assigned, that row is missing and "All Devices" sits at
    ''' index 0. Otherwise it sits at index 1.
    ''' </summary>
    Public Property IsAllDevicesSelected As Boolean
        Get
            If AllowAllDevices AndAlso Not IsAllDevicesAlreadySelected Then
                If IsAllUsersAlreadySelected Then
                    Return CType(DgvAllGroup.Rows(0).Cells("AllGroupSelected").Value, Boolean)
                Else
                    Return CType(DgvAllGroup.Rows(1).Cells("AllGroupSelected").Value, Boolean)
                End If
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            If AllowAllDevices AndAlso Not IsAllDevicesAlreadySelected Then
                If IsAllUsersAlreadySelected Then
                    DgvAllGroup.Rows(0).Cells("AllGroupSelected").Value = value
                Else
                    DgvAllGroup.Rows(1).Cells("AllGroupSelected").Value = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The "All Users" row, when present, is always at index 0. The setter does nothing when the
    ''' row is missing.
    ''' </summary>
    Public Property IsAllUserSelected As Boolean
        Get
            If Not IsAllUsersAlreadySelected Then
                Return CType(DgvAllGroup.Rows(0).Cells("AllGroupSelected").Value, Boolean)
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            If Not IsAllUsersAlreadySelected Then
                DgvAllGroup.Rows(0).Cells("AllGroupSelected").Value = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Continuation link for the next page of groups. An empty value means there are no more pages
    ''' and keeps BtnLoadMore disabled.
    ''' </summary>
    Private Property NextLink As String = String.Empty

    ''' <summary>
    ''' Builds a new list on each read, from the rows whose "Selected" cell is checked.
    ''' </summary>
    Public ReadOnly Property SelectedGroups As List(Of AzureGroup)
        Get
            Dim groups As New List(Of AzureGroup)
            For Each row As DataRow In _groupTable.Rows
                ' Every loaded row is read, so a checked group hidden by the filter is still
                ' returned.
                If CType(row("Selected"), Boolean) Then
                    groups.Add(New AzureGroup() With {
                        .id = row("GroupId").ToString(),
                        .displayName = CType(row("GroupName"), String)
                    })
                End If
            Next
            Return groups
        End Get
    End Property

#Region "Functions"
    Private Sub InitializeDataTable()
        _groupTable.Columns.Clear()
        ' Add column(s) in DataTable 
        _groupTable.Columns.Add("Selected", GetType(Boolean))
        _groupTable.Columns.Add("GroupName", GetType(String))
        _groupTable.Columns.Add("GroupDescription", GetType(String))
        _groupTable.Columns.Add("CreatedDate", GetType(String))
        _groupTable.Columns.Add("GroupId", GetType(String))
    End Sub

    ''' <summary>
    ''' Linear scan with a case-insensitive comparison, because the third argument True ignores
    ''' case. For example, "ABC-1" matches "abc-1".
    ''' </summary>
    Private Function IsGroupAlreadySelected(ByRef groupId As String) As Boolean
        For Each grId As String In AlreadySelectedGroupIds
            If String.Compare(grId, groupId, True) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Runs on the worker thread started in Shown, and also on the UI thread from BtnReload. Either
    ''' way, LoadGroups does the table work through Invoke.
    ''' </summary>
    Private Sub GrabAllGroups()
        Try
            Dim securityGroups As AzureGroupCollection = _intuneSrv.GetSecurityGroupCollection
            Me.LoadGroups(securityGroups)
        Catch e As Exception
            Logger.Write($"An error occurred while listing Azure security groups: {e.Message}", Logger.Severity.Errors)
            MessageBox.Show($"An error occurred while listing Azure security group: {e.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server for groups matching the search box text. The result replaces the current
    ''' rows rather than adding to them.
    ''' </summary>
    Private Sub SearchGroups()
        Try
            Dim securityGroups As AzureGroupCollection = _intuneSrv.SearchSecurityGroup(TxtBxSearch.Text)
            Me.LoadGroups(securityGroups)
        Catch e As Exception
            Logger.Write($"An error occurred while listing Azure security groups: {e.Message}", Logger.Severity.Errors)
            MessageBox.Show($"An error occurred while listing Azure security group: {e.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The parameter is typed Object, so NextLink and Items are resolved late-bound at run time.
    ''' Invoke runs the body on the UI thread and waits for it, which is needed because callers may
    ''' be on the worker thread.
    ''' </summary>
    Private Sub LoadGroups(ByVal groupCollection As Object)
        Me.Invoke(Sub()
                      Me.Cursor = Cursors.WaitCursor
                      BtnLoadMore.Enabled = False
                      BtnReload.Enabled = False
                      DgvAzureGroups.Enabled = False

                      Try
                          ' Captures the checked IDs before the table is cleared, so a checked
                          ' group that comes back in the new result stays checked. Rows hidden by
                          ' the filter are included, because the loop reads the table, not the
                          ' grid.
                          Dim selectedGroups As New List(Of String)
                          For Each row As DataRow In _groupTable.Rows
                              Try
                                  If CType(row("Selected"), Boolean) Then
                                      selectedGroups.Add(row("GroupId").ToString())
                                  End If
                              Catch ex As Exception
                                  ' Do nothing, just skip the row
                              End Try
                          Next
                          ' Removes every row, filtered or not. Only the IDs captured above carry
                          ' selection state across the refill.
                          _groupTable.Clear()

                          NextLink = groupCollection.NextLink
                          Logger.Write($"{groupCollection.Items.Count()} security groups found.", Logger.Severity.Information)
                          DisplayGroups(groupCollection, selectedGroups)
                          DgvAzureGroups.Sort(DgvAzureGroups.Columns("GroupName"), System.ComponentModel.ListSortDirection.Ascending)
                      Catch e As Exception
                          Logger.Write($"An error occurred while listing Azure security groups: {e.Message}", Logger.Severity.Errors)
                          MessageBox.Show($"An error occurred while listing Azure security group: {e.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                      End Try

                      Me.Cursor = Cursors.Default
                      ' These re-enable steps run even after an error, because the catch above
                      ' does not exit.
                      BtnLoadMore.Enabled = Not String.IsNullOrEmpty(NextLink)
                      BtnReload.Enabled = True
                      DgvAzureGroups.Enabled = True
                  End Sub)
    End Sub

    ''' <summary>
    ''' Runs directly on the UI thread from the button. It appends the next page instead of
    ''' clearing, so rows already checked keep their state.
    ''' </summary>
    Private Sub LoadMoreGroups()

        Me.Cursor = Cursors.WaitCursor
        BtnLoadMore.Enabled = False
        BtnReload.Enabled = False
        DgvAzureGroups.Enabled = False

        Try
            Dim securityGroups As AzureGroupCollection = _intuneSrv.GetSecurityGroupCollection(NextLink)
            NextLink = securityGroups.NextLink
            Logger.Write($"{securityGroups.Items.Count()} other security groups found.", Logger.Severity.Information)
            ' New rows start unchecked because an empty list is passed. Rows from earlier pages
            ' are kept.
            DisplayGroups(securityGroups, New List(Of String))

        Catch e As Exception
            Logger.Write($"An error occurred while listing more Azure security groups: {e.Message}", Logger.Severity.Errors)
            MessageBox.Show($"An error occurred while listing more Azure security group: {e.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Me.Cursor = Cursors.Default
        BtnLoadMore.Enabled = Not String.IsNullOrEmpty(NextLink)
        BtnReload.Enabled = True
        DgvAzureGroups.Enabled = True
    End Sub

    ''' <summary>
    ''' Adds one row per returned group unless the group is already assigned. A group whose values
    ''' fail to load is skipped silently, and the rest of the page still loads.
    ''' </summary>
    Private Sub DisplayGroups(ByRef securityGroups As AzureGroupCollection, ByRef selectedGroups As List(Of String))
        For Each group As AzureGroup In securityGroups.Items
            Try
                If Not IsGroupAlreadySelected(group.id) Then
                    Dim row As DataRow = _groupTable.NewRow
                    row("GroupId") = group.id
                    row("GroupName") = group.displayName
                    row("GroupDescription") = group.description
                    ' Formats the date with the current culture's short date pattern, only when a
                    ' date is present.
                    row("CreatedDate") = group.createdDateTime?.ToShortDateString
                    row("Selected") = selectedGroups.Contains(group.id)
                    _groupTable.Rows.Add(row)
                End If
            Catch ex As Exception
                ' Do nothing, just skip the group
            End Try
        Next
    End Sub

    Private Sub FilterResult()
        Try
            ' Single quotes are doubled so the text stays inside the LIKE literal. For example,
            ' Bob's becomes GroupName LIKE '%Bob''s%'. An empty name box gives '%', which matches
            ' any name.
            Dim nameFilter As String = If(String.IsNullOrEmpty(TxtBxNameFilter.Text), "%", $"%{TxtBxNameFilter.Text.Replace("'", "''")}%")
            ' The description clause is added only when that box has text, so an empty description
            ' box adds no condition.
            Dim descriptionFilter As String = If(String.IsNullOrEmpty(TxtBxDescriptionFilter.Text), String.Empty, $" AND GroupDescription LIKE '%{TxtBxDescriptionFilter.Text.Replace("'", "''")}%'")

            Dim filter As String = $"GroupName LIKE '{nameFilter}'{descriptionFilter}"
            BindingSource1.Filter = filter
        Catch
            ' If building or applying the expression throws, the filter is dropped and all loaded
            ' rows show again.
            BindingSource1.RemoveFilter()
        End Try
    End Sub

    ''' <summary>
    ''' Opens a modal list of the group's members. Errors are logged and shown, and the selector
    ''' stays open.
    ''' </summary>
    Private Sub ShowGroupMembers(groupName As String, groupId As String)
        Try
            Dim frmGroupMembers As New FrmAzureGroupMembersDisplayer(_intuneSrv, groupName, groupId)
            frmGroupMembers.ShowDialog(Me)
        Catch e As Exception
            Logger.Write($"An error occurred while showing group members: {e.Message}", Logger.Severity.Errors)
            MessageBox.Show($"An error occurred while showing group members: {e.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

#Region "Callbacks"
    Private Sub DgvAllGroup_KeyPress(sender As Object, e As KeyPressEventArgs) Handles DgvAllGroup.KeyPress
        ' The space key flips only the first selected row of the fixed grid.
        If CStr(e.KeyChar) = " " AndAlso DgvAllGroup.SelectedRows.Count > 0 Then
            DgvAllGroup.SelectedRows(0).Cells("AllGroupSelected").Value = Not DgvAllGroup.SelectedRows(0).Cells("AllGroupSelected").Value
        End If
    End Sub

    Private Sub DgvAzureGroups_KeyPress(sender As Object, e As KeyPressEventArgs) Handles DgvAzureGroups.KeyPress
        ' Each selected row flips on its own. A mixed selection therefore swaps states instead of
        ' all rows becoming checked.
        If CStr(e.KeyChar) = " " Then
            For Each row As DataGridViewRow In DgvAzureGroups.SelectedRows
                row.Cells("Selected").Value = Not row.Cells("Selected").Value
            Next
        End If
    End Sub

    Private Sub DgvAzureGroups_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DgvAzureGroups.CellMouseDoubleClick
        ' RowIndex is -1 for the header row, so double-clicking a column header opens nothing.
        If Not e.RowIndex = -1 Then
            ShowGroupMembers(DgvAzureGroups.Rows(e.RowIndex).Cells("GroupName").Value.ToString(), DgvAzureGroups.Rows(e.RowIndex).Cells("GroupId").Value.ToString())
        End If
    End Sub

    Private Sub BtnSearch_Click(sender As Object, e As EventArgs) Handles BtnSearch.Click
        SearchGroups()
    End Sub

    Private Sub BtnLoadMore_Click(sender As Object, e As EventArgs) Handles BtnLoadMore.Click
        LoadMoreGroups()
    End Sub

    Private Sub BtnReload_Click(sender As Object, e As EventArgs) Handles BtnReload.Click
        GrabAllGroups()
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub TxtBxSearch_TextChanged(sender As Object, e As EventArgs) Handles TxtBxSearch.TextChanged
        ' Keeps searches with blank or whitespace-only text from being sent.
        BtnSearch.Enabled = Not String.IsNullOrWhiteSpace(TxtBxSearch.Text)
    End Sub

    Private Sub GroupFilter_TextChanged(sender As Object, e As EventArgs) Handles TxtBxNameFilter.TextChanged, TxtBxDescriptionFilter.TextChanged
        FilterResult()
    End Sub

    Private Sub FrmAzureGroupSelector_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' The fetch runs on a separate thread, so the form can paint while the request is pending.
        ' It starts only while the group grid is still empty.
        If DgvAzureGroups.Rows.Count = 0 Then
            _loadGroupThread = New Thread(AddressOf GrabAllGroups)
            _loadGroupThread.Start()
        End If

    End Sub

#End Region

End Class
End Namespace
