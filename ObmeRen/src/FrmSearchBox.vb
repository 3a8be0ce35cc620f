' A modal prompt that collects one line of search text. It can prefill the previous search and
' show an error message in red. The caller reads InputText after an OK result, and Enter and
' Escape act as OK and Cancel.
Namespace ObmeRen
Public Class FrmSearchBox
    Property InputText As String
    Public Sub New(prompt As String, lastSearchedProduct As String, Optional ByVal errorMessage As String = "")
        InitializeComponent()
        lblPrompt.Text = prompt
        If Not String.IsNullOrEmpty(lastSearchedProduct) Then
            txtInput.Text = lastSearchedProduct
        End If
        If Not String.IsNullOrEmpty(errorMessage) Then
            lblErrorMessage.Text = errorMessage
            lblErrorMessage.ForeColor = Drawing.Color.Red
        Else
            ' With no error message, the label is hidden instead of left blank.
            lblErrorMessage.Visible = False
        End If
        ' KeyDown is wired here, not with Handles, so Enter and Escape are caught while the box
        ' has focus.
        AddHandler txtInput.KeyDown, AddressOf txtInput_KeyDown
        Me.AcceptButton = BtnOk
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        ' InputText is copied only on OK, so a cancelled dialog leaves it unchanged.
        InputText = txtInput.Text
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub txtInput_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            BtnOk.PerformClick()
        End If
        If e.KeyCode = Keys.Escape Then
            DialogResult = DialogResult.Cancel
            Close()
        End If
    End Sub
End Class
End Namespace
