<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmAzureGroupSelector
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
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.DgvAzureGroups = New System.Windows.Forms.DataGridView()
        Me.Selected = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.GroupName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CreatedDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BindingSource1 = New System.Windows.Forms.BindingSource(Me.components)
        Me.DataSet1 = New System.Data.DataSet()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.BtnReload = New System.Windows.Forms.Button()
        Me.DgvAllGroup = New System.Windows.Forms.DataGridView()
        Me.AllGroupSelected = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.AllGroupName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BtnLoadMore = New System.Windows.Forms.Button()
        Me.TxtBxNameFilter = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxtBxDescriptionFilter = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.LblNotice = New System.Windows.Forms.Label()
        Me.CmbBxStringOperators = New System.Windows.Forms.ComboBox()
        Me.TxtBxSearch = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.BtnSearch = New System.Windows.Forms.Button()
        CType(Me.DgvAzureGroups, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DgvAllGroup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(582, 474)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 8
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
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
        'DgvAzureGroups
        '
        Me.DgvAzureGroups.AllowUserToAddRows = False
        Me.DgvAzureGroups.AllowUserToDeleteRows = False
        Me.DgvAzureGroups.AllowUserToOrderColumns = True
        Me.DgvAzureGroups.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvAzureGroups.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DgvAzureGroups.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DgvAzureGroups.AutoGenerateColumns = False
        Me.DgvAzureGroups.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvAzureGroups.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Selected, Me.GroupName, Me.GroupDescription, Me.CreatedDate, Me.GroupId})
        Me.DgvAzureGroups.DataSource = Me.BindingSource1
        Me.DgvAzureGroups.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.DgvAzureGroups.EnableHeadersVisualStyles = False
        Me.DgvAzureGroups.Location = New System.Drawing.Point(12, 172)
        Me.DgvAzureGroups.Name = "DgvAzureGroups"
        Me.DgvAzureGroups.RowHeadersVisible = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvAzureGroups.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DgvAzureGroups.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvAzureGroups.Size = New System.Drawing.Size(645, 222)
        Me.DgvAzureGroups.StandardTab = True
        Me.DgvAzureGroups.TabIndex = 5
        '
        'Selected
        '
        Me.Selected.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.Selected.DataPropertyName = "Selected"
        Me.Selected.FillWeight = 10.0!
        Me.Selected.HeaderText = "Selected"
        Me.Selected.Name = "Selected"
        Me.Selected.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.Selected.Width = 74
        '
        'GroupName
        '
        Me.GroupName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.GroupName.DataPropertyName = "GroupName"
        Me.GroupName.FillWeight = 50.0!
        Me.GroupName.HeaderText = "Name"
        Me.GroupName.Name = "GroupName"
        Me.GroupName.ReadOnly = True
        '
        'GroupDescription
        '
        Me.GroupDescription.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.GroupDescription.DataPropertyName = "GroupDescription"
        Me.GroupDescription.HeaderText = "Description"
        Me.GroupDescription.Name = "GroupDescription"
        Me.GroupDescription.ReadOnly = True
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
        'GroupId
        '
        Me.GroupId.DataPropertyName = "GroupId"
        Me.GroupId.FillWeight = 25.0!
        Me.GroupId.HeaderText = "Id"
        Me.GroupId.Name = "GroupId"
        Me.GroupId.ReadOnly = True
        Me.GroupId.Visible = False
        Me.GroupId.Width = 129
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
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(125, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Select at least one group"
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
        'DgvAllGroup
        '
        Me.DgvAllGroup.AllowUserToAddRows = False
        Me.DgvAllGroup.AllowUserToDeleteRows = False
        Me.DgvAllGroup.AllowUserToResizeRows = False
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvAllGroup.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle3
        Me.DgvAllGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DgvAllGroup.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvAllGroup.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.AllGroupSelected, Me.AllGroupName})
        Me.DgvAllGroup.EnableHeadersVisualStyles = False
        Me.DgvAllGroup.Location = New System.Drawing.Point(12, 400)
        Me.DgvAllGroup.MultiSelect = False
        Me.DgvAllGroup.Name = "DgvAllGroup"
        Me.DgvAllGroup.RowHeadersVisible = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvAllGroup.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.DgvAllGroup.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvAllGroup.Size = New System.Drawing.Size(645, 64)
        Me.DgvAllGroup.StandardTab = True
        Me.DgvAllGroup.TabIndex = 6
        '
        'AllGroupSelected
        '
        Me.AllGroupSelected.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.AllGroupSelected.FillWeight = 7.0!
        Me.AllGroupSelected.HeaderText = "Selected"
        Me.AllGroupSelected.Name = "AllGroupSelected"
        Me.AllGroupSelected.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.AllGroupSelected.Width = 55
        '
        'AllGroupName
        '
        Me.AllGroupName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.AllGroupName.HeaderText = "Name"
        Me.AllGroupName.Name = "AllGroupName"
        Me.AllGroupName.ReadOnly = True
        Me.AllGroupName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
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
        'TxtBxNameFilter
        '
        Me.TxtBxNameFilter.Location = New System.Drawing.Point(72, 20)
        Me.TxtBxNameFilter.Name = "TxtBxNameFilter"
        Me.TxtBxNameFilter.Size = New System.Drawing.Size(238, 20)
        Me.TxtBxNameFilter.TabIndex = 1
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
        'TxtBxDescriptionFilter
        '
        Me.TxtBxDescriptionFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxDescriptionFilter.Location = New System.Drawing.Point(407, 20)
        Me.TxtBxDescriptionFilter.Name = "TxtBxDescriptionFilter"
        Me.TxtBxDescriptionFilter.Size = New System.Drawing.Size(232, 20)
        Me.TxtBxDescriptionFilter.TabIndex = 3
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
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Filter Results "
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
        Me.GroupBox2.TabIndex = 3
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Search "
        '
        'LblNotice
        '
        Me.LblNotice.AutoSize = True
        Me.LblNotice.Location = New System.Drawing.Point(179, 43)
        Me.LblNotice.Name = "LblNotice"
        Me.LblNotice.Size = New System.Drawing.Size(360, 13)
        Me.LblNotice.TabIndex = 3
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
        Me.TxtBxSearch.TabIndex = 2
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
        'BtnSearch
        '
        Me.BtnSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnSearch.Enabled = False
        Me.BtnSearch.Location = New System.Drawing.Point(564, 18)
        Me.BtnSearch.Name = "BtnSearch"
        Me.BtnSearch.Size = New System.Drawing.Size(75, 23)
        Me.BtnSearch.TabIndex = 4
        Me.BtnSearch.Text = "&Search"
        Me.BtnSearch.UseVisualStyleBackColor = True
        '
        'FrmAzureGroupSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(669, 509)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.BtnLoadMore)
        Me.Controls.Add(Me.DgvAllGroup)
        Me.Controls.Add(Me.BtnReload)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.DgvAzureGroups)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.MinimumSize = New System.Drawing.Size(685, 435)
        Me.Name = "FrmAzureGroupSelector"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Azure Groups"
        CType(Me.DgvAzureGroups, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DgvAllGroup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BtnCancel As Button
    Friend WithEvents BtnOk As Button
    Friend WithEvents DgvAzureGroups As DataGridView
    Friend WithEvents Label1 As Label
    Friend WithEvents BtnReload As Button
    Friend WithEvents DgvAllGroup As DataGridView
    Friend WithEvents AllGroupSelected As DataGridViewCheckBoxColumn
    Friend WithEvents AllGroupName As DataGridViewTextBoxColumn
    Friend WithEvents BtnLoadMore As Button
    Friend WithEvents BindingSource1 As BindingSource
    Friend WithEvents DataSet1 As DataSet
    Friend WithEvents TxtBxNameFilter As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents TxtBxDescriptionFilter As TextBox
    Friend WithEvents Selected As DataGridViewCheckBoxColumn
    Friend WithEvents GroupName As DataGridViewTextBoxColumn
    Friend WithEvents GroupDescription As DataGridViewTextBoxColumn
    Friend WithEvents CreatedDate As DataGridViewTextBoxColumn
    Friend WithEvents GroupId As DataGridViewTextBoxColumn
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents TxtBxSearch As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents BtnSearch As Button
    Friend WithEvents CmbBxStringOperators As ComboBox
    Friend WithEvents LblNotice As Label
End Class
