Imports System.Drawing
Imports SoltaTo
Imports AlroRex.Events
Imports AlroRex.Services.Interfaces
Imports PelbeFen
Imports TorriLor
Imports VellaRix
Imports TordeNia
Imports AlroRex.Settings
Imports CalteVan
Imports System.Windows.Forms
Imports TordeNia.Wsus
Imports Microsoft.UpdateServices.Administration
Imports Microsoft.Win32
Imports SoltaTo.ProductDataGridView
Imports AlroRex.Settings.Providers
Imports TorvaDex

Namespace ObmeRen
''' <summary>
''' Settings dialog for WSUS and ConfigMgr options. OK and Cancel only set DialogResult; the caller
''' reads the chosen values through the Friend properties. Product, sync and component actions take
''' effect at once, whatever the dialog result.
''' </summary>
Public Class FrmWsusOptions

    Private ReadOnly _currentSettings As CoreSettings

    Const _smartCommandTriggerSupSyncDelta As String = "SupSyncDelta"
    Const _smartCommandTriggerSupsyncFull As String = "SupSyncFull"
    Const _smartCommandTestSqlConnection As String = "TestSqlConnection"

    Const _smartCodeTriggerSupSyncDelta As Integer = 132
    Const _smartCodeTriggerSupSyncFull As Integer = 133
    Const _smartCodeTestSqlConnection As Integer = 130

    Dim _initializing As Boolean = True
    ReadOnly _normalColor As Drawing.Color = SystemColors.Window
    ReadOnly _highlightingColor As Drawing.Color = Color.LightYellow
    ReadOnly _buttonNormalColor As Drawing.Color = Color.Transparent

    ReadOnly _wsusService As IWsusService
    ReadOnly _configMgrService As IConfigMgrService
    ReadOnly _subFormFactory As ISubWinFormFactory
    ReadOnly _enabledProducts As List(Of Product)
    ReadOnly _coreSettingsService As ICoreSettingsService
    ReadOnly _eventAggregator As IEventAggregator
    ReadOnly _wsusConfiguration As Wsus.WsusConfiguration

    Sub New(enabledProducts As List(Of Product),
            coreSettingsService As ICoreSettingsService,
            enableResign As Boolean,
            timestampServerUrl As String,
            configMgrService As IConfigMgrService,
            wsusService As IWsusService,
            eventAggregator As IEventAggregator,
            subFormFactory As ISubWinFormFactory)


        ' This call is required by the designer.
        InitializeComponent()

        _enabledProducts = enabledProducts
        _coreSettingsService = coreSettingsService
        _configMgrService = configMgrService
        _subFormFactory = subFormFactory
        _eventAggregator = eventAggregator
        _wsusService = wsusService
        UseExternalSql = UseExternalSql
        _TimestampServerUrl = timestampServerUrl
        _EnableResign = enableResign

        _currentSettings = _coreSettingsService.GetCoreSettings()

        ' These properties write straight into the controls, so they must run after
        ' InitializeComponent. Setting chkBxShowUpdates fires its CheckedChanged handler here,
        ' which needs _configMgrService to be assigned already.
        DoNotAppendRepublishedUpdates = Not _currentSettings.RepublishedUpdatesAppendDatetime
        ShowUpdatesInWsusConsole = _currentSettings.ShowUpdates


        UseSystemAccount = _currentSettings.UseSystemAccount

        SqlLogin = _currentSettings.SqlLogin
        SqlPassword = _currentSettings.SqlPassword

        EnableAutomaticUpdateCleanup = _currentSettings.EnableAutomaticCleanup
        DeleteOnlyVELVERENUpdates = _currentSettings.DeleteOnlyVELVERENUpdates
        DeleteUnneededUpdateFiles = _currentSettings.DeleteUnneededUpdateFiles

        Try
            ' Without a ConfigMgr connection, component management is disabled. Product management
            ' stays available only when updates are shown in the WSUS console.
            _configMgrService.EnsureConnection()
        Catch ex As Exception
            Logger.WriteException("while attempting to connect to ConfigMgr", ex, Logger.Severity.Errors, "", False)

            'Control who becomes visible depending if Product or Componen management should be displayed.
            GrpBxAdvComponentMgmt.Enabled = False
            If Not chkBxShowUpdates.Checked Then
                GrpBxAdvConfigMgrProductMgmt.Enabled = False
            End If
        End Try
        Try
            ' If the WSUS configuration cannot be read, UseExternalSql stays False and the SQL
            ' credential fields stay disabled.
            _wsusConfiguration = _wsusService.GetWsusConfiguration().GetAwaiter().GetResult()
            UseExternalSql = _wsusConfiguration.UseExternalSql
        Catch ex As Exception
            Logger.WriteException("while attempting to connect to WSUS", ex, Logger.Severity.Errors, "", False)
        End Try

    End Sub

    Private Property UseExternalSql As Boolean = False

    ''' <summary>
    ''' Indicates if the option to republish a update should be appended to the list of products as "Republished on ..." or not. 
    ''' </summary>
    Friend Property DoNotAppendRepublishedUpdates As Boolean
        Get
            Return ChkBxRepublishAppendDate.Checked
        End Get
        Set(value As Boolean)
            ChkBxRepublishAppendDate.Checked = value
        End Set
    End Property
    ''' <summary>
    ''' Set if any unused third party updates should be deleted or the declined ones.
    ''' </summary>
    Friend Property DeleteOnlyVELVERENUpdates As Boolean
        Get
            Return ChkBxDeleteOnlyVELVERENUpdates.Checked
        End Get
        Set(value As Boolean)
            ChkBxDeleteOnlyVELVERENUpdates.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' When the WSUS Unreference files is purged the files that is unneed.
    ''' </summary>
    Friend Property DeleteUnneededUpdateFiles As Boolean
        Get
            Return ChkBxDeleteUnneededUpdateFiles.Checked
        End Get
        Set(value As Boolean)
            ChkBxDeleteUnneededUpdateFiles.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Settings for automatic deletion and cleanup of the UpdateServicesPackages folder for declined third-party updates
    ''' </summary>
    Friend Property EnableAutomaticUpdateCleanup As Boolean
        Get
            Return ChkBxAutomaticCleanupUpdateFolder.Checked
        End Get
        Set(value As Boolean)
            ChkBxAutomaticCleanupUpdateFolder.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets Make updates appear in the WSUS console. This option isn't needed if using Configuration Manager.
    ''' </summary>
    Friend Property ShowUpdatesInWsusConsole As Boolean
        Get
            Return chkBxShowUpdates.Checked
        End Get
        Set(value As Boolean)
            chkBxShowUpdates.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the flag to use the SYSTEM account when connecting to the SQL database or define a custom account.
    ''' </summary>
    Friend Property UseSystemAccount As Boolean
        Get
            Return chkBxUseSystemAccount.Checked
        End Get
        Set(value As Boolean)
            chkBxUseSystemAccount.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the SQL login name.
    ''' </summary>
    Friend Property SqlLogin As String
        Get
            Return txtBxSqlLogin.Text
        End Get
        Set(value As String)
            txtBxSqlLogin.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the SQL login password.
    ''' </summary>
    Friend Property SqlPassword As String
        Get
            Return txtBxSqlPassword.Text
        End Get
        Set(value As String)
            txtBxSqlPassword.Text = value
        End Set
    End Property


    Private _TimestampServerUrl As String = String.Empty

    Private ReadOnly Property TimestampServerUrl As String
        Get
            Return _TimestampServerUrl
        End Get
    End Property

    Private ReadOnly Property EnableResign As Boolean

    ''' <summary>
    ''' Returns False on timeout, on any exception, or when the service reports failure.
    ''' </summary>
    Private Function CanConnecToSqlAsSystem() As Boolean
        Try
            Using localMachineKey As RegistryKey = Registry.LocalMachine
                Using denewkey As RegistryKey = localMachineKey.OpenSubKey("SOFTWARE\RallaTix Publishing Service", True)
                    ' The result comes back through the registry, not a return value. The key is
                    ' opened writable because the result value is deleted after it is read.
                    FrmSettings.SendSmartCommand(_smartCommandTestSqlConnection, _smartCodeTestSqlConnection)

                    Dim iterationsCount As Integer = 0
                    Dim connectError As Object = Nothing
                    ' Polls at most 11 times, 250 ms apart, so about 2.75 seconds pass before a
                    ' missing result counts as failure.
                    Do
                        Threading.Thread.Sleep(250)
                        connectError = denewkey.GetValue("SqlConnectAsSystem", Nothing)
                        iterationsCount += 1
                    Loop While (iterationsCount <= 10) AndAlso (connectError Is Nothing)

                    If connectError Is Nothing Then
                        Return False
                    Else
                        ' A result value of 1 means the SYSTEM account connected; any other
                        ' integer counts as failure.
                        Dim connectResult As Boolean = DirectCast(denewkey.GetValue("SqlConnectAsSystem", 0), Integer) = 1
                        ' Removing the value means the next test cannot read an answer left over
                        ' from an earlier run.
                        denewkey.DeleteValue("SqlConnectAsSystem")
                        denewkey.Close()
                        Return connectResult
                    End If

                End Using
            End Using
        Catch ex As Exception
            Logger.WriteException("while looking if System account can connect to the SQL server.", ex, Logger.Severity.Errors, "", False)
        End Try

        Return False
    End Function


    Private Sub ValidateUserInput()
        Dim ConnectedToConfigMgr = _configMgrService.IsConnected
        BtnDeltaSync.Enabled = ConnectedToConfigMgr
        BtnFullSync.Enabled = ConnectedToConfigMgr
        ' The connection button is highlighted only when there is no ConfigMgr connection and
        ' updates are not shown in WSUS, pointing the user at the setting that is missing.
        BtnConfSmsProvConnection.BackColor = If(ConnectedToConfigMgr OrElse chkBxShowUpdates.Checked, _buttonNormalColor, _highlightingColor)

        'show sql account fields
        Dim showExternalSqlFields = UseExternalSql AndAlso chkBxShowUpdates.Checked AndAlso Not chkBxUseSystemAccount.Checked
        ' Credential fields are usable only with an external SQL server, WSUS console mode on and
        ' the SYSTEM account not chosen.
        LblSqlLogin.Enabled = showExternalSqlFields
        txtBxSqlLogin.Enabled = showExternalSqlFields
        LblSqlPassword.Enabled = showExternalSqlFields
        txtBxSqlPassword.Enabled = showExternalSqlFields
        btnTestSqlCredentials.Enabled = showExternalSqlFields

        ' A blank or whitespace login is highlighted only when those same three conditions make it
        ' required.
        txtBxSqlLogin.BackColor = If(Not UseExternalSql OrElse Not ShowUpdatesInWsusConsole OrElse UseSystemAccount OrElse Not String.IsNullOrWhiteSpace(txtBxSqlLogin.Text), _normalColor, _highlightingColor)
        txtBxSqlPassword.BackColor = If(Not UseExternalSql OrElse Not ShowUpdatesInWsusConsole OrElse UseSystemAccount OrElse Not String.IsNullOrWhiteSpace(txtBxSqlPassword.Text), _normalColor, _highlightingColor)

    End Sub

    ''' <summary>
    ''' Start a web query to find information about how to sync a software update point.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub link_SupSyncMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_SupSyncMoreInfo.LinkClicked
        Dim url = "https://vendor.example/ui-doc-trigger-sup-sync"
        FrmSettings.StartNewProcess(url)
    End Sub

    ''' <summary>
    ''' Start a web query to find information about how to update published updates in the WSUS server.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub link_ModifyPublishedUpdatesMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_ModifyPublishedUpdatesMoreInfo.LinkClicked
        Dim url = "https://vendor.example/ui-doc-modify-published-updates"
        FrmSettings.StartNewProcess(url)
    End Sub

    ''' <summary>
    ''' Start a web query to find information about the WSUS maintanance.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub link_WSUSMaintananceMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_WSUSMaintananceMoreInfo.LinkClicked
        Dim url = "https://vendor.example/ui-doc-wsus-cleanup"
        FrmSettings.StartNewProcess(url)
    End Sub

    ''' <summary>
    ''' Start a web query to find information about the standalone WSUS server.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub link_WSUSStandaloneModeMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_WSUSStandaloneModeMoreInfo.LinkClicked
        Dim url = "https://vendor.example/ui-doc-standalone-wsus-mode"
        FrmSettings.StartNewProcess(url)
    End Sub


    ''' <summary>
    ''' Starts a delta sync of software updates to software update point.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub BtnDeltaSync_Click(sender As Object, e As EventArgs) Handles BtnDeltaSync.Click
        ' The message appears as soon as the command is sent; it does not wait for the sync to
        ' finish.
        FrmSettings.SendSmartCommand(_smartCommandTriggerSupSyncDelta, _smartCodeTriggerSupSyncDelta)
        MessageBox.Show(My.Resources.Info_SupSyncLaunched, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub


    ''' <summary>
    ''' Starts a full sync of software updates to software update point.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub BtnFullSync_Click(sender As Object, e As EventArgs) Handles BtnFullSync.Click
        FrmSettings.SendSmartCommand(_smartCommandTriggerSupsyncFull, _smartCodeTriggerSupSyncFull)
        MessageBox.Show(My.Resources.Info_SupSyncLaunched, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub


    ''' <summary>
    ''' Perform a query for component state every time the Query button is clicked.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnQueryWCM_Click(sender As Object, e As EventArgs) Handles btnQueryWCM.Click

        Dim queryFailed As Boolean = False

        Try

            'Existing components on the WSUS server.
            Dim components As New Generic.List(Of ConfigMgr.SmsComponent)


            Try
                components.AddRange(_configMgrService.GetComponents)

                'Select the WSUS component from the list in here.
                Dim component As ConfigMgr.SmsComponent = (From c In components Where c.ComponentName = "SMS_WSUS_CONFIGURATION_MANAGER").FirstOrDefault()
                ' If the component is missing, the status label is left as it was and no error is
                ' shown.
                If component IsNot Nothing Then

                    Cursor = Cursors.WaitCursor

                    Dim componentState As Enums.SmsComponentState = _configMgrService.QueryComponent(component)

                    lblWCMComponentStatus.Text = componentState.ToString

                    'Color the field with a substantial color. 
                    Select Case componentState
                        ' States not listed here keep the previous label colour.
                        Case Enums.SmsComponentState.FailedToQuery
                            lblWCMComponentStatus.ForeColor = Color.Red
                        Case Enums.SmsComponentState.Starting
                            lblWCMComponentStatus.ForeColor = Color.Yellow
                        Case Enums.SmsComponentState.Running
                            lblWCMComponentStatus.ForeColor = Color.Green
                    End Select

                End If

            Catch ex As Exception
                Logger.WriteException("while querying for the ConfigMgr components", ex, Logger.Severity.Errors, "", False)
                queryFailed = True
            End Try

        Catch ex As Exception
            Logger.WriteException($"while connecting to {_currentSettings.SmsProviderName} for component management via WMI.", ex, Logger.Severity.Errors, "", False)
            queryFailed = True
        End Try

        ' Reset on every path, including after a caught failure.
        Cursor = Cursors.Default

        If queryFailed Then
            MsgBox("An error occurred while querying for the status of the WCM component. Please review the RallaTix.log for more information.", MsgBoxStyle.Exclamation, "Component Query Failure")
        End If

    End Sub


    ''' <summary>
    ''' Restart the component when the restart button has been clicked.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnRestartWCM_Click(sender As Object, e As EventArgs) Handles btnRestartWCM.Click

        Try
            'Existing components on the WSUS server.
            Dim components As Generic.List(Of ConfigMgr.SmsComponent) = _configMgrService.GetComponents

            'Select the WSUS component from the list in here.
            Dim component As ConfigMgr.SmsComponent = (From c In components Where c.ComponentName = "SMS_WSUS_CONFIGURATION_MANAGER").FirstOrDefault()
            If component IsNot Nothing Then
                Cursor = Cursors.WaitCursor

                _configMgrService.RestartComponent(component)

                ' Re-queries so the label shows the state after the restart.
                btnQueryWCM.PerformClick()

            End If

        Catch ex As Exception
            MessageBox.Show($"An error occurred while restarting the service: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Cursor = Cursors.Default

    End Sub

    Private Sub BtnConfSmsProvConnection_Click(sender As Object, e As EventArgs) Handles BtnConfSmsProvConnection.Click
        Dim frmProviderConnection = _subFormFactory.Create(Of FrmSccmConnectionOptions)()
        frmProviderConnection.ShowDialog()

        ValidateUserInput()
    End Sub

    Private Sub btnRunWsusModificationWizard_Click(sender As Object, e As EventArgs) Handles btnRunWsusModificationWizard.Click
        Try
            ' The typed credentials are passed as they stand, even when the fields are disabled.
            Dim frmRevoke As New FrmUpdatesModificationWizard(txtBxSqlLogin.Text, txtBxSqlPassword.Text, _enabledProducts, EnableResign, TimestampServerUrl, _eventAggregator, _wsusService)
            frmRevoke.ShowDialog()

        Catch exNoWsus As WsusInvalidServerException
            MessageBox.Show(String.Format("WSUS not detected on this computer. {0}", exNoWsus.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Catch ex As Exception
            AlroRex.Helpers.ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Sub BtnShowUnreferencedFolders_Click(sender As Object, e As EventArgs) Handles BtnShowUnreferencedFolders.Click
        Try
            Dim frmUnrefFolders As New FrmUnreferencedFolders(_wsusService)
            frmUnrefFolders.ShowDialog()
        Catch exNoWsus As WsusInvalidServerException
            MessageBox.Show(String.Format("WSUS not detected on this computer. {0}", exNoWsus.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            AlroRex.Helpers.ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Try to connect to the SQL server with the user credentials.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnTestSqlCredentials_Click(sender As Object, e As EventArgs) Handles btnTestSqlCredentials.Click
        ' The test uses the database server and name taken from the WSUS configuration.
        Dim sqlClient = New SqlHelper(_wsusConfiguration.DatabaseServerName, _wsusConfiguration.DatabaseName)

        Dim connected As Boolean = sqlClient.Connect(txtBxSqlLogin.Text, txtBxSqlPassword.Text)
        If connected Then
            MessageBox.Show(My.Resources.Info_SqlConnectionSuccess, "SQL CONNECTION", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show(My.Resources.Info_SqlConnectionFailed, "SQL CONNECTION", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        ValidateUserInput()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    '''  Check to see if the value is able to change or not. If the IClient is used with the SQL server the settings would be able to change.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub chkBxShowUpdates_CheckedChanged(sender As Object, e As EventArgs) Handles chkBxShowUpdates.CheckedChanged
        ' The SYSTEM account choice only matters when WSUS uses an external SQL server and updates
        ' are shown in the console.
        chkBxUseSystemAccount.Enabled = UseExternalSql AndAlso chkBxShowUpdates.Checked

        'Enable/disable group based on if we have a ConfigMgr connection that supports component management
        GrpBxAdvComponentMgmt.Enabled = Not chkBxShowUpdates.Checked AndAlso _configMgrService IsNot Nothing

        'Enable/dissable ConfigMgr Product Management
        GrpBxAdvConfigMgrProductMgmt.Enabled = chkBxShowUpdates.Checked OrElse _configMgrService IsNot Nothing

        ' Column 1 shows ConfigMgr selection and column 2 WSUS selection; only the one matching
        ' the current mode is visible.
        dgvProductSelection.Columns(1).Visible = Not chkBxShowUpdates.Checked
        dgvProductSelection.Columns(2).Visible = chkBxShowUpdates.Checked

        ValidateUserInput()
    End Sub

    ''' <summary>
    '''  Check to see if the user will connect with the SYSTEM user account or not.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub chkBxUseSystemAccount_CheckedChanged(sender As Object, e As EventArgs) Handles chkBxUseSystemAccount.CheckedChanged
        ' The Enabled check stops re-entry: the box is disabled before the SYSTEM test, so
        ' unticking it after a failed test returns here at once instead of running the test again.
        ' _initializing stays True until the product list has loaded, so values set during
        ' construction never start a test.
        If _initializing OrElse Not chkBxUseSystemAccount.Enabled Then Return

        If chkBxUseSystemAccount.Checked Then
            ' Disabled while the test runs so no second change can start another test.
            chkBxUseSystemAccount.Enabled = False
            Cursor = Cursors.WaitCursor

            If CanConnecToSqlAsSystem() Then
                MessageBox.Show(My.Resources.Info_ConnectAsSystemSuccess, "Connect as SYSTEM", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(My.Resources.Err_ConnectAsSystemFailed, "Connect as SYSTEM", MessageBoxButtons.OK, MessageBoxIcon.Error)
                chkBxUseSystemAccount.Checked = False
            End If

            Cursor = Cursors.Default
        End If

        LblSqlLogin.Enabled = Not chkBxUseSystemAccount.Checked
        txtBxSqlLogin.Enabled = Not chkBxUseSystemAccount.Checked
        LblSqlPassword.Enabled = Not chkBxUseSystemAccount.Checked
        txtBxSqlPassword.Enabled = Not chkBxUseSystemAccount.Checked
        btnTestSqlCredentials.Enabled = Not chkBxUseSystemAccount.Checked

        ' Re-enabled on every path that gets past the guard, including after a failed test.
        chkBxUseSystemAccount.Enabled = True

        ValidateUserInput()
    End Sub

    Private Sub ChkBxAutomaticCleanupUpdateFolder_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxAutomaticCleanupUpdateFolder.CheckedChanged
        ' The dependent option is unticked as well as disabled, so a hidden True is never saved
        ' once cleanup is off.
        ChkBxDeleteOnlyVELVERENUpdates.Enabled = ChkBxAutomaticCleanupUpdateFolder.Checked
        If Not ChkBxAutomaticCleanupUpdateFolder.Checked Then
            ChkBxDeleteOnlyVELVERENUpdates.Checked = False
        End If

    End Sub

    ''' <summary>
    ''' If changes is made to the SQL credenitials, it should unable the text box fields. Must be tested before proceding further. 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub SqlCredentials_Changed(sender As Object, e As EventArgs) Handles txtBxSqlLogin.TextChanged, txtBxSqlPassword.TextChanged
        btnTestSqlCredentials.Enabled = UseExternalSql AndAlso chkBxShowUpdates.Checked
        ValidateUserInput()
    End Sub

    ''' <summary>
    ''' UseExternalSql is set only at the end of the constructor, after the checkbox events have
    ''' run, so the SYSTEM account checkbox, column visibility and validation are applied again here.
    ''' </summary>
    Private Async Sub FrmWsusOptions_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        chkBxUseSystemAccount.Enabled = UseExternalSql AndAlso chkBxShowUpdates.Checked
        dgvProductSelection.Columns(1).Visible = Not chkBxShowUpdates.Checked
        dgvProductSelection.Columns(2).Visible = chkBxShowUpdates.Checked
        ValidateUserInput()

        Await PopulateProductListing()

        _initializing = False
    End Sub

    Private Async Function PopulateProductListing() As Task

        ' Clearing first lets Refresh rebuild the grid without repeating rows.
        dgvProductSelection.Rows.Clear()

        'Gather all products in 
        Dim smsProducts As New List(Of ConfigMgr.SmsUpdateCategoryInstance)
        ' ConfigMgr categories are loaded first so the WSUS pass below can merge into their rows
        ' rather than add duplicates.
        If _configMgrService IsNot Nothing AndAlso _configMgrService.IsConfigured Then
            Try
                _configMgrService.EnsureConnection()

                ' Only categories under "RallaTix" are listed.
                smsProducts = Await _configMgrService.GetUpdateCategoriesAsync("RallaTix")
                For Each product As ConfigMgr.SmsUpdateCategoryInstance In smsProducts
                    dgvProductSelection.Rows.Add(product.LocalizedCategoryInstanceName, product.IsSubscribed, False, product.CategoryInstance_UniqueID, String.Empty)
                Next
            Catch ex As Exception
                Logger.WriteException("while attempting to connect to ConfigMgr", ex, Logger.Severity.Errors, "", False)
                Logger.Write("No ConfigMgr connection available, skipping query of SUP for RallaTix Product.", Logger.Severity.Information)
            End Try
        Else
            Logger.Write("No ConfigMgr connection available, skipping query of SUP for RallaTix Product.", Logger.Severity.Information)
        End If


        If _wsusService IsNot Nothing Then
            'Get list of all wsus products
            ' As with ConfigMgr above, a WSUS that can't be read is logged and leaves its products out.
            Dim installedProducts As New List(Of UpdateCategoryDto)
            Try
                installedProducts = Await _wsusService.GetWsusProducts("RallaTix")
            Catch ex As Exception
                Logger.WriteException("while attempting to connect to WSUS", ex, Logger.Severity.Errors, "", False)
            End Try
            For Each product As UpdateCategoryDto In installedProducts
                ' A ConfigMgr row matches a WSUS product when its ConfigMgrId ends with the WSUS
                ' Id, ignoring case. WSUS-only rows carry an empty ConfigMgrId, so they never
                ' match a later product.
                Dim existingProduct = dgvProductSelection.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(r) r.Cells("ConfigMgrId").Value.ToString().EndsWith(product.Id.ToString(), StringComparison.OrdinalIgnoreCase))
                If existingProduct IsNot Nothing Then
                    existingProduct.Cells("WSUS").Value = product.IsEnabled
                    existingProduct.Cells("WsusId").Value = product.Id.ToString()
                Else
                    dgvProductSelection.Rows.Add(product.Title, False, product.IsEnabled, String.Empty, product.Id.ToString)
                End If
            Next
        End If

    End Function


    Private Async Sub dgvProductSelection_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvProductSelection.CellMouseClick
        ' Only columns 1 (ConfigMgr) and 2 (WSUS) hold checkboxes; a header click has RowIndex -1.
        If (e.ColumnIndex <> 1 AndAlso e.ColumnIndex <> 2) OrElse e.RowIndex < 0 Then
            Return
        End If

        Cursor.Current = Cursors.WaitCursor

        Dim productType As String = String.Empty
        If e.ColumnIndex = 1 Then
            productType = "ConfigMgr"
        ElseIf e.ColumnIndex = 2 Then
            productType = "WSUS"
        End If

        ' The grid is read-only, so clicking a check cell does not toggle it; the handler flips
        ' the value itself and then reads it back as the wanted state.
        Dim productRow As DataGridViewRow = dgvProductSelection.Rows(e.RowIndex)

        'Set our edits to show actions
        productRow.Cells(productType).Value = Not Convert.ToBoolean(productRow.Cells(productType).EditedFormattedValue)

        Try
            Dim shouldEnableProduct As Boolean = Convert.ToBoolean(productRow.Cells(productType).EditedFormattedValue)
            If e.ColumnIndex = 1 Then
                Dim productKeyId = Uri.EscapeUriString(productRow.Cells($"{productType}Id").Value.ToString())
                _configMgrService.SetProductState(productKeyId, shouldEnableProduct)
            ElseIf e.ColumnIndex = 2 Then
                If shouldEnableProduct Then
                    ' Guid.Parse throws on an empty WsusId, which the catch below treats like any
                    ' other failure.
                    Await _wsusService.EnableCategory(Guid.Parse(productRow.Cells($"{productType}Id").Value.ToString()))
                Else
                    Await _wsusService.DisableCategory(Guid.Parse(productRow.Cells($"{productType}Id").Value.ToString()))
                End If
            End If

        Catch ex As Exception
            ' The cell already holds the flipped value, so the message names the action that was
            ' tried.
            Dim errorMessage As String = $"while attempting to {If(Convert.ToBoolean(productRow.Cells(productType).EditedFormattedValue), "enable", "disable")} RallaTix update category in {If(e.ColumnIndex = 1, "ConfigMgr", "WSUS")}."
            Dim url As String = "https://docs.vendor.example/installation-guides/configmgr/updates"
            Logger.WriteException(errorMessage, ex, Logger.Severity.Errors, url, False)

            ' Passing the link as the help path adds a Help button to the message box.
            MessageBox.Show($"An error occurred while {errorMessage}", "Product State Change", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), url)
            ' On failure the cell is flipped back, so the grid keeps showing the state the server
            ' still has.
            productRow.Cells(productType).Value = Not Convert.ToBoolean(productRow.Cells(productType).EditedFormattedValue)
        End Try
        Cursor.Current = Cursors.Default

    End Sub

    Private Async Sub btnRefreshProducts_Click(sender As Object, e As EventArgs) Handles btnRefreshProducts.Click
        Await PopulateProductListing()
    End Sub

End Class
End Namespace
