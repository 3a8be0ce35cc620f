Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmConflictingProcessGlobalSettings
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
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.GrpBxCompanyLogo = New System.Windows.Forms.GroupBox()
        Me.LnkLblSetCustomerBanner = New System.Windows.Forms.LinkLabel()
        Me.LnkLblUseDefaultBanner = New System.Windows.Forms.LinkLabel()
        Me.LnkLblShowMeUserNotification = New System.Windows.Forms.LinkLabel()
        Me.LblCompanyLogo = New System.Windows.Forms.Label()
        Me.PctBxCompanyLogo = New System.Windows.Forms.PictureBox()
        Me.TxtBxOrganizationName = New System.Windows.Forms.TextBox()
        Me.LblOrgName = New System.Windows.Forms.Label()
        Me.GrpBxLocalization = New System.Windows.Forms.GroupBox()
        Me.BtnResetToDefault = New System.Windows.Forms.Button()
        Me.BtnPaste = New System.Windows.Forms.Button()
        Me.BtnCopy = New System.Windows.Forms.Button()
        Me.TxtBxDeferralPolicyDate = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TxtBxDeferralPolicyCount = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TxtBxHeader = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TxtBxDefaultToProceed = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TxtBxDefaultToDefer = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TxtBxMainText = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.BtnAddRemoveLanguage = New System.Windows.Forms.Button()
        Me.CmbBxIntent = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.CmbBxLanguages = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LnkLblOrganizationName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblDeferralDate = New System.Windows.Forms.LinkLabel()
        Me.LnkLblDeferralCount = New System.Windows.Forms.LinkLabel()
        Me.LnkLblProductName = New System.Windows.Forms.LinkLabel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ChkBxOverrideCompanyLogo = New System.Windows.Forms.CheckBox()
        Me.ChkBxOverrideLocalization = New System.Windows.Forms.CheckBox()
        Me.TblPanelForm = New System.Windows.Forms.TableLayoutPanel()
        Me.ChkBxOverrideOrganizationName = New System.Windows.Forms.CheckBox()
        Me.lblLocalizationAlert = New System.Windows.Forms.Label()
        Me.lblLanguageAlert = New System.Windows.Forms.Label()
        Me.lbllntentAlert = New System.Windows.Forms.Label()
        Me.GrpBxCompanyLogo.SuspendLayout()
        CType(Me.PctBxCompanyLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpBxLocalization.SuspendLayout()
        Me.TblPanelForm.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(435, 662)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 0
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Location = New System.Drawing.Point(354, 662)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 13
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'GrpBxCompanyLogo
        '
        Me.TblPanelForm.SetColumnSpan(Me.GrpBxCompanyLogo, 8)
        Me.GrpBxCompanyLogo.Controls.Add(Me.LnkLblSetCustomerBanner)
        Me.GrpBxCompanyLogo.Controls.Add(Me.LnkLblUseDefaultBanner)
        Me.GrpBxCompanyLogo.Controls.Add(Me.LnkLblShowMeUserNotification)
        Me.GrpBxCompanyLogo.Controls.Add(Me.LblCompanyLogo)
        Me.GrpBxCompanyLogo.Controls.Add(Me.PctBxCompanyLogo)
        Me.GrpBxCompanyLogo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxCompanyLogo.Enabled = False
        Me.GrpBxCompanyLogo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxCompanyLogo.Location = New System.Drawing.Point(26, 36)
        Me.GrpBxCompanyLogo.Name = "GrpBxCompanyLogo"
        Me.GrpBxCompanyLogo.Size = New System.Drawing.Size(484, 162)
        Me.GrpBxCompanyLogo.TabIndex = 1
        Me.GrpBxCompanyLogo.TabStop = False
        Me.GrpBxCompanyLogo.Text = "Company Logo "
        '
        'LnkLblSetCustomerBanner
        '
        Me.LnkLblSetCustomerBanner.AutoSize = True
        Me.LnkLblSetCustomerBanner.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblSetCustomerBanner.Location = New System.Drawing.Point(6, 140)
        Me.LnkLblSetCustomerBanner.Name = "LnkLblSetCustomerBanner"
        Me.LnkLblSetCustomerBanner.Size = New System.Drawing.Size(127, 13)
        Me.LnkLblSetCustomerBanner.TabIndex = 1
        Me.LnkLblSetCustomerBanner.TabStop = True
        Me.LnkLblSetCustomerBanner.Text = "Set custom banner image"
        '
        'LnkLblUseDefaultBanner
        '
        Me.LnkLblUseDefaultBanner.AutoSize = True
        Me.LnkLblUseDefaultBanner.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblUseDefaultBanner.Location = New System.Drawing.Point(170, 140)
        Me.LnkLblUseDefaultBanner.Name = "LnkLblUseDefaultBanner"
        Me.LnkLblUseDefaultBanner.Size = New System.Drawing.Size(128, 13)
        Me.LnkLblUseDefaultBanner.TabIndex = 2
        Me.LnkLblUseDefaultBanner.TabStop = True
        Me.LnkLblUseDefaultBanner.Text = "Use default banner image"
        '
        'LnkLblShowMeUserNotification
        '
        Me.LnkLblShowMeUserNotification.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LnkLblShowMeUserNotification.AutoSize = True
        Me.LnkLblShowMeUserNotification.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblShowMeUserNotification.Location = New System.Drawing.Point(329, 138)
        Me.LnkLblShowMeUserNotification.Name = "LnkLblShowMeUserNotification"
        Me.LnkLblShowMeUserNotification.Size = New System.Drawing.Size(148, 15)
        Me.LnkLblShowMeUserNotification.TabIndex = 3
        Me.LnkLblShowMeUserNotification.TabStop = True
        Me.LnkLblShowMeUserNotification.Text = "Preview how it will appear"
        '
        'LblCompanyLogo
        '
        Me.LblCompanyLogo.AutoSize = True
        Me.LblCompanyLogo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblCompanyLogo.Location = New System.Drawing.Point(6, 19)
        Me.LblCompanyLogo.Name = "LblCompanyLogo"
        Me.LblCompanyLogo.Size = New System.Drawing.Size(276, 13)
        Me.LblCompanyLogo.TabIndex = 0
        Me.LblCompanyLogo.Text = "Company Logo (BMP, GIF, JPG, PNG: 370 x 100 pixels): "
        '
        'PctBxCompanyLogo
        '
        Me.PctBxCompanyLogo.Image = My.Resources.Resources.Default_Company_Logo
        Me.PctBxCompanyLogo.Location = New System.Drawing.Point(76, 35)
        Me.PctBxCompanyLogo.Name = "PctBxCompanyLogo"
        Me.PctBxCompanyLogo.Size = New System.Drawing.Size(370, 100)
        Me.PctBxCompanyLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PctBxCompanyLogo.TabIndex = 0
        Me.PctBxCompanyLogo.TabStop = False
        '
        'TxtBxOrganizationName
        '
        Me.TxtBxOrganizationName.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.TxtBxOrganizationName.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TblPanelForm.SetColumnSpan(Me.TxtBxOrganizationName, 7)
        Me.TxtBxOrganizationName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TxtBxOrganizationName.Enabled = False
        Me.TxtBxOrganizationName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtBxOrganizationName.Location = New System.Drawing.Point(171, 234)
        Me.TxtBxOrganizationName.Name = "TxtBxOrganizationName"
        Me.TxtBxOrganizationName.Size = New System.Drawing.Size(339, 20)
        Me.TxtBxOrganizationName.TabIndex = 4
        '
        'LblOrgName
        '
        Me.LblOrgName.AutoSize = True
        Me.LblOrgName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblOrgName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblOrgName.Location = New System.Drawing.Point(26, 231)
        Me.LblOrgName.Name = "LblOrgName"
        Me.LblOrgName.Size = New System.Drawing.Size(139, 26)
        Me.LblOrgName.TabIndex = 3
        Me.LblOrgName.Text = "Organization Name: "
        Me.LblOrgName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GrpBxLocalization
        '
        Me.TblPanelForm.SetColumnSpan(Me.GrpBxLocalization, 8)
        Me.GrpBxLocalization.Controls.Add(Me.lbllntentAlert)
        Me.GrpBxLocalization.Controls.Add(Me.lblLanguageAlert)
        Me.GrpBxLocalization.Controls.Add(Me.BtnResetToDefault)
        Me.GrpBxLocalization.Controls.Add(Me.BtnPaste)
        Me.GrpBxLocalization.Controls.Add(Me.BtnCopy)
        Me.GrpBxLocalization.Controls.Add(Me.TxtBxDeferralPolicyDate)
        Me.GrpBxLocalization.Controls.Add(Me.Label7)
        Me.GrpBxLocalization.Controls.Add(Me.TxtBxDeferralPolicyCount)
        Me.GrpBxLocalization.Controls.Add(Me.Label6)
        Me.GrpBxLocalization.Controls.Add(Me.TxtBxHeader)
        Me.GrpBxLocalization.Controls.Add(Me.Label4)
        Me.GrpBxLocalization.Controls.Add(Me.TxtBxDefaultToProceed)
        Me.GrpBxLocalization.Controls.Add(Me.Label9)
        Me.GrpBxLocalization.Controls.Add(Me.TxtBxDefaultToDefer)
        Me.GrpBxLocalization.Controls.Add(Me.Label8)
        Me.GrpBxLocalization.Controls.Add(Me.TxtBxMainText)
        Me.GrpBxLocalization.Controls.Add(Me.Label2)
        Me.GrpBxLocalization.Controls.Add(Me.BtnAddRemoveLanguage)
        Me.GrpBxLocalization.Controls.Add(Me.CmbBxIntent)
        Me.GrpBxLocalization.Controls.Add(Me.Label5)
        Me.GrpBxLocalization.Controls.Add(Me.CmbBxLanguages)
        Me.GrpBxLocalization.Controls.Add(Me.Label1)
        Me.GrpBxLocalization.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GrpBxLocalization.Enabled = False
        Me.GrpBxLocalization.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpBxLocalization.Location = New System.Drawing.Point(26, 290)
        Me.GrpBxLocalization.Name = "GrpBxLocalization"
        Me.GrpBxLocalization.Size = New System.Drawing.Size(484, 343)
        Me.GrpBxLocalization.TabIndex = 7
        Me.GrpBxLocalization.TabStop = False
        Me.GrpBxLocalization.Text = "Localization "
        '
        'BtnResetToDefault
        '
        Me.BtnResetToDefault.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnResetToDefault.Enabled = False
        Me.BtnResetToDefault.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnResetToDefault.Location = New System.Drawing.Point(426, 51)
        Me.BtnResetToDefault.Name = "BtnResetToDefault"
        Me.BtnResetToDefault.Size = New System.Drawing.Size(52, 23)
        Me.BtnResetToDefault.TabIndex = 7
        Me.BtnResetToDefault.Text = "Default"
        Me.BtnResetToDefault.UseVisualStyleBackColor = True
        '
        'BtnPaste
        '
        Me.BtnPaste.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnPaste.Enabled = False
        Me.BtnPaste.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnPaste.Location = New System.Drawing.Point(368, 51)
        Me.BtnPaste.Name = "BtnPaste"
        Me.BtnPaste.Size = New System.Drawing.Size(52, 23)
        Me.BtnPaste.TabIndex = 6
        Me.BtnPaste.Text = "Paste"
        Me.BtnPaste.UseVisualStyleBackColor = True
        '
        'BtnCopy
        '
        Me.BtnCopy.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCopy.Enabled = False
        Me.BtnCopy.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnCopy.Location = New System.Drawing.Point(310, 51)
        Me.BtnCopy.Name = "BtnCopy"
        Me.BtnCopy.Size = New System.Drawing.Size(52, 23)
        Me.BtnCopy.TabIndex = 5
        Me.BtnCopy.Text = "Copy"
        Me.BtnCopy.UseVisualStyleBackColor = True
        '
        'TxtBxDeferralPolicyDate
        '
        Me.TxtBxDeferralPolicyDate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxDeferralPolicyDate.Enabled = False
        Me.TxtBxDeferralPolicyDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtBxDeferralPolicyDate.Location = New System.Drawing.Point(136, 213)
        Me.TxtBxDeferralPolicyDate.Name = "TxtBxDeferralPolicyDate"
        Me.TxtBxDeferralPolicyDate.Size = New System.Drawing.Size(342, 20)
        Me.TxtBxDeferralPolicyDate.TabIndex = 15
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(18, 216)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(104, 13)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "Deferral policy date: "
        '
        'TxtBxDeferralPolicyCount
        '
        Me.TxtBxDeferralPolicyCount.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxDeferralPolicyCount.Enabled = False
        Me.TxtBxDeferralPolicyCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtBxDeferralPolicyCount.Location = New System.Drawing.Point(136, 187)
        Me.TxtBxDeferralPolicyCount.Name = "TxtBxDeferralPolicyCount"
        Me.TxtBxDeferralPolicyCount.Size = New System.Drawing.Size(342, 20)
        Me.TxtBxDeferralPolicyCount.TabIndex = 13
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(18, 190)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(110, 13)
        Me.Label6.TabIndex = 12
        Me.Label6.Text = "Deferral policy count: "
        '
        'TxtBxHeader
        '
        Me.TxtBxHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxHeader.Enabled = False
        Me.TxtBxHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtBxHeader.Location = New System.Drawing.Point(136, 78)
        Me.TxtBxHeader.Name = "TxtBxHeader"
        Me.TxtBxHeader.Size = New System.Drawing.Size(342, 20)
        Me.TxtBxHeader.TabIndex = 9
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(18, 81)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(48, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Header: "
        '
        'TxtBxDefaultToProceed
        '
        Me.TxtBxDefaultToProceed.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxDefaultToProceed.Enabled = False
        Me.TxtBxDefaultToProceed.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtBxDefaultToProceed.Location = New System.Drawing.Point(136, 290)
        Me.TxtBxDefaultToProceed.Multiline = True
        Me.TxtBxDefaultToProceed.Name = "TxtBxDefaultToProceed"
        Me.TxtBxDefaultToProceed.Size = New System.Drawing.Size(342, 45)
        Me.TxtBxDefaultToProceed.TabIndex = 19
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(18, 293)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(101, 13)
        Me.Label9.TabIndex = 18
        Me.Label9.Text = "Default to proceed: "
        '
        'TxtBxDefaultToDefer
        '
        Me.TxtBxDefaultToDefer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxDefaultToDefer.Enabled = False
        Me.TxtBxDefaultToDefer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtBxDefaultToDefer.Location = New System.Drawing.Point(136, 239)
        Me.TxtBxDefaultToDefer.Multiline = True
        Me.TxtBxDefaultToDefer.Name = "TxtBxDefaultToDefer"
        Me.TxtBxDefaultToDefer.Size = New System.Drawing.Size(342, 45)
        Me.TxtBxDefaultToDefer.TabIndex = 17
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(18, 242)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(86, 13)
        Me.Label8.TabIndex = 16
        Me.Label8.Text = "Default to defer: "
        '
        'TxtBxMainText
        '
        Me.TxtBxMainText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxMainText.Enabled = False
        Me.TxtBxMainText.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtBxMainText.Location = New System.Drawing.Point(136, 104)
        Me.TxtBxMainText.Multiline = True
        Me.TxtBxMainText.Name = "TxtBxMainText"
        Me.TxtBxMainText.Size = New System.Drawing.Size(342, 77)
        Me.TxtBxMainText.TabIndex = 11
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(18, 107)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 13)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Main text: "
        '
        'BtnAddRemoveLanguage
        '
        Me.BtnAddRemoveLanguage.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnAddRemoveLanguage.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnAddRemoveLanguage.Location = New System.Drawing.Point(384, 22)
        Me.BtnAddRemoveLanguage.Name = "BtnAddRemoveLanguage"
        Me.BtnAddRemoveLanguage.Size = New System.Drawing.Size(94, 23)
        Me.BtnAddRemoveLanguage.TabIndex = 2
        Me.BtnAddRemoveLanguage.Text = "Add/Remove…"
        Me.BtnAddRemoveLanguage.UseVisualStyleBackColor = True
        '
        'CmbBxIntent
        '
        Me.CmbBxIntent.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmbBxIntent.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbBxIntent.Enabled = False
        Me.CmbBxIntent.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmbBxIntent.FormattingEnabled = True
        Me.CmbBxIntent.Location = New System.Drawing.Point(136, 51)
        Me.CmbBxIntent.Name = "CmbBxIntent"
        Me.CmbBxIntent.Size = New System.Drawing.Size(168, 21)
        Me.CmbBxIntent.TabIndex = 4
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(18, 54)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(37, 13)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "Intent:"
        '
        'CmbBxLanguages
        '
        Me.CmbBxLanguages.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmbBxLanguages.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbBxLanguages.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmbBxLanguages.FormattingEnabled = True
        Me.CmbBxLanguages.Location = New System.Drawing.Point(136, 24)
        Me.CmbBxLanguages.Name = "CmbBxLanguages"
        Me.CmbBxLanguages.Size = New System.Drawing.Size(239, 21)
        Me.CmbBxLanguages.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(18, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(102, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Selected language: "
        '
        'LnkLblOrganizationName
        '
        Me.LnkLblOrganizationName.AutoSize = True
        Me.LnkLblOrganizationName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblOrganizationName.Enabled = False
        Me.LnkLblOrganizationName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblOrganizationName.Location = New System.Drawing.Point(171, 636)
        Me.LnkLblOrganizationName.Name = "LnkLblOrganizationName"
        Me.LnkLblOrganizationName.Size = New System.Drawing.Size(95, 13)
        Me.LnkLblOrganizationName.TabIndex = 9
        Me.LnkLblOrganizationName.TabStop = True
        Me.LnkLblOrganizationName.Text = "Organization name"
        '
        'LnkLblDeferralDate
        '
        Me.LnkLblDeferralDate.AutoSize = True
        Me.LnkLblDeferralDate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblDeferralDate.Enabled = False
        Me.LnkLblDeferralDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblDeferralDate.Location = New System.Drawing.Point(431, 636)
        Me.LnkLblDeferralDate.Name = "LnkLblDeferralDate"
        Me.LnkLblDeferralDate.Size = New System.Drawing.Size(68, 13)
        Me.LnkLblDeferralDate.TabIndex = 12
        Me.LnkLblDeferralDate.TabStop = True
        Me.LnkLblDeferralDate.Text = "Deferral date"
        '
        'LnkLblDeferralCount
        '
        Me.LnkLblDeferralCount.AutoSize = True
        Me.LnkLblDeferralCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblDeferralCount.Enabled = False
        Me.LnkLblDeferralCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblDeferralCount.Location = New System.Drawing.Point(351, 636)
        Me.LnkLblDeferralCount.Name = "LnkLblDeferralCount"
        Me.LnkLblDeferralCount.Size = New System.Drawing.Size(74, 13)
        Me.LnkLblDeferralCount.TabIndex = 11
        Me.LnkLblDeferralCount.TabStop = True
        Me.LnkLblDeferralCount.Text = "Deferral count"
        '
        'LnkLblProductName
        '
        Me.LnkLblProductName.AutoSize = True
        Me.LnkLblProductName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblProductName.Enabled = False
        Me.LnkLblProductName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LnkLblProductName.Location = New System.Drawing.Point(272, 636)
        Me.LnkLblProductName.Name = "LnkLblProductName"
        Me.LnkLblProductName.Size = New System.Drawing.Size(73, 13)
        Me.LnkLblProductName.TabIndex = 10
        Me.LnkLblProductName.TabStop = True
        Me.LnkLblProductName.Text = "Product name"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(26, 636)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(139, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Variables (click to insert): "
        '
        'ChkBxOverrideCompanyLogo
        '
        Me.ChkBxOverrideCompanyLogo.AutoSize = True
        Me.ChkBxOverrideCompanyLogo.BackColor = System.Drawing.SystemColors.Control
        Me.TblPanelForm.SetColumnSpan(Me.ChkBxOverrideCompanyLogo, 2)
        Me.ChkBxOverrideCompanyLogo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChkBxOverrideCompanyLogo.Location = New System.Drawing.Point(6, 6)
        Me.ChkBxOverrideCompanyLogo.Name = "ChkBxOverrideCompanyLogo"
        Me.ChkBxOverrideCompanyLogo.Size = New System.Drawing.Size(159, 24)
        Me.ChkBxOverrideCompanyLogo.TabIndex = 0
        Me.ChkBxOverrideCompanyLogo.Text = "Override Company Logo"
        Me.ChkBxOverrideCompanyLogo.UseVisualStyleBackColor = False
        '
        'ChkBxOverrideLocalization
        '
        Me.ChkBxOverrideLocalization.AutoSize = True
        Me.TblPanelForm.SetColumnSpan(Me.ChkBxOverrideLocalization, 8)
        Me.ChkBxOverrideLocalization.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChkBxOverrideLocalization.Location = New System.Drawing.Point(6, 260)
        Me.ChkBxOverrideLocalization.Name = "ChkBxOverrideLocalization"
        Me.ChkBxOverrideLocalization.Size = New System.Drawing.Size(423, 24)
        Me.ChkBxOverrideLocalization.TabIndex = 5
        Me.ChkBxOverrideLocalization.Text = "Override Localization"
        Me.ChkBxOverrideLocalization.UseVisualStyleBackColor = True
        '
        'TblPanelForm
        '
        Me.TblPanelForm.ColumnCount = 9
        Me.TblPanelForm.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TblPanelForm.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TblPanelForm.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TblPanelForm.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TblPanelForm.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TblPanelForm.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TblPanelForm.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TblPanelForm.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TblPanelForm.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TblPanelForm.Controls.Add(Me.lblLocalizationAlert, 1, 8)
        Me.TblPanelForm.Controls.Add(Me.BtnCancel, 8, 8)
        Me.TblPanelForm.Controls.Add(Me.TxtBxOrganizationName, 2, 3)
        Me.TblPanelForm.Controls.Add(Me.GrpBxCompanyLogo, 1, 1)
        Me.TblPanelForm.Controls.Add(Me.LblOrgName, 1, 3)
        Me.TblPanelForm.Controls.Add(Me.BtnOk, 7, 8)
        Me.TblPanelForm.Controls.Add(Me.LnkLblDeferralDate, 5, 6)
        Me.TblPanelForm.Controls.Add(Me.GrpBxLocalization, 1, 5)
        Me.TblPanelForm.Controls.Add(Me.LnkLblDeferralCount, 4, 6)
        Me.TblPanelForm.Controls.Add(Me.LnkLblProductName, 3, 6)
        Me.TblPanelForm.Controls.Add(Me.LnkLblOrganizationName, 2, 6)
        Me.TblPanelForm.Controls.Add(Me.Label3, 1, 6)
        Me.TblPanelForm.Controls.Add(Me.ChkBxOverrideCompanyLogo, 0, 0)
        Me.TblPanelForm.Controls.Add(Me.ChkBxOverrideOrganizationName, 0, 2)
        Me.TblPanelForm.Controls.Add(Me.ChkBxOverrideLocalization, 0, 4)
        Me.TblPanelForm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TblPanelForm.Location = New System.Drawing.Point(0, 0)
        Me.TblPanelForm.Name = "TblPanelForm"
        Me.TblPanelForm.Padding = New System.Windows.Forms.Padding(3)
        Me.TblPanelForm.RowCount = 9
        Me.TblPanelForm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TblPanelForm.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TblPanelForm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TblPanelForm.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TblPanelForm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TblPanelForm.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TblPanelForm.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.TblPanelForm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TblPanelForm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TblPanelForm.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TblPanelForm.Size = New System.Drawing.Size(516, 691)
        Me.TblPanelForm.TabIndex = 10
        '
        'ChkBxOverrideOrganizationName
        '
        Me.ChkBxOverrideOrganizationName.AutoSize = True
        Me.TblPanelForm.SetColumnSpan(Me.ChkBxOverrideOrganizationName, 2)
        Me.ChkBxOverrideOrganizationName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChkBxOverrideOrganizationName.Location = New System.Drawing.Point(6, 204)
        Me.ChkBxOverrideOrganizationName.Name = "ChkBxOverrideOrganizationName"
        Me.ChkBxOverrideOrganizationName.Size = New System.Drawing.Size(159, 24)
        Me.ChkBxOverrideOrganizationName.TabIndex = 2
        Me.ChkBxOverrideOrganizationName.Text = "Override Organization Name"
        Me.ChkBxOverrideOrganizationName.UseVisualStyleBackColor = True
        '
        'lblLocalizationAlert
        '
        Me.lblLocalizationAlert.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblLocalizationAlert.AutoSize = True
        Me.TblPanelForm.SetColumnSpan(Me.lblLocalizationAlert, 3)
        Me.lblLocalizationAlert.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLocalizationAlert.ForeColor = System.Drawing.Color.Red
        Me.lblLocalizationAlert.Location = New System.Drawing.Point(26, 665)
        Me.lblLocalizationAlert.Name = "lblLocalizationAlert"
        Me.lblLocalizationAlert.Size = New System.Drawing.Size(315, 15)
        Me.lblLocalizationAlert.TabIndex = 11
        Me.lblLocalizationAlert.Text = "Please populate localization for all languages and intent."
        '
        'lblLanguageAlert
        '
        Me.lblLanguageAlert.AutoSize = True
        Me.lblLanguageAlert.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLanguageAlert.ForeColor = System.Drawing.Color.Red
        Me.lblLanguageAlert.Location = New System.Drawing.Point(112, 27)
        Me.lblLanguageAlert.Name = "lblLanguageAlert"
        Me.lblLanguageAlert.Size = New System.Drawing.Size(21, 26)
        Me.lblLanguageAlert.TabIndex = 20
        Me.lblLanguageAlert.Text = "*"
        Me.lblLanguageAlert.Visible = False
        '
        'lbllntentAlert
        '
        Me.lbllntentAlert.AutoSize = True
        Me.lbllntentAlert.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbllntentAlert.ForeColor = System.Drawing.Color.Red
        Me.lbllntentAlert.Location = New System.Drawing.Point(112, 54)
        Me.lbllntentAlert.Name = "lbllntentAlert"
        Me.lbllntentAlert.Size = New System.Drawing.Size(21, 26)
        Me.lbllntentAlert.TabIndex = 21
        Me.lbllntentAlert.Text = "*"
        Me.lbllntentAlert.Visible = False
        '
        'FrmConflictingProcessGlobalSettings
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(516, 691)
        Me.ControlBox = False
        Me.Controls.Add(Me.TblPanelForm)
        Me.MinimumSize = New System.Drawing.Size(532, 703)
        Me.Name = "FrmConflictingProcessGlobalSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Conflicting Process UI Settings"
        Me.GrpBxCompanyLogo.ResumeLayout(False)
        Me.GrpBxCompanyLogo.PerformLayout()
        CType(Me.PctBxCompanyLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpBxLocalization.ResumeLayout(False)
        Me.GrpBxLocalization.PerformLayout()
        Me.TblPanelForm.ResumeLayout(False)
        Me.TblPanelForm.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BtnCancel As Button
    Friend WithEvents BtnOk As Button
    Friend WithEvents GrpBxCompanyLogo As GroupBox
    Friend WithEvents LnkLblSetCustomerBanner As LinkLabel
    Friend WithEvents LnkLblUseDefaultBanner As LinkLabel
    Friend WithEvents LnkLblShowMeUserNotification As LinkLabel
    Friend WithEvents TxtBxOrganizationName As TextBox
    Friend WithEvents LblOrgName As Label
    Friend WithEvents LblCompanyLogo As Label
    Friend WithEvents PctBxCompanyLogo As PictureBox
    Friend WithEvents GrpBxLocalization As GroupBox
    Friend WithEvents LnkLblOrganizationName As LinkLabel
    Friend WithEvents LnkLblProductName As LinkLabel
    Friend WithEvents Label3 As Label
    Friend WithEvents TxtBxMainText As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents BtnAddRemoveLanguage As Button
    Friend WithEvents CmbBxLanguages As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents TxtBxHeader As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents TxtBxDeferralPolicyDate As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents TxtBxDeferralPolicyCount As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents TxtBxDefaultToProceed As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents TxtBxDefaultToDefer As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents CmbBxIntent As ComboBox
    Friend WithEvents Label5 As Label
    Friend WithEvents LnkLblDeferralDate As LinkLabel
    Friend WithEvents LnkLblDeferralCount As LinkLabel
    Friend WithEvents BtnResetToDefault As Button
    Friend WithEvents BtnPaste As Button
    Friend WithEvents BtnCopy As Button
    Friend WithEvents ChkBxOverrideCompanyLogo As CheckBox
    Friend WithEvents ChkBxOverrideLocalization As CheckBox
    Friend WithEvents TblPanelForm As TableLayoutPanel
    Friend WithEvents ChkBxOverrideOrganizationName As CheckBox
    Friend WithEvents lblLocalizationAlert As Label
    Friend WithEvents lbllntentAlert As Label
    Friend WithEvents lblLanguageAlert As Label
End Class
End Namespace
