Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLoggingOptions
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
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkBxEnableLogging = New System.Windows.Forms.CheckBox()
        Me.txtBxFolderPath = New System.Windows.Forms.TextBox()
        Me.chkBxkVerboseLogging = New System.Windows.Forms.CheckBox()
        Me.lnkLblResetToDefault = New System.Windows.Forms.LinkLabel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.chkBxPrefixInstallLog = New System.Windows.Forms.CheckBox()
        Me.ChkBxFailureCopyTo = New System.Windows.Forms.CheckBox()
        Me.TxtBxFailureCoyTo = New System.Windows.Forms.TextBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(497, 171)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(416, 171)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 8
        Me.btnOk.Text = "&Ok"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(73, 49)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(66, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Folder path: "
        '
        'chkBxEnableLogging
        '
        Me.chkBxEnableLogging.AutoSize = True
        Me.chkBxEnableLogging.Location = New System.Drawing.Point(76, 12)
        Me.chkBxEnableLogging.Name = "chkBxEnableLogging"
        Me.chkBxEnableLogging.Size = New System.Drawing.Size(250, 17)
        Me.chkBxEnableLogging.TabIndex = 0
        Me.chkBxEnableLogging.Text = "&Enable logging during installation of this update."
        Me.chkBxEnableLogging.UseVisualStyleBackColor = True
        '
        'txtBxFolderPath
        '
        Me.txtBxFolderPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxFolderPath.Enabled = False
        Me.txtBxFolderPath.Location = New System.Drawing.Point(145, 46)
        Me.txtBxFolderPath.Name = "txtBxFolderPath"
        Me.txtBxFolderPath.Size = New System.Drawing.Size(427, 20)
        Me.txtBxFolderPath.TabIndex = 2
        '
        'chkBxkVerboseLogging
        '
        Me.chkBxkVerboseLogging.AutoSize = True
        Me.chkBxkVerboseLogging.Enabled = False
        Me.chkBxkVerboseLogging.Location = New System.Drawing.Point(145, 72)
        Me.chkBxkVerboseLogging.Name = "chkBxkVerboseLogging"
        Me.chkBxkVerboseLogging.Size = New System.Drawing.Size(231, 17)
        Me.chkBxkVerboseLogging.TabIndex = 3
        Me.chkBxkVerboseLogging.Text = "Enable &Verbose Logging for MSI installation"
        Me.chkBxkVerboseLogging.UseVisualStyleBackColor = True
        '
        'lnkLblResetToDefault
        '
        Me.lnkLblResetToDefault.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkLblResetToDefault.AutoSize = True
        Me.lnkLblResetToDefault.Enabled = False
        Me.lnkLblResetToDefault.Location = New System.Drawing.Point(484, 69)
        Me.lnkLblResetToDefault.Name = "lnkLblResetToDefault"
        Me.lnkLblResetToDefault.Size = New System.Drawing.Size(88, 13)
        Me.lnkLblResetToDefault.TabIndex = 4
        Me.lnkLblResetToDefault.TabStop = True
        Me.lnkLblResetToDefault.Text = "Reset To Default"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImage = My.Resources.Resources.Manage_Logging
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.PictureBox1.Location = New System.Drawing.Point(3, 31)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(64, 64)
        Me.PictureBox1.TabIndex = 7
        Me.PictureBox1.TabStop = False
        '
        'chkBxPrefixInstallLog
        '
        Me.chkBxPrefixInstallLog.AutoSize = True
        Me.chkBxPrefixInstallLog.Enabled = False
        Me.chkBxPrefixInstallLog.Location = New System.Drawing.Point(145, 95)
        Me.chkBxPrefixInstallLog.Name = "chkBxPrefixInstallLog"
        Me.chkBxPrefixInstallLog.Size = New System.Drawing.Size(203, 17)
        Me.chkBxPrefixInstallLog.TabIndex = 5
        Me.chkBxPrefixInstallLog.Text = "Prefix the log with the computer name"
        Me.chkBxPrefixInstallLog.UseVisualStyleBackColor = True
        '
        'ChkBxFailureCopyTo
        '
        Me.ChkBxFailureCopyTo.AutoSize = True
        Me.ChkBxFailureCopyTo.Enabled = False
        Me.ChkBxFailureCopyTo.Location = New System.Drawing.Point(145, 118)
        Me.ChkBxFailureCopyTo.Name = "ChkBxFailureCopyTo"
        Me.ChkBxFailureCopyTo.Size = New System.Drawing.Size(348, 17)
        Me.ChkBxFailureCopyTo.TabIndex = 6
        Me.ChkBxFailureCopyTo.Text = "In case of installation failure, copy the log file to this secondary folder"
        Me.ChkBxFailureCopyTo.UseVisualStyleBackColor = True
        '
        'TxtBxFailureCoyTo
        '
        Me.TxtBxFailureCoyTo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxFailureCoyTo.Enabled = False
        Me.TxtBxFailureCoyTo.Location = New System.Drawing.Point(166, 141)
        Me.TxtBxFailureCoyTo.Name = "TxtBxFailureCoyTo"
        Me.TxtBxFailureCoyTo.Size = New System.Drawing.Size(406, 20)
        Me.TxtBxFailureCoyTo.TabIndex = 7
        '
        'FrmLoggingOptions
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(584, 206)
        Me.Controls.Add(Me.TxtBxFailureCoyTo)
        Me.Controls.Add(Me.ChkBxFailureCopyTo)
        Me.Controls.Add(Me.chkBxPrefixInstallLog)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lnkLblResetToDefault)
        Me.Controls.Add(Me.chkBxkVerboseLogging)
        Me.Controls.Add(Me.txtBxFolderPath)
        Me.Controls.Add(Me.chkBxEnableLogging)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.MinimumSize = New System.Drawing.Size(600, 165)
        Me.Name = "FrmLoggingOptions"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Logging Options"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkBxEnableLogging As System.Windows.Forms.CheckBox
    Friend WithEvents txtBxFolderPath As System.Windows.Forms.TextBox
    Friend WithEvents chkBxkVerboseLogging As System.Windows.Forms.CheckBox
    Friend WithEvents lnkLblResetToDefault As System.Windows.Forms.LinkLabel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents chkBxPrefixInstallLog As System.Windows.Forms.CheckBox
    Friend WithEvents ChkBxFailureCopyTo As System.Windows.Forms.CheckBox
    Friend WithEvents TxtBxFailureCoyTo As System.Windows.Forms.TextBox
End Class
End Namespace
