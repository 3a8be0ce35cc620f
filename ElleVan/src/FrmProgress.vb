''' <summary>
''' The progress window of FrmSccmAppManager's deletes: the caption and the item being worked on, and how many of
''' the count are done.
''' </summary>
Public Class FrmProgress

    Private ReadOnly _caption As String

    Public Sub New(caption As String, count As Integer)
        InitializeComponent()
        _caption = caption
        PrgBrProgress.Maximum = count
        LblStatus.Text = caption
    End Sub

    Public Sub UpdateStatus(itemName As String, index As Integer)
        LblStatus.Text = _caption & itemName
        PrgBrProgress.Value = Math.Min(PrgBrProgress.Maximum, Math.Max(0, index))
        LblStatus.Refresh()
        PrgBrProgress.Refresh()
    End Sub

End Class
