Namespace ObmeRen
Partial Class FrmIntuneProgress
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer = Nothing

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Private Sub InitializeComponent()
        PrgBrApplication = New ProgressBar()
        PrgBrAssignment = New ProgressBar()
        LblApplication = New Label()
        LblAssignment = New Label()
        SuspendLayout()
        ' 
        ' PrgBrApplication
        ' 
        PrgBrApplication.Location = New Point(12, 30)
        PrgBrApplication.Name = "PrgBrApplication"
        PrgBrApplication.Size = New Size(438, 20)
        PrgBrApplication.TabIndex = 0
        ' 
        ' PrgBrAssignment
        ' 
        PrgBrAssignment.Location = New Point(12, 96)
        PrgBrAssignment.Name = "PrgBrAssignment"
        PrgBrAssignment.Size = New Size(438, 23)
        PrgBrAssignment.TabIndex = 0
        ' 
        ' LblApplication
        ' 
        LblApplication.AutoSize = True
        LblApplication.Location = New Point(12, 9)
        LblApplication.Name = "LblApplication"
        LblApplication.Size = New Size(65, 13)
        LblApplication.TabIndex = 1
        LblApplication.Text = "Application: "
        ' 
        ' LblAssignment
        ' 
        LblAssignment.AutoSize = True
        LblAssignment.Location = New Point(12, 75)
        LblAssignment.Name = "LblAssignment"
        LblAssignment.Size = New Size(67, 13)
        LblAssignment.TabIndex = 1
        LblAssignment.Text = "Assignment: "
        ' 
        ' FrmProgress
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(454, 133)
        ControlBox = False
        Controls.Add(LblAssignment)
        Controls.Add(LblApplication)
        Controls.Add(PrgBrAssignment)
        Controls.Add(PrgBrApplication)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Name = "FrmProgress"
        ShowIcon = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Private PrgBrApplication As ProgressBar
    Private PrgBrAssignment As ProgressBar
    Private LblApplication As Label
    Private LblAssignment As Label
End Class
End Namespace
