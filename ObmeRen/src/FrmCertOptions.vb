' Modal dialog that collects certificate-generation options: validity in years, key length,
' subject, and whether the private key may be exported. The caller shows the form and, on OK,
' reads the read-only properties, which read the controls directly. The generate button is enabled
' only while the subject is non-empty.
Imports ObmeRen

Namespace ObmeRen
Friend Class FrmCertOptions
    Friend ReadOnly Property Years() As Integer
        Get
            ' Convert.ToInt32 rounds the up-down's Decimal value to the nearest integer, with ties
            ' going to even.
            Return Convert.ToInt32(nupYears.Value)
        End Get
    End Property
    Friend ReadOnly Property KeyLength() As Integer
        Get
            Return Convert.ToInt32(nupKeyLength.Value)
        End Get
    End Property
    Friend ReadOnly Property Subject() As String
        Get
            Return TxtBxSubject.Text
        End Get
    End Property
    Friend ReadOnly Property AllowKeyExport() As Boolean
        Get
            ' The checkbox is inverted, so checking it makes this property return False.
            Return Not chkbox_DisablePrivateKeyExport.Checked
        End Get
    End Property

    Private Sub btnGenerateCert_Click(sender As Object, e As EventArgs) Handles btnGenerateCert.Click
        ' Setting DialogResult on a modal form closes it, and ShowDialog returns OK.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub
    Private Sub TxtBxSubject_TextChanged(sender As Object, e As EventArgs) Handles TxtBxSubject.TextChanged
        ' Runs on every text change, including the default link's assignment, so filling in the
        ' default re-enables the button.
        btnGenerateCert.Enabled = Not String.IsNullOrEmpty(TxtBxSubject.Text)
    End Sub

    Private Sub LnkLblDefault_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblDefault.LinkClicked
        TxtBxSubject.Text = "RallaTix Service"
    End Sub

    Private Sub chkbox_DisablePrivateKeyExport_CheckedChanged(sender As Object, e As EventArgs) Handles chkbox_DisablePrivateKeyExport.CheckedChanged
        ' Checking the box locks the subject, validity, key length and default link. Unchecking it
        ' unlocks them.
        If chkbox_DisablePrivateKeyExport.Checked Then
            TxtBxSubject.Enabled = False
            nupYears.Enabled = False
            nupKeyLength.Enabled = False
            LnkLblDefault.Enabled = False
        Else
            TxtBxSubject.Enabled = True
            nupYears.Enabled = True
            nupKeyLength.Enabled = True
            LnkLblDefault.Enabled = True
        End If
    End Sub

    Private Sub LnkLblMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblMoreInfo.LinkClicked
        Dim Link = "https://rallatix.com/wsus-signing-certificate-via-publisher"
        ' Opens the help page through FrmSettings' shared process helper.
        FrmSettings.StartNewProcess(Link)
    End Sub
End Class
End Namespace
