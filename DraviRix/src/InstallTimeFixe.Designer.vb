<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InstallTimeFixe
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.LblAppDeadline = New System.Windows.Forms.Label()
        Me.LblAppAvailability = New System.Windows.Forms.Label()
        Me.DtAvailability = New System.Windows.Forms.DateTimePicker()
        Me.DtDeadline = New System.Windows.Forms.DateTimePicker()
        Me.RdBtnDeviceTimeZone = New System.Windows.Forms.RadioButton()
        Me.RdBtnUTC = New System.Windows.Forms.RadioButton()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LblAppDeadline
        '
        Me.LblAppDeadline.AutoSize = True
        Me.LblAppDeadline.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblAppDeadline.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblAppDeadline.Location = New System.Drawing.Point(3, 56)
        Me.LblAppDeadline.Name = "LblAppDeadline"
        Me.LblAppDeadline.Size = New System.Drawing.Size(155, 29)
        Me.LblAppDeadline.TabIndex = 4
        Me.LblAppDeadline.Text = "Installation deadline: (ASAP)"
        Me.LblAppDeadline.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblAppAvailability
        '
        Me.LblAppAvailability.AutoSize = True
        Me.LblAppAvailability.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblAppAvailability.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblAppAvailability.Location = New System.Drawing.Point(3, 28)
        Me.LblAppAvailability.Name = "LblAppAvailability"
        Me.LblAppAvailability.Size = New System.Drawing.Size(155, 28)
        Me.LblAppAvailability.TabIndex = 2
        Me.LblAppAvailability.Text = "Application availability: (ASAP)"
        Me.LblAppAvailability.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DtAvailability
        '
        Me.DtAvailability.Checked = False
        Me.TableLayoutPanel1.SetColumnSpan(Me.DtAvailability, 2)
        Me.DtAvailability.CustomFormat = "dddd d MMMMyyyy    hh':'mm tt"
        Me.DtAvailability.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DtAvailability.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DtAvailability.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DtAvailability.Location = New System.Drawing.Point(164, 31)
        Me.DtAvailability.Name = "DtAvailability"
        Me.DtAvailability.ShowCheckBox = True
        Me.DtAvailability.Size = New System.Drawing.Size(294, 20)
        Me.DtAvailability.TabIndex = 3
        '
        'DtDeadline
        '
        Me.DtDeadline.Checked = False
        Me.TableLayoutPanel1.SetColumnSpan(Me.DtDeadline, 2)
        Me.DtDeadline.CustomFormat = "dddd d MMMMyyyy    hh':'mm tt"
        Me.DtDeadline.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DtDeadline.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DtDeadline.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DtDeadline.Location = New System.Drawing.Point(164, 59)
        Me.DtDeadline.Name = "DtDeadline"
        Me.DtDeadline.ShowCheckBox = True
        Me.DtDeadline.Size = New System.Drawing.Size(294, 20)
        Me.DtDeadline.TabIndex = 5
        '
        'RdBtnDeviceTimeZone
        '
        Me.RdBtnDeviceTimeZone.AutoSize = True
        Me.RdBtnDeviceTimeZone.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RdBtnDeviceTimeZone.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnDeviceTimeZone.Location = New System.Drawing.Point(302, 3)
        Me.RdBtnDeviceTimeZone.Name = "RdBtnDeviceTimeZone"
        Me.RdBtnDeviceTimeZone.Size = New System.Drawing.Size(156, 22)
        Me.RdBtnDeviceTimeZone.TabIndex = 1
        Me.RdBtnDeviceTimeZone.Text = "Device time zone"
        Me.RdBtnDeviceTimeZone.UseVisualStyleBackColor = True
        '
        'RdBtnUTC
        '
        Me.RdBtnUTC.AutoSize = True
        Me.RdBtnUTC.Checked = True
        Me.RdBtnUTC.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RdBtnUTC.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnUTC.Location = New System.Drawing.Point(164, 3)
        Me.RdBtnUTC.Name = "RdBtnUTC"
        Me.RdBtnUTC.Size = New System.Drawing.Size(132, 22)
        Me.RdBtnUTC.TabIndex = 0
        Me.RdBtnUTC.TabStop = True
        Me.RdBtnUTC.Text = "UTC"
        Me.RdBtnUTC.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.LblAppAvailability, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.RdBtnDeviceTimeZone, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.RdBtnUTC, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.LblAppDeadline, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.DtAvailability, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.DtDeadline, 1, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(461, 85)
        Me.TableLayoutPanel1.TabIndex = 6
        '
        'InstallTimeFixe
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "InstallTimeFixe"
        Me.Size = New System.Drawing.Size(461, 85)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LblAppDeadline As Label
    Friend WithEvents LblAppAvailability As Label
    Friend WithEvents DtAvailability As DateTimePicker
    Friend WithEvents DtDeadline As DateTimePicker
    Friend WithEvents RdBtnDeviceTimeZone As RadioButton
    Friend WithEvents RdBtnUTC As RadioButton
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
End Class
