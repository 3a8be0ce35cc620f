Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmScriptChooser
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtBxPreCommand = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtBxPostCommand = New System.Windows.Forms.TextBox()
        Me.fileBrowser = New System.Windows.Forms.OpenFileDialog()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnBrowsePreCommand = New System.Windows.Forms.Button()
        Me.btnBrowsePostCommand = New System.Windows.Forms.Button()
        Me.btnRemovePreCommand = New System.Windows.Forms.Button()
        Me.btnRemovePostCommand = New System.Windows.Forms.Button()
        Me.LblTopNotice = New System.Windows.Forms.Label()
        Me.pctBxInfoScript = New System.Windows.Forms.PictureBox()
        Me.pctBxPreScript = New System.Windows.Forms.PictureBox()
        Me.pctBxPostScript = New System.Windows.Forms.PictureBox()
        Me.chkBxAbortOnPreScriptFail = New System.Windows.Forms.CheckBox()
        Me.txtBxPostCommandArg = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtBxPreCommandArg = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.LstBxAdditionalFiles = New System.Windows.Forms.ListBox()
        Me.BtnBrowseAdditionalFiles = New System.Windows.Forms.Button()
        Me.BtnRemoveAdditionalFiles = New System.Windows.Forms.Button()
        Me.pctBxInfoAdditionalFiles = New System.Windows.Forms.PictureBox()
        Me.ChkBxRunBeforeSkipOrKill = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.LstBxAdditionalFolders = New System.Windows.Forms.ListBox()
        Me.BtnRemoveAdditionalFolders = New System.Windows.Forms.Button()
        Me.pctBxInfoAdditionalFolders = New System.Windows.Forms.PictureBox()
        Me.BtnBrowseAdditionalFolders = New System.Windows.Forms.Button()
        Me.LnkLbl_MoreInfo = New System.Windows.Forms.LinkLabel()
        Me.TabControl_Scripts = New System.Windows.Forms.TabControl()
        Me.TabPage_Install = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.LnkLblInstallPreVendorName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblInstallPreProductName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblInstallPreVersion = New System.Windows.Forms.LinkLabel()
        Me.LnkLblInstallPostVendorName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblInstallPostProductName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblInstallPostVersion = New System.Windows.Forms.LinkLabel()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.LnkLblInstallPostReturnCode = New System.Windows.Forms.LinkLabel()
        Me.LnkLblInstallPostPackageID = New System.Windows.Forms.LinkLabel()
        Me.LnkLblInstallPrePackageID = New System.Windows.Forms.LinkLabel()
        Me.TabPage_Uninstall = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.ChkBxRunBeforeSkipOrKillUninstall = New System.Windows.Forms.CheckBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btnBrowsePreCommandUninstall = New System.Windows.Forms.Button()
        Me.btnRemovePreCommandUninstall = New System.Windows.Forms.Button()
        Me.btnRemovePostCommandUninstall = New System.Windows.Forms.Button()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.chkBxAbortOnPreScriptFailUninstall = New System.Windows.Forms.CheckBox()
        Me.txtBxPreCommandUninstall = New System.Windows.Forms.TextBox()
        Me.txtBxPostCommandArgUninstall = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtBxPostCommandUninstall = New System.Windows.Forms.TextBox()
        Me.txtBxPreCommandArgUninstall = New System.Windows.Forms.TextBox()
        Me.btnBrowsePostCommandUninstall = New System.Windows.Forms.Button()
        Me.LnkLblUninstallPreVendorName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblUninstallPreProductName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblUninstallPreVersion = New System.Windows.Forms.LinkLabel()
        Me.LnkLblUninstallPostVendorName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblUninstallPostProductName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblUninstallPostVersion = New System.Windows.Forms.LinkLabel()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.LnkLblUninstallPostReturnCode = New System.Windows.Forms.LinkLabel()
        Me.LnkLblUninstallPrePackageID = New System.Windows.Forms.LinkLabel()
        Me.LnkLblUninstallPostPackageID = New System.Windows.Forms.LinkLabel()
        Me.LblScriptFileError = New System.Windows.Forms.Label()
        CType(Me.pctBxInfoScript, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pctBxPreScript, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pctBxPostScript, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pctBxInfoAdditionalFiles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.pctBxInfoAdditionalFolders, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl_Scripts.SuspendLayout()
        Me.TabPage_Install.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.TabPage_Uninstall.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label1.Location = New System.Drawing.Point(34, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(60, 15)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Pre Script"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtBxPreCommand
        '
        Me.txtBxPreCommand.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxPreCommand.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtBxPreCommand.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories
        Me.TableLayoutPanel2.SetColumnSpan(Me.txtBxPreCommand, 5)
        Me.txtBxPreCommand.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxPreCommand.Location = New System.Drawing.Point(106, 5)
        Me.txtBxPreCommand.Name = "txtBxPreCommand"
        Me.txtBxPreCommand.Size = New System.Drawing.Size(544, 21)
        Me.txtBxPreCommand.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label2.Location = New System.Drawing.Point(34, 138)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(65, 15)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Post Script"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtBxPostCommand
        '
        Me.txtBxPostCommand.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxPostCommand.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtBxPostCommand.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories
        Me.TableLayoutPanel2.SetColumnSpan(Me.txtBxPostCommand, 5)
        Me.txtBxPostCommand.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxPostCommand.Location = New System.Drawing.Point(106, 135)
        Me.txtBxPostCommand.Name = "txtBxPostCommand"
        Me.txtBxPostCommand.Size = New System.Drawing.Size(544, 21)
        Me.txtBxPostCommand.TabIndex = 9
        '
        'fileBrowser
        '
        Me.fileBrowser.Filter = "Supported Files|*.bat;*.vbs;*.ps1;*.exe;*.msi;*.cmd|Batch|*.bat|PowerShell|*.ps1|" & _
            "VbScripts|*.vbs|Executable|*.exe|Msi|*.msi"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(715, 568)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOk.Location = New System.Drawing.Point(634, 568)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 4
        Me.btnOk.Text = "&OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnBrowsePreCommand
        '
        Me.btnBrowsePreCommand.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowsePreCommand.Location = New System.Drawing.Point(687, 3)
        Me.btnBrowsePreCommand.Name = "btnBrowsePreCommand"
        Me.btnBrowsePreCommand.Size = New System.Drawing.Size(77, 25)
        Me.btnBrowsePreCommand.TabIndex = 3
        Me.btnBrowsePreCommand.Text = "Browse…"
        Me.btnBrowsePreCommand.UseVisualStyleBackColor = True
        '
        'btnBrowsePostCommand
        '
        Me.btnBrowsePostCommand.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowsePostCommand.Location = New System.Drawing.Point(689, 133)
        Me.btnBrowsePostCommand.Name = "btnBrowsePostCommand"
        Me.btnBrowsePostCommand.Size = New System.Drawing.Size(75, 25)
        Me.btnBrowsePostCommand.TabIndex = 11
        Me.btnBrowsePostCommand.Text = "Browse…"
        Me.btnBrowsePostCommand.UseVisualStyleBackColor = True
        '
        'btnRemovePreCommand
        '
        Me.btnRemovePreCommand.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemovePreCommand.BackgroundImage = My.Resources.Resources.Remove
        Me.btnRemovePreCommand.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnRemovePreCommand.Location = New System.Drawing.Point(656, 3)
        Me.btnRemovePreCommand.Name = "btnRemovePreCommand"
        Me.btnRemovePreCommand.Size = New System.Drawing.Size(25, 25)
        Me.btnRemovePreCommand.TabIndex = 2
        Me.btnRemovePreCommand.UseVisualStyleBackColor = True
        '
        'btnRemovePostCommand
        '
        Me.btnRemovePostCommand.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemovePostCommand.BackgroundImage = My.Resources.Resources.Remove
        Me.btnRemovePostCommand.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnRemovePostCommand.Location = New System.Drawing.Point(656, 133)
        Me.btnRemovePostCommand.Name = "btnRemovePostCommand"
        Me.btnRemovePostCommand.Size = New System.Drawing.Size(25, 25)
        Me.btnRemovePostCommand.TabIndex = 10
        Me.btnRemovePostCommand.UseVisualStyleBackColor = True
        '
        'LblTopNotice
        '
        Me.LblTopNotice.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblTopNotice.Location = New System.Drawing.Point(42, 9)
        Me.LblTopNotice.Name = "LblTopNotice"
        Me.LblTopNotice.Size = New System.Drawing.Size(532, 28)
        Me.LblTopNotice.TabIndex = 0
        Me.LblTopNotice.Text = "The specified scripts, files and folders are packaged with the application content" & _
            "."
        Me.LblTopNotice.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pctBxInfoScript
        '
        Me.pctBxInfoScript.BackgroundImage = My.Resources.Resources.EmptyOrUnkown_Catalog_Expiration
        Me.pctBxInfoScript.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.pctBxInfoScript.Location = New System.Drawing.Point(11, 12)
        Me.pctBxInfoScript.Name = "pctBxInfoScript"
        Me.pctBxInfoScript.Size = New System.Drawing.Size(25, 25)
        Me.pctBxInfoScript.TabIndex = 11
        Me.pctBxInfoScript.TabStop = False
        '
        'pctBxPreScript
        '
        Me.pctBxPreScript.BackgroundImage = My.Resources.Resources.pre_update_icon
        Me.pctBxPreScript.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.pctBxPreScript.Location = New System.Drawing.Point(3, 3)
        Me.pctBxPreScript.Name = "pctBxPreScript"
        Me.pctBxPreScript.Size = New System.Drawing.Size(25, 25)
        Me.pctBxPreScript.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pctBxPreScript.TabIndex = 12
        Me.pctBxPreScript.TabStop = False
        '
        'pctBxPostScript
        '
        Me.pctBxPostScript.BackgroundImage = My.Resources.Resources.post_update_icon
        Me.pctBxPostScript.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.pctBxPostScript.Location = New System.Drawing.Point(3, 133)
        Me.pctBxPostScript.Name = "pctBxPostScript"
        Me.pctBxPostScript.Size = New System.Drawing.Size(25, 25)
        Me.pctBxPostScript.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pctBxPostScript.TabIndex = 13
        Me.pctBxPostScript.TabStop = False
        '
        'chkBxAbortOnPreScriptFail
        '
        Me.chkBxAbortOnPreScriptFail.AutoSize = True
        Me.TableLayoutPanel2.SetColumnSpan(Me.chkBxAbortOnPreScriptFail, 5)
        Me.chkBxAbortOnPreScriptFail.Location = New System.Drawing.Point(106, 81)
        Me.chkBxAbortOnPreScriptFail.Name = "chkBxAbortOnPreScriptFail"
        Me.chkBxAbortOnPreScriptFail.Size = New System.Drawing.Size(438, 17)
        Me.chkBxAbortOnPreScriptFail.TabIndex = 6
        Me.chkBxAbortOnPreScriptFail.Text = "Don't attempt software update if the pre script returns an exit code other than 0" & _
            " or 3010."
        Me.chkBxAbortOnPreScriptFail.UseVisualStyleBackColor = True
        '
        'txtBxPostCommandArg
        '
        Me.txtBxPostCommandArg.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxPostCommandArg.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtBxPostCommandArg.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TableLayoutPanel2.SetColumnSpan(Me.txtBxPostCommandArg, 5)
        Me.txtBxPostCommandArg.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxPostCommandArg.Location = New System.Drawing.Point(106, 164)
        Me.txtBxPostCommandArg.Name = "txtBxPostCommandArg"
        Me.txtBxPostCommandArg.Size = New System.Drawing.Size(544, 21)
        Me.txtBxPostCommandArg.TabIndex = 13
        '
        'Label5
        '
        Me.Label5.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label5.Location = New System.Drawing.Point(34, 167)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(66, 15)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "Argument: "
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label6
        '
        Me.Label6.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label6.Location = New System.Drawing.Point(34, 37)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(66, 15)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Argument: "
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtBxPreCommandArg
        '
        Me.txtBxPreCommandArg.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxPreCommandArg.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtBxPreCommandArg.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TableLayoutPanel2.SetColumnSpan(Me.txtBxPreCommandArg, 5)
        Me.txtBxPreCommandArg.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxPreCommandArg.Location = New System.Drawing.Point(106, 34)
        Me.txtBxPreCommandArg.Name = "txtBxPreCommandArg"
        Me.txtBxPreCommandArg.Size = New System.Drawing.Size(544, 21)
        Me.txtBxPreCommandArg.TabIndex = 5
        '
        'Label7
        '
        Me.Label7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label7.Location = New System.Drawing.Point(3, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(94, 30)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Additional files: "
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LstBxAdditionalFiles
        '
        Me.LstBxAdditionalFiles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LstBxAdditionalFiles.FormattingEnabled = True
        Me.LstBxAdditionalFiles.Location = New System.Drawing.Point(103, 3)
        Me.LstBxAdditionalFiles.Name = "LstBxAdditionalFiles"
        Me.TableLayoutPanel1.SetRowSpan(Me.LstBxAdditionalFiles, 2)
        Me.LstBxAdditionalFiles.Size = New System.Drawing.Size(576, 129)
        Me.LstBxAdditionalFiles.TabIndex = 1
        '
        'BtnBrowseAdditionalFiles
        '
        Me.BtnBrowseAdditionalFiles.Dock = System.Windows.Forms.DockStyle.Top
        Me.BtnBrowseAdditionalFiles.Location = New System.Drawing.Point(715, 3)
        Me.BtnBrowseAdditionalFiles.Name = "BtnBrowseAdditionalFiles"
        Me.BtnBrowseAdditionalFiles.Size = New System.Drawing.Size(69, 24)
        Me.BtnBrowseAdditionalFiles.TabIndex = 3
        Me.BtnBrowseAdditionalFiles.Text = "Browse…"
        Me.BtnBrowseAdditionalFiles.UseVisualStyleBackColor = True
        '
        'BtnRemoveAdditionalFiles
        '
        Me.BtnRemoveAdditionalFiles.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnRemoveAdditionalFiles.BackgroundImage = My.Resources.Resources.Remove
        Me.BtnRemoveAdditionalFiles.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnRemoveAdditionalFiles.Enabled = False
        Me.BtnRemoveAdditionalFiles.Location = New System.Drawing.Point(685, 3)
        Me.BtnRemoveAdditionalFiles.Name = "BtnRemoveAdditionalFiles"
        Me.BtnRemoveAdditionalFiles.Size = New System.Drawing.Size(24, 24)
        Me.BtnRemoveAdditionalFiles.TabIndex = 2
        Me.BtnRemoveAdditionalFiles.UseVisualStyleBackColor = True
        '
        'pctBxInfoAdditionalFiles
        '
        Me.pctBxInfoAdditionalFiles.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pctBxInfoAdditionalFiles.BackgroundImage = My.Resources.Resources.EmptyOrUnkown_Catalog_Expiration
        Me.pctBxInfoAdditionalFiles.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.pctBxInfoAdditionalFiles.Location = New System.Drawing.Point(685, 33)
        Me.pctBxInfoAdditionalFiles.Name = "pctBxInfoAdditionalFiles"
        Me.pctBxInfoAdditionalFiles.Size = New System.Drawing.Size(24, 25)
        Me.pctBxInfoAdditionalFiles.TabIndex = 11
        Me.pctBxInfoAdditionalFiles.TabStop = False
        '
        'ChkBxRunBeforeSkipOrKill
        '
        Me.ChkBxRunBeforeSkipOrKill.AutoSize = True
        Me.TableLayoutPanel2.SetColumnSpan(Me.ChkBxRunBeforeSkipOrKill, 5)
        Me.ChkBxRunBeforeSkipOrKill.Location = New System.Drawing.Point(106, 104)
        Me.ChkBxRunBeforeSkipOrKill.Margin = New System.Windows.Forms.Padding(3, 3, 3, 9)
        Me.ChkBxRunBeforeSkipOrKill.Name = "ChkBxRunBeforeSkipOrKill"
        Me.ChkBxRunBeforeSkipOrKill.Size = New System.Drawing.Size(418, 17)
        Me.ChkBxRunBeforeSkipOrKill.TabIndex = 7
        Me.ChkBxRunBeforeSkipOrKill.Text = "Run the pre-update script before performing any auto-close or skip process checks" & _
            "."
        Me.ChkBxRunBeforeSkipOrKill.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 75.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Label7, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnRemoveAdditionalFiles, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.LstBxAdditionalFiles, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnBrowseAdditionalFiles, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.pctBxInfoAdditionalFiles, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label4, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.LstBxAdditionalFolders, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnRemoveAdditionalFolders, 2, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.pctBxInfoAdditionalFolders, 2, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnBrowseAdditionalFolders, 3, 2)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(3, 291)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(787, 271)
        Me.TableLayoutPanel1.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label4.Location = New System.Drawing.Point(3, 135)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(94, 30)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Additional folders: "
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LstBxAdditionalFolders
        '
        Me.LstBxAdditionalFolders.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LstBxAdditionalFolders.FormattingEnabled = True
        Me.LstBxAdditionalFolders.Location = New System.Drawing.Point(103, 138)
        Me.LstBxAdditionalFolders.Name = "LstBxAdditionalFolders"
        Me.TableLayoutPanel1.SetRowSpan(Me.LstBxAdditionalFolders, 2)
        Me.LstBxAdditionalFolders.Size = New System.Drawing.Size(576, 130)
        Me.LstBxAdditionalFolders.TabIndex = 5
        '
        'BtnRemoveAdditionalFolders
        '
        Me.BtnRemoveAdditionalFolders.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnRemoveAdditionalFolders.BackgroundImage = My.Resources.Resources.Remove
        Me.BtnRemoveAdditionalFolders.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnRemoveAdditionalFolders.Enabled = False
        Me.BtnRemoveAdditionalFolders.Location = New System.Drawing.Point(685, 138)
        Me.BtnRemoveAdditionalFolders.Name = "BtnRemoveAdditionalFolders"
        Me.BtnRemoveAdditionalFolders.Size = New System.Drawing.Size(24, 24)
        Me.BtnRemoveAdditionalFolders.TabIndex = 6
        Me.BtnRemoveAdditionalFolders.UseVisualStyleBackColor = True
        '
        'pctBxInfoAdditionalFolders
        '
        Me.pctBxInfoAdditionalFolders.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pctBxInfoAdditionalFolders.BackgroundImage = My.Resources.Resources.EmptyOrUnkown_Catalog_Expiration
        Me.pctBxInfoAdditionalFolders.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.pctBxInfoAdditionalFolders.Location = New System.Drawing.Point(685, 168)
        Me.pctBxInfoAdditionalFolders.Name = "pctBxInfoAdditionalFolders"
        Me.pctBxInfoAdditionalFolders.Size = New System.Drawing.Size(24, 25)
        Me.pctBxInfoAdditionalFolders.TabIndex = 21
        Me.pctBxInfoAdditionalFolders.TabStop = False
        '
        'BtnBrowseAdditionalFolders
        '
        Me.BtnBrowseAdditionalFolders.Dock = System.Windows.Forms.DockStyle.Top
        Me.BtnBrowseAdditionalFolders.Location = New System.Drawing.Point(715, 138)
        Me.BtnBrowseAdditionalFolders.Name = "BtnBrowseAdditionalFolders"
        Me.BtnBrowseAdditionalFolders.Size = New System.Drawing.Size(69, 24)
        Me.BtnBrowseAdditionalFolders.TabIndex = 7
        Me.BtnBrowseAdditionalFolders.Text = "Browse…"
        Me.BtnBrowseAdditionalFolders.UseVisualStyleBackColor = True
        '
        'LnkLbl_MoreInfo
        '
        Me.LnkLbl_MoreInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LnkLbl_MoreInfo.AutoSize = True
        Me.LnkLbl_MoreInfo.Location = New System.Drawing.Point(732, 18)
        Me.LnkLbl_MoreInfo.Name = "LnkLbl_MoreInfo"
        Me.LnkLbl_MoreInfo.Size = New System.Drawing.Size(58, 13)
        Me.LnkLbl_MoreInfo.TabIndex = 1
        Me.LnkLbl_MoreInfo.TabStop = True
        Me.LnkLbl_MoreInfo.Text = "(More Info)"
        '
        'TabControl_Scripts
        '
        Me.TabControl_Scripts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl_Scripts.Controls.Add(Me.TabPage_Install)
        Me.TabControl_Scripts.Controls.Add(Me.TabPage_Uninstall)
        Me.TabControl_Scripts.Location = New System.Drawing.Point(9, 43)
        Me.TabControl_Scripts.Name = "TabControl_Scripts"
        Me.TabControl_Scripts.SelectedIndex = 0
        Me.TabControl_Scripts.Size = New System.Drawing.Size(781, 242)
        Me.TabControl_Scripts.TabIndex = 2
        '
        'TabPage_Install
        '
        Me.TabPage_Install.Controls.Add(Me.TableLayoutPanel2)
        Me.TabPage_Install.Location = New System.Drawing.Point(4, 22)
        Me.TabPage_Install.Name = "TabPage_Install"
        Me.TabPage_Install.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage_Install.Size = New System.Drawing.Size(773, 216)
        Me.TabPage_Install.TabIndex = 0
        Me.TabPage_Install.Text = "Install"
        Me.TabPage_Install.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 9
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.Controls.Add(Me.pctBxPreScript, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.btnBrowsePreCommand, 8, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.btnRemovePreCommand, 7, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.btnRemovePostCommand, 7, 5)
        Me.TableLayoutPanel2.Controls.Add(Me.pctBxPostScript, 0, 5)
        Me.TableLayoutPanel2.Controls.Add(Me.ChkBxRunBeforeSkipOrKill, 2, 4)
        Me.TableLayoutPanel2.Controls.Add(Me.Label2, 1, 5)
        Me.TableLayoutPanel2.Controls.Add(Me.Label5, 1, 6)
        Me.TableLayoutPanel2.Controls.Add(Me.Label1, 1, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.chkBxAbortOnPreScriptFail, 2, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.txtBxPreCommand, 2, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.txtBxPostCommandArg, 2, 6)
        Me.TableLayoutPanel2.Controls.Add(Me.Label6, 1, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.txtBxPostCommand, 2, 5)
        Me.TableLayoutPanel2.Controls.Add(Me.txtBxPreCommandArg, 2, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.btnBrowsePostCommand, 8, 5)
        Me.TableLayoutPanel2.Controls.Add(Me.LnkLblInstallPreVendorName, 2, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.LnkLblInstallPreProductName, 3, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.LnkLblInstallPreVersion, 4, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.LnkLblInstallPostVendorName, 2, 7)
        Me.TableLayoutPanel2.Controls.Add(Me.LnkLblInstallPostProductName, 3, 7)
        Me.TableLayoutPanel2.Controls.Add(Me.LnkLblInstallPostVersion, 4, 7)
        Me.TableLayoutPanel2.Controls.Add(Me.Label11, 1, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.Label12, 1, 7)
        Me.TableLayoutPanel2.Controls.Add(Me.LnkLblInstallPostReturnCode, 6, 7)
        Me.TableLayoutPanel2.Controls.Add(Me.LnkLblInstallPostPackageID, 5, 7)
        Me.TableLayoutPanel2.Controls.Add(Me.LnkLblInstallPrePackageID, 5, 2)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(3, 3)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 9
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 0.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(767, 210)
        Me.TableLayoutPanel2.TabIndex = 14
        '
        'LnkLblInstallPreVendorName
        '
        Me.LnkLblInstallPreVendorName.AutoSize = True
        Me.LnkLblInstallPreVendorName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblInstallPreVendorName.Location = New System.Drawing.Point(106, 58)
        Me.LnkLblInstallPreVendorName.Name = "LnkLblInstallPreVendorName"
        Me.LnkLblInstallPreVendorName.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblInstallPreVendorName.TabIndex = 14
        Me.LnkLblInstallPreVendorName.TabStop = True
        Me.LnkLblInstallPreVendorName.Text = "%VendorName%"
        '
        'LnkLblInstallPreProductName
        '
        Me.LnkLblInstallPreProductName.AutoSize = True
        Me.LnkLblInstallPreProductName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblInstallPreProductName.Location = New System.Drawing.Point(216, 58)
        Me.LnkLblInstallPreProductName.Name = "LnkLblInstallPreProductName"
        Me.LnkLblInstallPreProductName.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblInstallPreProductName.TabIndex = 15
        Me.LnkLblInstallPreProductName.TabStop = True
        Me.LnkLblInstallPreProductName.Text = "%ProductName%"
        '
        'LnkLblInstallPreVersion
        '
        Me.LnkLblInstallPreVersion.AutoSize = True
        Me.LnkLblInstallPreVersion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblInstallPreVersion.Location = New System.Drawing.Point(326, 58)
        Me.LnkLblInstallPreVersion.Name = "LnkLblInstallPreVersion"
        Me.LnkLblInstallPreVersion.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblInstallPreVersion.TabIndex = 16
        Me.LnkLblInstallPreVersion.TabStop = True
        Me.LnkLblInstallPreVersion.Text = "%Version%"
        '
        'LnkLblInstallPostVendorName
        '
        Me.LnkLblInstallPostVendorName.AutoSize = True
        Me.LnkLblInstallPostVendorName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblInstallPostVendorName.Location = New System.Drawing.Point(106, 188)
        Me.LnkLblInstallPostVendorName.Name = "LnkLblInstallPostVendorName"
        Me.LnkLblInstallPostVendorName.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblInstallPostVendorName.TabIndex = 17
        Me.LnkLblInstallPostVendorName.TabStop = True
        Me.LnkLblInstallPostVendorName.Text = "%VendorName%"
        '
        'LnkLblInstallPostProductName
        '
        Me.LnkLblInstallPostProductName.AutoSize = True
        Me.LnkLblInstallPostProductName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblInstallPostProductName.Location = New System.Drawing.Point(216, 188)
        Me.LnkLblInstallPostProductName.Name = "LnkLblInstallPostProductName"
        Me.LnkLblInstallPostProductName.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblInstallPostProductName.TabIndex = 18
        Me.LnkLblInstallPostProductName.TabStop = True
        Me.LnkLblInstallPostProductName.Text = "%ProductName%"
        '
        'LnkLblInstallPostVersion
        '
        Me.LnkLblInstallPostVersion.AutoSize = True
        Me.LnkLblInstallPostVersion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblInstallPostVersion.Location = New System.Drawing.Point(326, 188)
        Me.LnkLblInstallPostVersion.Name = "LnkLblInstallPostVersion"
        Me.LnkLblInstallPostVersion.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblInstallPostVersion.TabIndex = 19
        Me.LnkLblInstallPostVersion.TabStop = True
        Me.LnkLblInstallPostVersion.Text = "%Version%"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label11.Location = New System.Drawing.Point(34, 58)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(66, 20)
        Me.Label11.TabIndex = 21
        Me.Label11.Text = "Insert"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label12.Location = New System.Drawing.Point(34, 188)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(66, 20)
        Me.Label12.TabIndex = 22
        Me.Label12.Text = "Insert"
        '
        'LnkLblInstallPostReturnCode
        '
        Me.LnkLblInstallPostReturnCode.AutoSize = True
        Me.LnkLblInstallPostReturnCode.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblInstallPostReturnCode.Location = New System.Drawing.Point(546, 188)
        Me.LnkLblInstallPostReturnCode.Name = "LnkLblInstallPostReturnCode"
        Me.LnkLblInstallPostReturnCode.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblInstallPostReturnCode.TabIndex = 20
        Me.LnkLblInstallPostReturnCode.TabStop = True
        Me.LnkLblInstallPostReturnCode.Text = "%ReturnCode%"
        '
        'LnkLblInstallPostPackageID
        '
        Me.LnkLblInstallPostPackageID.AutoSize = True
        Me.LnkLblInstallPostPackageID.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblInstallPostPackageID.Location = New System.Drawing.Point(436, 188)
        Me.LnkLblInstallPostPackageID.Name = "LnkLblInstallPostPackageID"
        Me.LnkLblInstallPostPackageID.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblInstallPostPackageID.TabIndex = 23
        Me.LnkLblInstallPostPackageID.TabStop = True
        Me.LnkLblInstallPostPackageID.Text = "%PackageID%"
        '
        'LnkLblInstallPrePackageID
        '
        Me.LnkLblInstallPrePackageID.AutoSize = True
        Me.LnkLblInstallPrePackageID.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblInstallPrePackageID.Location = New System.Drawing.Point(436, 58)
        Me.LnkLblInstallPrePackageID.Name = "LnkLblInstallPrePackageID"
        Me.LnkLblInstallPrePackageID.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblInstallPrePackageID.TabIndex = 24
        Me.LnkLblInstallPrePackageID.TabStop = True
        Me.LnkLblInstallPrePackageID.Text = "%PackageID%"
        '
        'TabPage_Uninstall
        '
        Me.TabPage_Uninstall.BackColor = System.Drawing.Color.Transparent
        Me.TabPage_Uninstall.Controls.Add(Me.TableLayoutPanel3)
        Me.TabPage_Uninstall.Location = New System.Drawing.Point(4, 22)
        Me.TabPage_Uninstall.Name = "TabPage_Uninstall"
        Me.TabPage_Uninstall.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage_Uninstall.Size = New System.Drawing.Size(773, 216)
        Me.TabPage_Uninstall.TabIndex = 1
        Me.TabPage_Uninstall.Text = "Uninstall"
        Me.TabPage_Uninstall.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.ColumnCount = 9
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.Controls.Add(Me.ChkBxRunBeforeSkipOrKillUninstall, 2, 4)
        Me.TableLayoutPanel3.Controls.Add(Me.PictureBox1, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.btnBrowsePreCommandUninstall, 8, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.btnRemovePreCommandUninstall, 7, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.btnRemovePostCommandUninstall, 7, 5)
        Me.TableLayoutPanel3.Controls.Add(Me.PictureBox2, 0, 5)
        Me.TableLayoutPanel3.Controls.Add(Me.Label3, 1, 5)
        Me.TableLayoutPanel3.Controls.Add(Me.Label8, 1, 6)
        Me.TableLayoutPanel3.Controls.Add(Me.Label9, 1, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.chkBxAbortOnPreScriptFailUninstall, 2, 3)
        Me.TableLayoutPanel3.Controls.Add(Me.txtBxPreCommandUninstall, 2, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.txtBxPostCommandArgUninstall, 2, 6)
        Me.TableLayoutPanel3.Controls.Add(Me.Label10, 1, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.txtBxPostCommandUninstall, 2, 5)
        Me.TableLayoutPanel3.Controls.Add(Me.txtBxPreCommandArgUninstall, 2, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.btnBrowsePostCommandUninstall, 8, 5)
        Me.TableLayoutPanel3.Controls.Add(Me.LnkLblUninstallPreVendorName, 2, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.LnkLblUninstallPreProductName, 3, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.LnkLblUninstallPreVersion, 4, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.LnkLblUninstallPostVendorName, 2, 7)
        Me.TableLayoutPanel3.Controls.Add(Me.LnkLblUninstallPostProductName, 3, 7)
        Me.TableLayoutPanel3.Controls.Add(Me.LnkLblUninstallPostVersion, 4, 7)
        Me.TableLayoutPanel3.Controls.Add(Me.Label13, 1, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.Label14, 1, 7)
        Me.TableLayoutPanel3.Controls.Add(Me.LnkLblUninstallPostReturnCode, 6, 7)
        Me.TableLayoutPanel3.Controls.Add(Me.LnkLblUninstallPrePackageID, 5, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.LnkLblUninstallPostPackageID, 5, 7)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(3, 3)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 9
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 0.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(767, 210)
        Me.TableLayoutPanel3.TabIndex = 15
        '
        'ChkBxRunBeforeSkipOrKillUninstall
        '
        Me.ChkBxRunBeforeSkipOrKillUninstall.AutoSize = True
        Me.TableLayoutPanel3.SetColumnSpan(Me.ChkBxRunBeforeSkipOrKillUninstall, 5)
        Me.ChkBxRunBeforeSkipOrKillUninstall.Location = New System.Drawing.Point(106, 104)
        Me.ChkBxRunBeforeSkipOrKillUninstall.Margin = New System.Windows.Forms.Padding(3, 3, 3, 9)
        Me.ChkBxRunBeforeSkipOrKillUninstall.Name = "ChkBxRunBeforeSkipOrKillUninstall"
        Me.ChkBxRunBeforeSkipOrKillUninstall.Size = New System.Drawing.Size(423, 17)
        Me.ChkBxRunBeforeSkipOrKillUninstall.TabIndex = 7
        Me.ChkBxRunBeforeSkipOrKillUninstall.Text = "Run the pre-uninstall script before performing any auto-close or skip process chec" & _
            "ks."
        Me.ChkBxRunBeforeSkipOrKillUninstall.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImage = My.Resources.Resources.pre_update_icon
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.PictureBox1.Location = New System.Drawing.Point(3, 3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(25, 25)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 12
        Me.PictureBox1.TabStop = False
        '
        'btnBrowsePreCommandUninstall
        '
        Me.btnBrowsePreCommandUninstall.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowsePreCommandUninstall.Location = New System.Drawing.Point(687, 3)
        Me.btnBrowsePreCommandUninstall.Name = "btnBrowsePreCommandUninstall"
        Me.btnBrowsePreCommandUninstall.Size = New System.Drawing.Size(77, 25)
        Me.btnBrowsePreCommandUninstall.TabIndex = 3
        Me.btnBrowsePreCommandUninstall.Text = "Browse…"
        Me.btnBrowsePreCommandUninstall.UseVisualStyleBackColor = True
        '
        'btnRemovePreCommandUninstall
        '
        Me.btnRemovePreCommandUninstall.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemovePreCommandUninstall.BackgroundImage = My.Resources.Resources.Remove
        Me.btnRemovePreCommandUninstall.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnRemovePreCommandUninstall.Location = New System.Drawing.Point(656, 3)
        Me.btnRemovePreCommandUninstall.Name = "btnRemovePreCommandUninstall"
        Me.btnRemovePreCommandUninstall.Size = New System.Drawing.Size(25, 25)
        Me.btnRemovePreCommandUninstall.TabIndex = 2
        Me.btnRemovePreCommandUninstall.UseVisualStyleBackColor = True
        '
        'btnRemovePostCommandUninstall
        '
        Me.btnRemovePostCommandUninstall.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemovePostCommandUninstall.BackgroundImage = My.Resources.Resources.Remove
        Me.btnRemovePostCommandUninstall.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnRemovePostCommandUninstall.Location = New System.Drawing.Point(656, 133)
        Me.btnRemovePostCommandUninstall.Name = "btnRemovePostCommandUninstall"
        Me.btnRemovePostCommandUninstall.Size = New System.Drawing.Size(25, 25)
        Me.btnRemovePostCommandUninstall.TabIndex = 10
        Me.btnRemovePostCommandUninstall.UseVisualStyleBackColor = True
        '
        'PictureBox2
        '
        Me.PictureBox2.BackgroundImage = My.Resources.Resources.post_update_icon
        Me.PictureBox2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.PictureBox2.Location = New System.Drawing.Point(3, 133)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(25, 25)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox2.TabIndex = 13
        Me.PictureBox2.TabStop = False
        '
        'Label3
        '
        Me.Label3.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label3.Location = New System.Drawing.Point(34, 138)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(65, 15)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Post Script"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label8
        '
        Me.Label8.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label8.Location = New System.Drawing.Point(34, 167)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(66, 15)
        Me.Label8.TabIndex = 12
        Me.Label8.Text = "Argument: "
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label9
        '
        Me.Label9.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label9.Location = New System.Drawing.Point(34, 8)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(60, 15)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Pre Script"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkBxAbortOnPreScriptFailUninstall
        '
        Me.chkBxAbortOnPreScriptFailUninstall.AutoSize = True
        Me.TableLayoutPanel3.SetColumnSpan(Me.chkBxAbortOnPreScriptFailUninstall, 5)
        Me.chkBxAbortOnPreScriptFailUninstall.Location = New System.Drawing.Point(106, 81)
        Me.chkBxAbortOnPreScriptFailUninstall.Name = "chkBxAbortOnPreScriptFailUninstall"
        Me.chkBxAbortOnPreScriptFailUninstall.Size = New System.Drawing.Size(443, 17)
        Me.chkBxAbortOnPreScriptFailUninstall.TabIndex = 6
        Me.chkBxAbortOnPreScriptFailUninstall.Text = "Don't attempt software uninstall if the pre script returns an exit code other than" & _
            " 0 or 3010."
        Me.chkBxAbortOnPreScriptFailUninstall.UseVisualStyleBackColor = True
        '
        'txtBxPreCommandUninstall
        '
        Me.txtBxPreCommandUninstall.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxPreCommandUninstall.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtBxPreCommandUninstall.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories
        Me.TableLayoutPanel3.SetColumnSpan(Me.txtBxPreCommandUninstall, 5)
        Me.txtBxPreCommandUninstall.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxPreCommandUninstall.Location = New System.Drawing.Point(106, 5)
        Me.txtBxPreCommandUninstall.Name = "txtBxPreCommandUninstall"
        Me.txtBxPreCommandUninstall.Size = New System.Drawing.Size(544, 21)
        Me.txtBxPreCommandUninstall.TabIndex = 1
        '
        'txtBxPostCommandArgUninstall
        '
        Me.txtBxPostCommandArgUninstall.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxPostCommandArgUninstall.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtBxPostCommandArgUninstall.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TableLayoutPanel3.SetColumnSpan(Me.txtBxPostCommandArgUninstall, 5)
        Me.txtBxPostCommandArgUninstall.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxPostCommandArgUninstall.Location = New System.Drawing.Point(106, 164)
        Me.txtBxPostCommandArgUninstall.Name = "txtBxPostCommandArgUninstall"
        Me.txtBxPostCommandArgUninstall.Size = New System.Drawing.Size(544, 21)
        Me.txtBxPostCommandArgUninstall.TabIndex = 13
        '
        'Label10
        '
        Me.Label10.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label10.Location = New System.Drawing.Point(34, 37)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(66, 15)
        Me.Label10.TabIndex = 4
        Me.Label10.Text = "Argument: "
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtBxPostCommandUninstall
        '
        Me.txtBxPostCommandUninstall.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxPostCommandUninstall.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtBxPostCommandUninstall.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories
        Me.TableLayoutPanel3.SetColumnSpan(Me.txtBxPostCommandUninstall, 5)
        Me.txtBxPostCommandUninstall.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxPostCommandUninstall.Location = New System.Drawing.Point(106, 135)
        Me.txtBxPostCommandUninstall.Name = "txtBxPostCommandUninstall"
        Me.txtBxPostCommandUninstall.Size = New System.Drawing.Size(544, 21)
        Me.txtBxPostCommandUninstall.TabIndex = 9
        '
        'txtBxPreCommandArgUninstall
        '
        Me.txtBxPreCommandArgUninstall.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBxPreCommandArgUninstall.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtBxPreCommandArgUninstall.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TableLayoutPanel3.SetColumnSpan(Me.txtBxPreCommandArgUninstall, 5)
        Me.txtBxPreCommandArgUninstall.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBxPreCommandArgUninstall.Location = New System.Drawing.Point(106, 34)
        Me.txtBxPreCommandArgUninstall.Name = "txtBxPreCommandArgUninstall"
        Me.txtBxPreCommandArgUninstall.Size = New System.Drawing.Size(544, 21)
        Me.txtBxPreCommandArgUninstall.TabIndex = 5
        '
        'btnBrowsePostCommandUninstall
        '
        Me.btnBrowsePostCommandUninstall.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowsePostCommandUninstall.Location = New System.Drawing.Point(689, 133)
        Me.btnBrowsePostCommandUninstall.Name = "btnBrowsePostCommandUninstall"
        Me.btnBrowsePostCommandUninstall.Size = New System.Drawing.Size(75, 25)
        Me.btnBrowsePostCommandUninstall.TabIndex = 11
        Me.btnBrowsePostCommandUninstall.Text = "Browse…"
        Me.btnBrowsePostCommandUninstall.UseVisualStyleBackColor = True
        '
        'LnkLblUninstallPreVendorName
        '
        Me.LnkLblUninstallPreVendorName.AutoSize = True
        Me.LnkLblUninstallPreVendorName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblUninstallPreVendorName.Location = New System.Drawing.Point(106, 58)
        Me.LnkLblUninstallPreVendorName.Name = "LnkLblUninstallPreVendorName"
        Me.LnkLblUninstallPreVendorName.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblUninstallPreVendorName.TabIndex = 14
        Me.LnkLblUninstallPreVendorName.TabStop = True
        Me.LnkLblUninstallPreVendorName.Text = "%VendorName%"
        '
        'LnkLblUninstallPreProductName
        '
        Me.LnkLblUninstallPreProductName.AutoSize = True
        Me.LnkLblUninstallPreProductName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblUninstallPreProductName.Location = New System.Drawing.Point(216, 58)
        Me.LnkLblUninstallPreProductName.Name = "LnkLblUninstallPreProductName"
        Me.LnkLblUninstallPreProductName.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblUninstallPreProductName.TabIndex = 15
        Me.LnkLblUninstallPreProductName.TabStop = True
        Me.LnkLblUninstallPreProductName.Text = "%ProductName%"
        '
        'LnkLblUninstallPreVersion
        '
        Me.LnkLblUninstallPreVersion.AutoSize = True
        Me.LnkLblUninstallPreVersion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblUninstallPreVersion.Location = New System.Drawing.Point(326, 58)
        Me.LnkLblUninstallPreVersion.Name = "LnkLblUninstallPreVersion"
        Me.LnkLblUninstallPreVersion.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblUninstallPreVersion.TabIndex = 16
        Me.LnkLblUninstallPreVersion.TabStop = True
        Me.LnkLblUninstallPreVersion.Text = "%Version%"
        '
        'LnkLblUninstallPostVendorName
        '
        Me.LnkLblUninstallPostVendorName.AutoSize = True
        Me.LnkLblUninstallPostVendorName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblUninstallPostVendorName.Location = New System.Drawing.Point(106, 188)
        Me.LnkLblUninstallPostVendorName.Name = "LnkLblUninstallPostVendorName"
        Me.LnkLblUninstallPostVendorName.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblUninstallPostVendorName.TabIndex = 17
        Me.LnkLblUninstallPostVendorName.TabStop = True
        Me.LnkLblUninstallPostVendorName.Text = "%VendorName%"
        '
        'LnkLblUninstallPostProductName
        '
        Me.LnkLblUninstallPostProductName.AutoSize = True
        Me.LnkLblUninstallPostProductName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblUninstallPostProductName.Location = New System.Drawing.Point(216, 188)
        Me.LnkLblUninstallPostProductName.Name = "LnkLblUninstallPostProductName"
        Me.LnkLblUninstallPostProductName.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblUninstallPostProductName.TabIndex = 18
        Me.LnkLblUninstallPostProductName.TabStop = True
        Me.LnkLblUninstallPostProductName.Text = "%ProductName%"
        '
        'LnkLblUninstallPostVersion
        '
        Me.LnkLblUninstallPostVersion.AutoSize = True
        Me.LnkLblUninstallPostVersion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblUninstallPostVersion.Location = New System.Drawing.Point(326, 188)
        Me.LnkLblUninstallPostVersion.Name = "LnkLblUninstallPostVersion"
        Me.LnkLblUninstallPostVersion.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblUninstallPostVersion.TabIndex = 19
        Me.LnkLblUninstallPostVersion.TabStop = True
        Me.LnkLblUninstallPostVersion.Text = "%Version%"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label13.Location = New System.Drawing.Point(34, 58)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(66, 20)
        Me.Label13.TabIndex = 21
        Me.Label13.Text = "Insert"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label14.Location = New System.Drawing.Point(34, 188)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(66, 20)
        Me.Label14.TabIndex = 22
        Me.Label14.Text = "Insert"
        '
        'LnkLblUninstallPostReturnCode
        '
        Me.LnkLblUninstallPostReturnCode.AutoSize = True
        Me.LnkLblUninstallPostReturnCode.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblUninstallPostReturnCode.Location = New System.Drawing.Point(546, 188)
        Me.LnkLblUninstallPostReturnCode.Name = "LnkLblUninstallPostReturnCode"
        Me.LnkLblUninstallPostReturnCode.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblUninstallPostReturnCode.TabIndex = 20
        Me.LnkLblUninstallPostReturnCode.TabStop = True
        Me.LnkLblUninstallPostReturnCode.Text = "%ReturnCode%"
        '
        'LnkLblUninstallPrePackageID
        '
        Me.LnkLblUninstallPrePackageID.AutoSize = True
        Me.LnkLblUninstallPrePackageID.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblUninstallPrePackageID.Location = New System.Drawing.Point(436, 58)
        Me.LnkLblUninstallPrePackageID.Name = "LnkLblUninstallPrePackageID"
        Me.LnkLblUninstallPrePackageID.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblUninstallPrePackageID.TabIndex = 23
        Me.LnkLblUninstallPrePackageID.TabStop = True
        Me.LnkLblUninstallPrePackageID.Text = "%PackageID%"
        '
        'LnkLblUninstallPostPackageID
        '
        Me.LnkLblUninstallPostPackageID.AutoSize = True
        Me.LnkLblUninstallPostPackageID.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LnkLblUninstallPostPackageID.Location = New System.Drawing.Point(436, 188)
        Me.LnkLblUninstallPostPackageID.Name = "LnkLblUninstallPostPackageID"
        Me.LnkLblUninstallPostPackageID.Size = New System.Drawing.Size(104, 20)
        Me.LnkLblUninstallPostPackageID.TabIndex = 24
        Me.LnkLblUninstallPostPackageID.TabStop = True
        Me.LnkLblUninstallPostPackageID.Text = "%PackageID%"
        '
        'LblScriptFileError
        '
        Me.LblScriptFileError.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblScriptFileError.Location = New System.Drawing.Point(3, 565)
        Me.LblScriptFileError.Name = "LblScriptFileError"
        Me.LblScriptFileError.Size = New System.Drawing.Size(625, 41)
        Me.LblScriptFileError.TabIndex = 12
        '
        'FrmScriptChooser
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(802, 603)
        Me.ControlBox = False
        Me.Controls.Add(Me.LblScriptFileError)
        Me.Controls.Add(Me.TabControl_Scripts)
        Me.Controls.Add(Me.LnkLbl_MoreInfo)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.pctBxInfoScript)
        Me.Controls.Add(Me.LblTopNotice)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(683, 480)
        Me.Name = "FrmScriptChooser"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Choose Custom Pre/Post Script(s)"
        CType(Me.pctBxInfoScript, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pctBxPreScript, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pctBxPostScript, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pctBxInfoAdditionalFiles, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.pctBxInfoAdditionalFolders, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl_Scripts.ResumeLayout(False)
        Me.TabPage_Install.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.TabPage_Uninstall.ResumeLayout(False)
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents txtBxPreCommand As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtBxPostCommand As TextBox
    Friend WithEvents fileBrowser As OpenFileDialog
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnOk As Button
    Friend WithEvents btnBrowsePreCommand As Button
    Friend WithEvents btnBrowsePostCommand As Button
    Friend WithEvents btnRemovePreCommand As Button
    Friend WithEvents btnRemovePostCommand As Button
    Friend WithEvents LblTopNotice As Label
    Friend WithEvents pctBxInfoScript As PictureBox
    Friend WithEvents pctBxPreScript As PictureBox
    Friend WithEvents pctBxPostScript As PictureBox
    Friend WithEvents chkBxAbortOnPreScriptFail As CheckBox
    Friend WithEvents txtBxPostCommandArg As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents txtBxPreCommandArg As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents LstBxAdditionalFiles As ListBox
    Friend WithEvents BtnBrowseAdditionalFiles As Button
    Friend WithEvents BtnRemoveAdditionalFiles As Button
    Friend WithEvents pctBxInfoAdditionalFiles As PictureBox
    Friend WithEvents ChkBxRunBeforeSkipOrKill As CheckBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Label4 As Label
    Friend WithEvents LstBxAdditionalFolders As ListBox
    Friend WithEvents BtnRemoveAdditionalFolders As Button
    Friend WithEvents pctBxInfoAdditionalFolders As PictureBox
    Friend WithEvents BtnBrowseAdditionalFolders As Button
    Friend WithEvents LnkLbl_MoreInfo As LinkLabel
    Friend WithEvents TabControl_Scripts As TabControl
    Friend WithEvents TabPage_Install As TabPage
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents TabPage_Uninstall As TabPage
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents btnBrowsePreCommandUninstall As Button
    Friend WithEvents btnRemovePreCommandUninstall As Button
    Friend WithEvents btnRemovePostCommandUninstall As Button
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents chkBxAbortOnPreScriptFailUninstall As CheckBox
    Friend WithEvents txtBxPreCommandUninstall As TextBox
    Friend WithEvents txtBxPostCommandArgUninstall As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents txtBxPostCommandUninstall As TextBox
    Friend WithEvents txtBxPreCommandArgUninstall As TextBox
    Friend WithEvents btnBrowsePostCommandUninstall As Button
    Friend WithEvents ChkBxRunBeforeSkipOrKillUninstall As CheckBox
    Friend WithEvents LblScriptFileError As Label
    Friend WithEvents LnkLblInstallPreVendorName As LinkLabel
    Friend WithEvents LnkLblInstallPreProductName As LinkLabel
    Friend WithEvents LnkLblInstallPreVersion As LinkLabel
    Friend WithEvents LnkLblInstallPostVendorName As LinkLabel
    Friend WithEvents LnkLblInstallPostProductName As LinkLabel
    Friend WithEvents LnkLblInstallPostVersion As LinkLabel
    Friend WithEvents LnkLblInstallPostReturnCode As LinkLabel
    Friend WithEvents Label11 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents LnkLblInstallPostPackageID As LinkLabel
    Friend WithEvents LnkLblInstallPrePackageID As LinkLabel
    Friend WithEvents LnkLblUninstallPreVendorName As LinkLabel
    Friend WithEvents LnkLblUninstallPreProductName As LinkLabel
    Friend WithEvents LnkLblUninstallPreVersion As LinkLabel
    Friend WithEvents LnkLblUninstallPostVendorName As LinkLabel
    Friend WithEvents LnkLblUninstallPostProductName As LinkLabel
    Friend WithEvents LnkLblUninstallPostVersion As LinkLabel
    Friend WithEvents LnkLblUninstallPostReturnCode As LinkLabel
    Friend WithEvents Label13 As Label
    Friend WithEvents Label14 As Label
    Friend WithEvents LnkLblUninstallPrePackageID As LinkLabel
    Friend WithEvents LnkLblUninstallPostPackageID As LinkLabel
End Class
End Namespace
