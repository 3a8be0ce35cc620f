Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmRuntimeChooser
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.nupMaxRuntime = New System.Windows.Forms.NumericUpDown()
        Me.lnkMaxRuntime = New System.Windows.Forms.LinkLabel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.nupEstimatedRuntime = New System.Windows.Forms.NumericUpDown()
        Me.lnkEstimatedRuntime = New System.Windows.Forms.LinkLabel()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        CType(Me.nupMaxRuntime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupEstimatedRuntime, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(181, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Maximum allowed run time (minutes): "
        '
        'nupMaxRuntime
        '
        Me.nupMaxRuntime.Location = New System.Drawing.Point(200, 24)
        Me.nupMaxRuntime.Maximum = New Decimal(New Integer() {720, 0, 0, 0})
        Me.nupMaxRuntime.Minimum = New Decimal(New Integer() {15, 0, 0, 0})
        Me.nupMaxRuntime.Name = "nupMaxRuntime"
        Me.nupMaxRuntime.Size = New System.Drawing.Size(86, 20)
        Me.nupMaxRuntime.TabIndex = 1
        Me.nupMaxRuntime.Value = New Decimal(New Integer() {120, 0, 0, 0})
        '
        'lnkMaxRuntime
        '
        Me.lnkMaxRuntime.AutoSize = True
        Me.lnkMaxRuntime.Location = New System.Drawing.Point(197, 47)
        Me.lnkMaxRuntime.Name = "lnkMaxRuntime"
        Me.lnkMaxRuntime.Size = New System.Drawing.Size(82, 13)
        Me.lnkMaxRuntime.TabIndex = 2
        Me.lnkMaxRuntime.TabStop = True
        Me.lnkMaxRuntime.Text = "Reset to default"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(13, 92)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(178, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Estimated installation time (minutes): "
        '
        'nupEstimatedRuntime
        '
        Me.nupEstimatedRuntime.Location = New System.Drawing.Point(200, 90)
        Me.nupEstimatedRuntime.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.nupEstimatedRuntime.Name = "nupEstimatedRuntime"
        Me.nupEstimatedRuntime.Size = New System.Drawing.Size(86, 20)
        Me.nupEstimatedRuntime.TabIndex = 4
        Me.nupEstimatedRuntime.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'lnkEstimatedRuntime
        '
        Me.lnkEstimatedRuntime.AutoSize = True
        Me.lnkEstimatedRuntime.Location = New System.Drawing.Point(197, 113)
        Me.lnkEstimatedRuntime.Name = "lnkEstimatedRuntime"
        Me.lnkEstimatedRuntime.Size = New System.Drawing.Size(82, 13)
        Me.lnkEstimatedRuntime.TabIndex = 5
        Me.lnkEstimatedRuntime.TabStop = True
        Me.lnkEstimatedRuntime.Text = "Reset to default"
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(407, 156)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 7
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Location = New System.Drawing.Point(326, 156)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 6
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'FrmRuntimeChooser
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(494, 191)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.lnkEstimatedRuntime)
        Me.Controls.Add(Me.lnkMaxRuntime)
        Me.Controls.Add(Me.nupEstimatedRuntime)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.nupMaxRuntime)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MinimumSize = New System.Drawing.Size(510, 230)
        Me.Name = "FrmRuntimeChooser"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Set run times"
        CType(Me.nupMaxRuntime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupEstimatedRuntime, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As Label
    Friend WithEvents nupMaxRuntime As NumericUpDown
    Friend WithEvents lnkMaxRuntime As LinkLabel
    Friend WithEvents Label2 As Label
    Friend WithEvents nupEstimatedRuntime As NumericUpDown
    Friend WithEvents lnkEstimatedRuntime As LinkLabel
    Friend WithEvents BtnCancel As Button
    Friend WithEvents BtnOk As Button
End Class
End Namespace
