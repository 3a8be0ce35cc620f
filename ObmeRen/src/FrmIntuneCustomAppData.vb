' Runs a modal dialog for editing a product's custom app data: a naming-convention pattern, a
' localized description and an icon path with a live preview. The constructor fills the text boxes
' from the product's first display info entry, and the public properties read the edited text
' boxes back. The OK and Cancel buttons only set DialogResult, so callers should read the
' properties after OK. Link labels insert placeholder tokens into the naming box at the caret, and
' changing the icon path reloads the preview image.
Imports System.IO

Namespace ObmeRen
Public Class FrmIntuneCustomAppData

    Public Sub New(ByRef product As TordeNia.Product, ByVal namingConvention As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try
            ' Only the first DisplayInfoCollection entry is read. If it is missing, the exception
            ' is swallowed and the remaining display info lines are skipped.
            Me.TxtBxLocalizedDescription.Text = product.DisplayInfoCollection(0).CustomLocalizedDescription
            Me.TxtBxIconPath.Text = product.DisplayInfoCollection(0).CustomLocalizedIcon
            Me.DefaultLocalizedDescription = product.DisplayInfoCollection(0).Description
        Catch ex As Exception
        End Try
		' This runs after the Try block, so the naming convention is still set when reading
		' display info fails. Select gives the naming box focus so the token links insert at its
		' caret.
		Me.NamingConvention = namingConvention
		Me.TxtBxNamingConvention.Select()

    End Sub

	''' <summary>
	''' The value lives only in the text box. The private setter means only the constructor supplies
	''' the starting pattern, and callers read back the edited text.
	''' </summary>
	Public Property NamingConvention() As String
		Get
			Return TxtBxNamingConvention.Text
		End Get
		Private Set(ByVal value As String)
			TxtBxNamingConvention.Text = value
		End Set
	End Property

	Public Property CustomLocalizedDescription() As String
        Get
            Return Me.TxtBxLocalizedDescription.Text
        End Get
        Set(ByVal value As String)
            Me.TxtBxLocalizedDescription.Text = value
        End Set
    End Property

    Public Property CustomIcon() As String
        Get
            Return Me.TxtBxIconPath.Text
        End Get
        Set(ByVal value As String)
            Me.TxtBxIconPath.Text = value
        End Set
    End Property

    ''' <summary>
    ''' This is shown only through the default-description link and never in a text box.
    ''' </summary>
    Private Property DefaultLocalizedDescription() As String = String.Empty

    Private Sub InsertToken(ByVal token As String)
		Try
			' The caret is saved before Text is replaced, because assigning Text resets the
			' selection. Example: for text "App_" with the caret at 4, "%Version%" (9 chars) gives
			' "App_%Version%" with the caret at 13, right after the token.
			Dim pos As Integer = TxtBxNamingConvention.SelectionStart

			TxtBxNamingConvention.Text = TxtBxNamingConvention.Text.Insert(pos, token)
			TxtBxNamingConvention.SelectionStart = pos + token.Length
			TxtBxNamingConvention.SelectionLength = 0
			TxtBxNamingConvention.Select()
		Catch ex As Exception
			MessageBox.Show(ex.Message)
		End Try
    End Sub

    Private Sub BtnCancel_Click(sender As System.Object, e As System.EventArgs) Handles BtnCancel.Click
        ' Setting DialogResult closes the modal dialog with that result.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub BtnOk_Click(ByVal sender As System.Object, e As System.EventArgs) Handles BtnOk.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub BtnBrowseForIcon_Click(sender As Object, e As System.EventArgs) Handles BtnBrowseForIcon.Click
		Try
			Using ofd As OpenFileDialog = New OpenFileDialog()
				' There is a single filter entry, so FilterIndex 1 selects it.
				ofd.Filter = "All supported files|*.png;*.jpg;*.bmp"
				ofd.FilterIndex = 1

				If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
					' Setting CustomIcon changes the text box, which fires TextChanged and reloads
					' the preview.
					Me.CustomIcon = ofd.FileName
				End If
			End Using
		Catch ex As Exception
			MessageBox.Show(ex.Message)
		End Try
    End Sub

    Private Sub TxtBxIconPath_TextChanged(sender As Object, e As System.EventArgs) Handles TxtBxIconPath.TextChanged
        Try
            ' The old image is detached before being disposed, so the picture box never holds a
            ' disposed image. A missing file or unreadable image leaves the preview empty without
            ' an error.
            Dim oldImage As Image = Me.PctBxIcon.Image
            Me.PctBxIcon.Image = Nothing
            If oldImage IsNot Nothing Then oldImage.Dispose()
            Dim f As FileInfo = New FileInfo(Me.TxtBxIconPath.Text)
            If f.Exists Then
                Me.PctBxIcon.Image = New Bitmap(f.FullName)
            End If
        Catch
        End Try
    End Sub

    Private Sub LnkLblShowDefaultDescription_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LnkLblShowDefaultDescription.LinkClicked
        Try
            ' The Using block disposes the viewer once its modal window closes.
            Using frmDesc As FrmLocalizedDescriptionViewer = New FrmLocalizedDescriptionViewer(Me.DefaultLocalizedDescription)
                frmDesc.ShowDialog()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A Bitmap created from a file keeps that file locked until it is disposed, so the preview
    ''' image is released with the form.
    ''' </summary>
    Private Sub FrmIntuneCustomAppData_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        If Me.PctBxIcon.Image IsNot Nothing Then
            Me.PctBxIcon.Image.Dispose()
            Me.PctBxIcon.Image = Nothing
        End If
    End Sub

    Private Sub LnkLblVendorName_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LnkLblVendorName.LinkClicked
        ' Each of the four token links inserts its placeholder text at the caret through
        ' InsertToken.
        Me.InsertToken("%VendorName%")
    End Sub

    Private Sub LnkLblProductName_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LnkLblProductName.LinkClicked
        Me.InsertToken("%ProductName%")
    End Sub

    Private Sub LnkLblVersion_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LnkLblVersion.LinkClicked
        Me.InsertToken("%Version%")
    End Sub

    Private Sub LnkLblOriginalName_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LnkLblOriginalName.LinkClicked
        Me.InsertToken("%OriginalName%")
    End Sub

End Class
End Namespace
