Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmBaseInstallOptions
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
        Me.components = New System.ComponentModel.Container()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.txtBxPackageSourceFolder = New System.Windows.Forms.TextBox()
        Me.chkBxDistributeToAllDPs = New System.Windows.Forms.CheckBox()
        Me.btnSelectDPGroups = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.dgvDpGroups = New System.Windows.Forms.DataGridView()
        Me.GroupName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ChkBxAllowAppTaskSequence = New System.Windows.Forms.CheckBox()
        Me.ChkBxRemoveVersionFromName = New System.Windows.Forms.CheckBox()
        Me.ChkBxSignDetectionScripts = New System.Windows.Forms.CheckBox()
        Me.grpBxAppOptions = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel5 = New System.Windows.Forms.TableLayoutPanel()
        Me.ChkBxAllowDPFromSiteDefaultBoundary = New System.Windows.Forms.CheckBox()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.ChkBxMoveApplications = New System.Windows.Forms.CheckBox()
        Me.LnkLblConsoleFolder = New System.Windows.Forms.LinkLabel()
        Me.grpBxNewAppUpdateOptions = New System.Windows.Forms.GroupBox()
        Me.link_AppUpdateMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.FlowLayoutPanel3 = New System.Windows.Forms.FlowLayoutPanel()
        Me.rdobtn_UpdateApp = New System.Windows.Forms.RadioButton()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.ChkBxDelayAppUpgrade = New System.Windows.Forms.CheckBox()
        Me.NupDelayUpgradeApp = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.rdobtn_CreateApp = New System.Windows.Forms.RadioButton()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.ChkBxEnableAppRetention = New System.Windows.Forms.CheckBox()
        Me.NumRetainCMApps = New System.Windows.Forms.NumericUpDown()
        Me.LblRetainCMApps = New System.Windows.Forms.Label()
        Me.ChkBxClearAdminCategories = New System.Windows.Forms.CheckBox()
        Me.ChkBxDeleteAppDeployments = New System.Windows.Forms.CheckBox()
        Me.link_ApplicationOptionsMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.grpBxContentDistOptions = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.grpBxConnectionOptions = New System.Windows.Forms.GroupBox()
        Me.tblPnlConnection = New System.Windows.Forms.TableLayoutPanel()
        Me.BtnSmsProviderInfo = New System.Windows.Forms.Button()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.link_SMSConnectionMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.ToolTipConsoleFolder = New System.Windows.Forms.ToolTip(Me.components)
        Me.TblPnlForm = New System.Windows.Forms.TableLayoutPanel()
        Me.scrollablePanel = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.TblPnlButtonBar = New System.Windows.Forms.TableLayoutPanel()
        Me.BtnSccmAppManager = New System.Windows.Forms.Button()
        Me.btnOkBaseInstallOptions = New System.Windows.Forms.Button()
        Me.btnCancelBaseInstallOptions = New System.Windows.Forms.Button()
        CType(Me.dgvDpGroups, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpBxAppOptions.SuspendLayout()
        Me.TableLayoutPanel5.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.grpBxNewAppUpdateOptions.SuspendLayout()
        Me.FlowLayoutPanel3.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        CType(Me.NupDelayUpgradeApp, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel2.SuspendLayout()
        CType(Me.NumRetainCMApps, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpBxContentDistOptions.SuspendLayout()
        Me.TableLayoutPanel4.SuspendLayout()
        Me.grpBxConnectionOptions.SuspendLayout()
        Me.tblPnlConnection.SuspendLayout()
        Me.TblPnlForm.SuspendLayout()
        Me.scrollablePanel.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.TblPnlButtonBar.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label25
        '
        Me.Label25.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label25.AutoSize = True
        Me.Label25.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label25.Location = New System.Drawing.Point(4, 47)
        Me.Label25.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(110, 18)
        Me.Label25.TabIndex = 2
        Me.Label25.Text = "Source Folder: "
        '
        'txtBxPackageSourceFolder
        '
        Me.txtBxPackageSourceFolder.AccessibleName = "Configuration Manager Application Source Path"
        Me.txtBxPackageSourceFolder.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtBxPackageSourceFolder.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories
        Me.txtBxPackageSourceFolder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtBxPackageSourceFolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.txtBxPackageSourceFolder.Location = New System.Drawing.Point(122, 42)
        Me.txtBxPackageSourceFolder.Margin = New System.Windows.Forms.Padding(4, 6, 4, 4)
        Me.txtBxPackageSourceFolder.Name = "txtBxPackageSourceFolder"
        Me.txtBxPackageSourceFolder.Size = New System.Drawing.Size(501, 24)
        Me.txtBxPackageSourceFolder.TabIndex = 3
        '
        'chkBxDistributeToAllDPs
        '
        Me.chkBxDistributeToAllDPs.AutoSize = True
        Me.chkBxDistributeToAllDPs.Checked = True
        Me.chkBxDistributeToAllDPs.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkBxDistributeToAllDPs.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.chkBxDistributeToAllDPs.Location = New System.Drawing.Point(4, 4)
        Me.chkBxDistributeToAllDPs.Margin = New System.Windows.Forms.Padding(4)
        Me.chkBxDistributeToAllDPs.Name = "chkBxDistributeToAllDPs"
        Me.chkBxDistributeToAllDPs.Size = New System.Drawing.Size(462, 22)
        Me.chkBxDistributeToAllDPs.TabIndex = 0
        Me.chkBxDistributeToAllDPs.Text = "&Automatically distribute content for any newly created applications."
        Me.chkBxDistributeToAllDPs.UseVisualStyleBackColor = True
        '
        'btnSelectDPGroups
        '
        Me.btnSelectDPGroups.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSelectDPGroups.Location = New System.Drawing.Point(556, 4)
        Me.btnSelectDPGroups.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSelectDPGroups.Name = "btnSelectDPGroups"
        Me.TableLayoutPanel4.SetRowSpan(Me.btnSelectDPGroups, 2)
        Me.btnSelectDPGroups.Size = New System.Drawing.Size(175, 48)
        Me.btnSelectDPGroups.TabIndex = 1
        Me.btnSelectDPGroups.Text = "&Manage Distribution Point Group(s)"
        Me.btnSelectDPGroups.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(4, 30)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(544, 48)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "By default, we distribute content to every distribute point individually. If you " &
    "prefer to use a distribution point group(s), please add at least one group."
        '
        'dgvDpGroups
        '
        Me.dgvDpGroups.AllowUserToAddRows = False
        Me.dgvDpGroups.AllowUserToDeleteRows = False
        Me.dgvDpGroups.AllowUserToResizeRows = False
        Me.dgvDpGroups.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvDpGroups.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.GroupName, Me.GroupId})
        Me.TableLayoutPanel4.SetColumnSpan(Me.dgvDpGroups, 2)
        Me.dgvDpGroups.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvDpGroups.Location = New System.Drawing.Point(4, 82)
        Me.dgvDpGroups.Margin = New System.Windows.Forms.Padding(4)
        Me.dgvDpGroups.MaximumSize = New System.Drawing.Size(728, 176)
        Me.dgvDpGroups.MinimumSize = New System.Drawing.Size(0, 176)
        Me.dgvDpGroups.MultiSelect = False
        Me.dgvDpGroups.Name = "dgvDpGroups"
        Me.dgvDpGroups.ReadOnly = True
        Me.dgvDpGroups.RowHeadersVisible = False
        Me.dgvDpGroups.RowHeadersWidth = 51
        Me.dgvDpGroups.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvDpGroups.Size = New System.Drawing.Size(727, 176)
        Me.dgvDpGroups.TabIndex = 3
        '
        'GroupName
        '
        Me.GroupName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.GroupName.FillWeight = 25.0!
        Me.GroupName.HeaderText = "Name"
        Me.GroupName.MinimumWidth = 6
        Me.GroupName.Name = "GroupName"
        Me.GroupName.ReadOnly = True
        '
        'GroupId
        '
        Me.GroupId.HeaderText = "Id"
        Me.GroupId.MinimumWidth = 6
        Me.GroupId.Name = "GroupId"
        Me.GroupId.ReadOnly = True
        Me.GroupId.Visible = False
        Me.GroupId.Width = 125
        '
        'ChkBxAllowAppTaskSequence
        '
        Me.ChkBxAllowAppTaskSequence.AutoSize = True
        Me.ChkBxAllowAppTaskSequence.Checked = True
        Me.ChkBxAllowAppTaskSequence.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkBxAllowAppTaskSequence.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxAllowAppTaskSequence.Location = New System.Drawing.Point(4, 4)
        Me.ChkBxAllowAppTaskSequence.Margin = New System.Windows.Forms.Padding(4)
        Me.ChkBxAllowAppTaskSequence.Name = "ChkBxAllowAppTaskSequence"
        Me.ChkBxAllowAppTaskSequence.Size = New System.Drawing.Size(544, 21)
        Me.ChkBxAllowAppTaskSequence.TabIndex = 1
        Me.ChkBxAllowAppTaskSequence.Text = "Allow applications to be installed from the Install Application &task sequence ac" &
    "tion."
        Me.ChkBxAllowAppTaskSequence.UseVisualStyleBackColor = True
        '
        'ChkBxRemoveVersionFromName
        '
        Me.ChkBxRemoveVersionFromName.AutoSize = True
        Me.ChkBxRemoveVersionFromName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxRemoveVersionFromName.Location = New System.Drawing.Point(4, 91)
        Me.ChkBxRemoveVersionFromName.Margin = New System.Windows.Forms.Padding(4)
        Me.ChkBxRemoveVersionFromName.Name = "ChkBxRemoveVersionFromName"
        Me.ChkBxRemoveVersionFromName.Size = New System.Drawing.Size(696, 21)
        Me.ChkBxRemoveVersionFromName.TabIndex = 4
        Me.ChkBxRemoveVersionFromName.Text = "Do not include the &version in the application name, so the application name does" &
    "n't change after updates."
        Me.ChkBxRemoveVersionFromName.UseVisualStyleBackColor = True
        '
        'ChkBxSignDetectionScripts
        '
        Me.ChkBxSignDetectionScripts.AutoSize = True
        Me.ChkBxSignDetectionScripts.Checked = True
        Me.ChkBxSignDetectionScripts.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkBxSignDetectionScripts.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxSignDetectionScripts.Location = New System.Drawing.Point(4, 62)
        Me.ChkBxSignDetectionScripts.Margin = New System.Windows.Forms.Padding(4)
        Me.ChkBxSignDetectionScripts.Name = "ChkBxSignDetectionScripts"
        Me.ChkBxSignDetectionScripts.Size = New System.Drawing.Size(572, 21)
        Me.ChkBxSignDetectionScripts.TabIndex = 3
        Me.ChkBxSignDetectionScripts.Text = "Code-sign the &PowerShell detection method script using the WSUS Signing Certific" &
    "ate."
        Me.ChkBxSignDetectionScripts.UseVisualStyleBackColor = True
        '
        'grpBxAppOptions
        '
        Me.grpBxAppOptions.Controls.Add(Me.TableLayoutPanel5)
        Me.grpBxAppOptions.Controls.Add(Me.link_ApplicationOptionsMoreInfo)
        Me.grpBxAppOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpBxAppOptions.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpBxAppOptions.Location = New System.Drawing.Point(7, 115)
        Me.grpBxAppOptions.Margin = New System.Windows.Forms.Padding(7, 6, 7, 6)
        Me.grpBxAppOptions.Name = "grpBxAppOptions"
        Me.grpBxAppOptions.Padding = New System.Windows.Forms.Padding(4)
        Me.grpBxAppOptions.Size = New System.Drawing.Size(743, 390)
        Me.grpBxAppOptions.TabIndex = 1
        Me.grpBxAppOptions.TabStop = False
        Me.grpBxAppOptions.Text = "Application Creation Options "
        '
        'TableLayoutPanel5
        '
        Me.TableLayoutPanel5.ColumnCount = 1
        Me.TableLayoutPanel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel5.Controls.Add(Me.ChkBxAllowAppTaskSequence, 0, 0)
        Me.TableLayoutPanel5.Controls.Add(Me.ChkBxAllowDPFromSiteDefaultBoundary, 0, 1)
        Me.TableLayoutPanel5.Controls.Add(Me.ChkBxSignDetectionScripts, 0, 2)
        Me.TableLayoutPanel5.Controls.Add(Me.ChkBxRemoveVersionFromName, 0, 3)
        Me.TableLayoutPanel5.Controls.Add(Me.FlowLayoutPanel1, 0, 4)
        Me.TableLayoutPanel5.Controls.Add(Me.grpBxNewAppUpdateOptions, 0, 6)
        Me.TableLayoutPanel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel5.Location = New System.Drawing.Point(4, 20)
        Me.TableLayoutPanel5.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel5.Name = "TableLayoutPanel5"
        Me.TableLayoutPanel5.RowCount = 7
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.Size = New System.Drawing.Size(735, 366)
        Me.TableLayoutPanel5.TabIndex = 12
        '
        'ChkBxAllowDPFromSiteDefaultBoundary
        '
        Me.ChkBxAllowDPFromSiteDefaultBoundary.AutoSize = True
        Me.ChkBxAllowDPFromSiteDefaultBoundary.Checked = True
        Me.ChkBxAllowDPFromSiteDefaultBoundary.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkBxAllowDPFromSiteDefaultBoundary.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxAllowDPFromSiteDefaultBoundary.Location = New System.Drawing.Point(4, 33)
        Me.ChkBxAllowDPFromSiteDefaultBoundary.Margin = New System.Windows.Forms.Padding(4)
        Me.ChkBxAllowDPFromSiteDefaultBoundary.Name = "ChkBxAllowDPFromSiteDefaultBoundary"
        Me.ChkBxAllowDPFromSiteDefaultBoundary.Size = New System.Drawing.Size(512, 21)
        Me.ChkBxAllowDPFromSiteDefaultBoundary.TabIndex = 2
        Me.ChkBxAllowDPFromSiteDefaultBoundary.Text = "Allow clients to use distribution points from the site's default &boundary group."
        Me.ChkBxAllowDPFromSiteDefaultBoundary.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.AutoSize = True
        Me.FlowLayoutPanel1.Controls.Add(Me.ChkBxMoveApplications)
        Me.FlowLayoutPanel1.Controls.Add(Me.LnkLblConsoleFolder)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 116)
        Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(735, 29)
        Me.FlowLayoutPanel1.TabIndex = 5
        Me.FlowLayoutPanel1.WrapContents = False
        '
        'ChkBxMoveApplications
        '
        Me.ChkBxMoveApplications.AutoSize = True
        Me.ChkBxMoveApplications.Enabled = False
        Me.ChkBxMoveApplications.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxMoveApplications.Location = New System.Drawing.Point(4, 4)
        Me.ChkBxMoveApplications.Margin = New System.Windows.Forms.Padding(4, 4, 0, 4)
        Me.ChkBxMoveApplications.Name = "ChkBxMoveApplications"
        Me.ChkBxMoveApplications.Size = New System.Drawing.Size(536, 21)
        Me.ChkBxMoveApplications.TabIndex = 5
        Me.ChkBxMoveApplications.Text = "&Move applications to the following folder in the applications node of the conso" &
    "le: "
        Me.ChkBxMoveApplications.UseVisualStyleBackColor = True
        '
        'LnkLblConsoleFolder
        '
        Me.LnkLblConsoleFolder.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LnkLblConsoleFolder.Enabled = False
        Me.LnkLblConsoleFolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblConsoleFolder.Location = New System.Drawing.Point(540, 3)
        Me.LnkLblConsoleFolder.Margin = New System.Windows.Forms.Padding(0, 0, 4, 0)
        Me.LnkLblConsoleFolder.Name = "LnkLblConsoleFolder"
        Me.LnkLblConsoleFolder.Size = New System.Drawing.Size(197, 23)
        Me.LnkLblConsoleFolder.TabIndex = 6
        Me.LnkLblConsoleFolder.TabStop = True
        Me.LnkLblConsoleFolder.Text = "Browse &folders"
        '
        'grpBxNewAppUpdateOptions
        '
        Me.grpBxNewAppUpdateOptions.AutoSize = True
        Me.grpBxNewAppUpdateOptions.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.grpBxNewAppUpdateOptions.Controls.Add(Me.link_AppUpdateMoreInfo)
        Me.grpBxNewAppUpdateOptions.Controls.Add(Me.FlowLayoutPanel3)
        Me.grpBxNewAppUpdateOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpBxNewAppUpdateOptions.Location = New System.Drawing.Point(7, 151)
        Me.grpBxNewAppUpdateOptions.Margin = New System.Windows.Forms.Padding(7, 6, 7, 6)
        Me.grpBxNewAppUpdateOptions.Name = "grpBxNewAppUpdateOptions"
        Me.grpBxNewAppUpdateOptions.Padding = New System.Windows.Forms.Padding(4, 9, 4, 4)
        Me.grpBxNewAppUpdateOptions.Size = New System.Drawing.Size(721, 209)
        Me.grpBxNewAppUpdateOptions.TabIndex = 10
        Me.grpBxNewAppUpdateOptions.TabStop = False
        Me.grpBxNewAppUpdateOptions.Text = "When a New Application Update is Available"
        '
        'link_AppUpdateMoreInfo
        '
        Me.link_AppUpdateMoreInfo.AutoSize = True
        Me.link_AppUpdateMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.link_AppUpdateMoreInfo.Location = New System.Drawing.Point(357, 2)
        Me.link_AppUpdateMoreInfo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.link_AppUpdateMoreInfo.Name = "link_AppUpdateMoreInfo"
        Me.link_AppUpdateMoreInfo.Size = New System.Drawing.Size(81, 18)
        Me.link_AppUpdateMoreInfo.TabIndex = 11
        Me.link_AppUpdateMoreInfo.TabStop = True
        Me.link_AppUpdateMoreInfo.Text = "(More Info)"
        '
        'FlowLayoutPanel3
        '
        Me.FlowLayoutPanel3.AutoSize = True
        Me.FlowLayoutPanel3.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FlowLayoutPanel3.Controls.Add(Me.rdobtn_UpdateApp)
        Me.FlowLayoutPanel3.Controls.Add(Me.FlowLayoutPanel2)
        Me.FlowLayoutPanel3.Controls.Add(Me.rdobtn_CreateApp)
        Me.FlowLayoutPanel3.Controls.Add(Me.TableLayoutPanel2)
        Me.FlowLayoutPanel3.Controls.Add(Me.ChkBxClearAdminCategories)
        Me.FlowLayoutPanel3.Controls.Add(Me.ChkBxDeleteAppDeployments)
        Me.FlowLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel3.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FlowLayoutPanel3.Location = New System.Drawing.Point(4, 25)
        Me.FlowLayoutPanel3.Margin = New System.Windows.Forms.Padding(4)
        Me.FlowLayoutPanel3.Name = "FlowLayoutPanel3"
        Me.FlowLayoutPanel3.Size = New System.Drawing.Size(713, 180)
        Me.FlowLayoutPanel3.TabIndex = 10
        Me.FlowLayoutPanel3.WrapContents = False
        '
        'rdobtn_UpdateApp
        '
        Me.rdobtn_UpdateApp.AutoSize = True
        Me.rdobtn_UpdateApp.Checked = True
        Me.rdobtn_UpdateApp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rdobtn_UpdateApp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdobtn_UpdateApp.Location = New System.Drawing.Point(4, 4)
        Me.rdobtn_UpdateApp.Margin = New System.Windows.Forms.Padding(4)
        Me.rdobtn_UpdateApp.Name = "rdobtn_UpdateApp"
        Me.rdobtn_UpdateApp.Size = New System.Drawing.Size(671, 21)
        Me.rdobtn_UpdateApp.TabIndex = 0
        Me.rdobtn_UpdateApp.TabStop = True
        Me.rdobtn_UpdateApp.Text = "&Update existing application's metadata, deployment type, detection method, and " &
    "content files (Default)"
        Me.rdobtn_UpdateApp.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.AutoSize = True
        Me.FlowLayoutPanel2.Controls.Add(Me.ChkBxDelayAppUpgrade)
        Me.FlowLayoutPanel2.Controls.Add(Me.NupDelayUpgradeApp)
        Me.FlowLayoutPanel2.Controls.Add(Me.Label4)
        Me.FlowLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel2.Location = New System.Drawing.Point(27, 29)
        Me.FlowLayoutPanel2.Margin = New System.Windows.Forms.Padding(27, 0, 0, 0)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.FlowLayoutPanel2.Size = New System.Drawing.Size(652, 31)
        Me.FlowLayoutPanel2.TabIndex = 6
        Me.FlowLayoutPanel2.WrapContents = False
        '
        'ChkBxDelayAppUpgrade
        '
        Me.ChkBxDelayAppUpgrade.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.ChkBxDelayAppUpgrade.AutoSize = True
        Me.ChkBxDelayAppUpgrade.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxDelayAppUpgrade.Location = New System.Drawing.Point(4, 5)
        Me.ChkBxDelayAppUpgrade.Margin = New System.Windows.Forms.Padding(4, 4, 0, 4)
        Me.ChkBxDelayAppUpgrade.Name = "ChkBxDelayAppUpgrade"
        Me.ChkBxDelayAppUpgrade.Size = New System.Drawing.Size(292, 21)
        Me.ChkBxDelayAppUpgrade.TabIndex = 1
        Me.ChkBxDelayAppUpgrade.Text = "&Delay the in-place application upgrade by"
        Me.ChkBxDelayAppUpgrade.UseVisualStyleBackColor = True
        '
        'NupDelayUpgradeApp
        '
        Me.NupDelayUpgradeApp.AccessibleName = "Number of days to delay by"
        Me.NupDelayUpgradeApp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.NupDelayUpgradeApp.Location = New System.Drawing.Point(296, 4)
        Me.NupDelayUpgradeApp.Margin = New System.Windows.Forms.Padding(0, 4, 0, 4)
        Me.NupDelayUpgradeApp.Maximum = New Decimal(New Integer() {32, 0, 0, 0})
        Me.NupDelayUpgradeApp.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NupDelayUpgradeApp.Name = "NupDelayUpgradeApp"
        Me.NupDelayUpgradeApp.Size = New System.Drawing.Size(55, 23)
        Me.NupDelayUpgradeApp.TabIndex = 2
        Me.NupDelayUpgradeApp.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label4.Location = New System.Drawing.Point(351, 7)
        Me.Label4.Margin = New System.Windows.Forms.Padding(0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(42, 17)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "days."
        '
        'rdobtn_CreateApp
        '
        Me.rdobtn_CreateApp.AutoSize = True
        Me.rdobtn_CreateApp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rdobtn_CreateApp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdobtn_CreateApp.Location = New System.Drawing.Point(4, 64)
        Me.rdobtn_CreateApp.Margin = New System.Windows.Forms.Padding(4)
        Me.rdobtn_CreateApp.Name = "rdobtn_CreateApp"
        Me.rdobtn_CreateApp.Size = New System.Drawing.Size(671, 21)
        Me.rdobtn_CreateApp.TabIndex = 3
        Me.rdobtn_CreateApp.Text = "&Create a new application without modifying any previous applications"
        Me.rdobtn_CreateApp.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.AutoSize = True
        Me.TableLayoutPanel2.ColumnCount = 3
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.Controls.Add(Me.ChkBxEnableAppRetention, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.NumRetainCMApps, 1, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.LblRetainCMApps, 2, 0)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 89)
        Me.TableLayoutPanel2.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 31.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(679, 31)
        Me.TableLayoutPanel2.TabIndex = 4
        '
        'ChkBxEnableAppRetention
        '
        Me.ChkBxEnableAppRetention.AccessibleName = "Retain up to X number of previously created applications"
        Me.ChkBxEnableAppRetention.AutoSize = True
        Me.ChkBxEnableAppRetention.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChkBxEnableAppRetention.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxEnableAppRetention.Location = New System.Drawing.Point(4, 4)
        Me.ChkBxEnableAppRetention.Margin = New System.Windows.Forms.Padding(4, 4, 0, 4)
        Me.ChkBxEnableAppRetention.Name = "ChkBxEnableAppRetention"
        Me.ChkBxEnableAppRetention.Size = New System.Drawing.Size(111, 23)
        Me.ChkBxEnableAppRetention.TabIndex = 0
        Me.ChkBxEnableAppRetention.Text = "&Retain up to "
        Me.ChkBxEnableAppRetention.UseVisualStyleBackColor = True
        '
        'NumRetainCMApps
        '
        Me.NumRetainCMApps.AccessibleName = "Number of applications to retain"
        Me.NumRetainCMApps.Dock = System.Windows.Forms.DockStyle.Fill
        Me.NumRetainCMApps.Enabled = False
        Me.NumRetainCMApps.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.NumRetainCMApps.Location = New System.Drawing.Point(115, 4)
        Me.NumRetainCMApps.Margin = New System.Windows.Forms.Padding(0, 4, 0, 4)
        Me.NumRetainCMApps.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.NumRetainCMApps.Name = "NumRetainCMApps"
        Me.NumRetainCMApps.Size = New System.Drawing.Size(49, 23)
        Me.NumRetainCMApps.TabIndex = 1
        '
        'LblRetainCMApps
        '
        Me.LblRetainCMApps.AutoSize = True
        Me.LblRetainCMApps.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblRetainCMApps.Enabled = False
        Me.LblRetainCMApps.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblRetainCMApps.Location = New System.Drawing.Point(168, 4)
        Me.LblRetainCMApps.Margin = New System.Windows.Forms.Padding(4)
        Me.LblRetainCMApps.Name = "LblRetainCMApps"
        Me.LblRetainCMApps.Size = New System.Drawing.Size(507, 23)
        Me.LblRetainCMApps.TabIndex = 7
        Me.LblRetainCMApps.Text = "previously created applications."
        '
        'ChkBxClearAdminCategories
        '
        Me.ChkBxClearAdminCategories.AutoSize = True
        Me.ChkBxClearAdminCategories.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChkBxClearAdminCategories.Enabled = False
        Me.ChkBxClearAdminCategories.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxClearAdminCategories.Location = New System.Drawing.Point(4, 124)
        Me.ChkBxClearAdminCategories.Margin = New System.Windows.Forms.Padding(4)
        Me.ChkBxClearAdminCategories.Name = "ChkBxClearAdminCategories"
        Me.ChkBxClearAdminCategories.Size = New System.Drawing.Size(671, 21)
        Me.ChkBxClearAdminCategories.TabIndex = 5
        Me.ChkBxClearAdminCategories.Text = "R&emove administrative categories from retained applications"
        Me.ChkBxClearAdminCategories.UseVisualStyleBackColor = True
        '
        'ChkBxDeleteAppDeployments
        '
        Me.ChkBxDeleteAppDeployments.AutoSize = True
        Me.ChkBxDeleteAppDeployments.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChkBxDeleteAppDeployments.Enabled = False
        Me.ChkBxDeleteAppDeployments.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxDeleteAppDeployments.Location = New System.Drawing.Point(4, 153)
        Me.ChkBxDeleteAppDeployments.Margin = New System.Windows.Forms.Padding(4)
        Me.ChkBxDeleteAppDeployments.Name = "ChkBxDeleteAppDeployments"
        Me.ChkBxDeleteAppDeployments.Size = New System.Drawing.Size(671, 21)
        Me.ChkBxDeleteAppDeployments.TabIndex = 6
        Me.ChkBxDeleteAppDeployments.Text = "De&lete applications even if they have a deployment"
        Me.ChkBxDeleteAppDeployments.UseVisualStyleBackColor = True
        '
        'link_ApplicationOptionsMoreInfo
        '
        Me.link_ApplicationOptionsMoreInfo.AutoSize = True
        Me.link_ApplicationOptionsMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.link_ApplicationOptionsMoreInfo.Location = New System.Drawing.Point(229, -2)
        Me.link_ApplicationOptionsMoreInfo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.link_ApplicationOptionsMoreInfo.Name = "link_ApplicationOptionsMoreInfo"
        Me.link_ApplicationOptionsMoreInfo.Size = New System.Drawing.Size(81, 18)
        Me.link_ApplicationOptionsMoreInfo.TabIndex = 0
        Me.link_ApplicationOptionsMoreInfo.TabStop = True
        Me.link_ApplicationOptionsMoreInfo.Text = "(More Info)"
        '
        'grpBxContentDistOptions
        '
        Me.grpBxContentDistOptions.Controls.Add(Me.TableLayoutPanel4)
        Me.grpBxContentDistOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpBxContentDistOptions.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpBxContentDistOptions.Location = New System.Drawing.Point(7, 517)
        Me.grpBxContentDistOptions.Margin = New System.Windows.Forms.Padding(7, 6, 7, 6)
        Me.grpBxContentDistOptions.Name = "grpBxContentDistOptions"
        Me.grpBxContentDistOptions.Padding = New System.Windows.Forms.Padding(4)
        Me.grpBxContentDistOptions.Size = New System.Drawing.Size(743, 286)
        Me.grpBxContentDistOptions.TabIndex = 2
        Me.grpBxContentDistOptions.TabStop = False
        Me.grpBxContentDistOptions.Text = "Content Distribution Options "
        '
        'TableLayoutPanel4
        '
        Me.TableLayoutPanel4.ColumnCount = 2
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel4.Controls.Add(Me.chkBxDistributeToAllDPs, 0, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.btnSelectDPGroups, 1, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.Label3, 0, 1)
        Me.TableLayoutPanel4.Controls.Add(Me.dgvDpGroups, 0, 2)
        Me.TableLayoutPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel4.Location = New System.Drawing.Point(4, 20)
        Me.TableLayoutPanel4.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel4.Name = "TableLayoutPanel4"
        Me.TableLayoutPanel4.RowCount = 3
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel4.Size = New System.Drawing.Size(735, 262)
        Me.TableLayoutPanel4.TabIndex = 4
        '
        'grpBxConnectionOptions
        '
        Me.grpBxConnectionOptions.Controls.Add(Me.tblPnlConnection)
        Me.grpBxConnectionOptions.Controls.Add(Me.link_SMSConnectionMoreInfo)
        Me.grpBxConnectionOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpBxConnectionOptions.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpBxConnectionOptions.Location = New System.Drawing.Point(7, 6)
        Me.grpBxConnectionOptions.Margin = New System.Windows.Forms.Padding(7, 6, 7, 6)
        Me.grpBxConnectionOptions.Name = "grpBxConnectionOptions"
        Me.grpBxConnectionOptions.Padding = New System.Windows.Forms.Padding(4)
        Me.grpBxConnectionOptions.Size = New System.Drawing.Size(743, 97)
        Me.grpBxConnectionOptions.TabIndex = 0
        Me.grpBxConnectionOptions.TabStop = False
        Me.grpBxConnectionOptions.Text = "Connection and Source Options "
        '
        'tblPnlConnection
        '
        Me.tblPnlConnection.AutoSize = True
        Me.tblPnlConnection.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tblPnlConnection.ColumnCount = 3
        Me.tblPnlConnection.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblPnlConnection.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblPnlConnection.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblPnlConnection.Controls.Add(Me.BtnSmsProviderInfo, 0, 0)
        Me.tblPnlConnection.Controls.Add(Me.Label25, 0, 1)
        Me.tblPnlConnection.Controls.Add(Me.txtBxPackageSourceFolder, 1, 1)
        Me.tblPnlConnection.Controls.Add(Me.btnBrowse, 2, 1)
        Me.tblPnlConnection.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblPnlConnection.Location = New System.Drawing.Point(4, 20)
        Me.tblPnlConnection.Margin = New System.Windows.Forms.Padding(4)
        Me.tblPnlConnection.Name = "tblPnlConnection"
        Me.tblPnlConnection.RowCount = 2
        Me.tblPnlConnection.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblPnlConnection.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblPnlConnection.Size = New System.Drawing.Size(735, 73)
        Me.tblPnlConnection.TabIndex = 5
        '
        'BtnSmsProviderInfo
        '
        Me.tblPnlConnection.SetColumnSpan(Me.BtnSmsProviderInfo, 3)
        Me.BtnSmsProviderInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnSmsProviderInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnSmsProviderInfo.Location = New System.Drawing.Point(4, 4)
        Me.BtnSmsProviderInfo.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnSmsProviderInfo.Name = "BtnSmsProviderInfo"
        Me.BtnSmsProviderInfo.Size = New System.Drawing.Size(727, 28)
        Me.BtnSmsProviderInfo.TabIndex = 1
        Me.BtnSmsProviderInfo.Text = "Configure &SMS Provider connection" & Global.Microsoft.VisualBasic.ChrW(8230)
        Me.BtnSmsProviderInfo.UseVisualStyleBackColor = True
        '
        'btnBrowse
        '
        Me.btnBrowse.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnBrowse.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBrowse.Location = New System.Drawing.Point(631, 42)
        Me.btnBrowse.Margin = New System.Windows.Forms.Padding(4, 6, 4, 4)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(100, 30)
        Me.btnBrowse.TabIndex = 4
        Me.btnBrowse.Text = "&Browse"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'link_SMSConnectionMoreInfo
        '
        Me.link_SMSConnectionMoreInfo.AutoSize = True
        Me.link_SMSConnectionMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.link_SMSConnectionMoreInfo.Location = New System.Drawing.Point(256, -2)
        Me.link_SMSConnectionMoreInfo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.link_SMSConnectionMoreInfo.Name = "link_SMSConnectionMoreInfo"
        Me.link_SMSConnectionMoreInfo.Size = New System.Drawing.Size(81, 18)
        Me.link_SMSConnectionMoreInfo.TabIndex = 0
        Me.link_SMSConnectionMoreInfo.TabStop = True
        Me.link_SMSConnectionMoreInfo.Text = "(More Info)"
        '
        'TblPnlForm
        '
        Me.TblPnlForm.ColumnCount = 1
        Me.TblPnlForm.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TblPnlForm.Controls.Add(Me.scrollablePanel, 0, 0)
        Me.TblPnlForm.Controls.Add(Me.TblPnlButtonBar, 0, 1)
        Me.TblPnlForm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TblPnlForm.Location = New System.Drawing.Point(0, 0)
        Me.TblPnlForm.Margin = New System.Windows.Forms.Padding(4)
        Me.TblPnlForm.Name = "TblPnlForm"
        Me.TblPnlForm.Padding = New System.Windows.Forms.Padding(7, 6, 7, 6)
        Me.TblPnlForm.RowCount = 2
        Me.TblPnlForm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TblPnlForm.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TblPnlForm.Size = New System.Drawing.Size(776, 878)
        Me.TblPnlForm.TabIndex = 6
        '
        'scrollablePanel
        '
        Me.scrollablePanel.AutoScroll = True
        Me.scrollablePanel.Controls.Add(Me.TableLayoutPanel3)
        Me.scrollablePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scrollablePanel.Location = New System.Drawing.Point(11, 10)
        Me.scrollablePanel.Margin = New System.Windows.Forms.Padding(4)
        Me.scrollablePanel.Name = "scrollablePanel"
        Me.scrollablePanel.Size = New System.Drawing.Size(757, 810)
        Me.scrollablePanel.TabIndex = 7
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.AutoSize = True
        Me.TableLayoutPanel3.ColumnCount = 1
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.grpBxConnectionOptions, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.grpBxAppOptions, 0, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.grpBxContentDistOptions, 0, 2)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel3.Margin = New System.Windows.Forms.Padding(4)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 2
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(757, 809)
        Me.TableLayoutPanel3.TabIndex = 0
        '
        'TblPnlButtonBar
        '
        Me.TblPnlButtonBar.AutoSize = True
        Me.TblPnlButtonBar.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TblPnlButtonBar.ColumnCount = 4
        Me.TblPnlButtonBar.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TblPnlButtonBar.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TblPnlButtonBar.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TblPnlButtonBar.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TblPnlButtonBar.Controls.Add(Me.BtnSccmAppManager, 0, 0)
        Me.TblPnlButtonBar.Controls.Add(Me.btnOkBaseInstallOptions, 2, 0)
        Me.TblPnlButtonBar.Controls.Add(Me.btnCancelBaseInstallOptions, 3, 0)
        Me.TblPnlButtonBar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TblPnlButtonBar.Location = New System.Drawing.Point(14, 830)
        Me.TblPnlButtonBar.Margin = New System.Windows.Forms.Padding(7, 6, 7, 6)
        Me.TblPnlButtonBar.Name = "TblPnlButtonBar"
        Me.TblPnlButtonBar.RowCount = 1
        Me.TblPnlButtonBar.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TblPnlButtonBar.Size = New System.Drawing.Size(751, 36)
        Me.TblPnlButtonBar.TabIndex = 6
        '
        'BtnSccmAppManager
        '
        Me.BtnSccmAppManager.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnSccmAppManager.Enabled = False
        Me.BtnSccmAppManager.Location = New System.Drawing.Point(4, 4)
        Me.BtnSccmAppManager.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnSccmAppManager.Name = "BtnSccmAppManager"
        Me.BtnSccmAppManager.Size = New System.Drawing.Size(273, 28)
        Me.BtnSccmAppManager.TabIndex = 3
        Me.BtnSccmAppManager.Text = "&Run ConfigMgr Application Manager"
        Me.BtnSccmAppManager.UseVisualStyleBackColor = True
        '
        'btnOkBaseInstallOptions
        '
        Me.btnOkBaseInstallOptions.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOkBaseInstallOptions.Enabled = False
        Me.btnOkBaseInstallOptions.Location = New System.Drawing.Point(539, 4)
        Me.btnOkBaseInstallOptions.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOkBaseInstallOptions.Name = "btnOkBaseInstallOptions"
        Me.btnOkBaseInstallOptions.Size = New System.Drawing.Size(100, 28)
        Me.btnOkBaseInstallOptions.TabIndex = 4
        Me.btnOkBaseInstallOptions.Text = "&Ok"
        Me.btnOkBaseInstallOptions.UseVisualStyleBackColor = True
        '
        'btnCancelBaseInstallOptions
        '
        Me.btnCancelBaseInstallOptions.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancelBaseInstallOptions.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancelBaseInstallOptions.Location = New System.Drawing.Point(647, 4)
        Me.btnCancelBaseInstallOptions.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancelBaseInstallOptions.Name = "btnCancelBaseInstallOptions"
        Me.btnCancelBaseInstallOptions.Size = New System.Drawing.Size(100, 28)
        Me.btnCancelBaseInstallOptions.TabIndex = 5
        Me.btnCancelBaseInstallOptions.Text = "&Cancel"
        Me.btnCancelBaseInstallOptions.UseVisualStyleBackColor = True
        '
        'FrmBaseInstallOptions
        '
        Me.AcceptButton = Me.btnOkBaseInstallOptions
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancelBaseInstallOptions
        Me.ClientSize = New System.Drawing.Size(776, 878)
        Me.ControlBox = False
        Me.Controls.Add(Me.TblPnlForm)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximumSize = New System.Drawing.Size(794, 925)
        Me.MinimumSize = New System.Drawing.Size(794, 358)
        Me.Name = "FrmBaseInstallOptions"
        Me.ShowIcon = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ConfigMgr Apps Options"
        CType(Me.dgvDpGroups, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpBxAppOptions.ResumeLayout(False)
        Me.grpBxAppOptions.PerformLayout()
        Me.TableLayoutPanel5.ResumeLayout(False)
        Me.TableLayoutPanel5.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.grpBxNewAppUpdateOptions.ResumeLayout(False)
        Me.grpBxNewAppUpdateOptions.PerformLayout()
        Me.FlowLayoutPanel3.ResumeLayout(False)
        Me.FlowLayoutPanel3.PerformLayout()
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.FlowLayoutPanel2.PerformLayout()
        CType(Me.NupDelayUpgradeApp, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        CType(Me.NumRetainCMApps, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpBxContentDistOptions.ResumeLayout(False)
        Me.TableLayoutPanel4.ResumeLayout(False)
        Me.TableLayoutPanel4.PerformLayout()
        Me.grpBxConnectionOptions.ResumeLayout(False)
        Me.grpBxConnectionOptions.PerformLayout()
        Me.tblPnlConnection.ResumeLayout(False)
        Me.tblPnlConnection.PerformLayout()
        Me.TblPnlForm.ResumeLayout(False)
        Me.TblPnlForm.PerformLayout()
        Me.scrollablePanel.ResumeLayout(False)
        Me.scrollablePanel.PerformLayout()
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TblPnlButtonBar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label25 As Label
    Friend WithEvents txtBxPackageSourceFolder As TextBox
    Friend WithEvents chkBxDistributeToAllDPs As CheckBox
    Friend WithEvents btnSelectDPGroups As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents dgvDpGroups As DataGridView
    Friend WithEvents ChkBxAllowAppTaskSequence As CheckBox
    Friend WithEvents ChkBxRemoveVersionFromName As CheckBox
    Friend WithEvents ChkBxSignDetectionScripts As CheckBox
    Friend WithEvents grpBxAppOptions As GroupBox
    Friend WithEvents grpBxContentDistOptions As GroupBox
    Friend WithEvents grpBxConnectionOptions As GroupBox
    Friend WithEvents ChkBxAllowDPFromSiteDefaultBoundary As CheckBox
    Friend WithEvents ChkBxDelayAppUpgrade As CheckBox
    Friend WithEvents LnkLblConsoleFolder As LinkLabel
    Friend WithEvents ChkBxMoveApplications As CheckBox
    Friend WithEvents ToolTipConsoleFolder As ToolTip
    Friend WithEvents Label4 As Label
    Friend WithEvents NupDelayUpgradeApp As NumericUpDown
    Friend WithEvents BtnSmsProviderInfo As Button
    Friend WithEvents grpBxNewAppUpdateOptions As GroupBox
    Friend WithEvents rdobtn_CreateApp As RadioButton
    Friend WithEvents rdobtn_UpdateApp As RadioButton
    Friend WithEvents link_AppUpdateMoreInfo As LinkLabel
    Friend WithEvents link_ApplicationOptionsMoreInfo As LinkLabel
    Friend WithEvents link_SMSConnectionMoreInfo As LinkLabel
    Friend WithEvents ChkBxEnableAppRetention As CheckBox
    Friend WithEvents LblRetainCMApps As Label
    Friend WithEvents NumRetainCMApps As NumericUpDown
    Friend WithEvents ChkBxDeleteAppDeployments As CheckBox
    Friend WithEvents btnBrowse As Button
    Friend WithEvents tblPnlConnection As TableLayoutPanel
    Friend WithEvents TblPnlForm As TableLayoutPanel
    Friend WithEvents ChkBxClearAdminCategories As CheckBox
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents scrollablePanel As Panel
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents TblPnlButtonBar As TableLayoutPanel
    Friend WithEvents BtnSccmAppManager As Button
    Friend WithEvents btnOkBaseInstallOptions As Button
    Friend WithEvents btnCancelBaseInstallOptions As Button
    Friend WithEvents TableLayoutPanel4 As TableLayoutPanel
    Friend WithEvents TableLayoutPanel5 As TableLayoutPanel
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents FlowLayoutPanel2 As FlowLayoutPanel
    Friend WithEvents FlowLayoutPanel3 As FlowLayoutPanel
    Friend WithEvents GroupName As DataGridViewTextBoxColumn
    Friend WithEvents GroupId As DataGridViewTextBoxColumn
End Class
End Namespace
