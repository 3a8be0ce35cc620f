Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmIntuneAppCategorySelector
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
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.LblTitle = New System.Windows.Forms.Label()
        Me.DgvCategories = New System.Windows.Forms.DataGridView()
        Me.IsSelected = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.CategoryId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CategoryName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.LblWaiting = New System.Windows.Forms.Label()
        Me.BtnNewCategory = New System.Windows.Forms.Button()
        Me.BtnRefresh = New System.Windows.Forms.Button()
        CType(Me.DgvCategories, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(265, 470)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 0
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnOk.Location = New System.Drawing.Point(184, 470)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 1
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'LblTitle
        '
        Me.LblTitle.Location = New System.Drawing.Point(12, 9)
        Me.LblTitle.Name = "LblTitle"
        Me.LblTitle.Size = New System.Drawing.Size(266, 28)
        Me.LblTitle.TabIndex = 2
        Me.LblTitle.Text = "Showing categories for"
        '
        'DgvCategories
        '
        Me.DgvCategories.AllowUserToAddRows = False
        Me.DgvCategories.AllowUserToDeleteRows = False
        Me.DgvCategories.AllowUserToOrderColumns = True
        Me.DgvCategories.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Empty
        Me.DgvCategories.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DgvCategories.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DgvCategories.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvCategories.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.IsSelected, Me.CategoryId, Me.CategoryName})
        Me.DgvCategories.Location = New System.Drawing.Point(12, 40)
        Me.DgvCategories.Name = "DgvCategories"
        Me.DgvCategories.RowHeadersVisible = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Empty
        Me.DgvCategories.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DgvCategories.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvCategories.Size = New System.Drawing.Size(328, 424)
        Me.DgvCategories.TabIndex = 3
        Me.DgvCategories.TabStop = False
        '
        'IsSelected
        '
        Me.IsSelected.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.IsSelected.FillWeight = 15.0!
        Me.IsSelected.HeaderText = "Selected"
        Me.IsSelected.Name = "IsSelected"
        Me.IsSelected.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        '
        'CategoryId
        '
        Me.CategoryId.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CategoryId.FillWeight = 35.0!
        Me.CategoryId.HeaderText = "Id"
        Me.CategoryId.Name = "CategoryId"
        Me.CategoryId.ReadOnly = True
        Me.CategoryId.Visible = False
        '
        'CategoryName
        '
        Me.CategoryName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CategoryName.FillWeight = 60.0!
        Me.CategoryName.HeaderText = "Name"
        Me.CategoryName.Name = "CategoryName"
        Me.CategoryName.ReadOnly = True
        '
        'LblWaiting
        '
        Me.LblWaiting.AutoSize = True
        Me.LblWaiting.BackColor = System.Drawing.Color.LemonChiffon
        Me.LblWaiting.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblWaiting.Location = New System.Drawing.Point(120, 238)
        Me.LblWaiting.Name = "LblWaiting"
        Me.LblWaiting.Size = New System.Drawing.Size(111, 17)
        Me.LblWaiting.TabIndex = 4
        Me.LblWaiting.Text = "Collecting Data…"
        '
        'BtnNewCategory
        '
        Me.BtnNewCategory.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnNewCategory.Enabled = False
        Me.BtnNewCategory.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.BtnNewCategory.Location = New System.Drawing.Point(284, 9)
        Me.BtnNewCategory.Name = "BtnNewCategory"
        Me.BtnNewCategory.Size = New System.Drawing.Size(24, 24)
        Me.BtnNewCategory.TabIndex = 5
        Me.BtnNewCategory.Text = "+"
        Me.BtnNewCategory.UseVisualStyleBackColor = True
        '
        'BtnRefresh
        '
        Me.BtnRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnRefresh.Enabled = False
        Me.BtnRefresh.Image = My.Resources.Resources.refresh
        Me.BtnRefresh.Location = New System.Drawing.Point(314, 8)
        Me.BtnRefresh.Name = "BtnRefresh"
        Me.BtnRefresh.Size = New System.Drawing.Size(26, 26)
        Me.BtnRefresh.TabIndex = 6
        Me.BtnRefresh.UseVisualStyleBackColor = True
        '
        'FrmIntuneAppCategorySelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(352, 505)
        Me.Controls.Add(Me.BtnNewCategory)
        Me.Controls.Add(Me.BtnRefresh)
        Me.Controls.Add(Me.LblWaiting)
        Me.Controls.Add(Me.DgvCategories)
        Me.Controls.Add(Me.LblTitle)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.MinimumSize = New System.Drawing.Size(300, 150)
        Me.Name = "FrmIntuneAppCategorySelector"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Intune Category"
        CType(Me.DgvCategories, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnCancel As Button
    Friend WithEvents BtnOk As Button
    Friend WithEvents LblTitle As Label
    Friend WithEvents DgvCategories As DataGridView
    Friend WithEvents LblWaiting As Label
    Friend WithEvents BtnNewCategory As Button
    Friend WithEvents BtnRefresh As Button
    Friend WithEvents IsSelected As DataGridViewCheckBoxColumn
    Friend WithEvents CategoryId As DataGridViewTextBoxColumn
    Friend WithEvents CategoryName As DataGridViewTextBoxColumn
End Class
End Namespace
