Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmAppRetentionSettings
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ChkBxOverrideGlobalSettings = New System.Windows.Forms.CheckBox()
        Me.ChkBxDeleteAppDeployments = New System.Windows.Forms.CheckBox()
        Me.LblRetainCMApps = New System.Windows.Forms.Label()
        Me.NupRetainCMApps = New System.Windows.Forms.NumericUpDown()
        Me.ChkBxEnableAppRetention = New System.Windows.Forms.CheckBox()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GrpBxApplicationUpdateMode = New System.Windows.Forms.GroupBox()
        Me.RdBtnInherited = New System.Windows.Forms.RadioButton()
        Me.RdBtnUpdateInPlace = New System.Windows.Forms.RadioButton()
        Me.RdBtnCreateNew = New System.Windows.Forms.RadioButton()
        Me.ChkBxClearAdminCategories = New System.Windows.Forms.CheckBox()
        CType(Me.NupRetainCMApps, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpBxApplicationUpdateMode.SuspendLayout()
        Me.SuspendLayout()
        '
        'ChkBxOverrideGlobalSettings
        '
        Me.ChkBxOverrideGlobalSettings.AutoSize = True
        Me.ChkBxOverrideGlobalSettings.Location = New System.Drawing.Point(12, 133)
        Me.ChkBxOverrideGlobalSettings.Name = "ChkBxOverrideGlobalSettings"
        Me.ChkBxOverrideGlobalSettings.Size = New System.Drawing.Size(237, 17)
        Me.ChkBxOverrideGlobalSettings.TabIndex = 1
        Me.ChkBxOverrideGlobalSettings.Text = "Override global application retention settings:"
        Me.ChkBxOverrideGlobalSettings.UseVisualStyleBackColor = True
        '
        'ChkBxDeleteAppDeployments
        '
        Me.ChkBxDeleteAppDeployments.AutoSize = True
        Me.ChkBxDeleteAppDeployments.Enabled = False
        Me.ChkBxDeleteAppDeployments.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxDeleteAppDeployments.Location = New System.Drawing.Point(33, 205)
        Me.ChkBxDeleteAppDeployments.Name = "ChkBxDeleteAppDeployments"
        Me.ChkBxDeleteAppDeployments.Size = New System.Drawing.Size(267, 17)
        Me.ChkBxDeleteAppDeployments.TabIndex = 4
        Me.ChkBxDeleteAppDeployments.Text = "Delete applications even if they have a deployment"
        Me.ChkBxDeleteAppDeployments.UseVisualStyleBackColor = True
        '
        'LblRetainCMApps
        '
        Me.LblRetainCMApps.AutoSize = True
        Me.LblRetainCMApps.Enabled = False
        Me.LblRetainCMApps.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblRetainCMApps.Location = New System.Drawing.Point(154, 156)
        Me.LblRetainCMApps.Name = "LblRetainCMApps"
        Me.LblRetainCMApps.Size = New System.Drawing.Size(177, 15)
        Me.LblRetainCMApps.TabIndex = 11
        Me.LblRetainCMApps.Text = "previously created applications."
        '
        'NupRetainCMApps
        '
        Me.NupRetainCMApps.Enabled = False
        Me.NupRetainCMApps.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.NupRetainCMApps.Location = New System.Drawing.Point(116, 156)
        Me.NupRetainCMApps.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.NupRetainCMApps.Name = "NupRetainCMApps"
        Me.NupRetainCMApps.Size = New System.Drawing.Size(37, 20)
        Me.NupRetainCMApps.TabIndex = 3
        '
        'ChkBxEnableAppRetention
        '
        Me.ChkBxEnableAppRetention.AutoSize = True
        Me.ChkBxEnableAppRetention.Enabled = False
        Me.ChkBxEnableAppRetention.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxEnableAppRetention.Location = New System.Drawing.Point(33, 156)
        Me.ChkBxEnableAppRetention.Name = "ChkBxEnableAppRetention"
        Me.ChkBxEnableAppRetention.Size = New System.Drawing.Size(87, 17)
        Me.ChkBxEnableAppRetention.TabIndex = 2
        Me.ChkBxEnableAppRetention.Text = "Retain up to "
        Me.ChkBxEnableAppRetention.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(256, 233)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 13
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Location = New System.Drawing.Point(175, 233)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 14
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(219, 13)
        Me.Label1.TabIndex = 15
        Me.Label1.Text = "When a new application update is available…"
        '
        'GrpBxApplicationUpdateMode
        '
        Me.GrpBxApplicationUpdateMode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GrpBxApplicationUpdateMode.Controls.Add(Me.RdBtnInherited)
        Me.GrpBxApplicationUpdateMode.Controls.Add(Me.RdBtnUpdateInPlace)
        Me.GrpBxApplicationUpdateMode.Controls.Add(Me.RdBtnCreateNew)
        Me.GrpBxApplicationUpdateMode.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxApplicationUpdateMode.Location = New System.Drawing.Point(12, 28)
        Me.GrpBxApplicationUpdateMode.Name = "GrpBxApplicationUpdateMode"
        Me.GrpBxApplicationUpdateMode.Size = New System.Drawing.Size(319, 88)
        Me.GrpBxApplicationUpdateMode.TabIndex = 0
        Me.GrpBxApplicationUpdateMode.TabStop = False
        Me.GrpBxApplicationUpdateMode.Text = "Application update mode "
        '
        'RdBtnInherited
        '
        Me.RdBtnInherited.AutoSize = True
        Me.RdBtnInherited.Checked = True
        Me.RdBtnInherited.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnInherited.Location = New System.Drawing.Point(6, 65)
        Me.RdBtnInherited.Name = "RdBtnInherited"
        Me.RdBtnInherited.Size = New System.Drawing.Size(200, 17)
        Me.RdBtnInherited.TabIndex = 0
        Me.RdBtnInherited.TabStop = True
        Me.RdBtnInherited.Text = "As defined in ConfigMgr apps options"
        Me.RdBtnInherited.UseVisualStyleBackColor = True
        '
        'RdBtnUpdateInPlace
        '
        Me.RdBtnUpdateInPlace.AutoSize = True
        Me.RdBtnUpdateInPlace.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnUpdateInPlace.Location = New System.Drawing.Point(6, 42)
        Me.RdBtnUpdateInPlace.Name = "RdBtnUpdateInPlace"
        Me.RdBtnUpdateInPlace.Size = New System.Drawing.Size(192, 17)
        Me.RdBtnUpdateInPlace.TabIndex = 0
        Me.RdBtnUpdateInPlace.Text = "Update existing application in-place"
        Me.RdBtnUpdateInPlace.UseVisualStyleBackColor = True
        '
        'RdBtnCreateNew
        '
        Me.RdBtnCreateNew.AutoSize = True
        Me.RdBtnCreateNew.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnCreateNew.Location = New System.Drawing.Point(6, 19)
        Me.RdBtnCreateNew.Name = "RdBtnCreateNew"
        Me.RdBtnCreateNew.Size = New System.Drawing.Size(142, 17)
        Me.RdBtnCreateNew.TabIndex = 0
        Me.RdBtnCreateNew.Text = "Create a new application"
        Me.RdBtnCreateNew.UseVisualStyleBackColor = True
        '
        'ChkBxClearAdminCategories
        '
        Me.ChkBxClearAdminCategories.AutoSize = True
        Me.ChkBxClearAdminCategories.Enabled = False
        Me.ChkBxClearAdminCategories.Location = New System.Drawing.Point(33, 182)
        Me.ChkBxClearAdminCategories.Name = "ChkBxClearAdminCategories"
        Me.ChkBxClearAdminCategories.Size = New System.Drawing.Size(308, 17)
        Me.ChkBxClearAdminCategories.TabIndex = 4
        Me.ChkBxClearAdminCategories.Text = "Remove administrative categories from retained applications"
        Me.ChkBxClearAdminCategories.UseVisualStyleBackColor = True
        '
        'FrmAppRetentionSettings
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(343, 268)
        Me.ControlBox = False
        Me.Controls.Add(Me.ChkBxClearAdminCategories)
        Me.Controls.Add(Me.GrpBxApplicationUpdateMode)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.ChkBxDeleteAppDeployments)
        Me.Controls.Add(Me.LblRetainCMApps)
        Me.Controls.Add(Me.NupRetainCMApps)
        Me.Controls.Add(Me.ChkBxEnableAppRetention)
        Me.Controls.Add(Me.ChkBxOverrideGlobalSettings)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FrmAppRetentionSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Application update mode and retention settings"
        CType(Me.NupRetainCMApps, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpBxApplicationUpdateMode.ResumeLayout(False)
        Me.GrpBxApplicationUpdateMode.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ChkBxOverrideGlobalSettings As CheckBox
    Friend WithEvents ChkBxDeleteAppDeployments As CheckBox
    Friend WithEvents LblRetainCMApps As Label
    Friend WithEvents NupRetainCMApps As NumericUpDown
    Friend WithEvents ChkBxEnableAppRetention As CheckBox
    Friend WithEvents BtnCancel As Button
    Friend WithEvents BtnOk As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents GrpBxApplicationUpdateMode As GroupBox
    Friend WithEvents RdBtnInherited As RadioButton
    Friend WithEvents RdBtnUpdateInPlace As RadioButton
    Friend WithEvents RdBtnCreateNew As RadioButton
    Friend WithEvents ChkBxClearAdminCategories As CheckBox
End Class
End Namespace
