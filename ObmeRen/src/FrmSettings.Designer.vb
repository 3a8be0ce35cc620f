Namespace ObmeRen
Partial Class FrmSettings
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSettings))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtBxLicenseKey = New System.Windows.Forms.TextBox()
        Me.tabSettings = New System.Windows.Forms.TabControl()
        Me.tabCatalog = New System.Windows.Forms.TabPage()
        Me.TblPnlGeneral = New System.Windows.Forms.TableLayoutPanel()
        Me.GrpBxLicenseInfo = New System.Windows.Forms.GroupBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.LblDeviceCount = New System.Windows.Forms.Label()
        Me.LnkLblLimitedTrialMode = New System.Windows.Forms.LinkLabel()
        Me.LblExpirationDate = New System.Windows.Forms.Label()
        Me.LnkLblSuspended = New System.Windows.Forms.LinkLabel()
        Me.lblLicenseStatus = New System.Windows.Forms.Label()
        Me.LblSubscriptionLevel = New System.Windows.Forms.Label()
        Me.pctBxLicenseStatus = New System.Windows.Forms.PictureBox()
        Me.btnTestCatalogUrl = New System.Windows.Forms.Button()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.chkBxUseTrialCatalog = New System.Windows.Forms.CheckBox()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.GrpBxUsageStatistics = New System.Windows.Forms.GroupBox()
        Me.LblTotalSyncs = New System.Windows.Forms.Label()
        Me.LblLastSyncDate = New System.Windows.Forms.Label()
        Me.LblNextSync = New System.Windows.Forms.Label()
        Me.LblPublishedCveCount = New System.Windows.Forms.Label()
        Me.LblPublishedUpdateCount = New System.Windows.Forms.Label()
        Me.LblPublishedAppCount = New System.Windows.Forms.Label()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.LblAppCount = New System.Windows.Forms.Label()
        Me.GrpBxCertMgmt = New System.Windows.Forms.GroupBox()
        Me.link_WSUSCertificateMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.lblCertStatus = New System.Windows.Forms.Label()
        Me.pctBxCertStatus = New System.Windows.Forms.PictureBox()
        Me.PictureBox7 = New System.Windows.Forms.PictureBox()
        Me.btnShowCert = New System.Windows.Forms.Button()
        Me.btnCreateSelfSignedCert = New System.Windows.Forms.Button()
        Me.btnImportCert = New System.Windows.Forms.Button()
        Me.btnExportCert = New System.Windows.Forms.Button()
        Me.GrpBxLoggingOptions = New System.Windows.Forms.GroupBox()
        Me.btnCollectLogs = New System.Windows.Forms.Button()
        Me.NupLogMaxCount = New System.Windows.Forms.NumericUpDown()
        Me.Label45 = New System.Windows.Forms.Label()
        Me.NupLogMaxSize = New System.Windows.Forms.NumericUpDown()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.btnOpenWsyncmgrLog = New System.Windows.Forms.Button()
        Me.btnOpenLogFile = New System.Windows.Forms.Button()
        Me.PictureBox6 = New System.Windows.Forms.PictureBox()
        Me.cmbBxLogLevel = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.tabWsus = New System.Windows.Forms.TabPage()
        Me.Updates_HideUnSelected = New System.Windows.Forms.CheckBox()
        Me.ExpandCollapseUpdatesCB = New System.Windows.Forms.CheckBox()
        Me.BtnShowWsusOptions = New System.Windows.Forms.Button()
        Me.ChkBxEnableWsusUpdates = New System.Windows.Forms.CheckBox()
        Me.BtnCveImport = New System.Windows.Forms.Button()
        Me.btnScanSCCM = New System.Windows.Forms.Button()
        Me.btnSearchProducts = New System.Windows.Forms.Button()
        Me.trvVendors = New SoltaTo.TristateTreeview()
        Me.TabSccm = New System.Windows.Forms.TabPage()
        Me.btnOpenSccmAppManager = New System.Windows.Forms.Button()
        Me.ExpandCollapseCB = New System.Windows.Forms.CheckBox()
        Me.CfgMgr_HideUnSelected = New System.Windows.Forms.CheckBox()
        Me.btnRefreshTreeviewsConfigMgrApps = New System.Windows.Forms.Button()
        Me.btnScanConfigMgr = New System.Windows.Forms.Button()
        Me.btnShowBaseInstallOptions = New System.Windows.Forms.Button()
        Me.btnSearchInstallableApps = New System.Windows.Forms.Button()
        Me.btnCopyUpdatableProductsToSccm = New System.Windows.Forms.Button()
        Me.chkBxCreateSccmApps = New System.Windows.Forms.CheckBox()
        Me.trvBaseInstall = New SoltaTo.TristateTreeview()
        Me.TabIntuneApps = New System.Windows.Forms.TabPage()
        Me.ExpandCollapseIntuneCB = New System.Windows.Forms.CheckBox()
        Me.Intune_HideUnSelected = New System.Windows.Forms.CheckBox()
        Me.btnRefreshTreeviewsIntuneApps = New System.Windows.Forms.Button()
        Me.BtnIntuneAppManager = New System.Windows.Forms.Button()
        Me.BtnScanIntuneApps = New System.Windows.Forms.Button()
        Me.ChkBxCreateIntuneApps = New System.Windows.Forms.CheckBox()
        Me.BtnSearchIntuneApps = New System.Windows.Forms.Button()
        Me.BtnCopyUpdatableProductsToIntuneApps = New System.Windows.Forms.Button()
        Me.TrvIntuneApps = New SoltaTo.TristateTreeview()
        Me.TabIntuneUpdates = New System.Windows.Forms.TabPage()
        Me.ExpandCollapseIntuneUpdatesCB = New System.Windows.Forms.CheckBox()
        Me.IntuneUpdates_HideUnSelected = New System.Windows.Forms.CheckBox()
        Me.BtnIntuneUpdateManager = New System.Windows.Forms.Button()
        Me.btnRefreshTreeviewsIntuneUpdates = New System.Windows.Forms.Button()
        Me.BtnScanIntuneUpdates = New System.Windows.Forms.Button()
        Me.ChkBxCreateIntuneUpdates = New System.Windows.Forms.CheckBox()
        Me.BtnSearchIntuneUpdates = New System.Windows.Forms.Button()
        Me.BtnCopyIntuneAppProductsToIntuneUpdates = New System.Windows.Forms.Button()
        Me.TrvIntuneUpdates = New SoltaTo.TristateTreeview()
        Me.tabSchedule = New System.Windows.Forms.TabPage()
        Me.ElementHost2 = New System.Windows.Forms.Integration.ElementHost()
        Me.SyncSchedule = New CalteVan.View.SyncScheduleView()
        Me.tabAlerts = New System.Windows.Forms.TabPage()
        Me.WebhookListControl2 = New CalteVan.View.WebhookListControl()
        Me.wpfHostAlertsTab = New System.Windows.Forms.Integration.ElementHost()
        Me.AlertsTabView = New CalteVan.View.AlertsTabView()
        Me.tabAdvanced = New System.Windows.Forms.TabPage()
        Me.ElementHost1 = New System.Windows.Forms.Integration.ElementHost()
        Me.tabCloud = New System.Windows.Forms.TabPage()
        Me.cloudElementHost = New System.Windows.Forms.Integration.ElementHost()
        Me.CloudView1 = New CalteVan.View.SaaS.CloudView()
        Me.tabAbout = New System.Windows.Forms.TabPage()
        Me.GroupBox14 = New System.Windows.Forms.GroupBox()
        Me.lnkLblRequestNewSoft = New System.Windows.Forms.LinkLabel()
        Me.PictureBox15 = New System.Windows.Forms.PictureBox()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.GroupBox13 = New System.Windows.Forms.GroupBox()
        Me.lnkLblSupportForum = New System.Windows.Forms.LinkLabel()
        Me.PictureBox14 = New System.Windows.Forms.PictureBox()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.lnkLblTechnicalSupport = New System.Windows.Forms.LinkLabel()
        Me.GroupBox12 = New System.Windows.Forms.GroupBox()
        Me.lnkLblContactUs = New System.Windows.Forms.LinkLabel()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.PictureBox13 = New System.Windows.Forms.PictureBox()
        Me.lnkLblReleaseNote = New System.Windows.Forms.LinkLabel()
        Me.GroupBox11 = New System.Windows.Forms.GroupBox()
        Me.LblServiceStatus = New System.Windows.Forms.Label()
        Me.LblServiceState = New System.Windows.Forms.Label()
        Me.BtnRestartService = New System.Windows.Forms.Button()
        Me.chkBxInstallPreviewBuilds = New System.Windows.Forms.CheckBox()
        Me.chkBxDisableUpdate = New System.Windows.Forms.CheckBox()
        Me.btnUpgradeNow = New System.Windows.Forms.Button()
        Me.PictureBox12 = New System.Windows.Forms.PictureBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.lblCurrentlyInstalledVersion = New System.Windows.Forms.Label()
        Me.lblLatestVersion = New System.Windows.Forms.Label()
        Me.lblLastCheckForNewVersion = New System.Windows.Forms.Label()
        Me.GroupBoxWebhookNotifications = New System.Windows.Forms.GroupBox()
        Me.pnlWebhookList = New System.Windows.Forms.Panel()
        Me.wpfHostWebhookList = New System.Windows.Forms.Integration.ElementHost()
        Me.link_MSTeamsMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.toolTipExpandAll = New System.Windows.Forms.ToolTip(Me.components)
        Me.toolTipSearchProducts = New System.Windows.Forms.ToolTip(Me.components)
        Me.ctxMnuRules = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.toolTipScanSCCM = New System.Windows.Forms.ToolTip(Me.components)
        Me.toolTipCopyUpdatableProducts = New System.Windows.Forms.ToolTip(Me.components)
        Me.toolTipScanIntune = New System.Windows.Forms.ToolTip(Me.components)
        Me.toolTipImportCVEs = New System.Windows.Forms.ToolTip(Me.components)
        Me.toolTipLogRetentionDays = New System.Windows.Forms.ToolTip(Me.components)
        Me.toolTipRefreshApps = New System.Windows.Forms.ToolTip(Me.components)
        Me.progressBar_Sync = New System.Windows.Forms.ProgressBar()
        Me.lblSyncProgress = New System.Windows.Forms.Label()
        Me.toolTipFilterUnselected = New System.Windows.Forms.ToolTip(Me.components)
        Me.AdvancedOptions = New CalteVan.View.AdvancedOptions()
        Me.SmtpSettingsView = New CalteVan.View.SmtpSettingsView()
        Me.tabSettings.SuspendLayout()
        Me.tabCatalog.SuspendLayout()
        Me.TblPnlGeneral.SuspendLayout()
        Me.GrpBxLicenseInfo.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pctBxLicenseStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpBxUsageStatistics.SuspendLayout()
        Me.GrpBxCertMgmt.SuspendLayout()
        CType(Me.pctBxCertStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpBxLoggingOptions.SuspendLayout()
        CType(Me.NupLogMaxCount, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NupLogMaxSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabWsus.SuspendLayout()
        Me.TabSccm.SuspendLayout()
        Me.TabIntuneApps.SuspendLayout()
        Me.TabIntuneUpdates.SuspendLayout()
        Me.tabSchedule.SuspendLayout()
        Me.tabAlerts.SuspendLayout()
        Me.tabAdvanced.SuspendLayout()
        Me.tabCloud.SuspendLayout()
        Me.tabAbout.SuspendLayout()
        Me.GroupBox14.SuspendLayout()
        CType(Me.PictureBox15, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox13.SuspendLayout()
        CType(Me.PictureBox14, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox12.SuspendLayout()
        CType(Me.PictureBox13, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox11.SuspendLayout()
        CType(Me.PictureBox12, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(69, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(79, 15)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "License Key: "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtBxLicenseKey
        '
        Me.txtBxLicenseKey.AccessibleName = "License key entry"
        Me.txtBxLicenseKey.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtBxLicenseKey.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtBxLicenseKey.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxLicenseKey.Location = New System.Drawing.Point(154, 23)
        Me.txtBxLicenseKey.Name = "txtBxLicenseKey"
        Me.txtBxLicenseKey.Size = New System.Drawing.Size(161, 20)
        Me.txtBxLicenseKey.TabIndex = 1
        '
        'tabSettings
        '
        Me.tabSettings.AccessibleDescription = ""
        Me.tabSettings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabSettings.Controls.Add(Me.tabCatalog)
        Me.tabSettings.Controls.Add(Me.tabWsus)
        Me.tabSettings.Controls.Add(Me.TabSccm)
        Me.tabSettings.Controls.Add(Me.TabIntuneApps)
        Me.tabSettings.Controls.Add(Me.TabIntuneUpdates)
        Me.tabSettings.Controls.Add(Me.tabSchedule)
        Me.tabSettings.Controls.Add(Me.tabAlerts)
        Me.tabSettings.Controls.Add(Me.tabAdvanced)
        Me.tabSettings.Controls.Add(Me.tabCloud)
        Me.tabSettings.Controls.Add(Me.tabAbout)
        Me.tabSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabSettings.Location = New System.Drawing.Point(0, 0)
        Me.tabSettings.MinimumSize = New System.Drawing.Size(610, 364)
        Me.tabSettings.Name = "tabSettings"
        Me.tabSettings.SelectedIndex = 0
        Me.tabSettings.Size = New System.Drawing.Size(717, 494)
        Me.tabSettings.TabIndex = 5
        '
        'tabCatalog
        '
        Me.tabCatalog.Controls.Add(Me.TblPnlGeneral)
        Me.tabCatalog.Location = New System.Drawing.Point(4, 24)
        Me.tabCatalog.Name = "tabCatalog"
        Me.tabCatalog.Padding = New System.Windows.Forms.Padding(3)
        Me.tabCatalog.Size = New System.Drawing.Size(709, 466)
        Me.tabCatalog.TabIndex = 0
        Me.tabCatalog.Text = "General"
        Me.tabCatalog.UseVisualStyleBackColor = True
        '
        'TblPnlGeneral
        '
        Me.TblPnlGeneral.AutoSize = True
        Me.TblPnlGeneral.ColumnCount = 1
        Me.TblPnlGeneral.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TblPnlGeneral.Controls.Add(Me.GrpBxLicenseInfo, 0, 0)
        Me.TblPnlGeneral.Controls.Add(Me.GrpBxUsageStatistics, 0, 1)
        Me.TblPnlGeneral.Controls.Add(Me.GrpBxCertMgmt, 0, 2)
        Me.TblPnlGeneral.Controls.Add(Me.GrpBxLoggingOptions, 0, 3)
        Me.TblPnlGeneral.Dock = System.Windows.Forms.DockStyle.Top
        Me.TblPnlGeneral.Location = New System.Drawing.Point(3, 3)
        Me.TblPnlGeneral.Name = "TblPnlGeneral"
        Me.TblPnlGeneral.RowCount = 6
        Me.TblPnlGeneral.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TblPnlGeneral.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TblPnlGeneral.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TblPnlGeneral.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TblPnlGeneral.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TblPnlGeneral.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 0.0!))
        Me.TblPnlGeneral.Size = New System.Drawing.Size(703, 458)
        Me.TblPnlGeneral.TabIndex = 0
        '
        'GrpBxLicenseInfo
        '
        Me.GrpBxLicenseInfo.AutoSize = True
        Me.GrpBxLicenseInfo.Controls.Add(Me.PictureBox1)
        Me.GrpBxLicenseInfo.Controls.Add(Me.LblDeviceCount)
        Me.GrpBxLicenseInfo.Controls.Add(Me.LnkLblLimitedTrialMode)
        Me.GrpBxLicenseInfo.Controls.Add(Me.LblExpirationDate)
        Me.GrpBxLicenseInfo.Controls.Add(Me.LnkLblSuspended)
        Me.GrpBxLicenseInfo.Controls.Add(Me.lblLicenseStatus)
        Me.GrpBxLicenseInfo.Controls.Add(Me.LblSubscriptionLevel)
        Me.GrpBxLicenseInfo.Controls.Add(Me.pctBxLicenseStatus)
        Me.GrpBxLicenseInfo.Controls.Add(Me.btnTestCatalogUrl)
        Me.GrpBxLicenseInfo.Controls.Add(Me.Label43)
        Me.GrpBxLicenseInfo.Controls.Add(Me.chkBxUseTrialCatalog)
        Me.GrpBxLicenseInfo.Controls.Add(Me.Label41)
        Me.GrpBxLicenseInfo.Controls.Add(Me.txtBxLicenseKey)
        Me.GrpBxLicenseInfo.Controls.Add(Me.Label21)
        Me.GrpBxLicenseInfo.Controls.Add(Me.Label1)
        Me.GrpBxLicenseInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxLicenseInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxLicenseInfo.Location = New System.Drawing.Point(3, 0)
        Me.GrpBxLicenseInfo.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.GrpBxLicenseInfo.Name = "GrpBxLicenseInfo"
        Me.GrpBxLicenseInfo.Size = New System.Drawing.Size(697, 115)
        Me.GrpBxLicenseInfo.TabIndex = 0
        Me.GrpBxLicenseInfo.TabStop = False
        Me.GrpBxLicenseInfo.Text = "License Information "
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.license_activation
        Me.PictureBox1.InitialImage = My.Resources.Resources.license_activation
        Me.PictureBox1.Location = New System.Drawing.Point(7, 20)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(56, 55)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 3
        Me.PictureBox1.TabStop = False
        '
        'LblDeviceCount
        '
        Me.LblDeviceCount.AutoSize = True
        Me.LblDeviceCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblDeviceCount.Location = New System.Drawing.Point(547, 53)
        Me.LblDeviceCount.Name = "LblDeviceCount"
        Me.LblDeviceCount.Size = New System.Drawing.Size(0, 15)
        Me.LblDeviceCount.TabIndex = 1
        '
        'LnkLblLimitedTrialMode
        '
        Me.LnkLblLimitedTrialMode.AutoSize = True
        Me.LnkLblLimitedTrialMode.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblLimitedTrialMode.Location = New System.Drawing.Point(213, 49)
        Me.LnkLblLimitedTrialMode.Name = "LnkLblLimitedTrialMode"
        Me.LnkLblLimitedTrialMode.Size = New System.Drawing.Size(102, 15)
        Me.LnkLblLimitedTrialMode.TabIndex = 4
        Me.LnkLblLimitedTrialMode.TabStop = True
        Me.LnkLblLimitedTrialMode.Text = "limited trial mode"
        '
        'LblExpirationDate
        '
        Me.LblExpirationDate.AutoSize = True
        Me.LblExpirationDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblExpirationDate.Location = New System.Drawing.Point(547, 35)
        Me.LblExpirationDate.Name = "LblExpirationDate"
        Me.LblExpirationDate.Size = New System.Drawing.Size(0, 15)
        Me.LblExpirationDate.TabIndex = 1
        '
        'LnkLblSuspended
        '
        Me.LnkLblSuspended.AutoSize = True
        Me.LnkLblSuspended.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblSuspended.Location = New System.Drawing.Point(555, 82)
        Me.LnkLblSuspended.Name = "LnkLblSuspended"
        Me.LnkLblSuspended.Size = New System.Drawing.Size(0, 15)
        Me.LnkLblSuspended.TabIndex = 6
        Me.LnkLblSuspended.Visible = False
        '
        'lblLicenseStatus
        '
        Me.lblLicenseStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLicenseStatus.Location = New System.Drawing.Point(101, 64)
        Me.lblLicenseStatus.Name = "lblLicenseStatus"
        Me.lblLicenseStatus.Size = New System.Drawing.Size(309, 31)
        Me.lblLicenseStatus.TabIndex = 5
        Me.lblLicenseStatus.Text = "No Catalog URL entered, unable to show subscription status information."
        Me.lblLicenseStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblSubscriptionLevel
        '
        Me.LblSubscriptionLevel.AutoSize = True
        Me.LblSubscriptionLevel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblSubscriptionLevel.Location = New System.Drawing.Point(547, 17)
        Me.LblSubscriptionLevel.Name = "LblSubscriptionLevel"
        Me.LblSubscriptionLevel.Size = New System.Drawing.Size(0, 15)
        Me.LblSubscriptionLevel.TabIndex = 1
        '
        'pctBxLicenseStatus
        '
        Me.pctBxLicenseStatus.BackgroundImage = My.Resources.Resources.EmptyOrUnkown_Catalog_Expiration
        Me.pctBxLicenseStatus.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.pctBxLicenseStatus.Location = New System.Drawing.Point(63, 63)
        Me.pctBxLicenseStatus.Name = "pctBxLicenseStatus"
        Me.pctBxLicenseStatus.Size = New System.Drawing.Size(32, 32)
        Me.pctBxLicenseStatus.TabIndex = 4
        Me.pctBxLicenseStatus.TabStop = False
        '
        'btnTestCatalogUrl
        '
        Me.btnTestCatalogUrl.AutoSize = True
        Me.btnTestCatalogUrl.Enabled = False
        Me.btnTestCatalogUrl.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTestCatalogUrl.Location = New System.Drawing.Point(321, 17)
        Me.btnTestCatalogUrl.Name = "btnTestCatalogUrl"
        Me.btnTestCatalogUrl.Size = New System.Drawing.Size(80, 29)
        Me.btnTestCatalogUrl.TabIndex = 2
        Me.btnTestCatalogUrl.Text = "&Validate"
        Me.btnTestCatalogUrl.UseVisualStyleBackColor = True
        '
        'Label43
        '
        Me.Label43.AutoSize = True
        Me.Label43.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label43.Location = New System.Drawing.Point(416, 35)
        Me.Label43.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.Label43.Name = "Label43"
        Me.Label43.Size = New System.Drawing.Size(92, 15)
        Me.Label43.TabIndex = 0
        Me.Label43.Text = "Expiration date:"
        '
        'chkBxUseTrialCatalog
        '
        Me.chkBxUseTrialCatalog.AutoSize = True
        Me.chkBxUseTrialCatalog.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkBxUseTrialCatalog.Location = New System.Drawing.Point(154, 49)
        Me.chkBxUseTrialCatalog.Name = "chkBxUseTrialCatalog"
        Me.chkBxUseTrialCatalog.Size = New System.Drawing.Size(68, 19)
        Me.chkBxUseTrialCatalog.TabIndex = 3
        Me.chkBxUseTrialCatalog.Text = "Enable "
        Me.chkBxUseTrialCatalog.UseVisualStyleBackColor = True
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label41.Location = New System.Drawing.Point(416, 53)
        Me.Label41.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(131, 15)
        Me.Label41.TabIndex = 0
        Me.Label41.Text = "Licensed device count:"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.Location = New System.Drawing.Point(416, 17)
        Me.Label21.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(106, 15)
        Me.Label21.TabIndex = 0
        Me.Label21.Text = "Subscription level:"
        '
        'GrpBxUsageStatistics
        '
        Me.GrpBxUsageStatistics.AutoSize = True
        Me.GrpBxUsageStatistics.Controls.Add(Me.LblTotalSyncs)
        Me.GrpBxUsageStatistics.Controls.Add(Me.LblLastSyncDate)
        Me.GrpBxUsageStatistics.Controls.Add(Me.LblNextSync)
        Me.GrpBxUsageStatistics.Controls.Add(Me.LblPublishedCveCount)
        Me.GrpBxUsageStatistics.Controls.Add(Me.LblPublishedUpdateCount)
        Me.GrpBxUsageStatistics.Controls.Add(Me.LblPublishedAppCount)
        Me.GrpBxUsageStatistics.Controls.Add(Me.Label46)
        Me.GrpBxUsageStatistics.Controls.Add(Me.Label18)
        Me.GrpBxUsageStatistics.Controls.Add(Me.Label44)
        Me.GrpBxUsageStatistics.Controls.Add(Me.Label20)
        Me.GrpBxUsageStatistics.Controls.Add(Me.Label19)
        Me.GrpBxUsageStatistics.Controls.Add(Me.LblAppCount)
        Me.GrpBxUsageStatistics.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxUsageStatistics.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxUsageStatistics.Location = New System.Drawing.Point(3, 115)
        Me.GrpBxUsageStatistics.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.GrpBxUsageStatistics.Name = "GrpBxUsageStatistics"
        Me.GrpBxUsageStatistics.Size = New System.Drawing.Size(697, 89)
        Me.GrpBxUsageStatistics.TabIndex = 1
        Me.GrpBxUsageStatistics.TabStop = False
        Me.GrpBxUsageStatistics.Text = "Usage Statistics "
        '
        'LblTotalSyncs
        '
        Me.LblTotalSyncs.AutoSize = True
        Me.LblTotalSyncs.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblTotalSyncs.Location = New System.Drawing.Point(400, 57)
        Me.LblTotalSyncs.Name = "LblTotalSyncs"
        Me.LblTotalSyncs.Size = New System.Drawing.Size(0, 15)
        Me.LblTotalSyncs.TabIndex = 1
        '
        'LblLastSyncDate
        '
        Me.LblLastSyncDate.AutoSize = True
        Me.LblLastSyncDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblLastSyncDate.Location = New System.Drawing.Point(400, 20)
        Me.LblLastSyncDate.Name = "LblLastSyncDate"
        Me.LblLastSyncDate.Size = New System.Drawing.Size(0, 15)
        Me.LblLastSyncDate.TabIndex = 1
        '
        'LblNextSync
        '
        Me.LblNextSync.AutoSize = True
        Me.LblNextSync.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblNextSync.Location = New System.Drawing.Point(400, 39)
        Me.LblNextSync.Name = "LblNextSync"
        Me.LblNextSync.Size = New System.Drawing.Size(0, 15)
        Me.LblNextSync.TabIndex = 1
        '
        'LblPublishedCveCount
        '
        Me.LblPublishedCveCount.AutoSize = True
        Me.LblPublishedCveCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblPublishedCveCount.Location = New System.Drawing.Point(140, 57)
        Me.LblPublishedCveCount.Name = "LblPublishedCveCount"
        Me.LblPublishedCveCount.Size = New System.Drawing.Size(0, 15)
        Me.LblPublishedCveCount.TabIndex = 1
        '
        'LblPublishedUpdateCount
        '
        Me.LblPublishedUpdateCount.AutoSize = True
        Me.LblPublishedUpdateCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblPublishedUpdateCount.Location = New System.Drawing.Point(141, 39)
        Me.LblPublishedUpdateCount.Name = "LblPublishedUpdateCount"
        Me.LblPublishedUpdateCount.Size = New System.Drawing.Size(0, 15)
        Me.LblPublishedUpdateCount.TabIndex = 1
        '
        'LblPublishedAppCount
        '
        Me.LblPublishedAppCount.AutoSize = True
        Me.LblPublishedAppCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblPublishedAppCount.Location = New System.Drawing.Point(141, 20)
        Me.LblPublishedAppCount.Name = "LblPublishedAppCount"
        Me.LblPublishedAppCount.Size = New System.Drawing.Size(0, 15)
        Me.LblPublishedAppCount.TabIndex = 1
        '
        'Label46
        '
        Me.Label46.AutoSize = True
        Me.Label46.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label46.Location = New System.Drawing.Point(329, 57)
        Me.Label46.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.Label46.Name = "Label46"
        Me.Label46.Size = New System.Drawing.Size(70, 15)
        Me.Label46.TabIndex = 0
        Me.Label46.Text = "Total syncs:"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.Location = New System.Drawing.Point(329, 20)
        Me.Label18.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(60, 15)
        Me.Label18.TabIndex = 0
        Me.Label18.Text = "Last sync:"
        '
        'Label44
        '
        Me.Label44.AutoSize = True
        Me.Label44.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label44.Location = New System.Drawing.Point(329, 39)
        Me.Label44.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.Label44.Name = "Label44"
        Me.Label44.Size = New System.Drawing.Size(62, 15)
        Me.Label44.TabIndex = 0
        Me.Label44.Text = "Next sync:"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label20.Location = New System.Drawing.Point(6, 57)
        Me.Label20.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(97, 15)
        Me.Label20.TabIndex = 0
        Me.Label20.Text = "Published CVEs:"
        '
        'Label19
        '
        Me.Label19.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label19.Location = New System.Drawing.Point(6, 39)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(112, 15)
        Me.Label19.TabIndex = 0
        Me.Label19.Text = "Published updates:"
        '
        'LblAppCount
        '
        Me.LblAppCount.AutoSize = True
        Me.LblAppCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblAppCount.Location = New System.Drawing.Point(6, 20)
        Me.LblAppCount.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.LblAppCount.Name = "LblAppCount"
        Me.LblAppCount.Size = New System.Drawing.Size(134, 15)
        Me.LblAppCount.TabIndex = 0
        Me.LblAppCount.Text = "Published applications:"
        '
        'GrpBxCertMgmt
        '
        Me.GrpBxCertMgmt.AutoSize = True
        Me.GrpBxCertMgmt.Controls.Add(Me.link_WSUSCertificateMoreInfo)
        Me.GrpBxCertMgmt.Controls.Add(Me.lblCertStatus)
        Me.GrpBxCertMgmt.Controls.Add(Me.pctBxCertStatus)
        Me.GrpBxCertMgmt.Controls.Add(Me.PictureBox7)
        Me.GrpBxCertMgmt.Controls.Add(Me.btnShowCert)
        Me.GrpBxCertMgmt.Controls.Add(Me.btnCreateSelfSignedCert)
        Me.GrpBxCertMgmt.Controls.Add(Me.btnImportCert)
        Me.GrpBxCertMgmt.Controls.Add(Me.btnExportCert)
        Me.GrpBxCertMgmt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxCertMgmt.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
        Me.GrpBxCertMgmt.Location = New System.Drawing.Point(3, 204)
        Me.GrpBxCertMgmt.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.GrpBxCertMgmt.Name = "GrpBxCertMgmt"
        Me.GrpBxCertMgmt.Size = New System.Drawing.Size(697, 141)
        Me.GrpBxCertMgmt.TabIndex = 3
        Me.GrpBxCertMgmt.TabStop = False
        Me.GrpBxCertMgmt.Text = "Certificate Management  "
        '
        'link_WSUSCertificateMoreInfo
        '
        Me.link_WSUSCertificateMoreInfo.AutoSize = True
        Me.link_WSUSCertificateMoreInfo.BackColor = System.Drawing.Color.White
        Me.link_WSUSCertificateMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.link_WSUSCertificateMoreInfo.Location = New System.Drawing.Point(165, 0)
        Me.link_WSUSCertificateMoreInfo.Name = "link_WSUSCertificateMoreInfo"
        Me.link_WSUSCertificateMoreInfo.Size = New System.Drawing.Size(67, 15)
        Me.link_WSUSCertificateMoreInfo.TabIndex = 0
        Me.link_WSUSCertificateMoreInfo.TabStop = True
        Me.link_WSUSCertificateMoreInfo.Text = "(More Info)"
        '
        'lblCertStatus
        '
        Me.lblCertStatus.AutoSize = True
        Me.lblCertStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.lblCertStatus.Location = New System.Drawing.Point(47, 98)
        Me.lblCertStatus.Name = "lblCertStatus"
        Me.lblCertStatus.Size = New System.Drawing.Size(0, 15)
        Me.lblCertStatus.TabIndex = 8
        '
        'pctBxCertStatus
        '
        Me.pctBxCertStatus.BackgroundImage = My.Resources.Resources.EmptyOrUnkown_Catalog_Expiration
        Me.pctBxCertStatus.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.pctBxCertStatus.Location = New System.Drawing.Point(9, 89)
        Me.pctBxCertStatus.Name = "pctBxCertStatus"
        Me.pctBxCertStatus.Size = New System.Drawing.Size(32, 32)
        Me.pctBxCertStatus.TabIndex = 16
        Me.pctBxCertStatus.TabStop = False
        '
        'PictureBox7
        '
        Me.PictureBox7.Image = My.Resources.Resources.Certificate
        Me.PictureBox7.Location = New System.Drawing.Point(7, 22)
        Me.PictureBox7.Name = "PictureBox7"
        Me.PictureBox7.Size = New System.Drawing.Size(56, 55)
        Me.PictureBox7.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox7.TabIndex = 12
        Me.PictureBox7.TabStop = False
        '
        'btnShowCert
        '
        Me.btnShowCert.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnShowCert.AutoSize = True
        Me.btnShowCert.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnShowCert.Location = New System.Drawing.Point(267, 22)
        Me.btnShowCert.Name = "btnShowCert"
        Me.btnShowCert.Size = New System.Drawing.Size(209, 29)
        Me.btnShowCert.TabIndex = 1
        Me.btnShowCert.Text = "&Show Certificate"
        Me.btnShowCert.UseVisualStyleBackColor = True
        '
        'btnCreateSelfSignedCert
        '
        Me.btnCreateSelfSignedCert.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCreateSelfSignedCert.AutoSize = True
        Me.btnCreateSelfSignedCert.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnCreateSelfSignedCert.Location = New System.Drawing.Point(482, 57)
        Me.btnCreateSelfSignedCert.Name = "btnCreateSelfSignedCert"
        Me.btnCreateSelfSignedCert.Size = New System.Drawing.Size(209, 29)
        Me.btnCreateSelfSignedCert.TabIndex = 4
        Me.btnCreateSelfSignedCert.Text = "&Generate a Self-Signed Certificate"
        Me.btnCreateSelfSignedCert.UseVisualStyleBackColor = True
        '
        'btnImportCert
        '
        Me.btnImportCert.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnImportCert.AutoSize = True
        Me.btnImportCert.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnImportCert.Location = New System.Drawing.Point(482, 22)
        Me.btnImportCert.Name = "btnImportCert"
        Me.btnImportCert.Size = New System.Drawing.Size(209, 29)
        Me.btnImportCert.TabIndex = 2
        Me.btnImportCert.Text = "&Import PFX Certificate"
        Me.btnImportCert.UseVisualStyleBackColor = True
        '
        'btnExportCert
        '
        Me.btnExportCert.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExportCert.AutoSize = True
        Me.btnExportCert.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnExportCert.Location = New System.Drawing.Point(267, 57)
        Me.btnExportCert.Name = "btnExportCert"
        Me.btnExportCert.Size = New System.Drawing.Size(209, 29)
        Me.btnExportCert.TabIndex = 3
        Me.btnExportCert.Text = "&Export Certificate…"
        Me.btnExportCert.UseVisualStyleBackColor = True
        '
        'GrpBxLoggingOptions
        '
        Me.GrpBxLoggingOptions.AutoSize = True
        Me.GrpBxLoggingOptions.Controls.Add(Me.btnCollectLogs)
        Me.GrpBxLoggingOptions.Controls.Add(Me.NupLogMaxCount)
        Me.GrpBxLoggingOptions.Controls.Add(Me.Label45)
        Me.GrpBxLoggingOptions.Controls.Add(Me.NupLogMaxSize)
        Me.GrpBxLoggingOptions.Controls.Add(Me.Label34)
        Me.GrpBxLoggingOptions.Controls.Add(Me.btnOpenWsyncmgrLog)
        Me.GrpBxLoggingOptions.Controls.Add(Me.btnOpenLogFile)
        Me.GrpBxLoggingOptions.Controls.Add(Me.PictureBox6)
        Me.GrpBxLoggingOptions.Controls.Add(Me.cmbBxLogLevel)
        Me.GrpBxLoggingOptions.Controls.Add(Me.Label9)
        Me.GrpBxLoggingOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxLoggingOptions.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
        Me.GrpBxLoggingOptions.Location = New System.Drawing.Point(3, 345)
        Me.GrpBxLoggingOptions.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.GrpBxLoggingOptions.Name = "GrpBxLoggingOptions"
        Me.GrpBxLoggingOptions.Size = New System.Drawing.Size(697, 113)
        Me.GrpBxLoggingOptions.TabIndex = 3
        Me.GrpBxLoggingOptions.TabStop = False
        Me.GrpBxLoggingOptions.Text = "Logging Options "
        '
        'btnCollectLogs
        '
        Me.btnCollectLogs.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCollectLogs.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCollectLogs.Location = New System.Drawing.Point(557, 64)
        Me.btnCollectLogs.Name = "btnCollectLogs"
        Me.btnCollectLogs.Size = New System.Drawing.Size(134, 27)
        Me.btnCollectLogs.TabIndex = 6
        Me.btnCollectLogs.Text = "Collect &Logs"
        Me.btnCollectLogs.UseVisualStyleBackColor = True
        '
        'NupLogMaxCount
        '
        Me.NupLogMaxCount.AccessibleName = "Number of logs to retain"
        Me.NupLogMaxCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.NupLogMaxCount.Location = New System.Drawing.Point(332, 36)
        Me.NupLogMaxCount.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.NupLogMaxCount.Minimum = New Decimal(New Integer() {2, 0, 0, 0})
        Me.NupLogMaxCount.Name = "NupLogMaxCount"
        Me.NupLogMaxCount.Size = New System.Drawing.Size(41, 21)
        Me.NupLogMaxCount.TabIndex = 2
        Me.NupLogMaxCount.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'Label45
        '
        Me.Label45.AutoSize = True
        Me.Label45.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label45.Location = New System.Drawing.Point(238, 39)
        Me.Label45.Name = "Label45"
        Me.Label45.Size = New System.Drawing.Size(86, 15)
        Me.Label45.TabIndex = 12
        Me.Label45.Text = "Logs to Retain"
        '
        'NupLogMaxSize
        '
        Me.NupLogMaxSize.AccessibleName = "Max log size in megabytes"
        Me.NupLogMaxSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.NupLogMaxSize.Location = New System.Drawing.Point(332, 67)
        Me.NupLogMaxSize.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.NupLogMaxSize.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NupLogMaxSize.Name = "NupLogMaxSize"
        Me.NupLogMaxSize.Size = New System.Drawing.Size(41, 21)
        Me.NupLogMaxSize.TabIndex = 3
        Me.NupLogMaxSize.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label34.Location = New System.Drawing.Point(238, 70)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(93, 15)
        Me.Label34.TabIndex = 2
        Me.Label34.Text = "Max Size in MB"
        '
        'btnOpenWsyncmgrLog
        '
        Me.btnOpenWsyncmgrLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOpenWsyncmgrLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnOpenWsyncmgrLog.Location = New System.Drawing.Point(557, 31)
        Me.btnOpenWsyncmgrLog.Name = "btnOpenWsyncmgrLog"
        Me.btnOpenWsyncmgrLog.Size = New System.Drawing.Size(134, 27)
        Me.btnOpenWsyncmgrLog.TabIndex = 5
        Me.btnOpenWsyncmgrLog.Text = "Open &wsyncmgr.log"
        Me.btnOpenWsyncmgrLog.UseVisualStyleBackColor = True
        Me.btnOpenWsyncmgrLog.Visible = False
        '
        'btnOpenLogFile
        '
        Me.btnOpenLogFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOpenLogFile.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnOpenLogFile.Location = New System.Drawing.Point(417, 64)
        Me.btnOpenLogFile.Name = "btnOpenLogFile"
        Me.btnOpenLogFile.Size = New System.Drawing.Size(134, 27)
        Me.btnOpenLogFile.TabIndex = 4
        Me.btnOpenLogFile.Text = "&Open RallaTix.log"
        Me.btnOpenLogFile.UseVisualStyleBackColor = True
        '
        'PictureBox6
        '
        Me.PictureBox6.Image = My.Resources.Resources.LogFileOpen
        Me.PictureBox6.Location = New System.Drawing.Point(7, 38)
        Me.PictureBox6.Name = "PictureBox6"
        Me.PictureBox6.Size = New System.Drawing.Size(56, 55)
        Me.PictureBox6.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox6.TabIndex = 11
        Me.PictureBox6.TabStop = False
        '
        'cmbBxLogLevel
        '
        Me.cmbBxLogLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBxLogLevel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.cmbBxLogLevel.FormattingEnabled = True
        Me.cmbBxLogLevel.ItemHeight = 15
        Me.cmbBxLogLevel.Items.AddRange(New Object() {"Debug", "Information"})
        Me.cmbBxLogLevel.Location = New System.Drawing.Point(73, 67)
        Me.cmbBxLogLevel.Name = "cmbBxLogLevel"
        Me.cmbBxLogLevel.Size = New System.Drawing.Size(159, 23)
        Me.cmbBxLogLevel.TabIndex = 1
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label9.Location = New System.Drawing.Point(70, 38)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(90, 15)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Logging Level: "
        '
        'tabWsus
        '
        Me.tabWsus.Controls.Add(Me.Updates_HideUnSelected)
        Me.tabWsus.Controls.Add(Me.ExpandCollapseUpdatesCB)
        Me.tabWsus.Controls.Add(Me.BtnShowWsusOptions)
        Me.tabWsus.Controls.Add(Me.ChkBxEnableWsusUpdates)
        Me.tabWsus.Controls.Add(Me.BtnCveImport)
        Me.tabWsus.Controls.Add(Me.btnScanSCCM)
        Me.tabWsus.Controls.Add(Me.btnSearchProducts)
        Me.tabWsus.Controls.Add(Me.trvVendors)
        Me.tabWsus.Location = New System.Drawing.Point(4, 24)
        Me.tabWsus.Name = "tabWsus"
        Me.tabWsus.Padding = New System.Windows.Forms.Padding(3)
        Me.tabWsus.Size = New System.Drawing.Size(709, 466)
        Me.tabWsus.TabIndex = 3
        Me.tabWsus.Text = "Updates"
        Me.tabWsus.UseVisualStyleBackColor = True
        '
        'Updates_HideUnSelected
        '
        Me.Updates_HideUnSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Updates_HideUnSelected.Appearance = System.Windows.Forms.Appearance.Button
        Me.Updates_HideUnSelected.AutoSize = True
        Me.Updates_HideUnSelected.BackColor = System.Drawing.Color.Transparent
        Me.Updates_HideUnSelected.BackgroundImage = My.Resources.Resources.Icon___Show_Selected
        Me.Updates_HideUnSelected.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.Updates_HideUnSelected.FlatAppearance.BorderColor = System.Drawing.SystemColors.Window
        Me.Updates_HideUnSelected.FlatAppearance.BorderSize = 0
        Me.Updates_HideUnSelected.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Updates_HideUnSelected.Location = New System.Drawing.Point(660, 76)
        Me.Updates_HideUnSelected.MaximumSize = New System.Drawing.Size(36, 36)
        Me.Updates_HideUnSelected.MinimumSize = New System.Drawing.Size(36, 36)
        Me.Updates_HideUnSelected.Name = "Updates_HideUnSelected"
        Me.Updates_HideUnSelected.Size = New System.Drawing.Size(36, 36)
        Me.Updates_HideUnSelected.TabIndex = 15
        Me.Updates_HideUnSelected.UseVisualStyleBackColor = False
        '
        'ExpandCollapseUpdatesCB
        '
        Me.ExpandCollapseUpdatesCB.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExpandCollapseUpdatesCB.Appearance = System.Windows.Forms.Appearance.Button
        Me.ExpandCollapseUpdatesCB.AutoSize = True
        Me.ExpandCollapseUpdatesCB.BackgroundImage = My.Resources.Resources.Icon___Expand_List
        Me.ExpandCollapseUpdatesCB.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ExpandCollapseUpdatesCB.FlatAppearance.BorderSize = 0
        Me.ExpandCollapseUpdatesCB.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ExpandCollapseUpdatesCB.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ExpandCollapseUpdatesCB.Location = New System.Drawing.Point(660, 34)
        Me.ExpandCollapseUpdatesCB.MaximumSize = New System.Drawing.Size(36, 36)
        Me.ExpandCollapseUpdatesCB.MinimumSize = New System.Drawing.Size(36, 36)
        Me.ExpandCollapseUpdatesCB.Name = "ExpandCollapseUpdatesCB"
        Me.ExpandCollapseUpdatesCB.Size = New System.Drawing.Size(36, 36)
        Me.ExpandCollapseUpdatesCB.TabIndex = 14
        Me.toolTipExpandAll.SetToolTip(Me.ExpandCollapseUpdatesCB, "Expand All")
        Me.ExpandCollapseUpdatesCB.UseVisualStyleBackColor = True
        '
        'BtnShowWsusOptions
        '
        Me.BtnShowWsusOptions.Location = New System.Drawing.Point(350, 3)
        Me.BtnShowWsusOptions.Name = "BtnShowWsusOptions"
        Me.BtnShowWsusOptions.Size = New System.Drawing.Size(75, 23)
        Me.BtnShowWsusOptions.TabIndex = 6
        Me.BtnShowWsusOptions.Text = "&Options…"
        Me.BtnShowWsusOptions.UseVisualStyleBackColor = True
        '
        'ChkBxEnableWsusUpdates
        '
        Me.ChkBxEnableWsusUpdates.AutoSize = True
        Me.ChkBxEnableWsusUpdates.Location = New System.Drawing.Point(8, 6)
        Me.ChkBxEnableWsusUpdates.Name = "ChkBxEnableWsusUpdates"
        Me.ChkBxEnableWsusUpdates.Size = New System.Drawing.Size(242, 19)
        Me.ChkBxEnableWsusUpdates.TabIndex = 5
        Me.ChkBxEnableWsusUpdates.Text = "&Enable publishing of third-party updates"
        Me.ChkBxEnableWsusUpdates.UseVisualStyleBackColor = True
        '
        'BtnCveImport
        '
        Me.BtnCveImport.AccessibleName = "Open CVE Import Wizard"
        Me.BtnCveImport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCveImport.BackColor = System.Drawing.Color.Transparent
        Me.BtnCveImport.BackgroundImage = My.Resources.Resources.CVE_Import_darkblue_64
        Me.BtnCveImport.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnCveImport.Enabled = False
        Me.BtnCveImport.FlatAppearance.BorderSize = 0
        Me.BtnCveImport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnCveImport.Location = New System.Drawing.Point(660, 337)
        Me.BtnCveImport.Name = "BtnCveImport"
        Me.BtnCveImport.Size = New System.Drawing.Size(36, 36)
        Me.BtnCveImport.TabIndex = 3
        Me.BtnCveImport.UseVisualStyleBackColor = False
        '
        'btnScanSCCM
        '
        Me.btnScanSCCM.AccessibleName = "Open Configuration Manager Database Scan Wizard"
        Me.btnScanSCCM.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnScanSCCM.BackColor = System.Drawing.Color.Transparent
        Me.btnScanSCCM.BackgroundImage = My.Resources.Resources.Icon___Database_Scan
        Me.btnScanSCCM.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnScanSCCM.FlatAppearance.BorderSize = 0
        Me.btnScanSCCM.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnScanSCCM.Location = New System.Drawing.Point(660, 379)
        Me.btnScanSCCM.Name = "btnScanSCCM"
        Me.btnScanSCCM.Size = New System.Drawing.Size(36, 36)
        Me.btnScanSCCM.TabIndex = 3
        Me.btnScanSCCM.UseVisualStyleBackColor = False
        '
        'btnSearchProducts
        '
        Me.btnSearchProducts.AccessibleName = "Search Updates"
        Me.btnSearchProducts.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSearchProducts.BackColor = System.Drawing.Color.Transparent
        Me.btnSearchProducts.BackgroundImage = My.Resources.Resources.Icon___Search
        Me.btnSearchProducts.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnSearchProducts.Enabled = False
        Me.btnSearchProducts.FlatAppearance.BorderSize = 0
        Me.btnSearchProducts.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSearchProducts.Location = New System.Drawing.Point(660, 421)
        Me.btnSearchProducts.Name = "btnSearchProducts"
        Me.btnSearchProducts.Size = New System.Drawing.Size(36, 36)
        Me.btnSearchProducts.TabIndex = 4
        Me.btnSearchProducts.UseVisualStyleBackColor = False
        '
        'trvVendors
        '
        Me.trvVendors.AccessibleDescription = resources.GetString("trvVendors.AccessibleDescription")
        Me.trvVendors.AccessibleName = "Software Updates Treeview"
        Me.trvVendors.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trvVendors.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        Me.trvVendors.Enabled = False
        Me.trvVendors.HideSelection = False
        Me.trvVendors.Location = New System.Drawing.Point(3, 31)
        Me.trvVendors.Name = "trvVendors"
        Me.trvVendors.ShowNodeToolTips = True
        Me.trvVendors.Size = New System.Drawing.Size(646, 429)
        Me.trvVendors.TabIndex = 0
        '
        'TabSccm
        '
        Me.TabSccm.Controls.Add(Me.btnOpenSccmAppManager)
        Me.TabSccm.Controls.Add(Me.ExpandCollapseCB)
        Me.TabSccm.Controls.Add(Me.CfgMgr_HideUnSelected)
        Me.TabSccm.Controls.Add(Me.btnRefreshTreeviewsConfigMgrApps)
        Me.TabSccm.Controls.Add(Me.btnScanConfigMgr)
        Me.TabSccm.Controls.Add(Me.btnShowBaseInstallOptions)
        Me.TabSccm.Controls.Add(Me.btnSearchInstallableApps)
        Me.TabSccm.Controls.Add(Me.btnCopyUpdatableProductsToSccm)
        Me.TabSccm.Controls.Add(Me.chkBxCreateSccmApps)
        Me.TabSccm.Controls.Add(Me.trvBaseInstall)
        Me.TabSccm.Location = New System.Drawing.Point(4, 24)
        Me.TabSccm.Name = "TabSccm"
        Me.TabSccm.Padding = New System.Windows.Forms.Padding(3)
        Me.TabSccm.Size = New System.Drawing.Size(709, 466)
        Me.TabSccm.TabIndex = 8
        Me.TabSccm.Text = "ConfigMgr Apps"
        Me.TabSccm.UseVisualStyleBackColor = True
        '
        'btnOpenSccmAppManager
        '
        Me.btnOpenSccmAppManager.AccessibleName = "Open ConfigMgr App Manager"
        Me.btnOpenSccmAppManager.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOpenSccmAppManager.BackColor = System.Drawing.SystemColors.Window
        Me.btnOpenSccmAppManager.BackgroundImage = My.Resources.Resources.Icon___ConfigMgrAppManager
        Me.btnOpenSccmAppManager.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnOpenSccmAppManager.FlatAppearance.BorderSize = 0
        Me.btnOpenSccmAppManager.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOpenSccmAppManager.Location = New System.Drawing.Point(660, 337)
        Me.btnOpenSccmAppManager.Name = "btnOpenSccmAppManager"
        Me.btnOpenSccmAppManager.Size = New System.Drawing.Size(36, 36)
        Me.btnOpenSccmAppManager.TabIndex = 14
        Me.btnOpenSccmAppManager.UseVisualStyleBackColor = False
        '
        'ExpandCollapseCB
        '
        Me.ExpandCollapseCB.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExpandCollapseCB.Appearance = System.Windows.Forms.Appearance.Button
        Me.ExpandCollapseCB.AutoSize = True
        Me.ExpandCollapseCB.BackgroundImage = My.Resources.Resources.Icon___Expand_List
        Me.ExpandCollapseCB.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ExpandCollapseCB.FlatAppearance.BorderSize = 0
        Me.ExpandCollapseCB.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ExpandCollapseCB.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ExpandCollapseCB.Location = New System.Drawing.Point(660, 34)
        Me.ExpandCollapseCB.MaximumSize = New System.Drawing.Size(36, 36)
        Me.ExpandCollapseCB.MinimumSize = New System.Drawing.Size(36, 36)
        Me.ExpandCollapseCB.Name = "ExpandCollapseCB"
        Me.ExpandCollapseCB.Size = New System.Drawing.Size(36, 36)
        Me.ExpandCollapseCB.TabIndex = 13
        Me.toolTipExpandAll.SetToolTip(Me.ExpandCollapseCB, "Expand All")
        Me.ExpandCollapseCB.UseVisualStyleBackColor = True
        '
        'CfgMgr_HideUnSelected
        '
        Me.CfgMgr_HideUnSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CfgMgr_HideUnSelected.Appearance = System.Windows.Forms.Appearance.Button
        Me.CfgMgr_HideUnSelected.AutoSize = True
        Me.CfgMgr_HideUnSelected.BackColor = System.Drawing.Color.Transparent
        Me.CfgMgr_HideUnSelected.BackgroundImage = My.Resources.Resources.Icon___Show_Selected
        Me.CfgMgr_HideUnSelected.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.CfgMgr_HideUnSelected.FlatAppearance.BorderColor = System.Drawing.SystemColors.Window
        Me.CfgMgr_HideUnSelected.FlatAppearance.BorderSize = 0
        Me.CfgMgr_HideUnSelected.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CfgMgr_HideUnSelected.Location = New System.Drawing.Point(660, 76)
        Me.CfgMgr_HideUnSelected.MaximumSize = New System.Drawing.Size(36, 36)
        Me.CfgMgr_HideUnSelected.MinimumSize = New System.Drawing.Size(36, 36)
        Me.CfgMgr_HideUnSelected.Name = "CfgMgr_HideUnSelected"
        Me.CfgMgr_HideUnSelected.Size = New System.Drawing.Size(36, 36)
        Me.CfgMgr_HideUnSelected.TabIndex = 12
        Me.CfgMgr_HideUnSelected.UseVisualStyleBackColor = False
        '
        'btnRefreshTreeviewsConfigMgrApps
        '
        Me.btnRefreshTreeviewsConfigMgrApps.AccessibleName = "Refresh Treeviews"
        Me.btnRefreshTreeviewsConfigMgrApps.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRefreshTreeviewsConfigMgrApps.BackColor = System.Drawing.Color.Transparent
        Me.btnRefreshTreeviewsConfigMgrApps.BackgroundImage = My.Resources.Resources.Icon___Refresh_List
        Me.btnRefreshTreeviewsConfigMgrApps.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnRefreshTreeviewsConfigMgrApps.FlatAppearance.BorderSize = 0
        Me.btnRefreshTreeviewsConfigMgrApps.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRefreshTreeviewsConfigMgrApps.Location = New System.Drawing.Point(660, 379)
        Me.btnRefreshTreeviewsConfigMgrApps.Name = "btnRefreshTreeviewsConfigMgrApps"
        Me.btnRefreshTreeviewsConfigMgrApps.Size = New System.Drawing.Size(36, 36)
        Me.btnRefreshTreeviewsConfigMgrApps.TabIndex = 11
        Me.btnRefreshTreeviewsConfigMgrApps.UseVisualStyleBackColor = False
        '
        'btnScanConfigMgr
        '
        Me.btnScanConfigMgr.AccessibleName = "Open Configuration Manager Database Scan Wizard"
        Me.btnScanConfigMgr.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnScanConfigMgr.BackColor = System.Drawing.Color.Transparent
        Me.btnScanConfigMgr.BackgroundImage = My.Resources.Resources.Icon___Database_Scan
        Me.btnScanConfigMgr.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnScanConfigMgr.FlatAppearance.BorderSize = 0
        Me.btnScanConfigMgr.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnScanConfigMgr.Location = New System.Drawing.Point(660, 295)
        Me.btnScanConfigMgr.Name = "btnScanConfigMgr"
        Me.btnScanConfigMgr.Size = New System.Drawing.Size(36, 36)
        Me.btnScanConfigMgr.TabIndex = 7
        Me.btnScanConfigMgr.UseVisualStyleBackColor = False
        '
        'btnShowBaseInstallOptions
        '
        Me.btnShowBaseInstallOptions.Enabled = False
        Me.btnShowBaseInstallOptions.Location = New System.Drawing.Point(350, 3)
        Me.btnShowBaseInstallOptions.Name = "btnShowBaseInstallOptions"
        Me.btnShowBaseInstallOptions.Size = New System.Drawing.Size(75, 23)
        Me.btnShowBaseInstallOptions.TabIndex = 1
        Me.btnShowBaseInstallOptions.Text = "&Options…"
        Me.btnShowBaseInstallOptions.UseVisualStyleBackColor = True
        '
        'btnSearchInstallableApps
        '
        Me.btnSearchInstallableApps.AccessibleName = "Search Configuration Manager Apps"
        Me.btnSearchInstallableApps.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSearchInstallableApps.BackColor = System.Drawing.Color.Transparent
        Me.btnSearchInstallableApps.BackgroundImage = My.Resources.Resources.Icon___Search
        Me.btnSearchInstallableApps.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnSearchInstallableApps.Enabled = False
        Me.btnSearchInstallableApps.FlatAppearance.BorderSize = 0
        Me.btnSearchInstallableApps.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSearchInstallableApps.Location = New System.Drawing.Point(660, 421)
        Me.btnSearchInstallableApps.Name = "btnSearchInstallableApps"
        Me.btnSearchInstallableApps.Size = New System.Drawing.Size(36, 36)
        Me.btnSearchInstallableApps.TabIndex = 6
        Me.btnSearchInstallableApps.UseVisualStyleBackColor = False
        '
        'btnCopyUpdatableProductsToSccm
        '
        Me.btnCopyUpdatableProductsToSccm.AccessibleName = "Copy Updates To Configuration Manager"
        Me.btnCopyUpdatableProductsToSccm.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCopyUpdatableProductsToSccm.BackColor = System.Drawing.Color.Transparent
        Me.btnCopyUpdatableProductsToSccm.BackgroundImage = My.Resources.Resources.Icon___Copy_Apps
        Me.btnCopyUpdatableProductsToSccm.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnCopyUpdatableProductsToSccm.Enabled = False
        Me.btnCopyUpdatableProductsToSccm.FlatAppearance.BorderSize = 0
        Me.btnCopyUpdatableProductsToSccm.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCopyUpdatableProductsToSccm.Location = New System.Drawing.Point(660, 253)
        Me.btnCopyUpdatableProductsToSccm.Name = "btnCopyUpdatableProductsToSccm"
        Me.btnCopyUpdatableProductsToSccm.Size = New System.Drawing.Size(36, 36)
        Me.btnCopyUpdatableProductsToSccm.TabIndex = 5
        Me.btnCopyUpdatableProductsToSccm.UseVisualStyleBackColor = False
        '
        'chkBxCreateSccmApps
        '
        Me.chkBxCreateSccmApps.AutoSize = True
        Me.chkBxCreateSccmApps.Location = New System.Drawing.Point(8, 6)
        Me.chkBxCreateSccmApps.Name = "chkBxCreateSccmApps"
        Me.chkBxCreateSccmApps.Size = New System.Drawing.Size(336, 19)
        Me.chkBxCreateSccmApps.TabIndex = 0
        Me.chkBxCreateSccmApps.Text = "&Enable creation of applications in Configuration Manager"
        Me.chkBxCreateSccmApps.UseVisualStyleBackColor = True
        '
        'trvBaseInstall
        '
        Me.trvBaseInstall.AccessibleDescription = resources.GetString("trvBaseInstall.AccessibleDescription")
        Me.trvBaseInstall.AccessibleName = "Configuration Manager Application Treeview"
        Me.trvBaseInstall.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trvBaseInstall.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        Me.trvBaseInstall.Enabled = False
        Me.trvBaseInstall.Location = New System.Drawing.Point(3, 31)
        Me.trvBaseInstall.Name = "trvBaseInstall"
        Me.trvBaseInstall.ShowNodeToolTips = True
        Me.trvBaseInstall.Size = New System.Drawing.Size(646, 429)
        Me.trvBaseInstall.TabIndex = 2
        '
        'TabIntuneApps
        '
        Me.TabIntuneApps.Controls.Add(Me.ExpandCollapseIntuneCB)
        Me.TabIntuneApps.Controls.Add(Me.Intune_HideUnSelected)
        Me.TabIntuneApps.Controls.Add(Me.btnRefreshTreeviewsIntuneApps)
        Me.TabIntuneApps.Controls.Add(Me.BtnIntuneAppManager)
        Me.TabIntuneApps.Controls.Add(Me.BtnScanIntuneApps)
        Me.TabIntuneApps.Controls.Add(Me.ChkBxCreateIntuneApps)
        Me.TabIntuneApps.Controls.Add(Me.BtnSearchIntuneApps)
        Me.TabIntuneApps.Controls.Add(Me.BtnCopyUpdatableProductsToIntuneApps)
        Me.TabIntuneApps.Controls.Add(Me.TrvIntuneApps)
        Me.TabIntuneApps.Location = New System.Drawing.Point(4, 24)
        Me.TabIntuneApps.Name = "TabIntuneApps"
        Me.TabIntuneApps.Padding = New System.Windows.Forms.Padding(3)
        Me.TabIntuneApps.Size = New System.Drawing.Size(709, 466)
        Me.TabIntuneApps.TabIndex = 9
        Me.TabIntuneApps.Text = "Intune Apps"
        Me.TabIntuneApps.UseVisualStyleBackColor = True
        '
        'ExpandCollapseIntuneCB
        '
        Me.ExpandCollapseIntuneCB.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExpandCollapseIntuneCB.Appearance = System.Windows.Forms.Appearance.Button
        Me.ExpandCollapseIntuneCB.AutoSize = True
        Me.ExpandCollapseIntuneCB.BackgroundImage = My.Resources.Resources.Icon___Expand_List
        Me.ExpandCollapseIntuneCB.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ExpandCollapseIntuneCB.FlatAppearance.BorderSize = 0
        Me.ExpandCollapseIntuneCB.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ExpandCollapseIntuneCB.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ExpandCollapseIntuneCB.Location = New System.Drawing.Point(660, 33)
        Me.ExpandCollapseIntuneCB.MaximumSize = New System.Drawing.Size(36, 36)
        Me.ExpandCollapseIntuneCB.MinimumSize = New System.Drawing.Size(36, 36)
        Me.ExpandCollapseIntuneCB.Name = "ExpandCollapseIntuneCB"
        Me.ExpandCollapseIntuneCB.Size = New System.Drawing.Size(36, 36)
        Me.ExpandCollapseIntuneCB.TabIndex = 14
        Me.toolTipExpandAll.SetToolTip(Me.ExpandCollapseIntuneCB, "Expand All")
        Me.ExpandCollapseIntuneCB.UseVisualStyleBackColor = True
        '
        'Intune_HideUnSelected
        '
        Me.Intune_HideUnSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Intune_HideUnSelected.Appearance = System.Windows.Forms.Appearance.Button
        Me.Intune_HideUnSelected.AutoSize = True
        Me.Intune_HideUnSelected.BackgroundImage = My.Resources.Resources.Icon___Show_Selected
        Me.Intune_HideUnSelected.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.Intune_HideUnSelected.FlatAppearance.BorderSize = 0
        Me.Intune_HideUnSelected.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Intune_HideUnSelected.Location = New System.Drawing.Point(660, 75)
        Me.Intune_HideUnSelected.MaximumSize = New System.Drawing.Size(36, 36)
        Me.Intune_HideUnSelected.MinimumSize = New System.Drawing.Size(36, 36)
        Me.Intune_HideUnSelected.Name = "Intune_HideUnSelected"
        Me.Intune_HideUnSelected.Size = New System.Drawing.Size(36, 36)
        Me.Intune_HideUnSelected.TabIndex = 13
        Me.Intune_HideUnSelected.UseVisualStyleBackColor = True
        '
        'btnRefreshTreeviewsIntuneApps
        '
        Me.btnRefreshTreeviewsIntuneApps.AccessibleName = "Refresh Treeviews"
        Me.btnRefreshTreeviewsIntuneApps.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRefreshTreeviewsIntuneApps.BackColor = System.Drawing.Color.Transparent
        Me.btnRefreshTreeviewsIntuneApps.BackgroundImage = My.Resources.Resources.Icon___Refresh_List
        Me.btnRefreshTreeviewsIntuneApps.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnRefreshTreeviewsIntuneApps.FlatAppearance.BorderSize = 0
        Me.btnRefreshTreeviewsIntuneApps.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRefreshTreeviewsIntuneApps.Location = New System.Drawing.Point(660, 379)
        Me.btnRefreshTreeviewsIntuneApps.Name = "btnRefreshTreeviewsIntuneApps"
        Me.btnRefreshTreeviewsIntuneApps.Size = New System.Drawing.Size(36, 36)
        Me.btnRefreshTreeviewsIntuneApps.TabIndex = 9
        Me.btnRefreshTreeviewsIntuneApps.UseVisualStyleBackColor = False
        '
        'BtnIntuneAppManager
        '
        Me.BtnIntuneAppManager.AccessibleName = "Open Intune Application Manager"
        Me.BtnIntuneAppManager.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnIntuneAppManager.BackColor = System.Drawing.Color.Transparent
        Me.BtnIntuneAppManager.BackgroundImage = My.Resources.Resources.Icon___Manage_Intune_Apps
        Me.BtnIntuneAppManager.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnIntuneAppManager.FlatAppearance.BorderSize = 0
        Me.BtnIntuneAppManager.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnIntuneAppManager.Location = New System.Drawing.Point(660, 337)
        Me.BtnIntuneAppManager.Name = "BtnIntuneAppManager"
        Me.BtnIntuneAppManager.Size = New System.Drawing.Size(36, 36)
        Me.BtnIntuneAppManager.TabIndex = 7
        Me.BtnIntuneAppManager.UseVisualStyleBackColor = False
        '
        'BtnScanIntuneApps
        '
        Me.BtnScanIntuneApps.AccessibleName = "Scan Intune for detected applications"
        Me.BtnScanIntuneApps.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnScanIntuneApps.BackColor = System.Drawing.Color.Transparent
        Me.BtnScanIntuneApps.BackgroundImage = My.Resources.Resources.Icon___Database_Scan
        Me.BtnScanIntuneApps.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnScanIntuneApps.FlatAppearance.BorderSize = 0
        Me.BtnScanIntuneApps.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnScanIntuneApps.Location = New System.Drawing.Point(660, 295)
        Me.BtnScanIntuneApps.Name = "BtnScanIntuneApps"
        Me.BtnScanIntuneApps.Size = New System.Drawing.Size(36, 36)
        Me.BtnScanIntuneApps.TabIndex = 6
        Me.BtnScanIntuneApps.UseVisualStyleBackColor = False
        '
        'ChkBxCreateIntuneApps
        '
        Me.ChkBxCreateIntuneApps.AutoSize = True
        Me.ChkBxCreateIntuneApps.Location = New System.Drawing.Point(8, 6)
        Me.ChkBxCreateIntuneApps.Name = "ChkBxCreateIntuneApps"
        Me.ChkBxCreateIntuneApps.Size = New System.Drawing.Size(335, 19)
        Me.ChkBxCreateIntuneApps.TabIndex = 0
        Me.ChkBxCreateIntuneApps.Text = "&Enable creation of Win32 applications in Microsoft Intune"
        Me.ChkBxCreateIntuneApps.UseVisualStyleBackColor = True
        '
        'BtnSearchIntuneApps
        '
        Me.BtnSearchIntuneApps.AccessibleName = "Search Intune Applications"
        Me.BtnSearchIntuneApps.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnSearchIntuneApps.BackColor = System.Drawing.Color.Transparent
        Me.BtnSearchIntuneApps.BackgroundImage = My.Resources.Resources.Icon___Search
        Me.BtnSearchIntuneApps.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnSearchIntuneApps.Enabled = False
        Me.BtnSearchIntuneApps.FlatAppearance.BorderSize = 0
        Me.BtnSearchIntuneApps.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnSearchIntuneApps.Location = New System.Drawing.Point(660, 421)
        Me.BtnSearchIntuneApps.Name = "BtnSearchIntuneApps"
        Me.BtnSearchIntuneApps.Size = New System.Drawing.Size(36, 36)
        Me.BtnSearchIntuneApps.TabIndex = 8
        Me.BtnSearchIntuneApps.UseVisualStyleBackColor = False
        '
        'BtnCopyUpdatableProductsToIntuneApps
        '
        Me.BtnCopyUpdatableProductsToIntuneApps.AccessibleName = "Copy Updates to Intune Applications"
        Me.BtnCopyUpdatableProductsToIntuneApps.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCopyUpdatableProductsToIntuneApps.BackColor = System.Drawing.Color.Transparent
        Me.BtnCopyUpdatableProductsToIntuneApps.BackgroundImage = My.Resources.Resources.Icon___Copy_Apps
        Me.BtnCopyUpdatableProductsToIntuneApps.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnCopyUpdatableProductsToIntuneApps.Enabled = False
        Me.BtnCopyUpdatableProductsToIntuneApps.FlatAppearance.BorderSize = 0
        Me.BtnCopyUpdatableProductsToIntuneApps.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnCopyUpdatableProductsToIntuneApps.Location = New System.Drawing.Point(660, 253)
        Me.BtnCopyUpdatableProductsToIntuneApps.Name = "BtnCopyUpdatableProductsToIntuneApps"
        Me.BtnCopyUpdatableProductsToIntuneApps.Size = New System.Drawing.Size(36, 36)
        Me.BtnCopyUpdatableProductsToIntuneApps.TabIndex = 5
        Me.BtnCopyUpdatableProductsToIntuneApps.UseVisualStyleBackColor = False
        '
        'TrvIntuneApps
        '
        Me.TrvIntuneApps.AccessibleDescription = resources.GetString("TrvIntuneApps.AccessibleDescription")
        Me.TrvIntuneApps.AccessibleName = "Intune Applications Treeview"
        Me.TrvIntuneApps.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TrvIntuneApps.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        Me.TrvIntuneApps.Enabled = False
        Me.TrvIntuneApps.Location = New System.Drawing.Point(3, 31)
        Me.TrvIntuneApps.Name = "TrvIntuneApps"
        Me.TrvIntuneApps.ShowNodeToolTips = True
        Me.TrvIntuneApps.Size = New System.Drawing.Size(646, 429)
        Me.TrvIntuneApps.TabIndex = 2
        '
        'TabIntuneUpdates
        '
        Me.TabIntuneUpdates.Controls.Add(Me.ExpandCollapseIntuneUpdatesCB)
        Me.TabIntuneUpdates.Controls.Add(Me.IntuneUpdates_HideUnSelected)
        Me.TabIntuneUpdates.Controls.Add(Me.BtnIntuneUpdateManager)
        Me.TabIntuneUpdates.Controls.Add(Me.btnRefreshTreeviewsIntuneUpdates)
        Me.TabIntuneUpdates.Controls.Add(Me.BtnScanIntuneUpdates)
        Me.TabIntuneUpdates.Controls.Add(Me.ChkBxCreateIntuneUpdates)
        Me.TabIntuneUpdates.Controls.Add(Me.BtnSearchIntuneUpdates)
        Me.TabIntuneUpdates.Controls.Add(Me.BtnCopyIntuneAppProductsToIntuneUpdates)
        Me.TabIntuneUpdates.Controls.Add(Me.TrvIntuneUpdates)
        Me.TabIntuneUpdates.Location = New System.Drawing.Point(4, 24)
        Me.TabIntuneUpdates.Name = "TabIntuneUpdates"
        Me.TabIntuneUpdates.Padding = New System.Windows.Forms.Padding(3)
        Me.TabIntuneUpdates.Size = New System.Drawing.Size(709, 466)
        Me.TabIntuneUpdates.TabIndex = 10
        Me.TabIntuneUpdates.Text = "Intune Updates"
        Me.TabIntuneUpdates.UseVisualStyleBackColor = True
        '
        'ExpandCollapseIntuneUpdatesCB
        '
        Me.ExpandCollapseIntuneUpdatesCB.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ExpandCollapseIntuneUpdatesCB.Appearance = System.Windows.Forms.Appearance.Button
        Me.ExpandCollapseIntuneUpdatesCB.AutoSize = True
        Me.ExpandCollapseIntuneUpdatesCB.BackgroundImage = My.Resources.Resources.Icon___Expand_List
        Me.ExpandCollapseIntuneUpdatesCB.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ExpandCollapseIntuneUpdatesCB.FlatAppearance.BorderSize = 0
        Me.ExpandCollapseIntuneUpdatesCB.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ExpandCollapseIntuneUpdatesCB.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ExpandCollapseIntuneUpdatesCB.Location = New System.Drawing.Point(660, 33)
        Me.ExpandCollapseIntuneUpdatesCB.MaximumSize = New System.Drawing.Size(36, 36)
        Me.ExpandCollapseIntuneUpdatesCB.MinimumSize = New System.Drawing.Size(36, 36)
        Me.ExpandCollapseIntuneUpdatesCB.Name = "ExpandCollapseIntuneUpdatesCB"
        Me.ExpandCollapseIntuneUpdatesCB.Size = New System.Drawing.Size(36, 36)
        Me.ExpandCollapseIntuneUpdatesCB.TabIndex = 15
        Me.toolTipExpandAll.SetToolTip(Me.ExpandCollapseIntuneUpdatesCB, "Expand All")
        Me.ExpandCollapseIntuneUpdatesCB.UseVisualStyleBackColor = True
        '
        'IntuneUpdates_HideUnSelected
        '
        Me.IntuneUpdates_HideUnSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.IntuneUpdates_HideUnSelected.Appearance = System.Windows.Forms.Appearance.Button
        Me.IntuneUpdates_HideUnSelected.AutoSize = True
        Me.IntuneUpdates_HideUnSelected.BackgroundImage = My.Resources.Resources.Icon___Show_Selected
        Me.IntuneUpdates_HideUnSelected.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.IntuneUpdates_HideUnSelected.FlatAppearance.BorderSize = 0
        Me.IntuneUpdates_HideUnSelected.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.IntuneUpdates_HideUnSelected.Location = New System.Drawing.Point(660, 75)
        Me.IntuneUpdates_HideUnSelected.MaximumSize = New System.Drawing.Size(36, 36)
        Me.IntuneUpdates_HideUnSelected.MinimumSize = New System.Drawing.Size(36, 36)
        Me.IntuneUpdates_HideUnSelected.Name = "IntuneUpdates_HideUnSelected"
        Me.IntuneUpdates_HideUnSelected.Size = New System.Drawing.Size(36, 36)
        Me.IntuneUpdates_HideUnSelected.TabIndex = 14
        Me.IntuneUpdates_HideUnSelected.UseVisualStyleBackColor = True
        '
        'BtnIntuneUpdateManager
        '
        Me.BtnIntuneUpdateManager.AccessibleName = "Open Intune Application Manager"
        Me.BtnIntuneUpdateManager.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnIntuneUpdateManager.BackColor = System.Drawing.Color.Transparent
        Me.BtnIntuneUpdateManager.BackgroundImage = My.Resources.Resources.Icon___Manage_Intune_Apps
        Me.BtnIntuneUpdateManager.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnIntuneUpdateManager.FlatAppearance.BorderSize = 0
        Me.BtnIntuneUpdateManager.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnIntuneUpdateManager.Location = New System.Drawing.Point(660, 337)
        Me.BtnIntuneUpdateManager.Name = "BtnIntuneUpdateManager"
        Me.BtnIntuneUpdateManager.Size = New System.Drawing.Size(36, 36)
        Me.BtnIntuneUpdateManager.TabIndex = 7
        Me.BtnIntuneUpdateManager.UseVisualStyleBackColor = False
        '
        'btnRefreshTreeviewsIntuneUpdates
        '
        Me.btnRefreshTreeviewsIntuneUpdates.AccessibleName = "Refresh Treeviews"
        Me.btnRefreshTreeviewsIntuneUpdates.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRefreshTreeviewsIntuneUpdates.BackColor = System.Drawing.Color.Transparent
        Me.btnRefreshTreeviewsIntuneUpdates.BackgroundImage = My.Resources.Resources.Icon___Refresh_List
        Me.btnRefreshTreeviewsIntuneUpdates.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnRefreshTreeviewsIntuneUpdates.FlatAppearance.BorderSize = 0
        Me.btnRefreshTreeviewsIntuneUpdates.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRefreshTreeviewsIntuneUpdates.Location = New System.Drawing.Point(660, 379)
        Me.btnRefreshTreeviewsIntuneUpdates.Name = "btnRefreshTreeviewsIntuneUpdates"
        Me.btnRefreshTreeviewsIntuneUpdates.Size = New System.Drawing.Size(36, 36)
        Me.btnRefreshTreeviewsIntuneUpdates.TabIndex = 11
        Me.btnRefreshTreeviewsIntuneUpdates.UseVisualStyleBackColor = False
        '
        'BtnScanIntuneUpdates
        '
        Me.BtnScanIntuneUpdates.AccessibleName = "Scan Intune for detected applications"
        Me.BtnScanIntuneUpdates.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnScanIntuneUpdates.BackColor = System.Drawing.Color.Transparent
        Me.BtnScanIntuneUpdates.BackgroundImage = My.Resources.Resources.Icon___Database_Scan
        Me.BtnScanIntuneUpdates.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnScanIntuneUpdates.FlatAppearance.BorderSize = 0
        Me.BtnScanIntuneUpdates.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnScanIntuneUpdates.Location = New System.Drawing.Point(660, 295)
        Me.BtnScanIntuneUpdates.Name = "BtnScanIntuneUpdates"
        Me.BtnScanIntuneUpdates.Size = New System.Drawing.Size(36, 36)
        Me.BtnScanIntuneUpdates.TabIndex = 6
        Me.BtnScanIntuneUpdates.UseVisualStyleBackColor = False
        '
        'ChkBxCreateIntuneUpdates
        '
        Me.ChkBxCreateIntuneUpdates.AutoSize = True
        Me.ChkBxCreateIntuneUpdates.Location = New System.Drawing.Point(8, 6)
        Me.ChkBxCreateIntuneUpdates.Name = "ChkBxCreateIntuneUpdates"
        Me.ChkBxCreateIntuneUpdates.Size = New System.Drawing.Size(313, 19)
        Me.ChkBxCreateIntuneUpdates.TabIndex = 0
        Me.ChkBxCreateIntuneUpdates.Text = "&Enable creation of Win32 updates in Microsoft Intune"
        Me.ChkBxCreateIntuneUpdates.UseVisualStyleBackColor = True
        '
        'BtnSearchIntuneUpdates
        '
        Me.BtnSearchIntuneUpdates.AccessibleName = "Search Intune Updates"
        Me.BtnSearchIntuneUpdates.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnSearchIntuneUpdates.BackColor = System.Drawing.Color.Transparent
        Me.BtnSearchIntuneUpdates.BackgroundImage = My.Resources.Resources.Icon___Search
        Me.BtnSearchIntuneUpdates.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnSearchIntuneUpdates.Enabled = False
        Me.BtnSearchIntuneUpdates.FlatAppearance.BorderSize = 0
        Me.BtnSearchIntuneUpdates.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnSearchIntuneUpdates.Location = New System.Drawing.Point(660, 421)
        Me.BtnSearchIntuneUpdates.Name = "BtnSearchIntuneUpdates"
        Me.BtnSearchIntuneUpdates.Size = New System.Drawing.Size(36, 36)
        Me.BtnSearchIntuneUpdates.TabIndex = 8
        Me.BtnSearchIntuneUpdates.UseVisualStyleBackColor = False
        '
        'BtnCopyIntuneAppProductsToIntuneUpdates
        '
        Me.BtnCopyIntuneAppProductsToIntuneUpdates.AccessibleName = "Copy Intune Applications to Intune Updates"
        Me.BtnCopyIntuneAppProductsToIntuneUpdates.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCopyIntuneAppProductsToIntuneUpdates.BackColor = System.Drawing.Color.Transparent
        Me.BtnCopyIntuneAppProductsToIntuneUpdates.BackgroundImage = My.Resources.Resources.Icon___Copy_Apps
        Me.BtnCopyIntuneAppProductsToIntuneUpdates.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnCopyIntuneAppProductsToIntuneUpdates.Enabled = False
        Me.BtnCopyIntuneAppProductsToIntuneUpdates.FlatAppearance.BorderSize = 0
        Me.BtnCopyIntuneAppProductsToIntuneUpdates.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnCopyIntuneAppProductsToIntuneUpdates.Location = New System.Drawing.Point(660, 253)
        Me.BtnCopyIntuneAppProductsToIntuneUpdates.Name = "BtnCopyIntuneAppProductsToIntuneUpdates"
        Me.BtnCopyIntuneAppProductsToIntuneUpdates.Size = New System.Drawing.Size(36, 36)
        Me.BtnCopyIntuneAppProductsToIntuneUpdates.TabIndex = 5
        Me.BtnCopyIntuneAppProductsToIntuneUpdates.UseVisualStyleBackColor = False
        '
        'TrvIntuneUpdates
        '
        Me.TrvIntuneUpdates.AccessibleDescription = resources.GetString("TrvIntuneUpdates.AccessibleDescription")
        Me.TrvIntuneUpdates.AccessibleName = "Intune Updates Treeview"
        Me.TrvIntuneUpdates.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TrvIntuneUpdates.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        Me.TrvIntuneUpdates.Enabled = False
        Me.TrvIntuneUpdates.Location = New System.Drawing.Point(3, 31)
        Me.TrvIntuneUpdates.Name = "TrvIntuneUpdates"
        Me.TrvIntuneUpdates.ShowNodeToolTips = True
        Me.TrvIntuneUpdates.Size = New System.Drawing.Size(646, 429)
        Me.TrvIntuneUpdates.TabIndex = 2
        '
        'tabSchedule
        '
        Me.tabSchedule.Controls.Add(Me.ElementHost2)
        Me.tabSchedule.Location = New System.Drawing.Point(4, 24)
        Me.tabSchedule.Name = "tabSchedule"
        Me.tabSchedule.Padding = New System.Windows.Forms.Padding(3)
        Me.tabSchedule.Size = New System.Drawing.Size(709, 466)
        Me.tabSchedule.TabIndex = 1
        Me.tabSchedule.Text = "Sync Schedule"
        Me.tabSchedule.UseVisualStyleBackColor = True
        '
        'ElementHost2
        '
        Me.ElementHost2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ElementHost2.Location = New System.Drawing.Point(3, 3)
        Me.ElementHost2.Name = "ElementHost2"
        Me.ElementHost2.Size = New System.Drawing.Size(703, 460)
        Me.ElementHost2.TabIndex = 0
        Me.ElementHost2.Text = "ElementHost2"
        Me.ElementHost2.Child = Me.SyncSchedule
        '
        'tabAlerts
        '
        Me.tabAlerts.AutoScroll = True
        Me.tabAlerts.Controls.Add(Me.wpfHostAlertsTab)
        Me.tabAlerts.Location = New System.Drawing.Point(4, 24)
        Me.tabAlerts.Name = "tabAlerts"
        Me.tabAlerts.Padding = New System.Windows.Forms.Padding(3)
        Me.tabAlerts.Size = New System.Drawing.Size(709, 466)
        Me.tabAlerts.TabIndex = 5
        Me.tabAlerts.Text = "Alerts"
        Me.tabAlerts.UseVisualStyleBackColor = True
        '
        'wpfHostAlertsTab
        '
        Me.wpfHostAlertsTab.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wpfHostAlertsTab.Location = New System.Drawing.Point(3, 3)
        Me.wpfHostAlertsTab.Name = "wpfHostAlertsTab"
        Me.wpfHostAlertsTab.Size = New System.Drawing.Size(703, 460)
        Me.wpfHostAlertsTab.TabIndex = 0
        Me.wpfHostAlertsTab.Child = Me.SmtpSettingsView
        '
        'tabAdvanced
        '
        Me.tabAdvanced.Controls.Add(Me.ElementHost1)
        Me.tabAdvanced.Location = New System.Drawing.Point(4, 24)
        Me.tabAdvanced.Name = "tabAdvanced"
        Me.tabAdvanced.Padding = New System.Windows.Forms.Padding(3)
        Me.tabAdvanced.Size = New System.Drawing.Size(709, 466)
        Me.tabAdvanced.TabIndex = 12
        Me.tabAdvanced.Text = "Advanced"
        Me.tabAdvanced.UseVisualStyleBackColor = True
        '
        'ElementHost1
        '
        Me.ElementHost1.AutoSize = True
        Me.ElementHost1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ElementHost1.Location = New System.Drawing.Point(3, 3)
        Me.ElementHost1.Name = "ElementHost1"
        Me.ElementHost1.Size = New System.Drawing.Size(703, 460)
        Me.ElementHost1.TabIndex = 1
        Me.ElementHost1.Child = Me.AdvancedOptions
        '
        'tabCloud
        '
        Me.tabCloud.Controls.Add(Me.cloudElementHost)
        Me.tabCloud.Location = New System.Drawing.Point(4, 24)
        Me.tabCloud.Name = "tabCloud"
        Me.tabCloud.Padding = New System.Windows.Forms.Padding(3)
        Me.tabCloud.Size = New System.Drawing.Size(709, 466)
        Me.tabCloud.TabIndex = 11
        Me.tabCloud.Text = "Cloud"
        Me.tabCloud.UseVisualStyleBackColor = True
        '
        'cloudElementHost
        '
        Me.cloudElementHost.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cloudElementHost.Location = New System.Drawing.Point(3, 3)
        Me.cloudElementHost.Name = "cloudElementHost"
        Me.cloudElementHost.Size = New System.Drawing.Size(703, 460)
        Me.cloudElementHost.TabIndex = 0
        Me.cloudElementHost.Text = "ElementHost3"
        Me.cloudElementHost.Child = Me.CloudView1
        '
        'tabAbout
        '
        Me.tabAbout.Controls.Add(Me.GroupBox14)
        Me.tabAbout.Controls.Add(Me.GroupBox13)
        Me.tabAbout.Controls.Add(Me.GroupBox12)
        Me.tabAbout.Controls.Add(Me.GroupBox11)
        Me.tabAbout.Location = New System.Drawing.Point(4, 24)
        Me.tabAbout.Name = "tabAbout"
        Me.tabAbout.Padding = New System.Windows.Forms.Padding(3)
        Me.tabAbout.Size = New System.Drawing.Size(709, 466)
        Me.tabAbout.TabIndex = 7
        Me.tabAbout.Text = "About"
        Me.tabAbout.UseVisualStyleBackColor = True
        '
        'GroupBox14
        '
        Me.GroupBox14.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox14.Controls.Add(Me.lnkLblRequestNewSoft)
        Me.GroupBox14.Controls.Add(Me.PictureBox15)
        Me.GroupBox14.Controls.Add(Me.Label31)
        Me.GroupBox14.Controls.Add(Me.Label32)
        Me.GroupBox14.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox14.Location = New System.Drawing.Point(6, 329)
        Me.GroupBox14.Name = "GroupBox14"
        Me.GroupBox14.Size = New System.Drawing.Size(697, 79)
        Me.GroupBox14.TabIndex = 3
        Me.GroupBox14.TabStop = False
        Me.GroupBox14.Text = "Application Request? "
        '
        'lnkLblRequestNewSoft
        '
        Me.lnkLblRequestNewSoft.AutoSize = True
        Me.lnkLblRequestNewSoft.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkLblRequestNewSoft.Location = New System.Drawing.Point(406, 50)
        Me.lnkLblRequestNewSoft.Name = "lnkLblRequestNewSoft"
        Me.lnkLblRequestNewSoft.Size = New System.Drawing.Size(132, 15)
        Me.lnkLblRequestNewSoft.TabIndex = 2
        Me.lnkLblRequestNewSoft.TabStop = True
        Me.lnkLblRequestNewSoft.Text = "Request New Software"
        '
        'PictureBox15
        '
        Me.PictureBox15.Image = My.Resources.Resources.about_application_request
        Me.PictureBox15.Location = New System.Drawing.Point(6, 20)
        Me.PictureBox15.Name = "PictureBox15"
        Me.PictureBox15.Size = New System.Drawing.Size(48, 48)
        Me.PictureBox15.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox15.TabIndex = 4
        Me.PictureBox15.TabStop = False
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label31.Location = New System.Drawing.Point(60, 23)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(509, 15)
        Me.Label31.TabIndex = 0
        Me.Label31.Text = "We are always open to adding any new applications that would provide our customer" & _
            "s value. "
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label32.Location = New System.Drawing.Point(60, 50)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(353, 15)
        Me.Label32.TabIndex = 1
        Me.Label32.Text = "Please submit any new application request to our forum thread  "
        '
        'GroupBox13
        '
        Me.GroupBox13.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox13.Controls.Add(Me.lnkLblSupportForum)
        Me.GroupBox13.Controls.Add(Me.PictureBox14)
        Me.GroupBox13.Controls.Add(Me.Label30)
        Me.GroupBox13.Controls.Add(Me.Label29)
        Me.GroupBox13.Controls.Add(Me.lnkLblTechnicalSupport)
        Me.GroupBox13.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox13.Location = New System.Drawing.Point(6, 246)
        Me.GroupBox13.Name = "GroupBox13"
        Me.GroupBox13.Size = New System.Drawing.Size(697, 77)
        Me.GroupBox13.TabIndex = 2
        Me.GroupBox13.TabStop = False
        Me.GroupBox13.Text = "Technical Support "
        '
        'lnkLblSupportForum
        '
        Me.lnkLblSupportForum.AutoSize = True
        Me.lnkLblSupportForum.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkLblSupportForum.Location = New System.Drawing.Point(530, 47)
        Me.lnkLblSupportForum.Name = "lnkLblSupportForum"
        Me.lnkLblSupportForum.Size = New System.Drawing.Size(121, 15)
        Me.lnkLblSupportForum.TabIndex = 3
        Me.lnkLblSupportForum.TabStop = True
        Me.lnkLblSupportForum.Text = "Support Forum Page"
        '
        'PictureBox14
        '
        Me.PictureBox14.Image = My.Resources.Resources.about_tech_support
        Me.PictureBox14.Location = New System.Drawing.Point(6, 20)
        Me.PictureBox14.Name = "PictureBox14"
        Me.PictureBox14.Size = New System.Drawing.Size(48, 48)
        Me.PictureBox14.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox14.TabIndex = 4
        Me.PictureBox14.TabStop = False
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label30.Location = New System.Drawing.Point(60, 47)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(476, 15)
        Me.Label30.TabIndex = 2
        Me.Label30.Text = "You can also search our support forum for common issues and create a support ticke" & _
            "t  "
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label29.Location = New System.Drawing.Point(60, 20)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(421, 15)
        Me.Label29.TabIndex = 0
        Me.Label29.Text = "Having Issues? Please use our technical support contact form to let us know "
        '
        'lnkLblTechnicalSupport
        '
        Me.lnkLblTechnicalSupport.AutoSize = True
        Me.lnkLblTechnicalSupport.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkLblTechnicalSupport.Location = New System.Drawing.Point(478, 18)
        Me.lnkLblTechnicalSupport.Name = "lnkLblTechnicalSupport"
        Me.lnkLblTechnicalSupport.Size = New System.Drawing.Size(138, 15)
        Me.lnkLblTechnicalSupport.TabIndex = 1
        Me.lnkLblTechnicalSupport.TabStop = True
        Me.lnkLblTechnicalSupport.Text = "Technical Support Page"
        '
        'GroupBox12
        '
        Me.GroupBox12.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox12.Controls.Add(Me.lnkLblContactUs)
        Me.GroupBox12.Controls.Add(Me.Label28)
        Me.GroupBox12.Controls.Add(Me.Label27)
        Me.GroupBox12.Controls.Add(Me.PictureBox13)
        Me.GroupBox12.Controls.Add(Me.lnkLblReleaseNote)
        Me.GroupBox12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox12.Location = New System.Drawing.Point(6, 163)
        Me.GroupBox12.Name = "GroupBox12"
        Me.GroupBox12.Size = New System.Drawing.Size(697, 77)
        Me.GroupBox12.TabIndex = 1
        Me.GroupBox12.TabStop = False
        Me.GroupBox12.Text = "Release History "
        '
        'lnkLblContactUs
        '
        Me.lnkLblContactUs.AutoSize = True
        Me.lnkLblContactUs.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkLblContactUs.Location = New System.Drawing.Point(471, 50)
        Me.lnkLblContactUs.Name = "lnkLblContactUs"
        Me.lnkLblContactUs.Size = New System.Drawing.Size(98, 15)
        Me.lnkLblContactUs.TabIndex = 3
        Me.lnkLblContactUs.TabStop = True
        Me.lnkLblContactUs.Text = "Contact Us Page"
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label28.Location = New System.Drawing.Point(57, 50)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(420, 15)
        Me.Label28.TabIndex = 2
        Me.Label28.Text = "If you have any feedback or suggestions, please contact us and let us know!  "
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label27.Location = New System.Drawing.Point(57, 23)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(430, 15)
        Me.Label27.TabIndex = 0
        Me.Label27.Text = "For a full list of our releases and accompanying release notes, please see our "
        '
        'PictureBox13
        '
        Me.PictureBox13.Image = My.Resources.Resources.about_release_history
        Me.PictureBox13.Location = New System.Drawing.Point(3, 20)
        Me.PictureBox13.Name = "PictureBox13"
        Me.PictureBox13.Size = New System.Drawing.Size(48, 48)
        Me.PictureBox13.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox13.TabIndex = 4
        Me.PictureBox13.TabStop = False
        '
        'lnkLblReleaseNote
        '
        Me.lnkLblReleaseNote.AutoSize = True
        Me.lnkLblReleaseNote.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkLblReleaseNote.Location = New System.Drawing.Point(484, 23)
        Me.lnkLblReleaseNote.Name = "lnkLblReleaseNote"
        Me.lnkLblReleaseNote.Size = New System.Drawing.Size(88, 15)
        Me.lnkLblReleaseNote.TabIndex = 1
        Me.lnkLblReleaseNote.TabStop = True
        Me.lnkLblReleaseNote.Text = "Release Notes"
        '
        'GroupBox11
        '
        Me.GroupBox11.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox11.Controls.Add(Me.LblServiceStatus)
        Me.GroupBox11.Controls.Add(Me.LblServiceState)
        Me.GroupBox11.Controls.Add(Me.BtnRestartService)
        Me.GroupBox11.Controls.Add(Me.chkBxInstallPreviewBuilds)
        Me.GroupBox11.Controls.Add(Me.chkBxDisableUpdate)
        Me.GroupBox11.Controls.Add(Me.btnUpgradeNow)
        Me.GroupBox11.Controls.Add(Me.PictureBox12)
        Me.GroupBox11.Controls.Add(Me.Label26)
        Me.GroupBox11.Controls.Add(Me.lblCurrentlyInstalledVersion)
        Me.GroupBox11.Controls.Add(Me.lblLatestVersion)
        Me.GroupBox11.Controls.Add(Me.lblLastCheckForNewVersion)
        Me.GroupBox11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox11.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox11.Name = "GroupBox11"
        Me.GroupBox11.Size = New System.Drawing.Size(697, 151)
        Me.GroupBox11.TabIndex = 0
        Me.GroupBox11.TabStop = False
        Me.GroupBox11.Text = "Version Details "
        '
        'LblServiceStatus
        '
        Me.LblServiceStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblServiceStatus.AutoSize = True
        Me.LblServiceStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblServiceStatus.Location = New System.Drawing.Point(597, 39)
        Me.LblServiceStatus.Name = "LblServiceStatus"
        Me.LblServiceStatus.Size = New System.Drawing.Size(0, 15)
        Me.LblServiceStatus.TabIndex = 8
        '
        'LblServiceState
        '
        Me.LblServiceState.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblServiceState.AutoSize = True
        Me.LblServiceState.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblServiceState.Location = New System.Drawing.Point(560, 39)
        Me.LblServiceState.Name = "LblServiceState"
        Me.LblServiceState.Size = New System.Drawing.Size(38, 15)
        Me.LblServiceState.TabIndex = 8
        Me.LblServiceState.Text = "State:"
        '
        'BtnRestartService
        '
        Me.BtnRestartService.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnRestartService.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnRestartService.Location = New System.Drawing.Point(586, 13)
        Me.BtnRestartService.Name = "BtnRestartService"
        Me.BtnRestartService.Size = New System.Drawing.Size(105, 23)
        Me.BtnRestartService.TabIndex = 6
        Me.BtnRestartService.Text = "&Restart service"
        Me.BtnRestartService.UseVisualStyleBackColor = True
        '
        'chkBxInstallPreviewBuilds
        '
        Me.chkBxInstallPreviewBuilds.AutoSize = True
        Me.chkBxInstallPreviewBuilds.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkBxInstallPreviewBuilds.Location = New System.Drawing.Point(63, 96)
        Me.chkBxInstallPreviewBuilds.Name = "chkBxInstallPreviewBuilds"
        Me.chkBxInstallPreviewBuilds.Size = New System.Drawing.Size(139, 19)
        Me.chkBxInstallPreviewBuilds.TabIndex = 4
        Me.chkBxInstallPreviewBuilds.Text = "Install &preview builds"
        Me.chkBxInstallPreviewBuilds.UseVisualStyleBackColor = True
        '
        'chkBxDisableUpdate
        '
        Me.chkBxDisableUpdate.AutoSize = True
        Me.chkBxDisableUpdate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkBxDisableUpdate.Location = New System.Drawing.Point(63, 71)
        Me.chkBxDisableUpdate.Name = "chkBxDisableUpdate"
        Me.chkBxDisableUpdate.Size = New System.Drawing.Size(257, 19)
        Me.chkBxDisableUpdate.TabIndex = 3
        Me.chkBxDisableUpdate.Text = "&Disable self-updates (Not Recommended)"
        Me.chkBxDisableUpdate.UseVisualStyleBackColor = True
        '
        'btnUpgradeNow
        '
        Me.btnUpgradeNow.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnUpgradeNow.Enabled = False
        Me.btnUpgradeNow.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUpgradeNow.Location = New System.Drawing.Point(586, 122)
        Me.btnUpgradeNow.Name = "btnUpgradeNow"
        Me.btnUpgradeNow.Size = New System.Drawing.Size(105, 23)
        Me.btnUpgradeNow.TabIndex = 7
        Me.btnUpgradeNow.Text = "&Upgrade Now"
        Me.btnUpgradeNow.UseVisualStyleBackColor = True
        '
        'PictureBox12
        '
        Me.PictureBox12.Image = My.Resources.Resources.about_version_details
        Me.PictureBox12.Location = New System.Drawing.Point(6, 20)
        Me.PictureBox12.Name = "PictureBox12"
        Me.PictureBox12.Size = New System.Drawing.Size(48, 48)
        Me.PictureBox12.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox12.TabIndex = 4
        Me.PictureBox12.TabStop = False
        '
        'Label26
        '
        Me.Label26.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label26.AutoSize = True
        Me.Label26.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label26.Location = New System.Drawing.Point(7, 126)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(483, 15)
        Me.Label26.TabIndex = 5
        Me.Label26.Text = "Updates will be automatically installed at the end of each scheduled sync when nee" & _
            "ded."
        '
        'lblCurrentlyInstalledVersion
        '
        Me.lblCurrentlyInstalledVersion.AutoSize = True
        Me.lblCurrentlyInstalledVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCurrentlyInstalledVersion.Location = New System.Drawing.Point(60, 17)
        Me.lblCurrentlyInstalledVersion.Name = "lblCurrentlyInstalledVersion"
        Me.lblCurrentlyInstalledVersion.Size = New System.Drawing.Size(154, 15)
        Me.lblCurrentlyInstalledVersion.TabIndex = 0
        Me.lblCurrentlyInstalledVersion.Text = "Currently Installed Version: "
        '
        'lblLatestVersion
        '
        Me.lblLatestVersion.AutoSize = True
        Me.lblLatestVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLatestVersion.Location = New System.Drawing.Point(60, 35)
        Me.lblLatestVersion.Name = "lblLatestVersion"
        Me.lblLatestVersion.Size = New System.Drawing.Size(142, 15)
        Me.lblLatestVersion.TabIndex = 1
        Me.lblLatestVersion.Text = "Latest Available Version: "
        '
        'lblLastCheckForNewVersion
        '
        Me.lblLastCheckForNewVersion.AutoSize = True
        Me.lblLastCheckForNewVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLastCheckForNewVersion.Location = New System.Drawing.Point(60, 53)
        Me.lblLastCheckForNewVersion.Name = "lblLastCheckForNewVersion"
        Me.lblLastCheckForNewVersion.Size = New System.Drawing.Size(156, 15)
        Me.lblLastCheckForNewVersion.TabIndex = 2
        Me.lblLastCheckForNewVersion.Text = "Last check for new version: "
        '
        'GroupBoxWebhookNotifications
        '
        Me.GroupBoxWebhookNotifications.Location = New System.Drawing.Point(0, 0)
        Me.GroupBoxWebhookNotifications.Name = "GroupBoxWebhookNotifications"
        Me.GroupBoxWebhookNotifications.Size = New System.Drawing.Size(200, 100)
        Me.GroupBoxWebhookNotifications.TabIndex = 0
        Me.GroupBoxWebhookNotifications.TabStop = False
        '
        'pnlWebhookList
        '
        Me.pnlWebhookList.Location = New System.Drawing.Point(0, 0)
        Me.pnlWebhookList.Name = "pnlWebhookList"
        Me.pnlWebhookList.Size = New System.Drawing.Size(200, 100)
        Me.pnlWebhookList.TabIndex = 0
        '
        'wpfHostWebhookList
        '
        Me.wpfHostWebhookList.Location = New System.Drawing.Point(0, 0)
        Me.wpfHostWebhookList.Name = "wpfHostWebhookList"
        Me.wpfHostWebhookList.Size = New System.Drawing.Size(200, 100)
        Me.wpfHostWebhookList.TabIndex = 0
        Me.wpfHostWebhookList.Child = Nothing
        '
        'link_MSTeamsMoreInfo
        '
        Me.link_MSTeamsMoreInfo.Location = New System.Drawing.Point(0, 0)
        Me.link_MSTeamsMoreInfo.Name = "link_MSTeamsMoreInfo"
        Me.link_MSTeamsMoreInfo.Size = New System.Drawing.Size(100, 23)
        Me.link_MSTeamsMoreInfo.TabIndex = 0
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(533, 515)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(87, 27)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOk.Location = New System.Drawing.Point(413, 515)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(114, 27)
        Me.btnOk.TabIndex = 0
        Me.btnOk.Text = "Save and Cl&ose"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnApply
        '
        Me.btnApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnApply.DialogResult = System.Windows.Forms.DialogResult.None
        Me.btnApply.Enabled = False
        Me.btnApply.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnApply.Location = New System.Drawing.Point(626, 515)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(87, 27)
        Me.btnApply.TabIndex = 2
        Me.btnApply.Text = "&Apply"
        Me.btnApply.UseVisualStyleBackColor = True
        '
        'ctxMnuRules
        '
        Me.ctxMnuRules.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ctxMnuRules.Name = "ctxMnuRules"
        Me.ctxMnuRules.ShowCheckMargin = True
        Me.ctxMnuRules.Size = New System.Drawing.Size(83, 4)
        '
        'toolTipCopyUpdatableProducts
        '
        Me.toolTipCopyUpdatableProducts.AutoPopDelay = 8000
        Me.toolTipCopyUpdatableProducts.InitialDelay = 500
        Me.toolTipCopyUpdatableProducts.ReshowDelay = 100
        '
        'toolTipScanIntune
        '
        Me.toolTipScanIntune.AutoPopDelay = 8000
        Me.toolTipScanIntune.InitialDelay = 500
        Me.toolTipScanIntune.ReshowDelay = 100
        '
        'progressBar_Sync
        '
        Me.progressBar_Sync.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.progressBar_Sync.Location = New System.Drawing.Point(6, 515)
        Me.progressBar_Sync.MaximumSize = New System.Drawing.Size(401, 27)
        Me.progressBar_Sync.MinimumSize = New System.Drawing.Size(401, 27)
        Me.progressBar_Sync.Name = "progressBar_Sync"
        Me.progressBar_Sync.Size = New System.Drawing.Size(401, 27)
        Me.progressBar_Sync.TabIndex = 13
        '
        'lblSyncProgress
        '
        Me.lblSyncProgress.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblSyncProgress.AutoSize = True
        Me.lblSyncProgress.Location = New System.Drawing.Point(7, 495)
        Me.lblSyncProgress.MaximumSize = New System.Drawing.Size(700, 20)
        Me.lblSyncProgress.Name = "lblSyncProgress"
        Me.lblSyncProgress.Size = New System.Drawing.Size(114, 15)
        Me.lblSyncProgress.TabIndex = 14
        Me.lblSyncProgress.Text = "No sync in progress"
        '
        'FrmSettings
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(724, 550)
        Me.Controls.Add(Me.progressBar_Sync)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.tabSettings)
        Me.Controls.Add(Me.lblSyncProgress)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(740, 589)
        Me.Name = "FrmSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RallaTix - Publishing Settings"
        Me.tabSettings.ResumeLayout(False)
        Me.tabCatalog.ResumeLayout(False)
        Me.tabCatalog.PerformLayout()
        Me.TblPnlGeneral.ResumeLayout(False)
        Me.TblPnlGeneral.PerformLayout()
        Me.GrpBxLicenseInfo.ResumeLayout(False)
        Me.GrpBxLicenseInfo.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pctBxLicenseStatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpBxUsageStatistics.ResumeLayout(False)
        Me.GrpBxUsageStatistics.PerformLayout()
        Me.GrpBxCertMgmt.ResumeLayout(False)
        Me.GrpBxCertMgmt.PerformLayout()
        CType(Me.pctBxCertStatus, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpBxLoggingOptions.ResumeLayout(False)
        Me.GrpBxLoggingOptions.PerformLayout()
        CType(Me.NupLogMaxCount, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NupLogMaxSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabWsus.ResumeLayout(False)
        Me.tabWsus.PerformLayout()
        Me.TabSccm.ResumeLayout(False)
        Me.TabSccm.PerformLayout()
        Me.TabIntuneApps.ResumeLayout(False)
        Me.TabIntuneApps.PerformLayout()
        Me.TabIntuneUpdates.ResumeLayout(False)
        Me.TabIntuneUpdates.PerformLayout()
        Me.tabSchedule.ResumeLayout(False)
        Me.tabAlerts.ResumeLayout(False)
        Me.tabAdvanced.ResumeLayout(False)
        Me.tabAdvanced.PerformLayout()
        Me.tabCloud.ResumeLayout(False)
        Me.tabAbout.ResumeLayout(False)
        Me.GroupBox14.ResumeLayout(False)
        Me.GroupBox14.PerformLayout()
        CType(Me.PictureBox15, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox13.ResumeLayout(False)
        Me.GroupBox13.PerformLayout()
        CType(Me.PictureBox14, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox12.ResumeLayout(False)
        Me.GroupBox12.PerformLayout()
        CType(Me.PictureBox13, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox11.ResumeLayout(False)
        Me.GroupBox11.PerformLayout()
        CType(Me.PictureBox12, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
