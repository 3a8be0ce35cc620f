Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSearchBox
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
        lblPrompt = New System.Windows.Forms.Label()
        lblHelp = New System.Windows.Forms.Label()
        txtInput = New System.Windows.Forms.TextBox()
        BtnOk = New System.Windows.Forms.Button()
        btnCancel = New System.Windows.Forms.Button()
        lblErrorMessage = New System.Windows.Forms.Label()
        SuspendLayout()
        ' 
        ' lblPrompt
        ' 
        lblPrompt.AutoSize = True
        lblPrompt.Font = New System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblPrompt.Location = New System.Drawing.Point(16, 11)
        lblPrompt.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        lblPrompt.Name = "lblPrompt"
        lblPrompt.Size = New System.Drawing.Size(179, 18)
        lblPrompt.TabIndex = 0
        lblPrompt.Text = "Enter product search here"
        ' 
        ' lblHelp
        ' 
        lblHelp.AutoSize = True
        lblHelp.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblHelp.Location = New System.Drawing.Point(16, 29)
        lblHelp.Name = "lblHelp"
        lblHelp.Size = New System.Drawing.Size(155, 48)
        lblHelp.TabIndex = 1
        lblHelp.Text = vbCrLf & "CTRL+F to open search," & vbCrLf & "F3 to find next and" & vbCrLf & "Shift+F3 to find previous."
        ' 
        ' txtInput
        ' 
        txtInput.AcceptsReturn = True
        txtInput.Font = New System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        txtInput.Location = New System.Drawing.Point(13, 116)
        txtInput.Margin = New System.Windows.Forms.Padding(4)
        txtInput.Name = "txtInput"
        txtInput.Size = New System.Drawing.Size(374, 24)
        txtInput.TabIndex = 2
        ' 
        ' BtnOk
        ' 
        BtnOk.Location = New System.Drawing.Point(291, 11)
        BtnOk.Margin = New System.Windows.Forms.Padding(4)
        BtnOk.Name = "BtnOk"
        BtnOk.Size = New System.Drawing.Size(100, 28)
        BtnOk.TabIndex = 3
        BtnOk.Text = "OK"
        BtnOk.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Location = New System.Drawing.Point(291, 47)
        btnCancel.Margin = New System.Windows.Forms.Padding(4)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New System.Drawing.Size(100, 28)
        btnCancel.TabIndex = 4
        btnCancel.Text = "Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' lblErrorMessage
        ' 
        lblErrorMessage.AutoSize = True
        lblErrorMessage.Font = New System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        lblErrorMessage.Location = New System.Drawing.Point(16, 94)
        lblErrorMessage.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        lblErrorMessage.Name = "lblErrorMessage"
        lblErrorMessage.Size = New System.Drawing.Size(0, 18)
        lblErrorMessage.TabIndex = 5
        ' 
        ' FrmSearchBox
        ' 
        AutoScaleDimensions = New System.Drawing.SizeF(9F, 18F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        ClientSize = New System.Drawing.Size(409, 153)
        Controls.Add(lblErrorMessage)
        Controls.Add(btnCancel)
        Controls.Add(BtnOk)
        Controls.Add(txtInput)
        Controls.Add(lblPrompt)
        Controls.Add(lblHelp)
        Font = New System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Margin = New System.Windows.Forms.Padding(4)
        MaximizeBox = False
        MinimizeBox = False
        Name = "FrmSearchBox"
        ShowIcon = False
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Text = "Search Products"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Private lblPrompt As System.Windows.Forms.Label
    Private lblHelp As System.Windows.Forms.Label
    Private txtInput As System.Windows.Forms.TextBox
    Friend WithEvents BtnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Private lblErrorMessage As System.Windows.Forms.Label
End Class
End Namespace
