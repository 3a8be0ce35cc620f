' Lets the user edit, test and save the settings for connecting to the SMS provider, and import a
' security role from an XML file embedded in the assembly. The constructor loads stored core
' settings into the controls through the public properties. Each edit sets HasChanges and re-runs
' ValidateData, which enables or disables the buttons. OK and Apply write the controls back to the
' settings service and publish CoreSettingsImportedEvent, while Cancel reloads the stored values.
' The connection test uses the typed credentials directly when impersonation is checked. Otherwise
' it first saves pending edits and then asks the injected service to connect.
Imports System.Reflection
Imports System.IO
Imports AlroRex
Imports AlroRex.Display
Imports AlroRex.Enums
Imports AlroRex.Models
Imports AlroRex.Repositories
Imports AlroRex.Events
Imports AlroRex.Settings
Imports VellaRix
Imports AlroRex.Net
Imports AlroRex.Services.Interfaces

Namespace ObmeRen
Public Class FrmSccmConnectionOptions
    Private ReadOnly _eventAggregator As IEventAggregator
    Private ReadOnly _coreSettingsService As ICoreSettingsService
    ''' <summary>
    ''' Used only by the connection test without impersonation, through TestSccmConnectionAsSystem.
    ''' </summary>
    Private ReadOnly _configMgrService As IConfigMgrService
    ''' <summary>
    ''' Used for the connection test with the typed credentials and for the role import.
    ''' </summary>
    Private ReadOnly _configMgrSmsProviderHelper As SmsProviderConfigMgrRepository
    Public Sub New(eventAggregator As IEventAggregator, coreSettingsService As ICoreSettingsService, configMgrClient As IConfigMgrService, _
                configMgrSmsProviderHelper As SmsProviderConfigMgrRepository)
        InitializeComponent()
        Me._eventAggregator = eventAggregator
        Me._coreSettingsService = coreSettingsService
        Me._configMgrService = configMgrClient
        Me._configMgrSmsProviderHelper = configMgrSmsProviderHelper
        Dim _coreSettings As CoreSettings = Me._coreSettingsService.GetCoreSettings
        ' Each property setter writes its control, which fires that control's change handler, so
        ' HasChanges can become True during loading.
        Me.SmsProviderName = _coreSettings.SmsProviderName
        Me.UseImpersonalisation = _coreSettings.SmsImpersonation
        Me.SmsLogin = _coreSettings.SmsLogin
        Me.SmsPassword = _coreSettings.SmsPassword
        ' Runs last so that the HasChanges value left by loading is cleared, which also disables
        ' Apply.
        Me.HasChanges = False
    End Sub

#Region "Properties"
    Private _hasChanges As Boolean = False
    Public Property HasChanges As Boolean
        Get
            Return _hasChanges
        End Get
        Set(ByVal value As Boolean)
            ' Apply is enabled only when the flag actually flips. Because the edit handlers call
            ' ValidateData right afterwards, validity has the final say over Apply.
            If (_hasChanges <> value) Then
                _hasChanges = value
                BtnApply.Enabled = value
            End If
        End Set
    End Property

    Private _smsProviderName As String = String.Empty
    ''' <summary>
    ''' Each backing field is written only by its setter. CommitChanges and the tests read the
    ''' controls instead, so these fields hold the values loaded at construction.
    ''' </summary>
    Public Property SmsProviderName As String
        Get
            Return _smsProviderName
        End Get
        Set(value As String)
            _smsProviderName = value
            txtBxSmsProviderName.Text = value
        End Set
    End Property

    Private _useImpersonalisation As Boolean = False
    Public Property UseImpersonalisation As Boolean
        Get
            Return _useImpersonalisation
        End Get
        Set(value As Boolean)
            _useImpersonalisation = value
            chkBxSmsImpersonalisation.Checked = value
        End Set
    End Property

    Private _login As String = String.Empty
    Public Property SmsLogin As String
        Get
            Return _login
        End Get
        Set(value As String)
            _login = value
            txtBxSmsLogin.Text = value
        End Set
    End Property

    Private _password As String = String.Empty
    Public Property SmsPassword As String
        Get
            Return _password
        End Get
        Set(value As String)
            _password = value
            txtBxSmsPassword.Text = value
        End Set
    End Property

#End Region


#Region "SMS Connection"
    ''' <summary>
    ''' Returns False instead of throwing, so a failure here never reaches the catch blocks in
    ''' btnTestConnection_Click.
    ''' </summary>
    Private Function TestSccmConnectionAsSystem() As Boolean
        ' Pending edits are saved before the service's connection check runs.
        SaveIfNeeded()
        Try
            _configMgrService.EnsureConnection()
            Return True
        Catch ex As Exception
            Logger.WriteException("while testing connection to ConfigMgr as SYSTEM", ex, Logger.Severity.Errors, "", False)
        End Try
        Return False
    End Function
#End Region

#Region "User Interface Updates"
    ''' <summary>
    ''' Commits only when there are edits. Listeners are then notified through the event aggregator,
    ''' so pressing OK or Apply with nothing changed publishes nothing.
    ''' </summary>
    Private Sub SaveIfNeeded()
        If HasChanges Then
            CommitChanges()
            _eventAggregator.Publish(Of CoreSettingsImportedEvent)(New CoreSettingsImportedEvent())
        End If
    End Sub

    Private Sub ValidateData()
        ' Impersonation is allowed only for a remote host. The checkbox is disabled further down
        ' when the name resolves to this machine.
        Dim isLocalMachine As Boolean = NetUtil.HostnameIsLocalMachine(txtBxSmsProviderName.Text)
        ' Valid means a non-blank provider name plus one of two cases: impersonation is off, or
        ' the host is remote and login and password are both non-empty. For example, "srv01" with
        ' impersonation checked, login "x" and an empty password is invalid.
        Dim isValid As Boolean = Not String.IsNullOrWhiteSpace(txtBxSmsProviderName.Text) AndAlso
                                 (Not chkBxSmsImpersonalisation.Checked OrElse (Not isLocalMachine AndAlso Not String.IsNullOrEmpty(txtBxSmsLogin.Text) AndAlso
                                                                                Not String.IsNullOrEmpty(txtBxSmsPassword.Text)))

        ' With everything blank and impersonation off, OK and Apply stay enabled so the stored
        ' provider can be cleared. Test stays disabled because isValid is False for an empty name.
        Dim clearSMSProvider As Boolean = String.IsNullOrWhiteSpace(txtBxSmsProviderName.Text) AndAlso Not chkBxSmsImpersonalisation.Checked AndAlso
                                          String.IsNullOrWhiteSpace(txtBxSmsLogin.Text) AndAlso String.IsNullOrWhiteSpace(txtBxSmsPassword.Text)

        chkBxSmsImpersonalisation.Enabled = Not isLocalMachine
        BtnOk.Enabled = If(clearSMSProvider, True, isValid)
        BtnApply.Enabled = If(clearSMSProvider, True, isValid)
        btnTestConnection.Enabled = isValid
    End Sub

    Private Sub CommitChanges()
        ' Starts from the stored settings so that fields this form does not edit are kept.
        Dim _coreSettings As CoreSettings = Me._coreSettingsService.GetCoreSettings
        _coreSettings.SmsProviderName = txtBxSmsProviderName.Text
        _coreSettings.SmsImpersonation = chkBxSmsImpersonalisation.Checked
        ' The credentials are kept only while impersonation is on. Otherwise they are stored as
        ' empty strings.
        If chkBxSmsImpersonalisation.Checked Then
            _coreSettings.SmsLogin = txtBxSmsLogin.Text
            _coreSettings.SmsPassword = txtBxSmsPassword.Text
        Else
            _coreSettings.SmsLogin = String.Empty
            _coreSettings.SmsPassword = String.Empty
        End If
        Me._coreSettingsService.SaveCoreSettings(_coreSettings)
        HasChanges = False
    End Sub

    ''' <summary>
    ''' Writes the controls directly rather than through the properties. Their change handlers set
    ''' HasChanges to True, so it is reset at the end.
    ''' </summary>
    Private Sub CancelChanges()
        Dim _coreSettings As CoreSettings = Me._coreSettingsService.GetCoreSettings
        txtBxSmsProviderName.Text = _coreSettings.SmsProviderName
        txtBxSmsLogin.Text = _coreSettings.SmsLogin
        txtBxSmsPassword.Text = _coreSettings.SmsPassword
        chkBxSmsImpersonalisation.Checked = _coreSettings.SmsImpersonation
        HasChanges = False
    End Sub
#End Region

    Private Sub txtBxSmsProviderName_TextChanged(sender As Object, e As EventArgs) Handles txtBxSmsProviderName.TextChanged
        HasChanges = True
        ValidateData()
    End Sub

    Private Sub txtBxSmsLogin_TextChanged(sender As Object, e As EventArgs) Handles txtBxSmsLogin.TextChanged
        HasChanges = True
        ValidateData()
    End Sub

    Private Sub txtBxSmsPassword_TextChanged(sender As Object, e As EventArgs) Handles txtBxSmsPassword.TextChanged
        HasChanges = True
        ValidateData()
    End Sub

    ''' <summary>
    ''' The login and password boxes are editable only while impersonation is checked.
    ''' </summary>
    Private Sub chkBxSmsImpersonalisation_CheckedChanged(sender As Object, e As EventArgs) Handles chkBxSmsImpersonalisation.CheckedChanged
        HasChanges = True
        txtBxSmsLogin.Enabled = chkBxSmsImpersonalisation.Checked
        txtBxSmsPassword.Enabled = chkBxSmsImpersonalisation.Checked
        ValidateData()
    End Sub

    Private Sub pctBxSMSProviderConnectionAccount_Click(sender As Object, e As EventArgs)
        Dim strLink As String = "https://docs.example/permissions-required-in-sccm-for-base-installation-packages"
        FrmSettings.StartNewProcess(strLink)
    End Sub

    Private Sub pctBxSMSProvider_Click(sender As Object, e As EventArgs)
        MessageBox.Show(My.Resources.PctBxSmsProvider, "SMS Provider Details", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub link_SMSConnectionMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_SMSConnectionMoreInfo.LinkClicked
        Dim strLink As String = "https://docs.example/smsprovider-connection-and-source-folder-options"
        FrmSettings.StartNewProcess(strLink)
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Dim strLink As String = "https://docs.example/ui-doc-sms-provider-permissions"
        FrmSettings.StartNewProcess(strLink)
    End Sub

    ''' <summary>
    ''' The cursor is reset on every branch and in both catch blocks, because errors leave this
    ''' method early.
    ''' </summary>
    Private Sub btnTestConnection_Click(sender As Object, e As EventArgs) Handles btnTestConnection.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            If chkBxSmsImpersonalisation.Checked Then
                ' Tests the typed values without saving them. A failure surfaces as an exception.
                ' An UnauthorizedAccessException gets the authentication message and any other
                ' exception gets the general failure message.
                Me._configMgrSmsProviderHelper.EnsureConnection(txtBxSmsProviderName.Text, txtBxSmsLogin.Text, txtBxSmsPassword.Text)
                Me.Cursor = Cursors.Default
                ' ValidateData only checks that the login is non-empty. A login of spaces
                ' therefore passes validation and reaches this branch without a name in the
                ' message.
                If String.IsNullOrWhiteSpace(txtBxSmsLogin.Text) Then
                    MessageBox.Show(My.Resources.Info_SmsConnectionSuccess, "Successfully Connected", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(String.Format("{0} as {1}", My.Resources.Info_SmsConnectionSuccess, txtBxSmsLogin.Text), "Successfully Connected", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                If TestSccmConnectionAsSystem() Then
                    Me.Cursor = Cursors.Default
                    MessageBox.Show(My.Resources.Info_SuccessfullyConnectedToSccmAsSystem, "Successfully Connected", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    Me.Cursor = Cursors.Default
                    MessageBox.Show(My.Resources.Info_UnsuccessfullyConnectedToSccmAsSystem, "Connection Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        Catch ex As UnauthorizedAccessException
            Me.Cursor = Cursors.Default
            MessageBox.Show(String.Format("{0} {1}", My.Resources.Err_SmsConnectionAuthFailed, ex.Message), "Connection Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MessageBox.Show(String.Format("{0} {1}", My.Resources.Err_SmsConnectionFailed, ex.Message), "Connection Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        SaveIfNeeded()
        ' Saving happens before DialogResult is set, because setting DialogResult closes a modal
        ' form.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' The controls are reverted first, so the form shows the stored values if it is opened
        ' again.
        CancelChanges()
        DialogResult = DialogResult.Cancel
    End Sub

    Private Sub BtnApply_Click(sender As Object, e As EventArgs) Handles BtnApply.Click
        SaveIfNeeded()
    End Sub

    Private Sub BtnImportRole_Click(sender As Object, e As EventArgs) Handles BtnImportRole.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            ' A result of 0 means the import succeeded. The starting value of -1 is kept when no
            ' import runs.
            Dim result As Integer = -1
            Dim xmlConfigString As String = String.Empty
            Dim adminRoleName As String = String.Empty
            Dim executingAssembly As Assembly = Assembly.GetExecutingAssembly()
            Dim resources As String() = executingAssembly.GetManifestResourceNames()
            ' Single throws when no resource name, or more than one, ends with the role file
            ' suffix. The general catch below reports that as a role import error.
            Dim roleResource As String = resources.Single(Function(str) str.EndsWith("RallaTix-SMS Role.xml"))
            Using stream As Stream = executingAssembly.GetManifestResourceStream(roleResource)
                Using reader As StreamReader = New StreamReader(stream)
                    xmlConfigString = reader.ReadToEnd()
                    adminRoleName = AlroRex.ConfigMgr.ConfigMgrSmsProviderHelper.GetAdminRoleNameFromXML(xmlConfigString)
                    If Not String.IsNullOrWhiteSpace(adminRoleName) Then
                        ' If the role already exists, the user must confirm before it is imported
                        ' with the overwrite flag set to True. Answering No resets the cursor and
                        ' leaves without any further message.
                        If Me._configMgrSmsProviderHelper.TestAdminRoleExists(adminRoleName) Then
                            If MessageBox.Show(String.Format("Security Role '{0}' {1}", adminRoleName, My.Resources.Err_RoleExists), "Role Exists", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                                result = Me._configMgrSmsProviderHelper.ImportAdminRole(xmlConfigString, True)
                            Else
                                Me.Cursor = Cursors.Default
                                Exit Sub
                            End If
                        Else
                            result = Me._configMgrSmsProviderHelper.ImportAdminRole(xmlConfigString, False)
                        End If
                    Else
                        ' If no role name can be parsed, result stays -1, so the import-error
                        ' message below is shown after this one.
                        MessageBox.Show(String.Format("{0}", My.Resources.Err_ExtractingRoleName), "Role Name Parse Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End Using
            End Using
            Me.Cursor = Cursors.Default
            If result = 0 Then
                MessageBox.Show(String.Format("Security Role '{0}' {1}", adminRoleName, My.Resources.Info_RoleImported), "Role Imported", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(String.Format("{0}", My.Resources.Err_RoleImport), "Role Import Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As UnauthorizedAccessException
            Me.Cursor = Cursors.Default
            MessageBox.Show(String.Format("{0} {1}", My.Resources.Err_SmsConnectionAuthFailed, ex.Message), "Connection Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MessageBox.Show(String.Format("{0} {1}", My.Resources.Err_RoleImport, ex.Message), "Role Import Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
End Namespace
