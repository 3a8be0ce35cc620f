Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmWsusOptions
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmWsusOptions))
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.GrpBxAdvWsusRepublishingOptions = New System.Windows.Forms.GroupBox()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.ChkBxRepublishAppendDate = New System.Windows.Forms.CheckBox()
        Me.GrpBxAdvModifyPublishedUpdates = New System.Windows.Forms.GroupBox()
        Me.link_ModifyPublishedUpdatesMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.btnRunWsusModificationWizard = New System.Windows.Forms.Button()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.link_WSUSMaintananceMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.BtnShowUnreferencedFolders = New System.Windows.Forms.Button()
        Me.GrpBxAdvWsusMaintenance = New System.Windows.Forms.GroupBox()
        Me.ChkBxDeleteUnneededUpdateFiles = New System.Windows.Forms.CheckBox()
        Me.ChkBxDeleteOnlyVELVERENUpdates = New System.Windows.Forms.CheckBox()
        Me.ChkBxAutomaticCleanupUpdateFolder = New System.Windows.Forms.CheckBox()
        Me.GrpBxAdvStandaloneWsus = New System.Windows.Forms.GroupBox()
        Me.link_WSUSStandaloneModeMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.btnTestSqlCredentials = New System.Windows.Forms.Button()
        Me.txtBxSqlPassword = New System.Windows.Forms.TextBox()
        Me.txtBxSqlLogin = New System.Windows.Forms.TextBox()
        Me.LblSqlPassword = New System.Windows.Forms.Label()
        Me.LblSqlLogin = New System.Windows.Forms.Label()
        Me.chkBxUseSystemAccount = New System.Windows.Forms.CheckBox()
        Me.chkBxShowUpdates = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.GrpBxAdvTriggerSupSync = New System.Windows.Forms.GroupBox()
        Me.link_SupSyncMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.BtnConfSmsProvConnection = New System.Windows.Forms.Button()
        Me.BtnFullSync = New System.Windows.Forms.Button()
        Me.BtnDeltaSync = New System.Windows.Forms.Button()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.GrpBxAdvComponentMgmt = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblWCMComponentStatus = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnRestartWCM = New System.Windows.Forms.Button()
        Me.btnQueryWCM = New System.Windows.Forms.Button()
        Me.GrpBxAdvConfigMgrProductMgmt = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.dgvProductSelection = New System.Windows.Forms.DataGridView()
        Me.ProductName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ConfigMgr = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.WSUS = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.ConfigMgrId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.WsusId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnRefreshProducts = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.GrpBxAdvWsusRepublishingOptions.SuspendLayout()
        Me.GrpBxAdvModifyPublishedUpdates.SuspendLayout()
        Me.GrpBxAdvWsusMaintenance.SuspendLayout()
        Me.GrpBxAdvStandaloneWsus.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GrpBxAdvTriggerSupSync.SuspendLayout()
        Me.GrpBxAdvComponentMgmt.SuspendLayout()
        Me.GrpBxAdvConfigMgrProductMgmt.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        CType(Me.dgvProductSelection, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(84, 3)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 2
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Location = New System.Drawing.Point(3, 3)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 1
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'GrpBxAdvWsusRepublishingOptions
        '
        Me.GrpBxAdvWsusRepublishingOptions.Controls.Add(Me.Label41)
        Me.GrpBxAdvWsusRepublishingOptions.Controls.Add(Me.Label20)
        Me.GrpBxAdvWsusRepublishingOptions.Controls.Add(Me.ChkBxRepublishAppendDate)
        Me.GrpBxAdvWsusRepublishingOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxAdvWsusRepublishingOptions.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxAdvWsusRepublishingOptions.Location = New System.Drawing.Point(3, 346)
        Me.GrpBxAdvWsusRepublishingOptions.Name = "GrpBxAdvWsusRepublishingOptions"
        Me.GrpBxAdvWsusRepublishingOptions.Size = New System.Drawing.Size(699, 100)
        Me.GrpBxAdvWsusRepublishingOptions.TabIndex = 1
        Me.GrpBxAdvWsusRepublishingOptions.TabStop = False
        Me.GrpBxAdvWsusRepublishingOptions.Text = "Update Republishing Options"
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label41.Location = New System.Drawing.Point(26, 55)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(368, 13)
        Me.Label41.TabIndex = 1
        Me.Label41.Text = "Google Chrome 84.0.4147.105 (x64) – (Republished on 2020-09-22 at 11:52)"
        '
        'Label20
        '
        Me.Label20.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label20.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label20.Location = New System.Drawing.Point(6, 17)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(687, 41)
        Me.Label20.TabIndex = 0
        Me.Label20.Text = resources.GetString("Label20.Text")
        '
        'ChkBxRepublishAppendDate
        '
        Me.ChkBxRepublishAppendDate.AutoSize = True
        Me.ChkBxRepublishAppendDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxRepublishAppendDate.Location = New System.Drawing.Point(6, 76)
        Me.ChkBxRepublishAppendDate.Margin = New System.Windows.Forms.Padding(3, 8, 3, 3)
        Me.ChkBxRepublishAppendDate.Name = "ChkBxRepublishAppendDate"
        Me.ChkBxRepublishAppendDate.Size = New System.Drawing.Size(379, 19)
        Me.ChkBxRepublishAppendDate.TabIndex = 2
        Me.ChkBxRepublishAppendDate.Text = "&Do not append republished updates with a republished datetime."
        Me.ChkBxRepublishAppendDate.UseVisualStyleBackColor = True
        '
        'GrpBxAdvModifyPublishedUpdates
        '
        Me.GrpBxAdvModifyPublishedUpdates.Controls.Add(Me.link_ModifyPublishedUpdatesMoreInfo)
        Me.GrpBxAdvModifyPublishedUpdates.Controls.Add(Me.btnRunWsusModificationWizard)
        Me.GrpBxAdvModifyPublishedUpdates.Controls.Add(Me.Label21)
        Me.GrpBxAdvModifyPublishedUpdates.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxAdvModifyPublishedUpdates.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxAdvModifyPublishedUpdates.Location = New System.Drawing.Point(3, 452)
        Me.GrpBxAdvModifyPublishedUpdates.Name = "GrpBxAdvModifyPublishedUpdates"
        Me.GrpBxAdvModifyPublishedUpdates.Size = New System.Drawing.Size(699, 60)
        Me.GrpBxAdvModifyPublishedUpdates.TabIndex = 2
        Me.GrpBxAdvModifyPublishedUpdates.TabStop = False
        Me.GrpBxAdvModifyPublishedUpdates.Text = "Modify Published Updates "
        '
        'link_ModifyPublishedUpdatesMoreInfo
        '
        Me.link_ModifyPublishedUpdatesMoreInfo.AutoSize = True
        Me.link_ModifyPublishedUpdatesMoreInfo.BackColor = System.Drawing.Color.Transparent
        Me.link_ModifyPublishedUpdatesMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.link_ModifyPublishedUpdatesMoreInfo.Location = New System.Drawing.Point(179, 0)
        Me.link_ModifyPublishedUpdatesMoreInfo.Name = "link_ModifyPublishedUpdatesMoreInfo"
        Me.link_ModifyPublishedUpdatesMoreInfo.Size = New System.Drawing.Size(67, 15)
        Me.link_ModifyPublishedUpdatesMoreInfo.TabIndex = 0
        Me.link_ModifyPublishedUpdatesMoreInfo.TabStop = True
        Me.link_ModifyPublishedUpdatesMoreInfo.Text = "(More Info)"
        '
        'btnRunWsusModificationWizard
        '
        Me.btnRunWsusModificationWizard.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRunWsusModificationWizard.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRunWsusModificationWizard.Location = New System.Drawing.Point(588, 31)
        Me.btnRunWsusModificationWizard.Name = "btnRunWsusModificationWizard"
        Me.btnRunWsusModificationWizard.Size = New System.Drawing.Size(105, 23)
        Me.btnRunWsusModificationWizard.TabIndex = 2
        Me.btnRunWsusModificationWizard.Text = "Run &Wizard…"
        Me.btnRunWsusModificationWizard.UseVisualStyleBackColor = True
        '
        'Label21
        '
        Me.Label21.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label21.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.Location = New System.Drawing.Point(6, 21)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(576, 36)
        Me.Label21.TabIndex = 1
        Me.Label21.Text = "You can use this wizard to modify published third-party updates. You can expire, " & _
    "delete, and change the WSUS console visibility for published updates."
        '
        'link_WSUSMaintananceMoreInfo
        '
        Me.link_WSUSMaintananceMoreInfo.AutoSize = True
        Me.link_WSUSMaintananceMoreInfo.BackColor = System.Drawing.Color.Transparent
        Me.link_WSUSMaintananceMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.link_WSUSMaintananceMoreInfo.Location = New System.Drawing.Point(138, 0)
        Me.link_WSUSMaintananceMoreInfo.Name = "link_WSUSMaintananceMoreInfo"
        Me.link_WSUSMaintananceMoreInfo.Size = New System.Drawing.Size(67, 15)
        Me.link_WSUSMaintananceMoreInfo.TabIndex = 0
        Me.link_WSUSMaintananceMoreInfo.TabStop = True
        Me.link_WSUSMaintananceMoreInfo.Text = "(More Info)"
        '
        'BtnShowUnreferencedFolders
        '
        Me.BtnShowUnreferencedFolders.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnShowUnreferencedFolders.Location = New System.Drawing.Point(6, 25)
        Me.BtnShowUnreferencedFolders.Name = "BtnShowUnreferencedFolders"
        Me.BtnShowUnreferencedFolders.Size = New System.Drawing.Size(330, 23)
        Me.BtnShowUnreferencedFolders.TabIndex = 1
        Me.BtnShowUnreferencedFolders.Text = "Show &unreferenced WSUS folders…"
        Me.BtnShowUnreferencedFolders.UseVisualStyleBackColor = True
        '
        'GrpBxAdvWsusMaintenance
        '
        Me.GrpBxAdvWsusMaintenance.Controls.Add(Me.ChkBxDeleteUnneededUpdateFiles)
        Me.GrpBxAdvWsusMaintenance.Controls.Add(Me.ChkBxDeleteOnlyVELVERENUpdates)
        Me.GrpBxAdvWsusMaintenance.Controls.Add(Me.ChkBxAutomaticCleanupUpdateFolder)
        Me.GrpBxAdvWsusMaintenance.Controls.Add(Me.link_WSUSMaintananceMoreInfo)
        Me.GrpBxAdvWsusMaintenance.Controls.Add(Me.BtnShowUnreferencedFolders)
        Me.GrpBxAdvWsusMaintenance.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxAdvWsusMaintenance.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxAdvWsusMaintenance.Location = New System.Drawing.Point(3, 518)
        Me.GrpBxAdvWsusMaintenance.Name = "GrpBxAdvWsusMaintenance"
        Me.GrpBxAdvWsusMaintenance.Size = New System.Drawing.Size(699, 128)
        Me.GrpBxAdvWsusMaintenance.TabIndex = 3
        Me.GrpBxAdvWsusMaintenance.TabStop = False
        Me.GrpBxAdvWsusMaintenance.Text = "WSUS Maintenance  "
        '
        'ChkBxDeleteUnneededUpdateFiles
        '
        Me.ChkBxDeleteUnneededUpdateFiles.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ChkBxDeleteUnneededUpdateFiles.AutoSize = True
        Me.ChkBxDeleteUnneededUpdateFiles.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxDeleteUnneededUpdateFiles.Location = New System.Drawing.Point(6, 104)
        Me.ChkBxDeleteUnneededUpdateFiles.Name = "ChkBxDeleteUnneededUpdateFiles"
        Me.ChkBxDeleteUnneededUpdateFiles.Size = New System.Drawing.Size(541, 19)
        Me.ChkBxDeleteUnneededUpdateFiles.TabIndex = 4
        Me.ChkBxDeleteUnneededUpdateFiles.Text = "Automatically run the &Unneeded updates files clean action in the WSUS Server Cle" & _
    "anup Wizard"
        Me.ChkBxDeleteUnneededUpdateFiles.UseVisualStyleBackColor = True
        '
        'ChkBxDeleteOnlyVELVERENUpdates
        '
        Me.ChkBxDeleteOnlyVELVERENUpdates.AutoSize = True
        Me.ChkBxDeleteOnlyVELVERENUpdates.Checked = True
        Me.ChkBxDeleteOnlyVELVERENUpdates.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkBxDeleteOnlyVELVERENUpdates.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxDeleteOnlyVELVERENUpdates.Location = New System.Drawing.Point(29, 79)
        Me.ChkBxDeleteOnlyVELVERENUpdates.Name = "ChkBxDeleteOnlyVELVERENUpdates"
        Me.ChkBxDeleteOnlyVELVERENUpdates.Size = New System.Drawing.Size(316, 19)
        Me.ChkBxDeleteOnlyVELVERENUpdates.TabIndex = 3
        Me.ChkBxDeleteOnlyVELVERENUpdates.Text = "Only &delete declined RallaTix third-party updates."
        Me.ChkBxDeleteOnlyVELVERENUpdates.UseVisualStyleBackColor = True
        '
        'ChkBxAutomaticCleanupUpdateFolder
        '
        Me.ChkBxAutomaticCleanupUpdateFolder.AutoSize = True
        Me.ChkBxAutomaticCleanupUpdateFolder.Checked = True
        Me.ChkBxAutomaticCleanupUpdateFolder.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkBxAutomaticCleanupUpdateFolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkBxAutomaticCleanupUpdateFolder.Location = New System.Drawing.Point(6, 54)
        Me.ChkBxAutomaticCleanupUpdateFolder.Name = "ChkBxAutomaticCleanupUpdateFolder"
        Me.ChkBxAutomaticCleanupUpdateFolder.Size = New System.Drawing.Size(644, 19)
        Me.ChkBxAutomaticCleanupUpdateFolder.TabIndex = 2
        Me.ChkBxAutomaticCleanupUpdateFolder.Text = "Enable the &automatic deletion and cleanup of the UpdateServicesPackages folder fo" & _
    "r declined third-party updates."
        Me.ChkBxAutomaticCleanupUpdateFolder.UseVisualStyleBackColor = True
        '
        'GrpBxAdvStandaloneWsus
        '
        Me.GrpBxAdvStandaloneWsus.Controls.Add(Me.link_WSUSStandaloneModeMoreInfo)
        Me.GrpBxAdvStandaloneWsus.Controls.Add(Me.btnTestSqlCredentials)
        Me.GrpBxAdvStandaloneWsus.Controls.Add(Me.txtBxSqlPassword)
        Me.GrpBxAdvStandaloneWsus.Controls.Add(Me.txtBxSqlLogin)
        Me.GrpBxAdvStandaloneWsus.Controls.Add(Me.LblSqlPassword)
        Me.GrpBxAdvStandaloneWsus.Controls.Add(Me.LblSqlLogin)
        Me.GrpBxAdvStandaloneWsus.Controls.Add(Me.chkBxUseSystemAccount)
        Me.GrpBxAdvStandaloneWsus.Controls.Add(Me.chkBxShowUpdates)
        Me.GrpBxAdvStandaloneWsus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxAdvStandaloneWsus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxAdvStandaloneWsus.Location = New System.Drawing.Point(3, 652)
        Me.GrpBxAdvStandaloneWsus.Name = "GrpBxAdvStandaloneWsus"
        Me.GrpBxAdvStandaloneWsus.Size = New System.Drawing.Size(699, 124)
        Me.GrpBxAdvStandaloneWsus.TabIndex = 4
        Me.GrpBxAdvStandaloneWsus.TabStop = False
        Me.GrpBxAdvStandaloneWsus.Text = "Standalone WSUS Mode "
        '
        'link_WSUSStandaloneModeMoreInfo
        '
        Me.link_WSUSStandaloneModeMoreInfo.AutoSize = True
        Me.link_WSUSStandaloneModeMoreInfo.BackColor = System.Drawing.Color.Transparent
        Me.link_WSUSStandaloneModeMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.link_WSUSStandaloneModeMoreInfo.Location = New System.Drawing.Point(170, 0)
        Me.link_WSUSStandaloneModeMoreInfo.Name = "link_WSUSStandaloneModeMoreInfo"
        Me.link_WSUSStandaloneModeMoreInfo.Size = New System.Drawing.Size(67, 15)
        Me.link_WSUSStandaloneModeMoreInfo.TabIndex = 0
        Me.link_WSUSStandaloneModeMoreInfo.TabStop = True
        Me.link_WSUSStandaloneModeMoreInfo.Text = "(More Info)"
        '
        'btnTestSqlCredentials
        '
        Me.btnTestSqlCredentials.Enabled = False
        Me.btnTestSqlCredentials.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTestSqlCredentials.Location = New System.Drawing.Point(586, 72)
        Me.btnTestSqlCredentials.Name = "btnTestSqlCredentials"
        Me.btnTestSqlCredentials.Size = New System.Drawing.Size(89, 23)
        Me.btnTestSqlCredentials.TabIndex = 7
        Me.btnTestSqlCredentials.Text = "&Test"
        Me.btnTestSqlCredentials.UseVisualStyleBackColor = True
        '
        'txtBxSqlPassword
        '
        Me.txtBxSqlPassword.AccessibleName = "SQL Login Password"
        Me.txtBxSqlPassword.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtBxSqlPassword.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtBxSqlPassword.Enabled = False
        Me.txtBxSqlPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxSqlPassword.Location = New System.Drawing.Point(413, 73)
        Me.txtBxSqlPassword.Name = "txtBxSqlPassword"
        Me.txtBxSqlPassword.Size = New System.Drawing.Size(167, 21)
        Me.txtBxSqlPassword.TabIndex = 6
        Me.txtBxSqlPassword.UseSystemPasswordChar = True
        '
        'txtBxSqlLogin
        '
        Me.txtBxSqlLogin.AccessibleName = "SQL Login Username"
        Me.txtBxSqlLogin.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtBxSqlLogin.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtBxSqlLogin.Enabled = False
        Me.txtBxSqlLogin.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxSqlLogin.Location = New System.Drawing.Point(127, 73)
        Me.txtBxSqlLogin.Name = "txtBxSqlLogin"
        Me.txtBxSqlLogin.Size = New System.Drawing.Size(168, 21)
        Me.txtBxSqlLogin.TabIndex = 4
        '
        'LblSqlPassword
        '
        Me.LblSqlPassword.AutoSize = True
        Me.LblSqlPassword.Enabled = False
        Me.LblSqlPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblSqlPassword.Location = New System.Drawing.Point(313, 76)
        Me.LblSqlPassword.Name = "LblSqlPassword"
        Me.LblSqlPassword.Size = New System.Drawing.Size(94, 15)
        Me.LblSqlPassword.TabIndex = 5
        Me.LblSqlPassword.Text = "SQL Password: "
        '
        'LblSqlLogin
        '
        Me.LblSqlLogin.AutoSize = True
        Me.LblSqlLogin.Enabled = False
        Me.LblSqlLogin.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblSqlLogin.Location = New System.Drawing.Point(50, 76)
        Me.LblSqlLogin.Name = "LblSqlLogin"
        Me.LblSqlLogin.Size = New System.Drawing.Size(71, 15)
        Me.LblSqlLogin.TabIndex = 3
        Me.LblSqlLogin.Text = "SQL Login: "
        '
        'chkBxUseSystemAccount
        '
        Me.chkBxUseSystemAccount.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkBxUseSystemAccount.Enabled = False
        Me.chkBxUseSystemAccount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkBxUseSystemAccount.Location = New System.Drawing.Point(53, 47)
        Me.chkBxUseSystemAccount.Name = "chkBxUseSystemAccount"
        Me.chkBxUseSystemAccount.Size = New System.Drawing.Size(593, 20)
        Me.chkBxUseSystemAccount.TabIndex = 2
        Me.chkBxUseSystemAccount.Text = "Use &SYSTEM account when connecting to the SQL database or define a custom accoun" & _
    "t below."
        Me.chkBxUseSystemAccount.UseVisualStyleBackColor = True
        '
        'chkBxShowUpdates
        '
        Me.chkBxShowUpdates.AutoSize = True
        Me.chkBxShowUpdates.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkBxShowUpdates.Location = New System.Drawing.Point(9, 22)
        Me.chkBxShowUpdates.Name = "chkBxShowUpdates"
        Me.chkBxShowUpdates.Size = New System.Drawing.Size(574, 19)
        Me.chkBxShowUpdates.TabIndex = 1
        Me.chkBxShowUpdates.Text = "Make updates appear in the &WSUS console. This option isn't needed if using Confi" & _
    "guration Manager."
        Me.chkBxShowUpdates.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.GrpBxAdvTriggerSupSync, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.GrpBxAdvStandaloneWsus, 0, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.GrpBxAdvWsusRepublishingOptions, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.GrpBxAdvWsusMaintenance, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.GrpBxAdvModifyPublishedUpdates, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.GrpBxAdvComponentMgmt, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.GrpBxAdvConfigMgrProductMgmt, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 7
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 140.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(705, 779)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'GrpBxAdvTriggerSupSync
        '
        Me.GrpBxAdvTriggerSupSync.Controls.Add(Me.link_SupSyncMoreInfo)
        Me.GrpBxAdvTriggerSupSync.Controls.Add(Me.BtnConfSmsProvConnection)
        Me.GrpBxAdvTriggerSupSync.Controls.Add(Me.BtnFullSync)
        Me.GrpBxAdvTriggerSupSync.Controls.Add(Me.BtnDeltaSync)
        Me.GrpBxAdvTriggerSupSync.Controls.Add(Me.Label35)
        Me.GrpBxAdvTriggerSupSync.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxAdvTriggerSupSync.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxAdvTriggerSupSync.Location = New System.Drawing.Point(3, 3)
        Me.GrpBxAdvTriggerSupSync.Name = "GrpBxAdvTriggerSupSync"
        Me.GrpBxAdvTriggerSupSync.Size = New System.Drawing.Size(699, 91)
        Me.GrpBxAdvTriggerSupSync.TabIndex = 0
        Me.GrpBxAdvTriggerSupSync.TabStop = False
        Me.GrpBxAdvTriggerSupSync.Text = "Trigger a Software Update Point Sync "
        '
        'link_SupSyncMoreInfo
        '
        Me.link_SupSyncMoreInfo.AutoSize = True
        Me.link_SupSyncMoreInfo.BackColor = System.Drawing.Color.Transparent
        Me.link_SupSyncMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.link_SupSyncMoreInfo.Location = New System.Drawing.Point(251, 0)
        Me.link_SupSyncMoreInfo.Name = "link_SupSyncMoreInfo"
        Me.link_SupSyncMoreInfo.Size = New System.Drawing.Size(67, 15)
        Me.link_SupSyncMoreInfo.TabIndex = 0
        Me.link_SupSyncMoreInfo.TabStop = True
        Me.link_SupSyncMoreInfo.Text = "(More Info)"
        '
        'BtnConfSmsProvConnection
        '
        Me.BtnConfSmsProvConnection.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnConfSmsProvConnection.Location = New System.Drawing.Point(450, 61)
        Me.BtnConfSmsProvConnection.Name = "BtnConfSmsProvConnection"
        Me.BtnConfSmsProvConnection.Size = New System.Drawing.Size(225, 23)
        Me.BtnConfSmsProvConnection.TabIndex = 4
        Me.BtnConfSmsProvConnection.Text = "&Configure SMS Provider connection…"
        Me.BtnConfSmsProvConnection.UseVisualStyleBackColor = True
        '
        'BtnFullSync
        '
        Me.BtnFullSync.Enabled = False
        Me.BtnFullSync.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnFullSync.Location = New System.Drawing.Point(228, 61)
        Me.BtnFullSync.Name = "BtnFullSync"
        Me.BtnFullSync.Size = New System.Drawing.Size(215, 23)
        Me.BtnFullSync.TabIndex = 3
        Me.BtnFullSync.Text = "Perform &full synchronization"
        Me.BtnFullSync.UseVisualStyleBackColor = True
        '
        'BtnDeltaSync
        '
        Me.BtnDeltaSync.Enabled = False
        Me.BtnDeltaSync.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnDeltaSync.Location = New System.Drawing.Point(5, 61)
        Me.BtnDeltaSync.Name = "BtnDeltaSync"
        Me.BtnDeltaSync.Size = New System.Drawing.Size(215, 23)
        Me.BtnDeltaSync.TabIndex = 2
        Me.BtnDeltaSync.Text = "Perform &delta synchronization"
        Me.BtnDeltaSync.UseVisualStyleBackColor = True
        '
        'Label35
        '
        Me.Label35.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label35.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label35.Location = New System.Drawing.Point(7, 20)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(686, 38)
        Me.Label35.TabIndex = 1
        Me.Label35.Text = "Trigger a ConfigMgr software update sync. This synchronization pulls metadata tha" & _
    "t meets the configured criteria from the upstream WSUS server or from Microsoft " & _
    "Update."
        '
        'GrpBxAdvComponentMgmt
        '
        Me.GrpBxAdvComponentMgmt.Controls.Add(Me.Label2)
        Me.GrpBxAdvComponentMgmt.Controls.Add(Me.lblWCMComponentStatus)
        Me.GrpBxAdvComponentMgmt.Controls.Add(Me.Label1)
        Me.GrpBxAdvComponentMgmt.Controls.Add(Me.btnRestartWCM)
        Me.GrpBxAdvComponentMgmt.Controls.Add(Me.btnQueryWCM)
        Me.GrpBxAdvComponentMgmt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxAdvComponentMgmt.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxAdvComponentMgmt.Location = New System.Drawing.Point(3, 240)
        Me.GrpBxAdvComponentMgmt.Name = "GrpBxAdvComponentMgmt"
        Me.GrpBxAdvComponentMgmt.Size = New System.Drawing.Size(699, 100)
        Me.GrpBxAdvComponentMgmt.TabIndex = 5
        Me.GrpBxAdvComponentMgmt.TabStop = False
        Me.GrpBxAdvComponentMgmt.Text = "ConfigMgr Component Management"
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(6, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(687, 52)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = resources.GetString("Label2.Text")
        '
        'lblWCMComponentStatus
        '
        Me.lblWCMComponentStatus.AutoSize = True
        Me.lblWCMComponentStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWCMComponentStatus.Location = New System.Drawing.Point(138, 76)
        Me.lblWCMComponentStatus.Name = "lblWCMComponentStatus"
        Me.lblWCMComponentStatus.Size = New System.Drawing.Size(60, 13)
        Me.lblWCMComponentStatus.TabIndex = 3
        Me.lblWCMComponentStatus.Text = "Unknown"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(7, 76)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(127, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "WCM Component Status:"
        '
        'btnRestartWCM
        '
        Me.btnRestartWCM.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRestartWCM.Location = New System.Drawing.Point(600, 71)
        Me.btnRestartWCM.Name = "btnRestartWCM"
        Me.btnRestartWCM.Size = New System.Drawing.Size(75, 23)
        Me.btnRestartWCM.TabIndex = 1
        Me.btnRestartWCM.Text = "&Restart"
        Me.btnRestartWCM.UseVisualStyleBackColor = True
        '
        'btnQueryWCM
        '
        Me.btnQueryWCM.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnQueryWCM.Location = New System.Drawing.Point(519, 71)
        Me.btnQueryWCM.Name = "btnQueryWCM"
        Me.btnQueryWCM.Size = New System.Drawing.Size(75, 23)
        Me.btnQueryWCM.TabIndex = 0
        Me.btnQueryWCM.Text = "&Query"
        Me.btnQueryWCM.UseVisualStyleBackColor = True
        '
        'GrpBxAdvConfigMgrProductMgmt
        '
        Me.GrpBxAdvConfigMgrProductMgmt.Controls.Add(Me.TableLayoutPanel2)
        Me.GrpBxAdvConfigMgrProductMgmt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxAdvConfigMgrProductMgmt.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxAdvConfigMgrProductMgmt.Location = New System.Drawing.Point(3, 100)
        Me.GrpBxAdvConfigMgrProductMgmt.Name = "GrpBxAdvConfigMgrProductMgmt"
        Me.GrpBxAdvConfigMgrProductMgmt.Size = New System.Drawing.Size(699, 134)
        Me.GrpBxAdvConfigMgrProductMgmt.TabIndex = 6
        Me.GrpBxAdvConfigMgrProductMgmt.TabStop = False
        Me.GrpBxAdvConfigMgrProductMgmt.Text = "ConfigMgr Product Management"
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.btnRefreshProducts, 1, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.dgvProductSelection, 0, 0)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 2
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(693, 115)
        Me.TableLayoutPanel2.TabIndex = 0
        '
        'dgvProductSelection
        '
        Me.dgvProductSelection.AllowUserToAddRows = False
        Me.dgvProductSelection.AllowUserToDeleteRows = False
        Me.dgvProductSelection.AllowUserToOrderColumns = True
        Me.dgvProductSelection.AllowUserToResizeRows = False
        Me.dgvProductSelection.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvProductSelection.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ProductName, Me.ConfigMgr, Me.WSUS, Me.ConfigMgrId, Me.WsusId})
        Me.TableLayoutPanel2.SetColumnSpan(Me.dgvProductSelection, 2)
        Me.dgvProductSelection.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvProductSelection.Location = New System.Drawing.Point(3, 3)
        Me.dgvProductSelection.Name = "dgvProductSelection"
        Me.dgvProductSelection.ReadOnly = True
        Me.dgvProductSelection.RowHeadersVisible = False
        Me.dgvProductSelection.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvProductSelection.Size = New System.Drawing.Size(687, 80)
        Me.dgvProductSelection.TabIndex = 0
        '
        'ProductName
        '
        Me.ProductName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ProductName.HeaderText = "Product Name"
        Me.ProductName.Name = "ProductName"
        Me.ProductName.Width = 100
        Me.ProductName.ReadOnly = True
        '
        'ConfigMgr
        '
        Me.ConfigMgr.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.ConfigMgr.HeaderText = "Selected In ConfigMgr"
        Me.ConfigMgr.MinimumWidth = 118
        Me.ConfigMgr.Name = "ConfigMgr"
        Me.ConfigMgr.ReadOnly = True
        Me.ConfigMgr.Width = 125
        '
        'WSUS
        '
        Me.WSUS.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.WSUS.HeaderText = "Selected In WSUS"
        Me.WSUS.MinimumWidth = 103
        Me.WSUS.Name = "WSUS"
        Me.WSUS.ReadOnly = True
        Me.WSUS.Width = 103
        '
        'ConfigMgrId
        '
        Me.ConfigMgrId.HeaderText = "ConfigMgrId"
        Me.ConfigMgrId.Name = "ConfigMgrId"
        Me.ConfigMgrId.ReadOnly = True
        Me.ConfigMgrId.Visible = False
        '
        'WsusId
        '
        Me.WsusId.HeaderText = "WsusId"
        Me.WsusId.Name = "WsusId"
        Me.WsusId.ReadOnly = True
        Me.WsusId.Visible = False
        '
        'btnRefreshProducts
        '
        Me.btnRefreshProducts.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRefreshProducts.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRefreshProducts.Location = New System.Drawing.Point(615, 89)
        Me.btnRefreshProducts.Name = "btnRefreshProducts"
        Me.btnRefreshProducts.Size = New System.Drawing.Size(75, 23)
        Me.btnRefreshProducts.TabIndex = 1
        Me.btnRefreshProducts.Text = "&Refresh"
        Me.btnRefreshProducts.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.AutoScroll = True
        Me.Panel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Panel1.Controls.Add(Me.TableLayoutPanel1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(705, 779)
        Me.Panel1.TabIndex = 3
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.AutoSize = True
        Me.TableLayoutPanel3.ColumnCount = 1
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.Panel1, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.FlowLayoutPanel1, 0, 1)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 2
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(711, 820)
        Me.TableLayoutPanel3.TabIndex = 4
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.FlowLayoutPanel1.AutoSize = True
        Me.FlowLayoutPanel1.Controls.Add(Me.BtnOk)
        Me.FlowLayoutPanel1.Controls.Add(Me.BtnCancel)
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(546, 788)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(162, 29)
        Me.FlowLayoutPanel1.TabIndex = 0
        '
        'FrmWsusOptions
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(711, 820)
        Me.Controls.Add(Me.TableLayoutPanel3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(727, 859)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(727, 400)
        Me.Name = "FrmWsusOptions"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "WSUS Options"
        Me.GrpBxAdvWsusRepublishingOptions.ResumeLayout(False)
        Me.GrpBxAdvWsusRepublishingOptions.PerformLayout()
        Me.GrpBxAdvModifyPublishedUpdates.ResumeLayout(False)
        Me.GrpBxAdvModifyPublishedUpdates.PerformLayout()
        Me.GrpBxAdvWsusMaintenance.ResumeLayout(False)
        Me.GrpBxAdvWsusMaintenance.PerformLayout()
        Me.GrpBxAdvStandaloneWsus.ResumeLayout(False)
        Me.GrpBxAdvStandaloneWsus.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GrpBxAdvTriggerSupSync.ResumeLayout(False)
        Me.GrpBxAdvTriggerSupSync.PerformLayout()
        Me.GrpBxAdvComponentMgmt.ResumeLayout(False)
        Me.GrpBxAdvComponentMgmt.PerformLayout()
        Me.GrpBxAdvConfigMgrProductMgmt.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        CType(Me.dgvProductSelection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BtnCancel As Button
    Friend WithEvents BtnOk As Button
    Friend WithEvents GrpBxAdvWsusRepublishingOptions As GroupBox
    Friend WithEvents Label41 As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents ChkBxRepublishAppendDate As CheckBox
    Friend WithEvents GrpBxAdvModifyPublishedUpdates As GroupBox
    Friend WithEvents link_ModifyPublishedUpdatesMoreInfo As LinkLabel
    Friend WithEvents btnRunWsusModificationWizard As Button
    Friend WithEvents Label21 As Label
    Friend WithEvents link_WSUSMaintananceMoreInfo As LinkLabel
    Friend WithEvents BtnShowUnreferencedFolders As Button
    Friend WithEvents GrpBxAdvWsusMaintenance As GroupBox
    Friend WithEvents GrpBxAdvStandaloneWsus As GroupBox
    Friend WithEvents link_WSUSStandaloneModeMoreInfo As LinkLabel
    Friend WithEvents btnTestSqlCredentials As Button
    Friend WithEvents txtBxSqlPassword As TextBox
    Friend WithEvents txtBxSqlLogin As TextBox
    Friend WithEvents LblSqlPassword As Label
    Friend WithEvents LblSqlLogin As Label
    Friend WithEvents chkBxUseSystemAccount As CheckBox
    Friend WithEvents chkBxShowUpdates As CheckBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents GrpBxAdvTriggerSupSync As GroupBox
    Friend WithEvents link_SupSyncMoreInfo As LinkLabel
    Friend WithEvents BtnConfSmsProvConnection As Button
    Friend WithEvents BtnFullSync As Button
    Friend WithEvents BtnDeltaSync As Button
    Friend WithEvents Label35 As Label
    Friend WithEvents ChkBxDeleteOnlyVELVERENUpdates As CheckBox
    Friend WithEvents ChkBxAutomaticCleanupUpdateFolder As CheckBox
    Friend WithEvents ChkBxDeleteUnneededUpdateFiles As CheckBox
    Friend WithEvents GrpBxAdvComponentMgmt As GroupBox
    Friend WithEvents lblWCMComponentStatus As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents btnRestartWCM As Button
    Friend WithEvents btnQueryWCM As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents GrpBxAdvConfigMgrProductMgmt As GroupBox
    Friend WithEvents dgvProductSelection As DataGridView
    Friend WithEvents ProductName As DataGridViewTextBoxColumn
    Friend WithEvents ConfigMgr As DataGridViewCheckBoxColumn
    Friend WithEvents WSUS As DataGridViewCheckBoxColumn
    Friend WithEvents ConfigMgrId As DataGridViewTextBoxColumn
    Friend WithEvents WsusId As DataGridViewTextBoxColumn
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents btnRefreshProducts As Button
    Friend WithEvents Panel1 As Panel
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
End Class
End Namespace
