' A dialog form where the user picks or clears two file paths, one with an MST filter and one with
' a CAB filter, which the caller reads through the read-only properties afterwards. Each browse
' button passes its text box's current value to GetFile and writes the result back into that box.
' OK and Cancel only set DialogResult and leave both paths as they are.
Imports System.IO

Namespace ObmeRen
Public Class FrmManageMstFile

    Private Enum FileType
        MST
        CAB
    End Enum

    Public Sub New(ByRef mstFilePath As String, ByRef cabFilePath As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        txtBxMstFilePath.Text = If(String.IsNullOrWhiteSpace(mstFilePath), String.Empty, mstFilePath)
        txtBxCabFilePath.Text = If(String.IsNullOrWhiteSpace(cabFilePath), String.Empty, cabFilePath)

    End Sub

    Public ReadOnly Property MstFilePath() As String
        Get
            Return txtBxMstFilePath.Text
        End Get

    End Property

    Public ReadOnly Property CabFilePath() As String
        Get
            Return txtBxCabFilePath.Text
        End Get

    End Property

    ''' <summary>
    ''' Returns the picked file, or filePath unchanged if the dialog is cancelled, so cancelling a
    ''' browse keeps the text box as it was.
    ''' </summary>
    Private Function GetFile(filePath As String, ByRef fileType As FileType) As String

        Dim ofd As OpenFileDialog = New OpenFileDialog()
        ' An empty or malformed path makes FileInfo throw; the catch lets the dialog open without
        ' a starting folder.
        Try
            Dim FileInfo = New FileInfo(filePath)
            If FileInfo.Directory.Exists Then
                ofd.InitialDirectory = FileInfo.Directory.FullName
                ' The old file is preselected only if it still exists; otherwise just its folder
                ' is used.
                If FileInfo.Exists Then ofd.FileName = FileInfo.Name
            End If
        Catch
            '' Do nothing
        End Try

        ofd.Filter = If(fileType = FileType.MST, "*.MST|*.mst", "*.CAB|*.cab")

        Return If(ofd.ShowDialog() <> DialogResult.OK, filePath, ofd.FileName)

    End Function

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ' Setting DialogResult closes a form shown modally, and the caller's ShowDialog returns
        ' this value.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub btnBrowseMstFile_Click(sender As Object, e As EventArgs) Handles btnBrowseMstFile.Click
        Me.txtBxMstFilePath.Text = GetFile(Me.txtBxMstFilePath.Text, FileType.MST)
    End Sub

    Private Sub btnBrowseCabFile_Click(sender As Object, e As EventArgs) Handles btnBrowseCabFile.Click
        Me.txtBxCabFilePath.Text = GetFile(Me.txtBxCabFilePath.Text, FileType.CAB)
    End Sub

    Private Sub btnRemoveMstFile_Click(sender As Object, e As EventArgs) Handles btnRemoveMstFile.Click
        Me.txtBxMstFilePath.Text = String.Empty
    End Sub

    Private Sub btnRemoveCabFile_Click(sender As Object, e As EventArgs) Handles btnRemoveCabFile.Click
        Me.txtBxCabFilePath.Text = String.Empty
    End Sub

End Class
End Namespace
