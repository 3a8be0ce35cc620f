' Shows given text in a dialog whose buttons copy it to the clipboard or close with Cancel;
' clipboard failures are reported in a message box.
Namespace ObmeRen
Public Class FrmLocalizedDescriptionViewer

    Public Sub New(text As String)
        InitializeComponent()
        TxtBxText.Text = text
    End Sub

    Private Sub BtnCopyToClipboard_Click(sender As Object, e As EventArgs) Handles BtnCopyToClipboard.Click
        Try
            Clipboard.SetText(TxtBxText.Text)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub
End Class
End Namespace
