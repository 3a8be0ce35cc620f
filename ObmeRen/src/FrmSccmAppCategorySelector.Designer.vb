Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmSccmAppCategorySelector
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
        Me.LblAdminCategories = New System.Windows.Forms.Label()
        Me.ClbAdminCategories = New System.Windows.Forms.CheckedListBox()
        Me.LblUserCategories = New System.Windows.Forms.Label()
        Me.ClbUserCategories = New System.Windows.Forms.CheckedListBox()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LblAdminCategories
        '
        Me.LblAdminCategories.AutoSize = True
        Me.LblAdminCategories.Location = New System.Drawing.Point(12, 9)
        Me.LblAdminCategories.Name = "LblAdminCategories"
        Me.LblAdminCategories.Text = "Administrative categories:"
        '
        'ClbAdminCategories
        '
        Me.ClbAdminCategories.CheckOnClick = True
        Me.ClbAdminCategories.Location = New System.Drawing.Point(12, 28)
        Me.ClbAdminCategories.Name = "ClbAdminCategories"
        Me.ClbAdminCategories.Size = New System.Drawing.Size(220, 214)
        Me.ClbAdminCategories.TabIndex = 0
        '
        'LblUserCategories
        '
        Me.LblUserCategories.AutoSize = True
        Me.LblUserCategories.Location = New System.Drawing.Point(244, 9)
        Me.LblUserCategories.Name = "LblUserCategories"
        Me.LblUserCategories.Text = "User categories:"
        '
        'ClbUserCategories
        '
        Me.ClbUserCategories.CheckOnClick = True
        Me.ClbUserCategories.Location = New System.Drawing.Point(244, 28)
        Me.ClbUserCategories.Name = "ClbUserCategories"
        Me.ClbUserCategories.Size = New System.Drawing.Size(220, 214)
        Me.ClbUserCategories.TabIndex = 1
        '
        'BtnOk
        '
        Me.BtnOk.Location = New System.Drawing.Point(308, 254)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 2
        Me.BtnOk.Text = "&OK"
        '
        'BtnCancel
        '
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(389, 254)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 3
        Me.BtnCancel.Text = "&Cancel"
        '
        'FrmSccmAppCategorySelector
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(476, 289)
        Me.Controls.Add(Me.LblAdminCategories)
        Me.Controls.Add(Me.ClbAdminCategories)
        Me.Controls.Add(Me.LblUserCategories)
        Me.Controls.Add(Me.ClbUserCategories)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmSccmAppCategorySelector"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ConfigMgr Categories"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LblAdminCategories As System.Windows.Forms.Label
    Friend WithEvents ClbAdminCategories As System.Windows.Forms.CheckedListBox
    Friend WithEvents LblUserCategories As System.Windows.Forms.Label
    Friend WithEvents ClbUserCategories As System.Windows.Forms.CheckedListBox
    Friend WithEvents BtnOk As System.Windows.Forms.Button
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
End Class
End Namespace
