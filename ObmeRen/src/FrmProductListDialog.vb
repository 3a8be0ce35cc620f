' Shows a dialog with a title, explanatory text and a list of product strings, and reports the
' user's Yes or No choice as DialogResult OK or Cancel.
Namespace ObmeRen
Public Class FrmProductListDialog


    Sub New(ByRef dialogTitle As String, ByRef dialogText As String, ByRef productList As List(Of String))

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        txtContent.Text = If(Not String.IsNullOrEmpty(dialogText), dialogText, String.Empty)
        Me.Text = If(Not String.IsNullOrEmpty(dialogTitle), dialogTitle, String.Empty)

        ' Setting index 0 only works when there are items, so an empty list leaves the box blank
        ' with nothing selected.
        If productList.Count > 0 Then
            lbProductList.Items.AddRange(productList.ToArray)
            lbProductList.SelectedIndex = 0
        End If

        pbWarning.Image = System.Drawing.SystemIcons.Question.ToBitmap()

        lbProductList.Select()
    End Sub
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnYes.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnNo.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub txtContent_TextChanged(sender As Object, e As EventArgs) Handles txtContent.TextChanged
        Dim textBox As TextBox = DirectCast(sender, TextBox)
        Using g As Graphics = textBox.CreateGraphics(), sf As New StringFormat(CType(0, StringFormatFlags))
            Dim sizeF As SizeF = g.MeasureString(textBox.Text, textBox.Font, textBox.Width, sf)
            ' Sets the text box height to the wrapped height of its text at the current width,
            ' plus the top and bottom margins, so all of the text shows.
            textBox.Height = CInt(sizeF.Height + textBox.Margin.Top + textBox.Margin.Bottom)
        End Using
    End Sub
End Class
End Namespace
