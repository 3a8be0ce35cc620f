<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmManageAssignments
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmManageAssignments))
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.BtnAddAvailableAssignment = New System.Windows.Forms.Button()
        Me.BtnRemoveAvailableAssignment = New System.Windows.Forms.Button()
        Me.LblRequired = New System.Windows.Forms.Label()
        Me.LblAvailableForEnrolledDevices = New System.Windows.Forms.Label()
        Me.LblUninstall = New System.Windows.Forms.Label()
        Me.DgvUninstall = New System.Windows.Forms.DataGridView()
        Me.BtnAddUninstallAssignment = New System.Windows.Forms.Button()
        Me.BtnRemoveUninstallAssignment = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ChkBox_OverrideAssignment = New System.Windows.Forms.CheckBox()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.DgvRequired = New System.Windows.Forms.DataGridView()
        Me.RequiredGroupId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RequiredAssignment = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RequiredGroupName = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredMode = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredNotification = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredDoPriority = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredAvailability = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredDeadline = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredRestart = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredFilterMode = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredFilterName = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredFilterId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DgvAvailable = New System.Windows.Forms.DataGridView()
        Me.AvailableGroupId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AvailableAssignment = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AvailableGroupName = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableMode = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableNotification = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableDoPriority = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableAvailability = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableDeadline = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableRestart = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableFilterMode = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableFilterName = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableFilterId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BtnAddRequiredAssignment = New System.Windows.Forms.Button()
        Me.BtnRemoveRequiredAssignment = New System.Windows.Forms.Button()
        Me.lnkLbl_MoreInfo = New System.Windows.Forms.LinkLabel()
        Me.UninstallGroupId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.UninstallAssignment = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.UninstallGroupName = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallMode = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallNotification = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallDoPriority = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallAvailability = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallDeadline = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallRestart = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallFilterMode = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallFilterName = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallFilterId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.DgvUninstall, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.DgvRequired, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DgvAvailable, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(880, 576)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 1
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Location = New System.Drawing.Point(799, 576)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 0
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.BtnAddAvailableAssignment, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnRemoveAvailableAssignment, 1, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.LblRequired, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.LblAvailableForEnrolledDevices, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.LblUninstall, 0, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.DgvUninstall, 0, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnAddUninstallAssignment, 1, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnRemoveUninstallAssignment, 1, 8)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupBox1, 0, 9)
        Me.TableLayoutPanel1.Controls.Add(Me.DgvRequired, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.DgvAvailable, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnAddRequiredAssignment, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnRemoveRequiredAssignment, 1, 2)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(12, 12)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 10
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66549!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66549!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66549!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66903!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66549!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66903!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(943, 529)
        Me.TableLayoutPanel1.TabIndex = 6
        '
        'BtnAddAvailableAssignment
        '
        Me.BtnAddAvailableAssignment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnAddAvailableAssignment.Location = New System.Drawing.Point(846, 165)
        Me.BtnAddAvailableAssignment.Name = "BtnAddAvailableAssignment"
        Me.BtnAddAvailableAssignment.Size = New System.Drawing.Size(94, 50)
        Me.BtnAddAvailableAssignment.TabIndex = 5
        Me.BtnAddAvailableAssignment.Text = "Add assignment"
        Me.BtnAddAvailableAssignment.UseVisualStyleBackColor = True
        '
        'BtnRemoveAvailableAssignment
        '
        Me.BtnRemoveAvailableAssignment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnRemoveAvailableAssignment.Enabled = False
        Me.BtnRemoveAvailableAssignment.Location = New System.Drawing.Point(846, 221)
        Me.BtnRemoveAvailableAssignment.Name = "BtnRemoveAvailableAssignment"
        Me.BtnRemoveAvailableAssignment.Size = New System.Drawing.Size(94, 51)
        Me.BtnRemoveAvailableAssignment.TabIndex = 6
        Me.BtnRemoveAvailableAssignment.Text = "Remove assignment"
        Me.BtnRemoveAvailableAssignment.UseVisualStyleBackColor = True
        '
        'LblRequired
        '
        Me.LblRequired.AutoSize = True
        Me.LblRequired.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.TableLayoutPanel1.SetColumnSpan(Me.LblRequired, 2)
        Me.LblRequired.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblRequired.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblRequired.Location = New System.Drawing.Point(3, 0)
        Me.LblRequired.Name = "LblRequired"
        Me.LblRequired.Size = New System.Drawing.Size(937, 25)
        Me.LblRequired.TabIndex = 0
        Me.LblRequired.Text = "Required"
        Me.LblRequired.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblAvailableForEnrolledDevices
        '
        Me.LblAvailableForEnrolledDevices.AutoSize = True
        Me.LblAvailableForEnrolledDevices.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.TableLayoutPanel1.SetColumnSpan(Me.LblAvailableForEnrolledDevices, 2)
        Me.LblAvailableForEnrolledDevices.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblAvailableForEnrolledDevices.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblAvailableForEnrolledDevices.Location = New System.Drawing.Point(3, 137)
        Me.LblAvailableForEnrolledDevices.Name = "LblAvailableForEnrolledDevices"
        Me.LblAvailableForEnrolledDevices.Size = New System.Drawing.Size(937, 25)
        Me.LblAvailableForEnrolledDevices.TabIndex = 4
        Me.LblAvailableForEnrolledDevices.Text = "Available for enrolled devices"
        Me.LblAvailableForEnrolledDevices.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblUninstall
        '
        Me.LblUninstall.AutoSize = True
        Me.LblUninstall.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.TableLayoutPanel1.SetColumnSpan(Me.LblUninstall, 2)
        Me.LblUninstall.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblUninstall.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblUninstall.Location = New System.Drawing.Point(3, 275)
        Me.LblUninstall.Name = "LblUninstall"
        Me.LblUninstall.Size = New System.Drawing.Size(937, 25)
        Me.LblUninstall.TabIndex = 8
        Me.LblUninstall.Text = "Uninstall"
        Me.LblUninstall.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DgvUninstall
        '
        Me.DgvUninstall.AllowUserToAddRows = False
        Me.DgvUninstall.AllowUserToDeleteRows = False
        Me.DgvUninstall.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvUninstall.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DgvUninstall.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvUninstall.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.UninstallGroupId, Me.UninstallAssignment, Me.UninstallGroupName, Me.UninstallMode, Me.UninstallNotification, Me.UninstallDoPriority, Me.UninstallAvailability, Me.UninstallDeadline, Me.UninstallRestart, Me.UninstallFilterMode, Me.UninstallFilterName, Me.UninstallFilterId})
        Me.DgvUninstall.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvUninstall.EnableHeadersVisualStyles = False
        Me.DgvUninstall.Location = New System.Drawing.Point(3, 303)
        Me.DgvUninstall.Name = "DgvUninstall"
        Me.DgvUninstall.ReadOnly = True
        Me.DgvUninstall.RowHeadersVisible = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvUninstall.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.TableLayoutPanel1.SetRowSpan(Me.DgvUninstall, 2)
        Me.DgvUninstall.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvUninstall.Size = New System.Drawing.Size(837, 107)
        Me.DgvUninstall.TabIndex = 7
        '
        'BtnAddUninstallAssignment
        '
        Me.BtnAddUninstallAssignment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnAddUninstallAssignment.Location = New System.Drawing.Point(846, 303)
        Me.BtnAddUninstallAssignment.Name = "BtnAddUninstallAssignment"
        Me.BtnAddUninstallAssignment.Size = New System.Drawing.Size(94, 50)
        Me.BtnAddUninstallAssignment.TabIndex = 8
        Me.BtnAddUninstallAssignment.Text = "Add assignment"
        Me.BtnAddUninstallAssignment.UseVisualStyleBackColor = True
        '
        'BtnRemoveUninstallAssignment
        '
        Me.BtnRemoveUninstallAssignment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnRemoveUninstallAssignment.Enabled = False
        Me.BtnRemoveUninstallAssignment.Location = New System.Drawing.Point(846, 359)
        Me.BtnRemoveUninstallAssignment.Name = "BtnRemoveUninstallAssignment"
        Me.BtnRemoveUninstallAssignment.Size = New System.Drawing.Size(94, 51)
        Me.BtnRemoveUninstallAssignment.TabIndex = 9
        Me.BtnRemoveUninstallAssignment.Text = "Remove assignment"
        Me.BtnRemoveUninstallAssignment.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.GroupBox1, 2)
        Me.GroupBox1.Controls.Add(Me.ChkBox_OverrideAssignment)
        Me.GroupBox1.Controls.Add(Me.RichTextBox1)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(3, 416)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(937, 110)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Note"
        '
        'ChkBox_OverrideAssignment
        '
        Me.ChkBox_OverrideAssignment.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.ChkBox_OverrideAssignment.AutoSize = True
        Me.ChkBox_OverrideAssignment.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBox_OverrideAssignment.Location = New System.Drawing.Point(6, 70)
        Me.ChkBox_OverrideAssignment.Name = "ChkBox_OverrideAssignment"
        Me.ChkBox_OverrideAssignment.Size = New System.Drawing.Size(478, 17)
        Me.ChkBox_OverrideAssignment.TabIndex = 10
        Me.ChkBox_OverrideAssignment.Text = "Override manual assignment changes made in Intune during the synchronization of t" & _
    "he Publisher"
        Me.ChkBox_OverrideAssignment.UseVisualStyleBackColor = True
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RichTextBox1.BackColor = System.Drawing.SystemColors.Control
        Me.RichTextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RichTextBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RichTextBox1.Location = New System.Drawing.Point(7, 20)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.RichTextBox1.Size = New System.Drawing.Size(924, 44)
        Me.RichTextBox1.TabIndex = 13
        Me.RichTextBox1.Text = resources.GetString("RichTextBox1.Text")
        '
        'DgvRequired
        '
        Me.DgvRequired.AllowUserToAddRows = False
        Me.DgvRequired.AllowUserToDeleteRows = False
        Me.DgvRequired.AllowUserToResizeRows = False
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvRequired.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle3
        Me.DgvRequired.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvRequired.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.RequiredGroupId, Me.RequiredAssignment, Me.RequiredGroupName, Me.RequiredMode, Me.RequiredNotification, Me.RequiredDoPriority, Me.RequiredAvailability, Me.RequiredDeadline, Me.RequiredRestart, Me.RequiredFilterMode, Me.RequiredFilterName, Me.RequiredFilterId})
        Me.DgvRequired.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvRequired.EnableHeadersVisualStyles = False
        Me.DgvRequired.Location = New System.Drawing.Point(3, 28)
        Me.DgvRequired.Name = "DgvRequired"
        Me.DgvRequired.ReadOnly = True
        Me.DgvRequired.RowHeadersVisible = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvRequired.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.TableLayoutPanel1.SetRowSpan(Me.DgvRequired, 2)
        Me.DgvRequired.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvRequired.Size = New System.Drawing.Size(837, 106)
        Me.DgvRequired.TabIndex = 1
        '
        'RequiredGroupId
        '
        Me.RequiredGroupId.HeaderText = "Id"
        Me.RequiredGroupId.Name = "RequiredGroupId"
        Me.RequiredGroupId.ReadOnly = True
        Me.RequiredGroupId.Visible = False
        '
        'RequiredAssignment
        '
        Me.RequiredAssignment.HeaderText = "Assignment"
        Me.RequiredAssignment.Name = "RequiredAssignment"
        Me.RequiredAssignment.ReadOnly = True
        Me.RequiredAssignment.Visible = False
        '
        'RequiredGroupName
        '
        Me.RequiredGroupName.ActiveLinkColor = System.Drawing.Color.Blue
        Me.RequiredGroupName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.RequiredGroupName.HeaderText = "Name"
        Me.RequiredGroupName.LinkColor = System.Drawing.Color.Blue
        Me.RequiredGroupName.Name = "RequiredGroupName"
        Me.RequiredGroupName.ReadOnly = True
        Me.RequiredGroupName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.RequiredGroupName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.RequiredGroupName.VisitedLinkColor = System.Drawing.Color.Blue
        '
        'RequiredMode
        '
        Me.RequiredMode.ActiveLinkColor = System.Drawing.Color.Blue
        Me.RequiredMode.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.RequiredMode.HeaderText = "Mode"
        Me.RequiredMode.LinkColor = System.Drawing.Color.Blue
        Me.RequiredMode.Name = "RequiredMode"
        Me.RequiredMode.ReadOnly = True
        Me.RequiredMode.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.RequiredMode.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.RequiredMode.VisitedLinkColor = System.Drawing.Color.Blue
        Me.RequiredMode.Width = 59
        '
        'RequiredNotification
        '
        Me.RequiredNotification.ActiveLinkColor = System.Drawing.Color.Blue
        Me.RequiredNotification.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.RequiredNotification.HeaderText = "Notification"
        Me.RequiredNotification.LinkColor = System.Drawing.Color.Blue
        Me.RequiredNotification.Name = "RequiredNotification"
        Me.RequiredNotification.ReadOnly = True
        Me.RequiredNotification.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.RequiredNotification.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.RequiredNotification.VisitedLinkColor = System.Drawing.Color.Blue
        Me.RequiredNotification.Width = 85
        '
        'RequiredDoPriority
        '
        Me.RequiredDoPriority.ActiveLinkColor = System.Drawing.Color.Blue
        Me.RequiredDoPriority.HeaderText = "DO Priority"
        Me.RequiredDoPriority.LinkColor = System.Drawing.Color.Blue
        Me.RequiredDoPriority.Name = "RequiredDoPriority"
        Me.RequiredDoPriority.ReadOnly = True
        Me.RequiredDoPriority.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.RequiredDoPriority.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.RequiredDoPriority.VisitedLinkColor = System.Drawing.Color.Blue
        '
        'RequiredAvailability
        '
        Me.RequiredAvailability.ActiveLinkColor = System.Drawing.Color.Blue
        Me.RequiredAvailability.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.RequiredAvailability.HeaderText = "Availability"
        Me.RequiredAvailability.LinkColor = System.Drawing.Color.Blue
        Me.RequiredAvailability.Name = "RequiredAvailability"
        Me.RequiredAvailability.ReadOnly = True
        Me.RequiredAvailability.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.RequiredAvailability.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.RequiredAvailability.VisitedLinkColor = System.Drawing.Color.Blue
        Me.RequiredAvailability.Width = 81
        '
        'RequiredDeadline
        '
        Me.RequiredDeadline.ActiveLinkColor = System.Drawing.Color.Blue
        Me.RequiredDeadline.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.RequiredDeadline.HeaderText = "Deadline"
        Me.RequiredDeadline.LinkColor = System.Drawing.Color.Blue
        Me.RequiredDeadline.Name = "RequiredDeadline"
        Me.RequiredDeadline.ReadOnly = True
        Me.RequiredDeadline.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.RequiredDeadline.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.RequiredDeadline.VisitedLinkColor = System.Drawing.Color.Blue
        Me.RequiredDeadline.Width = 74
        '
        'RequiredRestart
        '
        Me.RequiredRestart.ActiveLinkColor = System.Drawing.Color.Blue
        Me.RequiredRestart.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.RequiredRestart.HeaderText = "Restart grace period"
        Me.RequiredRestart.LinkColor = System.Drawing.Color.Blue
        Me.RequiredRestart.Name = "RequiredRestart"
        Me.RequiredRestart.ReadOnly = True
        Me.RequiredRestart.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.RequiredRestart.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.RequiredRestart.VisitedLinkColor = System.Drawing.Color.Blue
        Me.RequiredRestart.Width = 91
        '
        'RequiredFilterMode
        '
        Me.RequiredFilterMode.ActiveLinkColor = System.Drawing.Color.Blue
        Me.RequiredFilterMode.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.RequiredFilterMode.HeaderText = "Filter Mode"
        Me.RequiredFilterMode.Name = "RequiredFilterMode"
        Me.RequiredFilterMode.ReadOnly = True
        Me.RequiredFilterMode.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.RequiredFilterMode.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.RequiredFilterMode.VisitedLinkColor = System.Drawing.Color.Blue
        Me.RequiredFilterMode.Width = 78
        '
        'RequiredFilterName
        '
        Me.RequiredFilterName.ActiveLinkColor = System.Drawing.Color.Blue
        Me.RequiredFilterName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.RequiredFilterName.HeaderText = "Filter Name"
        Me.RequiredFilterName.Name = "RequiredFilterName"
        Me.RequiredFilterName.ReadOnly = True
        Me.RequiredFilterName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.RequiredFilterName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.RequiredFilterName.VisitedLinkColor = System.Drawing.Color.Blue
        Me.RequiredFilterName.Width = 78
        '
        'RequiredFilterId
        '
        Me.RequiredFilterId.HeaderText = "Filter Id"
        Me.RequiredFilterId.Name = "RequiredFilterId"
        Me.RequiredFilterId.ReadOnly = True
        Me.RequiredFilterId.Visible = False
        '
        'DgvAvailable
        '
        Me.DgvAvailable.AllowUserToAddRows = False
        Me.DgvAvailable.AllowUserToDeleteRows = False
        Me.DgvAvailable.AllowUserToResizeRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvAvailable.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.DgvAvailable.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvAvailable.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.AvailableGroupId, Me.AvailableAssignment, Me.AvailableGroupName, Me.AvailableMode, Me.AvailableNotification, Me.AvailableDoPriority, Me.AvailableAvailability, Me.AvailableDeadline, Me.AvailableRestart, Me.AvailableFilterMode, Me.AvailableFilterName, Me.AvailableFilterId})
        Me.DgvAvailable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvAvailable.EnableHeadersVisualStyles = False
        Me.DgvAvailable.Location = New System.Drawing.Point(3, 165)
        Me.DgvAvailable.Name = "DgvAvailable"
        Me.DgvAvailable.ReadOnly = True
        Me.DgvAvailable.RowHeadersVisible = False
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvAvailable.RowsDefaultCellStyle = DataGridViewCellStyle6
        Me.TableLayoutPanel1.SetRowSpan(Me.DgvAvailable, 2)
        Me.DgvAvailable.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvAvailable.Size = New System.Drawing.Size(837, 107)
        Me.DgvAvailable.TabIndex = 4
        '
        'AvailableGroupId
        '
        Me.AvailableGroupId.HeaderText = "ID"
        Me.AvailableGroupId.Name = "AvailableGroupId"
        Me.AvailableGroupId.ReadOnly = True
        Me.AvailableGroupId.Visible = False
        '
        'AvailableAssignment
        '
        Me.AvailableAssignment.HeaderText = "Assignment"
        Me.AvailableAssignment.Name = "AvailableAssignment"
        Me.AvailableAssignment.ReadOnly = True
        Me.AvailableAssignment.Visible = False
        '
        'AvailableGroupName
        '
        Me.AvailableGroupName.ActiveLinkColor = System.Drawing.Color.Blue
        Me.AvailableGroupName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.AvailableGroupName.HeaderText = "Name"
        Me.AvailableGroupName.LinkColor = System.Drawing.Color.Blue
        Me.AvailableGroupName.Name = "AvailableGroupName"
        Me.AvailableGroupName.ReadOnly = True
        Me.AvailableGroupName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.AvailableGroupName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.AvailableGroupName.VisitedLinkColor = System.Drawing.Color.Blue
        '
        'AvailableMode
        '
        Me.AvailableMode.ActiveLinkColor = System.Drawing.Color.Blue
        Me.AvailableMode.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.AvailableMode.HeaderText = "Mode"
        Me.AvailableMode.Name = "AvailableMode"
        Me.AvailableMode.ReadOnly = True
        Me.AvailableMode.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.AvailableMode.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.AvailableMode.VisitedLinkColor = System.Drawing.Color.Blue
        Me.AvailableMode.Width = 59
        '
        'AvailableNotification
        '
        Me.AvailableNotification.ActiveLinkColor = System.Drawing.Color.Blue
        Me.AvailableNotification.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.AvailableNotification.HeaderText = "Notification"
        Me.AvailableNotification.LinkColor = System.Drawing.Color.Blue
        Me.AvailableNotification.Name = "AvailableNotification"
        Me.AvailableNotification.ReadOnly = True
        Me.AvailableNotification.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.AvailableNotification.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.AvailableNotification.VisitedLinkColor = System.Drawing.Color.Blue
        Me.AvailableNotification.Width = 85
        '
        'AvailableDoPriority
        '
        Me.AvailableDoPriority.ActiveLinkColor = System.Drawing.Color.Blue
        Me.AvailableDoPriority.HeaderText = "DO Priority"
        Me.AvailableDoPriority.LinkColor = System.Drawing.Color.Blue
        Me.AvailableDoPriority.Name = "AvailableDoPriority"
        Me.AvailableDoPriority.ReadOnly = True
        Me.AvailableDoPriority.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.AvailableDoPriority.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.AvailableDoPriority.VisitedLinkColor = System.Drawing.Color.Blue
        '
        'AvailableAvailability
        '
        Me.AvailableAvailability.ActiveLinkColor = System.Drawing.Color.Blue
        Me.AvailableAvailability.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.AvailableAvailability.HeaderText = "Availability"
        Me.AvailableAvailability.Name = "AvailableAvailability"
        Me.AvailableAvailability.ReadOnly = True
        Me.AvailableAvailability.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.AvailableAvailability.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.AvailableAvailability.VisitedLinkColor = System.Drawing.Color.Blue
        Me.AvailableAvailability.Width = 81
        '
        'AvailableDeadline
        '
        Me.AvailableDeadline.ActiveLinkColor = System.Drawing.Color.Blue
        Me.AvailableDeadline.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.AvailableDeadline.HeaderText = "Deadline"
        Me.AvailableDeadline.LinkColor = System.Drawing.Color.Blue
        Me.AvailableDeadline.Name = "AvailableDeadline"
        Me.AvailableDeadline.ReadOnly = True
        Me.AvailableDeadline.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.AvailableDeadline.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.AvailableDeadline.VisitedLinkColor = System.Drawing.Color.Blue
        Me.AvailableDeadline.Width = 74
        '
        'AvailableRestart
        '
        Me.AvailableRestart.ActiveLinkColor = System.Drawing.Color.Blue
        Me.AvailableRestart.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.AvailableRestart.HeaderText = "Restart grace period"
        Me.AvailableRestart.LinkColor = System.Drawing.Color.Blue
        Me.AvailableRestart.Name = "AvailableRestart"
        Me.AvailableRestart.ReadOnly = True
        Me.AvailableRestart.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.AvailableRestart.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.AvailableRestart.VisitedLinkColor = System.Drawing.Color.Blue
        Me.AvailableRestart.Width = 91
        '
        'AvailableFilterMode
        '
        Me.AvailableFilterMode.ActiveLinkColor = System.Drawing.Color.Blue
        Me.AvailableFilterMode.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.AvailableFilterMode.HeaderText = "Filter Mode"
        Me.AvailableFilterMode.Name = "AvailableFilterMode"
        Me.AvailableFilterMode.ReadOnly = True
        Me.AvailableFilterMode.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.AvailableFilterMode.VisitedLinkColor = System.Drawing.Color.Blue
        Me.AvailableFilterMode.Width = 78
        '
        'AvailableFilterName
        '
        Me.AvailableFilterName.ActiveLinkColor = System.Drawing.Color.Blue
        Me.AvailableFilterName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.AvailableFilterName.HeaderText = "Filter Name"
        Me.AvailableFilterName.Name = "AvailableFilterName"
        Me.AvailableFilterName.ReadOnly = True
        Me.AvailableFilterName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.AvailableFilterName.VisitedLinkColor = System.Drawing.Color.Blue
        Me.AvailableFilterName.Width = 78
        '
        'AvailableFilterId
        '
        Me.AvailableFilterId.HeaderText = "Filter Id"
        Me.AvailableFilterId.Name = "AvailableFilterId"
        Me.AvailableFilterId.ReadOnly = True
        Me.AvailableFilterId.Visible = False
        '
        'BtnAddRequiredAssignment
        '
        Me.BtnAddRequiredAssignment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnAddRequiredAssignment.Location = New System.Drawing.Point(846, 28)
        Me.BtnAddRequiredAssignment.Name = "BtnAddRequiredAssignment"
        Me.BtnAddRequiredAssignment.Size = New System.Drawing.Size(94, 50)
        Me.BtnAddRequiredAssignment.TabIndex = 2
        Me.BtnAddRequiredAssignment.Text = "Add assignment"
        Me.BtnAddRequiredAssignment.UseVisualStyleBackColor = True
        '
        'BtnRemoveRequiredAssignment
        '
        Me.BtnRemoveRequiredAssignment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnRemoveRequiredAssignment.Enabled = False
        Me.BtnRemoveRequiredAssignment.Location = New System.Drawing.Point(846, 84)
        Me.BtnRemoveRequiredAssignment.Name = "BtnRemoveRequiredAssignment"
        Me.BtnRemoveRequiredAssignment.Size = New System.Drawing.Size(94, 50)
        Me.BtnRemoveRequiredAssignment.TabIndex = 3
        Me.BtnRemoveRequiredAssignment.Text = "Remove assignment"
        Me.BtnRemoveRequiredAssignment.UseVisualStyleBackColor = True
        '
        'lnkLbl_MoreInfo
        '
        Me.lnkLbl_MoreInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkLbl_MoreInfo.AutoSize = True
        Me.lnkLbl_MoreInfo.Location = New System.Drawing.Point(9, 581)
        Me.lnkLbl_MoreInfo.Name = "lnkLbl_MoreInfo"
        Me.lnkLbl_MoreInfo.Size = New System.Drawing.Size(58, 13)
        Me.lnkLbl_MoreInfo.TabIndex = 7
        Me.lnkLbl_MoreInfo.TabStop = True
        Me.lnkLbl_MoreInfo.Text = "(More Info)"
        '
        'UninstallGroupId
        '
        Me.UninstallGroupId.HeaderText = "Id"
        Me.UninstallGroupId.Name = "UninstallGroupId"
        Me.UninstallGroupId.ReadOnly = True
        Me.UninstallGroupId.Visible = False
        '
        'UninstallAssignment
        '
        Me.UninstallAssignment.HeaderText = "Assignment"
        Me.UninstallAssignment.Name = "UninstallAssignment"
        Me.UninstallAssignment.ReadOnly = True
        Me.UninstallAssignment.Visible = False
        '
        'UninstallGroupName
        '
        Me.UninstallGroupName.ActiveLinkColor = System.Drawing.Color.Blue
        Me.UninstallGroupName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.UninstallGroupName.HeaderText = "Name"
        Me.UninstallGroupName.LinkColor = System.Drawing.Color.Blue
        Me.UninstallGroupName.Name = "UninstallGroupName"
        Me.UninstallGroupName.ReadOnly = True
        Me.UninstallGroupName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.UninstallGroupName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.UninstallGroupName.VisitedLinkColor = System.Drawing.Color.Blue
        '
        'UninstallMode
        '
        Me.UninstallMode.ActiveLinkColor = System.Drawing.Color.Blue
        Me.UninstallMode.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.UninstallMode.HeaderText = "Mode"
        Me.UninstallMode.LinkColor = System.Drawing.Color.Blue
        Me.UninstallMode.Name = "UninstallMode"
        Me.UninstallMode.ReadOnly = True
        Me.UninstallMode.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.UninstallMode.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.UninstallMode.VisitedLinkColor = System.Drawing.Color.Blue
        Me.UninstallMode.Width = 59
        '
        'UninstallNotification
        '
        Me.UninstallNotification.ActiveLinkColor = System.Drawing.Color.Blue
        Me.UninstallNotification.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.UninstallNotification.HeaderText = "Notification"
        Me.UninstallNotification.LinkColor = System.Drawing.Color.Blue
        Me.UninstallNotification.Name = "UninstallNotification"
        Me.UninstallNotification.ReadOnly = True
        Me.UninstallNotification.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.UninstallNotification.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.UninstallNotification.VisitedLinkColor = System.Drawing.Color.Blue
        Me.UninstallNotification.Width = 85
        '
        'UninstallDoPriority
        '
        Me.UninstallDoPriority.ActiveLinkColor = System.Drawing.Color.Blue
        Me.UninstallDoPriority.HeaderText = "DO Priority"
        Me.UninstallDoPriority.LinkColor = System.Drawing.Color.Blue
        Me.UninstallDoPriority.Name = "UninstallDoPriority"
        Me.UninstallDoPriority.ReadOnly = True
        Me.UninstallDoPriority.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.UninstallDoPriority.VisitedLinkColor = System.Drawing.Color.Blue
        '
        'UninstallAvailability
        '
        Me.UninstallAvailability.ActiveLinkColor = System.Drawing.Color.Blue
        Me.UninstallAvailability.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.UninstallAvailability.HeaderText = "Availability"
        Me.UninstallAvailability.LinkColor = System.Drawing.Color.Blue
        Me.UninstallAvailability.Name = "UninstallAvailability"
        Me.UninstallAvailability.ReadOnly = True
        Me.UninstallAvailability.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.UninstallAvailability.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.UninstallAvailability.VisitedLinkColor = System.Drawing.Color.Blue
        Me.UninstallAvailability.Width = 81
        '
        'UninstallDeadline
        '
        Me.UninstallDeadline.ActiveLinkColor = System.Drawing.Color.Blue
        Me.UninstallDeadline.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.UninstallDeadline.HeaderText = "Deadline"
        Me.UninstallDeadline.LinkColor = System.Drawing.Color.Blue
        Me.UninstallDeadline.Name = "UninstallDeadline"
        Me.UninstallDeadline.ReadOnly = True
        Me.UninstallDeadline.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.UninstallDeadline.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.UninstallDeadline.VisitedLinkColor = System.Drawing.Color.Blue
        Me.UninstallDeadline.Width = 74
        '
        'UninstallRestart
        '
        Me.UninstallRestart.ActiveLinkColor = System.Drawing.Color.Blue
        Me.UninstallRestart.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.UninstallRestart.HeaderText = "Restart grace period"
        Me.UninstallRestart.LinkColor = System.Drawing.Color.Blue
        Me.UninstallRestart.Name = "UninstallRestart"
        Me.UninstallRestart.ReadOnly = True
        Me.UninstallRestart.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.UninstallRestart.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.UninstallRestart.VisitedLinkColor = System.Drawing.Color.Blue
        Me.UninstallRestart.Width = 91
        '
        'UninstallFilterMode
        '
        Me.UninstallFilterMode.ActiveLinkColor = System.Drawing.Color.Blue
        Me.UninstallFilterMode.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.UninstallFilterMode.HeaderText = "Filter Mode"
        Me.UninstallFilterMode.Name = "UninstallFilterMode"
        Me.UninstallFilterMode.ReadOnly = True
        Me.UninstallFilterMode.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.UninstallFilterMode.VisitedLinkColor = System.Drawing.Color.Blue
        Me.UninstallFilterMode.Width = 78
        '
        'UninstallFilterName
        '
        Me.UninstallFilterName.ActiveLinkColor = System.Drawing.Color.Blue
        Me.UninstallFilterName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.UninstallFilterName.HeaderText = "Filter Name"
        Me.UninstallFilterName.Name = "UninstallFilterName"
        Me.UninstallFilterName.ReadOnly = True
        Me.UninstallFilterName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.UninstallFilterName.VisitedLinkColor = System.Drawing.Color.Blue
        Me.UninstallFilterName.Width = 78
        '
        'UninstallFilterId
        '
        Me.UninstallFilterId.HeaderText = "Filter Id"
        Me.UninstallFilterId.Name = "UninstallFilterId"
        Me.UninstallFilterId.ReadOnly = True
        Me.UninstallFilterId.Visible = False
        '
        'FrmManageAssignments
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(967, 611)
        Me.Controls.Add(Me.lnkLbl_MoreInfo)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(630, 475)
        Me.Name = "FrmManageAssignments"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Manage Assignments"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        CType(Me.DgvUninstall, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.DgvRequired, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DgvAvailable, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BtnCancel As Button
    Friend WithEvents BtnOk As Button

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents BtnAddAvailableAssignment As Button
    Friend WithEvents BtnRemoveAvailableAssignment As Button
    Friend WithEvents BtnAddRequiredAssignment As Button
    Friend WithEvents BtnRemoveRequiredAssignment As Button
    Friend WithEvents LblRequired As Label
    Friend WithEvents LblAvailableForEnrolledDevices As Label
    Friend WithEvents LblUninstall As Label
    Friend WithEvents DgvAvailable As DataGridView
    Friend WithEvents DgvRequired As DataGridView
    Friend WithEvents DgvUninstall As DataGridView
    Friend WithEvents BtnAddUninstallAssignment As Button
    Friend WithEvents BtnRemoveUninstallAssignment As Button
    Friend WithEvents ChkBox_OverrideAssignment As CheckBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents RichTextBox1 As RichTextBox
    Friend WithEvents lnkLbl_MoreInfo As LinkLabel
    Friend WithEvents AvailableGroupId As DataGridViewTextBoxColumn
    Friend WithEvents AvailableAssignment As DataGridViewTextBoxColumn
    Friend WithEvents AvailableGroupName As DataGridViewLinkColumn
    Friend WithEvents AvailableMode As DataGridViewLinkColumn
    Friend WithEvents AvailableNotification As DataGridViewLinkColumn
    Friend WithEvents AvailableDoPriority As DataGridViewLinkColumn
    Friend WithEvents AvailableAvailability As DataGridViewLinkColumn
    Friend WithEvents AvailableDeadline As DataGridViewLinkColumn
    Friend WithEvents AvailableRestart As DataGridViewLinkColumn
    Friend WithEvents AvailableFilterMode As DataGridViewLinkColumn
    Friend WithEvents AvailableFilterName As DataGridViewLinkColumn
    Friend WithEvents AvailableFilterId As DataGridViewTextBoxColumn
    Friend WithEvents RequiredGroupId As DataGridViewTextBoxColumn
    Friend WithEvents RequiredAssignment As DataGridViewTextBoxColumn
    Friend WithEvents RequiredGroupName As DataGridViewLinkColumn
    Friend WithEvents RequiredMode As DataGridViewLinkColumn
    Friend WithEvents RequiredNotification As DataGridViewLinkColumn
    Friend WithEvents RequiredDoPriority As DataGridViewLinkColumn
    Friend WithEvents RequiredAvailability As DataGridViewLinkColumn
    Friend WithEvents RequiredDeadline As DataGridViewLinkColumn
    Friend WithEvents RequiredRestart As DataGridViewLinkColumn
    Friend WithEvents RequiredFilterMode As DataGridViewLinkColumn
    Friend WithEvents RequiredFilterName As DataGridViewLinkColumn
    Friend WithEvents RequiredFilterId As DataGridViewTextBoxColumn
    Friend WithEvents UninstallGroupId As DataGridViewTextBoxColumn
    Friend WithEvents UninstallAssignment As DataGridViewTextBoxColumn
    Friend WithEvents UninstallGroupName As DataGridViewLinkColumn
    Friend WithEvents UninstallMode As DataGridViewLinkColumn
    Friend WithEvents UninstallNotification As DataGridViewLinkColumn
    Friend WithEvents UninstallDoPriority As DataGridViewLinkColumn
    Friend WithEvents UninstallAvailability As DataGridViewLinkColumn
    Friend WithEvents UninstallDeadline As DataGridViewLinkColumn
    Friend WithEvents UninstallRestart As DataGridViewLinkColumn
    Friend WithEvents UninstallFilterMode As DataGridViewLinkColumn
    Friend WithEvents UninstallFilterName As DataGridViewLinkColumn
    Friend WithEvents UninstallFilterId As DataGridViewTextBoxColumn
End Class
