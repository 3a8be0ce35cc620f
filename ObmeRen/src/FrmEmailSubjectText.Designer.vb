Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmEmailSubjectText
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
        btnOk = New System.Windows.Forms.Button()
        btnCancel = New System.Windows.Forms.Button()
        txtBxText = New System.Windows.Forms.TextBox()
        Label1 = New System.Windows.Forms.Label()
        lnkLblRestoreToDefault = New System.Windows.Forms.LinkLabel()
        SuspendLayout()
        ' 
        ' btnOk
        ' 
        btnOk.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        btnOk.Location = New System.Drawing.Point(406, 77)
        btnOk.Name = "btnOk"
        btnOk.Size = New System.Drawing.Size(75, 23)
        btnOk.TabIndex = 2
        btnOk.Text = "&Ok"
        btnOk.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        btnCancel.Location = New System.Drawing.Point(487, 77)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New System.Drawing.Size(75, 23)
        btnCancel.TabIndex = 3
        btnCancel.Text = "&Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' txtBxText
        ' 
        txtBxText.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        txtBxText.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        txtBxText.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        txtBxText.Location = New System.Drawing.Point(12, 25)
        txtBxText.Name = "txtBxText"
        txtBxText.Size = New System.Drawing.Size(550, 20)
        txtBxText.TabIndex = 1
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New System.Drawing.Point(12, 9)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(103, 13)
        Label1.TabIndex = 0
        Label1.Text = "Subject of the email:"
        ' 
        ' lnkLblRestoreToDefault
        ' 
        lnkLblRestoreToDefault.AutoSize = True
        lnkLblRestoreToDefault.Location = New System.Drawing.Point(12, 48)
        lnkLblRestoreToDefault.Name = "lnkLblRestoreToDefault"
        lnkLblRestoreToDefault.Size = New System.Drawing.Size(91, 13)
        lnkLblRestoreToDefault.TabIndex = 4
        lnkLblRestoreToDefault.TabStop = True
        lnkLblRestoreToDefault.Text = "Restore to default"
        ' 
        ' FrmEmailSubjectText
        ' 
        AcceptButton = btnOk
        AutoScaleDimensions = New System.Drawing.SizeF(6F, 13F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        CancelButton = btnCancel
        ClientSize = New System.Drawing.Size(574, 112)
        Controls.Add(lnkLblRestoreToDefault)
        Controls.Add(btnOk)
        Controls.Add(btnCancel)
        Controls.Add(txtBxText)
        Controls.Add(Label1)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "FrmEmailSubjectText"
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents txtBxText As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lnkLblRestoreToDefault As System.Windows.Forms.LinkLabel
End Class
End Namespace
