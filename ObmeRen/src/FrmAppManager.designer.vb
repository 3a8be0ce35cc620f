Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmAppManager
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmAppManager))
        Me.DgvApplications = New System.Windows.Forms.DataGridView()
        Me.AppId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AppName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AppDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AppPublisher = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AppCreatedDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AppModifiedDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AppAssigned = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.InstalledDeviceCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.InstalledUserCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FailedDeviceCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FailedUserCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PendingInstallDeviceCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PendingInstallUserCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.NotApplicableDeviceCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.NotApplicableUserCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.NotInstalledDeviceCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.NotInstalledUserCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Classification = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.IsUpdate = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.IsCustom = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.AppNotes = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BindingSource1 = New System.Windows.Forms.BindingSource(Me.components)
        Me.DataSet1 = New System.Data.DataSet()
        Me.BtnSelectAll = New System.Windows.Forms.Button()
        Me.BtnSelectNone = New System.Windows.Forms.Button()
        Me.BtnQuery = New System.Windows.Forms.Button()
        Me.BtnDeleteApps = New System.Windows.Forms.Button()
        Me.BtnDeleteAssignments = New System.Windows.Forms.Button()
        Me.LblWaiting = New System.Windows.Forms.Label()
        Me.BtnShowCategories = New System.Windows.Forms.Button()
        Me.CtxMnuApplications = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CtxMnuApps = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.BtnExport = New System.Windows.Forms.Button()
        Me.CmbBxSelectObjectType = New System.Windows.Forms.ComboBox()
        Me.CmbBxSelectScope = New System.Windows.Forms.ComboBox()
        Me.LnkLblMoreInfo = New System.Windows.Forms.LinkLabel()
        CType(Me.DgvApplications, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DgvApplications
        '
        Me.DgvApplications.AllowUserToAddRows = False
        Me.DgvApplications.AllowUserToDeleteRows = False
        Me.DgvApplications.AllowUserToOrderColumns = True
        Me.DgvApplications.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvApplications.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DgvApplications.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.DgvApplications.AutoGenerateColumns = False
        Me.DgvApplications.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvApplications.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.AppId, Me.AppName, Me.AppDescription, Me.AppPublisher, Me.AppCreatedDate, Me.AppModifiedDate, Me.AppAssigned, Me.InstalledDeviceCount, Me.InstalledUserCount, Me.FailedDeviceCount, Me.FailedUserCount, Me.PendingInstallDeviceCount, Me.PendingInstallUserCount, Me.NotApplicableDeviceCount, Me.NotApplicableUserCount, Me.NotInstalledDeviceCount, Me.NotInstalledUserCount, Me.Classification, Me.IsUpdate, Me.IsCustom, Me.AppNotes})
        Me.DgvApplications.DataSource = Me.BindingSource1
        Me.DgvApplications.Location = New System.Drawing.Point(12, 12)
        Me.DgvApplications.Name = "DgvApplications"
        Me.DgvApplications.RowHeadersVisible = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvApplications.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DgvApplications.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvApplications.Size = New System.Drawing.Size(1072, 386)
        Me.DgvApplications.TabIndex = 0
        Me.DgvApplications.TabStop = False
        '
        'AppId
        '
        Me.AppId.DataPropertyName = "AppId"
        Me.AppId.HeaderText = "Id"
        Me.AppId.Name = "AppId"
        Me.AppId.ReadOnly = True
        '
        'AppName
        '
        Me.AppName.DataPropertyName = "AppName"
        Me.AppName.HeaderText = "Name"
        Me.AppName.Name = "AppName"
        Me.AppName.ReadOnly = True
        '
        'AppDescription
        '
        Me.AppDescription.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.AppDescription.DataPropertyName = "AppDescription"
        Me.AppDescription.HeaderText = "Description"
        Me.AppDescription.Name = "AppDescription"
        Me.AppDescription.ReadOnly = True
        '
        'AppPublisher
        '
        Me.AppPublisher.DataPropertyName = "AppPublisher"
        Me.AppPublisher.HeaderText = "Publisher"
        Me.AppPublisher.Name = "AppPublisher"
        Me.AppPublisher.ReadOnly = True
        '
        'AppCreatedDate
        '
        Me.AppCreatedDate.DataPropertyName = "AppCreatedDate"
        Me.AppCreatedDate.HeaderText = "Created Date"
        Me.AppCreatedDate.Name = "AppCreatedDate"
        Me.AppCreatedDate.ReadOnly = True
        '
        'AppModifiedDate
        '
        Me.AppModifiedDate.DataPropertyName = "AppModifiedDate"
        Me.AppModifiedDate.HeaderText = "Modified Date"
        Me.AppModifiedDate.Name = "AppModifiedDate"
        Me.AppModifiedDate.ReadOnly = True
        '
        'AppAssigned
        '
        Me.AppAssigned.DataPropertyName = "AppAssigned"
        Me.AppAssigned.HeaderText = "Assigned"
        Me.AppAssigned.Name = "AppAssigned"
        Me.AppAssigned.ReadOnly = True
        Me.AppAssigned.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.AppAssigned.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        '
        'InstalledDeviceCount
        '
        Me.InstalledDeviceCount.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.InstalledDeviceCount.DataPropertyName = "InstalledDeviceCount"
        Me.InstalledDeviceCount.HeaderText = "Device Installs"
        Me.InstalledDeviceCount.Name = "InstalledDeviceCount"
        Me.InstalledDeviceCount.ReadOnly = True
        Me.InstalledDeviceCount.Width = 93
        '
        'InstalledUserCount
        '
        Me.InstalledUserCount.DataPropertyName = "InstalledUserCount"
        Me.InstalledUserCount.HeaderText = "User Installs"
        Me.InstalledUserCount.Name = "InstalledUserCount"
        Me.InstalledUserCount.ReadOnly = True
        '
        'FailedDeviceCount
        '
        Me.FailedDeviceCount.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.FailedDeviceCount.DataPropertyName = "FailedDeviceCount"
        Me.FailedDeviceCount.HeaderText = "Device Failed"
        Me.FailedDeviceCount.Name = "FailedDeviceCount"
        Me.FailedDeviceCount.ReadOnly = True
        Me.FailedDeviceCount.Visible = False
        '
        'FailedUserCount
        '
        Me.FailedUserCount.DataPropertyName = "FailedUserCount"
        Me.FailedUserCount.HeaderText = "User Failed"
        Me.FailedUserCount.Name = "FailedUserCount"
        Me.FailedUserCount.ReadOnly = True
        Me.FailedUserCount.Visible = False
        '
        'PendingInstallDeviceCount
        '
        Me.PendingInstallDeviceCount.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.PendingInstallDeviceCount.DataPropertyName = "PendingInstallDeviceCount"
        Me.PendingInstallDeviceCount.HeaderText = "Device Install Pending"
        Me.PendingInstallDeviceCount.Name = "PendingInstallDeviceCount"
        Me.PendingInstallDeviceCount.ReadOnly = True
        Me.PendingInstallDeviceCount.Width = 126
        '
        'PendingInstallUserCount
        '
        Me.PendingInstallUserCount.DataPropertyName = "PendingInstallUserCount"
        Me.PendingInstallUserCount.HeaderText = "User Install Pending"
        Me.PendingInstallUserCount.Name = "PendingInstallUserCount"
        Me.PendingInstallUserCount.ReadOnly = True
        Me.PendingInstallUserCount.Visible = False
        '
        'NotApplicableDeviceCount
        '
        Me.NotApplicableDeviceCount.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.NotApplicableDeviceCount.DataPropertyName = "NotApplicableDeviceCount"
        Me.NotApplicableDeviceCount.HeaderText = "Device Not Applicable"
        Me.NotApplicableDeviceCount.Name = "NotApplicableDeviceCount"
        Me.NotApplicableDeviceCount.ReadOnly = True
        Me.NotApplicableDeviceCount.Width = 126
        '
        'NotApplicableUserCount
        '
        Me.NotApplicableUserCount.DataPropertyName = "NotApplicableUserCount"
        Me.NotApplicableUserCount.HeaderText = "User Not Applicable"
        Me.NotApplicableUserCount.Name = "NotApplicableUserCount"
        Me.NotApplicableUserCount.ReadOnly = True
        Me.NotApplicableUserCount.Visible = False
        '
        'NotInstalledDeviceCount
        '
        Me.NotInstalledDeviceCount.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.NotInstalledDeviceCount.DataPropertyName = "NotInstalledDeviceCount"
        Me.NotInstalledDeviceCount.HeaderText = "Device Not Installed"
        Me.NotInstalledDeviceCount.Name = "NotInstalledDeviceCount"
        Me.NotInstalledDeviceCount.ReadOnly = True
        Me.NotInstalledDeviceCount.Visible = False
        '
        'NotInstalledUserCount
        '
        Me.NotInstalledUserCount.DataPropertyName = "NotInstalledUserCount"
        Me.NotInstalledUserCount.HeaderText = "User Not Installed"
        Me.NotInstalledUserCount.Name = "NotInstalledUserCount"
        Me.NotInstalledUserCount.ReadOnly = True
        Me.NotInstalledUserCount.Visible = False
        '
        'Classification
        '
        Me.Classification.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.Classification.DataPropertyName = "Classification"
        Me.Classification.HeaderText = "Classification"
        Me.Classification.Name = "Classification"
        Me.Classification.ReadOnly = True
        Me.Classification.Width = 93
        '
        'IsUpdate
        '
        Me.IsUpdate.DataPropertyName = "IsUpdate"
        Me.IsUpdate.HeaderText = "IsUpdate"
        Me.IsUpdate.Name = "IsUpdate"
        Me.IsUpdate.ReadOnly = True
        Me.IsUpdate.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.IsUpdate.Visible = False
        '
        'IsCustom
        '
        Me.IsCustom.DataPropertyName = "IsCustom"
        Me.IsCustom.HeaderText = "IsCustom"
        Me.IsCustom.Name = "IsCustom"
        Me.IsCustom.ReadOnly = True
        Me.IsCustom.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.IsCustom.Visible = False
        '
        'AppNotes
        '
        Me.AppNotes.DataPropertyName = "AppNotes"
        Me.AppNotes.HeaderText = "Notes"
        Me.AppNotes.Name = "AppNotes"
        Me.AppNotes.ReadOnly = True
        '
        'BindingSource1
        '
        Me.BindingSource1.DataSource = Me.DataSet1
        Me.BindingSource1.Position = 0
        '
        'DataSet1
        '
        Me.DataSet1.DataSetName = "NewDataSet"
        '
        'BtnSelectAll
        '
        Me.BtnSelectAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnSelectAll.Enabled = False
        Me.BtnSelectAll.Location = New System.Drawing.Point(72, 404)
        Me.BtnSelectAll.Name = "BtnSelectAll"
        Me.BtnSelectAll.Size = New System.Drawing.Size(75, 23)
        Me.BtnSelectAll.TabIndex = 1
        Me.BtnSelectAll.Text = "Select All"
        Me.BtnSelectAll.UseVisualStyleBackColor = True
        '
        'BtnSelectNone
        '
        Me.BtnSelectNone.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnSelectNone.Enabled = False
        Me.BtnSelectNone.Location = New System.Drawing.Point(153, 404)
        Me.BtnSelectNone.Name = "BtnSelectNone"
        Me.BtnSelectNone.Size = New System.Drawing.Size(75, 23)
        Me.BtnSelectNone.TabIndex = 2
        Me.BtnSelectNone.Text = "Select None"
        Me.BtnSelectNone.UseVisualStyleBackColor = True
        '
        'BtnQuery
        '
        Me.BtnQuery.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnQuery.Enabled = False
        Me.BtnQuery.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnQuery.Location = New System.Drawing.Point(352, 404)
        Me.BtnQuery.Name = "BtnQuery"
        Me.BtnQuery.Size = New System.Drawing.Size(75, 23)
        Me.BtnQuery.TabIndex = 4
        Me.BtnQuery.Text = "Query"
        Me.BtnQuery.UseVisualStyleBackColor = True
        '
        'BtnDeleteApps
        '
        Me.BtnDeleteApps.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnDeleteApps.Enabled = False
        Me.BtnDeleteApps.Location = New System.Drawing.Point(972, 404)
        Me.BtnDeleteApps.Name = "BtnDeleteApps"
        Me.BtnDeleteApps.Size = New System.Drawing.Size(112, 23)
        Me.BtnDeleteApps.TabIndex = 9
        Me.BtnDeleteApps.Text = "Delete applications"
        Me.BtnDeleteApps.UseVisualStyleBackColor = True
        '
        'BtnDeleteAssignments
        '
        Me.BtnDeleteAssignments.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnDeleteAssignments.Enabled = False
        Me.BtnDeleteAssignments.Location = New System.Drawing.Point(854, 404)
        Me.BtnDeleteAssignments.Name = "BtnDeleteAssignments"
        Me.BtnDeleteAssignments.Size = New System.Drawing.Size(112, 23)
        Me.BtnDeleteAssignments.TabIndex = 8
        Me.BtnDeleteAssignments.Text = "Delete assignments"
        Me.BtnDeleteAssignments.UseVisualStyleBackColor = True
        '
        'LblWaiting
        '
        Me.LblWaiting.AutoSize = True
        Me.LblWaiting.BackColor = System.Drawing.Color.LemonChiffon
        Me.LblWaiting.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblWaiting.Location = New System.Drawing.Point(438, 207)
        Me.LblWaiting.Name = "LblWaiting"
        Me.LblWaiting.Size = New System.Drawing.Size(171, 17)
        Me.LblWaiting.TabIndex = 1
        Me.LblWaiting.Text = "Connecting to the server…"
        Me.LblWaiting.Visible = False
        '
        'BtnShowCategories
        '
        Me.BtnShowCategories.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnShowCategories.Enabled = False
        Me.BtnShowCategories.Location = New System.Drawing.Point(234, 404)
        Me.BtnShowCategories.Name = "BtnShowCategories"
        Me.BtnShowCategories.Size = New System.Drawing.Size(112, 23)
        Me.BtnShowCategories.TabIndex = 3
        Me.BtnShowCategories.Text = "Show Categories"
        Me.BtnShowCategories.UseVisualStyleBackColor = True
        '
        'CtxMnuApplications
        '
        Me.CtxMnuApplications.Name = "CtxMnuApplications"
        Me.CtxMnuApplications.Size = New System.Drawing.Size(61, 4)
        '
        'CtxMnuApps
        '
        Me.CtxMnuApps.Name = "CtxMnuApps"
        Me.CtxMnuApps.Size = New System.Drawing.Size(61, 4)
        '
        'BtnExport
        '
        Me.BtnExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnExport.Enabled = False
        Me.BtnExport.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnExport.Location = New System.Drawing.Point(765, 404)
        Me.BtnExport.Name = "BtnExport"
        Me.BtnExport.Size = New System.Drawing.Size(83, 23)
        Me.BtnExport.TabIndex = 7
        Me.BtnExport.Text = "Export"
        Me.BtnExport.UseVisualStyleBackColor = True
        '
        'CmbBxSelectObjectType
        '
        Me.CmbBxSelectObjectType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmbBxSelectObjectType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbBxSelectObjectType.Enabled = False
        Me.CmbBxSelectObjectType.FormattingEnabled = True
        Me.CmbBxSelectObjectType.Items.AddRange(New Object() {"Show All", "Show All Applications", "Show All Applications Except VELVEREN Custom", "Show VELVEREN Custom Applications Only", "Show All Updates", "Show All" & Global.Microsoft.VisualBasic.ChrW(8239) & "Updates Except VELVEREN Custom", "Show VELVEREN Custom Updates Only"})
        Me.CmbBxSelectObjectType.Location = New System.Drawing.Point(599, 404)
        Me.CmbBxSelectObjectType.Name = "CmbBxSelectObjectType"
        Me.CmbBxSelectObjectType.Size = New System.Drawing.Size(160, 21)
        Me.CmbBxSelectObjectType.TabIndex = 6
        '
        'CmbBxSelectScope
        '
        Me.CmbBxSelectScope.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CmbBxSelectScope.AutoCompleteCustomSource.AddRange(New String() {"Published by RallaTix", "Published by All"})
        Me.CmbBxSelectScope.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbBxSelectScope.Enabled = False
        Me.CmbBxSelectScope.FormattingEnabled = True
        Me.CmbBxSelectScope.Items.AddRange(New Object() {"Published by RallaTix", "Published by All"})
        Me.CmbBxSelectScope.Location = New System.Drawing.Point(433, 404)
        Me.CmbBxSelectScope.Name = "CmbBxSelectScope"
        Me.CmbBxSelectScope.Size = New System.Drawing.Size(160, 21)
        Me.CmbBxSelectScope.TabIndex = 5
        '
        'LnkLblMoreInfo
        '
        Me.LnkLblMoreInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LnkLblMoreInfo.AutoSize = True
        Me.LnkLblMoreInfo.Location = New System.Drawing.Point(9, 409)
        Me.LnkLblMoreInfo.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.LnkLblMoreInfo.Name = "LnkLblMoreInfo"
        Me.LnkLblMoreInfo.Size = New System.Drawing.Size(58, 13)
        Me.LnkLblMoreInfo.TabIndex = 10
        Me.LnkLblMoreInfo.TabStop = True
        Me.LnkLblMoreInfo.Text = "(More Info)"
        '
        'FrmAppManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1096, 439)
        Me.Controls.Add(Me.LnkLblMoreInfo)
        Me.Controls.Add(Me.CmbBxSelectScope)
        Me.Controls.Add(Me.CmbBxSelectObjectType)
        Me.Controls.Add(Me.BtnShowCategories)
        Me.Controls.Add(Me.LblWaiting)
        Me.Controls.Add(Me.BtnDeleteAssignments)
        Me.Controls.Add(Me.BtnDeleteApps)
        Me.Controls.Add(Me.BtnSelectNone)
        Me.Controls.Add(Me.BtnSelectAll)
        Me.Controls.Add(Me.BtnExport)
        Me.Controls.Add(Me.BtnQuery)
        Me.Controls.Add(Me.DgvApplications)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(1112, 325)
        Me.Name = "FrmAppManager"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Intune Application Manager"
        CType(Me.DgvApplications, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private WithEvents DgvApplications As DataGridView
    Private WithEvents BtnSelectAll As Button
    Private WithEvents BtnSelectNone As Button
    Private WithEvents BtnQuery As Button
    Private WithEvents BtnDeleteApps As Button
    Private WithEvents BtnDeleteAssignments As Button
    Friend WithEvents LblWaiting As Label
    Friend WithEvents BtnShowCategories As Button
    Friend WithEvents CtxMnuApplications As ContextMenuStrip
    Friend WithEvents CtxMnuApps As ContextMenuStrip
    Private WithEvents BtnExport As Button
    Friend WithEvents CmbBxSelectObjectType As ComboBox
    Friend WithEvents CmbBxSelectScope As ComboBox
    Friend WithEvents BindingSource1 As BindingSource
    Friend WithEvents DataSet1 As DataSet
    Friend WithEvents LnkLblMoreInfo As LinkLabel
    Friend WithEvents AppId As DataGridViewTextBoxColumn
    Friend WithEvents AppName As DataGridViewTextBoxColumn
    Friend WithEvents AppDescription As DataGridViewTextBoxColumn
    Friend WithEvents AppPublisher As DataGridViewTextBoxColumn
    Friend WithEvents AppCreatedDate As DataGridViewTextBoxColumn
    Friend WithEvents AppModifiedDate As DataGridViewTextBoxColumn
    Friend WithEvents AppAssigned As DataGridViewCheckBoxColumn
    Friend WithEvents InstalledDeviceCount As DataGridViewTextBoxColumn
    Friend WithEvents InstalledUserCount As DataGridViewTextBoxColumn
    Friend WithEvents FailedDeviceCount As DataGridViewTextBoxColumn
    Friend WithEvents FailedUserCount As DataGridViewTextBoxColumn
    Friend WithEvents PendingInstallDeviceCount As DataGridViewTextBoxColumn
    Friend WithEvents PendingInstallUserCount As DataGridViewTextBoxColumn
    Friend WithEvents NotApplicableDeviceCount As DataGridViewTextBoxColumn
    Friend WithEvents NotApplicableUserCount As DataGridViewTextBoxColumn
    Friend WithEvents NotInstalledDeviceCount As DataGridViewTextBoxColumn
    Friend WithEvents NotInstalledUserCount As DataGridViewTextBoxColumn
    Friend WithEvents Classification As DataGridViewTextBoxColumn
    Friend WithEvents IsUpdate As DataGridViewCheckBoxColumn
    Friend WithEvents IsCustom As DataGridViewCheckBoxColumn
    Friend WithEvents AppNotes As DataGridViewTextBoxColumn
End Class
End Namespace
