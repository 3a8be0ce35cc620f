<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class InstallTimeOffset
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        NupAvailabilityOffset = New NumericUpDown()
        NupDeadlineOffset = New NumericUpDown()
        Label3 = New Label()
        LblDaysAt = New Label()
        DtAvailability = New DateTimePicker()
        DtDeadline = New DateTimePicker()
        RdBtnDeviceTimeZone = New RadioButton()
        RdBtnUTC = New RadioButton()
        TableLayoutPanel1 = New TableLayoutPanel()
        ChkBxAvailability = New CheckBox()
        ChkBxDeadline = New CheckBox()
        CType(NupAvailabilityOffset, ComponentModel.ISupportInitialize).BeginInit()
        CType(NupDeadlineOffset, ComponentModel.ISupportInitialize).BeginInit()
        TableLayoutPanel1.SuspendLayout()
        SuspendLayout()
        ' 
        ' NupAvailabilityOffset
        ' 
        NupAvailabilityOffset.Dock = DockStyle.Fill
        NupAvailabilityOffset.Enabled = False
        NupAvailabilityOffset.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        NupAvailabilityOffset.Location = New Point(250, 29)
        NupAvailabilityOffset.Maximum = New Decimal(New Integer() {120, 0, 0, 0})
        NupAvailabilityOffset.Name = "NupAvailabilityOffset"
        NupAvailabilityOffset.Size = New Size(52, 20)
        NupAvailabilityOffset.TabIndex = 4
        ' 
        ' NupDeadlineOffset
        ' 
        NupDeadlineOffset.Dock = DockStyle.Fill
        NupDeadlineOffset.Enabled = False
        NupDeadlineOffset.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        NupDeadlineOffset.Location = New Point(250, 55)
        NupDeadlineOffset.Maximum = New Decimal(New Integer() {120, 0, 0, 0})
        NupDeadlineOffset.Name = "NupDeadlineOffset"
        NupDeadlineOffset.Size = New Size(52, 20)
        NupDeadlineOffset.TabIndex = 9
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Dock = DockStyle.Fill
        Label3.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label3.Location = New Point(308, 26)
        Label3.Name = "Label3"
        Label3.Size = New Size(48, 26)
        Label3.TabIndex = 5
        Label3.Text = "day(s) at "
        Label3.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' LblDaysAt
        ' 
        LblDaysAt.AutoSize = True
        LblDaysAt.Dock = DockStyle.Fill
        LblDaysAt.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        LblDaysAt.Location = New Point(308, 52)
        LblDaysAt.Name = "LblDaysAt"
        LblDaysAt.Size = New Size(48, 28)
        LblDaysAt.TabIndex = 10
        LblDaysAt.Text = "day(s) at "
        LblDaysAt.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' DtAvailability
        ' 
        DtAvailability.CustomFormat = "HH':'mm tt"
        DtAvailability.Dock = DockStyle.Fill
        DtAvailability.Enabled = False
        DtAvailability.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DtAvailability.Format = DateTimePickerFormat.Custom
        DtAvailability.Location = New Point(362, 29)
        DtAvailability.Name = "DtAvailability"
        DtAvailability.ShowUpDown = True
        DtAvailability.Size = New Size(85, 20)
        DtAvailability.TabIndex = 6
        ' 
        ' DtDeadline
        ' 
        DtDeadline.CustomFormat = "HH':'mm tt"
        DtDeadline.Dock = DockStyle.Fill
        DtDeadline.Enabled = False
        DtDeadline.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DtDeadline.Format = DateTimePickerFormat.Custom
        DtDeadline.Location = New Point(362, 55)
        DtDeadline.Name = "DtDeadline"
        DtDeadline.ShowUpDown = True
        DtDeadline.Size = New Size(85, 20)
        DtDeadline.TabIndex = 11
        ' 
        ' RdBtnDeviceTimeZone
        ' 
        RdBtnDeviceTimeZone.AutoSize = True
        TableLayoutPanel1.SetColumnSpan(RdBtnDeviceTimeZone, 2)
        RdBtnDeviceTimeZone.Dock = DockStyle.Right
        RdBtnDeviceTimeZone.Enabled = False
        RdBtnDeviceTimeZone.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        RdBtnDeviceTimeZone.Location = New Point(340, 3)
        RdBtnDeviceTimeZone.Name = "RdBtnDeviceTimeZone"
        RdBtnDeviceTimeZone.Size = New Size(107, 20)
        RdBtnDeviceTimeZone.TabIndex = 1
        RdBtnDeviceTimeZone.Text = "Device time zone"
        RdBtnDeviceTimeZone.UseVisualStyleBackColor = True
        ' 
        ' RdBtnUTC
        ' 
        RdBtnUTC.AutoSize = True
        RdBtnUTC.Checked = True
        RdBtnUTC.Dock = DockStyle.Left
        RdBtnUTC.Enabled = False
        RdBtnUTC.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        RdBtnUTC.Location = New Point(250, 3)
        RdBtnUTC.Name = "RdBtnUTC"
        RdBtnUTC.Size = New Size(47, 20)
        RdBtnUTC.TabIndex = 0
        RdBtnUTC.TabStop = True
        RdBtnUTC.Text = "UTC"
        RdBtnUTC.UseVisualStyleBackColor = True
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.ColumnCount = 4
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 13F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        TableLayoutPanel1.Controls.Add(RdBtnUTC, 1, 0)
        TableLayoutPanel1.Controls.Add(NupAvailabilityOffset, 1, 1)
        TableLayoutPanel1.Controls.Add(DtDeadline, 3, 2)
        TableLayoutPanel1.Controls.Add(NupDeadlineOffset, 1, 2)
        TableLayoutPanel1.Controls.Add(Label3, 2, 1)
        TableLayoutPanel1.Controls.Add(LblDaysAt, 2, 2)
        TableLayoutPanel1.Controls.Add(RdBtnDeviceTimeZone, 2, 0)
        TableLayoutPanel1.Controls.Add(DtAvailability, 3, 1)
        TableLayoutPanel1.Controls.Add(ChkBxAvailability, 0, 1)
        TableLayoutPanel1.Controls.Add(ChkBxDeadline, 0, 2)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 3
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 33.33332F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 33.33334F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 33.33334F))
        TableLayoutPanel1.Size = New Size(450, 80)
        TableLayoutPanel1.TabIndex = 12
        ' 
        ' ChkBxAvailability
        ' 
        ChkBxAvailability.AutoSize = True
        ChkBxAvailability.Dock = DockStyle.Fill
        ChkBxAvailability.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ChkBxAvailability.Location = New Point(3, 29)
        ChkBxAvailability.Name = "ChkBxAvailability"
        ChkBxAvailability.Size = New Size(241, 20)
        ChkBxAvailability.TabIndex = 12
        ChkBxAvailability.Text = "Application availability: Publishing date plus"
        ChkBxAvailability.UseVisualStyleBackColor = True
        ' 
        ' ChkBxDeadline
        ' 
        ChkBxDeadline.AutoSize = True
        ChkBxDeadline.Dock = DockStyle.Fill
        ChkBxDeadline.Enabled = False
        ChkBxDeadline.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ChkBxDeadline.Location = New Point(3, 55)
        ChkBxDeadline.Name = "ChkBxDeadline"
        ChkBxDeadline.Size = New Size(241, 22)
        ChkBxDeadline.TabIndex = 13
        ChkBxDeadline.Text = "Installation deadline: Publishing date plus"
        ChkBxDeadline.UseVisualStyleBackColor = True
        ' 
        ' InstallTimeOffset
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(TableLayoutPanel1)
        Name = "InstallTimeOffset"
        Size = New Size(450, 80)
        CType(NupAvailabilityOffset, ComponentModel.ISupportInitialize).EndInit()
        CType(NupDeadlineOffset, ComponentModel.ISupportInitialize).EndInit()
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel1.PerformLayout()
        ResumeLayout(False)
    End Sub

    Friend WithEvents NupAvailabilityOffset As NumericUpDown
    Friend WithEvents NupDeadlineOffset As NumericUpDown
    Friend WithEvents Label3 As Label
    Friend WithEvents LblDaysAt As Label
    Friend WithEvents DtAvailability As DateTimePicker
    Friend WithEvents DtDeadline As DateTimePicker
    Friend WithEvents RdBtnDeviceTimeZone As RadioButton
    Friend WithEvents RdBtnUTC As RadioButton
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents ChkBxAvailability As CheckBox
    Friend WithEvents ChkBxDeadline As CheckBox
End Class
