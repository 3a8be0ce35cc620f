Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmUpdatesModificationWizard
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
        Me.ChkBxEnabledProductsOnly = New System.Windows.Forms.CheckBox()
        Me.DgvUpdates = New System.Windows.Forms.DataGridView()
        Me.ColSelected = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.ColTitle = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColVendor = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColProduct = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColState = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.LblModification = New System.Windows.Forms.Label()
        Me.CmbBxModification = New System.Windows.Forms.ComboBox()
        Me.BtnApply = New System.Windows.Forms.Button()
        Me.LblResult = New System.Windows.Forms.Label()
        Me.BtnClose = New System.Windows.Forms.Button()
        CType(Me.DgvUpdates, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ChkBxEnabledProductsOnly
        '
        Me.ChkBxEnabledProductsOnly.AutoSize = True
        Me.ChkBxEnabledProductsOnly.Location = New System.Drawing.Point(12, 12)
        Me.ChkBxEnabledProductsOnly.Name = "ChkBxEnabledProductsOnly"
        Me.ChkBxEnabledProductsOnly.TabIndex = 0
        Me.ChkBxEnabledProductsOnly.Text = "Show only the updates of enabled products"
        '
        'DgvUpdates
        '
        Me.DgvUpdates.AllowUserToAddRows = False
        Me.DgvUpdates.AllowUserToDeleteRows = False
        Me.DgvUpdates.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColSelected, Me.ColTitle, Me.ColVendor, Me.ColProduct, Me.ColState})
        Me.DgvUpdates.Location = New System.Drawing.Point(12, 38)
        Me.DgvUpdates.Name = "DgvUpdates"
        Me.DgvUpdates.RowHeadersVisible = False
        Me.DgvUpdates.Size = New System.Drawing.Size(760, 330)
        Me.DgvUpdates.TabIndex = 1
        '
        'ColSelected
        '
        Me.ColSelected.HeaderText = ""
        Me.ColSelected.Name = "Selected"
        Me.ColSelected.Width = 30
        '
        'ColTitle
        '
        Me.ColTitle.HeaderText = "Title"
        Me.ColTitle.Name = "Title"
        Me.ColTitle.ReadOnly = True
        Me.ColTitle.Width = 330
        '
        'ColVendor
        '
        Me.ColVendor.HeaderText = "Vendor"
        Me.ColVendor.Name = "Vendor"
        Me.ColVendor.ReadOnly = True
        Me.ColVendor.Width = 130
        '
        'ColProduct
        '
        Me.ColProduct.HeaderText = "Product"
        Me.ColProduct.Name = "Product"
        Me.ColProduct.ReadOnly = True
        Me.ColProduct.Width = 150
        '
        'ColState
        '
        Me.ColState.HeaderText = "State"
        Me.ColState.Name = "State"
        Me.ColState.ReadOnly = True
        Me.ColState.Width = 100
        '
        'LblModification
        '
        Me.LblModification.AutoSize = True
        Me.LblModification.Location = New System.Drawing.Point(12, 382)
        Me.LblModification.Name = "LblModification"
        Me.LblModification.Text = "Modification:"
        '
        'CmbBxModification
        '
        Me.CmbBxModification.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbBxModification.Location = New System.Drawing.Point(90, 378)
        Me.CmbBxModification.Name = "CmbBxModification"
        Me.CmbBxModification.Size = New System.Drawing.Size(150, 21)
        Me.CmbBxModification.TabIndex = 2
        '
        'BtnApply
        '
        Me.BtnApply.Location = New System.Drawing.Point(250, 377)
        Me.BtnApply.Name = "BtnApply"
        Me.BtnApply.Size = New System.Drawing.Size(75, 23)
        Me.BtnApply.TabIndex = 3
        Me.BtnApply.Text = "&Apply"
        '
        'LblResult
        '
        Me.LblResult.Location = New System.Drawing.Point(12, 410)
        Me.LblResult.Name = "LblResult"
        Me.LblResult.Size = New System.Drawing.Size(679, 60)
        '
        'BtnClose
        '
        Me.BtnClose.Location = New System.Drawing.Point(697, 447)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(75, 23)
        Me.BtnClose.TabIndex = 4
        Me.BtnClose.Text = "&Close"
        '
        'FrmUpdatesModificationWizard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 482)
        Me.Controls.Add(Me.ChkBxEnabledProductsOnly)
        Me.Controls.Add(Me.DgvUpdates)
        Me.Controls.Add(Me.LblModification)
        Me.Controls.Add(Me.CmbBxModification)
        Me.Controls.Add(Me.BtnApply)
        Me.Controls.Add(Me.LblResult)
        Me.Controls.Add(Me.BtnClose)
        Me.Name = "FrmUpdatesModificationWizard"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Modify Published Updates"
        CType(Me.DgvUpdates, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ChkBxEnabledProductsOnly As System.Windows.Forms.CheckBox
    Friend WithEvents DgvUpdates As System.Windows.Forms.DataGridView
    Friend WithEvents ColSelected As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents ColTitle As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColVendor As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColProduct As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents LblModification As System.Windows.Forms.Label
    Friend WithEvents CmbBxModification As System.Windows.Forms.ComboBox
    Friend WithEvents BtnApply As System.Windows.Forms.Button
    Friend WithEvents LblResult As System.Windows.Forms.Label
    Friend WithEvents BtnClose As System.Windows.Forms.Button
End Class
End Namespace
