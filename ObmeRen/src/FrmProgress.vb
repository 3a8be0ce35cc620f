' Shows progress on two bars: the application bar counts 100 units per application, and when the
' assignment bar is shown, it also advances by the share of assignments finished in the current
' application. Callers set the counts first, then call ProgressApplication for each application
' and ProgressAssignment for each assignment, with ResetAssignment between applications.
Namespace ObmeRen
Public Class FrmProgress
    Sub New(ByVal hideAssignment As Boolean)
        InitializeComponent()
        LblAssignment.Visible = Not hideAssignment
        PrgBrAssignment.Visible = Not hideAssignment
    End Sub

    WriteOnly Property AppCount() As Integer
        Set(ByVal value As Integer)
            ' Each application is worth 100 units so the bar can show partial progress, e.g. 3
            ' applications give a Maximum of 300.
            PrgBrApplication.Maximum = value * 100
        End Set
    End Property

    Private Property AppIndex() As Integer

    WriteOnly Property AssignmentCount() As Integer
        Set(ByVal value As Integer)
            PrgBrAssignment.Maximum = value
        End Set
    End Property

    Sub ProgressApplication(ByVal appName As String)
        LblApplication.Text = String.Format("Application: {0}", appName)
        LblApplication.Refresh()
        AppIndex += 1
        If Not PrgBrAssignment.Visible Then
            'Application progress bar without assignment progress
            PrgBrApplication.Value = Math.Min(PrgBrApplication.Maximum, AppIndex * 100)
            PrgBrApplication.Refresh()
        End If
    End Sub

    Sub ProgressAssignment()
        PrgBrAssignment.Value = Math.Min(PrgBrAssignment.Maximum, PrgBrAssignment.Value + 1)
        PrgBrAssignment.Refresh()
        'Only increment application on percentage of assignment
        PrgBrApplication.Value = CInt(Math.Max(Math.Min(PrgBrApplication.Maximum, (AppIndex - 1) * 100 + CDbl((PrgBrAssignment.Value * 100)) / PrgBrAssignment.Maximum), PrgBrApplication.Minimum))
        PrgBrApplication.Refresh()
    End Sub

    Sub ResetAssignment()
        PrgBrAssignment.Value = 0
        PrgBrAssignment.Refresh()
    End Sub
End Class
End Namespace
