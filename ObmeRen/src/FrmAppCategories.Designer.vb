Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmAppCategories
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.LblTitle = New System.Windows.Forms.Label()
        Me.DgvCategories = New System.Windows.Forms.DataGridView()
        Me.CategoryId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CategoryName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BtnRemoveCategories = New System.Windows.Forms.Button()
        CType(Me.DgvCategories, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnClose
        '
        Me.BtnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnClose.Location = New System.Drawing.Point(392, 328)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(75, 23)
        Me.BtnClose.TabIndex = 3
        Me.BtnClose.Text = "&Close"
        Me.BtnClose.UseVisualStyleBackColor = True
        '
        'LblTitle
        '
        Me.LblTitle.AutoSize = True
        Me.LblTitle.Location = New System.Drawing.Point(12, 9)
        Me.LblTitle.Name = "LblTitle"
        Me.LblTitle.Size = New System.Drawing.Size(179, 13)
        Me.LblTitle.TabIndex = 0
        Me.LblTitle.Text = "Showing categories associated with:"
        '
        'DgvCategories
        '
        Me.DgvCategories.AllowUserToAddRows = False
        Me.DgvCategories.AllowUserToDeleteRows = False
        Me.DgvCategories.AllowUserToOrderColumns = True
        Me.DgvCategories.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvCategories.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DgvCategories.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DgvCategories.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvCategories.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.CategoryId, Me.CategoryName})
        Me.DgvCategories.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.DgvCategories.Location = New System.Drawing.Point(12, 52)
        Me.DgvCategories.Name = "DgvCategories"
        Me.DgvCategories.RowHeadersVisible = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvCategories.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DgvCategories.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvCategories.Size = New System.Drawing.Size(455, 270)
        Me.DgvCategories.TabIndex = 1
        '
        'CategoryId
        '
        Me.CategoryId.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.CategoryId.HeaderText = "Id"
        Me.CategoryId.Name = "CategoryId"
        Me.CategoryId.ReadOnly = True
        Me.CategoryId.Width = 41
        '
        'CategoryName
        '
        Me.CategoryName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CategoryName.HeaderText = "Name"
        Me.CategoryName.Name = "CategoryName"
        Me.CategoryName.ReadOnly = True
        '
        'BtnRemoveCategories
        '
        Me.BtnRemoveCategories.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnRemoveCategories.Enabled = False
        Me.BtnRemoveCategories.Location = New System.Drawing.Point(12, 328)
        Me.BtnRemoveCategories.Name = "BtnRemoveCategories"
        Me.BtnRemoveCategories.Size = New System.Drawing.Size(111, 23)
        Me.BtnRemoveCategories.TabIndex = 2
        Me.BtnRemoveCategories.Text = "Remove Categories"
        Me.BtnRemoveCategories.UseVisualStyleBackColor = True
        '
        'FrmAppCategories
        '
        Me.AcceptButton = Me.BtnClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnClose
        Me.ClientSize = New System.Drawing.Size(479, 363)
        Me.ControlBox = False
        Me.Controls.Add(Me.BtnRemoveCategories)
        Me.Controls.Add(Me.DgvCategories)
        Me.Controls.Add(Me.LblTitle)
        Me.Controls.Add(Me.BtnClose)
        Me.MinimumSize = New System.Drawing.Size(380, 400)
        Me.Name = "FrmAppCategories"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Application Categories"
        CType(Me.DgvCategories, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnClose As Button
    Friend WithEvents LblTitle As Label
    Friend WithEvents DgvCategories As DataGridView
    Friend WithEvents CategoryId As DataGridViewTextBoxColumn
    Friend WithEvents CategoryName As DataGridViewTextBoxColumn
    Friend WithEvents BtnRemoveCategories As Button
End Class
End Namespace
