Namespace ObmeRen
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
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmManageAssignments))
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.BtnAddAvailableAssignment = New System.Windows.Forms.Button()
        Me.BtnRemoveAvailableAssignment = New System.Windows.Forms.Button()
        Me.BtnAddRequiredAssignment = New System.Windows.Forms.Button()
        Me.BtnRemoveRequiredAssignment = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.DgvAvailable = New System.Windows.Forms.DataGridView()
        Me.DgvRequired = New System.Windows.Forms.DataGridView()
        Me.DgvUninstall = New System.Windows.Forms.DataGridView()
        Me.BtnAddUninstallAssignment = New System.Windows.Forms.Button()
        Me.BtnRemoveUninstallAssignment = New System.Windows.Forms.Button()
        Me.AvailableGroupId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AvailableAssignment = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AvailableGroupName = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableMode = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableNotification = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableAvailability = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableDeadline = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.AvailableRestart = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredGroupId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RequiredAssignment = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RequiredGroupName = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredMode = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredNotification = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredAvailability = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredDeadline = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.RequiredRestart = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallGroupId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.UninstallAssignment = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.UninstallGroupName = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallMode = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallNotification = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallAvailability = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallDeadline = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.UninstallRestart = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.DgvAvailable, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DgvRequired, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DgvUninstall, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(880, 500)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 1
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Location = New System.Drawing.Point(799, 500)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 0
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.BtnAddAvailableAssignment, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnRemoveAvailableAssignment, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnAddRequiredAssignment, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnRemoveRequiredAssignment, 1, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label2, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Label3, 0, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.DgvAvailable, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.DgvRequired, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.DgvUninstall, 0, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnAddUninstallAssignment, 1, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnRemoveUninstallAssignment, 1, 8)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(12, 12)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 9
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.32653!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.32653!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.32653!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 17.34694!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.32653!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 17.34694!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(943, 482)
        Me.TableLayoutPanel1.TabIndex = 6
        '
        'BtnAddAvailableAssignment
        '
        Me.BtnAddAvailableAssignment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnAddAvailableAssignment.Location = New System.Drawing.Point(846, 28)
        Me.BtnAddAvailableAssignment.Name = "BtnAddAvailableAssignment"
        Me.BtnAddAvailableAssignment.Size = New System.Drawing.Size(94, 60)
        Me.BtnAddAvailableAssignment.TabIndex = 2
        Me.BtnAddAvailableAssignment.Text = "Add assignment"
        Me.BtnAddAvailableAssignment.UseVisualStyleBackColor = True
        '
        'BtnRemoveAvailableAssignment
        '
        Me.BtnRemoveAvailableAssignment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnRemoveAvailableAssignment.Enabled = False
        Me.BtnRemoveAvailableAssignment.Location = New System.Drawing.Point(846, 94)
        Me.BtnRemoveAvailableAssignment.Name = "BtnRemoveAvailableAssignment"
        Me.BtnRemoveAvailableAssignment.Size = New System.Drawing.Size(94, 60)
        Me.BtnRemoveAvailableAssignment.TabIndex = 3
        Me.BtnRemoveAvailableAssignment.Text = "Remove assignment"
        Me.BtnRemoveAvailableAssignment.UseVisualStyleBackColor = True
        '
        'BtnAddRequiredAssignment
        '
        Me.BtnAddRequiredAssignment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnAddRequiredAssignment.Location = New System.Drawing.Point(846, 185)
        Me.BtnAddRequiredAssignment.Name = "BtnAddRequiredAssignment"
        Me.BtnAddRequiredAssignment.Size = New System.Drawing.Size(94, 60)
        Me.BtnAddRequiredAssignment.TabIndex = 6
        Me.BtnAddRequiredAssignment.Text = "Add assignment"
        Me.BtnAddRequiredAssignment.UseVisualStyleBackColor = True
        '
        'BtnRemoveRequiredAssignment
        '
        Me.BtnRemoveRequiredAssignment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnRemoveRequiredAssignment.Enabled = False
        Me.BtnRemoveRequiredAssignment.Location = New System.Drawing.Point(846, 251)
        Me.BtnRemoveRequiredAssignment.Name = "BtnRemoveRequiredAssignment"
        Me.BtnRemoveRequiredAssignment.Size = New System.Drawing.Size(94, 64)
        Me.BtnRemoveRequiredAssignment.TabIndex = 7
        Me.BtnRemoveRequiredAssignment.Text = "Remove assignment"
        Me.BtnRemoveRequiredAssignment.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(837, 25)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Available for enrolled devices"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(3, 157)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(837, 25)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Required"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(3, 318)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(837, 25)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Uninstall"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DgvAvailable
        '
        Me.DgvAvailable.AllowUserToAddRows = False
        Me.DgvAvailable.AllowUserToDeleteRows = False
        Me.DgvAvailable.AllowUserToResizeRows = False
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvAvailable.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle7
        Me.DgvAvailable.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvAvailable.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.AvailableGroupId, Me.AvailableAssignment, Me.AvailableGroupName, Me.AvailableMode, Me.AvailableNotification, Me.AvailableAvailability, Me.AvailableDeadline, Me.AvailableRestart})
        Me.DgvAvailable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvAvailable.EnableHeadersVisualStyles = False
        Me.DgvAvailable.Location = New System.Drawing.Point(3, 28)
        Me.DgvAvailable.Name = "DgvAvailable"
        Me.DgvAvailable.ReadOnly = True
        Me.DgvAvailable.RowHeadersVisible = False
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvAvailable.RowsDefaultCellStyle = DataGridViewCellStyle8
        Me.TableLayoutPanel1.SetRowSpan(Me.DgvAvailable, 2)
        Me.DgvAvailable.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvAvailable.Size = New System.Drawing.Size(837, 126)
        Me.DgvAvailable.TabIndex = 1
        '
        'DgvRequired
        '
        Me.DgvRequired.AllowUserToAddRows = False
        Me.DgvRequired.AllowUserToDeleteRows = False
        Me.DgvRequired.AllowUserToResizeRows = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvRequired.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DgvRequired.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvRequired.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.RequiredGroupId, Me.RequiredAssignment, Me.RequiredGroupName, Me.RequiredMode, Me.RequiredNotification, Me.RequiredAvailability, Me.RequiredDeadline, Me.RequiredRestart})
        Me.DgvRequired.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvRequired.EnableHeadersVisualStyles = False
        Me.DgvRequired.Location = New System.Drawing.Point(3, 185)
        Me.DgvRequired.Name = "DgvRequired"
        Me.DgvRequired.ReadOnly = True
        Me.DgvRequired.RowHeadersVisible = False
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvRequired.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.TableLayoutPanel1.SetRowSpan(Me.DgvRequired, 2)
        Me.DgvRequired.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvRequired.Size = New System.Drawing.Size(837, 130)
        Me.DgvRequired.TabIndex = 5
        '
        'DgvUninstall
        '
        Me.DgvUninstall.AllowUserToAddRows = False
        Me.DgvUninstall.AllowUserToDeleteRows = False
        Me.DgvUninstall.AllowUserToResizeRows = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvUninstall.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        Me.DgvUninstall.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvUninstall.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.UninstallGroupId, Me.UninstallAssignment, Me.UninstallGroupName, Me.UninstallMode, Me.UninstallNotification, Me.UninstallAvailability, Me.UninstallDeadline, Me.UninstallRestart})
        Me.DgvUninstall.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvUninstall.EnableHeadersVisualStyles = False
        Me.DgvUninstall.Location = New System.Drawing.Point(3, 346)
        Me.DgvUninstall.Name = "DgvUninstall"
        Me.DgvUninstall.ReadOnly = True
        Me.DgvUninstall.RowHeadersVisible = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvUninstall.RowsDefaultCellStyle = DataGridViewCellStyle5
        Me.TableLayoutPanel1.SetRowSpan(Me.DgvUninstall, 2)
        Me.DgvUninstall.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvUninstall.Size = New System.Drawing.Size(837, 133)
        Me.DgvUninstall.TabIndex = 9
        '
        'BtnAddUninstallAssignment
        '
        Me.BtnAddUninstallAssignment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnAddUninstallAssignment.Location = New System.Drawing.Point(846, 346)
        Me.BtnAddUninstallAssignment.Name = "BtnAddUninstallAssignment"
        Me.BtnAddUninstallAssignment.Size = New System.Drawing.Size(94, 60)
        Me.BtnAddUninstallAssignment.TabIndex = 10
        Me.BtnAddUninstallAssignment.Text = "Add assignment"
        Me.BtnAddUninstallAssignment.UseVisualStyleBackColor = True
        '
        'BtnRemoveUninstallAssignment
        '
        Me.BtnRemoveUninstallAssignment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnRemoveUninstallAssignment.Enabled = False
        Me.BtnRemoveUninstallAssignment.Location = New System.Drawing.Point(846, 412)
        Me.BtnRemoveUninstallAssignment.Name = "BtnRemoveUninstallAssignment"
        Me.BtnRemoveUninstallAssignment.Size = New System.Drawing.Size(94, 67)
        Me.BtnRemoveUninstallAssignment.TabIndex = 11
        Me.BtnRemoveUninstallAssignment.Text = "Remove assignment"
        Me.BtnRemoveUninstallAssignment.UseVisualStyleBackColor = True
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
        Me.RequiredDeadline.HeaderText = "DeadLine"
        Me.RequiredDeadline.LinkColor = System.Drawing.Color.Blue
        Me.RequiredDeadline.Name = "RequiredDeadline"
        Me.RequiredDeadline.ReadOnly = True
        Me.RequiredDeadline.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.RequiredDeadline.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.RequiredDeadline.VisitedLinkColor = System.Drawing.Color.Blue
        Me.RequiredDeadline.Width = 78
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
        'FrmManageAssignments
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(967, 535)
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
        CType(Me.DgvAvailable, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DgvRequired, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DgvUninstall, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents BtnOk As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents BtnAddAvailableAssignment As System.Windows.Forms.Button
    Friend WithEvents BtnRemoveAvailableAssignment As System.Windows.Forms.Button
    Friend WithEvents BtnAddRequiredAssignment As System.Windows.Forms.Button
    Friend WithEvents BtnRemoveRequiredAssignment As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents DgvAvailable As System.Windows.Forms.DataGridView
    Friend WithEvents DgvRequired As System.Windows.Forms.DataGridView
    Friend WithEvents DgvUninstall As System.Windows.Forms.DataGridView
    Friend WithEvents BtnAddUninstallAssignment As System.Windows.Forms.Button
    Friend WithEvents BtnRemoveUninstallAssignment As System.Windows.Forms.Button
    Friend WithEvents AvailableGroupId As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents AvailableAssignment As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents AvailableGroupName As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents AvailableMode As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents AvailableNotification As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents AvailableAvailability As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents AvailableDeadline As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents AvailableRestart As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents RequiredGroupId As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RequiredAssignment As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RequiredGroupName As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents RequiredMode As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents RequiredNotification As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents RequiredAvailability As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents RequiredDeadline As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents RequiredRestart As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents UninstallGroupId As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents UninstallAssignment As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents UninstallGroupName As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents UninstallMode As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents UninstallNotification As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents UninstallAvailability As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents UninstallDeadline As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents UninstallRestart As System.Windows.Forms.DataGridViewLinkColumn
End Class
End Namespace
