' A dialog for editing a naming-convention string, with link labels that insert placeholder tokens
' at the caret. The constructor sets the title and initial text, then records whether at least one
' token is required. Each link handler passes its token constant to InsertToken. Validating
' rejects non-blank text that has none of the four tokens, while callers read the final text
' through NamingConvention.
Namespace ObmeRen
Public Class FrmIntuneNamingConvention

    ' Token constants
    Private Const VendorNameToken As String = "%VendorName%"
    Private Const ProductNameToken As String = "%ProductName%"
    Private Const VersionToken As String = "%Version%"
    Private Const OriginalNameToken As String = "%OriginalName%"

    ''' <summary>
    ''' Set once in the constructor; when False, Validating accepts any text.
    ''' </summary>
    Private ReadOnly _requireAtLeastOneToken As Boolean

    Public Sub New(productName As String, namingConvention As String, Optional requireAtLeastOneToken As Boolean = True)
        InitializeComponent()
        LblTitle.Text = String.Format("Define naming convention for: {0}", productName)
        Me.NamingConvention = namingConvention
        TxtBxNamingConvention.Select()
        _requireAtLeastOneToken = requireAtLeastOneToken
    End Sub

    Public Property NamingConvention As String
        Get
            Return TxtBxNamingConvention.Text
        End Get
        Private Set(value As String)
            TxtBxNamingConvention.Text = value
        End Set
    End Property

    Private Sub InsertToken(ByVal token As String)
        Try
            ' Inserts at the selection start without removing selected text: text "App_" with the
            ' caret at 4 and token "%Version%" becomes "App_%Version%" with the caret at 4 + 9 =
            ' 13.
            Dim cursorPosition As Integer = TxtBxNamingConvention.SelectionStart
            ' Replacing Text resets the caret, so the position is restored on the next lines.
            TxtBxNamingConvention.Text = TxtBxNamingConvention.Text.Insert(cursorPosition, token)
            TxtBxNamingConvention.SelectionStart = cursorPosition + token.Length
            TxtBxNamingConvention.SelectionLength = 0
            TxtBxNamingConvention.Select()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub LnkLblVendorName_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblVendorName.LinkClicked
        InsertToken(VendorNameToken)
    End Sub

    Private Sub LnkLblProductName_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblProductName.LinkClicked
        InsertToken(ProductNameToken)
    End Sub

    Private Sub LnkLblVersion_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblVersion.LinkClicked
        InsertToken(VersionToken)
    End Sub

    Private Sub LnkLblOriginalName_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblOriginalName.LinkClicked
        InsertToken(OriginalNameToken)
    End Sub

    Private Sub TxtBxNamingConvention_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles TxtBxNamingConvention.Validating
        ' Empty or whitespace-only text skips the check, so a blank convention passes.
        If _requireAtLeastOneToken AndAlso Not String.IsNullOrWhiteSpace(TxtBxNamingConvention.Text) Then
            ' Contains compares ordinally and case-sensitively, so "%version%" does not count as a
            ' token.
            Dim hasToken As Boolean = TxtBxNamingConvention.Text.Contains(VendorNameToken) OrElse
                                      TxtBxNamingConvention.Text.Contains(ProductNameToken) OrElse
                                      TxtBxNamingConvention.Text.Contains(VersionToken) OrElse
                                      TxtBxNamingConvention.Text.Contains(OriginalNameToken)
            If Not hasToken Then
                MessageBox.Show(String.Format("The naming convention must contain at least one token: {0}, {1}, {2}, or {3}.", VendorNameToken, ProductNameToken, VersionToken, OriginalNameToken), "Invalid Naming Convention", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ' Cancelling keeps focus in the text box until the text is fixed.
                e.Cancel = True
            End If
        End If
    End Sub

End Class
End Namespace
