<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSccmManagedAppDisplayer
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSccmManagedAppDisplayer))
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtBxServerName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtBxDbName = New System.Windows.Forms.TextBox()
        Me.grpBxConnectAs = New System.Windows.Forms.GroupBox()
        Me.link_SCCMScanPermissionsMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.txtBxPassword = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtBxLogin = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.rdBtnWithCredentials = New System.Windows.Forms.RadioButton()
        Me.rdBtnConnectAsCurrentUser = New System.Windows.Forms.RadioButton()
        Me.dgvProducts = New System.Windows.Forms.DataGridView()
        Me.Selected = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Product = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Vendor = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Count = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Filter = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnQuery = New System.Windows.Forms.Button()
        Me.btnSelectAll = New System.Windows.Forms.Button()
        Me.btnUnselectAll = New System.Windows.Forms.Button()
        Me.lblWaiting = New System.Windows.Forms.Label()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnExportToCsv = New System.Windows.Forms.Button()
        Me.ChkBxAutoEnrollUpdates = New System.Windows.Forms.CheckBox()
        Me.NupAutoEnrollUpdates = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.ChkBxAutoEnrollApplications = New System.Windows.Forms.CheckBox()
        Me.NupAutoEnrollApplications = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.ChkBxExcludeAlreadyEnabledProducts = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.BtnGetCollections = New System.Windows.Forms.Button()
        Me.TxtBxDeviceCollectionID = New System.Windows.Forms.TextBox()
        Me.BtnRemoveDeviceCollection = New System.Windows.Forms.Button()
        Me.link_AutoScanMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.link_SiteDatabaseMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ChkBxAutoEnrollMetadataOnlyThreshold = New System.Windows.Forms.CheckBox()
        Me.link_AutoPubMetadata = New System.Windows.Forms.LinkLabel()
        Me.ChkCmbBxApplications = New SoltaTo.CheckComboBox.CheckComboBox()
        Me.ChkCmbBxUpdates = New SoltaTo.CheckComboBox.CheckComboBox()
        Me.grpBxConnectAs.SuspendLayout()
        CType(Me.dgvProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NupAutoEnrollUpdates, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NupAutoEnrollApplications, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(775, 592)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 21
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(6, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(75, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Server Name: "
        '
        'txtBxServerName
        '
        Me.txtBxServerName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxServerName.Location = New System.Drawing.Point(108, 19)
        Me.txtBxServerName.Name = "txtBxServerName"
        Me.txtBxServerName.Size = New System.Drawing.Size(242, 20)
        Me.txtBxServerName.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(6, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(90, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Database Name: "
        '
        'txtBxDbName
        '
        Me.txtBxDbName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxDbName.Location = New System.Drawing.Point(108, 45)
        Me.txtBxDbName.Name = "txtBxDbName"
        Me.txtBxDbName.Size = New System.Drawing.Size(242, 20)
        Me.txtBxDbName.TabIndex = 3
        '
        'grpBxConnectAs
        '
        Me.grpBxConnectAs.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpBxConnectAs.Controls.Add(Me.link_SCCMScanPermissionsMoreInfo)
        Me.grpBxConnectAs.Controls.Add(Me.txtBxPassword)
        Me.grpBxConnectAs.Controls.Add(Me.Label4)
        Me.grpBxConnectAs.Controls.Add(Me.txtBxLogin)
        Me.grpBxConnectAs.Controls.Add(Me.Label3)
        Me.grpBxConnectAs.Controls.Add(Me.rdBtnWithCredentials)
        Me.grpBxConnectAs.Controls.Add(Me.rdBtnConnectAsCurrentUser)
        Me.grpBxConnectAs.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpBxConnectAs.Location = New System.Drawing.Point(373, 12)
        Me.grpBxConnectAs.Name = "grpBxConnectAs"
        Me.grpBxConnectAs.Size = New System.Drawing.Size(474, 103)
        Me.grpBxConnectAs.TabIndex = 4
        Me.grpBxConnectAs.TabStop = False
        Me.grpBxConnectAs.Text = "Connect to SCCM SQL Database As     "
        '
        'link_SCCMScanPermissionsMoreInfo
        '
        Me.link_SCCMScanPermissionsMoreInfo.AutoSize = True
        Me.link_SCCMScanPermissionsMoreInfo.BackColor = System.Drawing.SystemColors.Control
        Me.link_SCCMScanPermissionsMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.link_SCCMScanPermissionsMoreInfo.Location = New System.Drawing.Point(217, 0)
        Me.link_SCCMScanPermissionsMoreInfo.Name = "link_SCCMScanPermissionsMoreInfo"
        Me.link_SCCMScanPermissionsMoreInfo.Size = New System.Drawing.Size(58, 13)
        Me.link_SCCMScanPermissionsMoreInfo.TabIndex = 28
        Me.link_SCCMScanPermissionsMoreInfo.TabStop = True
        Me.link_SCCMScanPermissionsMoreInfo.Text = "(More Info)"
        '
        'txtBxPassword
        '
        Me.txtBxPassword.Enabled = False
        Me.txtBxPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxPassword.Location = New System.Drawing.Point(262, 65)
        Me.txtBxPassword.Name = "txtBxPassword"
        Me.txtBxPassword.Size = New System.Drawing.Size(140, 20)
        Me.txtBxPassword.TabIndex = 3
        Me.txtBxPassword.UseSystemPasswordChar = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(197, 68)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(59, 13)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "Password: "
        '
        'txtBxLogin
        '
        Me.txtBxLogin.Enabled = False
        Me.txtBxLogin.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxLogin.Location = New System.Drawing.Point(51, 65)
        Me.txtBxLogin.Name = "txtBxLogin"
        Me.txtBxLogin.Size = New System.Drawing.Size(140, 20)
        Me.txtBxLogin.TabIndex = 2
        Me.txtBxLogin.Text = "sa"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(6, 68)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(39, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Login: "
        '
        'rdBtnWithCredentials
        '
        Me.rdBtnWithCredentials.AutoSize = True
        Me.rdBtnWithCredentials.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdBtnWithCredentials.Location = New System.Drawing.Point(6, 42)
        Me.rdBtnWithCredentials.Name = "rdBtnWithCredentials"
        Me.rdBtnWithCredentials.Size = New System.Drawing.Size(258, 17)
        Me.rdBtnWithCredentials.TabIndex = 1
        Me.rdBtnWithCredentials.Text = "With these credentials using SQL authentication: "
        Me.rdBtnWithCredentials.UseVisualStyleBackColor = True
        '
        'rdBtnConnectAsCurrentUser
        '
        Me.rdBtnConnectAsCurrentUser.AutoSize = True
        Me.rdBtnConnectAsCurrentUser.Checked = True
        Me.rdBtnConnectAsCurrentUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdBtnConnectAsCurrentUser.Location = New System.Drawing.Point(6, 19)
        Me.rdBtnConnectAsCurrentUser.Name = "rdBtnConnectAsCurrentUser"
        Me.rdBtnConnectAsCurrentUser.Size = New System.Drawing.Size(199, 17)
        Me.rdBtnConnectAsCurrentUser.TabIndex = 0
        Me.rdBtnConnectAsCurrentUser.TabStop = True
        Me.rdBtnConnectAsCurrentUser.Text = "Current user Windows authentication"
        Me.rdBtnConnectAsCurrentUser.UseVisualStyleBackColor = True
        '
        'dgvProducts
        '
        Me.dgvProducts.AllowUserToAddRows = False
        Me.dgvProducts.AllowUserToDeleteRows = False
        Me.dgvProducts.AllowUserToOrderColumns = True
        Me.dgvProducts.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Gray
        Me.dgvProducts.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvProducts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvProducts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvProducts.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Selected, Me.Product, Me.Vendor, Me.Count, Me.Filter})
        Me.dgvProducts.EnableHeadersVisualStyles = False
        Me.dgvProducts.Location = New System.Drawing.Point(12, 217)
        Me.dgvProducts.Name = "dgvProducts"
        Me.dgvProducts.RowHeadersVisible = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Gray
        Me.dgvProducts.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.dgvProducts.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvProducts.Size = New System.Drawing.Size(838, 335)
        Me.dgvProducts.TabIndex = 14
        '
        'Selected
        '
        Me.Selected.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.Selected.HeaderText = "Selected"
        Me.Selected.Name = "Selected"
        Me.Selected.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Selected.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.Selected.Width = 74
        '
        'Product
        '
        Me.Product.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Product.FillWeight = 40.0!
        Me.Product.HeaderText = "Product"
        Me.Product.Name = "Product"
        Me.Product.ReadOnly = True
        '
        'Vendor
        '
        Me.Vendor.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Vendor.FillWeight = 40.0!
        Me.Vendor.HeaderText = "Vendor"
        Me.Vendor.Name = "Vendor"
        Me.Vendor.ReadOnly = True
        '
        'Count
        '
        Me.Count.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Count.FillWeight = 10.0!
        Me.Count.HeaderText = "Count"
        Me.Count.Name = "Count"
        Me.Count.ReadOnly = True
        '
        'Filter
        '
        Me.Filter.HeaderText = "Filter"
        Me.Filter.Name = "Filter"
        Me.Filter.ReadOnly = True
        Me.Filter.Visible = False
        '
        'btnQuery
        '
        Me.btnQuery.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnQuery.Enabled = False
        Me.btnQuery.Location = New System.Drawing.Point(12, 592)
        Me.btnQuery.Name = "btnQuery"
        Me.btnQuery.Size = New System.Drawing.Size(75, 23)
        Me.btnQuery.TabIndex = 16
        Me.btnQuery.Text = "&Query"
        Me.btnQuery.UseVisualStyleBackColor = True
        '
        'btnSelectAll
        '
        Me.btnSelectAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSelectAll.Location = New System.Drawing.Point(93, 592)
        Me.btnSelectAll.Name = "btnSelectAll"
        Me.btnSelectAll.Size = New System.Drawing.Size(75, 23)
        Me.btnSelectAll.TabIndex = 17
        Me.btnSelectAll.Text = "&Select All"
        Me.btnSelectAll.UseVisualStyleBackColor = True
        '
        'btnUnselectAll
        '
        Me.btnUnselectAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnUnselectAll.Location = New System.Drawing.Point(174, 592)
        Me.btnUnselectAll.Name = "btnUnselectAll"
        Me.btnUnselectAll.Size = New System.Drawing.Size(75, 23)
        Me.btnUnselectAll.TabIndex = 18
        Me.btnUnselectAll.Text = "&Unselect All"
        Me.btnUnselectAll.UseVisualStyleBackColor = True
        '
        'lblWaiting
        '
        Me.lblWaiting.AutoSize = True
        Me.lblWaiting.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblWaiting.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWaiting.Location = New System.Drawing.Point(346, 335)
        Me.lblWaiting.Name = "lblWaiting"
        Me.lblWaiting.Size = New System.Drawing.Size(125, 22)
        Me.lblWaiting.TabIndex = 0
        Me.lblWaiting.Text = "Collecting Data…"
        Me.lblWaiting.Visible = False
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.AutoSize = True
        Me.btnOk.Location = New System.Drawing.Point(694, 592)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 20
        Me.btnOk.Text = "&Ok"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnExportToCsv
        '
        Me.btnExportToCsv.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnExportToCsv.Location = New System.Drawing.Point(255, 592)
        Me.btnExportToCsv.Name = "btnExportToCsv"
        Me.btnExportToCsv.Size = New System.Drawing.Size(93, 23)
        Me.btnExportToCsv.TabIndex = 19
        Me.btnExportToCsv.Text = "E&xport to CSV…"
        Me.btnExportToCsv.UseVisualStyleBackColor = True
        '
        'ChkBxAutoEnrollUpdates
        '
        Me.ChkBxAutoEnrollUpdates.AutoSize = True
        Me.ChkBxAutoEnrollUpdates.Location = New System.Drawing.Point(11, 144)
        Me.ChkBxAutoEnrollUpdates.Name = "ChkBxAutoEnrollUpdates"
        Me.ChkBxAutoEnrollUpdates.Size = New System.Drawing.Size(374, 17)
        Me.ChkBxAutoEnrollUpdates.TabIndex = 6
        Me.ChkBxAutoEnrollUpdates.Text = "Auto-enable products to be published as an update if installed on, at least "
        Me.ChkBxAutoEnrollUpdates.UseVisualStyleBackColor = True
        '
        'NupAutoEnrollUpdates
        '
        Me.NupAutoEnrollUpdates.Enabled = False
        Me.NupAutoEnrollUpdates.Location = New System.Drawing.Point(402, 143)
        Me.NupAutoEnrollUpdates.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.NupAutoEnrollUpdates.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NupAutoEnrollUpdates.Name = "NupAutoEnrollUpdates"
        Me.NupAutoEnrollUpdates.Size = New System.Drawing.Size(58, 20)
        Me.NupAutoEnrollUpdates.TabIndex = 7
        Me.NupAutoEnrollUpdates.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(466, 145)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(50, 13)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "device(s)"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(8, 118)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(568, 13)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "Before any synchronization, automatically scan and enable newly detected products" & _
    " based on the following conditions: "
        '
        'ChkBxAutoEnrollApplications
        '
        Me.ChkBxAutoEnrollApplications.AutoSize = True
        Me.ChkBxAutoEnrollApplications.Location = New System.Drawing.Point(11, 191)
        Me.ChkBxAutoEnrollApplications.Name = "ChkBxAutoEnrollApplications"
        Me.ChkBxAutoEnrollApplications.Size = New System.Drawing.Size(392, 17)
        Me.ChkBxAutoEnrollApplications.TabIndex = 10
        Me.ChkBxAutoEnrollApplications.Text = "Auto-enable products to be published as an application if installed on, at least "
        Me.ChkBxAutoEnrollApplications.UseVisualStyleBackColor = True
        '
        'NupAutoEnrollApplications
        '
        Me.NupAutoEnrollApplications.Enabled = False
        Me.NupAutoEnrollApplications.Location = New System.Drawing.Point(402, 190)
        Me.NupAutoEnrollApplications.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.NupAutoEnrollApplications.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NupAutoEnrollApplications.Name = "NupAutoEnrollApplications"
        Me.NupAutoEnrollApplications.Size = New System.Drawing.Size(58, 20)
        Me.NupAutoEnrollApplications.TabIndex = 11
        Me.NupAutoEnrollApplications.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(466, 192)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(50, 13)
        Me.Label7.TabIndex = 12
        Me.Label7.Text = "device(s)"
        '
        'ChkBxExcludeAlreadyEnabledProducts
        '
        Me.ChkBxExcludeAlreadyEnabledProducts.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ChkBxExcludeAlreadyEnabledProducts.AutoSize = True
        Me.ChkBxExcludeAlreadyEnabledProducts.Location = New System.Drawing.Point(12, 558)
        Me.ChkBxExcludeAlreadyEnabledProducts.Name = "ChkBxExcludeAlreadyEnabledProducts"
        Me.ChkBxExcludeAlreadyEnabledProducts.Size = New System.Drawing.Size(223, 17)
        Me.ChkBxExcludeAlreadyEnabledProducts.TabIndex = 15
        Me.ChkBxExcludeAlreadyEnabledProducts.Text = "Exclude products already enabled in scan"
        Me.ChkBxExcludeAlreadyEnabledProducts.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(6, 77)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(96, 13)
        Me.Label8.TabIndex = 24
        Me.Label8.Text = "Device Collection: "
        '
        'BtnGetCollections
        '
        Me.BtnGetCollections.BackgroundImage = My.Resources.Resources.move_application
        Me.BtnGetCollections.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnGetCollections.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnGetCollections.Location = New System.Drawing.Point(303, 71)
        Me.BtnGetCollections.Name = "BtnGetCollections"
        Me.BtnGetCollections.Size = New System.Drawing.Size(24, 24)
        Me.BtnGetCollections.TabIndex = 25
        Me.BtnGetCollections.Tag = "Browse for a collection to limit the application scanning to a specific collectio" & _
    "n."
        Me.BtnGetCollections.UseVisualStyleBackColor = True
        '
        'TxtBxDeviceCollectionID
        '
        Me.TxtBxDeviceCollectionID.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtBxDeviceCollectionID.Location = New System.Drawing.Point(108, 74)
        Me.TxtBxDeviceCollectionID.Name = "TxtBxDeviceCollectionID"
        Me.TxtBxDeviceCollectionID.ReadOnly = True
        Me.TxtBxDeviceCollectionID.Size = New System.Drawing.Size(189, 20)
        Me.TxtBxDeviceCollectionID.TabIndex = 26
        '
        'BtnRemoveDeviceCollection
        '
        Me.BtnRemoveDeviceCollection.BackgroundImage = My.Resources.Resources._Error
        Me.BtnRemoveDeviceCollection.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.BtnRemoveDeviceCollection.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnRemoveDeviceCollection.Location = New System.Drawing.Point(326, 71)
        Me.BtnRemoveDeviceCollection.Name = "BtnRemoveDeviceCollection"
        Me.BtnRemoveDeviceCollection.Size = New System.Drawing.Size(24, 24)
        Me.BtnRemoveDeviceCollection.TabIndex = 25
        Me.BtnRemoveDeviceCollection.Tag = "Remove the limiting collection for the installed application scan."
        Me.BtnRemoveDeviceCollection.UseVisualStyleBackColor = True
        '
        'link_AutoScanMoreInfo
        '
        Me.link_AutoScanMoreInfo.AutoSize = True
        Me.link_AutoScanMoreInfo.BackColor = System.Drawing.SystemColors.Control
        Me.link_AutoScanMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.link_AutoScanMoreInfo.Location = New System.Drawing.Point(572, 118)
        Me.link_AutoScanMoreInfo.Name = "link_AutoScanMoreInfo"
        Me.link_AutoScanMoreInfo.Size = New System.Drawing.Size(58, 13)
        Me.link_AutoScanMoreInfo.TabIndex = 27
        Me.link_AutoScanMoreInfo.TabStop = True
        Me.link_AutoScanMoreInfo.Text = "(More Info)"
        '
        'link_SiteDatabaseMoreInfo
        '
        Me.link_SiteDatabaseMoreInfo.AutoSize = True
        Me.link_SiteDatabaseMoreInfo.BackColor = System.Drawing.SystemColors.Control
        Me.link_SiteDatabaseMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.link_SiteDatabaseMoreInfo.Location = New System.Drawing.Point(133, 0)
        Me.link_SiteDatabaseMoreInfo.Name = "link_SiteDatabaseMoreInfo"
        Me.link_SiteDatabaseMoreInfo.Size = New System.Drawing.Size(58, 13)
        Me.link_SiteDatabaseMoreInfo.TabIndex = 29
        Me.link_SiteDatabaseMoreInfo.TabStop = True
        Me.link_SiteDatabaseMoreInfo.Text = "(More Info)"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.link_SiteDatabaseMoreInfo)
        Me.GroupBox1.Controls.Add(Me.txtBxServerName)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.TxtBxDeviceCollectionID)
        Me.GroupBox1.Controls.Add(Me.txtBxDbName)
        Me.GroupBox1.Controls.Add(Me.BtnRemoveDeviceCollection)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.BtnGetCollections)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(11, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(356, 103)
        Me.GroupBox1.TabIndex = 30
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Site Database Server    "
        '
        'ChkBxAutoEnrollMetadataOnlyThreshold
        '
        Me.ChkBxAutoEnrollMetadataOnlyThreshold.AutoSize = True
        Me.ChkBxAutoEnrollMetadataOnlyThreshold.Enabled = False
        Me.ChkBxAutoEnrollMetadataOnlyThreshold.Location = New System.Drawing.Point(34, 168)
        Me.ChkBxAutoEnrollMetadataOnlyThreshold.Name = "ChkBxAutoEnrollMetadataOnlyThreshold"
        Me.ChkBxAutoEnrollMetadataOnlyThreshold.Size = New System.Drawing.Size(370, 17)
        Me.ChkBxAutoEnrollMetadataOnlyThreshold.TabIndex = 31
        Me.ChkBxAutoEnrollMetadataOnlyThreshold.Text = "Auto-enable products as 'Metadata Only' if found, but threshold is not met"
        Me.ChkBxAutoEnrollMetadataOnlyThreshold.UseVisualStyleBackColor = True
        '
        'link_AutoPubMetadata
        '
        Me.link_AutoPubMetadata.AutoSize = True
        Me.link_AutoPubMetadata.BackColor = System.Drawing.SystemColors.Control
        Me.link_AutoPubMetadata.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.link_AutoPubMetadata.Location = New System.Drawing.Point(402, 169)
        Me.link_AutoPubMetadata.Name = "link_AutoPubMetadata"
        Me.link_AutoPubMetadata.Size = New System.Drawing.Size(58, 13)
        Me.link_AutoPubMetadata.TabIndex = 32
        Me.link_AutoPubMetadata.TabStop = True
        Me.link_AutoPubMetadata.Text = "(More Info)"
        '
        'ChkCmbBxApplications
        '
        Me.ChkCmbBxApplications.BackColor = System.Drawing.Color.AliceBlue
        Me.ChkCmbBxApplications.Enabled = False
        Me.ChkCmbBxApplications.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ChkCmbBxApplications.Location = New System.Drawing.Point(523, 190)
        Me.ChkCmbBxApplications.MinimumSize = New System.Drawing.Size(85, 21)
        Me.ChkCmbBxApplications.Name = "ChkCmbBxApplications"
        Me.ChkCmbBxApplications.Size = New System.Drawing.Size(327, 21)
        Me.ChkCmbBxApplications.TabIndex = 13
        Me.ChkCmbBxApplications.Text = "CheckComboBox2"
        '
        'ChkCmbBxUpdates
        '
        Me.ChkCmbBxUpdates.BackColor = System.Drawing.Color.AliceBlue
        Me.ChkCmbBxUpdates.Enabled = False
        Me.ChkCmbBxUpdates.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ChkCmbBxUpdates.Location = New System.Drawing.Point(523, 142)
        Me.ChkCmbBxUpdates.MinimumSize = New System.Drawing.Size(85, 21)
        Me.ChkCmbBxUpdates.Name = "ChkCmbBxUpdates"
        Me.ChkCmbBxUpdates.Size = New System.Drawing.Size(327, 21)
        Me.ChkCmbBxUpdates.TabIndex = 9
        Me.ChkCmbBxUpdates.Text = "ChkCmbBxUpdates"
        '
        'FrmSccmManagedAppDisplayer
        '
        Me.AcceptButton = Me.btnQuery
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(859, 628)
        Me.Controls.Add(Me.link_AutoPubMetadata)
        Me.Controls.Add(Me.ChkBxAutoEnrollMetadataOnlyThreshold)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.link_AutoScanMoreInfo)
        Me.Controls.Add(Me.ChkBxExcludeAlreadyEnabledProducts)
        Me.Controls.Add(Me.ChkCmbBxApplications)
        Me.Controls.Add(Me.ChkCmbBxUpdates)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.NupAutoEnrollApplications)
        Me.Controls.Add(Me.ChkBxAutoEnrollApplications)
        Me.Controls.Add(Me.NupAutoEnrollUpdates)
        Me.Controls.Add(Me.ChkBxAutoEnrollUpdates)
        Me.Controls.Add(Me.btnExportToCsv)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.lblWaiting)
        Me.Controls.Add(Me.btnUnselectAll)
        Me.Controls.Add(Me.btnSelectAll)
        Me.Controls.Add(Me.btnQuery)
        Me.Controls.Add(Me.dgvProducts)
        Me.Controls.Add(Me.grpBxConnectAs)
        Me.Controls.Add(Me.btnCancel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(875, 493)
        Me.Name = "FrmSccmManagedAppDisplayer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Scan SCCM Database for Supported Products"
        Me.grpBxConnectAs.ResumeLayout(False)
        Me.grpBxConnectAs.PerformLayout()
        CType(Me.dgvProducts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NupAutoEnrollUpdates, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NupAutoEnrollApplications, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtBxServerName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtBxDbName As System.Windows.Forms.TextBox
    Friend WithEvents grpBxConnectAs As System.Windows.Forms.GroupBox
    Friend WithEvents txtBxPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtBxLogin As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents rdBtnWithCredentials As System.Windows.Forms.RadioButton
    Friend WithEvents rdBtnConnectAsCurrentUser As System.Windows.Forms.RadioButton
    Friend WithEvents dgvProducts As System.Windows.Forms.DataGridView
    Friend WithEvents btnQuery As System.Windows.Forms.Button
    Friend WithEvents btnSelectAll As System.Windows.Forms.Button
    Friend WithEvents btnUnselectAll As System.Windows.Forms.Button
    Friend WithEvents lblWaiting As System.Windows.Forms.Label
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents Selected As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Product As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Vendor As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Count As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Filter As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnExportToCsv As System.Windows.Forms.Button
    Friend WithEvents ChkBxAutoEnrollUpdates As System.Windows.Forms.CheckBox
    Friend WithEvents NupAutoEnrollUpdates As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents ChkBxAutoEnrollApplications As System.Windows.Forms.CheckBox
    Friend WithEvents NupAutoEnrollApplications As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents ChkCmbBxUpdates As SoltaTo.CheckComboBox.CheckComboBox
    Friend WithEvents ChkCmbBxApplications As SoltaTo.CheckComboBox.CheckComboBox
    Friend WithEvents ChkBxExcludeAlreadyEnabledProducts As System.Windows.Forms.CheckBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents BtnGetCollections As System.Windows.Forms.Button
    Friend WithEvents TxtBxDeviceCollectionID As System.Windows.Forms.TextBox
    Friend WithEvents BtnRemoveDeviceCollection As System.Windows.Forms.Button
    Friend WithEvents link_AutoScanMoreInfo As System.Windows.Forms.LinkLabel
    Friend WithEvents link_SCCMScanPermissionsMoreInfo As System.Windows.Forms.LinkLabel
    Friend WithEvents link_SiteDatabaseMoreInfo As System.Windows.Forms.LinkLabel
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents ChkBxAutoEnrollMetadataOnlyThreshold As System.Windows.Forms.CheckBox
    Friend WithEvents link_AutoPubMetadata As System.Windows.Forms.LinkLabel
End Class
