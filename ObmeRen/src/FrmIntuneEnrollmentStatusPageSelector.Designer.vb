Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmIntuneEnrollmentStatusPageSelector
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
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.BtnRefresh = New System.Windows.Forms.Button()
        Me.DgvEsp = New System.Windows.Forms.DataGridView()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.LblWaiting = New System.Windows.Forms.Label()
        Me.LblTitle = New System.Windows.Forms.Label()
        Me.lnkLbl_MoreInfo = New System.Windows.Forms.LinkLabel()
        CType(Me.DgvEsp, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnRefresh
        '
        Me.BtnRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnRefresh.Image = My.Resources.Resources.refresh
        Me.BtnRefresh.Location = New System.Drawing.Point(314, 12)
        Me.BtnRefresh.Name = "BtnRefresh"
        Me.BtnRefresh.Size = New System.Drawing.Size(26, 26)
        Me.BtnRefresh.TabIndex = 1
        Me.BtnRefresh.UseVisualStyleBackColor = True
        '
        'DgvEsp
        '
        Me.DgvEsp.AllowUserToAddRows = False
        Me.DgvEsp.AllowUserToDeleteRows = False
        Me.DgvEsp.AllowUserToOrderColumns = True
        Me.DgvEsp.AllowUserToResizeRows = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.Gainsboro
        Me.DgvEsp.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DgvEsp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DgvEsp.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvEsp.Location = New System.Drawing.Point(12, 44)
        Me.DgvEsp.Name = "DgvEsp"
        Me.DgvEsp.RowHeadersVisible = False
        Me.DgvEsp.RowHeadersWidth = 51
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        Me.DgvEsp.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.DgvEsp.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvEsp.Size = New System.Drawing.Size(328, 420)
        Me.DgvEsp.TabIndex = 2
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.BtnOk.Location = New System.Drawing.Point(184, 470)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 5
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(265, 470)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 6
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'LblWaiting
        '
        Me.LblWaiting.AutoSize = True
        Me.LblWaiting.BackColor = System.Drawing.Color.LemonChiffon
        Me.LblWaiting.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblWaiting.Location = New System.Drawing.Point(121, 244)
        Me.LblWaiting.Name = "LblWaiting"
        Me.LblWaiting.Size = New System.Drawing.Size(111, 17)
        Me.LblWaiting.TabIndex = 3
        Me.LblWaiting.Text = "Collecting Data…"
        Me.LblWaiting.Visible = False
        '
        'LblTitle
        '
        Me.LblTitle.Location = New System.Drawing.Point(12, 9)
        Me.LblTitle.Name = "LblTitle"
        Me.LblTitle.Size = New System.Drawing.Size(266, 28)
        Me.LblTitle.TabIndex = 0
        Me.LblTitle.Text = "Showing ESP for"
        '
        'lnkLbl_MoreInfo
        '
        Me.lnkLbl_MoreInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkLbl_MoreInfo.AutoSize = True
        Me.lnkLbl_MoreInfo.Location = New System.Drawing.Point(12, 475)
        Me.lnkLbl_MoreInfo.Name = "lnkLbl_MoreInfo"
        Me.lnkLbl_MoreInfo.Size = New System.Drawing.Size(58, 13)
        Me.lnkLbl_MoreInfo.TabIndex = 4
        Me.lnkLbl_MoreInfo.TabStop = True
        Me.lnkLbl_MoreInfo.Text = "(More Info)"
        '
        'FrmIntuneEnrollmentStatusPageSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(352, 505)
        Me.Controls.Add(Me.lnkLbl_MoreInfo)
        Me.Controls.Add(Me.LblTitle)
        Me.Controls.Add(Me.LblWaiting)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.DgvEsp)
        Me.Controls.Add(Me.BtnRefresh)
        Me.MinimumSize = New System.Drawing.Size(300, 150)
        Me.Name = "FrmIntuneEnrollmentStatusPageSelector"
        Me.ShowIcon = False
        Me.Text = "Select Intune Enrollment Status Page"
        CType(Me.DgvEsp, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnRefresh As Button
    Friend WithEvents DgvEsp As DataGridView
    Friend WithEvents BtnOk As Button
    Friend WithEvents BtnCancel As Button
    Friend WithEvents LblWaiting As Label
    Friend WithEvents LblTitle As Label
    Friend WithEvents lnkLbl_MoreInfo As LinkLabel
End Class
End Namespace
