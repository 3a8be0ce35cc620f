' A dialog that shows an app id and collects an encryption key, an initialization vector and an
' output folder before an extraction. The constructor pre-fills the text boxes. Every TextChanged
' event re-checks the input, so Extract is enabled only while all three required values are
' non-blank. Both buttons close the dialog through DialogResult. After OK, the caller reads the
' values back through the read-only properties.
Namespace ObmeRen
Public Class FrmIntuneExtractInfo
    Public Sub New(ByVal appId As String, ByVal encryptionKey As String, ByVal initializationVector As String)
        InitializeComponent()
        TxtBxAppId.Text = appId
        TxtBxEncryptionKey.Text = encryptionKey
        TxtBxInitializationVector.Text = initializationVector
        ' A key or IV that was passed in non-blank is locked against editing. A blank one stays
        ' editable so the user can type it in.
        TxtBxEncryptionKey.ReadOnly = (Not String.IsNullOrWhiteSpace(TxtBxEncryptionKey.Text))
        TxtBxInitializationVector.ReadOnly = (Not String.IsNullOrWhiteSpace(TxtBxInitializationVector.Text))
    End Sub

    Public ReadOnly Property EncryptionKey As String
        Get
            Return TxtBxEncryptionKey.Text
        End Get
    End Property

    Public ReadOnly Property InitializationVector As String
        Get
            Return TxtBxInitializationVector.Text
        End Get
    End Property

    Public ReadOnly Property OutputFolder As String
        Get
            Return TxtBxFolderPath.Text
        End Get
    End Property

    Private Sub ValidateUserInput()
        ' Only the key, IV and folder count here. The app id box also raises this check, but its
        ' content never affects the result.
        BtnExtract.Enabled = (Not String.IsNullOrWhiteSpace(TxtBxEncryptionKey.Text) AndAlso
                              Not String.IsNullOrWhiteSpace(TxtBxInitializationVector.Text) AndAlso
                              Not String.IsNullOrWhiteSpace(TxtBxFolderPath.Text))
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub

    Private Sub BntExtract_Click(sender As Object, e As EventArgs) Handles BtnExtract.Click
        DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnBrowse_Click(sender As Object, e As EventArgs) Handles BtnBrowse.Click
        Try
            Dim folderDlg As FolderBrowserDialog = New FolderBrowserDialog()

            ' If the user cancels the folder picker, the previously chosen path stays unchanged.
            If (folderDlg.ShowDialog() = DialogResult.OK) Then
                TxtBxFolderPath.Text = folderDlg.SelectedPath
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub TxtBx_TextChanged(sender As Object, e As EventArgs) Handles TxtBxEncryptionKey.TextChanged, TxtBxInitializationVector.TextChanged, TxtBxFolderPath.TextChanged, TxtBxAppId.TextChanged
        ValidateUserInput()
    End Sub
End Class
End Namespace
