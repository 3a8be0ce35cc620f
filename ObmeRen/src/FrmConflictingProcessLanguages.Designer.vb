Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmConflictingProcessLanguages
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.TxtBxFilter = New System.Windows.Forms.TextBox()
        Me.BindingSource1 = New System.Windows.Forms.BindingSource(Me.components)
        Me.DataSet1 = New System.Data.DataSet()
        Me.BtnAddLanguages = New System.Windows.Forms.Button()
        Me.BtnRemoveLanguages = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CmbBxDefaultLanguage = New System.Windows.Forms.ComboBox()
        Me.DgvAvailableLanguages = New System.Windows.Forms.DataGridView()
        Me.Language = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cultureInfoObj = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DgvSelectedLanguages = New System.Windows.Forms.DataGridView()
        Me.SelectedLanguage = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SelectedCultureInfoObj = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BindingSource2 = New System.Windows.Forms.BindingSource(Me.components)
        Me.BtnRemoveFilter = New System.Windows.Forms.Button()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DgvAvailableLanguages, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DgvSelectedLanguages, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BindingSource2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(549, 383)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 8
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Enabled = False
        Me.BtnOk.Location = New System.Drawing.Point(468, 383)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 7
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'TxtBxFilter
        '
        Me.TxtBxFilter.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TxtBxFilter.Location = New System.Drawing.Point(12, 12)
        Me.TxtBxFilter.Margin = New System.Windows.Forms.Padding(3, 3, 0, 3)
        Me.TxtBxFilter.Name = "TxtBxFilter"
        Me.TxtBxFilter.Size = New System.Drawing.Size(210, 20)
        Me.TxtBxFilter.TabIndex = 0
        '
        'BindingSource1
        '
        Me.BindingSource1.DataSource = Me.DataSet1
        Me.BindingSource1.Position = 0
        '
        'DataSet1
        '
        Me.DataSet1.DataSetName = "NewDataSet"
        '
        'BtnAddLanguages
        '
        Me.BtnAddLanguages.Enabled = False
        Me.BtnAddLanguages.Location = New System.Drawing.Point(249, 61)
        Me.BtnAddLanguages.Name = "BtnAddLanguages"
        Me.BtnAddLanguages.Size = New System.Drawing.Size(135, 23)
        Me.BtnAddLanguages.TabIndex = 2
        Me.BtnAddLanguages.Text = "&Add >>"
        Me.BtnAddLanguages.UseVisualStyleBackColor = True
        '
        'BtnRemoveLanguages
        '
        Me.BtnRemoveLanguages.Enabled = False
        Me.BtnRemoveLanguages.Location = New System.Drawing.Point(249, 90)
        Me.BtnRemoveLanguages.Name = "BtnRemoveLanguages"
        Me.BtnRemoveLanguages.Size = New System.Drawing.Size(135, 23)
        Me.BtnRemoveLanguages.TabIndex = 3
        Me.BtnRemoveLanguages.Text = "<< &Remove"
        Me.BtnRemoveLanguages.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(290, 350)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Default language: "
        '
        'CmbBxDefaultLanguage
        '
        Me.CmbBxDefaultLanguage.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmbBxDefaultLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbBxDefaultLanguage.FormattingEnabled = True
        Me.CmbBxDefaultLanguage.Location = New System.Drawing.Point(390, 347)
        Me.CmbBxDefaultLanguage.Name = "CmbBxDefaultLanguage"
        Me.CmbBxDefaultLanguage.Size = New System.Drawing.Size(231, 21)
        Me.CmbBxDefaultLanguage.TabIndex = 6
        '
        'DgvAvailableLanguages
        '
        Me.DgvAvailableLanguages.AllowUserToAddRows = False
        Me.DgvAvailableLanguages.AllowUserToDeleteRows = False
        Me.DgvAvailableLanguages.AllowUserToResizeColumns = False
        Me.DgvAvailableLanguages.AllowUserToResizeRows = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvAvailableLanguages.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DgvAvailableLanguages.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.DgvAvailableLanguages.AutoGenerateColumns = False
        Me.DgvAvailableLanguages.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvAvailableLanguages.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Language, Me.cultureInfoObj})
        Me.DgvAvailableLanguages.DataSource = Me.BindingSource1
        Me.DgvAvailableLanguages.Location = New System.Drawing.Point(12, 38)
        Me.DgvAvailableLanguages.Name = "DgvAvailableLanguages"
        Me.DgvAvailableLanguages.ReadOnly = True
        Me.DgvAvailableLanguages.RowHeadersVisible = False
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvAvailableLanguages.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.DgvAvailableLanguages.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvAvailableLanguages.Size = New System.Drawing.Size(231, 303)
        Me.DgvAvailableLanguages.TabIndex = 1
        '
        'Language
        '
        Me.Language.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Language.DataPropertyName = "displayName"
        Me.Language.HeaderText = "Language"
        Me.Language.Name = "Language"
        Me.Language.ReadOnly = True
        '
        'cultureInfoObj
        '
        Me.cultureInfoObj.DataPropertyName = "cultureInfoObj"
        Me.cultureInfoObj.HeaderText = "Culture"
        Me.cultureInfoObj.Name = "cultureInfoObj"
        Me.cultureInfoObj.ReadOnly = True
        Me.cultureInfoObj.Visible = False
        '
        'DgvSelectedLanguages
        '
        Me.DgvSelectedLanguages.AllowUserToAddRows = False
        Me.DgvSelectedLanguages.AllowUserToDeleteRows = False
        Me.DgvSelectedLanguages.AllowUserToResizeColumns = False
        Me.DgvSelectedLanguages.AllowUserToResizeRows = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvSelectedLanguages.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        Me.DgvSelectedLanguages.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DgvSelectedLanguages.AutoGenerateColumns = False
        Me.DgvSelectedLanguages.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvSelectedLanguages.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.SelectedLanguage, Me.SelectedCultureInfoObj})
        Me.DgvSelectedLanguages.DataSource = Me.BindingSource2
        Me.DgvSelectedLanguages.Location = New System.Drawing.Point(390, 38)
        Me.DgvSelectedLanguages.Name = "DgvSelectedLanguages"
        Me.DgvSelectedLanguages.ReadOnly = True
        Me.DgvSelectedLanguages.RowHeadersVisible = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvSelectedLanguages.RowsDefaultCellStyle = DataGridViewCellStyle5
        Me.DgvSelectedLanguages.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvSelectedLanguages.Size = New System.Drawing.Size(234, 303)
        Me.DgvSelectedLanguages.TabIndex = 4
        '
        'SelectedLanguage
        '
        Me.SelectedLanguage.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.SelectedLanguage.DataPropertyName = "displayName"
        Me.SelectedLanguage.HeaderText = "Language"
        Me.SelectedLanguage.Name = "SelectedLanguage"
        Me.SelectedLanguage.ReadOnly = True
        '
        'SelectedCultureInfoObj
        '
        Me.SelectedCultureInfoObj.DataPropertyName = "cultureInfoObj"
        Me.SelectedCultureInfoObj.HeaderText = "CultureInfoObj"
        Me.SelectedCultureInfoObj.Name = "SelectedCultureInfoObj"
        Me.SelectedCultureInfoObj.ReadOnly = True
        Me.SelectedCultureInfoObj.Visible = False
        '
        'BindingSource2
        '
        Me.BindingSource2.DataSource = Me.DataSet1
        Me.BindingSource2.Position = 0
        '
        'BtnRemoveFilter
        '
        Me.BtnRemoveFilter.BackgroundImage = My.Resources.Resources.SearchIcon_64_64
        Me.BtnRemoveFilter.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.BtnRemoveFilter.Enabled = False
        Me.BtnRemoveFilter.Location = New System.Drawing.Point(221, 11)
        Me.BtnRemoveFilter.Margin = New System.Windows.Forms.Padding(0, 3, 3, 3)
        Me.BtnRemoveFilter.Name = "BtnRemoveFilter"
        Me.BtnRemoveFilter.Size = New System.Drawing.Size(22, 22)
        Me.BtnRemoveFilter.TabIndex = 9
        Me.BtnRemoveFilter.UseVisualStyleBackColor = True
        '
        'FrmConflictingProcessLanguages
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(636, 418)
        Me.ControlBox = False
        Me.Controls.Add(Me.BtnRemoveFilter)
        Me.Controls.Add(Me.DgvSelectedLanguages)
        Me.Controls.Add(Me.DgvAvailableLanguages)
        Me.Controls.Add(Me.CmbBxDefaultLanguage)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BtnRemoveLanguages)
        Me.Controls.Add(Me.BtnAddLanguages)
        Me.Controls.Add(Me.TxtBxFilter)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "FrmConflictingProcessLanguages"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Language"
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DgvAvailableLanguages, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DgvSelectedLanguages, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BindingSource2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnCancel As Button
    Friend WithEvents BtnOk As Button
    Friend WithEvents TxtBxFilter As TextBox
    Friend WithEvents BtnAddLanguages As Button
    Friend WithEvents BtnRemoveLanguages As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents CmbBxDefaultLanguage As ComboBox
    Friend WithEvents BindingSource1 As BindingSource
    Friend WithEvents DataSet1 As DataSet
    Friend WithEvents DgvAvailableLanguages As DataGridView
    Friend WithEvents DgvSelectedLanguages As DataGridView
    Friend WithEvents Language As DataGridViewTextBoxColumn
    Friend WithEvents cultureInfoObj As DataGridViewTextBoxColumn
    Friend WithEvents BindingSource2 As BindingSource
    Friend WithEvents SelectedLanguage As DataGridViewTextBoxColumn
    Friend WithEvents SelectedCultureInfoObj As DataGridViewTextBoxColumn
    Friend WithEvents BtnRemoveFilter As Button
End Class
End Namespace
