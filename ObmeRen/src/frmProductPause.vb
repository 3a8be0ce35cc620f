' Lets the user set, change or clear a product pause date, which is kept in NewProductPause for
' the caller to read once the dialog closes with OK or Cancel. A checkbox turns the pause on or
' off, the range combo offers presets counted from today, and the date picker takes a custom date.
' The handlers trigger one another, because setting the combo or picker value raises their change
' events. ValidateEnabled keeps both controls' enabled state and the combo selection in step with
' the checkbox.
Imports PelbeFen

Namespace ObmeRen
Public Class frmProductPause

    Public Sub New(pauseTimeStamp As DateTime?, title As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        Me.Text = title

        Me.cmbBxResume.Items.AddRange([Enum].GetValues(GetType(Enums.ResumeRanges)).Cast(Of Object).ToArray())
        DTPckCustomDate.MaxDate = Date.Today.AddMonths(6)
        ChkBxEnabled.Checked = pauseTimeStamp.HasValue
        NewProductPause = If(pauseTimeStamp.HasValue, pauseTimeStamp, Date.Today)
        DTPckCustomDate.Value = NewProductPause.Value
        cmbBxResume.SelectedItem = Enums.ResumeRanges.Custom

        ' With no timestamp the box is unchecked, so the combo moves to Disabled and its handler
        ' clears NewProductPause back to Nothing.
        Call ValidateEnabled()
    End Sub

    Public Property NewProductPause As DateTime?

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub ChkBxEnabled_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxEnabled.CheckedChanged
        If (Not ChkBxEnabled.Checked) Then
            NewProductPause = Nothing
        Else
            NewProductPause = DTPckCustomDate.Value
        End If

        Call ValidateEnabled()
    End Sub

    Private Sub cmbBxResume_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbBxResume.SelectedValueChanged
        ' Custom has no case, so the date already set from the picker stays.
        Select Case cmbBxResume.SelectedItem
            Case Enums.ResumeRanges.Disabled
                NewProductPause = Nothing
                ChkBxEnabled.Checked = False
                Call ValidateEnabled()
            Case Enums.ResumeRanges.TwoWeeks
                NewProductPause = Date.Today.AddDays(14)
            Case Enums.ResumeRanges.OneMonth
                NewProductPause = Date.Today.AddMonths(1)
            Case Enums.ResumeRanges.TwoMonths
                NewProductPause = Date.Today.AddMonths(2)
        End Select

        ' Set custom date to the same date as the selected range
        DTPckCustomDate.Value = If(NewProductPause.HasValue, NewProductPause, Date.Today)
    End Sub

    Private Sub DTPckCustomDate_ValueChanged(sender As Object, e As EventArgs) Handles DTPckCustomDate.ValueChanged
        ' Skips values already equal to NewProductPause, such as a date the combo handler has just
        ' pushed in.
        If Not NewProductPause = sender.Value Then
            If NewProductPause.HasValue Then
                Dim dt = CDate(sender.Value)
                ' A past date is raised to today, and the reassignment re-enters this handler but
                ' then matches.
                If dt < Date.Today Then
                    dt = Date.Today
                    DTPckCustomDate.Value = dt
                End If

                NewProductPause = dt
            End If

            cmbBxResume.SelectedItem = Enums.ResumeRanges.Custom
        End If
    End Sub

    Private Sub linkProductPause_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles linkProductPause.LinkClicked
        Dim url As String = "https://docs.vendor.example/Ui-doc-pause"
        FrmSettings.StartNewProcess(url)
    End Sub

    ''' <summary>
    ''' Runs after every checkbox change and once at construction.
    ''' </summary>
    Private Sub ValidateEnabled()
        DTPckCustomDate.Enabled = ChkBxEnabled.Checked
        cmbBxResume.Enabled = ChkBxEnabled.Checked
        If (ChkBxEnabled.Checked = False) Then
            cmbBxResume.SelectedItem = Enums.ResumeRanges.Disabled
            Exit Sub
        End If

        cmbBxResume.SelectedItem = Enums.ResumeRanges.Custom
    End Sub
End Class
End Namespace
