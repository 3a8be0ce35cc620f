Imports AlroRex.Events
Imports AlroRex.Services.Interfaces
Imports PelbeFen
Imports TordeNia
Imports TordeNia.Wsus
Imports VellaRix

Namespace ObmeRen
''' <summary>
''' "Modify published updates": lists the updates published to WSUS (by default those of the enabled products), and
''' applies the chosen modification (decline, undecline, hide or show in the console, re-sign when re-signing is on,
''' delete) to the checked ones through the WSUS service. An update that fails is reported and the others go on.
''' </summary>
Public Class FrmUpdatesModificationWizard

    Private ReadOnly _enabledProductNames As HashSet(Of String)
    Private ReadOnly _wsusService As IWsusService
    Private _updates As New List(Of WsusUpdateDto)

    Public Sub New(sqlLogin As String, sqlPassword As String, enabledProducts As List(Of Product), enableResign As Boolean, timestampUrl As String, eventAggregator As IEventAggregator, wsusService As IWsusService)
        InitializeComponent()
        _wsusService = wsusService
        _enabledProductNames = New HashSet(Of String)((If(enabledProducts, New List(Of Product))).Select(Function(p) p.Name), StringComparer.OrdinalIgnoreCase)
        ChkBxEnabledProductsOnly.Checked = _enabledProductNames.Count > 0
        CmbBxModification.Items.AddRange({"Decline", "Undecline", "Hide", "Show"})
        If enableResign Then CmbBxModification.Items.Add("Resign")
        CmbBxModification.Items.Add("Delete")
        CmbBxModification.SelectedIndex = 0
    End Sub

    Private Sub DisplayUpdates()
        DgvUpdates.Rows.Clear()
        For Each wsusUpdate In _updates.Where(Function(u) Not ChkBxEnabledProductsOnly.Checked OrElse _enabledProductNames.Contains(u.Product))
            Dim row = DgvUpdates.Rows.Add(False, wsusUpdate.Title, wsusUpdate.Vendor, wsusUpdate.Product, If(wsusUpdate.IsDeclined, "Declined", If(wsusUpdate.IsApproved, "Approved", wsusUpdate.State.ToString())))
            DgvUpdates.Rows(row).Tag = wsusUpdate
        Next
    End Sub

    Private Async Function LoadUpdatesAsync() As Task
        Try
            _updates = If(Await _wsusService.GetAllLocallyPublishedUpdates(), New List(Of WsusUpdateDto))
        Catch ex As Exception
            _updates = New List(Of WsusUpdateDto)
            MessageBox.Show($"The updates published to WSUS could not be read: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        DisplayUpdates()
    End Function

    Private Function Apply(modification As String, wsusUpdate As WsusUpdateDto) As Task
        Select Case modification
            Case "Decline" : Return _wsusService.DeclineUpdates(wsusUpdate)
            Case "Undecline" : Return _wsusService.UndeclineUpdates(wsusUpdate)
            Case "Hide" : Return _wsusService.ChangeUpdateVisibility(wsusUpdate, Enums.WsusUpdateVisibilityLevel.Hide)
            Case "Show" : Return _wsusService.ChangeUpdateVisibility(wsusUpdate, Enums.WsusUpdateVisibilityLevel.Show)
            Case "Resign" : Return _wsusService.ReSignUpdates(wsusUpdate)
            Case Else : Return _wsusService.DeleteUpdates(wsusUpdate)
        End Select
    End Function

    Private Async Sub FrmUpdatesModificationWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Await LoadUpdatesAsync()
    End Sub

    Private Sub ChkBxEnabledProductsOnly_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxEnabledProductsOnly.CheckedChanged
        DisplayUpdates()
    End Sub

    Private Async Sub BtnApply_Click(sender As Object, e As EventArgs) Handles BtnApply.Click
        Dim modification = CStr(CmbBxModification.SelectedItem)
        Dim selected = DgvUpdates.Rows.Cast(Of DataGridViewRow)().Where(Function(r) CBool(r.Cells("Selected").Value)).Select(Function(r) CType(r.Tag, WsusUpdateDto)).ToList()
        If selected.Count = 0 Then
            MessageBox.Show("Select at least one update.", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If modification = "Delete" AndAlso MessageBox.Show($"Delete {selected.Count} update(s) from WSUS? This can't be undone.", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        Cursor = Cursors.WaitCursor
        BtnApply.Enabled = False
        Dim failures As New List(Of String)
        For Each wsusUpdate In selected
            Try
                Await Apply(modification, wsusUpdate)
            Catch ex As Exception
                Logger.WriteException($"while applying {modification} to {wsusUpdate.Title}", ex)
                failures.Add($"{wsusUpdate.Title}: {ex.GetBaseException().Message}")
            End Try
        Next
        LblResult.Text = If(failures.Count = 0,
                            $"{modification} applied to {selected.Count} update(s).",
                            $"{modification} applied to {selected.Count - failures.Count} of {selected.Count} update(s). Failed:{Environment.NewLine}{String.Join(Environment.NewLine, failures)}")
        Await LoadUpdatesAsync()
        BtnApply.Enabled = True
        Cursor = Cursors.Default
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        DialogResult = DialogResult.OK
    End Sub

End Class
End Namespace
