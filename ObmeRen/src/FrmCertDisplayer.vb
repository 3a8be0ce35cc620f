' Fills read-only text boxes with a certificate's issuer, subject, validity dates, thumbprint, key
' details and code-signing status.
Namespace ObmeRen
Public Class FrmCertDisplayer

    Sub New(ByRef certificate As System.Security.Cryptography.X509Certificates.X509Certificate2)
        InitializeComponent()
        ' If any read throws, the empty catch swallows it and the remaining boxes keep their
        ' designer text.
        Try
            txtBxIssuer.Text = certificate.Issuer
            txtBxSubject.Text = certificate.Subject
            txtBxEffectiveDate.Text = certificate.NotBefore.ToString()
            txtBxExpirationDate.Text = certificate.NotAfter.ToString()
            TxtThumbprint.Text = certificate.Thumbprint
            txtBxKeyLength.Text = certificate.PublicKey.EncodedKeyValue.Oid.FriendlyName & " (" & certificate.PublicKey.Key.KeySize.ToString & " Bits)"
            ' A failed code-signing check puts its error message in that box.
            Try
                txtBxCodeSigning.Text = If(QualaRex.CertManager.IsCodeSigning(certificate), "Yes", "No")
            Catch ex As Exception
                txtBxCodeSigning.Text = ex.Message
            End Try
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' Setting DialogResult closes a dialog opened with ShowDialog and returns OK.
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
End Namespace
