Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProductPause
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.GrpBxPauseProperties = New System.Windows.Forms.GroupBox()
        Me.linkProductPause = New System.Windows.Forms.LinkLabel()
        Me.DTPckCustomDate = New System.Windows.Forms.DateTimePicker()
        Me.cmbBxResume = New System.Windows.Forms.ComboBox()
        Me.ChkBxEnabled = New System.Windows.Forms.CheckBox()
        Me.lblResume = New System.Windows.Forms.Label()
        Me.lblPauseUpdates = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.GrpBxPauseProperties.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.GrpBxPauseProperties, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(295, 184)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.BtnOk)
        Me.Panel1.Controls.Add(Me.BtnCancel)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(3, 147)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(289, 34)
        Me.Panel1.TabIndex = 0
        '
        'BtnOk
        '
        Me.BtnOk.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnOk.Location = New System.Drawing.Point(130, 5)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 0
        Me.BtnOk.Text = "Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnCancel.Location = New System.Drawing.Point(211, 5)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 1
        Me.BtnCancel.Text = "Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'GrpBxPauseProperties
        '
        Me.GrpBxPauseProperties.Controls.Add(Me.linkProductPause)
        Me.GrpBxPauseProperties.Controls.Add(Me.DTPckCustomDate)
        Me.GrpBxPauseProperties.Controls.Add(Me.cmbBxResume)
        Me.GrpBxPauseProperties.Controls.Add(Me.ChkBxEnabled)
        Me.GrpBxPauseProperties.Controls.Add(Me.lblResume)
        Me.GrpBxPauseProperties.Controls.Add(Me.lblPauseUpdates)
        Me.GrpBxPauseProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxPauseProperties.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxPauseProperties.Location = New System.Drawing.Point(3, 3)
        Me.GrpBxPauseProperties.Name = "GrpBxPauseProperties"
        Me.GrpBxPauseProperties.Size = New System.Drawing.Size(289, 138)
        Me.GrpBxPauseProperties.TabIndex = 1
        Me.GrpBxPauseProperties.TabStop = False
        Me.GrpBxPauseProperties.Text = "Pause Product Updates"
        '
        'linkProductPause
        '
        Me.linkProductPause.AutoSize = True
        Me.linkProductPause.BackColor = System.Drawing.SystemColors.Control
        Me.linkProductPause.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.linkProductPause.Location = New System.Drawing.Point(162, 0)
        Me.linkProductPause.Name = "linkProductPause"
        Me.linkProductPause.Size = New System.Drawing.Size(67, 15)
        Me.linkProductPause.TabIndex = 3
        Me.linkProductPause.TabStop = True
        Me.linkProductPause.Text = "(More Info)"
        '
        'DTPckCustomDate
        '
        Me.DTPckCustomDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DTPckCustomDate.Location = New System.Drawing.Point(12, 84)
        Me.DTPckCustomDate.Name = "DTPckCustomDate"
        Me.DTPckCustomDate.Size = New System.Drawing.Size(271, 21)
        Me.DTPckCustomDate.TabIndex = 2
        '
        'cmbBxResume
        '
        Me.cmbBxResume.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbBxResume.FormattingEnabled = True
        Me.cmbBxResume.Location = New System.Drawing.Point(150, 55)
        Me.cmbBxResume.Name = "cmbBxResume"
        Me.cmbBxResume.Size = New System.Drawing.Size(133, 23)
        Me.cmbBxResume.TabIndex = 1
        '
        'ChkBxEnabled
        '
        Me.ChkBxEnabled.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.ChkBxEnabled.AutoSize = True
        Me.ChkBxEnabled.Location = New System.Drawing.Point(270, 35)
        Me.ChkBxEnabled.Name = "ChkBxEnabled"
        Me.ChkBxEnabled.Size = New System.Drawing.Size(15, 14)
        Me.ChkBxEnabled.TabIndex = 0
        Me.ChkBxEnabled.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ChkBxEnabled.UseVisualStyleBackColor = True
        '
        'lblResume
        '
        Me.lblResume.AutoSize = True
        Me.lblResume.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblResume.Location = New System.Drawing.Point(9, 58)
        Me.lblResume.Name = "lblResume"
        Me.lblResume.Size = New System.Drawing.Size(141, 15)
        Me.lblResume.TabIndex = 1
        Me.lblResume.Text = "Date to resume updates:"
        '
        'lblPauseUpdates
        '
        Me.lblPauseUpdates.AutoSize = True
        Me.lblPauseUpdates.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPauseUpdates.Location = New System.Drawing.Point(9, 35)
        Me.lblPauseUpdates.Name = "lblPauseUpdates"
        Me.lblPauseUpdates.Size = New System.Drawing.Size(94, 15)
        Me.lblPauseUpdates.TabIndex = 0
        Me.lblPauseUpdates.Text = "Pause Updates:"
        '
        'frmProductPause
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(295, 184)
        Me.ControlBox = False
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(311, 223)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(311, 223)
        Me.Name = "frmProductPause"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Pause Product Updates"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.GrpBxPauseProperties.ResumeLayout(False)
        Me.GrpBxPauseProperties.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents BtnOk As Button
    Friend WithEvents BtnCancel As Button
    Friend WithEvents GrpBxPauseProperties As GroupBox
    Friend WithEvents ChkBxEnabled As CheckBox
    Friend WithEvents lblResume As Label
    Friend WithEvents lblPauseUpdates As Label
    Friend WithEvents DTPckCustomDate As DateTimePicker
    Friend WithEvents cmbBxResume As ComboBox
    Friend WithEvents linkProductPause As LinkLabel
End Class
End Namespace
