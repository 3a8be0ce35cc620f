' Lets the user pick security groups, and the All Users and All Devices targets, for an
' assignment, while leaving out targets that existing assignments already use. Groups come from
' the IntuneServer in three ways: a full listing on a background thread when the form is first
' shown, a server-side search, or the next page of results through a stored link. LoadGroups and
' the search path clear the rows and refill them through DisplayGroups, keeping the ticks of
' groups that come back, while LoadMoreGroups appends a page. Name and description filters only
' narrow what BindingSource1 shows, with no new fetch. After OK, the caller reads SelectedGroups,
' IsAllUserSelected and IsAllDevicesSelected.
Imports TordeNia.Intune
Imports VellaRix
Imports AlroRex.Intune.IntuneServer
Imports AlroRex.Intune
Imports AlroRex.Intune.RequestFilter
Imports System.ComponentModel

Public Class FrmAzureGroupSelector
    'Private fields
    Private _intuneSrv As IntuneServer
    ''' <summary>
    ''' Runs the first full listing so the form stays responsive; its results reach the UI thread
    ''' through Invoke in LoadGroups.
    ''' </summary>
    Private _loadGroupThread As Threading.Thread
    Private _groupTable As DataTable
    ''' <summary>
    ''' Ids of groups that existing assignments already include or exclude; DisplayGroups skips them
    ''' so they cannot be picked twice.
    ''' </summary>
    Private _AlreadySelectedGroupIds As New List(Of String)
    ''' <summary>
    ''' When either of these flags is set, the matching row is never added to DgvAllGroup, which
    ''' shifts the row indexes the public properties use.
    ''' </summary>
    Private _IsAllDevicesAlreadySelected As Boolean
    Private _IsAllUsersAlreadySelected As Boolean
    ''' <summary>
    ''' Paging link from the last fetch; an empty value means no further page, which keeps
    ''' BtnLoadMore disabled.
    ''' </summary>
    Private _NextLink As String = String.Empty

    'Constructor
    Public Sub New(ByRef intuneSrv As IntuneServer, alreadySelectedAssignment As List(Of MobileAppAssignment))

        InitializeComponent()
        ' The table lives in DataSet1 and BindingSource1 points at it by name, so filters set on
        ' BindingSource1 apply to these rows.
        _groupTable = DataSet1.Tables.Add("Groups")
        BindingSource1.DataMember = _groupTable.TableName
        InitializeDataTable()

        ' A Nothing list would make this loop throw, so callers pass an empty list when nothing is
        ' assigned yet.
        For Each assignment In alreadySelectedAssignment
            If assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup OrElse assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup Then
                AlreadySelectedGroupIds.Add(assignment.target.groupId)
            ElseIf assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.AllUsers Then
                _IsAllUsersAlreadySelected = True
            ElseIf assignment.target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.AllDevices Then
                _IsAllDevicesAlreadySelected = True
            End If
        Next

        ' All Users is added before All Devices, so All Users is row 0 when present and All
        ' Devices is row 0 or 1.
        If IsAllUsersAlreadySelected = False Then
            DgvAllGroup.Rows.Add(False, "All Users")
        End If
        If IsAllDevicesAlreadySelected = False Then
            DgvAllGroup.Rows.Add(False, "All Devices")
        End If
        DgvAzureGroups.Select()
        ' Index 0 means Contains and any other index means StartsWith (see SearchGroups); setting
        ' it also raises SelectedIndexChanged, which updates LblNotice.
        CmbBxStringOperators.SelectedIndex = 0
        ' No fetch happens here; the first load waits for the Shown event.
        _intuneSrv = intuneSrv
    End Sub

    'Properties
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
    ''' The All Devices row sits at index 1 when the All Users row exists, otherwise at index 0. For
    ''' example, if All Users is already assigned, DgvAllGroup holds only All Devices at row 0. When
    ''' All Devices is already assigned, there is no row, so the getter returns False and the setter
    ''' does nothing.
    ''' </summary>
    Public Property IsAllDevicesSelected As Boolean
        Get
            If IsAllDevicesAlreadySelected = False Then
                If IsAllUsersAlreadySelected Then
                    Return DgvAllGroup.Rows.Item(0).Cells("AllGroupSelected").Value
                Else
                    Return DgvAllGroup.Rows.Item(1).Cells("AllGroupSelected").Value
                End If
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If IsAllDevicesAlreadySelected = False Then
                If IsAllUsersAlreadySelected Then
                    DgvAllGroup.Rows.Item(0).Cells("AllGroupSelected").Value = value
                Else
                    DgvAllGroup.Rows.Item(1).Cells("AllGroupSelected").Value = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' When present, All Users is always row 0 because it is added first; when it is already
    ''' assigned, reads give False and writes are ignored.
    ''' </summary>
    Public Property IsAllUserSelected As Boolean
        Get
            If IsAllUsersAlreadySelected = False Then
                Return DgvAllGroup.Rows.Item(0).Cells("AllGroupSelected").Value
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If IsAllUsersAlreadySelected = False Then
                DgvAllGroup.Rows.Item(0).Cells("AllGroupSelected").Value = value
            End If
        End Set
    End Property

    Private Property NextLink As String
        Get
            Return _NextLink
        End Get
        Set(value As String)
            _NextLink = value
        End Set
    End Property


    ''' <summary>
    ''' Every loaded row is read, so a checked group hidden by the filter is still returned.
    ''' </summary>
    Public ReadOnly Property SelectedGroups As List(Of AzureGroup)
        Get
            Dim groups As New List(Of AzureGroup)
            For Each row As DataRow In _groupTable.Rows
                ' Only the id and name are copied into each AzureGroup; description and creation
                ' date stay in the table.
                If CBool(row("Selected")) Then
                    groups.Add(New AzureGroup With {
                                   .id = row("GroupId").ToString(),
                                   .displayName = CStr(row("GroupName"))
                                   })
                End If
            Next
            Return groups
        End Get
    End Property


    'Methods
    Private Sub InitializeDataTable()
        ' Clearing first keeps a repeat call from adding columns with names that already exist,
        ' which the column collection rejects.
        _groupTable.Columns.Clear()
        _groupTable.Columns.Add("Selected", GetType(Boolean))
        _groupTable.Columns.Add("GroupName", GetType(String))
        _groupTable.Columns.Add("GroupDescription", GetType(String))
        _groupTable.Columns.Add("CreatedDate", GetType(Date))
        _groupTable.Columns.Add("GroupId", GetType(String))
    End Sub

    ''' <summary>
    ''' The comparison ignores case, so ids that differ only in letter case still count as a match;
    ''' the list is scanned in order.
    ''' </summary>
    Private Function IsGroupAlreadySelected(ByRef groupId As String) As Boolean
        Dim matchFound As Boolean = False
        For Each selectGroupId As String In AlreadySelectedGroupIds
            If String.Compare(selectGroupId, groupId, True) = 0 Then
                Return True
            End If
        Next selectGroupId
        Return matchFound
    End Function

    ''' <summary>
    ''' Called on the loader thread from Shown and on the UI thread from BtnReload; fetch failures
    ''' are logged and shown here, and the current rows stay as they are.
    ''' </summary>
    Private Sub GrabAllGroups()
        Try
            Dim allGroups As AzureGroupCollection = _intuneSrv.GetSecurityGroupCollection()
            LoadGroups(allGroups)
        Catch ex As Exception
            Logger.Write($"An error occurred while listing Azure security groups: {ex.Message}", Logger.Severity.Errors)
            MessageBox.Show($"An error occurred while listing Azure security group: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub SearchGroups()
        Try
            ' SelectedIndex 0 maps to Contains, and anything else maps to StartsWith.
            Dim searchOperator As FilterDisplayName.Operator = If(CmbBxStringOperators.SelectedIndex = 0, FilterDisplayName.Operator.Contains, FilterDisplayName.Operator.StartsWith)
            Dim allGroups As AzureGroupCollection = _intuneSrv.SearchSecurityGroup(TxtBxSearch.Text, searchOperator)
            LoadGroups(allGroups)
        Catch ex As Exception
            Logger.Write($"An error occurred while listing Azure security groups: {ex.Message}", Logger.Severity.Errors)
            MessageBox.Show($"An error occurred while listing Azure security group: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The parameter has no declared type, so its NextLink and Items members are resolved at run
    ''' time.
    ''' </summary>
    Private Sub LoadGroups(groupCollection)
        ' If the form is not created, the results are dropped. Invoke runs the body on the UI
        ' thread and makes the calling thread wait until it finishes.
        If Me.Created Then
            Me.Invoke(Sub()
                          Me.Cursor = Cursors.WaitCursor
                          BtnLoadMore.Enabled = False
                          BtnReload.Enabled = False
                          DgvAzureGroups.Enabled = False
                          Try
                              ' Ids of ticked rows are gathered before the table is cleared and
                              ' passed to DisplayGroups, so groups that return stay ticked. For
                              ' example, with A ticked and a new result of A and B, A comes back
                              ' ticked and B unticked, while ticked groups missing from the result
                              ' are lost.
                              Dim selectedGroup As New List(Of String)
                              Dim cellValue As String
                              For Each row As DataRow In _groupTable.Rows
                                  Try
                                      If CBool(row("Selected")) Then
                                          cellValue = row("GroupId").ToString()
                                          selectedGroup.Add(cellValue)
                                      End If
                                  Catch
                                      'no error handling, if an error appear, not a problem since selected status will be reset
                                  End Try
                              Next
                              _groupTable.Clear()
                              ' Even on a reload or search, the old paging link is replaced, so
                              ' Load more continues from the newest listing.
                              NextLink = groupCollection.NextLink
                              Logger.Write($"{groupCollection.Items.Count} security groups found.", Logger.Severity.Information)
                              DisplayGroups(groupCollection, selectedGroup)
                              ' Rows are sorted by name after each full load; appended pages from
                              ' LoadMoreGroups are not sorted again here.
                              DgvAzureGroups.Sort(DgvAzureGroups.Columns("GroupName"), ComponentModel.ListSortDirection.Ascending)
                          Catch ex As Exception
                              Logger.Write($"An error occurred while listing Azure security groups: {ex.Message}", Logger.Severity.Errors)
                              MessageBox.Show($"An error occurred while listing Azure security group: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                          End Try
                          ' This reset sits outside the Try, so the cursor and controls recover
                          ' even after an error.
                          Me.Cursor = Cursors.Default
                          BtnLoadMore.Enabled = Not String.IsNullOrEmpty(NextLink)
                          BtnReload.Enabled = True
                          DgvAzureGroups.Enabled = True
                      End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Runs directly on the UI thread and appends to the current rows instead of clearing them. It
    ''' passes an empty list because existing rows keep their own ticks, and new rows start
    ''' unticked.
    ''' </summary>
    Private Sub LoadMoreGroups()
        Cursor = Cursors.WaitCursor
        BtnLoadMore.Enabled = False
        BtnReload.Enabled = False
        DgvAzureGroups.Enabled = False

        Try
            Dim secuityGroups As AzureGroupCollection = _intuneSrv.GetSecurityGroupCollection(NextLink)
            NextLink = secuityGroups.NextLink
            Logger.Write($"{secuityGroups.Items.Count} other security groups found.", Logger.Severity.Information)
            DisplayGroups(secuityGroups, New List(Of String))
        Catch ex As Exception
            Logger.Write($"An error occurred while listing more Azure security groups: {ex.Message}", Logger.Severity.Errors)
            MessageBox.Show($"An error occurred while listing more Azure security group: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Cursor = Cursors.Default
        BtnLoadMore.Enabled = Not String.IsNullOrEmpty(NextLink)
        BtnReload.Enabled = True
        DgvAzureGroups.Enabled = True
    End Sub

    ''' <summary>
    ''' The auto-complete lists are rebuilt from this batch only, so after Load more the filter
    ''' suggestions hold just the latest page.
    ''' </summary>
    Private Sub DisplayGroups(ByRef securityGroups As AzureGroupCollection, ByRef selectedGroups As List(Of String))
        Dim autoCompleteGroupName As New AutoCompleteStringCollection()
        Dim autoCompleteGroupDescription As New AutoCompleteStringCollection()

        For Each group As AzureGroup In securityGroups.Items
            Try
                If IsGroupAlreadySelected(group.id) Then
                    Continue For
                End If

                ' Entries of this OData type can appear in the listing and are dropped so that
                ' only groups become rows.
                If group.odataType = "#microsoft.graph.administrativeUnit" Then
                    Continue For
                End If

                Dim newRow As DataRow
                newRow = _groupTable.NewRow()
                newRow("GroupId") = group.id
                newRow("GroupName") = group.displayName
                newRow("GroupDescription") = group.description
                newRow("CreatedDate") = group.createdDateTime
                ' Restores a tick from the ids captured in LoadGroups; this check is
                ' case-sensitive, unlike IsGroupAlreadySelected.
                newRow("Selected") = selectedGroups.Contains(group.id)
                _groupTable.Rows.Add(newRow)

                'add those values to the auto-complete options
                autoCompleteGroupName.Add(group.displayName)
                If Not String.IsNullOrWhiteSpace(group.description) Then
                    autoCompleteGroupDescription.Add(group.description)
                End If
            Catch
                Continue For
            End Try
        Next
        TxtBxNameFilter.AutoCompleteCustomSource = autoCompleteGroupName
        TxtBxDescriptionFilter.AutoCompleteCustomSource = autoCompleteGroupDescription
    End Sub

    ''' <summary>
    ''' Builds a DataView row filter. Single quotes are doubled so they stay inside the string
    ''' literal, so a name filter of HR's becomes GroupName LIKE '%HR''s%'. An empty name uses '%',
    ''' and the description clause is added only when its box has text. If the expression is
    ''' rejected, for example because of characters that LIKE treats as special, the filter is
    ''' removed and every loaded row shows.
    ''' </summary>
    Private Sub FilterResult()
        Try
            'Name
            Dim filterName As String = If(String.IsNullOrEmpty(TxtBxNameFilter.Text), "%", $"%{TxtBxNameFilter.Text.Replace("'", "''")}%")
            'Description
            Dim filterDescription As String = If(String.IsNullOrEmpty(TxtBxDescriptionFilter.Text), String.Empty, $" AND GroupDescription LIKE '%{TxtBxDescriptionFilter.Text.Replace("'", "''")}%'")
            'Final Filter
            Dim finalFilter As String = $"GroupName LIKE '{filterName}'{filterDescription}"
            BindingSource1.Filter = finalFilter
        Catch ex As Exception
            BindingSource1.RemoveFilter()
        End Try
    End Sub
    ''' <summary>
    ''' Opens the members dialog modally, so this form waits until that dialog closes.
    ''' </summary>
    Private Sub ShowGroupMembers(groupName As String, groupId As String)
        Try
            Dim groupMemberDisplayer As New FrmAzureGroupMembersDisplayer(_intuneSrv, groupName, groupId)
            groupMemberDisplayer.ShowDialog(Me)
        Catch ex As Exception
            Logger.Write($"An error occurred while showing group members: {ex.Message}", Logger.Severity.Errors)
            MessageBox.Show($"An error occurred while showing group members: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    'Events
    Private Sub CmbBxStringOperators_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbBxStringOperators.SelectedIndexChanged
        ' The notice shows only while Contains is chosen.
        LblNotice.Visible = (CmbBxStringOperators.SelectedIndex = 0)
    End Sub
    ''' <summary>
    ''' The space key toggles the tick of the first selected row only.
    ''' </summary>
    Private Sub DgvAllGroup_KeyPress(sender As Object, e As KeyPressEventArgs) Handles DgvAllGroup.KeyPress
        If e.KeyChar = " " Then
            If DgvAllGroup.SelectedRows.Count() > 0 Then
                DgvAllGroup.SelectedRows(0).Cells("AllGroupSelected").Value = Not DgvAllGroup.SelectedRows(0).Cells("AllGroupSelected").Value
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each selected row is flipped on its own, so with one ticked and one unticked row selected,
    ''' the two swap states instead of matching.
    ''' </summary>
    Private Sub DgvAzureGroups_KeyPress(sender As Object, e As KeyPressEventArgs) Handles DgvAzureGroups.KeyPress
        If e.KeyChar = " " Then
            For Each selectedRow As DataGridViewRow In DgvAzureGroups.SelectedRows
                selectedRow.Cells("Selected").Value = Not selectedRow.Cells("Selected").Value
            Next selectedRow
        End If
    End Sub

    Private Sub DgvAzureGroups_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DgvAzureGroups.CellMouseDoubleClick
        ' A row index of -1 is the header row, which has no group to show.
        If e.RowIndex <> -1 Then
            ShowGroupMembers(DgvAzureGroups.Rows.Item(e.RowIndex).Cells.Item("GroupName").Value.ToString(), DgvAzureGroups.Rows.Item(e.RowIndex).Cells.Item("GroupId").Value.ToString())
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
        ' Setting DialogResult closes the modal form, and the caller then reads the selection
        ' properties.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub TxtBxSearch_TextChanged(sender As Object, e As EventArgs) Handles TxtBxSearch.TextChanged
        ' Search stays disabled for blank or whitespace-only text; the Enter key path in
        ' TxtBxSearch_KeyDown goes through PerformClick, which does nothing while the button is
        ' disabled.
        BtnSearch.Enabled = (Not String.IsNullOrWhiteSpace(TxtBxSearch.Text))
    End Sub

    Private Sub GroupFilter_TextChanged(sender As Object, e As EventArgs) Handles TxtBxDescriptionFilter.TextChanged, TxtBxNameFilter.TextChanged
        FilterResult()
    End Sub

    Private Sub FrmAzureGroupSelector_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Loads only when the grid is empty, then starts the full listing on a separate thread so
        ' the dialog paints first.
        If DgvAzureGroups.Rows.Count = 0 Then
            _loadGroupThread = New Threading.Thread(AddressOf GrabAllGroups)
            _loadGroupThread.Start()
        End If
    End Sub

    Private Sub TxtBxSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtBxSearch.KeyDown
        If e.KeyCode = Keys.Enter Then
            BtnSearch.PerformClick()
        End If
    End Sub
End Class
