' Edits a product's custom display name, localized name, localized description and icon path in a
' modal dialog. The constructor fills the text boxes from the product, and the public properties
' read and write those boxes directly, so callers read results after ShowDialog returns OK. Link
' labels insert placeholder tokens at the caret of the name boxes. Any change to the icon path
' reloads a preview image that the form owns and disposes.
Imports System.IO

Namespace ObmeRen
Public Class FrmCustomAppData

    ''' <summary>
    ''' Holds the first display-info Description for the default-description link, and stays empty
    ''' if the constructor fails before reaching it.
    ''' </summary>
    Private Property DefaultLocalizedDescription As String = String.Empty

    Sub New(ByRef product As TordeNia.Product)
        InitializeComponent()

        ' The assignments run in order and the empty Catch stops at the first failure, so an empty
        ' DisplayInfoCollection leaves only the app name filled.
        Try
            TxtBxAppName.Text = product.RightClickOptions.CustomName
            TxtBxLocalizedDescription.Text = product.DisplayInfoCollection(0).CustomLocalizedDescription
            ' Setting the icon path here raises TextChanged, so the preview loads during
            ' construction.
            TxtBxIconPath.Text = product.DisplayInfoCollection(0).CustomLocalizedIcon
            TxtBxLocalizedName.Text = product.DisplayInfoCollection(0).CustomLocalizedName
            DefaultLocalizedDescription = product.DisplayInfoCollection(0).Description
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each of these properties maps straight onto a text box, so the form keeps no separate copy
    ''' of the values.
    ''' </summary>
    Public Property CustomName As String
        Get
            Return TxtBxAppName.Text
        End Get
        Set(value As String)
            TxtBxAppName.Text = value
        End Set
    End Property

    Public Property CustomLocalizedName As String
        Get
            Return TxtBxLocalizedName.Text
        End Get
        Set(value As String)
            TxtBxLocalizedName.Text = value
        End Set
    End Property

    Public Property CustomLocalizedDescription As String
        Get
            Return TxtBxLocalizedDescription.Text
        End Get
        Set(value As String)
            TxtBxLocalizedDescription.Text = value
        End Set
    End Property

    Public Property CustomIcon As String
        Get
            Return TxtBxIconPath.Text
        End Get
        Set(value As String)
            TxtBxIconPath.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Inserts at the caret without replacing any selected text, then moves the caret just past the
    ''' token. For example, caret 4 with "%Version%" (9 chars) leaves the caret at 13. Select
    ''' returns focus to the box after the link click took it.
    ''' </summary>
    Private Sub InsertToken(ByVal token As String, ByVal txtBx As TextBox)
        Try
            Dim pos As Integer = txtBx.SelectionStart
            txtBx.Text = txtBx.Text.Insert(pos, token)
            txtBx.SelectionStart = pos + token.Length
            txtBx.SelectionLength = 0
            txtBx.Select()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' Setting DialogResult closes the modal form and tells the caller whether to read the
        ' properties.
        DialogResult = DialogResult.Cancel
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnBrowseForIcon_Click(sender As Object, e As EventArgs) Handles BtnBrowseForIcon.Click
        Try
            Using ofd As New OpenFileDialog
                ofd.Filter = "All supported files|*.png;*.jpg;*.bmp"
                ofd.FilterIndex = 1

                If ofd.ShowDialog = DialogResult.OK Then
                    ' Going through the property updates the text box, whose TextChanged handler
                    ' then loads the preview.
                    CustomIcon = ofd.FileName
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub TxtBxIconPath_TextChanged(sender As Object, e As EventArgs) Handles TxtBxIconPath.TextChanged
        Try
            ' The old bitmap is detached before it is disposed, so the picture box never holds a
            ' disposed image. A missing or unreadable file leaves the preview empty because errors
            ' are swallowed.
            Dim oldImage As Image = PctBxIcon.Image
            PctBxIcon.Image = Nothing
            If oldImage IsNot Nothing Then oldImage.Dispose()
            Dim ifo As New IO.FileInfo(TxtBxIconPath.Text)
            If ifo.Exists Then
                Dim bm As New Bitmap(ifo.FullName)
                PctBxIcon.Image() = bm
            End If
        Catch
        End Try
    End Sub

    Private Sub LnkLblShowDefaultDescription_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblShowDefaultDescription.LinkClicked
        Try
            ' The viewer shows the product's stored description, not the text being edited.
            Using f As New FrmLocalizedDescriptionViewer(DefaultLocalizedDescription)
                f.ShowDialog()
            End Using
        Catch
        End Try
    End Sub

    Private Sub FrmCustomAppData_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' Releases the last preview bitmap, which TxtBxIconPath_TextChanged created and the form
        ' owns.
        If PctBxIcon.Image IsNot Nothing Then
            PctBxIcon.Image.Dispose()
            PctBxIcon.Image = Nothing
        End If
    End Sub

    Private Sub LnkLblVendorName_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblVendorName.LinkClicked
        ' These links insert into TxtBxAppName, and the Localized links below insert the same
        ' tokens into TxtBxLocalizedName.
        InsertToken("%VendorName%", TxtBxAppName)
    End Sub

    Private Sub LnkLblProductName_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblProductName.LinkClicked
        InsertToken("%ProductName%", TxtBxAppName)
    End Sub

    Private Sub LnkLblVersion_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblVersion.LinkClicked
        InsertToken("%Version%", TxtBxAppName)
    End Sub

    Private Sub LnkLblOriginalName_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblOriginalName.LinkClicked
        InsertToken("%OriginalName%", TxtBxAppName)
    End Sub

    Private Sub LnkLblLocalizedVendorName_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblLocalizedVendorName.LinkClicked
        InsertToken("%VendorName%", TxtBxLocalizedName)
    End Sub

    Private Sub LnkLblLocalizedProductName_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblLocalizedProductName.LinkClicked
        InsertToken("%ProductName%", TxtBxLocalizedName)
    End Sub

    Private Sub LnkLblLocalizedVersion_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblLocalizedVersion.LinkClicked
        InsertToken("%Version%", TxtBxLocalizedName)
    End Sub

    Private Sub LnkLblLocalizedOriginalName_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblLocalizedOriginalName.LinkClicked
        InsertToken("%OriginalName%", TxtBxLocalizedName)
    End Sub
End Class
End Namespace
