' Shows an X509 certificate's issuer, subject, validity dates, thumbprint, key information and
' trust status in a dialog, filled in once by the constructor through CertManager helpers. The
' certificate is kept in a read-only property so the validate button can later run chain
' verification on demand, then log and show any errors it finds.
Option Explicit On
Option Strict On
Option Infer On

Imports System.Security.Cryptography.X509Certificates
Imports VellaRix

Public Class FrmCertDisplayer

    Public Sub New(ByRef certificate As X509Certificate2)
        InitializeComponent()

        ' Assigns the hidden backing field of the read-only auto property declared below, which is
        ' the only way to set it.
        Me._Certificate = certificate
        Try
            Me.txtBxIssuer.Text = certificate.Issuer
            Me.txtBxSubject.Text = certificate.Subject
            Me.txtBxEffectiveDate.Text = certificate.NotBefore.ToString
            Me.txtBxExpirationDate.Text = certificate.NotAfter.ToString
            TxtThumbprint.Text = certificate.Thumbprint

            Me.txtBxKeyLength.Text = CertManager.GetCertPublicKey(certificate)

            Dim isInTrustedPublisherStore As Boolean = CertManager.IsInCertStore(certificate, StoreName.TrustedPublisher)

            LblTrustedPublisherResult.Text = If(isInTrustedPublisherStore, "Yes", "No")
            LblTrustedPublisherResult.ForeColor = If(isInTrustedPublisherStore, Color.MediumSeaGreen, Color.Red)

            ' Root store membership is checked, and its label made visible, only for self-signed
            ' certificates.
            If CertManager.IsSelfSigned(certificate) Then

                Dim isInTrustedRootStore As Boolean = CertManager.IsInCertStore(certificate, StoreName.Root)

                LblRootAuthResult.Text = If(isInTrustedRootStore, "Yes", "No")
                LblRootAuthResult.ForeColor = If(isInTrustedRootStore, Color.MediumSeaGreen, Color.Red)
                LblRootAuthority.Visible = True

            End If

            ' This inner Try keeps a failed code-signing check from reaching the outer handler, so
            ' its message appears in the field instead.
            Try
                txtBxCodeSigning.Text = If(CertManager.IsCodeSigning(certificate), "Yes", "No")
            Catch ex As Exception
                txtBxCodeSigning.Text = ex.Message
            End Try

        Catch ex As Exception
            ' A failure here stops filling the remaining fields, but the form is still created.
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private ReadOnly Property Certificate As X509Certificate2

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' Setting DialogResult closes a modally shown form and returns OK to its caller.
        DialogResult = DialogResult.OK
    End Sub


    Private Sub BtnValidateTrustChain_Click(sender As Object, e As EventArgs) Handles BtnValidateTrustChain.Click
        Try
            ' Verify runs the platform's basic chain validation; only when it fails are the
            ' detailed errors collected, logged as a warning and shown.
            If Certificate.Verify = False Then
                Dim errors As String
                errors = $"Errors detected:{vbNewLine}"
                For Each errorVal As String In CertManager.GetCertificateValidationErrors(Certificate)
                    errors &= errorVal
                Next

                Logger.Write(errors, Logger.Severity.Warning)
                MessageBox.Show(errors, "Validation Result", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                MessageBox.Show("No issues were found in the Trust Chain.", "Valid", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show($"An error occurred while verifying the Certificate Trust Chain: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
