<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmAzureGroupMembersDisplayer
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
        Dim DataGridViewCellStyle2 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.DgvMembers = New System.Windows.Forms.DataGridView()
        Me.memberName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtBxGroupName = New System.Windows.Forms.TextBox()
        Me.LblCount = New System.Windows.Forms.Label()
        CType(Me.DgvMembers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnClose
        '
        Me.BtnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnClose.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.BtnClose.Location = New System.Drawing.Point(294, 385)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(75, 23)
        Me.BtnClose.TabIndex = 0
        Me.BtnClose.Text = "&Close"
        Me.BtnClose.UseVisualStyleBackColor = True
        '
        'DgvMembers
        '
        Me.DgvMembers.AllowUserToAddRows = False
        Me.DgvMembers.AllowUserToDeleteRows = False
        Me.DgvMembers.AllowUserToOrderColumns = True
        Me.DgvMembers.AllowUserToResizeRows = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvMembers.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DgvMembers.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DgvMembers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvMembers.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.memberName})
        Me.DgvMembers.EnableHeadersVisualStyles = False
        Me.DgvMembers.Location = New System.Drawing.Point(12, 43)
        Me.DgvMembers.Name = "DgvMembers"
        Me.DgvMembers.ReadOnly = True
        Me.DgvMembers.RowHeadersVisible = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvMembers.RowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DgvMembers.ShowCellErrors = False
        Me.DgvMembers.ShowEditingIcon = False
        Me.DgvMembers.ShowRowErrors = False
        Me.DgvMembers.Size = New System.Drawing.Size(366, 336)
        Me.DgvMembers.TabIndex = 1
        '
        'memberName
        '
        Me.memberName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.memberName.HeaderText = "Name"
        Me.memberName.Name = "memberName"
        Me.memberName.ReadOnly = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(42, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Group: "
        '
        'TxtBxGroupName
        '
        Me.TxtBxGroupName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxGroupName.Location = New System.Drawing.Point(60, 12)
        Me.TxtBxGroupName.Name = "TxtBxGroupName"
        Me.TxtBxGroupName.ReadOnly = True
        Me.TxtBxGroupName.Size = New System.Drawing.Size(318, 20)
        Me.TxtBxGroupName.TabIndex = 3
        '
        'LblCount
        '
        Me.LblCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LblCount.AutoSize = True
        Me.LblCount.Location = New System.Drawing.Point(12, 382)
        Me.LblCount.Name = "LblCount"
        Me.LblCount.Size = New System.Drawing.Size(61, 13)
        Me.LblCount.TabIndex = 4
        Me.LblCount.Text = "Count: N/A"
        '
        'FrmAzureGroupMembersDisplayer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(390, 420)
        Me.ControlBox = False
        Me.Controls.Add(Me.LblCount)
        Me.Controls.Add(Me.TxtBxGroupName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.DgvMembers)
        Me.Controls.Add(Me.BtnClose)
        Me.MinimumSize = New System.Drawing.Size(292, 204)
        Me.Name = "FrmAzureGroupMembersDisplayer"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Group Members"
        CType(Me.DgvMembers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnClose As Button
    Friend WithEvents DgvMembers As DataGridView
    Friend WithEvents Label1 As Label
    Friend WithEvents TxtBxGroupName As TextBox
    Friend WithEvents memberName As DataGridViewTextBoxColumn
    Friend WithEvents LblCount As Label
End Class
