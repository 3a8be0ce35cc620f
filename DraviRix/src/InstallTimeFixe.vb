' Edits the install-time part of an app assignment through two date pickers and a pair of
' time-zone radio buttons. The InstallTimeSettings setter loads values into the controls, and its
' getter builds a new settings object from their current state. Changing the availability picker
' refreshes both labels and raises the deadline's minimum to one minute after availability, which
' keeps the pickers in line with the ordering that IsProperlySetup requires.
Imports System.Threading
Imports TordeNia.Intune

Public Class InstallTimeFixe
    Implements IInstallTimeSettings


    Private _IsAvailableIntent As Boolean
    ReadOnly Property IsProperlySetup As Boolean Implements IInstallTimeSettings.IsProperlySetup
        Get
            ' True when no deadline is set, or when both dates are set and availability comes
            ' first; e.g. availability 10:00 with deadline 09:00 gives False, and a deadline with
            ' no availability also gives False.
            Return (Not DtDeadline.Checked OrElse
                (DtAvailability.Checked AndAlso DtAvailability.Value < DtDeadline.Value))
        End Get
    End Property

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()


        ' The UI culture's full pattern makes both pickers show the time as well as the date.
        DtDeadline.CustomFormat = Thread.CurrentThread.CurrentUICulture.DateTimeFormat.FullDateTimePattern
        DtAvailability.CustomFormat = Thread.CurrentThread.CurrentUICulture.DateTimeFormat.FullDateTimePattern
    End Sub
    Sub New(installTimeSettings As mobileAppAssignmentSettingsInstallTimeSettings, isAvailableIntent As Boolean)
        Me.New()

        ' This must be set before the InstallTimeSettings assignment below, because the setter
        ' reads IsAvailableIntent to decide whether to load the deadline.
        _IsAvailableIntent = isAvailableIntent

        If isAvailableIntent Then
            DtDeadline.Visible = False
            LblAppDeadline.Visible = False
        End If

        Me.InstallTimeSettings = installTimeSettings

    End Sub

    Public Property InstallTimeSettings As mobileAppAssignmentSettingsInstallTimeSettings Implements IInstallTimeSettings.InstallTimeSettings
        Get
            Dim _installTimeSettings As New mobileAppAssignmentSettingsInstallTimeSettings()
            _installTimeSettings.useLocalTime = RdBtnDeviceTimeZone.Checked

            If DtAvailability.Checked Then
                ' The picker's ticks are copied and marked Utc without conversion, so a displayed
                ' 14:30 is sent as 14:30 UTC; useLocalTime decides how that time is read.
                _installTimeSettings.startDateTime = New Date?(New Date(DtAvailability.Value.Ticks, DateTimeKind.Utc))
            End If

            ' A deadline is emitted only alongside an availability date, even if the deadline
            ' picker is checked.
            If DtAvailability.Checked AndAlso DtDeadline.Checked Then
                _installTimeSettings.deadlineDateTime = New Date?(New Date(DtDeadline.Value.Ticks, DateTimeKind.Utc))
            End If


            Return _installTimeSettings

        End Get
        Set(value As mobileAppAssignmentSettingsInstallTimeSettings)
            If value IsNot Nothing Then
                RdBtnUTC.Checked = Not value.useLocalTime
                RdBtnDeviceTimeZone.Checked = value.useLocalTime

                If Not IsAvailableIntent AndAlso value.deadlineDateTime IsNot Nothing Then
                    DtDeadline.Checked = True
                    DtDeadline.Value = value.deadlineDateTime.Value
                End If

                If value.startDateTime IsNot Nothing Then
                    DtAvailability.Checked = True
                    DtAvailability.Value = value.startDateTime.Value

                Else
                    ' With no start date, the earliest selectable availability is today.
                    DtAvailability.MinDate = Now.Date
                    ' With an availability date, its ValueChanged handler sets the deadline's
                    ' minimum, so a loaded past deadline keeps its value.
                    DtDeadline.MinDate = DtAvailability.Value
                End If
            End If

            UpdateDatetimePickerLabel()
        End Set
    End Property

    Private ReadOnly Property IsAvailableIntent As Boolean Implements IInstallTimeSettings.IsAvailableIntent
        Get
            Return Me._IsAvailableIntent
        End Get
    End Property


    Private Sub UpdateDatetimePickerLabel()
        ' An unchecked picker means "(ASAP)"; a checked one leaves the suffix empty because the
        ' picker shows the date.
        LblAppAvailability.Text = $"Application availability: {If(DtAvailability.Checked, String.Empty, "(ASAP)")}"
        LblAppDeadline.Text = $"Installation deadline: {If(DtDeadline.Checked, String.Empty, "(ASAP)")}"
    End Sub

    Private Sub SetMinimum()
        '  Set minimum
        Try
            Dim checked = DtDeadline.Checked
            ' Checked is saved before and restored after the MinDate change so that the deadline
            ' keeps its set or ASAP state.
            DtDeadline.MinDate = DtAvailability.Value.AddMinutes(1)
            DtDeadline.Checked = checked
        Catch ex As Exception

        End Try
    End Sub

#Region "Event Handlers"

    Private Sub DtAvailability_ValueChanged(sender As Object, e As EventArgs) Handles DtAvailability.ValueChanged
        UpdateDatetimePickerLabel()
        SetMinimum()
    End Sub
    Private Sub DtDeadline_ValueChanged(sender As Object, e As EventArgs) Handles DtDeadline.ValueChanged
        UpdateDatetimePickerLabel()
    End Sub

#End Region

End Class
