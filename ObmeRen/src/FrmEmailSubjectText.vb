' A dialog for editing an email subject line that falls back to a fixed default whenever the text
' box is empty. The constructor seeds the box, and the buttons set DialogResult so the caller can
' read EmailSubject afterwards.
Imports System.ComponentModel

Namespace ObmeRen
Public Class FrmEmailSubjectText
    Private Const _defaultSubject As String = "Report from RallaTix Publishing Service"
    Public Sub New(ByVal text As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        EmailSubject = If(String.IsNullOrEmpty(text), _defaultSubject, text)
    End Sub

    Public Property EmailSubject() As String

        Get
            ' An empty box reads back as the default, so callers never get an empty subject.
            If String.IsNullOrEmpty(txtBxText.Text) Then
                Return _defaultSubject
            Else
                Return txtBxText.Text
            End If
        End Get
        Set(value As String)
            txtBxText.Text = value
        End Set
    End Property

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub

    Private Sub txtBxText_TextChanged(sender As Object, e As EventArgs) Handles txtBxText.TextChanged
        ' This keeps OK disabled while the box is empty.
        btnOk.Enabled = Not String.IsNullOrEmpty(txtBxText.Text)
    End Sub


    Private Sub lnkLblRestoreToDefault_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLblRestoreToDefault.LinkClicked
        ' Setting the text also raises TextChanged, which re-enables OK.
        txtBxText.Text = _defaultSubject
    End Sub
End Class
End Namespace
