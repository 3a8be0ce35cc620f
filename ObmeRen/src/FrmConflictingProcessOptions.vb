' Implements a dialog for editing how a blocking-process policy reacts when conflicting processes
' are running. The two constructors copy the tenant and then call InitializeUI. InitializeUI sets
' per-product timeout limits and tooltips, stores any process lists, and hands off to
' InitializeForm to load the current policy into the controls. UpdateUI and the CheckedChanged
' handlers keep the enabled states consistent as the user changes options. Callers read
' PolicySettings, the customized process lists, the logo path, the organization name,
' LocalizedStrings and Tenant once the dialog returns OK. PolicySettings is rebuilt from the
' controls on every read.
Imports CylaTra
Imports TordeNia
Imports TordeNia.Intune
Imports TordeNia.Localization
Imports PelbeFen
Imports PelbeFen.Enums
Imports evlaDex.Shared.Enums.ScriptRunnerEnums
Imports Enums = evlaDex.Shared.Enums.ScriptRunnerEnums
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.IO

Namespace ObmeRen
Public Class FrmConflictingProcessOptions
    ''' <summary>
    ''' The highlight colour marks the process-list button when the selected policy has no usable
    ''' list; the normal colour restores it.
    ''' </summary>
    Private ReadOnly _highlightingColor As Color = Color.LightYellow, _buttonNormalColor As Color = Color.Transparent
    ''' <summary>
    ''' The three maximum notification timeouts are in seconds; InitializeUI divides them by 60 to
    ''' get the minute limits. For example, 42300 / 60 gives 705 minutes.
    ''' </summary>
    Private Const _configMgrMaxNotificationTimeout As Integer = 42300
    Private Const _intuneMaxNotificationTimeout As Integer = 85500
    Private Const _wsusMaxNotifcationTimeout As Integer = 300
    ''' <summary>
    ''' When False, the prevent-restart checkbox stays disabled whatever policy is selected (see
    ''' UpdateUI).
    ''' </summary>
    Private _allowProcessBlock As Boolean
    ''' <summary>
    ''' The default lists are held alongside the customized ones so the process-list dialog can show
    ''' both and UpdateUI can test whether either is usable.
    ''' </summary>
    Private _defaultKillProcessList As String
    Private _defaultSkipProcessList As String

    ''' <summary>
    ''' Passes Nothing for all four process lists, so InitializeUI leaves process-list customization
    ''' off for forms built with this overload.
    ''' </summary>
    Public Sub New(currentPolicy As BlockingProcessManagementPolicy, companyLogoPath As String, organizationName As String,
                   tenant As Tenant, isMultitenant As Boolean, productType As ProductType, allowProcessBlock As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _Tenant = tenant?.Clone()
        ' Tenant must be assigned before InitializeUI runs, because the Intune branch reads Tenant
        ' to decide whether the tenant-settings button is visible.
        _allowProcessBlock = allowProcessBlock
        InitializeUI(currentPolicy, companyLogoPath, organizationName, isMultitenant, Nothing, Nothing, Nothing, Nothing, productType)
    End Sub

    ''' <summary>
    ''' When all four process lists are non-Nothing, this overload turns on process-list
    ''' customization. Empty strings still count as supplied.
    ''' </summary>
    Public Sub New(currentPolicy As BlockingProcessManagementPolicy, companyLogoPath As String, organizationName As String, customizedKillProcessList As String,
                   defaultKillProcessList As String, customizedSkipProcessList As String, defaultSkipProcessList As String,
                   tenant As Tenant, isMultitenant As Boolean, productType As ProductType, allowProcessBlock As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _Tenant = tenant?.Clone()
        _allowProcessBlock = allowProcessBlock
        InitializeUI(currentPolicy, companyLogoPath, organizationName, isMultitenant, customizedKillProcessList,
                     defaultKillProcessList, customizedSkipProcessList, defaultSkipProcessList, productType)
    End Sub
    Public Property CompanyLogoPath As String
    Public Property CustomizedKillProcessList As String
    Public Property CustomizedSkipProcessList As String
    ''' <summary>
    ''' Set only by InitializeUI; UpdateUI uses it to gate the process-list button and the OK-button
    ''' check.
    ''' </summary>
    Private Property EnableProcessListCustomization As Boolean = False
    ''' <summary>
    ''' Starts empty. It is filled from a file the first time the default settings button needs it.
    ''' </summary>
    Public ReadOnly Property LocalizedStrings As LocalizedNotificationSettingsCollection = New LocalizedNotificationSettingsCollection
    ''' <summary>
    ''' Holds localized strings per tenant. It is loaded lazily from the tenant's own file, kept
    ''' separately from the global LocalizedStrings, and not exposed publicly.
    ''' </summary>
    Private ReadOnly _tenantLocalizedStrings As LocalizedNotificationSettingsCollection = New LocalizedNotificationSettingsCollection
    Public Property OrganizationName As String
    Private ReadOnly Property Policy As BlockingProcessMgmtPolicy
        Get
            ' Select Case True returns the policy of the first checked radio button in this order.
            ' If none is checked, it falls back to None.
            Select Case True
                Case RdBtnNone.Checked
                    Return BlockingProcessMgmtPolicy.None
                Case RdBtnKillProcesses.Checked
                    Return BlockingProcessMgmtPolicy.Kill
                Case RdBtnSkipInstallation.Checked
                    Return BlockingProcessMgmtPolicy.Skip
                Case RdBtnNotifyUser.Checked
                    Return BlockingProcessMgmtPolicy.Notify
                Case Else
                    Return BlockingProcessMgmtPolicy.None
            End Select
        End Get
    End Property
    Public ReadOnly Property PolicySettings As BlockingProcessManagementPolicy
        Get
            ' The defer mode is Indefinitely or count when those buttons are checked, and deadline
            ' otherwise. DefaultAction is cast straight from the combo index, so the combo's item
            ' order must match the enum order.
            Dim deferPolicy = New TordeNia.DeferPolicy() With {
                .Policy = If(RdBtnDeferInstallationIndefinitely.Checked, Enums.DeferPolicy.Indefinitely,
                    If(RdBtnDeferInstallationUpTo.Checked, Enums.DeferPolicy.count, Enums.DeferPolicy.deadline)),
                .DefaultAction = CType(CmbBxDefaultAction.SelectedIndex, DeferPolicyDefaultAction),
                .Deadline = Convert.ToInt32(NupDeferUntil.Value),
                .DeferCount = Convert.ToInt32(NupDeferXTimes.Value)
            }
            ' TimeOut is read from the numeric box even when the max-runtime option is chosen;
            ' TimeOutUseMaxRuntime records which option applies. FocusAssistPolicy is cast from
            ' the combo index in the same way as DefaultAction.
            Dim notifyPolicy = New TordeNia.NotificationPolicy With {
                    .TimeOut = Convert.ToInt32(NupNotificationTimeOut.Value),
                    .TimeOutUseMaxRuntime = RdBtnTimeoutUseMaxRuntime.Checked,
                    .Policy = If(RdBtnAllowUserToDeferInstallation.Checked, Enums.NotificationPolicy.allowDefer, Enums.NotificationPolicy.AutoClose),
                    .FocusAssistPolicy = CType(CmbBxFocusAssistPolicy.SelectedIndex, FocusAssistPolicy),
                    .DeferPolicy = deferPolicy
                }
            ' Notification and defer settings are filled in whatever policy is selected, so a Kill
            ' or Skip policy still carries whatever the notification controls currently hold.
            Return New BlockingProcessManagementPolicy() With {
                .Policy = Policy,
                .NotificationPolicy = notifyPolicy,
                .PreventConflictingProcessRestart = ChkBxPreventRestartConflictingProcesses.Checked
            }
        End Get
    End Property

    Public ReadOnly Property Tenant As Tenant
    Private Sub InitializeForm(currentPolicy As BlockingProcessManagementPolicy, productType As ProductType)
        ' Only Kill and Notify restore their extra settings. None and Skip leave the other
        ' controls at their designer values, plus the index-0 combo selections set in
        ' InitializeUI.
        Select Case currentPolicy.Policy
            Case BlockingProcessMgmtPolicy.None
                RdBtnNone.Checked = True
            Case BlockingProcessMgmtPolicy.Kill
                RdBtnKillProcesses.Checked = True
                ChkBxPreventRestartConflictingProcesses.Checked = currentPolicy.PreventConflictingProcessRestart
            Case BlockingProcessMgmtPolicy.Skip
                RdBtnSkipInstallation.Checked = True
            Case BlockingProcessMgmtPolicy.Notify
                RdBtnNotifyUser.Checked = True
                ' With the max-runtime option on the WSUS product, the box is set to 5, which is
                ' the WSUS maximum (300 / 60). The stored TimeOut is ignored in that case.
                If productType = ProductType.WSUS And currentPolicy.NotificationPolicy.TimeOutUseMaxRuntime Then
                    ' Assigning Value relies on InitializeUI having set Maximum first; a value
                    ' above Maximum would be rejected by the control.
                    NupNotificationTimeOut.Value = 5
                Else
                    NupNotificationTimeOut.Value = currentPolicy.NotificationPolicy.TimeOut
                End If
                NupNotificationTimeOut.Enabled = Not RdBtnTimeoutUseMaxRuntime.Checked
                RdBtnTimeoutUseMaxRuntime.Checked = currentPolicy.NotificationPolicy.TimeOutUseMaxRuntime
                RdBtnAllowUserToDeferInstallation.Checked = If(currentPolicy.NotificationPolicy.Policy = Enums.NotificationPolicy.allowDefer, True, False)
                RdBtnDoNotAllowDeferInstallation.Checked = If(currentPolicy.NotificationPolicy.Policy = Enums.NotificationPolicy.AutoClose, True, False)
                ' The combo indexes are set from the enum's integer value, which works only while
                ' the items are ordered like the enum.
                CmbBxFocusAssistPolicy.SelectedIndex = CInt(currentPolicy.NotificationPolicy.FocusAssistPolicy)
                RdBtnDeferInstallationIndefinitely.Checked = If(currentPolicy.NotificationPolicy.DeferPolicy.Policy = Enums.DeferPolicy.Indefinitely, True, False)
                RdBtnDeferInstallationUpTo.Checked = If(currentPolicy.NotificationPolicy.DeferPolicy.Policy = Enums.DeferPolicy.count, True, False)
                RdBtnDeferInstallationUntil.Checked = If(currentPolicy.NotificationPolicy.DeferPolicy.Policy = Enums.DeferPolicy.deadline, True, False)
                NupDeferXTimes.Value = currentPolicy.NotificationPolicy.DeferPolicy.DeferCount
                NupDeferUntil.Value = currentPolicy.NotificationPolicy.DeferPolicy.Deadline
                CmbBxDefaultAction.SelectedIndex = currentPolicy.NotificationPolicy.DeferPolicy.DefaultAction
                ChkBxPreventRestartConflictingProcesses.Checked = currentPolicy.PreventConflictingProcessRestart
        End Select
        ' Called explicitly because RdBtnNone has no CheckedChanged handler. This makes sure
        ' enabled states are correct even when no handled radio button changed.
        UpdateUI()
    End Sub

    Private Sub InitializeUI(currentPolicy As BlockingProcessManagementPolicy, companyLogoPath As String, organizationName As String,
                             isMultitenant As Boolean, customizedKillProcessList As String, defaultKillProcessList As String,
                             customizedSkipProcessList As String, defaultSkipProcessList As String,
                             productType As ProductType)
        ' These are defaults only; InitializeForm later overrides them for a Notify policy.
        CmbBxFocusAssistPolicy.SelectedIndex = 0
        CmbBxDefaultAction.SelectedIndex = 0

        ' This step must run before InitializeForm so the timeout Maximum is in place before Value
        ' is assigned. Worked limits: 42300 gives 705 minutes, shown as a 720-minute max runtime;
        ' 85500 gives 1425 and 1440; 300 gives 5 and 15.
        Select Case productType
            Case ProductType.ConfigMgr
                SetToolTipAndTimeouts("Timeouts will have a 15 minute buffer applied" & Environment.NewLine &
                                      Environment.NewLine & $"For ConfigMgr, the Max Run Time is {(_configMgrMaxNotificationTimeout / 60) + 15} minutes " &
                                      $"meaning the notification will have a maximum of a {_configMgrMaxNotificationTimeout / 60} minute UI timeout.",
                                      _configMgrMaxNotificationTimeout / 60,
                                      My.Resources.Info_MaxRuntimeConfigMgrApps,
                                      $"minutes. (Maximum: {_configMgrMaxNotificationTimeout / 60} minutes)",
                                      False)
            ' The tenant-settings button is shown only for a multitenant setup with a tenant. This
            ' is what lets its click handler read Tenant.Id without a null check.
            Case ProductType.Intune, ProductType.IntunePlus
                SetToolTipAndTimeouts("Timeouts will have a 15 minute buffer applied" & Environment.NewLine &
                                      Environment.NewLine & $"For Intune, the Max Run Time is {(_intuneMaxNotificationTimeout / 60) + 15} minutes " &
                                      $"meaning the notification will have a maximum of a {_intuneMaxNotificationTimeout / 60} minute UI timeout." &
                                      Environment.NewLine & Environment.NewLine & "RallaTix Recommends a timeout of 105 Minutes (120 minutes minus a 15 minute buffer)",
                                      _intuneMaxNotificationTimeout / 60,
                                      $"Use RallaTix recommended max runtime of {120 - 15} minutes.",
                                      $"minutes. (Maximum: {_intuneMaxNotificationTimeout / 60} minutes).",
                                      isMultitenant AndAlso Tenant IsNot Nothing)
            Case ProductType.WSUS
                SetToolTipAndTimeouts("Timeouts will have a 10 minute buffer applied" & Environment.NewLine &
                                      Environment.NewLine & $"For WSUS, the Max Run Time is {(_wsusMaxNotifcationTimeout / 60) + 10} minutes " &
                                      $"meaning the notification will have a maximum of a {_wsusMaxNotifcationTimeout / 60} minute UI timeout.",
                                      _wsusMaxNotifcationTimeout / 60,
                                      My.Resources.Info_MaxRuntimeConfigMgrUpdate,
                                      $"minutes. (Maximum: {_wsusMaxNotifcationTimeout / 60} minutes)",
                                      False)
        End Select

        ' All four lists must be non-Nothing; if any one is missing, customization stays off and
        ' the OK button is never gated by list availability.
        If customizedKillProcessList IsNot Nothing AndAlso customizedSkipProcessList IsNot Nothing AndAlso
                defaultKillProcessList IsNot Nothing AndAlso defaultSkipProcessList IsNot Nothing Then
            Me.CustomizedKillProcessList = customizedKillProcessList
            Me.CustomizedSkipProcessList = customizedSkipProcessList
            Me._defaultKillProcessList = defaultKillProcessList
            Me._defaultSkipProcessList = defaultSkipProcessList
            EnableProcessListCustomization = True
        End If

        ' This call must follow the list setup above, because InitializeForm ends in UpdateUI,
        ' which reads EnableProcessListCustomization and the lists.
        InitializeForm(currentPolicy, productType)
        Me.CompanyLogoPath = companyLogoPath
        Me.OrganizationName = organizationName
    End Sub

    ''' <summary>
    ''' The same tooltip text is attached to every control in the timeout group, so hovering over
    ''' any part of it explains the limit.
    ''' </summary>
    Private Sub SetToolTipAndTimeouts(toolTipText As String, maxTimeout As Integer,
                                      maxRuntimeText As String, timeoutLabelText As String,
                                      manageTenantSettingsVisible As Boolean)
        ToolTipNotifyTimeout.SetToolTip(GrpBxNotifyTimeoutConfig, toolTipText)
        ToolTipNotifyTimeout.SetToolTip(RdBtnTimeoutUseMaxRuntime, toolTipText)
        ToolTipNotifyTimeout.SetToolTip(NupNotificationTimeOutLabel, toolTipText)
        ToolTipNotifyTimeout.SetToolTip(NupNotificationTimeOut, toolTipText)
        ToolTipNotifyTimeout.SetToolTip(RdBtnTimeout, toolTipText)

        NupNotificationTimeOut.Maximum = maxTimeout
        RdBtnTimeoutUseMaxRuntime.Text = maxRuntimeText
        NupNotificationTimeOutLabel.Text = timeoutLabelText
        BtnManageTenantSettings.Visible = manageTenantSettingsVisible
    End Sub

    Private Sub UpdateUI()
        ' Disables the timeout box unless Notify and the explicit-timeout option are both
        ' selected.
        NupNotificationTimeOut.Enabled = RdBtnNotifyUser.Checked AndAlso RdBtnTimeout.Checked

        ' Prevent-restart applies only to Kill and Notify, and only when the caller allowed
        ' process blocking.
        ChkBxPreventRestartConflictingProcesses.Enabled = _allowProcessBlock AndAlso (RdBtnNotifyUser.Checked OrElse RdBtnKillProcesses.Checked)

        GrpBxNotificationPolicy.Enabled = RdBtnNotifyUser.Checked
        BtnManageDefaultSettings.Enabled = RdBtnNotifyUser.Checked
        BtnManageTenantSettings.Enabled = RdBtnNotifyUser.Checked
        GrpBxNotifyTimeoutConfig.Enabled = RdBtnNotifyUser.Checked
        ' The process-list button needs customization enabled and any policy other than None.
        BtnManageProcessList.Enabled = EnableProcessListCustomization AndAlso Not RdBtnNone.Checked
        NupDeferXTimes.Enabled = RdBtnNotifyUser.Checked AndAlso RdBtnDeferInstallationUpTo.Checked AndAlso RdBtnAllowUserToDeferInstallation.Checked
        NupDeferUntil.Enabled = RdBtnNotifyUser.Checked AndAlso RdBtnDeferInstallationUntil.Checked AndAlso RdBtnAllowUserToDeferInstallation.Checked

        NupNotificationTimeOut.Enabled = RdBtnTimeout.Checked

        ' Skip is checked against the skip lists, while Kill and Notify are checked against the
        ' kill lists; None leaves processListAvailable True. Example: with Kill selected, a
        ' default kill list of "" and a customized list of "  " both count as blank. The button is
        ' then highlighted, its tooltip turns on, and OK is disabled until a list is entered.
        If EnableProcessListCustomization Then
            Dim processListAvailable As Boolean = True

            If RdBtnSkipInstallation.Checked Then
                processListAvailable =
                    Not String.IsNullOrWhiteSpace(_defaultSkipProcessList) OrElse
                    Not String.IsNullOrWhiteSpace(CustomizedSkipProcessList)
            ElseIf RdBtnKillProcesses.Checked OrElse RdBtnNotifyUser.Checked Then
                processListAvailable =
                    Not String.IsNullOrWhiteSpace(_defaultKillProcessList) OrElse
                    Not String.IsNullOrWhiteSpace(CustomizedKillProcessList)
            End If
            BtnManageProcessList.BackColor = If(processListAvailable, _buttonNormalColor, _highlightingColor)
            ToolTipProcessList.Active = Not processListAvailable
            BtnOk.Enabled = processListAvailable
        End If
    End Sub

    ''' <summary>
    ''' RdBtnNone is not listed. Its changes still reach UpdateUI because checking it unchecks one
    ''' of these buttons, which raises that button's event.
    ''' </summary>
    Private Sub RdBtnPolicy_CheckedChanged(sender As Object, e As EventArgs) Handles RdBtnKillProcesses.CheckedChanged,
            RdBtnSkipInstallation.CheckedChanged, RdBtnNotifyUser.CheckedChanged
        UpdateUI()
    End Sub

    ''' <summary>
    ''' The three defer-mode options follow the allow-defer choice. Their enabled state also depends
    ''' on RdBtnNotifyUser.Enabled, not on whether Notify is checked.
    ''' </summary>
    Private Sub RdBtnAllowUserToDeferInstallation_CheckedChanged(sender As Object, e As EventArgs) Handles RdBtnAllowUserToDeferInstallation.CheckedChanged
        RdBtnDeferInstallationIndefinitely.Enabled = RdBtnAllowUserToDeferInstallation.Checked AndAlso RdBtnNotifyUser.Enabled
        RdBtnDeferInstallationUpTo.Enabled = RdBtnAllowUserToDeferInstallation.Checked AndAlso RdBtnNotifyUser.Enabled
        RdBtnDeferInstallationUntil.Enabled = RdBtnAllowUserToDeferInstallation.Checked AndAlso RdBtnNotifyUser.Enabled
        ' The count and deadline boxes are recomputed here so they follow the allow-defer change
        ' without a full UpdateUI pass.
        NupDeferXTimes.Enabled = RdBtnNotifyUser.Checked AndAlso RdBtnDeferInstallationUpTo.Checked AndAlso RdBtnAllowUserToDeferInstallation.Checked
        NupDeferUntil.Enabled = RdBtnNotifyUser.Checked AndAlso RdBtnDeferInstallationUntil.Checked AndAlso RdBtnAllowUserToDeferInstallation.Checked
    End Sub

    Private Sub RdBtnDeferInstallationUpTo_CheckedChanged(sender As Object, e As EventArgs) Handles RdBtnDeferInstallationUpTo.CheckedChanged
        NupDeferXTimes.Enabled = RdBtnNotifyUser.Checked AndAlso RdBtnDeferInstallationUpTo.Checked AndAlso RdBtnAllowUserToDeferInstallation.Checked
    End Sub

    Private Sub RdBtnDeferInstallationUntil_CheckedChanged(sender As Object, e As EventArgs) Handles RdBtnDeferInstallationUntil.CheckedChanged
        NupDeferUntil.Enabled = RdBtnNotifyUser.Checked AndAlso RdBtnDeferInstallationUntil.Checked AndAlso RdBtnAllowUserToDeferInstallation.Checked
    End Sub
    ''' <summary>
    ''' Both timeout radio buttons share this handler, so switching either way re-evaluates the box.
    ''' </summary>
    Private Sub RdBtnTimeout_CheckedChanged(sender As Object, e As EventArgs) Handles RdBtnTimeoutUseMaxRuntime.CheckedChanged, RdBtnTimeout.CheckedChanged
        NupNotificationTimeOut.Enabled = RdBtnNotifyUser.Checked AndAlso RdBtnTimeout.Checked
    End Sub

    ''' <summary>
    ''' Picks the skip or kill list pair to match the selected policy. If neither applies, both stay
    ''' empty strings.
    ''' </summary>
    Private Sub BtnManageProcessList_Click(sender As Object, e As EventArgs) Handles BtnManageProcessList.Click
        Dim currentProcessList As String = String.Empty,
            defaultProcessList As String = String.Empty

        If RdBtnSkipInstallation.Checked Then
            currentProcessList = CustomizedSkipProcessList
            defaultProcessList = _defaultSkipProcessList
        ElseIf RdBtnKillProcesses.Checked OrElse RdBtnNotifyUser.Checked Then
            currentProcessList = CustomizedKillProcessList
            defaultProcessList = _defaultKillProcessList
        End If

        Using manageProcessList As New FrmManageProcessList(currentProcessList, defaultProcessList)
            ' Only OK writes the result back, and it goes to the list matching the policy that is
            ' checked now. UpdateUI then re-runs the availability check that gates OK.
            If manageProcessList.ShowDialog = DialogResult.OK Then
                If RdBtnSkipInstallation.Checked Then
                    CustomizedSkipProcessList = manageProcessList.CustomizedProcessList
                ElseIf RdBtnKillProcesses.Checked OrElse RdBtnNotifyUser.Checked Then
                    CustomizedKillProcessList = manageProcessList.CustomizedProcessList
                End If
                UpdateUI()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Mirrors the current defer controls so the settings dialog starts from them. Combo index 0
    ''' maps to Snooze, and any other index maps to CloseAndUpdate.
    ''' </summary>
    Private Sub BtnManageDefaultSettings_Click(sender As Object, e As EventArgs) Handles BtnManageDefaultSettings.Click
        Dim defaultPolicy = If(RdBtnDeferInstallationUpTo.Checked, Enums.DeferPolicy.count,
                               If(RdBtnDeferInstallationUntil.Checked, Enums.DeferPolicy.deadline, Enums.DeferPolicy.Indefinitely)),
            count = NupDeferXTimes.Value, deadline = NupDeferUntil.Value,
            defaultAction = If(CmbBxDefaultAction.SelectedIndex = 0, DeferPolicyDefaultAction.Snooze, DeferPolicyDefaultAction.CloseAndUpdate)

        ' Strings load lazily from the GlobalSettings.xml file under the current directory's
        ' localization folder. Loading happens only while the collection is empty, so an empty
        ' load is retried on the next click.
        If LocalizedStrings.Count = 0 Then
            LocalizedStrings.AddRange(New LocalizedNotificationSettingsCollection(
                Path.Combine(CylaTra.FileSystem.GetCurrentDirectory(), "Notification Localizations", "GlobalSettings.xml")))
        End If
        Using globalSettings As New FrmConflictingProcessGlobalSettings(CompanyLogoPath, OrganizationName, LocalizedStrings,
                                                                      defaultPolicy, Convert.ToInt32(count), Convert.ToInt32(deadline), defaultAction)
            If globalSettings.ShowDialog() = DialogResult.OK Then
                Me.CompanyLogoPath = globalSettings.CompanyLogoPath
                Me.OrganizationName = globalSettings.OrganizationName
                ' Clear then AddRange replaces the contents in place rather than swapping the
                ' object, so the ReadOnly property keeps the same collection instance.
                LocalizedStrings.Clear()
                LocalizedStrings.AddRange(globalSettings.SelectedLanguages)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Works like the default-settings handler but is scoped to Tenant. It loads from a file named
    ''' after Tenant.Id and passes Tenant to the dialog.
    ''' </summary>
    Private Sub BtnManageTenantSettings_Click(sender As Object, e As EventArgs) Handles BtnManageTenantSettings.Click
        Dim defaultPolicy = If(RdBtnDeferInstallationUpTo.Checked, Enums.DeferPolicy.count,
                               If(RdBtnDeferInstallationUntil.Checked, Enums.DeferPolicy.deadline, Enums.DeferPolicy.Indefinitely)),
            count = NupDeferXTimes.Value, deadline = NupDeferUntil.Value,
            defaultAction = If(CmbBxDefaultAction.SelectedIndex = 0, DeferPolicyDefaultAction.Snooze, DeferPolicyDefaultAction.CloseAndUpdate)

        If _tenantLocalizedStrings.Count = 0 Then
            _tenantLocalizedStrings.AddRange(New LocalizedNotificationSettingsCollection(
                Path.Combine(CylaTra.FileSystem.GetCurrentDirectory(), "Notification Localizations", $"{Tenant.Id}.xml")))
        End If
        Using globalSettings As New FrmConflictingProcessGlobalSettings(CompanyLogoPath, OrganizationName, _tenantLocalizedStrings,
                                                                      defaultPolicy, Convert.ToInt32(count), Convert.ToInt32(deadline), defaultAction, Tenant)
            ' On OK, only four fields are copied from the dialog's tenant into this form's Tenant.
            ' Any other dialog changes are not taken.
            If globalSettings.ShowDialog() = DialogResult.OK Then
                Tenant.CompanyLogoPath = globalSettings.Tenant.CompanyLogoPath
                Tenant.OrganizationName = globalSettings.Tenant.OrganizationName
                Tenant.OverrideCompanyLogoPath = globalSettings.Tenant.OverrideCompanyLogoPath
                Tenant.OverrideEnduserNotificationLocalization = globalSettings.Tenant.OverrideEnduserNotificationLocalization
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Setting DialogResult closes the modal form and reports the outcome to the caller's
    ''' ShowDialog.
    ''' </summary>
    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Each link handler opens a documentation page through FrmSettings.StartNewProcess.
    ''' </summary>
    Private Sub LnkLblMoreInfoKnownConflictingProcessLink_Clicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblMoreInfoKnownConflictingProcess.LinkClicked
        Dim url As String = "https://docs.vendor.example/ui-doc-notify-user#topic2"
        FrmSettings.StartNewProcess(url)
    End Sub

    Private Sub LnkLblMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblMoreInfo.LinkClicked
        Dim url As String = "https://docs.vendor.example/ui-doc-notify-user"
        FrmSettings.StartNewProcess(url)
    End Sub

    Private Sub LnkLblMoreInfoMaxRunTime_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblMoreInfoMaxRunTime.LinkClicked
        Dim url As String = "https://docs.vendor.example/ui-doc-notify-user#topic2"
        FrmSettings.StartNewProcess(url)
    End Sub

    ''' <summary>
    ''' Tracks whether the prevent-restart tooltip is on screen, so that MouseMove shows it once
    ''' rather than on every mouse movement.
    ''' </summary>
    Private PreventRestartToolTipShown As Boolean = False

    ''' <summary>
    ''' The surrounding panel handles hover because a disabled checkbox raises no mouse events of
    ''' its own. The tooltip text is borrowed from the checkbox so the explanation appears while it
    ''' is disabled.
    ''' </summary>
    Private Sub PnlPreventRestartConflicingProcess_MouseMove(sender As Object, e As MouseEventArgs) Handles PnlPreventRestartConflicingProcess.MouseMove
        If Not ChkBxPreventRestartConflictingProcesses.Enabled AndAlso Not PreventRestartToolTipShown Then
            ToolTipPreventRestartConflictingProcess.Show(ToolTipPreventRestartConflictingProcess.GetToolTip(ChkBxPreventRestartConflictingProcesses), ChkBxPreventRestartConflictingProcesses, e.Location)
            PreventRestartToolTipShown = True
        End If
    End Sub

    ''' <summary>
    ''' Hides the tooltip and clears the flag, so the tooltip can appear again on the next entry
    ''' into the panel.
    ''' </summary>
    Private Sub PnlPreventRestartConflicingProcess_MouseLeave(sender As Object, e As EventArgs) Handles PnlPreventRestartConflicingProcess.MouseLeave
        If PreventRestartToolTipShown Then
            ToolTipPreventRestartConflictingProcess.Hide(ChkBxPreventRestartConflictingProcesses)
            PreventRestartToolTipShown = False
        End If
    End Sub

End Class
End Namespace
