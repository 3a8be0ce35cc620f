Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmSdpDetailsViewer
  Inherits System.Windows.Forms.Form

  'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

  'Requise par le Concepteur Windows Form
  Private components As System.ComponentModel.IContainer

  'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
  'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
  'Ne la modifiez pas à l'aide de l'éditeur de code.
  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Dim DataGridViewCellStyle379 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
    Dim DataGridViewCellStyle380 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
    Dim DataGridViewCellStyle381 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
    Dim DataGridViewCellStyle382 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSdpDetailsViewer))
    Me.BtnClose = New System.Windows.Forms.Button()
    Me.DgvSdp = New System.Windows.Forms.DataGridView()
    Me.BindingSource1 = New System.Windows.Forms.BindingSource(Me.components)
    Me.DataSet1 = New System.Data.DataSet()
    Me.LblHeader = New System.Windows.Forms.Label()
    Me.BtnExport = New System.Windows.Forms.Button()
    Me.CmbBxProducts = New System.Windows.Forms.ComboBox()
    Me.CmbBxVendors = New System.Windows.Forms.ComboBox()
    Me.TxtBxFilterTitle = New System.Windows.Forms.TextBox()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
    Me.CtxMnuPackages = New System.Windows.Forms.ContextMenuStrip(Me.components)
    Me.CtxMnuCopy = New System.Windows.Forms.ContextMenuStrip(Me.components)
    Me.Vendor = New System.Windows.Forms.DataGridViewTextBoxColumn()
    Me.Product = New System.Windows.Forms.DataGridViewTextBoxColumn()
    Me.Title = New System.Windows.Forms.DataGridViewTextBoxColumn()
    Me.Id = New System.Windows.Forms.DataGridViewTextBoxColumn()
    Me.Filename = New System.Windows.Forms.DataGridViewTextBoxColumn()
    Me.FileSize = New System.Windows.Forms.DataGridViewTextBoxColumn()
    Me.CommandLine = New System.Windows.Forms.DataGridViewTextBoxColumn()
    Me.DownloadUrl = New System.Windows.Forms.DataGridViewLinkColumn()
    Me.MoreInfoUrl = New System.Windows.Forms.DataGridViewLinkColumn()
    Me.Digest = New System.Windows.Forms.DataGridViewLinkColumn()
    Me.sdpObj = New System.Windows.Forms.DataGridViewTextBoxColumn()
    CType(Me.DgvSdp, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.TableLayoutPanel1.SuspendLayout()
    Me.SuspendLayout()
    '
    'BtnClose
    '
    Me.BtnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.BtnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.BtnClose.Location = New System.Drawing.Point(785, 415)
    Me.BtnClose.Name = "BtnClose"
    Me.BtnClose.Size = New System.Drawing.Size(75, 23)
    Me.BtnClose.TabIndex = 4
    Me.BtnClose.Text = "&Close"
    Me.BtnClose.UseVisualStyleBackColor = True
    '
    'DgvSdp
    '
    Me.DgvSdp.AllowUserToAddRows = False
    Me.DgvSdp.AllowUserToDeleteRows = False
    Me.DgvSdp.AllowUserToOrderColumns = True
    Me.DgvSdp.AllowUserToResizeRows = False
    DataGridViewCellStyle379.BackColor = System.Drawing.Color.Gainsboro
    DataGridViewCellStyle379.SelectionBackColor = System.Drawing.Color.Gray
    Me.DgvSdp.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle379
    Me.DgvSdp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.DgvSdp.AutoGenerateColumns = False
    DataGridViewCellStyle380.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
    DataGridViewCellStyle380.BackColor = System.Drawing.SystemColors.Control
    DataGridViewCellStyle380.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    DataGridViewCellStyle380.ForeColor = System.Drawing.SystemColors.WindowText
    DataGridViewCellStyle380.SelectionBackColor = System.Drawing.SystemColors.Highlight
    DataGridViewCellStyle380.SelectionForeColor = System.Drawing.SystemColors.HighlightText
    DataGridViewCellStyle380.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
    Me.DgvSdp.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle380
    Me.DgvSdp.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
    Me.DgvSdp.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Vendor, Me.Product, Me.Title, Me.Id, Me.Filename, Me.FileSize, Me.CommandLine, Me.DownloadUrl, Me.MoreInfoUrl, Me.Digest, Me.sdpObj})
    Me.DgvSdp.DataSource = Me.BindingSource1
    DataGridViewCellStyle381.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
    DataGridViewCellStyle381.BackColor = System.Drawing.SystemColors.Window
    DataGridViewCellStyle381.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    DataGridViewCellStyle381.ForeColor = System.Drawing.SystemColors.ControlText
    DataGridViewCellStyle381.SelectionBackColor = System.Drawing.SystemColors.Highlight
    DataGridViewCellStyle381.SelectionForeColor = System.Drawing.SystemColors.HighlightText
    DataGridViewCellStyle381.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
    Me.DgvSdp.DefaultCellStyle = DataGridViewCellStyle381
    Me.DgvSdp.Location = New System.Drawing.Point(12, 60)
    Me.DgvSdp.Name = "DgvSdp"
    Me.DgvSdp.ReadOnly = True
    Me.DgvSdp.RowHeadersVisible = False
    Me.DgvSdp.RowHeadersWidth = 51
    DataGridViewCellStyle382.BackColor = System.Drawing.Color.White
    DataGridViewCellStyle382.SelectionBackColor = System.Drawing.Color.Gray
    Me.DgvSdp.RowsDefaultCellStyle = DataGridViewCellStyle382
    Me.DgvSdp.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
    Me.DgvSdp.Size = New System.Drawing.Size(848, 349)
    Me.DgvSdp.TabIndex = 2
    Me.DgvSdp.TabStop = False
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
    'LblHeader
    '
    Me.LblHeader.Location = New System.Drawing.Point(12, 9)
    Me.LblHeader.Name = "LblHeader"
    Me.LblHeader.Size = New System.Drawing.Size(418, 42)
    Me.LblHeader.TabIndex = 0
    '
    'BtnExport
    '
    Me.BtnExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.BtnExport.Location = New System.Drawing.Point(12, 415)
    Me.BtnExport.Name = "BtnExport"
    Me.BtnExport.Size = New System.Drawing.Size(75, 23)
    Me.BtnExport.TabIndex = 3
    Me.BtnExport.Text = "Export…"
    Me.BtnExport.UseVisualStyleBackColor = True
    '
    'CmbBxProducts
    '
    Me.CmbBxProducts.Dock = System.Windows.Forms.DockStyle.Fill
    Me.CmbBxProducts.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.CmbBxProducts.FormattingEnabled = True
    Me.CmbBxProducts.Location = New System.Drawing.Point(255, 3)
    Me.CmbBxProducts.Name = "CmbBxProducts"
    Me.CmbBxProducts.Size = New System.Drawing.Size(166, 21)
    Me.CmbBxProducts.TabIndex = 1
    '
    'CmbBxVendors
    '
    Me.CmbBxVendors.Dock = System.Windows.Forms.DockStyle.Fill
    Me.CmbBxVendors.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.CmbBxVendors.FormattingEnabled = True
    Me.CmbBxVendors.Location = New System.Drawing.Point(83, 3)
    Me.CmbBxVendors.Name = "CmbBxVendors"
    Me.CmbBxVendors.Size = New System.Drawing.Size(166, 21)
    Me.CmbBxVendors.TabIndex = 0
    '
    'TxtBxFilterTitle
    '
    Me.TableLayoutPanel1.SetColumnSpan(Me.TxtBxFilterTitle, 2)
    Me.TxtBxFilterTitle.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TxtBxFilterTitle.Location = New System.Drawing.Point(83, 30)
    Me.TxtBxFilterTitle.Name = "TxtBxFilterTitle"
    Me.TxtBxFilterTitle.Size = New System.Drawing.Size(338, 20)
    Me.TxtBxFilterTitle.TabIndex = 3
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.Label1.Location = New System.Drawing.Point(3, 27)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(74, 26)
    Me.Label1.TabIndex = 2
    Me.Label1.Text = "Title contains: "
    Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'TableLayoutPanel1
    '
    Me.TableLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.TableLayoutPanel1.ColumnCount = 3
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 1)
    Me.TableLayoutPanel1.Controls.Add(Me.CmbBxProducts, 2, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.CmbBxVendors, 1, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.TxtBxFilterTitle, 1, 1)
    Me.TableLayoutPanel1.Location = New System.Drawing.Point(436, 1)
    Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
    Me.TableLayoutPanel1.RowCount = 2
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
    Me.TableLayoutPanel1.Size = New System.Drawing.Size(424, 53)
    Me.TableLayoutPanel1.TabIndex = 1
    '
    'CtxMnuPackages
    '
    Me.CtxMnuPackages.ImageScalingSize = New System.Drawing.Size(20, 20)
    Me.CtxMnuPackages.Name = "CtxMnuPackages"
    Me.CtxMnuPackages.ShowCheckMargin = True
    Me.CtxMnuPackages.ShowImageMargin = False
    Me.CtxMnuPackages.Size = New System.Drawing.Size(61, 4)
    '
    'CtxMnuCopy
    '
    Me.CtxMnuCopy.Name = "CtxMnu"
    Me.CtxMnuCopy.Size = New System.Drawing.Size(61, 4)
    '
    'Vendor
    '
    Me.Vendor.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
    Me.Vendor.DataPropertyName = "Vendor"
    Me.Vendor.HeaderText = "Vendor"
    Me.Vendor.MinimumWidth = 6
    Me.Vendor.Name = "Vendor"
    Me.Vendor.ReadOnly = True
    Me.Vendor.Width = 66
    '
    'Product
    '
    Me.Product.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
    Me.Product.DataPropertyName = "Product"
    Me.Product.HeaderText = "Product"
    Me.Product.MinimumWidth = 6
    Me.Product.Name = "Product"
    Me.Product.ReadOnly = True
    Me.Product.Visible = False
    Me.Product.Width = 69
    '
    'Title
    '
    Me.Title.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
    Me.Title.DataPropertyName = "Title"
    Me.Title.FillWeight = 20.0!
    Me.Title.HeaderText = "Title"
    Me.Title.MinimumWidth = 6
    Me.Title.Name = "Title"
    Me.Title.ReadOnly = True
    '
    'Id
    '
    Me.Id.DataPropertyName = "Id"
    Me.Id.HeaderText = "ID"
    Me.Id.Name = "Id"
    Me.Id.ReadOnly = True
    Me.Id.Visible = False
    '
    'Filename
    '
    Me.Filename.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
    Me.Filename.DataPropertyName = "Filename"
    Me.Filename.FillWeight = 20.0!
    Me.Filename.HeaderText = "File Name"
    Me.Filename.MinimumWidth = 6
    Me.Filename.Name = "Filename"
    Me.Filename.ReadOnly = True
    '
    'FileSize
    '
    Me.FileSize.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
    Me.FileSize.DataPropertyName = "FileSize"
    Me.FileSize.FillWeight = 20.0!
    Me.FileSize.HeaderText = "File Size"
    Me.FileSize.MinimumWidth = 6
    Me.FileSize.Name = "FileSize"
    Me.FileSize.ReadOnly = True
    '
    'CommandLine
    '
    Me.CommandLine.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
    Me.CommandLine.DataPropertyName = "CommandLine"
    Me.CommandLine.FillWeight = 20.0!
    Me.CommandLine.HeaderText = "Command-Line"
    Me.CommandLine.MinimumWidth = 6
    Me.CommandLine.Name = "CommandLine"
    Me.CommandLine.ReadOnly = True
    '
    'DownloadUrl
    '
    Me.DownloadUrl.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
    Me.DownloadUrl.DataPropertyName = "DownloadUrl"
    Me.DownloadUrl.FillWeight = 10.0!
    Me.DownloadUrl.HeaderText = "Download URL"
    Me.DownloadUrl.MinimumWidth = 6
    Me.DownloadUrl.Name = "DownloadUrl"
    Me.DownloadUrl.ReadOnly = True
    Me.DownloadUrl.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
    '
    'MoreInfoUrl
    '
    Me.MoreInfoUrl.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
    Me.MoreInfoUrl.DataPropertyName = "MoreInfoUrl"
    Me.MoreInfoUrl.FillWeight = 10.0!
    Me.MoreInfoUrl.HeaderText = "More Info URL"
    Me.MoreInfoUrl.MinimumWidth = 6
    Me.MoreInfoUrl.Name = "MoreInfoUrl"
    Me.MoreInfoUrl.ReadOnly = True
    Me.MoreInfoUrl.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
    Me.MoreInfoUrl.Visible = False
    '
    'Digest
    '
    Me.Digest.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
    Me.Digest.DataPropertyName = "Digest"
    Me.Digest.FillWeight = 20.0!
    Me.Digest.HeaderText = "Digest"
    Me.Digest.MinimumWidth = 6
    Me.Digest.Name = "Digest"
    Me.Digest.ReadOnly = True
    Me.Digest.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
    Me.Digest.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
    '
    'sdpObj
    '
    Me.sdpObj.DataPropertyName = "SdpObj"
    Me.sdpObj.HeaderText = "sdpObj"
    Me.sdpObj.MinimumWidth = 6
    Me.sdpObj.Name = "sdpObj"
    Me.sdpObj.ReadOnly = True
    Me.sdpObj.Visible = False
    Me.sdpObj.Width = 125
    '
    'FrmSdpDetailsViewer
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.CancelButton = Me.BtnClose
    Me.ClientSize = New System.Drawing.Size(872, 450)
    Me.Controls.Add(Me.TableLayoutPanel1)
    Me.Controls.Add(Me.BtnExport)
    Me.Controls.Add(Me.LblHeader)
    Me.Controls.Add(Me.DgvSdp)
    Me.Controls.Add(Me.BtnClose)
    Me.DoubleBuffered = True
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.MinimumSize = New System.Drawing.Size(690, 198)
    Me.Name = "FrmSdpDetailsViewer"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Package details"
    CType(Me.DgvSdp, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.TableLayoutPanel1.ResumeLayout(False)
    Me.TableLayoutPanel1.PerformLayout()
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents BtnClose As Button
  Friend WithEvents DgvSdp As DataGridView
  Friend WithEvents LblHeader As Label
  Friend WithEvents BtnExport As Button
  Friend WithEvents BindingSource1 As BindingSource
  Friend WithEvents DataSet1 As DataSet
  Friend WithEvents CmbBxProducts As ComboBox
  Friend WithEvents CmbBxVendors As ComboBox
  Friend WithEvents TxtBxFilterTitle As TextBox
  Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
  Friend WithEvents Label1 As Label
  Friend WithEvents CtxMnuPackages As ContextMenuStrip
  Friend WithEvents CtxMnuCopy As ContextMenuStrip
  Friend WithEvents Vendor As DataGridViewTextBoxColumn
  Friend WithEvents Product As DataGridViewTextBoxColumn
  Friend WithEvents Title As DataGridViewTextBoxColumn
  Friend WithEvents Id As DataGridViewTextBoxColumn
  Friend WithEvents Filename As DataGridViewTextBoxColumn
  Friend WithEvents FileSize As DataGridViewTextBoxColumn
  Friend WithEvents CommandLine As DataGridViewTextBoxColumn
  Friend WithEvents DownloadUrl As DataGridViewLinkColumn
  Friend WithEvents MoreInfoUrl As DataGridViewLinkColumn
  Friend WithEvents Digest As DataGridViewLinkColumn
  Friend WithEvents sdpObj As DataGridViewTextBoxColumn
End Class
End Namespace
