Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmSccmConnectionOptions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.txtBxSmsProviderName = New System.Windows.Forms.TextBox()
        Me.btnTestConnection = New System.Windows.Forms.Button()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.txtBxSmsPassword = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkBxSmsImpersonalisation = New System.Windows.Forms.CheckBox()
        Me.txtBxSmsLogin = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.link_SMSConnectionMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.BtnImportRole = New System.Windows.Forms.Button()
        Me.BtnApply = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtBxSmsProviderName
        '
        Me.txtBxSmsProviderName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxSmsProviderName.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtBxSmsProviderName.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtBxSmsProviderName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.txtBxSmsProviderName.Location = New System.Drawing.Point(145, 12)
        Me.txtBxSmsProviderName.Name = "txtBxSmsProviderName"
        Me.txtBxSmsProviderName.Size = New System.Drawing.Size(336, 21)
        Me.txtBxSmsProviderName.TabIndex = 1
        '
        'btnTestConnection
        '
        Me.btnTestConnection.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnection.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnTestConnection.Location = New System.Drawing.Point(487, 11)
        Me.btnTestConnection.Name = "btnTestConnection"
        Me.btnTestConnection.Size = New System.Drawing.Size(65, 23)
        Me.btnTestConnection.TabIndex = 2
        Me.btnTestConnection.Text = "&Test"
        Me.btnTestConnection.UseVisualStyleBackColor = True
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label34.Location = New System.Drawing.Point(12, 15)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(126, 15)
        Me.Label34.TabIndex = 0
        Me.Label34.Text = "SMS Provider Server: "
        '
        'txtBxSmsPassword
        '
        Me.txtBxSmsPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxSmsPassword.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtBxSmsPassword.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtBxSmsPassword.Enabled = False
        Me.txtBxSmsPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.txtBxSmsPassword.Location = New System.Drawing.Point(361, 106)
        Me.txtBxSmsPassword.Name = "txtBxSmsPassword"
        Me.txtBxSmsPassword.Size = New System.Drawing.Size(191, 21)
        Me.txtBxSmsPassword.TabIndex = 8
        Me.txtBxSmsPassword.UseSystemPasswordChar = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label2.Location = New System.Drawing.Point(288, 109)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(67, 15)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Password: "
        '
        'chkBxSmsImpersonalisation
        '
        Me.chkBxSmsImpersonalisation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkBxSmsImpersonalisation.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.chkBxSmsImpersonalisation.Location = New System.Drawing.Point(15, 64)
        Me.chkBxSmsImpersonalisation.Name = "chkBxSmsImpersonalisation"
        Me.chkBxSmsImpersonalisation.Size = New System.Drawing.Size(536, 34)
        Me.chkBxSmsImpersonalisation.TabIndex = 4
        Me.chkBxSmsImpersonalisation.Text = "Specify alternative credentials used to connect to the SMS Provider"
        Me.chkBxSmsImpersonalisation.UseVisualStyleBackColor = True
        '
        'txtBxSmsLogin
        '
        Me.txtBxSmsLogin.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtBxSmsLogin.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtBxSmsLogin.Enabled = False
        Me.txtBxSmsLogin.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.txtBxSmsLogin.Location = New System.Drawing.Point(64, 106)
        Me.txtBxSmsLogin.Name = "txtBxSmsLogin"
        Me.txtBxSmsLogin.Size = New System.Drawing.Size(191, 21)
        Me.txtBxSmsLogin.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label1.Location = New System.Drawing.Point(14, 109)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(44, 15)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Login: "
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(396, 166)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 12
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Enabled = False
        Me.BtnOk.Location = New System.Drawing.Point(315, 166)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 11
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'link_SMSConnectionMoreInfo
        '
        Me.link_SMSConnectionMoreInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.link_SMSConnectionMoreInfo.AutoSize = True
        Me.link_SMSConnectionMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.link_SMSConnectionMoreInfo.Location = New System.Drawing.Point(260, 37)
        Me.link_SMSConnectionMoreInfo.Name = "link_SMSConnectionMoreInfo"
        Me.link_SMSConnectionMoreInfo.Size = New System.Drawing.Size(292, 15)
        Me.link_SMSConnectionMoreInfo.TabIndex = 3
        Me.link_SMSConnectionMoreInfo.TabStop = True
        Me.link_SMSConnectionMoreInfo.Text = "Instructions on finding the SMSProvider server name"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LinkLabel1.Location = New System.Drawing.Point(237, 130)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(315, 15)
        Me.LinkLabel1.TabIndex = 9
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "Learn more about configuring permissions and accounts"
        '
        'BtnImportRole
        '
        Me.BtnImportRole.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnImportRole.Location = New System.Drawing.Point(13, 166)
        Me.BtnImportRole.Name = "BtnImportRole"
        Me.BtnImportRole.Size = New System.Drawing.Size(180, 23)
        Me.BtnImportRole.TabIndex = 10
        Me.BtnImportRole.Text = "Create ConfigMgr Security &Role"
        Me.BtnImportRole.UseVisualStyleBackColor = True
        '
        'BtnApply
        '
        Me.BtnApply.Location = New System.Drawing.Point(477, 166)
        Me.BtnApply.Name = "BtnApply"
        Me.BtnApply.Size = New System.Drawing.Size(75, 23)
        Me.BtnApply.TabIndex = 13
        Me.BtnApply.Text = "&Apply"
        Me.BtnApply.UseVisualStyleBackColor = True
        '
        'FrmSccmConnectionOptions
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(564, 224)
        Me.ControlBox = False
        Me.Controls.Add(Me.BtnApply)
        Me.Controls.Add(Me.BtnImportRole)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.link_SMSConnectionMoreInfo)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.txtBxSmsProviderName)
        Me.Controls.Add(Me.btnTestConnection)
        Me.Controls.Add(Me.Label34)
        Me.Controls.Add(Me.txtBxSmsPassword)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.chkBxSmsImpersonalisation)
        Me.Controls.Add(Me.txtBxSmsLogin)
        Me.Controls.Add(Me.Label1)
        Me.MinimumSize = New System.Drawing.Size(580, 240)
        Me.Name = "FrmSccmConnectionOptions"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "SMS Provider Connection Options"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtBxSmsProviderName As TextBox
    Friend WithEvents btnTestConnection As Button
    Friend WithEvents Label34 As Label
    Friend WithEvents txtBxSmsPassword As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents chkBxSmsImpersonalisation As CheckBox
    Friend WithEvents txtBxSmsLogin As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents BtnCancel As Button
    Friend WithEvents BtnOk As Button
    Friend WithEvents link_SMSConnectionMoreInfo As LinkLabel
    Friend WithEvents LinkLabel1 As LinkLabel
    Friend WithEvents BtnImportRole As Button
    Friend WithEvents BtnApply As System.Windows.Forms.Button
End Class

End Namespace
