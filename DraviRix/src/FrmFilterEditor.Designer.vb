<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmFilterEditor
    Inherits System.Windows.Forms.Form

    'Der Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.LblNotice = New System.Windows.Forms.Label()
        Me.CmbBxStringOperators = New System.Windows.Forms.ComboBox()
        Me.TxtBxSearch = New System.Windows.Forms.TextBox()
        Me.BtnSearch = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.TxtBxNameFilter = New System.Windows.Forms.TextBox()
        Me.TxtBxDescriptionFilter = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.BtnLoadMore = New System.Windows.Forms.Button()
        Me.BtnReload = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.DataSet1 = New System.Data.DataSet()
        Me.BindingSource1 = New System.Windows.Forms.BindingSource(Me.components)
        Me.DgvAzureFilters = New System.Windows.Forms.DataGridView()
        Me.FilterName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FilterDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FilterRule = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CreatedDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FilterPlatform = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FilterId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DgvAzureFilters, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LblNotice
        '
        Me.LblNotice.AutoSize = True
        Me.LblNotice.Location = New System.Drawing.Point(179, 43)
        Me.LblNotice.Name = "LblNotice"
        Me.LblNotice.Size = New System.Drawing.Size(360, 13)
        Me.LblNotice.TabIndex = 2
        Me.LblNotice.Text = "It uses an index that might not be up-to-date with recent changes to groups"
        Me.LblNotice.Visible = False
        '
        'CmbBxStringOperators
        '
        Me.CmbBxStringOperators.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbBxStringOperators.FormattingEnabled = True
        Me.CmbBxStringOperators.Items.AddRange(New Object() {"Contains", "Starts with"})
        Me.CmbBxStringOperators.Location = New System.Drawing.Point(84, 20)
        Me.CmbBxStringOperators.Name = "CmbBxStringOperators"
        Me.CmbBxStringOperators.Size = New System.Drawing.Size(92, 21)
        Me.CmbBxStringOperators.TabIndex = 1
        '
        'TxtBxSearch
        '
        Me.TxtBxSearch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxSearch.Location = New System.Drawing.Point(182, 20)
        Me.TxtBxSearch.Name = "TxtBxSearch"
        Me.TxtBxSearch.Size = New System.Drawing.Size(376, 20)
        Me.TxtBxSearch.TabIndex = 4
        '
        'BtnSearch
        '
        Me.BtnSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnSearch.Enabled = False
        Me.BtnSearch.Location = New System.Drawing.Point(564, 18)
        Me.BtnSearch.Name = "BtnSearch"
        Me.BtnSearch.Size = New System.Drawing.Size(75, 23)
        Me.BtnSearch.TabIndex = 3
        Me.BtnSearch.Text = "&Search"
        Me.BtnSearch.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.LblNotice)
        Me.GroupBox2.Controls.Add(Me.CmbBxStringOperators)
        Me.GroupBox2.Controls.Add(Me.TxtBxSearch)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.BtnSearch)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 41)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(645, 67)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Search "
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 23)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Display Name"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.TxtBxNameFilter)
        Me.GroupBox1.Controls.Add(Me.TxtBxDescriptionFilter)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 114)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(645, 52)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Filter Results "
        '
        'TxtBxNameFilter
        '
        Me.TxtBxNameFilter.Location = New System.Drawing.Point(72, 20)
        Me.TxtBxNameFilter.Name = "TxtBxNameFilter"
        Me.TxtBxNameFilter.Size = New System.Drawing.Size(238, 20)
        Me.TxtBxNameFilter.TabIndex = 1
        '
        'TxtBxDescriptionFilter
        '
        Me.TxtBxDescriptionFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxDescriptionFilter.Location = New System.Drawing.Point(407, 20)
        Me.TxtBxDescriptionFilter.Name = "TxtBxDescriptionFilter"
        Me.TxtBxDescriptionFilter.Size = New System.Drawing.Size(232, 20)
        Me.TxtBxDescriptionFilter.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 23)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 13)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Name like: "
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(316, 23)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(85, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Description like: "
        '
        'BtnLoadMore
        '
        Me.BtnLoadMore.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnLoadMore.Enabled = False
        Me.BtnLoadMore.Location = New System.Drawing.Point(501, 12)
        Me.BtnLoadMore.Name = "BtnLoadMore"
        Me.BtnLoadMore.Size = New System.Drawing.Size(75, 23)
        Me.BtnLoadMore.TabIndex = 1
        Me.BtnLoadMore.Text = "&Load more"
        Me.BtnLoadMore.UseVisualStyleBackColor = True
        '
        'BtnReload
        '
        Me.BtnReload.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnReload.Enabled = False
        Me.BtnReload.Location = New System.Drawing.Point(582, 12)
        Me.BtnReload.Name = "BtnReload"
        Me.BtnReload.Size = New System.Drawing.Size(75, 23)
        Me.BtnReload.TabIndex = 2
        Me.BtnReload.Text = "&Reload"
        Me.BtnReload.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(155, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Select a filter from the list below"
        '
        'DataSet1
        '
        Me.DataSet1.DataSetName = "NewDataSet"
        '
        'BindingSource1
        '
        Me.BindingSource1.DataSource = Me.DataSet1
        Me.BindingSource1.Position = 0
        '
        'DgvAzureFilters
        '
        Me.DgvAzureFilters.AllowUserToAddRows = False
        Me.DgvAzureFilters.AllowUserToDeleteRows = False
        Me.DgvAzureFilters.AllowUserToOrderColumns = True
        Me.DgvAzureFilters.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvAzureFilters.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DgvAzureFilters.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DgvAzureFilters.AutoGenerateColumns = False
        Me.DgvAzureFilters.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvAzureFilters.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.FilterName, Me.FilterDescription, Me.FilterRule, Me.CreatedDate, Me.FilterPlatform, Me.FilterId})
        Me.DgvAzureFilters.DataSource = Me.BindingSource1
        Me.DgvAzureFilters.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.DgvAzureFilters.EnableHeadersVisualStyles = False
        Me.DgvAzureFilters.Location = New System.Drawing.Point(12, 172)
        Me.DgvAzureFilters.MultiSelect = False
        Me.DgvAzureFilters.Name = "DgvAzureFilters"
        Me.DgvAzureFilters.ReadOnly = True
        Me.DgvAzureFilters.RowHeadersVisible = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvAzureFilters.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DgvAzureFilters.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvAzureFilters.Size = New System.Drawing.Size(645, 296)
        Me.DgvAzureFilters.TabIndex = 6
        '
        'FilterName
        '
        Me.FilterName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.FilterName.DataPropertyName = "FilterName"
        Me.FilterName.FillWeight = 50.0!
        Me.FilterName.HeaderText = "Name"
        Me.FilterName.Name = "FilterName"
        Me.FilterName.ReadOnly = True
        '
        'FilterDescription
        '
        Me.FilterDescription.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.FilterDescription.DataPropertyName = "FilterDescription"
        Me.FilterDescription.HeaderText = "Description"
        Me.FilterDescription.Name = "FilterDescription"
        Me.FilterDescription.ReadOnly = True
        '
        'FilterRule
        '
        Me.FilterRule.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.FilterRule.DataPropertyName = "FilterRule"
        Me.FilterRule.HeaderText = "Rule"
        Me.FilterRule.Name = "FilterRule"
        Me.FilterRule.ReadOnly = True
        '
        'CreatedDate
        '
        Me.CreatedDate.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.CreatedDate.DataPropertyName = "CreatedDate"
        Me.CreatedDate.FillWeight = 20.0!
        Me.CreatedDate.HeaderText = "Created"
        Me.CreatedDate.Name = "CreatedDate"
        Me.CreatedDate.ReadOnly = True
        Me.CreatedDate.Width = 69
        '
        'FilterPlatform
        '
        Me.FilterPlatform.DataPropertyName = "FilterPlatform"
        Me.FilterPlatform.HeaderText = "Platform"
        Me.FilterPlatform.Name = "FilterPlatform"
        Me.FilterPlatform.ReadOnly = True
        Me.FilterPlatform.Visible = False
        '
        'FilterId
        '
        Me.FilterId.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.FilterId.DataPropertyName = "FilterId"
        Me.FilterId.FillWeight = 25.0!
        Me.FilterId.HeaderText = "Id"
        Me.FilterId.Name = "FilterId"
        Me.FilterId.ReadOnly = True
        Me.FilterId.Visible = False
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Location = New System.Drawing.Point(501, 474)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 7
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(582, 474)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 0
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'FrmFilterEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(669, 509)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.BtnLoadMore)
        Me.Controls.Add(Me.BtnReload)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.DgvAzureFilters)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.MinimumSize = New System.Drawing.Size(685, 435)
        Me.Name = "FrmFilterEditor"
        Me.ShowIcon = False
        Me.Text = "Select Intune Filters"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DgvAzureFilters, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblNotice As Label
    Friend WithEvents CmbBxStringOperators As ComboBox
    Friend WithEvents TxtBxSearch As TextBox
    Friend WithEvents BtnSearch As Button
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label4 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents TxtBxNameFilter As TextBox
    Friend WithEvents TxtBxDescriptionFilter As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents BtnLoadMore As Button
    Friend WithEvents BtnReload As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents DataSet1 As DataSet
    Friend WithEvents BindingSource1 As BindingSource
    Friend WithEvents DgvAzureFilters As DataGridView
    Friend WithEvents BtnOk As Button
    Friend WithEvents BtnCancel As Button
    Friend WithEvents FilterName As DataGridViewTextBoxColumn
    Friend WithEvents FilterDescription As DataGridViewTextBoxColumn
    Friend WithEvents FilterRule As DataGridViewTextBoxColumn
    Friend WithEvents CreatedDate As DataGridViewTextBoxColumn
    Friend WithEvents FilterPlatform As DataGridViewTextBoxColumn
    Friend WithEvents FilterId As DataGridViewTextBoxColumn
End Class
