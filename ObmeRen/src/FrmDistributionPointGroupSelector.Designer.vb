Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmDistributionPointGroupSelector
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
        Me.dgvDpGroups = New System.Windows.Forms.DataGridView()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.GroupSelected = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.GroupName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupMemberCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.dgvDpGroups, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvDpGroups
        '
        Me.dgvDpGroups.AllowUserToAddRows = False
        Me.dgvDpGroups.AllowUserToDeleteRows = False
        Me.dgvDpGroups.AllowUserToResizeRows = False
        Me.dgvDpGroups.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgvDpGroups.BackgroundColor = System.Drawing.SystemColors.Window
        Me.dgvDpGroups.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvDpGroups.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.GroupSelected, Me.GroupName, Me.GroupDescription, Me.GroupMemberCount})
        Me.dgvDpGroups.Location = New System.Drawing.Point(12, 25)
        Me.dgvDpGroups.Name = "dgvDpGroups"
        Me.dgvDpGroups.ReadOnly = True
        Me.dgvDpGroups.RowHeadersVisible = False
        Me.dgvDpGroups.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvDpGroups.Size = New System.Drawing.Size(580, 145)
        Me.dgvDpGroups.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 9)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(563, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Select distribution  point groups that will host the content. By default, package" & _
    "s will be distibuted to all DPs individually."
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(517, 176)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(436, 176)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 2
        Me.btnOk.Text = "&Ok"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'GroupSelected
        '
        Me.GroupSelected.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCellsExceptHeader
        Me.GroupSelected.HeaderText = ""
        Me.GroupSelected.Name = "GroupSelected"
        Me.GroupSelected.ReadOnly = True
        Me.GroupSelected.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.GroupSelected.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.GroupSelected.Width = 5
        '
        'GroupName
        '
        Me.GroupName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.GroupName.FillWeight = 25.0!
        Me.GroupName.HeaderText = "Name"
        Me.GroupName.Name = "GroupName"
        Me.GroupName.ReadOnly = True
        Me.GroupName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'GroupDescription
        '
        Me.GroupDescription.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.GroupDescription.FillWeight = 55.0!
        Me.GroupDescription.HeaderText = "Description"
        Me.GroupDescription.Name = "GroupDescription"
        Me.GroupDescription.ReadOnly = True
        '
        'GroupMemberCount
        '
        Me.GroupMemberCount.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.GroupMemberCount.FillWeight = 20.0!
        Me.GroupMemberCount.HeaderText = "Member Count"
        Me.GroupMemberCount.Name = "GroupMemberCount"
        Me.GroupMemberCount.ReadOnly = True
        '
        'FrmDistributionPointGroupSelector
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(604, 234)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.dgvDpGroups)
        Me.MinimumSize = New System.Drawing.Size(620, 250)
        Me.Name = "FrmDistributionPointGroupSelector"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Distribution Point Groups"
        CType(Me.dgvDpGroups, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dgvDpGroups As System.Windows.Forms.DataGridView
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents GroupSelected As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents GroupName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents GroupDescription As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents GroupMemberCount As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
End Namespace
