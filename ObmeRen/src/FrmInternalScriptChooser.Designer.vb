Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmInternalScriptChooser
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
        Me.chkBxAbortOnRecommendedPreScriptFail = New System.Windows.Forms.CheckBox()
        Me.pctBxPostScript = New System.Windows.Forms.PictureBox()
        Me.pctBxPreScript = New System.Windows.Forms.PictureBox()
        Me.pctBxInfoScript = New System.Windows.Forms.PictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.txtBxRecommendedPostscriptArgument = New System.Windows.Forms.TextBox()
        Me.txtBxRecommendedPostscriptPath = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtBxRecommendedPrescriptArgument = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtBxRecommendedPrescriptPath = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtBxRecommendedPrescriptDescription = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.lnkLblViewRecommendedPrescript = New System.Windows.Forms.LinkLabel()
        Me.txtBxRecommendedPostscriptDescription = New System.Windows.Forms.TextBox()
        Me.lnkLblViewRecommendedPostscript = New System.Windows.Forms.LinkLabel()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.chkBxDisablePostscript = New System.Windows.Forms.CheckBox()
        Me.chkBxDisablePrescript = New System.Windows.Forms.CheckBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabRecommendedScripts = New System.Windows.Forms.TabPage()
        Me.TabRequiredScripts = New System.Windows.Forms.TabPage()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lnkLblViewRequiredPostscript = New System.Windows.Forms.LinkLabel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.txtBxRequiredPrescriptPath = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.lnkLblViewRequiredPrescript = New System.Windows.Forms.LinkLabel()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtBxRequiredPostscriptArgument = New System.Windows.Forms.TextBox()
        Me.chkBxAbortOnRequiredPreScriptFail = New System.Windows.Forms.CheckBox()
        Me.txtBxRequiredPostscriptPath = New System.Windows.Forms.TextBox()
        Me.txtBxRequiredPrescriptArgument = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtBxRequiredPrescriptDescription = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtBxRequiredPostscriptDescription = New System.Windows.Forms.TextBox()
        CType(Me.pctBxPostScript, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pctBxPreScript, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pctBxInfoScript, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.TabRecommendedScripts.SuspendLayout()
        Me.TabRequiredScripts.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkBxAbortOnRecommendedPreScriptFail
        '
        Me.chkBxAbortOnRecommendedPreScriptFail.AutoSize = True
        Me.chkBxAbortOnRecommendedPreScriptFail.Location = New System.Drawing.Point(154, 61)
        Me.chkBxAbortOnRecommendedPreScriptFail.Name = "chkBxAbortOnRecommendedPreScriptFail"
        Me.chkBxAbortOnRecommendedPreScriptFail.Size = New System.Drawing.Size(474, 17)
        Me.chkBxAbortOnRecommendedPreScriptFail.TabIndex = 6
        Me.chkBxAbortOnRecommendedPreScriptFail.Text = "Don't attempt software update if the pre-update script returns an exit code other " & _
    "than 0 or 3010."
        Me.chkBxAbortOnRecommendedPreScriptFail.UseVisualStyleBackColor = True
        '
        'pctBxPostScript
        '
        Me.pctBxPostScript.BackgroundImage = My.Resources.Resources.post_update_icon
        Me.pctBxPostScript.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.pctBxPostScript.Location = New System.Drawing.Point(7, 204)
        Me.pctBxPostScript.Name = "pctBxPostScript"
        Me.pctBxPostScript.Size = New System.Drawing.Size(25, 25)
        Me.pctBxPostScript.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pctBxPostScript.TabIndex = 33
        Me.pctBxPostScript.TabStop = False
        '
        'pctBxPreScript
        '
        Me.pctBxPreScript.BackgroundImage = My.Resources.Resources.pre_update_icon
        Me.pctBxPreScript.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.pctBxPreScript.Location = New System.Drawing.Point(7, 3)
        Me.pctBxPreScript.Name = "pctBxPreScript"
        Me.pctBxPreScript.Size = New System.Drawing.Size(25, 25)
        Me.pctBxPreScript.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pctBxPreScript.TabIndex = 31
        Me.pctBxPreScript.TabStop = False
        '
        'pctBxInfoScript
        '
        Me.pctBxInfoScript.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pctBxInfoScript.BackgroundImage = My.Resources.Resources.EmptyOrUnkown_Catalog_Expiration
        Me.pctBxInfoScript.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.pctBxInfoScript.Location = New System.Drawing.Point(12, 390)
        Me.pctBxInfoScript.Name = "pctBxInfoScript"
        Me.pctBxInfoScript.Size = New System.Drawing.Size(25, 25)
        Me.pctBxInfoScript.TabIndex = 28
        Me.pctBxInfoScript.TabStop = False
        '
        'Label3
        '
        Me.Label3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(43, 390)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(729, 38)
        Me.Label3.TabIndex = 19
        Me.Label3.Text = "If this product has already been published with full-content, you will need to ri" & _
    "ght-click the product and choose to Republish update(s) for these script(s) to b" & _
    "e included."
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOk.Location = New System.Drawing.Point(616, 446)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 21
        Me.btnOk.Text = "&OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(697, 446)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 22
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'txtBxRecommendedPostscriptArgument
        '
        Me.txtBxRecommendedPostscriptArgument.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxRecommendedPostscriptArgument.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxRecommendedPostscriptArgument.Location = New System.Drawing.Point(154, 234)
        Me.txtBxRecommendedPostscriptArgument.Name = "txtBxRecommendedPostscriptArgument"
        Me.txtBxRecommendedPostscriptArgument.ReadOnly = True
        Me.txtBxRecommendedPostscriptArgument.Size = New System.Drawing.Size(610, 21)
        Me.txtBxRecommendedPostscriptArgument.TabIndex = 15
        '
        'txtBxRecommendedPostscriptPath
        '
        Me.txtBxRecommendedPostscriptPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxRecommendedPostscriptPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxRecommendedPostscriptPath.Location = New System.Drawing.Point(154, 207)
        Me.txtBxRecommendedPostscriptPath.Name = "txtBxRecommendedPostscriptPath"
        Me.txtBxRecommendedPostscriptPath.ReadOnly = True
        Me.txtBxRecommendedPostscriptPath.Size = New System.Drawing.Size(610, 21)
        Me.txtBxRecommendedPostscriptPath.TabIndex = 11
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label5.Location = New System.Drawing.Point(38, 237)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(66, 15)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Argument: "
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label2.Location = New System.Drawing.Point(38, 210)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(115, 15)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Post-Update Script: "
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtBxRecommendedPrescriptArgument
        '
        Me.txtBxRecommendedPrescriptArgument.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxRecommendedPrescriptArgument.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxRecommendedPrescriptArgument.Location = New System.Drawing.Point(154, 34)
        Me.txtBxRecommendedPrescriptArgument.Name = "txtBxRecommendedPrescriptArgument"
        Me.txtBxRecommendedPrescriptArgument.ReadOnly = True
        Me.txtBxRecommendedPrescriptArgument.Size = New System.Drawing.Size(610, 21)
        Me.txtBxRecommendedPrescriptArgument.TabIndex = 5
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label6.Location = New System.Drawing.Point(38, 36)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(66, 15)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Argument: "
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtBxRecommendedPrescriptPath
        '
        Me.txtBxRecommendedPrescriptPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxRecommendedPrescriptPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxRecommendedPrescriptPath.Location = New System.Drawing.Point(154, 7)
        Me.txtBxRecommendedPrescriptPath.Name = "txtBxRecommendedPrescriptPath"
        Me.txtBxRecommendedPrescriptPath.ReadOnly = True
        Me.txtBxRecommendedPrescriptPath.Size = New System.Drawing.Size(610, 21)
        Me.txtBxRecommendedPrescriptPath.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label1.Location = New System.Drawing.Point(38, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(110, 15)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Pre-Update Script: "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtBxRecommendedPrescriptDescription
        '
        Me.txtBxRecommendedPrescriptDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxRecommendedPrescriptDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxRecommendedPrescriptDescription.Location = New System.Drawing.Point(154, 84)
        Me.txtBxRecommendedPrescriptDescription.Multiline = True
        Me.txtBxRecommendedPrescriptDescription.Name = "txtBxRecommendedPrescriptDescription"
        Me.txtBxRecommendedPrescriptDescription.ReadOnly = True
        Me.txtBxRecommendedPrescriptDescription.Size = New System.Drawing.Size(610, 53)
        Me.txtBxRecommendedPrescriptDescription.TabIndex = 8
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label7.Location = New System.Drawing.Point(38, 86)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(75, 15)
        Me.Label7.TabIndex = 7
        Me.Label7.Text = "Description: "
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lnkLblViewRecommendedPrescript
        '
        Me.lnkLblViewRecommendedPrescript.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkLblViewRecommendedPrescript.AutoSize = True
        Me.lnkLblViewRecommendedPrescript.Location = New System.Drawing.Point(707, 139)
        Me.lnkLblViewRecommendedPrescript.Name = "lnkLblViewRecommendedPrescript"
        Me.lnkLblViewRecommendedPrescript.Size = New System.Drawing.Size(58, 13)
        Me.lnkLblViewRecommendedPrescript.TabIndex = 9
        Me.lnkLblViewRecommendedPrescript.TabStop = True
        Me.lnkLblViewRecommendedPrescript.Text = "View script"
        '
        'txtBxRecommendedPostscriptDescription
        '
        Me.txtBxRecommendedPostscriptDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxRecommendedPostscriptDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxRecommendedPostscriptDescription.Location = New System.Drawing.Point(154, 261)
        Me.txtBxRecommendedPostscriptDescription.Multiline = True
        Me.txtBxRecommendedPostscriptDescription.Name = "txtBxRecommendedPostscriptDescription"
        Me.txtBxRecommendedPostscriptDescription.ReadOnly = True
        Me.txtBxRecommendedPostscriptDescription.Size = New System.Drawing.Size(610, 53)
        Me.txtBxRecommendedPostscriptDescription.TabIndex = 17
        '
        'lnkLblViewRecommendedPostscript
        '
        Me.lnkLblViewRecommendedPostscript.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkLblViewRecommendedPostscript.AutoSize = True
        Me.lnkLblViewRecommendedPostscript.Location = New System.Drawing.Point(706, 317)
        Me.lnkLblViewRecommendedPostscript.Name = "lnkLblViewRecommendedPostscript"
        Me.lnkLblViewRecommendedPostscript.Size = New System.Drawing.Size(58, 13)
        Me.lnkLblViewRecommendedPostscript.TabIndex = 18
        Me.lnkLblViewRecommendedPostscript.TabStop = True
        Me.lnkLblViewRecommendedPostscript.Text = "View script"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label8.Location = New System.Drawing.Point(38, 264)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(75, 15)
        Me.Label8.TabIndex = 16
        Me.Label8.Text = "Description: "
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkBxDisablePostscript
        '
        Me.chkBxDisablePostscript.AutoSize = True
        Me.chkBxDisablePostscript.Location = New System.Drawing.Point(154, 320)
        Me.chkBxDisablePostscript.Name = "chkBxDisablePostscript"
        Me.chkBxDisablePostscript.Size = New System.Drawing.Size(377, 17)
        Me.chkBxDisablePostscript.TabIndex = 34
        Me.chkBxDisablePostscript.Text = "Disable the RallaTix recommended post-update script for this product."
        Me.chkBxDisablePostscript.UseVisualStyleBackColor = True
        Me.chkBxDisablePostscript.Visible = False
        '
        'chkBxDisablePrescript
        '
        Me.chkBxDisablePrescript.AutoSize = True
        Me.chkBxDisablePrescript.Location = New System.Drawing.Point(154, 143)
        Me.chkBxDisablePrescript.Name = "chkBxDisablePrescript"
        Me.chkBxDisablePrescript.Size = New System.Drawing.Size(372, 17)
        Me.chkBxDisablePrescript.TabIndex = 34
        Me.chkBxDisablePrescript.Text = "Disable the RallaTix recommended pre-update script for this product."
        Me.chkBxDisablePrescript.UseVisualStyleBackColor = True
        Me.chkBxDisablePrescript.Visible = False
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabRecommendedScripts)
        Me.TabControl1.Controls.Add(Me.TabRequiredScripts)
        Me.TabControl1.Location = New System.Drawing.Point(2, 8)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(779, 376)
        Me.TabControl1.TabIndex = 35
        '
        'TabRecommendedScripts
        '
        Me.TabRecommendedScripts.Controls.Add(Me.pctBxPreScript)
        Me.TabRecommendedScripts.Controls.Add(Me.chkBxDisablePostscript)
        Me.TabRecommendedScripts.Controls.Add(Me.chkBxDisablePrescript)
        Me.TabRecommendedScripts.Controls.Add(Me.lnkLblViewRecommendedPostscript)
        Me.TabRecommendedScripts.Controls.Add(Me.Label1)
        Me.TabRecommendedScripts.Controls.Add(Me.pctBxPostScript)
        Me.TabRecommendedScripts.Controls.Add(Me.txtBxRecommendedPrescriptPath)
        Me.TabRecommendedScripts.Controls.Add(Me.Label6)
        Me.TabRecommendedScripts.Controls.Add(Me.lnkLblViewRecommendedPrescript)
        Me.TabRecommendedScripts.Controls.Add(Me.Label7)
        Me.TabRecommendedScripts.Controls.Add(Me.txtBxRecommendedPostscriptArgument)
        Me.TabRecommendedScripts.Controls.Add(Me.chkBxAbortOnRecommendedPreScriptFail)
        Me.TabRecommendedScripts.Controls.Add(Me.txtBxRecommendedPostscriptPath)
        Me.TabRecommendedScripts.Controls.Add(Me.txtBxRecommendedPrescriptArgument)
        Me.TabRecommendedScripts.Controls.Add(Me.Label5)
        Me.TabRecommendedScripts.Controls.Add(Me.txtBxRecommendedPrescriptDescription)
        Me.TabRecommendedScripts.Controls.Add(Me.Label2)
        Me.TabRecommendedScripts.Controls.Add(Me.Label8)
        Me.TabRecommendedScripts.Controls.Add(Me.txtBxRecommendedPostscriptDescription)
        Me.TabRecommendedScripts.Location = New System.Drawing.Point(4, 22)
        Me.TabRecommendedScripts.Name = "TabRecommendedScripts"
        Me.TabRecommendedScripts.Padding = New System.Windows.Forms.Padding(3)
        Me.TabRecommendedScripts.Size = New System.Drawing.Size(771, 350)
        Me.TabRecommendedScripts.TabIndex = 0
        Me.TabRecommendedScripts.Text = "Recommended scripts"
        Me.TabRecommendedScripts.UseVisualStyleBackColor = True
        '
        'TabRequiredScripts
        '
        Me.TabRequiredScripts.Controls.Add(Me.PictureBox1)
        Me.TabRequiredScripts.Controls.Add(Me.lnkLblViewRequiredPostscript)
        Me.TabRequiredScripts.Controls.Add(Me.Label4)
        Me.TabRequiredScripts.Controls.Add(Me.PictureBox2)
        Me.TabRequiredScripts.Controls.Add(Me.txtBxRequiredPrescriptPath)
        Me.TabRequiredScripts.Controls.Add(Me.Label9)
        Me.TabRequiredScripts.Controls.Add(Me.lnkLblViewRequiredPrescript)
        Me.TabRequiredScripts.Controls.Add(Me.Label10)
        Me.TabRequiredScripts.Controls.Add(Me.txtBxRequiredPostscriptArgument)
        Me.TabRequiredScripts.Controls.Add(Me.chkBxAbortOnRequiredPreScriptFail)
        Me.TabRequiredScripts.Controls.Add(Me.txtBxRequiredPostscriptPath)
        Me.TabRequiredScripts.Controls.Add(Me.txtBxRequiredPrescriptArgument)
        Me.TabRequiredScripts.Controls.Add(Me.Label11)
        Me.TabRequiredScripts.Controls.Add(Me.txtBxRequiredPrescriptDescription)
        Me.TabRequiredScripts.Controls.Add(Me.Label12)
        Me.TabRequiredScripts.Controls.Add(Me.Label13)
        Me.TabRequiredScripts.Controls.Add(Me.txtBxRequiredPostscriptDescription)
        Me.TabRequiredScripts.Location = New System.Drawing.Point(4, 22)
        Me.TabRequiredScripts.Name = "TabRequiredScripts"
        Me.TabRequiredScripts.Padding = New System.Windows.Forms.Padding(3)
        Me.TabRequiredScripts.Size = New System.Drawing.Size(771, 350)
        Me.TabRequiredScripts.TabIndex = 1
        Me.TabRequiredScripts.Text = "Required scripts"
        Me.TabRequiredScripts.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImage = My.Resources.Resources.pre_update_icon
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.PictureBox1.Location = New System.Drawing.Point(7, 3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(25, 25)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 50
        Me.PictureBox1.TabStop = False
        '
        'lnkLblViewRequiredPostscript
        '
        Me.lnkLblViewRequiredPostscript.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkLblViewRequiredPostscript.AutoSize = True
        Me.lnkLblViewRequiredPostscript.Location = New System.Drawing.Point(706, 317)
        Me.lnkLblViewRequiredPostscript.Name = "lnkLblViewRequiredPostscript"
        Me.lnkLblViewRequiredPostscript.Size = New System.Drawing.Size(58, 13)
        Me.lnkLblViewRequiredPostscript.TabIndex = 49
        Me.lnkLblViewRequiredPostscript.TabStop = True
        Me.lnkLblViewRequiredPostscript.Text = "View script"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label4.Location = New System.Drawing.Point(38, 9)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(110, 15)
        Me.Label4.TabIndex = 35
        Me.Label4.Text = "Pre-Update Script: "
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PictureBox2
        '
        Me.PictureBox2.BackgroundImage = My.Resources.Resources.post_update_icon
        Me.PictureBox2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.PictureBox2.Location = New System.Drawing.Point(7, 204)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(25, 25)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox2.TabIndex = 51
        Me.PictureBox2.TabStop = False
        '
        'txtBxRequiredPrescriptPath
        '
        Me.txtBxRequiredPrescriptPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxRequiredPrescriptPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxRequiredPrescriptPath.Location = New System.Drawing.Point(154, 7)
        Me.txtBxRequiredPrescriptPath.Name = "txtBxRequiredPrescriptPath"
        Me.txtBxRequiredPrescriptPath.ReadOnly = True
        Me.txtBxRequiredPrescriptPath.Size = New System.Drawing.Size(610, 21)
        Me.txtBxRequiredPrescriptPath.TabIndex = 36
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label9.Location = New System.Drawing.Point(38, 36)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(66, 15)
        Me.Label9.TabIndex = 37
        Me.Label9.Text = "Argument: "
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lnkLblViewRequiredPrescript
        '
        Me.lnkLblViewRequiredPrescript.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkLblViewRequiredPrescript.AutoSize = True
        Me.lnkLblViewRequiredPrescript.Location = New System.Drawing.Point(707, 139)
        Me.lnkLblViewRequiredPrescript.Name = "lnkLblViewRequiredPrescript"
        Me.lnkLblViewRequiredPrescript.Size = New System.Drawing.Size(58, 13)
        Me.lnkLblViewRequiredPrescript.TabIndex = 42
        Me.lnkLblViewRequiredPrescript.TabStop = True
        Me.lnkLblViewRequiredPrescript.Text = "View script"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label10.Location = New System.Drawing.Point(38, 86)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(75, 15)
        Me.Label10.TabIndex = 40
        Me.Label10.Text = "Description: "
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtBxRequiredPostscriptArgument
        '
        Me.txtBxRequiredPostscriptArgument.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxRequiredPostscriptArgument.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxRequiredPostscriptArgument.Location = New System.Drawing.Point(154, 234)
        Me.txtBxRequiredPostscriptArgument.Name = "txtBxRequiredPostscriptArgument"
        Me.txtBxRequiredPostscriptArgument.ReadOnly = True
        Me.txtBxRequiredPostscriptArgument.Size = New System.Drawing.Size(610, 21)
        Me.txtBxRequiredPostscriptArgument.TabIndex = 46
        '
        'chkBxAbortOnRequiredPreScriptFail
        '
        Me.chkBxAbortOnRequiredPreScriptFail.AutoSize = True
        Me.chkBxAbortOnRequiredPreScriptFail.Location = New System.Drawing.Point(154, 61)
        Me.chkBxAbortOnRequiredPreScriptFail.Name = "chkBxAbortOnRequiredPreScriptFail"
        Me.chkBxAbortOnRequiredPreScriptFail.Size = New System.Drawing.Size(474, 17)
        Me.chkBxAbortOnRequiredPreScriptFail.TabIndex = 39
        Me.chkBxAbortOnRequiredPreScriptFail.Text = "Don't attempt software update if the pre-update script returns an exit code other " & _
    "than 0 or 3010."
        Me.chkBxAbortOnRequiredPreScriptFail.UseVisualStyleBackColor = True
        '
        'txtBxRequiredPostscriptPath
        '
        Me.txtBxRequiredPostscriptPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxRequiredPostscriptPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxRequiredPostscriptPath.Location = New System.Drawing.Point(154, 207)
        Me.txtBxRequiredPostscriptPath.Name = "txtBxRequiredPostscriptPath"
        Me.txtBxRequiredPostscriptPath.ReadOnly = True
        Me.txtBxRequiredPostscriptPath.Size = New System.Drawing.Size(610, 21)
        Me.txtBxRequiredPostscriptPath.TabIndex = 44
        '
        'txtBxRequiredPrescriptArgument
        '
        Me.txtBxRequiredPrescriptArgument.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxRequiredPrescriptArgument.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxRequiredPrescriptArgument.Location = New System.Drawing.Point(154, 34)
        Me.txtBxRequiredPrescriptArgument.Name = "txtBxRequiredPrescriptArgument"
        Me.txtBxRequiredPrescriptArgument.ReadOnly = True
        Me.txtBxRequiredPrescriptArgument.Size = New System.Drawing.Size(610, 21)
        Me.txtBxRequiredPrescriptArgument.TabIndex = 38
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label11.Location = New System.Drawing.Point(38, 237)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(66, 15)
        Me.Label11.TabIndex = 45
        Me.Label11.Text = "Argument: "
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtBxRequiredPrescriptDescription
        '
        Me.txtBxRequiredPrescriptDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxRequiredPrescriptDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxRequiredPrescriptDescription.Location = New System.Drawing.Point(154, 84)
        Me.txtBxRequiredPrescriptDescription.Multiline = True
        Me.txtBxRequiredPrescriptDescription.Name = "txtBxRequiredPrescriptDescription"
        Me.txtBxRequiredPrescriptDescription.ReadOnly = True
        Me.txtBxRequiredPrescriptDescription.Size = New System.Drawing.Size(610, 53)
        Me.txtBxRequiredPrescriptDescription.TabIndex = 41
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label12.Location = New System.Drawing.Point(38, 210)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(115, 15)
        Me.Label12.TabIndex = 43
        Me.Label12.Text = "Post-Update Script: "
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label13.Location = New System.Drawing.Point(38, 264)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(75, 15)
        Me.Label13.TabIndex = 47
        Me.Label13.Text = "Description: "
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtBxRequiredPostscriptDescription
        '
        Me.txtBxRequiredPostscriptDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxRequiredPostscriptDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxRequiredPostscriptDescription.Location = New System.Drawing.Point(154, 261)
        Me.txtBxRequiredPostscriptDescription.Multiline = True
        Me.txtBxRequiredPostscriptDescription.Name = "txtBxRequiredPostscriptDescription"
        Me.txtBxRequiredPostscriptDescription.ReadOnly = True
        Me.txtBxRequiredPostscriptDescription.Size = New System.Drawing.Size(610, 53)
        Me.txtBxRequiredPostscriptDescription.TabIndex = 48
        '
        'FrmInternalScriptChooser
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(784, 481)
        Me.ControlBox = False
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.pctBxInfoScript)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.MinimumSize = New System.Drawing.Size(800, 520)
        Me.Name = "FrmInternalScriptChooser"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "RallaTix Defined Script(s)"
        CType(Me.pctBxPostScript, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pctBxPreScript, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pctBxInfoScript, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.TabRecommendedScripts.ResumeLayout(False)
        Me.TabRecommendedScripts.PerformLayout()
        Me.TabRequiredScripts.ResumeLayout(False)
        Me.TabRequiredScripts.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkBxAbortOnRecommendedPreScriptFail As CheckBox
    Friend WithEvents pctBxPostScript As PictureBox
    Friend WithEvents pctBxPreScript As PictureBox
    Friend WithEvents pctBxInfoScript As PictureBox
    Friend WithEvents Label3 As Label
    Friend WithEvents btnOk As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents txtBxRecommendedPostscriptArgument As TextBox
    Friend WithEvents txtBxRecommendedPostscriptPath As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents txtBxRecommendedPrescriptArgument As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents txtBxRecommendedPrescriptPath As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents txtBxRecommendedPrescriptDescription As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents lnkLblViewRecommendedPrescript As LinkLabel
    Friend WithEvents txtBxRecommendedPostscriptDescription As TextBox
    Friend WithEvents lnkLblViewRecommendedPostscript As LinkLabel
    Friend WithEvents Label8 As Label
    Friend WithEvents chkBxDisablePostscript As CheckBox
    Friend WithEvents chkBxDisablePrescript As CheckBox
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabRecommendedScripts As TabPage
    Friend WithEvents TabRequiredScripts As TabPage
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents lnkLblViewRequiredPostscript As LinkLabel
    Friend WithEvents Label4 As Label
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents txtBxRequiredPrescriptPath As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents lnkLblViewRequiredPrescript As LinkLabel
    Friend WithEvents Label10 As Label
    Friend WithEvents txtBxRequiredPostscriptArgument As TextBox
    Friend WithEvents chkBxAbortOnRequiredPreScriptFail As CheckBox
    Friend WithEvents txtBxRequiredPostscriptPath As TextBox
    Friend WithEvents txtBxRequiredPrescriptArgument As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents txtBxRequiredPrescriptDescription As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents txtBxRequiredPostscriptDescription As TextBox
End Class
End Namespace
