''' <summary>
''' Designer-built control that edits an assignment's install-time settings: an availability start
''' given as a day offset plus time of day, an optional deadline in the same form, and a choice
''' between UTC and device time zone. The InstallTimeSettings property builds a new settings object
''' from the control states and pushes a given object back into them. The checkbox handlers enable
''' dependent inputs and allow a deadline only alongside an availability start. The value-change
''' handlers call SetMinimumValues so the deadline cannot be set before the start. IsProperlySetup
''' gives a final ordering check.
''' </summary>
Public Class InstallTimeOffset
    Implements IInstallTimeSettings
    Private Shadows _IsAvailableIntent As Boolean
    Sub New()
        InitializeComponent()
        'time columns requires a load time
        Dim dtCast As Date = Date.Now
        ' Both pickers start at 12:00 AM of the current day and show only hours, minutes and
        ' AM/PM.
        Me.DtDeadline.CustomFormat = "hh:mm tt"
        Me.DtDeadline.Value = New Date(dtCast.Year, dtCast.Month, dtCast.Day, 0, 0, 0, DateTimeKind.Utc)
        Me.DtAvailability.CustomFormat = "hh:mm tt"
        Me.DtAvailability.Value = New Date(dtCast.Year, dtCast.Month, dtCast.Day, 0, 0, 0, DateTimeKind.Utc)
    End Sub
    Public Sub New(ByVal installTimeSettings As TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings, isAvailableIntent As Boolean)
        ' The default constructor runs first so the designer controls exist before they are hidden
        ' or filled.
        Me.New
        _IsAvailableIntent = isAvailableIntent
        If isAvailableIntent = True Then
            Me.RdBtnUTC.Visible = False
            Me.RdBtnDeviceTimeZone.Visible = False
            Me.ChkBxDeadline.Visible = False
            Me.NupDeadlineOffset.Visible = False
            Me.LblDaysAt.Visible = False
            Me.DtDeadline.Visible = False
        End If
        ' Assigning through the property setter also raises the checkbox and value-change
        ' handlers, so enabled states and minimums match the loaded values.
        Me.InstallTimeSettings = installTimeSettings
    End Sub
    Public Property InstallTimeSettings As TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings Implements IInstallTimeSettings.InstallTimeSettings
        Get
            ' A fresh object is built on every read. The start fields are filled only when
            ' availability is checked, and the deadline fields only when both boxes are checked,
            ' so a deadline is never returned without a start.
            Dim res As New TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings
            res.useLocalTime = Me.RdBtnDeviceTimeZone.Checked
            If Me.ChkBxAvailability.Checked = True Then
                res.startDateOffset = CInt(Me.NupAvailabilityOffset.Value)
                res.startTimeOffset = Me.DtAvailability.Value
            End If
            If Me.ChkBxAvailability.Checked = True AndAlso Me.ChkBxDeadline.Checked = True Then
                res.deadlineDateOffset = CInt(Me.NupDeadlineOffset.Value)
                res.deadlineTimeOffset = Me.DtDeadline.Value
            End If
            Return res
        End Get
        Set(value As TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings)
            ' A Nothing value leaves the controls untouched. Offsets are clamped to the range from
            ' 0 to the control Maximum, so -3 becomes 0. A start or deadline time is read whenever
            ' its day offset is present.
            If value Is Nothing = False Then
                Me.RdBtnUTC.Checked = value.useLocalTime = False
                Me.RdBtnDeviceTimeZone.Checked = value.useLocalTime = True
                Me.ChkBxAvailability.Checked = value.startDateOffset.HasValue
                If value.startDateOffset.HasValue Then
                    Me.NupAvailabilityOffset.Value = Math.Min(Math.Max(0, value.startDateOffset.Value), Me.NupAvailabilityOffset.Maximum)
                    Me.DtAvailability.Value = value.startTimeOffset.Value
                End If
                ' This relies on ChkBxAvailability having been set just above, so a stored
                ' deadline without a start stays unchecked.
                Me.ChkBxDeadline.Checked = value.deadlineDateOffset.HasValue AndAlso Me.ChkBxAvailability.Checked
                If value.deadlineDateOffset.HasValue Then
                    Me.NupDeadlineOffset.Value = Math.Min(Math.Max(0, value.deadlineDateOffset.Value), Me.NupDeadlineOffset.Maximum)
                    Me.DtDeadline.Value = value.deadlineTimeOffset.Value
                End If
            End If
        End Set
    End Property
    Private ReadOnly Property IsAvailableIntent As Boolean Implements IInstallTimeSettings.IsAvailableIntent
        Get
            Return _IsAvailableIntent
        End Get
    End Property
    Public ReadOnly Property IsProperlySetup As Boolean Implements IInstallTimeSettings.IsProperlySetup
        Get
            Dim dtNow As Date = Date.Now
            ' Both moments are projected onto today with their day offsets added, so the day
            ' offset and the time of day are compared together. For example, a start at day 1,
            ' 08:00 and a deadline at day 1, 07:00 gives False, while a deadline at day 2, 07:00
            ' gives True. An unchecked deadline always passes.
            Dim installDeadline As Date = New Date(dtNow.Year, dtNow.Month, dtNow.Day, Me.DtDeadline.Value.Hour, Me.DtDeadline.Value.Minute, Me.DtDeadline.Value.Second).AddDays(CDbl(Me.NupDeadlineOffset.Value))
            Dim installAvailability As Date = New Date(dtNow.Year, dtNow.Month, dtNow.Day, Me.DtAvailability.Value.Hour, Me.DtAvailability.Value.Minute, Me.DtAvailability.Value.Second).AddDays(CDbl(Me.NupAvailabilityOffset.Value))
            If Me.ChkBxDeadline.Checked = False OrElse installDeadline > installAvailability Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Private Sub SetMinimumValues()
        Try
            ' NumericUpDown lifts its Value up to a raised Minimum, so increasing the availability
            ' offset drags the deadline offset along with it.
            Me.NupDeadlineOffset.Minimum = Math.Min(Math.Max(Me.NupAvailabilityOffset.Value, 0D), Me.NupDeadlineOffset.Maximum)
            If NupDeadlineOffset.Value = NupAvailabilityOffset.Value Then
                ' On the same day, the deadline must be at least one minute after the start, for
                ' example 09:31 for a 09:30 start. A 23:59 start pushes the deadline to the next
                ' day when Maximum allows, which re-enters this method through ValueChanged.
                Me.DtDeadline.MinDate = Me.DtAvailability.Value.AddMinutes(1)
                If Me.DtAvailability.Value.Hour = 23 Then
                    If Me.DtAvailability.Value.Minute = 59 Then
                        If Me.NupDeadlineOffset.Value < Me.NupDeadlineOffset.Maximum Then
                            Me.NupDeadlineOffset.Value += 1
                        End If
                    End If
                End If
            Else
                ' When the day offsets differ, any time of day is allowed for the deadline.
                Me.DtDeadline.MinDate = New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ChkBxAvailability_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxAvailability.CheckedChanged
        RdBtnUTC.Enabled = Me.ChkBxAvailability.Checked OrElse Me.ChkBxDeadline.Checked
        RdBtnDeviceTimeZone.Enabled = Me.ChkBxAvailability.Checked OrElse Me.ChkBxDeadline.Checked
        Me.NupAvailabilityOffset.Enabled = Me.ChkBxAvailability.Checked
        Me.DtAvailability.Enabled = Me.ChkBxAvailability.Checked
        Me.ChkBxDeadline.Enabled = Me.ChkBxAvailability.Checked
        If Me.ChkBxAvailability.Checked = False Then
            ' Unchecking the deadline here raises its own handler, which disables the deadline
            ' inputs.
            Me.ChkBxDeadline.Checked = False
        End If
    End Sub

    Private Sub ChkBxDeadline_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxDeadline.CheckedChanged
        RdBtnUTC.Enabled = Me.ChkBxAvailability.Checked OrElse Me.ChkBxDeadline.Checked
        RdBtnDeviceTimeZone.Enabled = Me.ChkBxAvailability.Checked OrElse Me.ChkBxDeadline.Checked
        Me.NupDeadlineOffset.Enabled = Me.ChkBxDeadline.Checked
        Me.DtDeadline.Enabled = Me.ChkBxDeadline.Checked
    End Sub

    Private Sub NupAvailabilityOffset_ValueChanged(sender As Object, e As EventArgs) Handles NupAvailabilityOffset.ValueChanged
        ' Any change to either day offset recalculates the deadline limits.
        SetMinimumValues()
    End Sub

    Private Sub NupDeadlineOffset_ValueChanged(sender As Object, e As EventArgs) Handles NupDeadlineOffset.ValueChanged
        SetMinimumValues()
    End Sub

    Private Sub DtAvailability_ValueChanged(sender As Object, e As EventArgs) Handles DtAvailability.ValueChanged
        ' A change to the start time moves the deadline's earliest allowed time.
        SetMinimumValues()
    End Sub
End Class
