Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmConflictingProcessOptions
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.RdBtnKillProcesses = New System.Windows.Forms.RadioButton()
        Me.RdBtnSkipInstallation = New System.Windows.Forms.RadioButton()
        Me.RdBtnNotifyUser = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.RdBtnAllowUserToDeferInstallation = New System.Windows.Forms.RadioButton()
        Me.RdBtnDoNotAllowDeferInstallation = New System.Windows.Forms.RadioButton()
        Me.NupNotificationTimeOut = New System.Windows.Forms.NumericUpDown()
        Me.NupNotificationTimeOutLabel = New System.Windows.Forms.Label()
        Me.RdBtnDeferInstallationIndefinitely = New System.Windows.Forms.RadioButton()
        Me.RdBtnDeferInstallationUpTo = New System.Windows.Forms.RadioButton()
        Me.RdBtnDeferInstallationUntil = New System.Windows.Forms.RadioButton()
        Me.NupDeferXTimes = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.NupDeferUntil = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.RdBtnNone = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GrpBxNotifyTimeoutConfig = New System.Windows.Forms.GroupBox()
        Me.RdBtnTimeoutUseMaxRuntime = New System.Windows.Forms.RadioButton()
        Me.LnkLblMoreInfoMaxRunTime = New System.Windows.Forms.LinkLabel()
        Me.RdBtnTimeout = New System.Windows.Forms.RadioButton()
        Me.LnkLblMoreInfoKnownConflictingProcess = New System.Windows.Forms.LinkLabel()
        Me.GrpBxNotificationPolicy = New System.Windows.Forms.GroupBox()
        Me.CmbBxFocusAssistPolicy = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GrpBxDeferPolicy = New System.Windows.Forms.GroupBox()
        Me.CmbBxDefaultAction = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.LnkLblMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.BtnManageProcessList = New System.Windows.Forms.Button()
        Me.ToolTipNotifyTimeout = New System.Windows.Forms.ToolTip(Me.components)
        Me.BtnManageDefaultSettings = New System.Windows.Forms.Button()
        Me.BtnManageTenantSettings = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.PnlPreventRestartConflicingProcess = New System.Windows.Forms.Panel()
        Me.ChkBxPreventRestartConflictingProcesses = New System.Windows.Forms.CheckBox()
        Me.ToolTipProcessList = New System.Windows.Forms.ToolTip(Me.components)
        Me.ToolTipPreventRestartConflictingProcess = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.NupNotificationTimeOut, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NupDeferXTimes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NupDeferUntil, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GrpBxNotifyTimeoutConfig.SuspendLayout()
        Me.GrpBxNotificationPolicy.SuspendLayout()
        Me.GrpBxDeferPolicy.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.PnlPreventRestartConflicingProcess.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnCancel.Location = New System.Drawing.Point(489, 548)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(84, 24)
        Me.BtnCancel.TabIndex = 9
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnOk.Location = New System.Drawing.Point(399, 548)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(84, 24)
        Me.BtnOk.TabIndex = 8
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'RdBtnKillProcesses
        '
        Me.RdBtnKillProcesses.AutoSize = True
        Me.RdBtnKillProcesses.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnKillProcesses.Location = New System.Drawing.Point(11, 47)
        Me.RdBtnKillProcesses.Name = "RdBtnKillProcesses"
        Me.RdBtnKillProcesses.Size = New System.Drawing.Size(305, 17)
        Me.RdBtnKillProcesses.TabIndex = 2
        Me.RdBtnKillProcesses.Text = "Auto-close conflicting application process before installation"
        Me.RdBtnKillProcesses.UseVisualStyleBackColor = True
        '
        'RdBtnSkipInstallation
        '
        Me.RdBtnSkipInstallation.AutoSize = True
        Me.RdBtnSkipInstallation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnSkipInstallation.Location = New System.Drawing.Point(11, 70)
        Me.RdBtnSkipInstallation.Name = "RdBtnSkipInstallation"
        Me.RdBtnSkipInstallation.Size = New System.Drawing.Size(278, 17)
        Me.RdBtnSkipInstallation.TabIndex = 3
        Me.RdBtnSkipInstallation.Text = "Skip installation when conflicting processes are in use"
        Me.RdBtnSkipInstallation.UseVisualStyleBackColor = True
        '
        'RdBtnNotifyUser
        '
        Me.RdBtnNotifyUser.AutoSize = True
        Me.RdBtnNotifyUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnNotifyUser.Location = New System.Drawing.Point(11, 93)
        Me.RdBtnNotifyUser.Name = "RdBtnNotifyUser"
        Me.RdBtnNotifyUser.Size = New System.Drawing.Size(208, 17)
        Me.RdBtnNotifyUser.TabIndex = 4
        Me.RdBtnNotifyUser.Text = "Notify the user to close the application."
        Me.RdBtnNotifyUser.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.Label1, 3)
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.Location = New System.Drawing.Point(6, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Padding = New System.Windows.Forms.Padding(3)
        Me.Label1.Size = New System.Drawing.Size(438, 19)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "If a running process prevents the installation of the update, apply this policy:"
        '
        'RdBtnAllowUserToDeferInstallation
        '
        Me.RdBtnAllowUserToDeferInstallation.AutoSize = True
        Me.RdBtnAllowUserToDeferInstallation.Checked = True
        Me.RdBtnAllowUserToDeferInstallation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnAllowUserToDeferInstallation.Location = New System.Drawing.Point(8, 67)
        Me.RdBtnAllowUserToDeferInstallation.Name = "RdBtnAllowUserToDeferInstallation"
        Me.RdBtnAllowUserToDeferInstallation.Size = New System.Drawing.Size(200, 17)
        Me.RdBtnAllowUserToDeferInstallation.TabIndex = 2
        Me.RdBtnAllowUserToDeferInstallation.TabStop = True
        Me.RdBtnAllowUserToDeferInstallation.Text = "Allow the user to defer the installation"
        Me.RdBtnAllowUserToDeferInstallation.UseVisualStyleBackColor = True
        '
        'RdBtnDoNotAllowDeferInstallation
        '
        Me.RdBtnDoNotAllowDeferInstallation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RdBtnDoNotAllowDeferInstallation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnDoNotAllowDeferInstallation.Location = New System.Drawing.Point(8, 222)
        Me.RdBtnDoNotAllowDeferInstallation.Name = "RdBtnDoNotAllowDeferInstallation"
        Me.RdBtnDoNotAllowDeferInstallation.Size = New System.Drawing.Size(553, 30)
        Me.RdBtnDoNotAllowDeferInstallation.TabIndex = 4
        Me.RdBtnDoNotAllowDeferInstallation.Text = "Do not allow user deferral. The application will close and update if no action is" &
    " taken before the timeout expires."
        Me.RdBtnDoNotAllowDeferInstallation.UseVisualStyleBackColor = True
        '
        'NupNotificationTimeOut
        '
        Me.NupNotificationTimeOut.Enabled = False
        Me.NupNotificationTimeOut.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NupNotificationTimeOut.Location = New System.Drawing.Point(93, 19)
        Me.NupNotificationTimeOut.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.NupNotificationTimeOut.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NupNotificationTimeOut.Name = "NupNotificationTimeOut"
        Me.NupNotificationTimeOut.Size = New System.Drawing.Size(58, 20)
        Me.NupNotificationTimeOut.TabIndex = 2
        Me.NupNotificationTimeOut.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'NupNotificationTimeOutLabel
        '
        Me.NupNotificationTimeOutLabel.AutoSize = True
        Me.NupNotificationTimeOutLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NupNotificationTimeOutLabel.Location = New System.Drawing.Point(157, 21)
        Me.NupNotificationTimeOutLabel.Name = "Label2"
        Me.NupNotificationTimeOutLabel.Size = New System.Drawing.Size(47, 13)
        Me.NupNotificationTimeOutLabel.TabIndex = 3
        Me.NupNotificationTimeOutLabel.Text = "minutes"
        '
        'RdBtnDeferInstallationIndefinitely
        '
        Me.RdBtnDeferInstallationIndefinitely.AutoSize = True
        Me.RdBtnDeferInstallationIndefinitely.Checked = True
        Me.RdBtnDeferInstallationIndefinitely.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnDeferInstallationIndefinitely.Location = New System.Drawing.Point(6, 19)
        Me.RdBtnDeferInstallationIndefinitely.Name = "RdBtnDeferInstallationIndefinitely"
        Me.RdBtnDeferInstallationIndefinitely.Size = New System.Drawing.Size(75, 17)
        Me.RdBtnDeferInstallationIndefinitely.TabIndex = 0
        Me.RdBtnDeferInstallationIndefinitely.TabStop = True
        Me.RdBtnDeferInstallationIndefinitely.Text = "Indefinitely"
        Me.RdBtnDeferInstallationIndefinitely.UseVisualStyleBackColor = True
        '
        'RdBtnDeferInstallationUpTo
        '
        Me.RdBtnDeferInstallationUpTo.AutoSize = True
        Me.RdBtnDeferInstallationUpTo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnDeferInstallationUpTo.Location = New System.Drawing.Point(6, 42)
        Me.RdBtnDeferInstallationUpTo.Name = "RdBtnDeferInstallationUpTo"
        Me.RdBtnDeferInstallationUpTo.Size = New System.Drawing.Size(57, 17)
        Me.RdBtnDeferInstallationUpTo.TabIndex = 1
        Me.RdBtnDeferInstallationUpTo.Text = "Up to: "
        Me.RdBtnDeferInstallationUpTo.UseVisualStyleBackColor = True
        '
        'RdBtnDeferInstallationUntil
        '
        Me.RdBtnDeferInstallationUntil.AutoSize = True
        Me.RdBtnDeferInstallationUntil.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnDeferInstallationUntil.Location = New System.Drawing.Point(6, 65)
        Me.RdBtnDeferInstallationUntil.Name = "RdBtnDeferInstallationUntil"
        Me.RdBtnDeferInstallationUntil.Size = New System.Drawing.Size(157, 17)
        Me.RdBtnDeferInstallationUntil.TabIndex = 4
        Me.RdBtnDeferInstallationUntil.Text = "First notification displayed + "
        Me.RdBtnDeferInstallationUntil.UseVisualStyleBackColor = True
        '
        'NupDeferXTimes
        '
        Me.NupDeferXTimes.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NupDeferXTimes.Location = New System.Drawing.Point(60, 42)
        Me.NupDeferXTimes.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NupDeferXTimes.Name = "NupDeferXTimes"
        Me.NupDeferXTimes.Size = New System.Drawing.Size(51, 20)
        Me.NupDeferXTimes.TabIndex = 2
        Me.NupDeferXTimes.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(117, 44)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(34, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "times."
        '
        'NupDeferUntil
        '
        Me.NupDeferUntil.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NupDeferUntil.Location = New System.Drawing.Point(160, 65)
        Me.NupDeferUntil.Maximum = New Decimal(New Integer() {15, 0, 0, 0})
        Me.NupDeferUntil.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NupDeferUntil.Name = "NupDeferUntil"
        Me.NupDeferUntil.Size = New System.Drawing.Size(51, 20)
        Me.NupDeferUntil.TabIndex = 5
        Me.NupDeferUntil.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(217, 67)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(32, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "days."
        '
        'RdBtnNone
        '
        Me.RdBtnNone.AutoSize = True
        Me.RdBtnNone.Checked = True
        Me.RdBtnNone.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnNone.Location = New System.Drawing.Point(11, 24)
        Me.RdBtnNone.Name = "RdBtnNone"
        Me.RdBtnNone.Size = New System.Drawing.Size(131, 17)
        Me.RdBtnNone.TabIndex = 0
        Me.RdBtnNone.TabStop = True
        Me.RdBtnNone.Text = "Perform the installation"
        Me.RdBtnNone.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.GroupBox1, 6)
        Me.GroupBox1.Controls.Add(Me.GrpBxNotifyTimeoutConfig)
        Me.GroupBox1.Controls.Add(Me.LnkLblMoreInfoKnownConflictingProcess)
        Me.GroupBox1.Controls.Add(Me.RdBtnNone)
        Me.GroupBox1.Controls.Add(Me.RdBtnKillProcesses)
        Me.GroupBox1.Controls.Add(Me.RdBtnSkipInstallation)
        Me.GroupBox1.Controls.Add(Me.RdBtnNotifyUser)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(6, 25)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(567, 194)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Policy "
        '
        'GrpBxNotifyTimeoutConfig
        '
        Me.GrpBxNotifyTimeoutConfig.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GrpBxNotifyTimeoutConfig.Controls.Add(Me.RdBtnTimeoutUseMaxRuntime)
        Me.GrpBxNotifyTimeoutConfig.Controls.Add(Me.LnkLblMoreInfoMaxRunTime)
        Me.GrpBxNotifyTimeoutConfig.Controls.Add(Me.NupNotificationTimeOutLabel)
        Me.GrpBxNotifyTimeoutConfig.Controls.Add(Me.RdBtnTimeout)
        Me.GrpBxNotifyTimeoutConfig.Controls.Add(Me.NupNotificationTimeOut)
        Me.GrpBxNotifyTimeoutConfig.Location = New System.Drawing.Point(27, 116)
        Me.GrpBxNotifyTimeoutConfig.Name = "GrpBxNotifyTimeoutConfig"
        Me.GrpBxNotifyTimeoutConfig.Size = New System.Drawing.Size(534, 63)
        Me.GrpBxNotifyTimeoutConfig.TabIndex = 5
        Me.GrpBxNotifyTimeoutConfig.TabStop = False
        Me.GrpBxNotifyTimeoutConfig.Text = "Notify Timeout Configuration"
        '
        'RdBtnTimeoutUseMaxRuntime
        '
        Me.RdBtnTimeoutUseMaxRuntime.AutoSize = True
        Me.RdBtnTimeoutUseMaxRuntime.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnTimeoutUseMaxRuntime.Location = New System.Drawing.Point(6, 42)
        Me.RdBtnTimeoutUseMaxRuntime.Name = "RdBtnTimeoutUseMaxRuntime"
        Me.RdBtnTimeoutUseMaxRuntime.Size = New System.Drawing.Size(222, 17)
        Me.RdBtnTimeoutUseMaxRuntime.TabIndex = 4
        Me.RdBtnTimeoutUseMaxRuntime.TabStop = True
        Me.RdBtnTimeoutUseMaxRuntime.Text = "Use ConfigMgr update 'Maximum run time'"
        Me.RdBtnTimeoutUseMaxRuntime.UseVisualStyleBackColor = True
        '
        'LnkLblMoreInfoMaxRunTime
        '
        Me.LnkLblMoreInfoMaxRunTime.AutoSize = True
        Me.LnkLblMoreInfoMaxRunTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblMoreInfoMaxRunTime.Location = New System.Drawing.Point(179, 0)
        Me.LnkLblMoreInfoMaxRunTime.Name = "LnkLblMoreInfoMaxRunTime"
        Me.LnkLblMoreInfoMaxRunTime.Size = New System.Drawing.Size(58, 13)
        Me.LnkLblMoreInfoMaxRunTime.TabIndex = 0
        Me.LnkLblMoreInfoMaxRunTime.TabStop = True
        Me.LnkLblMoreInfoMaxRunTime.Text = "(More Info)"
        '
        'RdBtnTimeout
        '
        Me.RdBtnTimeout.AutoSize = True
        Me.RdBtnTimeout.Checked = True
        Me.RdBtnTimeout.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RdBtnTimeout.Location = New System.Drawing.Point(6, 19)
        Me.RdBtnTimeout.Name = "RdBtnTimeout"
        Me.RdBtnTimeout.Size = New System.Drawing.Size(87, 17)
        Me.RdBtnTimeout.TabIndex = 1
        Me.RdBtnTimeout.TabStop = True
        Me.RdBtnTimeout.Text = "Timeout after"
        Me.RdBtnTimeout.UseVisualStyleBackColor = True
        '
        'LnkLblMoreInfoKnownConflictingProcess
        '
        Me.LnkLblMoreInfoKnownConflictingProcess.AutoSize = True
        Me.LnkLblMoreInfoKnownConflictingProcess.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblMoreInfoKnownConflictingProcess.Location = New System.Drawing.Point(148, 26)
        Me.LnkLblMoreInfoKnownConflictingProcess.Name = "LnkLblMoreInfoKnownConflictingProcess"
        Me.LnkLblMoreInfoKnownConflictingProcess.Size = New System.Drawing.Size(58, 13)
        Me.LnkLblMoreInfoKnownConflictingProcess.TabIndex = 1
        Me.LnkLblMoreInfoKnownConflictingProcess.TabStop = True
        Me.LnkLblMoreInfoKnownConflictingProcess.Text = "(More Info)"
        '
        'GrpBxNotificationPolicy
        '
        Me.GrpBxNotificationPolicy.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.SetColumnSpan(Me.GrpBxNotificationPolicy, 6)
        Me.GrpBxNotificationPolicy.Controls.Add(Me.CmbBxFocusAssistPolicy)
        Me.GrpBxNotificationPolicy.Controls.Add(Me.Label5)
        Me.GrpBxNotificationPolicy.Controls.Add(Me.GrpBxDeferPolicy)
        Me.GrpBxNotificationPolicy.Controls.Add(Me.RdBtnAllowUserToDeferInstallation)
        Me.GrpBxNotificationPolicy.Controls.Add(Me.RdBtnDoNotAllowDeferInstallation)
        Me.GrpBxNotificationPolicy.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxNotificationPolicy.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxNotificationPolicy.Location = New System.Drawing.Point(6, 248)
        Me.GrpBxNotificationPolicy.Name = "GrpBxNotificationPolicy"
        Me.GrpBxNotificationPolicy.Size = New System.Drawing.Size(567, 258)
        Me.GrpBxNotificationPolicy.TabIndex = 4
        Me.GrpBxNotificationPolicy.TabStop = False
        Me.GrpBxNotificationPolicy.Text = "Notification Policy "
        '
        'CmbBxFocusAssistPolicy
        '
        Me.CmbBxFocusAssistPolicy.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbBxFocusAssistPolicy.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmbBxFocusAssistPolicy.FormattingEnabled = True
        Me.CmbBxFocusAssistPolicy.Items.AddRange(New Object() {"Discard the notification", "Always show the notification", "Show the notification if the deferral policy is reached"})
        Me.CmbBxFocusAssistPolicy.Location = New System.Drawing.Point(27, 36)
        Me.CmbBxFocusAssistPolicy.Name = "CmbBxFocusAssistPolicy"
        Me.CmbBxFocusAssistPolicy.Size = New System.Drawing.Size(331, 21)
        Me.CmbBxFocusAssistPolicy.TabIndex = 1
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(6, 20)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(352, 13)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Notification behavior if the application running and focus assist is enabled"
        '
        'GrpBxDeferPolicy
        '
        Me.GrpBxDeferPolicy.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GrpBxDeferPolicy.Controls.Add(Me.CmbBxDefaultAction)
        Me.GrpBxDeferPolicy.Controls.Add(Me.Label6)
        Me.GrpBxDeferPolicy.Controls.Add(Me.RdBtnDeferInstallationIndefinitely)
        Me.GrpBxDeferPolicy.Controls.Add(Me.NupDeferXTimes)
        Me.GrpBxDeferPolicy.Controls.Add(Me.NupDeferUntil)
        Me.GrpBxDeferPolicy.Controls.Add(Me.RdBtnDeferInstallationUpTo)
        Me.GrpBxDeferPolicy.Controls.Add(Me.Label3)
        Me.GrpBxDeferPolicy.Controls.Add(Me.Label4)
        Me.GrpBxDeferPolicy.Controls.Add(Me.RdBtnDeferInstallationUntil)
        Me.GrpBxDeferPolicy.Location = New System.Drawing.Point(27, 90)
        Me.GrpBxDeferPolicy.Name = "GrpBxDeferPolicy"
        Me.GrpBxDeferPolicy.Size = New System.Drawing.Size(534, 126)
        Me.GrpBxDeferPolicy.TabIndex = 3
        Me.GrpBxDeferPolicy.TabStop = False
        Me.GrpBxDeferPolicy.Text = "Defer Policy "
        '
        'CmbBxDefaultAction
        '
        Me.CmbBxDefaultAction.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmbBxDefaultAction.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbBxDefaultAction.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmbBxDefaultAction.FormattingEnabled = True
        Me.CmbBxDefaultAction.Items.AddRange(New Object() {"Defer the installation on behalf of the user", "Close the application and perform the update"})
        Me.CmbBxDefaultAction.Location = New System.Drawing.Point(228, 93)
        Me.CmbBxDefaultAction.Name = "CmbBxDefaultAction"
        Me.CmbBxDefaultAction.Size = New System.Drawing.Size(300, 21)
        Me.CmbBxDefaultAction.TabIndex = 8
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(6, 96)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(216, 13)
        Me.Label6.TabIndex = 7
        Me.Label6.Text = "If the timeout expired and no action is taken:"
        '
        'LnkLblMoreInfo
        '
        Me.LnkLblMoreInfo.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.LnkLblMoreInfo, 2)
        Me.LnkLblMoreInfo.Dock = System.Windows.Forms.DockStyle.Right
        Me.LnkLblMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblMoreInfo.Location = New System.Drawing.Point(482, 3)
        Me.LnkLblMoreInfo.Name = "LnkLblMoreInfo"
        Me.LnkLblMoreInfo.Padding = New System.Windows.Forms.Padding(3)
        Me.LnkLblMoreInfo.Size = New System.Drawing.Size(91, 19)
        Me.LnkLblMoreInfo.TabIndex = 1
        Me.LnkLblMoreInfo.TabStop = True
        Me.LnkLblMoreInfo.Text = "(Documentation)"
        '
        'BtnManageProcessList
        '
        Me.BtnManageProcessList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnManageProcessList.Enabled = False
        Me.BtnManageProcessList.Location = New System.Drawing.Point(6, 512)
        Me.BtnManageProcessList.Name = "BtnManageProcessList"
        Me.BtnManageProcessList.Size = New System.Drawing.Size(142, 24)
        Me.BtnManageProcessList.TabIndex = 5
        Me.BtnManageProcessList.Text = "Manage process list…"
        Me.ToolTipProcessList.SetToolTip(Me.BtnManageProcessList, "Please add at least one process to use Manage Conflicting Processes")
        Me.BtnManageProcessList.UseVisualStyleBackColor = True
        '
        'ToolTipNotifyTimeout
        '
        Me.ToolTipNotifyTimeout.AutoPopDelay = 10000
        Me.ToolTipNotifyTimeout.InitialDelay = 500
        Me.ToolTipNotifyTimeout.ReshowDelay = 100
        '
        'BtnManageDefaultSettings
        '
        Me.BtnManageDefaultSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnManageDefaultSettings.Enabled = False
        Me.BtnManageDefaultSettings.Location = New System.Drawing.Point(154, 512)
        Me.BtnManageDefaultSettings.Name = "BtnManageDefaultSettings"
        Me.BtnManageDefaultSettings.Size = New System.Drawing.Size(142, 24)
        Me.BtnManageDefaultSettings.TabIndex = 6
        Me.BtnManageDefaultSettings.Text = "Manage default settings…"
        Me.BtnManageDefaultSettings.UseVisualStyleBackColor = True
        '
        'BtnManageTenantSettings
        '
        Me.BtnManageTenantSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BtnManageTenantSettings.Enabled = False
        Me.BtnManageTenantSettings.Location = New System.Drawing.Point(302, 512)
        Me.BtnManageTenantSettings.Name = "BtnManageTenantSettings"
        Me.BtnManageTenantSettings.Size = New System.Drawing.Size(142, 24)
        Me.BtnManageTenantSettings.TabIndex = 7
        Me.BtnManageTenantSettings.Text = "Manage tenant settings…"
        Me.BtnManageTenantSettings.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 6
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 90.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 90.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.GroupBox1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnManageTenantSettings, 2, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnManageDefaultSettings, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnManageProcessList, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.GrpBxNotificationPolicy, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnCancel, 5, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnOk, 4, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.LnkLblMoreInfo, 4, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.PnlPreventRestartConflicingProcess, 0, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.Padding = New System.Windows.Forms.Padding(3)
        Me.TableLayoutPanel1.RowCount = 7
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(579, 578)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'PnlPreventRestartConflicingProcess
        '
        Me.PnlPreventRestartConflicingProcess.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.PnlPreventRestartConflicingProcess, 6)
        Me.PnlPreventRestartConflicingProcess.Controls.Add(Me.ChkBxPreventRestartConflictingProcesses)
        Me.PnlPreventRestartConflicingProcess.Location = New System.Drawing.Point(6, 225)
        Me.PnlPreventRestartConflicingProcess.Name = "PnlPreventRestartConflicingProcess"
        Me.PnlPreventRestartConflicingProcess.Size = New System.Drawing.Size(411, 17)
        Me.PnlPreventRestartConflicingProcess.TabIndex = 10
        '
        'ChkBxPreventRestartConflictingProcesses
        '
        Me.ChkBxPreventRestartConflictingProcesses.AutoSize = True
        Me.ChkBxPreventRestartConflictingProcesses.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChkBxPreventRestartConflictingProcesses.Enabled = False
        Me.ChkBxPreventRestartConflictingProcesses.Location = New System.Drawing.Point(0, 0)
        Me.ChkBxPreventRestartConflictingProcesses.Name = "ChkBxPreventRestartConflictingProcesses"
        Me.ChkBxPreventRestartConflictingProcesses.Size = New System.Drawing.Size(411, 17)
        Me.ChkBxPreventRestartConflictingProcesses.TabIndex = 4
        Me.ChkBxPreventRestartConflictingProcesses.Text = "Prevent the end-user from opening an application while the application is updatin" &
    "g"
        Me.ToolTipPreventRestartConflictingProcess.SetToolTip(Me.ChkBxPreventRestartConflictingProcesses, "NOTE: This option is only available at the product level.")
        Me.ChkBxPreventRestartConflictingProcesses.UseVisualStyleBackColor = True
        '
        'ToolTipProcessList
        '
        Me.ToolTipProcessList.AutoPopDelay = 10000
        Me.ToolTipProcessList.InitialDelay = 500
        Me.ToolTipProcessList.ReshowDelay = 100
        '
        'ToolTipPreventRestartConflictingProcess
        '
        Me.ToolTipPreventRestartConflictingProcess.AutoPopDelay = 10000
        Me.ToolTipPreventRestartConflictingProcess.InitialDelay = 500
        Me.ToolTipPreventRestartConflictingProcess.ReshowDelay = 100
        '
        'FrmConflictingProcessOptions
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(579, 578)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmConflictingProcessOptions"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Manage Conflicting Processes"
        CType(Me.NupNotificationTimeOut, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NupDeferXTimes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NupDeferUntil, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GrpBxNotifyTimeoutConfig.ResumeLayout(False)
        Me.GrpBxNotifyTimeoutConfig.PerformLayout()
        Me.GrpBxNotificationPolicy.ResumeLayout(False)
        Me.GrpBxNotificationPolicy.PerformLayout()
        Me.GrpBxDeferPolicy.ResumeLayout(False)
        Me.GrpBxDeferPolicy.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.PnlPreventRestartConflicingProcess.ResumeLayout(False)
        Me.PnlPreventRestartConflicingProcess.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BtnCancel As Button
    Friend WithEvents BtnOk As Button
    Friend WithEvents RdBtnKillProcesses As RadioButton
    Friend WithEvents RdBtnSkipInstallation As RadioButton
    Friend WithEvents RdBtnNotifyUser As RadioButton
    Friend WithEvents Label1 As Label
    Friend WithEvents RdBtnAllowUserToDeferInstallation As RadioButton
    Friend WithEvents RdBtnDoNotAllowDeferInstallation As RadioButton
    Friend WithEvents NupNotificationTimeOut As NumericUpDown
    Friend WithEvents NupNotificationTimeOutLabel As Label
    Friend WithEvents RdBtnDeferInstallationIndefinitely As RadioButton
    Friend WithEvents RdBtnDeferInstallationUpTo As RadioButton
    Friend WithEvents RdBtnDeferInstallationUntil As RadioButton
    Friend WithEvents NupDeferXTimes As NumericUpDown
    Friend WithEvents Label3 As Label
    Friend WithEvents NupDeferUntil As NumericUpDown
    Friend WithEvents Label4 As Label
    Friend WithEvents RdBtnNone As RadioButton
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GrpBxNotificationPolicy As GroupBox
    Friend WithEvents GrpBxDeferPolicy As GroupBox
    Friend WithEvents LnkLblMoreInfoKnownConflictingProcess As LinkLabel
    Friend WithEvents CmbBxFocusAssistPolicy As ComboBox
    Friend WithEvents Label5 As Label
    Friend WithEvents LnkLblMoreInfo As LinkLabel
    Friend WithEvents CmbBxDefaultAction As ComboBox
    Friend WithEvents Label6 As Label
    Friend WithEvents BtnManageProcessList As Button
    Friend WithEvents LnkLblMoreInfoMaxRunTime As LinkLabel
    Friend WithEvents GrpBxNotifyTimeoutConfig As GroupBox
    Friend WithEvents RdBtnTimeoutUseMaxRuntime As RadioButton
    Friend WithEvents RdBtnTimeout As RadioButton
    Friend WithEvents ToolTipNotifyTimeout As ToolTip
    Friend WithEvents BtnManageDefaultSettings As Button
    Friend WithEvents BtnManageTenantSettings As Button
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents ToolTipProcessList As ToolTip
    Friend WithEvents ToolTipPreventRestartConflictingProcess As ToolTip
    Friend WithEvents PnlPreventRestartConflicingProcess As Panel
    Friend WithEvents ChkBxPreventRestartConflictingProcesses As CheckBox
End Class
End Namespace
