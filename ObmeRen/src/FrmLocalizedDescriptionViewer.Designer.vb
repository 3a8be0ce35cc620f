Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLocalizedDescriptionViewer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.TxtBxText = New System.Windows.Forms.TextBox()
        Me.BtnCopyToClipboard = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'BtnClose
        '
        Me.BtnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnClose.Location = New System.Drawing.Point(397, 126)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(75, 23)
        Me.BtnClose.TabIndex = 2
        Me.BtnClose.Text = "&Close"
        Me.BtnClose.UseVisualStyleBackColor = True
        '
        'TxtBxText
        '
        Me.TxtBxText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxText.Location = New System.Drawing.Point(12, 12)
        Me.TxtBxText.Multiline = True
        Me.TxtBxText.Name = "TxtBxText"
        Me.TxtBxText.ReadOnly = True
        Me.TxtBxText.Size = New System.Drawing.Size(460, 108)
        Me.TxtBxText.TabIndex = 0
        '
        'BtnCopyToClipboard
        '
        Me.BtnCopyToClipboard.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnCopyToClipboard.Location = New System.Drawing.Point(12, 126)
        Me.BtnCopyToClipboard.Name = "BtnCopyToClipboard"
        Me.BtnCopyToClipboard.Size = New System.Drawing.Size(109, 23)
        Me.BtnCopyToClipboard.TabIndex = 1
        Me.BtnCopyToClipboard.Text = "&Copy to clipboard"
        Me.BtnCopyToClipboard.UseVisualStyleBackColor = True
        '
        'FrmLocalizedDescriptionViewer
        '
        Me.AcceptButton = Me.BtnClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnClose
        Me.ClientSize = New System.Drawing.Size(484, 161)
        Me.Controls.Add(Me.BtnCopyToClipboard)
        Me.Controls.Add(Me.TxtBxText)
        Me.Controls.Add(Me.BtnClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MinimumSize = New System.Drawing.Size(500, 200)
        Me.Name = "FrmLocalizedDescriptionViewer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnClose As Button
    Friend WithEvents TxtBxText As TextBox
    Friend WithEvents BtnCopyToClipboard As Button
End Class
End Namespace
