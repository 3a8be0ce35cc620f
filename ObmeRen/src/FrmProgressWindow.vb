' Dialog that reports the WsusHelper's per-item results. Each ItemProcessed event moves the
' progress bar and appends a row showing success or the error text. ActionCompleted fills the bar,
' enables Close and shows the totals. The handlers run their UI work on the form's thread through
' Invoke and update counters that Reset clears before the form is reused. An exception from Invoke
' is swallowed, and the item is then left uncounted.
Imports RallaTix_Wsus

Namespace ObmeRen
Public Class FrmProgressWindow
    Dim _totalItem = 0
    Dim _success = 0
    Dim _failed = 0

    Sub New(ByRef wsusHlp As WsusHelper)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        AddHandler wsusHlp.ItemProcessed, AddressOf WsusHelper_ItemProcessed
        AddHandler wsusHlp.ActionCompleted, AddressOf WsusHelper_ActionCompleted
    End Sub
    Sub Reset(ByRef description As String)
        lblDescription.Text = description
        dgvResult.Rows.Clear()
        prgBrProgress.Value = 0
        btnClose.Enabled = False
        _totalItem = 0
        _success = 0
        _failed = 0
    End Sub

    Private Sub WsusHelper_ActionCompleted()
        Dim completeAction As New Action(Sub()
                                             prgBrProgress.Value = 100
                                             btnClose.Enabled = True
                                             ToolStripStatusTotalCount.Text = $"Total= {_totalItem}"
                                             ToolStripStatusSuccessCount.Text = $"Success= {_success}"
                                             ToolStripStatusFailedCount.Text = $"Failed= {_failed}"
                                         End Sub)
        Try
            Me.Invoke(completeAction)
        Catch
        End Try
    End Sub

    Private Sub WsusHelper_ItemProcessed(Title As String, PercentDone As Single, ErrorMessage As String)
        Dim addRowAction As New Action(Sub()
                                           ' PercentDone is clamped to 0–100 before conversion, so
                                           ' out-of-range event values never exceed the bar's
                                           ' range.
                                           prgBrProgress.Value = CInt(Math.Min(Math.Max(0.0F, PercentDone), 100.0F))
                                           Dim i As Integer = dgvResult.Rows.Add
                                           dgvResult.Rows(i).Cells("Title").Value = Title
                                           dgvResult.Rows(i).Cells("Result").Value = If(String.IsNullOrEmpty(ErrorMessage), "Success", ErrorMessage)
                                           dgvResult.Rows(i).Cells("Status").Value = If(String.IsNullOrEmpty(ErrorMessage), My.Resources.Active_Catalog, My.Resources.Expired_Catalog)
                                           ' Scrolls to the newest row so the latest result stays
                                           ' visible.
                                           dgvResult.FirstDisplayedScrollingRowIndex = dgvResult.Rows.Count - 1
                                       End Sub)
        Try
            Me.Invoke(addRowAction)
            ' Counted only after Invoke returns, so the totals match the rows actually added.
            _totalItem += 1
            If String.IsNullOrEmpty(ErrorMessage) Then
                _success += 1
            Else
                _failed += 1
            End If
        Catch
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        DialogResult = DialogResult.OK
    End Sub
End Class
End Namespace
