' A modal dialog that edits an app assignment's install-time and restart settings. The constructor
' picks an install-time editor control based on the chosen method and docks it in the availability
' group box. It then loads the existing restart values into the checkboxes and numeric fields. The
' event handlers keep enabled states and numeric upper limits consistent with each other. OK only
' closes the dialog once the install-time editor reports valid input, and AssignmentSettings
' builds a new settings object from the controls each time it is read.
Imports CyraTia


Namespace ObmeRen
Public Class FrmAssignmentEditor
    Private _initializingUI = False

    Public Sub New(ByRef assignment As mobileAppAssignmentSettings, isAvailableIntent As Boolean, installTimeManagementMethod As mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime)
        ' The flag silences the change handlers only while InitializeComponent runs. It is cleared
        ' before SetUI, so loading saved values does trigger the handlers and update enabled
        ' states and limits.
        _initializingUI = True
        InitializeComponent()
        _initializingUI = False

        InstallTimeMethod = installTimeManagementMethod
        Select Case installTimeManagementMethod
            Case mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.fixe
                _InstallTimeSettings = New InstallTimeFixe(assignment.installTimeSettings, isAvailableIntent)
            Case mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.offset
                _InstallTimeSettings = New InstallTimeOffset(assignment.installTimeSettings, isAvailableIntent)
        End Select
        ' Every install-time editor is used both as an IInstallTimeSettings and as a UserControl,
        ' so the same object supplies the data and the UI.
        Dim InstallTimeUi As UserControl = InstallTimeSettings

        GrpBxAvailability.Controls.Add(InstallTimeUi)
        InstallTimeUi.Dock = DockStyle.Fill
        SetUI(assignment)
    End Sub

    Public ReadOnly Property AssignmentSettings As mobileAppAssignmentSettings
        Get
            Dim assignment As New mobileAppAssignmentSettings

            assignment.installTimeSettings = InstallTimeSettings.InstallTimeSettings

            ' A restart settings object is created only when the grace-period box is checked. The
            ' snooze block reuses that object if it exists and creates one otherwise.
            If ChkBxRestartGracePeriod.Checked Then
                assignment.restartSettings = New mobileAppAssignmentSettingsRestartSettings
                assignment.restartSettings.gracePeriodInMinutes = NupGracePeriod.Value
                assignment.restartSettings.countdownDisplayBeforeRestartInMinutes = NupRestartCountdown.Value
            End If

            If ChkBxSnooze.Checked Then
                If assignment.restartSettings Is Nothing Then
                    assignment.restartSettings = New mobileAppAssignmentSettingsRestartSettings
                End If
                assignment.restartSettings.restartNotificationSnoozeDurationInMinutes = NupSnooze.Value
            End If

            Return assignment
        End Get
    End Property

    Private ReadOnly Property InstallTimeMethod As mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime

    Private ReadOnly Property InstallTimeSettings As IInstallTimeSettings

    Private ReadOnly Property AvailableIntent As Boolean

    Private Sub SetUI(ByRef assignment As mobileAppAssignmentSettings)
        ' The grace-period box is checked only when both the grace period and the countdown are
        ' stored. If just one of them is set, neither value is loaded.
        If assignment?.restartSettings?.gracePeriodInMinutes IsNot Nothing AndAlso assignment.restartSettings.countdownDisplayBeforeRestartInMinutes IsNot Nothing Then
            ChkBxRestartGracePeriod.Checked = True
            NupGracePeriod.Value = assignment.restartSettings.gracePeriodInMinutes.Value
            NupRestartCountdown.Value = assignment.restartSettings.countdownDisplayBeforeRestartInMinutes.Value
        End If

        If assignment?.restartSettings?.restartNotificationSnoozeDurationInMinutes IsNot Nothing Then
            ChkBxSnooze.Checked = True
            NupSnooze.Value = assignment.restartSettings.restartNotificationSnoozeDurationInMinutes.Value
        End If
    End Sub

    Private Sub ChBxRestartGracePeriod_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxRestartGracePeriod.CheckedChanged
        If Not _initializingUI Then
            NupGracePeriod.Enabled = ChkBxRestartGracePeriod.Checked
            NupRestartCountdown.Enabled = ChkBxRestartGracePeriod.Checked
            LnkLblRestoreDefaultValues.Enabled = ChkBxRestartGracePeriod.Checked OrElse ChkBxSnooze.Checked
            ChkBxSnooze.Enabled = ChkBxRestartGracePeriod.Checked

            ' Unchecking the grace-period box also unchecks snooze. That in turn runs
            ' ChkBxSnooze_CheckedChanged, which disables NupSnooze.
            If Not ChkBxRestartGracePeriod.Checked Then
                ChkBxSnooze.Checked = False
            End If
        End If
    End Sub

    Private Sub ChkBxSnooze_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxSnooze.CheckedChanged
        If Not _initializingUI Then
            NupSnooze.Enabled = ChkBxSnooze.Checked
            LnkLblRestoreDefaultValues.Enabled = ChkBxRestartGracePeriod.Checked OrElse ChkBxSnooze.Checked
        End If
    End Sub

    Private Sub NupGracePeriod_ValueChanged(sender As Object, e As EventArgs) Handles NupGracePeriod.ValueChanged
        If Not _initializingUI Then
            ' The countdown can never exceed the grace period. Lowering Maximum below the current
            ' countdown makes NumericUpDown clamp the countdown down, which then recomputes the
            ' snooze limit.
            NupRestartCountdown.Maximum = NupGracePeriod.Value
        End If
    End Sub

    Private Sub NupRestartCountdown_ValueChanged(sender As Object, e As EventArgs) Handles NupRestartCountdown.ValueChanged
        If Not _initializingUI Then
            ' The snooze limit is half the time left after the countdown, with a floor of 1. For
            ' example, grace 1440 and countdown 15 give floor(1425 / 2) = 712, while equal values
            ' give 0, which becomes 1.
            NupSnooze.Maximum = Math.Max(1, CInt(Math.Floor((NupGracePeriod.Value - NupRestartCountdown.Value) / 2)))
        End If

    End Sub

    Private Sub LnkLblRestoreDefaultValues_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblRestoreDefaultValues.LinkClicked
        If ChkBxRestartGracePeriod.Checked Then
            ' The grace period is set before the countdown so that the countdown's Maximum is
            ' already raised to 1440 when 15 is assigned.
            NupGracePeriod.Value = 1440
            NupRestartCountdown.Value = 15
        End If

        If ChkBxSnooze.Checked Then
            NupSnooze.Value = 240
        End If
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        ' Validity is decided by the install-time editor, so the dialog stays open and shows a
        ' warning until that editor accepts its dates.
        If Not InstallTimeSettings.IsProperlySetup Then
            MessageBox.Show("Installation deadline date must be after availability date.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            ' Setting DialogResult on a modal form closes it and returns OK to the caller.
            DialogResult = DialogResult.OK
        End If
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub
End Class
End Namespace
