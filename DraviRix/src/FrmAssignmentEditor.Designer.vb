<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmAssignmentEditor
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.GrpBxAvailability = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.LnkLblRestoreDefaultValues = New System.Windows.Forms.LinkLabel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.NupSnooze = New System.Windows.Forms.NumericUpDown()
        Me.NupRestartCountdown = New System.Windows.Forms.NumericUpDown()
        Me.NupGracePeriod = New System.Windows.Forms.NumericUpDown()
        Me.ChkBxSnooze = New System.Windows.Forms.CheckBox()
        Me.ChkBxRestartGracePeriod = New System.Windows.Forms.CheckBox()
        Me.GroupBox2.SuspendLayout()
        CType(Me.NupSnooze, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NupRestartCountdown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NupGracePeriod, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(411, 305)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 3
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Location = New System.Drawing.Point(330, 305)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 2
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'GrpBxAvailability
        '
        Me.GrpBxAvailability.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GrpBxAvailability.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxAvailability.Location = New System.Drawing.Point(12, 12)
        Me.GrpBxAvailability.Name = "GrpBxAvailability"
        Me.GrpBxAvailability.Size = New System.Drawing.Size(474, 101)
        Me.GrpBxAvailability.TabIndex = 0
        Me.GrpBxAvailability.TabStop = False
        Me.GrpBxAvailability.Text = "Availability "
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.LnkLblRestoreDefaultValues)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.NupSnooze)
        Me.GroupBox2.Controls.Add(Me.NupRestartCountdown)
        Me.GroupBox2.Controls.Add(Me.NupGracePeriod)
        Me.GroupBox2.Controls.Add(Me.ChkBxSnooze)
        Me.GroupBox2.Controls.Add(Me.ChkBxRestartGracePeriod)
        Me.GroupBox2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(12, 119)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(474, 180)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Restart grace period "
        '
        'LnkLblRestoreDefaultValues
        '
        Me.LnkLblRestoreDefaultValues.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LnkLblRestoreDefaultValues.AutoSize = True
        Me.LnkLblRestoreDefaultValues.Enabled = False
        Me.LnkLblRestoreDefaultValues.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblRestoreDefaultValues.Location = New System.Drawing.Point(355, 164)
        Me.LnkLblRestoreDefaultValues.Name = "LnkLblRestoreDefaultValues"
        Me.LnkLblRestoreDefaultValues.Size = New System.Drawing.Size(113, 13)
        Me.LnkLblRestoreDefaultValues.TabIndex = 8
        Me.LnkLblRestoreDefaultValues.TabStop = True
        Me.LnkLblRestoreDefaultValues.Text = "Restore default values"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(27, 152)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(184, 13)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "Select the snooze duration (minutes): "
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(27, 70)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(180, 50)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Select when to display the restart countdown dialog box before the restart occurs" & _
    " (minutes): "
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(27, 44)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(186, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Device restart grace period (minutes): "
        '
        'NupSnooze
        '
        Me.NupSnooze.Enabled = False
        Me.NupSnooze.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NupSnooze.Location = New System.Drawing.Point(217, 150)
        Me.NupSnooze.Maximum = New Decimal(New Integer() {712, 0, 0, 0})
        Me.NupSnooze.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NupSnooze.Name = "NupSnooze"
        Me.NupSnooze.Size = New System.Drawing.Size(60, 20)
        Me.NupSnooze.TabIndex = 7
        Me.NupSnooze.Value = New Decimal(New Integer() {240, 0, 0, 0})
        '
        'NupRestartCountdown
        '
        Me.NupRestartCountdown.Enabled = False
        Me.NupRestartCountdown.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NupRestartCountdown.Location = New System.Drawing.Point(217, 82)
        Me.NupRestartCountdown.Maximum = New Decimal(New Integer() {1440, 0, 0, 0})
        Me.NupRestartCountdown.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NupRestartCountdown.Name = "NupRestartCountdown"
        Me.NupRestartCountdown.Size = New System.Drawing.Size(60, 20)
        Me.NupRestartCountdown.TabIndex = 4
        Me.NupRestartCountdown.Value = New Decimal(New Integer() {15, 0, 0, 0})
        '
        'NupGracePeriod
        '
        Me.NupGracePeriod.Enabled = False
        Me.NupGracePeriod.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NupGracePeriod.Location = New System.Drawing.Point(219, 42)
        Me.NupGracePeriod.Maximum = New Decimal(New Integer() {20160, 0, 0, 0})
        Me.NupGracePeriod.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NupGracePeriod.Name = "NupGracePeriod"
        Me.NupGracePeriod.Size = New System.Drawing.Size(58, 20)
        Me.NupGracePeriod.TabIndex = 2
        Me.NupGracePeriod.Value = New Decimal(New Integer() {1440, 0, 0, 0})
        '
        'ChkBxSnooze
        '
        Me.ChkBxSnooze.AutoSize = True
        Me.ChkBxSnooze.Enabled = False
        Me.ChkBxSnooze.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxSnooze.Location = New System.Drawing.Point(6, 132)
        Me.ChkBxSnooze.Name = "ChkBxSnooze"
        Me.ChkBxSnooze.Size = New System.Drawing.Size(227, 17)
        Me.ChkBxSnooze.TabIndex = 5
        Me.ChkBxSnooze.Text = "Allow user to snooze the restart notification"
        Me.ChkBxSnooze.UseVisualStyleBackColor = True
        '
        'ChkBxRestartGracePeriod
        '
        Me.ChkBxRestartGracePeriod.AutoSize = True
        Me.ChkBxRestartGracePeriod.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxRestartGracePeriod.Location = New System.Drawing.Point(6, 24)
        Me.ChkBxRestartGracePeriod.Name = "ChkBxRestartGracePeriod"
        Me.ChkBxRestartGracePeriod.Size = New System.Drawing.Size(159, 17)
        Me.ChkBxRestartGracePeriod.TabIndex = 0
        Me.ChkBxRestartGracePeriod.Text = "Enabled restart grace period"
        Me.ChkBxRestartGracePeriod.UseVisualStyleBackColor = True
        '
        'FrmAssignmentEditor
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(498, 340)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GrpBxAvailability)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.KeyPreview = True
        Me.Name = "FrmAssignmentEditor"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Assignment Editor"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.NupSnooze, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NupRestartCountdown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NupGracePeriod, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BtnCancel As Button
    Friend WithEvents BtnOk As Button
    Friend WithEvents GrpBxAvailability As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents LnkLblRestoreDefaultValues As LinkLabel
    Friend WithEvents Label5 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents NupSnooze As NumericUpDown
    Friend WithEvents NupRestartCountdown As NumericUpDown
    Friend WithEvents NupGracePeriod As NumericUpDown
    Friend WithEvents ChkBxSnooze As CheckBox
    Friend WithEvents ChkBxRestartGracePeriod As CheckBox
End Class
