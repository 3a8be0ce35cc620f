Namespace ObmeRen
Partial Class FrmProgress
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Private Sub InitializeComponent()
        Me.PrgBrApplication = New System.Windows.Forms.ProgressBar()
        Me.PrgBrAssignment = New System.Windows.Forms.ProgressBar()
        Me.LblApplication = New System.Windows.Forms.Label()
        Me.LblAssignment = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'PrgBrApplication
        '
        Me.PrgBrApplication.Location = New System.Drawing.Point(12, 30)
        Me.PrgBrApplication.Name = "PrgBrApplication"
        Me.PrgBrApplication.Size = New System.Drawing.Size(438, 20)
        Me.PrgBrApplication.TabIndex = 0
        '
        'PrgBrAssignment
        '
        Me.PrgBrAssignment.Location = New System.Drawing.Point(12, 96)
        Me.PrgBrAssignment.Name = "PrgBrAssignment"
        Me.PrgBrAssignment.Size = New System.Drawing.Size(438, 23)
        Me.PrgBrAssignment.TabIndex = 0
        '
        'LblApplication
        '
        Me.LblApplication.AutoSize = True
        Me.LblApplication.Location = New System.Drawing.Point(12, 9)
        Me.LblApplication.Name = "LblApplication"
        Me.LblApplication.Size = New System.Drawing.Size(65, 13)
        Me.LblApplication.TabIndex = 1
        Me.LblApplication.Text = "Application: "
        '
        'LblAssignment
        '
        Me.LblAssignment.AutoSize = True
        Me.LblAssignment.Location = New System.Drawing.Point(12, 75)
        Me.LblAssignment.Name = "LblAssignment"
        Me.LblAssignment.Size = New System.Drawing.Size(67, 13)
        Me.LblAssignment.TabIndex = 1
        Me.LblAssignment.Text = "Assignment: "
        '
        'FrmProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(454, 133)
        Me.ControlBox = False
        Me.Controls.Add(Me.LblAssignment)
        Me.Controls.Add(Me.LblApplication)
        Me.Controls.Add(Me.PrgBrAssignment)
        Me.Controls.Add(Me.PrgBrApplication)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "FrmProgress"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private PrgBrApplication As ProgressBar
    Private PrgBrAssignment As ProgressBar
    Private LblApplication As Label
    Private LblAssignment As Label
End Class
End Namespace
