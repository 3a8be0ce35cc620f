' A progress window with an application bar and an optional assignment bar. The application bar
' gives 100 units to each app. With the assignment bar hidden, it advances a whole app per
' ProgressApplication call. Otherwise ProgressAssignment fills in fractions of the current app.
' ProgressApplication must run first for each app, because ProgressAssignment places the fill at
' AppIndex minus one.
Namespace ObmeRen
Public Class FrmIntuneProgress
    Public Sub New(ByVal hideAssignment As Boolean)
        InitializeComponent()
        LblAssignment.Visible = (Not hideAssignment)
        PrgBrAssignment.Visible = (Not hideAssignment)
    End Sub

    Public WriteOnly Property AppCount As Integer
        Set(ByVal value As Integer)
            ' Each app gets 100 units of range, so 3 apps give a maximum of 300.
            PrgBrApplication.Maximum = (value * 100)
        End Set
    End Property

    Private Property AppIndex As Integer

    Public WriteOnly Property AssignmentCount As Integer
        Set(ByVal value As Integer)
            PrgBrAssignment.Maximum = value
        End Set
    End Property

    Public Sub ProgressApplication(ByVal appName As String)
        LblApplication.Text = String.Format("Application: {0}", appName)
        LblApplication.Refresh()
        AppIndex += 1

        If (Not PrgBrAssignment.Visible) Then
            ' For example, the second of 3 apps sets the bar to 200 of 300.
            PrgBrApplication.Value = Math.Min(PrgBrApplication.Maximum, (AppIndex * 100))
            PrgBrApplication.Refresh()
        End If
    End Sub

    Public Sub ProgressAssignment()
        PrgBrAssignment.Value = Math.Min(PrgBrAssignment.Maximum, PrgBrAssignment.Value + 1)
        PrgBrAssignment.Refresh()
        ' For example, with AppIndex 2 and 1 of 4 assignments done, the value is (2-1)*100 +
        ' 1*100/4 = 125. It is then clamped to the bar's range.
        PrgBrApplication.Value = CInt(Math.Max(Math.Min(PrgBrApplication.Maximum, (((AppIndex - 1) * 100) + (PrgBrAssignment.Value * 100 / PrgBrAssignment.Maximum))), PrgBrApplication.Minimum))
        PrgBrApplication.Refresh()
    End Sub

    Public Sub ResetAssignment()
        ' Call this before each app's assignments so their count starts again from zero.
        PrgBrAssignment.Value = 0
        PrgBrAssignment.Refresh()
    End Sub
End Class
End Namespace
