' Lets the user edit install options held by the core settings service. The constructor copies
' each stored value into a check box, radio button, numeric box, text box or link label, and the
' public properties read the values back from those controls so a caller can save them after the
' dialog closes with OK. ValidateData runs on Shown, on every text change of the source folder and
' after the provider dialog returns OK. It uses CanConnect and the UNC and conflict check to
' decide which controls are enabled or highlighted. Distribution point groups pass from the
' property list to the grid on Shown, and back into the list on OK.
Imports System.IO
Imports SoltaTo.DirectoryBrowser
Imports AlroRex.Services.Interfaces
Imports AlroRex.Settings
Imports SelviNo
Imports PelbeFen
Imports VellaRix
Imports TordeNia.ConfigMgr
Imports CalteVan
Imports CalteVan.DI
Imports CalteVan.View
Imports CalteVan.ViewModel
Imports RallaTix_Wrapper = CalteVan.Wrapper
Imports System.Text
Imports System.ComponentModel

Namespace ObmeRen
Public Class FrmBaseInstallOptions
    ''' <summary>
    ''' Created once in the constructor and reused, so connection details entered in it persist
    ''' between openings and are read by the move check box and console folder handlers.
    ''' </summary>
    Private _frmSmsProviderInfo As FrmSccmConnectionOptions

    ''' <summary>
    ''' Back color for the provider button and the source folder text box when they need attention;
    ''' ValidateData switches between this and the two normal colors.
    ''' </summary>
    Private ReadOnly _highlightingColor As Color = Color.LightYellow
    Private ReadOnly _normalColor As Color = SystemColors.Control
    Private ReadOnly _txtBxNormalColor As Color = SystemColors.Window

    ''' <summary>
    ''' Source folder paths of 130 characters or more raise the too-long warning, both after
    ''' browsing and when the text box loses focus, but the path is still kept.
    ''' </summary>
    Private ReadOnly _maxPathLength As Integer = 130

    Private _configMgrService As IConfigMgrService

    Private ReadOnly _coreSettingsService As ICoreSettingsService
    Private ReadOnly _subFormFactory As ISubWinFormFactory
    Private ReadOnly _subWPFFormFactory As CalteVan.DI.ISubFormFactory

    Sub New(coreSettingsService As ICoreSettingsService, configMgrService As IConfigMgrService, subFormFactory As ISubWinFormFactory, subWPFFormFactory As CalteVan.DI.ISubFormFactory)
        InitializeComponent()

        _coreSettingsService = coreSettingsService
        _subFormFactory = subFormFactory
        _subWPFFormFactory = subWPFFormFactory
        _configMgrService = configMgrService
        ' Built before the settings are loaded because setting MoveApplications below raises its
        ' CheckedChanged handler, which reads SmsProviderName from this form.
        _frmSmsProviderInfo = _subFormFactory.Create(Of FrmSccmConnectionOptions)()

        'Load all of the data stored in the Setting class into the Form
        Dim options = _coreSettingsService.GetCoreSettings()

        ' A stored value of zero means off. Any other number checks the box and also becomes the
        ' delay count: 7 checks it and sets the numeric box to 7, while 0 leaves the numeric box
        ' at its designer value. A number outside the numeric box's Minimum to Maximum range makes
        ' the Value setter throw here, from the constructor.
        DelayAppUpgrade = options.DelayAppUpgrade <> 0
        If options.DelayAppUpgrade <> 0 Then
            DelayAppUpgradeValue = options.DelayAppUpgrade
        End If

        SignDetectionScripts = options.SignDetectionScripts
        DistributeToAllDPs = options.DistributeToAllDPs
        PackageSourceFolder = options.PackageSourceFolder
        AllowAppTaskSequence = options.AllowAppTaskSequence
        AllowDPFromSiteDefaultBoundary = options.AllowDPFromSiteDefaultBoundary
        ' Order matters: for CreateNewOne this setter unchecks and disables the delay check box,
        ' overriding the DelayAppUpgrade value set above.
        PackageUpdateOption = options.PackageUpdateOption
        EnableAppRetention = options.EnableAppRetention
        AppRetentionRange = options.AppRetentionRange
        DeleteAppDeployments = options.AppRetentionDeleteDeployments
        RemoveAdminCategoriesFromRetainedApps = options.RemoveAdminCategoriesFromRetainedApps
        RemoveVersionFromName = options.RemoveAppVersion
        MoveApplications = options.MoveApplications
        ConsoleFolderPath = options.ConsoleFolderPath

        ' Groups only go into the property list here; the grid is filled from that list later, in
        ' the Shown handler.
        Dim dpGroupList = options.DpGroupList
        If dpGroupList.Any() Then
            dpGroupList.ForEach(Sub(dp)
                                    DistributionPointGroupList.Add(dp)
                                End Sub)
        End If


        ToolTipConsoleFolder.SetToolTip(LnkLblConsoleFolder, LnkLblConsoleFolder.Text)
    End Sub

#Region "Properties"
    Public Property AllowAppTaskSequence As Boolean
        Get
            Return ChkBxAllowAppTaskSequence.Checked
        End Get
        Set(value As Boolean)
            ChkBxAllowAppTaskSequence.Checked = value
        End Set
    End Property

    Public Property AllowDPFromSiteDefaultBoundary As Boolean
        Get
            Return ChkBxAllowDPFromSiteDefaultBoundary.Checked
        End Get
        Set(value As Boolean)
            ChkBxAllowDPFromSiteDefaultBoundary.Checked = value
        End Set
    End Property

    Public Property ConsoleFolderPath As String
        Get
            Return LnkLblConsoleFolder.Text
        End Get
        Set(value As String)
            LnkLblConsoleFolder.Text = value
            ToolTipConsoleFolder.SetToolTip(LnkLblConsoleFolder, LnkLblConsoleFolder.Text)
        End Set
    End Property

    ''' <summary>
    ''' Reads False whenever CreateNewOne is selected, even if the check box is still checked. For
    ''' example, UpdateApp selected with the box checked reads True.
    ''' </summary>
    Public Property DelayAppUpgrade As Boolean
        Get
            Return rdobtn_CreateApp.Checked = False AndAlso ChkBxDelayAppUpgrade.Checked = True
        End Get
        Set(value As Boolean)
            ChkBxDelayAppUpgrade.Checked = value
        End Set
    End Property

    Public Property DelayAppUpgradeValue As Integer
        Get
            ' The numeric box holds a Decimal; Convert.ToInt32 rounds to the nearest whole number
            ' with halves going to even, so 2.5 would become 2.
            Return Convert.ToInt32(NupDelayUpgradeApp.Value)
        End Get
        Set(value As Integer)
            NupDelayUpgradeApp.Value = value
        End Set
    End Property

    Public Property DeleteAppDeployments As Boolean
        Get
            Return ChkBxDeleteAppDeployments.Checked
        End Get
        Set(value As Boolean)
            ChkBxDeleteAppDeployments.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Not bound to the grid: edits in the grid reach this list only when OK rebuilds it, and
    ''' cancelling leaves the list as loaded.
    ''' </summary>
    Public ReadOnly Property DistributionPointGroupList As List(Of SmsDistributionPointGroup) = New List(Of SmsDistributionPointGroup)

    Public Property DistributeToAllDPs As Boolean
        Get
            Return chkBxDistributeToAllDPs.Checked
        End Get
        Set(value As Boolean)
            chkBxDistributeToAllDPs.Checked = value
        End Set
    End Property

    Public Property EnableAppRetention As Boolean
        Get
            Return ChkBxEnableAppRetention.Checked
        End Get
        Set(value As Boolean)
            ChkBxEnableAppRetention.Checked = value
        End Set
    End Property

    Public Property AppRetentionRange As Integer
        Get
            Return Convert.ToInt32(NumRetainCMApps.Value)
        End Get
        Set(value As Integer)
            NumRetainCMApps.Value = value
        End Set
    End Property

    ''' <summary>
    ''' True only for an absolute UNC path for which no conflicting deployment package is returned.
    ''' Any exception from the conflict query reads as False. If the connection fails, the query is
    ''' skipped and returns an empty list, so a UNC path still reads True. A local path such as
    ''' C:\Source fails at the UNC test before any query. Each read runs a connection test and a
    ''' service query.
    ''' </summary>
    Public ReadOnly Property IsConfigMgrSourceProperlyConfigured As Boolean
        Get
            Try
                Return IsUncPath(txtBxPackageSourceFolder.Text) AndAlso Not GetConflictingSourcePaths(txtBxPackageSourceFolder.Text).Any()
            Catch
                Return False
            End Try
        End Get
    End Property

    Public Property MoveApplications As Boolean
        Get
            Return ChkBxMoveApplications.Checked
        End Get
        Set(value As Boolean)
            ChkBxMoveApplications.Checked = value
        End Set
    End Property

    Public Property PackageSourceFolder As String
        Get
            Return txtBxPackageSourceFolder.Text
        End Get
        Set(value As String)
            txtBxPackageSourceFolder.Text = value
        End Set
    End Property

    Public Property PackageUpdateOption As Enums.PackageUpdateOptions
        Get
            ' Reading never yields UpdateOnly. A loaded UpdateOnly is written back as
            ' UpdateAndDistribute, and if neither radio button is checked the result is also
            ' UpdateAndDistribute.
            If rdobtn_UpdateApp.Checked Then
                Return Enums.PackageUpdateOptions.UpdateAndDistribute
            ElseIf rdobtn_CreateApp.Checked Then
                Return Enums.PackageUpdateOptions.CreateNewOne
            End If
            Return Enums.PackageUpdateOptions.UpdateAndDistribute
        End Get
        Set(value As Enums.PackageUpdateOptions)

            ' Every value except CreateNewOne, unknown ones included, selects UpdateApp and
            ' enables the delay controls. Only CreateNewOne also clears the delay check box, so
            ' DelayAppUpgrade reads False afterward.
            Select Case value
                Case Enums.PackageUpdateOptions.UpdateAndDistribute
                    ChkBxDelayAppUpgrade.Enabled = True
                    NupDelayUpgradeApp.Enabled = True
                    Label4.Enabled = True
                    rdobtn_UpdateApp.Checked = True
                Case Enums.PackageUpdateOptions.UpdateOnly
                    ChkBxDelayAppUpgrade.Enabled = True
                    NupDelayUpgradeApp.Enabled = True
                    Label4.Enabled = True
                    rdobtn_UpdateApp.Checked = True
                Case Enums.PackageUpdateOptions.CreateNewOne
                    ChkBxDelayAppUpgrade.Checked = False
                    ChkBxDelayAppUpgrade.Enabled = False
                    NupDelayUpgradeApp.Enabled = False
                    Label4.Enabled = False
                    rdobtn_CreateApp.Checked = True
                Case Else
                    ChkBxDelayAppUpgrade.Enabled = True
                    NupDelayUpgradeApp.Enabled = True
                    Label4.Enabled = True
                    rdobtn_UpdateApp.Checked = True
            End Select
        End Set
    End Property

    Public Property RemoveAdminCategoriesFromRetainedApps As Boolean
        Get
            Return ChkBxClearAdminCategories.Checked
        End Get
        Set(value As Boolean)
            ChkBxClearAdminCategories.Checked = value
        End Set
    End Property

    Public Property RemoveVersionFromName As Boolean
        Get
            Return ChkBxRemoveVersionFromName.Checked
        End Get
        Set(value As Boolean)
            ChkBxRemoveVersionFromName.Checked = value
        End Set
    End Property

    Public Property SignDetectionScripts As Boolean
        Get
            Return ChkBxSignDetectionScripts.Checked
        End Get
        Set(value As Boolean)
            ChkBxSignDetectionScripts.Checked = value
        End Set
    End Property
#End Region


#Region "Functions"
    ''' <summary>
    ''' OK and the app manager button need both a connection and a conflict-free UNC source. The
    ''' move check box needs only the connection, and the console folder link also needs that box
    ''' checked. With no connection, the provider button turns yellow and OK is disabled, but the
    ''' source box can keep its normal color because the conflict check then finds nothing.
    ''' </summary>
    Private Sub ValidateData()
        Dim canConnectToSms As Boolean = CanConnect()
        Dim canRunConfigMgr = canConnectToSms AndAlso IsConfigMgrSourceProperlyConfigured

        ChkBxMoveApplications.Enabled = canConnectToSms
        LnkLblConsoleFolder.Enabled = ChkBxMoveApplications.Enabled AndAlso ChkBxMoveApplications.Checked

        BtnSmsProviderInfo.BackColor = If(canConnectToSms, _normalColor, _highlightingColor)
        ' Reading the property here and again on the line above runs the connection test and the
        ' conflict query twice more on each validation.
        txtBxPackageSourceFolder.BackColor = If(IsConfigMgrSourceProperlyConfigured, _txtBxNormalColor, _highlightingColor)
        btnOkBaseInstallOptions.Enabled = canRunConfigMgr
        BtnSccmAppManager.Enabled = canRunConfigMgr
    End Sub

    Private Shared Function IsUncPath(path As String) As Boolean
        Dim result As Uri = Nothing
        ' TryCreate returns False for relative or malformed text instead of throwing.
        ' \\server\share\src passes and C:\src fails.
        Return Uri.TryCreate(path, UriKind.Absolute, result) AndAlso result.IsUnc
    End Function

    Private Function GetConflictingSourcePaths(selectedFolder As String) As List(Of SmsSoftwareUpdatesPackage)

        Dim conflictingSoftwareUpdatesPackageList = New List(Of SmsSoftwareUpdatesPackage)
        ' An empty path or a failed connection returns an empty list, so callers see "no conflicts"
        ' in both these cases. Any query failure below is logged and passed on to the caller.
        If String.IsNullOrWhiteSpace(selectedFolder) OrElse CanConnect() = False Then
            Return conflictingSoftwareUpdatesPackageList
        End If
        Try
            ' The folder is escaped before the query, so a space becomes %20. The asynchronous
            ' call is waited on synchronously, which blocks the form until the service answers.
            conflictingSoftwareUpdatesPackageList = _configMgrService.GetConflictingDeploymentPackagesAsync(Uri.EscapeUriString(selectedFolder)).GetAwaiter.GetResult
        Catch ex As Exception
            Logger.WriteException("while querying conflicting deployment packages", ex, Logger.Severity.Errors, "", False)
            ' Rethrowing lets IsConfigMgrSourceProperlyConfigured turn the failure into False.
            ' From the browse button, it ends in that handler's empty Catch.
            Throw
        End Try
        Return conflictingSoftwareUpdatesPackageList
    End Function

    ''' <summary>
    ''' Empty or whitespace input shows nothing, and a non-UNC path shows an error. A UNC path with
    ''' conflicts lists each package by its ToString text. A conflict-free path is written to the
    ''' text box and warned about if it is long.
    ''' </summary>
    Private Sub TestSourceFolder(selectedFolder As String)
        If String.IsNullOrWhiteSpace(selectedFolder) = False Then


            If IsUncPath(selectedFolder) Then
                Dim conflictingSoftwareUpdatesPackageList = GetConflictingSourcePaths(selectedFolder)

                ' On a conflict the text box is not cleared, so the caller's value stays in it and
                ' ValidateData leaves it highlighted with OK disabled.
                If conflictingSoftwareUpdatesPackageList.Any() Then
                    Dim messageBuilder = New StringBuilder(200)
                    messageBuilder.AppendLine("Source folder cannot be in use by any Deployment Package. Review your configured source path and check the below Deployment Packages for a conflict.")
                    messageBuilder.Append(Environment.NewLine)

                    For Each suPack As SmsSoftwareUpdatesPackage In conflictingSoftwareUpdatesPackageList
                        messageBuilder.AppendLine($"{Chr(149)} {suPack}")
                    Next

                    MessageBox.Show(messageBuilder.ToString(), "Source Folder Validation", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://docs.vendor.example/ui-doc-ConfigMgr-Invalid-Source")
                Else
                    txtBxPackageSourceFolder.Text = selectedFolder
                    If selectedFolder.Length >= _maxPathLength Then
                        MessageBox.Show(My.Resources.WarningMsg_PathCouldBeTooLong, "Source folder path too long",
                                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                End If
            Else
                MessageBox.Show("Please select a valid UNC path.", "Source Folder Validation",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub
#End Region
#Region "Events"

    Private Sub BtnSmsProviderInfo_Click(sender As Object, e As EventArgs) Handles BtnSmsProviderInfo.Click
        ' Only OK revalidates; after Cancel, colors and enabled states stay as they were even if
        ' the provider details changed.
        If _frmSmsProviderInfo.ShowDialog = DialogResult.OK Then
            ValidateData()
        End If
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click

        Dim browserDialog = New DirectoryBrowserDialog

        browserDialog.Title = "ConfigMgr Source Selection"

        ' The dialog opens in the application folder unless the text box names an existing folder.
        ' An empty text box makes the DirectoryInfo constructor throw, which is swallowed, so the
        ' application folder stays.
        Dim currentUnc As DirectoryInfo = Nothing

        Try
            browserDialog.InitialDirectory = My.Application.Info.DirectoryPath

            currentUnc = New DirectoryInfo(txtBxPackageSourceFolder.Text)
            If currentUnc.Exists = True Then
                browserDialog.InitialDirectory = currentUnc.FullName
            End If
        Catch
        End Try

        ' Disabled while the modal dialog is open. Any exception from the dialog or the folder
        ' test is swallowed, so the button is always enabled again.
        btnBrowse.Enabled = False
        Try

            If browserDialog.ShowDialog = DialogResult.OK Then

                ' Writing the text first raises TextChanged and runs ValidateData before
                ' TestSourceFolder shows any message.
                txtBxPackageSourceFolder.Text = browserDialog.SelectedFolder
                TestSourceFolder(browserDialog.SelectedFolder)
            End If
        Catch
        End Try

        btnBrowse.Enabled = True
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOkBaseInstallOptions.Click
        ' The list is rebuilt from the grid's GroupName and GroupId cells, passed as Object
        ' values. Setting DialogResult closes the modal form.
        DistributionPointGroupList.Clear()

        For Each row As DataGridViewRow In dgvDpGroups.Rows
            DistributionPointGroupList.Add(New SmsDistributionPointGroup(row.Cells("GroupName").Value, row.Cells("GroupId").Value))
        Next
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancelBaseInstallOptions.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub btnSelectDPGroups_Click(sender As Object, e As EventArgs) Handles btnSelectDPGroups.Click
        ' The current group ids go to the view so they can start out selected.
        Dim currentDps = New List(Of String)()

        For Each row As DataGridViewRow In dgvDpGroups.Rows
            currentDps.Add(CStr(row.Cells("GroupId").Value))
        Next

        Dim listView = New MultiSelectListView()

        Try
            If CanConnect() Then

                ' The factory-made view is used only for its DataContext, which is then shown
                ' inside the multi-select list window.
                Dim distributionPointGroupViewModel = _subWPFFormFactory.CreateSmsDistributionPointGroupView("Content Distribution", currentDps).DataContext

                listView.DataContext = distributionPointGroupViewModel

                ' The window returns a nullable Boolean, and a closed window with no result counts
                ' as False. Only confirming replaces the grid. Each selected group becomes one
                ' row, and a row that fails is skipped so the rest are still added.
                If listView.ShowDialog() Then
                    dgvDpGroups.Rows.Clear()

                    Dim viewModel = CType(listView.DataContext, SmsDistributionPointGroupViewModel)

                    For Each group As RallaTix_Wrapper.SmsDistributionPointGroupWrapper In viewModel.Items.Where(Function(dpg) dpg.IsSelected)
                        Try
                            Dim index = dgvDpGroups.Rows.Add()
                            dgvDpGroups.Rows(index).Cells("GroupName").Value = group.Name
                            dgvDpGroups.Rows(index).Cells("GroupId").Value = group.Id
                        Catch
                        End Try
                    Next
                    dgvDpGroups.ClearSelection()
                End If
            End If
        Catch ex As Exception
            ' A failed connection is already caught inside CanConnect and simply skips the dialog.
            ' This message covers exceptions from building the view or filling the grid.
            MessageBox.Show($"Failed to connect to ConfigMgr to gather Distribution Point Groups. Error: {ex.GetBaseException.Message}", "DP Group Enumeration", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

    Private Sub BtnSccmAppManager_Click(sender As Object, e As EventArgs) Handles BtnSccmAppManager.Click
        _subFormFactory.Create(Of FrmSccmAppManager).ShowDialog()
    End Sub

    Private Sub chkBxDistributeToAllDPs_CheckedChanged(sender As Object, e As EventArgs) Handles chkBxDistributeToAllDPs.CheckedChanged
        ' Group selection is available only while the distribute-to-all-DPs box is checked.
        btnSelectDPGroups.Enabled = chkBxDistributeToAllDPs.Checked
    End Sub

    Private Sub ChkBxMoveApplicaions_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxMoveApplications.CheckedChanged
        ' Uses the provider name instead of the connection test used by ValidateData. The two
        ' rules can disagree until the next ValidateData run.
        LnkLblConsoleFolder.Enabled = (ChkBxMoveApplications.Checked AndAlso Not String.IsNullOrEmpty(_frmSmsProviderInfo.SmsProviderName))
    End Sub

    Private Sub ChkBxDelayAppUpgrade_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxDelayAppUpgrade.CheckedChanged
        NupDelayUpgradeApp.Enabled = ChkBxDelayAppUpgrade.Checked
    End Sub

    Private Sub ChkBxEnableAppRetention_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxEnableAppRetention.CheckedChanged
        NumRetainCMApps.Enabled = ChkBxEnableAppRetention.Checked
        LblRetainCMApps.Enabled = ChkBxEnableAppRetention.Checked
        ChkBxDeleteAppDeployments.Enabled = ChkBxEnableAppRetention.Checked
        ChkBxClearAdminCategories.Enabled = ChkBxEnableAppRetention.Checked

        ' Unchecking retention also clears both dependent boxes, so they cannot be read back as
        ' checked while disabled.
        If Not ChkBxEnableAppRetention.Checked Then
            ChkBxDeleteAppDeployments.Checked = False
            ChkBxClearAdminCategories.Checked = False
        End If
    End Sub

    Private Sub txtBxPackageSourceFolder_TextChanged(sender As Object, e As EventArgs) Handles txtBxPackageSourceFolder.TextChanged
        ValidateData()
    End Sub

    Private Sub txtBxPackageSourceFolder_Leave(sender As Object, e As EventArgs) Handles txtBxPackageSourceFolder.Leave
        ' Same 130-character threshold as after browsing. For example, a 140-character path warns
        ' once when focus leaves the box.
        If Not String.IsNullOrWhiteSpace(txtBxPackageSourceFolder.Text) AndAlso txtBxPackageSourceFolder.Text.Length >= _maxPathLength Then
            MessageBox.Show(My.Resources.WarningMsg_PathCouldBeTooLong, "Source folder path too long",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    Private Sub LnkLblConsoleFolder_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblConsoleFolder.LinkClicked
        Try
            Dim user = If(Not _frmSmsProviderInfo.UseImpersonalisation, String.Empty, _frmSmsProviderInfo.SmsLogin)
            Dim pass = If(Not _frmSmsProviderInfo.UseImpersonalisation, String.Empty, _frmSmsProviderInfo.SmsPassword)

            Dim frmApplicationFolderType As FrmConsoleFolderBrowser = _subFormFactory.Create(Of FrmConsoleFolderBrowser)()

            ' Choosing a folder also checks the move box, which raises its CheckedChanged handler
            ' and re-evaluates whether the link stays enabled.
            If frmApplicationFolderType.ShowDialog() = DialogResult.OK Then
                ConsoleFolderPath = frmApplicationFolderType.ConsoleFolderPath
                ChkBxMoveApplications.Checked = True
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub lnklbl_AppUpdate_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_AppUpdateMoreInfo.LinkClicked
        ' The three help links each pass a fixed page address to FrmSettings.StartNewProcess.
        FrmSettings.StartNewProcess("https://docs.vendor.example/ui-doc-application-update-options")
    End Sub

    Private Sub link_ApplicationOptionsMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_ApplicationOptionsMoreInfo.LinkClicked
        FrmSettings.StartNewProcess("https://docs.vendor.example/ui-doc-application-general-options")
    End Sub

    Private Sub link_SMSConnectionMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_SMSConnectionMoreInfo.LinkClicked
        FrmSettings.StartNewProcess("https://docs.vendor.example/ui-doc-sms-provider-sccm-apps")
    End Sub

    Protected Overrides Sub OnHelpRequested(hevent As HelpEventArgs)
        ' Marking help as handled without calling the base method means HelpRequested handlers on
        ' this form never run.
        hevent.Handled = True
    End Sub

    ''' <summary>
    ''' The grid is filled from the property list loaded in the constructor, then validated. Any
    ''' exception is swallowed and leaves the form in its current state.
    ''' </summary>
    Private Sub FrmBaseInstallOptions_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ChkBxMoveApplications.Enabled = CanConnect()

            dgvDpGroups.Rows.Clear()
            For Each dp In DistributionPointGroupList
                Dim index = dgvDpGroups.Rows.Add()
                dgvDpGroups.Rows(index).Cells("GroupName").Value = dp.Name
                dgvDpGroups.Rows(index).Cells("GroupId").Value = dp.GroupId
            Next

            ValidateData()

        Catch
        End Try
    End Sub

    Private Sub rdobtn_UpdateApp_CheckedChanged(sender As Object, e As EventArgs) Handles rdobtn_UpdateApp.CheckedChanged, rdobtn_CreateApp.CheckedChanged
        ' Handles both radio buttons, so the delay controls follow UpdateApp whichever button
        ' changes.
        ChkBxDelayAppUpgrade.Enabled = rdobtn_UpdateApp.Checked
        NupDelayUpgradeApp.Enabled = rdobtn_UpdateApp.Checked
        Label4.Enabled = rdobtn_UpdateApp.Checked
    End Sub

    Private Sub OptionsCheckbox_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles ChkBxRemoveVersionFromName.PreviewKeyDown
        ' Pressing Tab on this check box moves focus to the options help link.
        If (e.KeyCode = Keys.Tab AndAlso sender Is ChkBxRemoveVersionFromName) Then
            link_ApplicationOptionsMoreInfo.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Any exception from EnsureConnection is logged and becomes False. This is called several
    ''' times per validation, and each call reaches the service.
    ''' </summary>
    Private Function CanConnect() As Boolean
        Dim connected As Boolean
        Try
            _configMgrService.EnsureConnection()
            connected = True
        Catch ex As Exception
            Logger.WriteException("while connecting to ConfigMgr", ex, Logger.Severity.Errors, "", False)
            connected = False
        End Try
        Return connected
    End Function

#End Region

End Class
End Namespace
