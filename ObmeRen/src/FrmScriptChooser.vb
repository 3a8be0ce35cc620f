' Backs a dialog that edits a product's custom pre- and post-scripts for install and uninstall,
' plus lists of additional files and folders. The public constructor copies the product's
' RightClickOptions into the controls, and the read-only properties read the controls back, so
' they return whatever the user left in the form. Every edit to a command or argument box, and
' each tab switch, reruns ValidateUserInputs, which highlights missing script files and enables OK
' only when all four script slots pass. The Browse, Remove and command TextChanged handlers are
' shared by the install and uninstall boxes and pick which pair to act on from the selected tab: 0
' for install, 1 for uninstall.
Imports System.ComponentModel
Imports System.IO
Imports SoltaTo
Namespace ObmeRen
Public Class FrmScriptChooser
    ''' <summary>
    ''' Back color for a script path box that fails validation, and for the error label when any
    ''' slot fails.
    ''' </summary>
    Private _highlightingColor As Color = Color.LightYellow
    ''' <summary>
    ''' Back color for a script path box that passes validation.
    ''' </summary>
    Private _normalColor As Color = SystemColors.Window
    ''' <summary>
    ''' Back color of the error label when every slot passes, so it blends into the form.
    ''' </summary>
    Private _controlColor As Color = SystemColors.Control

    ''' <summary>
    ''' Private so the form can only be built from outside through the constructor that takes a
    ''' product; this one exists for the designer.
    ''' </summary>
    Private Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Fills the controls from the product's RightClickOptions; when uninstallPreScript editing is
    ''' not allowed, the uninstall controls are disabled and left empty. Any exception while loading
    ''' ends the loading silently, leaving the remaining controls at their designer defaults.
    ''' </summary>
    Public Sub New(selectedProduct As TordeNia.Product, uninstalledAllowed As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        ' Each Text assignment below that changes a box's content raises TextChanged, so
        ' ValidateUserInputs and the .msi argument default already run while the form is being
        ' filled.
        Try
            'disable uninstall stuff when uninstall is not allowed
            txtBxPreCommandUninstall.Enabled = uninstalledAllowed
            txtBxPostCommandUninstall.Enabled = uninstalledAllowed
            chkBxAbortOnPreScriptFailUninstall.Enabled = uninstalledAllowed
            ChkBxRunBeforeSkipOrKillUninstall.Enabled = uninstalledAllowed
            txtBxPreCommandArgUninstall.Enabled = uninstalledAllowed
            txtBxPostCommandArgUninstall.Enabled = uninstalledAllowed
            btnBrowsePreCommandUninstall.Enabled = uninstalledAllowed
            btnBrowsePostCommandUninstall.Enabled = uninstalledAllowed
            btnRemovePreCommandUninstall.Enabled = uninstalledAllowed
            btnRemovePostCommandUninstall.Enabled = uninstalledAllowed
            LnkLblUninstallPreVendorName.Enabled = uninstalledAllowed
            LnkLblUninstallPreProductName.Enabled = uninstalledAllowed
            LnkLblUninstallPreVersion.Enabled = uninstalledAllowed
            LnkLblUninstallPrePackageID.Enabled = uninstalledAllowed
            LnkLblUninstallPostVendorName.Enabled = uninstalledAllowed
            LnkLblUninstallPostProductName.Enabled = uninstalledAllowed
            LnkLblUninstallPostVersion.Enabled = uninstalledAllowed
            LnkLblUninstallPostPackageID.Enabled = uninstalledAllowed
            LnkLblUninstallPostReturnCode.Enabled = uninstalledAllowed
            'general install scripts
            txtBxPreCommand.Text = selectedProduct.RightClickOptions.PreCommand
            txtBxPostCommand.Text = selectedProduct.RightClickOptions.PostCommand
            'general uninstall scripts
            If uninstalledAllowed Then
                txtBxPreCommandUninstall.Text = selectedProduct.RightClickOptions.PreCommandUninstall
                txtBxPostCommandUninstall.Text = selectedProduct.RightClickOptions.PostCommandUninstall
            End If

            ' The checkboxes and argument are loaded only when a pre-command exists; with no
            ' command they keep their designer defaults.
            If Not String.IsNullOrEmpty(selectedProduct.RightClickOptions.PreCommand) Then
                'install pre script settings
                ChkBxRunBeforeSkipOrKill.Checked = selectedProduct.RightClickOptions.RunPreScriptBeforeSkipOrKill
                chkBxAbortOnPreScriptFail.Checked = selectedProduct.RightClickOptions.AbortOnPreScriptFail
                txtBxPreCommandArg.Text = selectedProduct.RightClickOptions.PreCommandArgument
            End If
            'uninstall pre script settings
            If uninstalledAllowed AndAlso Not String.IsNullOrEmpty(selectedProduct.RightClickOptions.PreCommandUninstall) Then
                chkBxAbortOnPreScriptFailUninstall.Checked = selectedProduct.RightClickOptions.AbortOnPreScriptFailUninstall
                ChkBxRunBeforeSkipOrKillUninstall.Checked = selectedProduct.RightClickOptions.RunPreScriptBeforeSkipOrKillUninstall
                txtBxPreCommandArgUninstall.Text = selectedProduct.RightClickOptions.PreCommandArgumentUninstall
            End If


            ' The install post argument is loaded only alongside a stored post-command.
            If Not String.IsNullOrEmpty(selectedProduct.RightClickOptions.PostCommand) Then
                'install post script setting
                txtBxPostCommandArg.Text = selectedProduct.RightClickOptions.PostCommandArgument
            End If
            'uninstall post script setting
            If uninstalledAllowed AndAlso Not String.IsNullOrEmpty(selectedProduct.RightClickOptions.PostCommandUninstall) Then
                txtBxPostCommandArgUninstall.Text = selectedProduct.RightClickOptions.PostCommandArgumentUninstall
            End If

            ' Stored entries are added as they are, without the duplicate check the Browse buttons
            ' apply.
            For Each addFile As String In selectedProduct.RightClickOptions.AdditionalFiles
                LstBxAdditionalFiles.Items.Add(addFile)
            Next

            For Each addFolder As String In selectedProduct.RightClickOptions.AdditionalFolders
                LstBxAdditionalFolders.Items.Add(addFolder)
            Next
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Builds a new list from the list box items on each read, so changing the returned list does
    ''' not change the dialog.
    ''' </summary>
    Public ReadOnly Property AdditionalFiles As List(Of String)
        Get
            Dim _additionalFiles As New List(Of String)
            For Each item In LstBxAdditionalFiles.Items
                ' Each item is converted to String; the list box only receives strings from this
                ' form's own code.
                Dim _file As String = item
                _additionalFiles.Add(_file)
            Next
            Return _additionalFiles
        End Get
    End Property

    ''' <summary>
    ''' Same as AdditionalFiles, for the folder list box: a fresh copy on each read.
    ''' </summary>
    Public ReadOnly Property AdditionalFolders As List(Of String)
        Get
            Dim _additionalFolders As New List(Of String)
            For Each item In LstBxAdditionalFolders.Items
                Dim _folder As String = item
                _additionalFolders.Add(_folder)
            Next
            Return _additionalFolders
        End Get
    End Property

    Public ReadOnly Property PreCommand As String
        Get
            Return txtBxPreCommand.Text
        End Get
    End Property

    Public ReadOnly Property PreCommandArgument As String
        Get
            Return txtBxPreCommandArg.Text
        End Get
    End Property

    Public ReadOnly Property PreCommandUninstall As String
        Get
            Return txtBxPreCommandUninstall.Text
        End Get
    End Property

    Public ReadOnly Property PreCommandArgumentUninstall As String
        Get
            Return txtBxPreCommandArgUninstall.Text
        End Get
    End Property

    ''' <summary>
    ''' These Boolean properties return the checkbox states even when the matching command is blank;
    ''' callers get the raw state.
    ''' </summary>
    Public ReadOnly Property RunBeforeSkipOrKill As Boolean
        Get
            Return ChkBxRunBeforeSkipOrKill.Checked
        End Get
    End Property

    Public ReadOnly Property RunBeforeSkipOrKillUninstall As Boolean
        Get
            Return ChkBxRunBeforeSkipOrKillUninstall.Checked
        End Get
    End Property

    Public ReadOnly Property AbortOnPreScriptFail As Boolean
        Get
            Return chkBxAbortOnPreScriptFail.Checked
        End Get
    End Property

    Public ReadOnly Property AbortOnPreScriptFailUninstall As Boolean
        Get
            Return chkBxAbortOnPreScriptFailUninstall.Checked
        End Get
    End Property

    Public ReadOnly Property PostCommand As String
        Get
            Return txtBxPostCommand.Text
        End Get
    End Property

    Public ReadOnly Property PostCommandArgument As String
        Get
            Return txtBxPostCommandArg.Text
        End Get
    End Property

    Public ReadOnly Property PostCommandUninstall As String
        Get
            Return txtBxPostCommandUninstall.Text
        End Get
    End Property

    Public ReadOnly Property PostCommandArgumentUninstall As String
        Get
            Return txtBxPostCommandArgUninstall.Text
        End Get
    End Property

    ''' <summary>
    ''' Inserts token at the caret of txtBx and leaves the caret just after it. Example: text "abc"
    ''' with the caret at 1 and token "X" gives "aXbc" with the caret at 2. Any failure is shown to
    ''' the user in a message box.
    ''' </summary>
    Private Sub InsertToken(token As String, txtBx As TextBox)
        Try
            Dim selectionIndex As Integer = txtBx.SelectionStart
            ' Replacing Text resets the selection, which is why the caret index is saved first.
            txtBx.Text = txtBx.Text.Insert(selectionIndex, token)
            txtBx.SelectionStart = selectionIndex + token.Length
            txtBx.SelectionLength = 0
            ' Gives focus back to the text box so typing continues at the new caret position after
            ' a link label was clicked.
            txtBx.Select()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Checks all four script slots regardless of which tab is shown. A slot is valid when both its
    ''' command and argument are blank or whitespace, or when the command names an existing file.
    ''' Example: command blank but argument "/x" gives File.Exists on an empty path, which is False,
    ''' so that slot is invalid, its box turns LightYellow and OK is disabled.
    ''' </summary>
    Private Sub ValidateUserInputs()
        Dim installPreScriptValid As Boolean = (String.IsNullOrWhiteSpace(txtBxPreCommand.Text) AndAlso String.IsNullOrWhiteSpace(txtBxPreCommandArg.Text)) OrElse File.Exists(txtBxPreCommand.Text)
        Dim installPostScriptValid As Boolean = (String.IsNullOrWhiteSpace(txtBxPostCommand.Text) AndAlso String.IsNullOrWhiteSpace(txtBxPostCommandArg.Text)) OrElse File.Exists(txtBxPostCommand.Text)
        Dim uninstallPreScriptValid As Boolean = (String.IsNullOrWhiteSpace(txtBxPreCommandUninstall.Text) AndAlso String.IsNullOrWhiteSpace(txtBxPreCommandArgUninstall.Text)) OrElse File.Exists(txtBxPreCommandUninstall.Text)
        Dim uninstallPostScriptValid As Boolean = (String.IsNullOrWhiteSpace(txtBxPostCommandUninstall.Text) AndAlso String.IsNullOrWhiteSpace(txtBxPostCommandArgUninstall.Text)) OrElse File.Exists(txtBxPostCommandUninstall.Text)
        ' Only the command boxes are colored; argument boxes keep their color even when they make
        ' a slot invalid.
        txtBxPreCommand.BackColor = If(installPreScriptValid, _normalColor, _highlightingColor)
        txtBxPostCommand.BackColor = If(installPostScriptValid, _normalColor, _highlightingColor)
        txtBxPreCommandUninstall.BackColor = If(uninstallPreScriptValid, _normalColor, _highlightingColor)
        txtBxPostCommandUninstall.BackColor = If(uninstallPostScriptValid, _normalColor, _highlightingColor)
        ' The first label line reports the two pre-script slots, the second the two post-script
        ' slots. Example: only the install pre-script is bad gives "Install Pre-Script file not
        ' found. " followed by a newline and an empty second line.
        LblScriptFileError.Text = String.Format("{0}{1}",
                                                If(installPreScriptValid, "", "Install Pre-Script file not found. "),
                                                If(uninstallPreScriptValid, "", "Uninstall Pre-Script file not found."))
        ' The newline is always appended, so the label holds two lines even when every slot is
        ' valid and both lines are empty.
        LblScriptFileError.Text &= String.Format("{0}{1}{2}",
                                                 vbNewLine,
                                                 If(installPostScriptValid, "", "Install Post-Script file not found. "),
                                                 If(uninstallPostScriptValid, "", "Uninstall Post-Script file not found."))
        LblScriptFileError.BackColor = If(installPreScriptValid AndAlso
                                          installPostScriptValid AndAlso
                                          uninstallPreScriptValid AndAlso
                                          uninstallPostScriptValid,
                                          _controlColor,
                                          _highlightingColor)
        ' OK is the gate: the dialog cannot be accepted while any of the four slots is invalid.
        btnOk.Enabled = installPreScriptValid AndAlso
                        installPostScriptValid AndAlso
                        uninstallPreScriptValid AndAlso
                        uninstallPostScriptValid
    End Sub

    ''' <summary>
    ''' Handles both pre-script Browse buttons; the target pair comes from the selected tab, not
    ''' from which button raised the event.
    ''' </summary>
    Private Sub btnBrowsePreCommand_Click(sender As Object, e As EventArgs) Handles btnBrowsePreCommandUninstall.Click, btnBrowsePreCommand.Click
        Dim preCommandTxtBox As TextBox = Nothing
        Dim preCommandArgTxtBox As TextBox = Nothing
        Select Case TabControl_Scripts.SelectedIndex
            Case 0
                preCommandTxtBox = txtBxPreCommand
                preCommandArgTxtBox = txtBxPreCommandArg
            Case 1
                preCommandTxtBox = txtBxPreCommandUninstall
                preCommandArgTxtBox = txtBxPreCommandArgUninstall
        End Select
        ' When the current path names an existing file, the shared fileBrowser opens in its folder
        ' with that file preselected.
        If File.Exists(preCommandTxtBox.Text) Then
            Dim prevFile As FileInfo = New FileInfo(preCommandTxtBox.Text)
            fileBrowser.InitialDirectory = prevFile.DirectoryName
            fileBrowser.FileName = prevFile.Name
        End If

        If fileBrowser.ShowDialog() = DialogResult.OK Then
            preCommandTxtBox.Text = fileBrowser.FileName
            ' The extension test is lowercased, so "Setup.MSI" matches too. An existing argument
            ' is never overwritten; only an empty one gets the default.
            If fileBrowser.FileName.ToLower().EndsWith(".msi") AndAlso
                  String.IsNullOrEmpty(preCommandArgTxtBox.Text) Then
                ' Windows Installer options: /qn runs with no user interface and
                ' REBOOT=ReallySuppress prevents the package from restarting the machine.
                preCommandArgTxtBox.Text = "/qn REBOOT=ReallySuppress"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the pre-script Browse handler, applied to the post-script pair of the selected
    ''' tab.
    ''' </summary>
    Private Sub btnBrowsePostCommand_Click(sender As Object, e As EventArgs) Handles btnBrowsePostCommandUninstall.Click, btnBrowsePostCommand.Click
        Dim postCommandTxtBox As TextBox = Nothing
        Dim postCommandArgTxtBox As TextBox = Nothing
        Select Case TabControl_Scripts.SelectedIndex
            Case 0
                postCommandTxtBox = txtBxPostCommand
                postCommandArgTxtBox = txtBxPostCommandArg
            Case 1
                postCommandTxtBox = txtBxPostCommandUninstall
                postCommandArgTxtBox = txtBxPostCommandArgUninstall
        End Select
        If File.Exists(postCommandTxtBox.Text) Then
            Dim prevFile As FileInfo = New FileInfo(postCommandTxtBox.Text)
            fileBrowser.InitialDirectory = prevFile.DirectoryName
            fileBrowser.FileName = prevFile.Name
        End If

        If fileBrowser.ShowDialog() = DialogResult.OK Then
            postCommandTxtBox.Text = fileBrowser.FileName
            If fileBrowser.FileName.ToLower().EndsWith(".msi") AndAlso
                 String.IsNullOrEmpty(postCommandArgTxtBox.Text) Then
                postCommandArgTxtBox.Text = "/qn REBOOT=ReallySuppress"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears both command and argument of the selected tab's pre-script pair, which makes that
    ''' slot valid again through the TextChanged handlers.
    ''' </summary>
    Private Sub btnRemovePreCommand_Click(sender As Object, e As EventArgs) Handles btnRemovePreCommand.Click, btnRemovePreCommandUninstall.Click
        Dim preCommandTxtBox As TextBox = Nothing
        Dim preCommandArgTxtBox As TextBox = Nothing
        Select Case TabControl_Scripts.SelectedIndex
            Case 0
                preCommandTxtBox = txtBxPreCommand
                preCommandArgTxtBox = txtBxPreCommandArg
            Case 1
                preCommandTxtBox = txtBxPreCommandUninstall
                preCommandArgTxtBox = txtBxPreCommandArgUninstall
        End Select
        preCommandTxtBox.Clear()
        preCommandArgTxtBox.Clear()
    End Sub

    ''' <summary>
    ''' Clears the selected tab's post-script command and argument together, so no orphan argument
    ''' is left to fail validation.
    ''' </summary>
    Private Sub btnRemovePostCommand_Click(sender As Object, e As EventArgs) Handles btnRemovePostCommandUninstall.Click, btnRemovePostCommand.Click
        Dim postCommandTxtBox As TextBox = Nothing
        Dim postCommandArgTxtBox As TextBox = Nothing
        Select Case TabControl_Scripts.SelectedIndex
            Case 0
                postCommandTxtBox = txtBxPostCommand
                postCommandArgTxtBox = txtBxPostCommandArg
            Case 1
                postCommandTxtBox = txtBxPostCommandUninstall
                postCommandArgTxtBox = txtBxPostCommandArgUninstall
        End Select
        postCommandTxtBox.Clear()
        postCommandArgTxtBox.Clear()
    End Sub

    Private Sub LstBxAdditionalFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstBxAdditionalFiles.SelectedIndexChanged
        ' The Remove button is usable only while an item is selected.
        BtnRemoveAdditionalFiles.Enabled = Not (LstBxAdditionalFiles.SelectedIndex = -1)
    End Sub

    ''' <summary>
    ''' Shared by both pre-command boxes; it acts on the pair of the selected tab rather than on the
    ''' box that raised the event.
    ''' </summary>
    Private Sub txtBxPreCommand_TextChanged(sender As Object, e As EventArgs) Handles txtBxPreCommand.TextChanged, txtBxPreCommandUninstall.TextChanged
        Dim preCommandTxtBox As TextBox = Nothing
        Dim preCommandArgTxtBox As TextBox = Nothing
        Select Case TabControl_Scripts.SelectedIndex
            Case 0
                preCommandTxtBox = txtBxPreCommand
                preCommandArgTxtBox = txtBxPreCommandArg
            Case 1
                preCommandTxtBox = txtBxPreCommandUninstall
                preCommandArgTxtBox = txtBxPreCommandArgUninstall
        End Select
        ' Typing or pasting a path ending in .msi fills an empty argument with the quiet,
        ' no-restart default; a non-empty argument is kept.
        If preCommandTxtBox.Text.ToLower().EndsWith(".msi") AndAlso
           String.IsNullOrEmpty(preCommandArgTxtBox.Text) Then
            preCommandArgTxtBox.Text = "/qn REBOOT=ReallySuppress"
        End If
        ' Revalidates after every change, so the highlighting and OK button follow each keystroke.
        ValidateUserInputs()
    End Sub

    ''' <summary>
    ''' Post-command counterpart of txtBxPreCommand_TextChanged: same tab-based pair choice, .msi
    ''' default and revalidation.
    ''' </summary>
    Private Sub txtBxPostCommand_TextChanged(sender As Object, e As EventArgs) Handles txtBxPostCommand.TextChanged, txtBxPostCommandUninstall.TextChanged
        Dim postCommandTxtBox As TextBox = Nothing
        Dim postCommandArgTxtBox As TextBox = Nothing
        Select Case TabControl_Scripts.SelectedIndex
            Case 0
                postCommandTxtBox = txtBxPostCommand
                postCommandArgTxtBox = txtBxPostCommandArg
            Case 1
                postCommandTxtBox = txtBxPostCommandUninstall
                postCommandArgTxtBox = txtBxPostCommandArgUninstall
        End Select
        If postCommandTxtBox.Text.ToLower().EndsWith(".msi") AndAlso
           String.IsNullOrEmpty(postCommandArgTxtBox.Text) Then
            postCommandArgTxtBox.Text = "/qn REBOOT=ReallySuppress"
        End If
        ValidateUserInputs()
    End Sub

    ''' <summary>
    ''' Lets the user pick several files at once and appends each one not already listed.
    ''' </summary>
    Private Sub BtnBrowseAdditionalfiles_Click(sender As Object, e As EventArgs) Handles BtnBrowseAdditionalFiles.Click
        Try
            Dim fd As New OpenFileDialog
            Dim files() As String
            fd.Multiselect = True
            Dim result = fd.ShowDialog()
            If (result = DialogResult.OK) Then
                files = fd.FileNames()
                For Each file As String In files
                    Dim _itemExists As Boolean = False
                    For Each _item In LstBxAdditionalFiles.Items
                        ' The comparison ignores case, so "a.txt" and "A.TXT" count as the same
                        ' entry and only the first is kept.
                        If String.Compare(file, _item, True) = 0 Then
                            _itemExists = True
                            Exit For
                        End If
                    Next

                    If _itemExists = False Then
                        LstBxAdditionalFiles.Items.Add(file)
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure while browsing or adding is shown as an error message box.
            MessageBox.Show($"{ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the selected file and moves the selection to a neighbour. Example: three items with
    ''' index 2 selected; after removal the count is 2, 2 is not less than 2, so index 1 is
    ''' selected. Removing the only item leaves nothing selected and disables the button.
    ''' </summary>
    Private Sub BtnRemoveAdditionalFiles_Click(sender As Object, e As EventArgs) Handles BtnRemoveAdditionalFiles.Click
        Try
            If LstBxAdditionalFiles.SelectedIndex <> -1 Then
                Dim selectedIndex = LstBxAdditionalFiles.SelectedIndex
                ' The index is saved before removal, because removing the item clears the
                ' selection.
                LstBxAdditionalFiles.Items.Remove(LstBxAdditionalFiles.SelectedItem)

                If selectedIndex < LstBxAdditionalFiles.Items.Count Then
                    LstBxAdditionalFiles.SelectedIndex = selectedIndex
                ElseIf LstBxAdditionalFiles.Items.Count > 0 Then
                    LstBxAdditionalFiles.SelectedIndex = LstBxAdditionalFiles.Items.Count - 1
                End If
                ' Rechecked here as well, since the selection may have ended at -1 when the list
                ' became empty.
                BtnRemoveAdditionalFiles.Enabled = Not (LstBxAdditionalFiles.SelectedIndex = -1)
            End If
        Catch
        End Try
    End Sub

    Private Sub pctBxInfoAdditionalFiles_Click(sender As Object, e As EventArgs) Handles pctBxInfoAdditionalFiles.Click
        ' Shows help text stored in the project resources.
        MessageBox.Show(My.Resources.Info_AdditionalFiles, "Add files", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Opens the folder that contains the double-clicked file, when that folder exists;
    ''' Process.Start receives a directory path and leaves the opening to the shell.
    ''' </summary>
    Private Sub LstBxAdditionalFiles_DoubleClick(sender As Object, e As EventArgs) Handles LstBxAdditionalFiles.DoubleClick
        Try
            If Not (LstBxAdditionalFiles.SelectedIndex = -1) And
                Not LstBxAdditionalFiles.SelectedItem Is Nothing Then
                ' FileInfo is used only to get the parent directory; the file itself need not
                ' exist.
                Dim folder As New FileInfo(LstBxAdditionalFiles.SelectedItem.ToString())
                If folder.Directory.Exists Then Process.Start(folder.DirectoryName)
            End If
        Catch ex As Exception
            ' Errors here are caught and only stored in a local variable, so a failed open shows
            ' nothing to the user.
            Dim errorMsg As String = ex.Message
        End Try
    End Sub

    Private Sub LstBxAdditionalFolders_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstBxAdditionalFolders.SelectedIndexChanged
        ' Same rule as for the file list: Remove is enabled only with a selection.
        BtnRemoveAdditionalFolders.Enabled = Not (LstBxAdditionalFolders.SelectedIndex = -1)
    End Sub

    ''' <summary>
    ''' Opens the double-clicked folder itself when it exists; any error is caught and shown to no
    ''' one.
    ''' </summary>
    Private Sub LstBxAdditionalFolders_DoubleClick(sender As Object, e As EventArgs) Handles LstBxAdditionalFolders.DoubleClick
        Try
            If Not (LstBxAdditionalFolders.SelectedIndex = -1) And
                Not LstBxAdditionalFolders.SelectedItem Is Nothing Then
                Dim folder As New DirectoryInfo(LstBxAdditionalFolders.SelectedItem.ToString())
                If folder.Exists Then Process.Start(folder.FullName)
            End If
        Catch ex As Exception
            Dim errorMsg As String = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Multi-select folder picker; each chosen folder is appended unless the list already holds it
    ''' in any letter case.
    ''' </summary>
    Private Sub BtnBrowseAdditionalFolders_Click(sender As Object, e As EventArgs) Handles BtnBrowseAdditionalFolders.Click
        Try
            Dim fd As New DirectoryBrowser.DirectoryBrowserDialog
            Dim folders() As String
            fd.Multiselect = True
            Dim result = fd.ShowDialog()
            If (result = DialogResult.OK) Then
                folders = fd.SelectedFolders()
                For Each folder As String In folders
                    Dim _itemExists As Boolean = False
                    For Each _item In LstBxAdditionalFolders.Items
                        If String.Compare(folder, _item, True) = 0 Then
                            _itemExists = True
                            Exit For
                        End If
                    Next

                    If _itemExists = False Then
                        LstBxAdditionalFolders.Items.Add(folder)
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show($"{ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same removal and reselection rule as BtnRemoveAdditionalFiles_Click, applied to the folder
    ''' list.
    ''' </summary>
    Private Sub BtnRemoveAdditionalFolders_Click(sender As Object, e As EventArgs) Handles BtnRemoveAdditionalFolders.Click
        Try
            If LstBxAdditionalFolders.SelectedIndex <> -1 Then
                Dim selectedIndex = LstBxAdditionalFolders.SelectedIndex
                LstBxAdditionalFolders.Items.Remove(LstBxAdditionalFolders.SelectedItem)

                If selectedIndex < LstBxAdditionalFolders.Items.Count Then
                    LstBxAdditionalFolders.SelectedIndex = selectedIndex
                ElseIf LstBxAdditionalFolders.Items.Count > 0 Then
                    LstBxAdditionalFolders.SelectedIndex = LstBxAdditionalFolders.Items.Count - 1
                End If
                BtnRemoveAdditionalFolders.Enabled = Not (LstBxAdditionalFolders.SelectedIndex = -1)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shows folder help text from the project resources.
    ''' </summary>
    Private Sub pctBxInfoAdditionalFolders_Click(sender As Object, e As EventArgs) Handles pctBxInfoAdditionalFolders.Click
        MessageBox.Show(My.Resources.Info_AdditionalFolders, "Add folders", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Opens the help page through Process.Start, which hands the link to the system's default
    ''' handler; a failure is shown as an error box.
    ''' </summary>
    Private Sub LnkLbl_MoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLbl_MoreInfo.LinkClicked
        ' Navigate to a URL.
        Try
            System.Diagnostics.Process.Start("https://docs.vendor.example/custom-options-available-for-third-party-updates-and-applications#custom-scripts")
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Revalidates on every tab switch; the validation covers both tabs, so the highlighting stays
    ''' current either way.
    ''' </summary>
    Private Sub TabControl_Scripts_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TabControl_Scripts.SelectedIndexChanged
        ValidateUserInputs()
    End Sub

    ''' <summary>
    ''' The clicked label's own text is the token, so the label caption is exactly what lands in the
    ''' uninstall post argument box. This group includes the return code label, which the pre-script
    ''' groups lack.
    ''' </summary>
    Private Sub LnkLblUninstallPostVendorName_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblUninstallPostVersion.LinkClicked, LnkLblUninstallPostVendorName.LinkClicked, LnkLblUninstallPostReturnCode.LinkClicked, LnkLblUninstallPostProductName.LinkClicked, LnkLblUninstallPostPackageID.LinkClicked
        If TypeOf sender Is LinkLabel Then
            Dim clickedLinkLbl = DirectCast(sender, LinkLabel)
            Dim token As String = clickedLinkLbl.Text

            InsertToken(token, txtBxPostCommandArgUninstall)
        End If
    End Sub

    ''' <summary>
    ''' Inserts the clicked label's caption into the uninstall pre-script argument at its caret.
    ''' </summary>
    Private Sub LnkLblUninstallPreVendorName_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblUninstallPrePackageID.LinkClicked, LnkLblUninstallPreVersion.LinkClicked, LnkLblUninstallPreVendorName.LinkClicked, LnkLblUninstallPreProductName.LinkClicked
        If TypeOf sender Is LinkLabel Then
            Dim clickedLinkLbl = DirectCast(sender, LinkLabel)
            Dim token As String = clickedLinkLbl.Text

            InsertToken(token, txtBxPreCommandArgUninstall)
        End If
    End Sub

    ''' <summary>
    ''' Inserts the clicked label's caption into the install pre-script argument at its caret.
    ''' </summary>
    Private Sub LnkLblInstallPreVendorName_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblInstallPrePackageID.LinkClicked, LnkLblInstallPreVersion.LinkClicked, LnkLblInstallPreVendorName.LinkClicked, LnkLblInstallPreProductName.LinkClicked
        If TypeOf sender Is LinkLabel Then
            Dim clickedLinkLbl = DirectCast(sender, LinkLabel)
            Dim token As String = clickedLinkLbl.Text

            InsertToken(token, txtBxPreCommandArg)
        End If
    End Sub

    ''' <summary>
    ''' Inserts the clicked label's caption, including the return code label, into the install
    ''' post-script argument.
    ''' </summary>
    Private Sub LnkLblInstallPostVendorName_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblInstallPostVersion.LinkClicked, LnkLblInstallPostVendorName.LinkClicked, LnkLblInstallPostReturnCode.LinkClicked, LnkLblInstallPostProductName.LinkClicked, LnkLblInstallPostPackageID.LinkClicked
        If TypeOf sender Is LinkLabel Then
            Dim clickedLinkLbl = DirectCast(sender, LinkLabel)
            Dim token As String = clickedLinkLbl.Text

            InsertToken(token, txtBxPostCommandArg)
        End If
    End Sub

    ''' <summary>
    ''' Argument text takes part in validation, since a non-blank argument beside a blank command
    ''' makes the slot invalid.
    ''' </summary>
    Private Sub txtBxPreCommandArg_TextChanged(sender As Object, e As EventArgs) Handles txtBxPreCommandArg.TextChanged, txtBxPreCommandArgUninstall.TextChanged
        ValidateUserInputs()
    End Sub

    ''' <summary>
    ''' Revalidates on post-script argument edits for the same reason as the pre-script argument
    ''' handler.
    ''' </summary>
    Private Sub txtBxPostCommandArg_TextChanged(sender As Object, e As EventArgs) Handles txtBxPostCommandArg.TextChanged, txtBxPostCommandArgUninstall.TextChanged
        ValidateUserInputs()
    End Sub
End Class
End Namespace
