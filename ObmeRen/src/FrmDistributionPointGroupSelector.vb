' Shows the distribution point groups read from an SMS provider in a grid, lets the user tick some
' of them, and hands the ticked ones back. The constructor stores the connection details and the
' names to preselect. The Shown handler connects, fills the grid and ticks any rows whose names
' were preselected. Clicks, double-clicks and the space key flip the GroupSelected checkbox. OK
' rebuilds SelectedDpGroups from the ticked rows, so a caller reads that list only after an OK
' result.
Imports ElleVan

Namespace ObmeRen
Public Class FrmDistributionPointGroupSelector
    Sub New(ByVal smsProviderName As String, ByVal login As String, ByVal password As String, ByVal preselectedDpGroups As List(Of String))
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _SelectedDpGroups = New List(Of SmsDistributionPoint)
        Me.SmsProviderName = smsProviderName
        Me.Login = login
        Me.Password = password
        ' Names are matched to group names with List.Contains, an exact, case-sensitive string
        ' comparison.
        Me.PreselectedDpGroups.AddRange(preselectedDpGroups)
    End Sub
    
    Private Property SmsProviderName As String = String.Empty
    Private Property Login As String = String.Empty
    Private Property Password As String = String.Empty
    Private ReadOnly Property PreselectedDpGroups As New List(Of String)
    Public ReadOnly Property SelectedDpGroups As List(Of SmsDistributionPoint)
    
    ''' <summary>
    ''' Loading runs on Shown rather than Load, so the form is already on screen while the wait
    ''' cursor shows during the provider query.
    ''' </summary>
    Private Sub FrmDistributionPointGroupSelector_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim sccm As SccmHelper
            ' Credentials are used only as a pair: if either one is empty, both are passed as
            ' empty strings.
            If Not String.IsNullOrEmpty(Me.Login) AndAlso Not String.IsNullOrEmpty(Me.Password) Then
                sccm = New SccmHelper(Me.SmsProviderName, Me.Login, Me.Password)
            Else
                sccm = New SccmHelper(Me.SmsProviderName, String.Empty, String.Empty)
            End If
            Dim dpGroups As List(Of TordeNia.ConfigMgr.SmsDistributionPointGroup) = sccm.GetAllDPGroups
            Me.dgvDpGroups.Rows.Clear()
            For Each dpg As TordeNia.ConfigMgr.SmsDistributionPointGroup In dpGroups
                Dim index As Integer = Me.dgvDpGroups.Rows.Add
                Me.dgvDpGroups.Rows(index).Cells("GroupName").Value = dpg.Name
                Me.dgvDpGroups.Rows(index).Cells("GroupDescription").Value = dpg.Description
                Me.dgvDpGroups.Rows(index).Cells("GroupMemberCount").Value = dpg.MemberCount
                ' With a preselection of "Site A", only a row named exactly "Site A" is ticked;
                ' the checkbox on every other row is left unset rather than set to False.
                If Me.PreselectedDpGroups.Contains(dpg.Name) Then
                    Me.dgvDpGroups.Rows(index).Cells("GroupSelected").Value = True
                End If
            Next
            Me.Cursor = Cursors.Default
        Catch ex As UnauthorizedAccessException
            Me.Cursor = Cursors.Default
            MessageBox.Show($"{My.Resources.Err_SmsConnectionAuthFailed} {ex.Message}", "Connection Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MessageBox.Show($"{My.Resources.Err_SmsConnectionFailed} {ex.Message}", "Connection Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub dgvDpGroups_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvDpGroups.CellMouseClick
        Try
            ' A row index of -1 is the header row, so header clicks change nothing.
            If e.ColumnIndex = Me.dgvDpGroups.Columns("GroupSelected").Index AndAlso e.RowIndex <> -1 AndAlso e.Button = MouseButtons.Left Then
                Me.dgvDpGroups.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = Not Me.dgvDpGroups.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
            End If
        Catch ex As Exception
            'empty
        End Try
    End Sub

    Private Sub dgvDpGroups_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvDpGroups.CellMouseDoubleClick
        Try
            Dim rowIndex As Integer = e.RowIndex
            Dim checkBoxColumnIndex As Integer = Me.dgvDpGroups.Columns("GroupSelected").Index
            ' The checkbox column is left out because single clicks there are already handled by
            ' the click handler.
            If e.ColumnIndex <> checkBoxColumnIndex AndAlso rowIndex <> -1 AndAlso e.Button = MouseButtons.Left Then
                Me.dgvDpGroups.Rows(rowIndex).Cells(checkBoxColumnIndex).Value = Not Me.dgvDpGroups.Rows(rowIndex).Cells(checkBoxColumnIndex).Value
            End If
        Catch ex As Exception
            'empty
        End Try
    End Sub

    Private Sub dgvDpGroups_KeyPress(sender As Object, e As KeyPressEventArgs) Handles dgvDpGroups.KeyPress
        ' Each selected row is flipped on its own, so if ticked and unticked rows are selected
        ' together, every one of them is inverted.
        If CStr(e.KeyChar) = " " Then
            Try
                Dim checkBoxColumnIndex As Integer = Me.dgvDpGroups.Columns("GroupSelected").Index
                If Me.dgvDpGroups.SelectedRows IsNot Nothing Then
                    For Each ctrl As DataGridViewRow In Me.dgvDpGroups.SelectedRows
                        ctrl.Cells(checkBoxColumnIndex).Value = Not ctrl.Cells(checkBoxColumnIndex).Value
                    Next
                End If
            Catch ex As Exception
                'empty
            End Try
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ' Cleared first so that pressing OK again does not add groups twice.
        Me.SelectedDpGroups.Clear()
        If Me.dgvDpGroups.Rows IsNot Nothing AndAlso Me.dgvDpGroups.Rows.Count > 0 Then
            For Each ctrl As DataGridViewRow In Me.dgvDpGroups.Rows
                Try
                    ' If reading or comparing a row throws, the empty Catch skips that row and the
                    ' loop moves on to the rest.
                    If ctrl.Cells(Me.dgvDpGroups.Columns("GroupSelected").Index).Value = True Then
                        ' Cell values are passed in the order name, description, member count.
                        Dim dp As New SmsDistributionPoint(ctrl.Cells(dgvDpGroups.Columns("GroupName").Index).Value, ctrl.Cells(dgvDpGroups.Columns("GroupDescription").Index).Value, ctrl.Cells(dgvDpGroups.Columns("GroupMemberCount").Index).Value)
                        Me.SelectedDpGroups.Add(dp)
                    End If
                Catch ex As Exception
                    'empty
                End Try
            Next
        End If
        ' Setting DialogResult closes the form when it is shown modally.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

End Class
End Namespace
