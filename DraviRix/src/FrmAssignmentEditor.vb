' Edits one Intune app assignment's install-time and restart settings in a dialog. The constructor
' picks a fixed-date or offset install-time control, docks it in the availability group box, and
' then loads the passed assignment into the restart grace, countdown and snooze controls. Checkbox
' and value handlers keep the enabled states and numeric limits consistent while the user edits.
' On OK the install-time control is validated, and the caller reads AssignmentSettings to get a
' newly built settings object.
Imports TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings

Public Class FrmAssignmentEditor

#Region "Fields"

    ''' <summary>
    ''' Set True only while InitializeComponent runs, so the designer's initial property values do
    ''' not trigger the enable and limit handlers. It is already False when SetUI runs, so loading
    ''' an assignment does run them.
    ''' </summary>
    Private _initializingUI As Object = False

#End Region


#Region "Constructor"
    Public Sub New(ByRef assignment As TordeNia.Intune.mobileAppAssignmentSettings, isAvailableIntent As Boolean, installTimeManagementMethod As mobileAppAssignmentSettingsInstallTime)

        _initializingUI = True

        InitializeComponent()

        _initializingUI = False

        ' Setup some fields
        _InstallTimeMethod = installTimeManagementMethod
        ' Fixed dates for fixe and for none (an assignment as it stands in Intune), offsets for offset.
        Select Case installTimeManagementMethod
            Case mobileAppAssignmentSettingsInstallTime.fixe, mobileAppAssignmentSettingsInstallTime.none
                _InstallTimeSettings = New InstallTimeFixe(assignment.installTimeSettings, isAvailableIntent)
            Case mobileAppAssignmentSettingsInstallTime.offset
                _InstallTimeSettings = New InstallTimeOffset(assignment.installTimeSettings, isAvailableIntent)
        End Select

        ' Add the specific user control depending on what type of InstallTime strategy user has choosen.
        Dim Uc As UserControl = CType(InstallTimeSettings, UserControl)
        GrpBxAvailability.Controls.Add(CType(Uc, UserControl))
        Uc.Dock = DockStyle.Fill

        ' Set the UI with the passed in assignment.
        SetUI(assignment)

    End Sub

#End Region


#Region "Properties"

    Public ReadOnly Property AssignmentSettings As TordeNia.Intune.mobileAppAssignmentSettings
        Get
            ' A new object is built on each read, so restartSettings stays Nothing unless one of
            ' the two checkboxes is ticked.
            Dim assingmentSettings As New TordeNia.Intune.mobileAppAssignmentSettings
            assingmentSettings.installTimeSettings = Me.InstallTimeSettings.InstallTimeSettings

            If ChkBxRestartGracePeriod.Checked Then
                assingmentSettings.restartSettings = New TordeNia.Intune.mobileAppAssignmentSettingsRestartSettings
                assingmentSettings.restartSettings.gracePeriodInMinutes = Convert.ToInt32(NupGracePeriod.Value)
                assingmentSettings.restartSettings.countdownDisplayBeforeRestartInMinutes = Convert.ToInt32(NupRestartCountdown.Value)
            End If

            ' Snooze can create restartSettings on its own, although the grace checkbox handler
            ' normally clears and disables snooze whenever grace is off.
            If ChkBxSnooze.Checked Then
                If assingmentSettings.restartSettings Is Nothing Then
                    assingmentSettings.restartSettings = New TordeNia.Intune.mobileAppAssignmentSettingsRestartSettings
                End If
                assingmentSettings.restartSettings.restartNotificationSnoozeDurationInMinutes = Convert.ToInt32(NupSnooze.Value)
            End If

            Return assingmentSettings
        End Get
    End Property

    Private ReadOnly Property InstallTimeMethod As TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime

    Private ReadOnly Property InstallTimeSettings As IInstallTimeSettings

    Private ReadOnly Property IsAvailableIntent As Boolean

#End Region


#Region "Methods"

    ''' <summary>
    ''' Grace period and countdown are loaded only as a pair, and the grace checkbox stays unchecked
    ''' if either is missing. Setting Checked here runs the handlers, which enables the numeric
    ''' boxes and the snooze checkbox before snooze is loaded.
    ''' </summary>
    Private Sub SetUI(ByRef assignment As TordeNia.Intune.mobileAppAssignmentSettings)
        ' Restart grace period handling
        If assignment?.restartSettings?.gracePeriodInMinutes.HasValue Then
            If assignment?.restartSettings?.countdownDisplayBeforeRestartInMinutes.HasValue Then
                ChkBxRestartGracePeriod.Checked = True
                ' Grace is set before the countdown because its ValueChanged handler raises the
                ' countdown maximum to the grace value, and a NumericUpDown rejects a Value above
                ' its Maximum.
                NupGracePeriod.Value = (assignment?.restartSettings?.gracePeriodInMinutes).Value
                NupRestartCountdown.Value = (assignment?.restartSettings?.countdownDisplayBeforeRestartInMinutes).Value
            End If
        End If


        ' Snooze handling
        If assignment?.restartSettings?.restartNotificationSnoozeDurationInMinutes.HasValue Then
            ChkBxSnooze.Checked = True

            NupSnooze.Value = (assignment?.restartSettings?.restartNotificationSnoozeDurationInMinutes).Value

        End If
    End Sub

    ''' <summary>
    ''' Unchecking grace also unchecks snooze, which fires the snooze handler and disables its box,
    ''' so snooze cannot stay active without a grace period.
    ''' </summary>
    Private Sub ChBxRestartGracePeriod_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxRestartGracePeriod.CheckedChanged
        If Not _initializingUI Then
            NupGracePeriod.Enabled = ChkBxRestartGracePeriod.Checked
            NupRestartCountdown.Enabled = ChkBxRestartGracePeriod.Checked
            LnkLblRestoreDefaultValues.Enabled = ChkBxRestartGracePeriod.Checked OrElse ChkBxSnooze.Checked
            ChkBxSnooze.Enabled = ChkBxRestartGracePeriod.Checked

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
            NupRestartCountdown.Maximum = NupGracePeriod.Value
            ' Snooze is capped at half the time left between grace and countdown, and never below
            ' 1. Grace 1440 with countdown 15 gives floor(1425 / 2) = 712, while grace 30 with
            ' countdown 29 gives floor(0.5) = 0, which is raised to 1.
            NupSnooze.Maximum = Math.Max(1, Convert.ToInt32(Math.Floor((NupGracePeriod.Value - NupRestartCountdown.Value) / 2)))
        End If
    End Sub

    Private Sub NupRestartCountdown_ValueChanged(sender As Object, e As EventArgs) Handles NupRestartCountdown.ValueChanged
        If Not _initializingUI Then
            NupSnooze.Maximum = Math.Max(1, Convert.ToInt32(Math.Floor((NupGracePeriod.Value - NupRestartCountdown.Value) / 2)))
        End If
    End Sub

    ''' <summary>
    ''' Grace is written first so the countdown maximum becomes 1440 before 15 is set. The snooze
    ''' default of 240 then fits under the resulting cap of 712.
    ''' </summary>
    Private Sub LnkLblRestoreDefaultValues_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblRestoreDefaultValues.LinkClicked
        If ChkBxRestartGracePeriod.Checked Then
            NupGracePeriod.Value = 1440
            NupRestartCountdown.Value = 15
        End If

        If ChkBxSnooze.Checked Then
            NupSnooze.Value = 240
        End If
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        ' Only the install-time control is checked here, and on failure the dialog stays open with
        ' a warning.
        Dim valid As Boolean = InstallTimeSettings.IsProperlySetup
        If Not valid Then
            MessageBox.Show("Installation deadline date must be after availability date.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            ' Setting DialogResult closes a form shown with ShowDialog, after which the caller can
            ' read AssignmentSettings.
            DialogResult = DialogResult.OK
        End If
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub


#End Region
End Class
