' Dialog that asks for one line of text: the constructor seeds the text box, and OK or Cancel
' closes the dialog with the matching result.
Option Strict On
Option Explicit On
Option Infer On

Namespace ObmeRen
Public Class FrmAdditionalArg
    Public Sub New(Optional ByRef defaultResponse As String = "")

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        InputText = defaultResponse
    End Sub

    ''' <summary>
    ''' Has no backing field; it reads and writes the text box directly, so callers fetch the
    ''' entered text here after OK.
    ''' </summary>
    Public Property InputText As String
        Get
            Return txtBxInput.Text
        End Get
        Set(value As String)
            txtBxInput.Text = value
        End Set
    End Property

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub
End Class
End Namespace
