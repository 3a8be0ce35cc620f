<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmCertDisplayer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtBxIssuer = New System.Windows.Forms.TextBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtBxEffectiveDate = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtBxExpirationDate = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtBxKeyLength = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtBxCodeSigning = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtBxSubject = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TxtThumbprint = New System.Windows.Forms.TextBox()
        Me.LblTrustedPublisherStore = New System.Windows.Forms.Label()
        Me.LblRootAuthority = New System.Windows.Forms.Label()
        Me.BtnValidateTrustChain = New System.Windows.Forms.Button()
        Me.LblTrustedPublisherResult = New System.Windows.Forms.Label()
        Me.LblRootAuthResult = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(427, 246)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 19
        Me.btnClose.Text = "&Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(103, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(41, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Issuer: "
        '
        'txtBxIssuer
        '
        Me.txtBxIssuer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxIssuer.Location = New System.Drawing.Point(194, 12)
        Me.txtBxIssuer.Name = "txtBxIssuer"
        Me.txtBxIssuer.ReadOnly = True
        Me.txtBxIssuer.Size = New System.Drawing.Size(308, 20)
        Me.txtBxIssuer.TabIndex = 1
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.Current_Cert
        Me.PictureBox1.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(64, 64)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 3
        Me.PictureBox1.TabStop = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(103, 68)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(81, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Effective Date: "
        '
        'txtBxEffectiveDate
        '
        Me.txtBxEffectiveDate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxEffectiveDate.Location = New System.Drawing.Point(194, 65)
        Me.txtBxEffectiveDate.Name = "txtBxEffectiveDate"
        Me.txtBxEffectiveDate.ReadOnly = True
        Me.txtBxEffectiveDate.Size = New System.Drawing.Size(308, 20)
        Me.txtBxEffectiveDate.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(103, 94)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(85, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Expiration Date: "
        '
        'txtBxExpirationDate
        '
        Me.txtBxExpirationDate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxExpirationDate.Location = New System.Drawing.Point(194, 91)
        Me.txtBxExpirationDate.Name = "txtBxExpirationDate"
        Me.txtBxExpirationDate.ReadOnly = True
        Me.txtBxExpirationDate.Size = New System.Drawing.Size(308, 20)
        Me.txtBxExpirationDate.TabIndex = 7
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(103, 146)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(63, 13)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Public Key: "
        '
        'txtBxKeyLength
        '
        Me.txtBxKeyLength.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxKeyLength.Location = New System.Drawing.Point(194, 143)
        Me.txtBxKeyLength.Name = "txtBxKeyLength"
        Me.txtBxKeyLength.ReadOnly = True
        Me.txtBxKeyLength.Size = New System.Drawing.Size(308, 20)
        Me.txtBxKeyLength.TabIndex = 11
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(103, 120)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(76, 13)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Code Signing: "
        '
        'txtBxCodeSigning
        '
        Me.txtBxCodeSigning.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxCodeSigning.Location = New System.Drawing.Point(194, 117)
        Me.txtBxCodeSigning.Name = "txtBxCodeSigning"
        Me.txtBxCodeSigning.ReadOnly = True
        Me.txtBxCodeSigning.Size = New System.Drawing.Size(308, 20)
        Me.txtBxCodeSigning.TabIndex = 9
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(103, 41)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(49, 13)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "Subject: "
        '
        'txtBxSubject
        '
        Me.txtBxSubject.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxSubject.Location = New System.Drawing.Point(194, 38)
        Me.txtBxSubject.Name = "txtBxSubject"
        Me.txtBxSubject.ReadOnly = True
        Me.txtBxSubject.Size = New System.Drawing.Size(308, 20)
        Me.txtBxSubject.TabIndex = 3
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(103, 172)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(66, 13)
        Me.Label7.TabIndex = 12
        Me.Label7.Text = "Thumbprint: "
        '
        'TxtThumbprint
        '
        Me.TxtThumbprint.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtThumbprint.Location = New System.Drawing.Point(194, 169)
        Me.TxtThumbprint.Name = "TxtThumbprint"
        Me.TxtThumbprint.ReadOnly = True
        Me.TxtThumbprint.Size = New System.Drawing.Size(308, 20)
        Me.TxtThumbprint.TabIndex = 13
        '
        'LblTrustedPublisherStore
        '
        Me.LblTrustedPublisherStore.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LblTrustedPublisherStore.AutoSize = True
        Me.LblTrustedPublisherStore.Location = New System.Drawing.Point(103, 202)
        Me.LblTrustedPublisherStore.Name = "LblTrustedPublisherStore"
        Me.LblTrustedPublisherStore.Size = New System.Drawing.Size(337, 13)
        Me.LblTrustedPublisherStore.TabIndex = 14
        Me.LblTrustedPublisherStore.Text = "WSUS certificate is installed in the Trusted Publishers certificate store:"
        '
        'LblRootAuthority
        '
        Me.LblRootAuthority.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LblRootAuthority.AutoSize = True
        Me.LblRootAuthority.Location = New System.Drawing.Point(103, 219)
        Me.LblRootAuthority.Name = "LblRootAuthority"
        Me.LblRootAuthority.Size = New System.Drawing.Size(315, 13)
        Me.LblRootAuthority.TabIndex = 16
        Me.LblRootAuthority.Text = "WSUS certificate is installed in the Trusted Root certificate store: "
        Me.LblRootAuthority.Visible = False
        '
        'BtnValidateTrustChain
        '
        Me.BtnValidateTrustChain.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnValidateTrustChain.Location = New System.Drawing.Point(12, 246)
        Me.BtnValidateTrustChain.Name = "BtnValidateTrustChain"
        Me.BtnValidateTrustChain.Size = New System.Drawing.Size(132, 23)
        Me.BtnValidateTrustChain.TabIndex = 18
        Me.BtnValidateTrustChain.Text = "&Validate Trust Chain…"
        Me.BtnValidateTrustChain.UseVisualStyleBackColor = True
        '
        'LblTrustedPublisherResult
        '
        Me.LblTrustedPublisherResult.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblTrustedPublisherResult.AutoSize = True
        Me.LblTrustedPublisherResult.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblTrustedPublisherResult.Location = New System.Drawing.Point(463, 202)
        Me.LblTrustedPublisherResult.Name = "LblTrustedPublisherResult"
        Me.LblTrustedPublisherResult.Size = New System.Drawing.Size(0, 13)
        Me.LblTrustedPublisherResult.TabIndex = 15
        '
        'LblRootAuthResult
        '
        Me.LblRootAuthResult.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblRootAuthResult.AutoSize = True
        Me.LblRootAuthResult.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblRootAuthResult.Location = New System.Drawing.Point(463, 219)
        Me.LblRootAuthResult.Name = "LblRootAuthResult"
        Me.LblRootAuthResult.Size = New System.Drawing.Size(0, 13)
        Me.LblRootAuthResult.TabIndex = 17
        '
        'FrmCertDisplayer
        '
        Me.AcceptButton = Me.btnClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(524, 281)
        Me.ControlBox = False
        Me.Controls.Add(Me.LblRootAuthResult)
        Me.Controls.Add(Me.LblTrustedPublisherResult)
        Me.Controls.Add(Me.BtnValidateTrustChain)
        Me.Controls.Add(Me.LblRootAuthority)
        Me.Controls.Add(Me.LblTrustedPublisherStore)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.TxtThumbprint)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.txtBxKeyLength)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtBxExpirationDate)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtBxCodeSigning)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtBxEffectiveDate)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtBxSubject)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtBxIssuer)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.Name = "FrmCertDisplayer"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Current Certificate"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnClose As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents txtBxIssuer As TextBox
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtBxEffectiveDate As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents txtBxExpirationDate As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtBxKeyLength As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtBxCodeSigning As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents txtBxSubject As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents TxtThumbprint As TextBox
    Friend WithEvents LblTrustedPublisherStore As Label
    Friend WithEvents LblRootAuthority As Label
    Friend WithEvents BtnValidateTrustChain As Button
    Friend WithEvents LblTrustedPublisherResult As Label
    Friend WithEvents LblRootAuthResult As Label
End Class
