<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmProgress
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.LblStatus = New System.Windows.Forms.Label()
        Me.PrgBrProgress = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'LblStatus
        '
        Me.LblStatus.AutoEllipsis = True
        Me.LblStatus.Location = New System.Drawing.Point(12, 9)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New System.Drawing.Size(430, 18)
        Me.LblStatus.TabIndex = 0
        '
        'PrgBrProgress
        '
        Me.PrgBrProgress.Location = New System.Drawing.Point(12, 32)
        Me.PrgBrProgress.Name = "PrgBrProgress"
        Me.PrgBrProgress.Size = New System.Drawing.Size(430, 20)
        Me.PrgBrProgress.TabIndex = 1
        '
        'FrmProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(454, 64)
        Me.ControlBox = False
        Me.Controls.Add(Me.PrgBrProgress)
        Me.Controls.Add(Me.LblStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FrmProgress"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Progress"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LblStatus As System.Windows.Forms.Label
    Friend WithEvents PrgBrProgress As System.Windows.Forms.ProgressBar
End Class
