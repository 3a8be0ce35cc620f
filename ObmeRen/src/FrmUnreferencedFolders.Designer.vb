Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmUnreferencedFolders
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.DgvFolders = New System.Windows.Forms.DataGridView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.BtnSelectAll = New System.Windows.Forms.Button()
        Me.BtnUnselectAll = New System.Windows.Forms.Button()
        Me.BtnDeleteSelected = New System.Windows.Forms.Button()
        Me.LblStatus = New System.Windows.Forms.Label()
        Me.lblWaiting = New System.Windows.Forms.Label()
        Me.Selected = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Path = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.File = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FolderSizeText = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FolderSizeLong = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FolderInfo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.DgvFolders, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DgvFolders
        '
        Me.DgvFolders.AllowUserToAddRows = False
        Me.DgvFolders.AllowUserToDeleteRows = False
        Me.DgvFolders.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvFolders.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DgvFolders.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DgvFolders.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvFolders.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Selected, Me.Path, Me.File, Me.FolderSizeText, Me.FolderSizeLong, Me.FolderInfo})
        Me.DgvFolders.Location = New System.Drawing.Point(12, 25)
        Me.DgvFolders.Name = "DgvFolders"
        Me.DgvFolders.ReadOnly = True
        Me.DgvFolders.RowHeadersVisible = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvFolders.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DgvFolders.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvFolders.Size = New System.Drawing.Size(888, 366)
        Me.DgvFolders.StandardTab = True
        Me.DgvFolders.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(404, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "The following folders are not referenced by any of the updates in your WSUS serve" & _
            "r:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'BtnClose
        '
        Me.BtnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnClose.Enabled = False
        Me.BtnClose.Location = New System.Drawing.Point(825, 397)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(75, 23)
        Me.BtnClose.TabIndex = 7
        Me.BtnClose.Text = "&Close"
        Me.BtnClose.UseVisualStyleBackColor = True
        '
        'BtnSelectAll
        '
        Me.BtnSelectAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnSelectAll.Enabled = False
        Me.BtnSelectAll.Location = New System.Drawing.Point(12, 397)
        Me.BtnSelectAll.Name = "BtnSelectAll"
        Me.BtnSelectAll.Size = New System.Drawing.Size(93, 23)
        Me.BtnSelectAll.TabIndex = 3
        Me.BtnSelectAll.Text = "&Select All"
        Me.BtnSelectAll.UseVisualStyleBackColor = True
        '
        'BtnUnselectAll
        '
        Me.BtnUnselectAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnUnselectAll.Enabled = False
        Me.BtnUnselectAll.Location = New System.Drawing.Point(111, 397)
        Me.BtnUnselectAll.Name = "BtnUnselectAll"
        Me.BtnUnselectAll.Size = New System.Drawing.Size(93, 23)
        Me.BtnUnselectAll.TabIndex = 4
        Me.BtnUnselectAll.Text = "&Unselect All"
        Me.BtnUnselectAll.UseVisualStyleBackColor = True
        '
        'BtnDeleteSelected
        '
        Me.BtnDeleteSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnDeleteSelected.Enabled = False
        Me.BtnDeleteSelected.Location = New System.Drawing.Point(210, 397)
        Me.BtnDeleteSelected.Name = "BtnDeleteSelected"
        Me.BtnDeleteSelected.Size = New System.Drawing.Size(93, 23)
        Me.BtnDeleteSelected.TabIndex = 5
        Me.BtnDeleteSelected.Text = "Delete selected"
        Me.BtnDeleteSelected.UseVisualStyleBackColor = True
        '
        'LblStatus
        '
        Me.LblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LblStatus.AutoSize = True
        Me.LblStatus.Location = New System.Drawing.Point(338, 402)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New System.Drawing.Size(204, 13)
        Me.LblStatus.TabIndex = 6
        Me.LblStatus.Text = "0 folder displayed, 0 folder selected (0MB)"
        '
        'lblWaiting
        '
        Me.lblWaiting.AutoSize = True
        Me.lblWaiting.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblWaiting.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWaiting.Location = New System.Drawing.Point(322, 194)
        Me.lblWaiting.Name = "lblWaiting"
        Me.lblWaiting.Size = New System.Drawing.Size(125, 22)
        Me.lblWaiting.TabIndex = 2
        Me.lblWaiting.Text = "Collecting Data…"
        Me.lblWaiting.Visible = False
        '
        'Selected
        '
        Me.Selected.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.Selected.HeaderText = "Selected"
        Me.Selected.Name = "Selected"
        Me.Selected.ReadOnly = True
        Me.Selected.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Selected.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.Selected.Width = 74
        '
        'Path
        '
        Me.Path.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Path.DefaultCellStyle = DataGridViewCellStyle3
        Me.Path.FillWeight = 60.0!
        Me.Path.HeaderText = "Path"
        Me.Path.Name = "Path"
        Me.Path.ReadOnly = True
        Me.Path.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'File
        '
        Me.File.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.File.FillWeight = 40.0!
        Me.File.HeaderText = "File"
        Me.File.Name = "File"
        Me.File.ReadOnly = True
        Me.File.Width = 48
        '
        'FolderSizeText
        '
        Me.FolderSizeText.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.FolderSizeText.HeaderText = "Folder Size"
        Me.FolderSizeText.Name = "FolderSizeText"
        Me.FolderSizeText.ReadOnly = True
        '
        'FolderSizeLong
        '
        Me.FolderSizeLong.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FolderSizeLong.DefaultCellStyle = DataGridViewCellStyle4
        Me.FolderSizeLong.HeaderText = "FolderSizeLong"
        Me.FolderSizeLong.Name = "FolderSizeLong"
        Me.FolderSizeLong.ReadOnly = True
        Me.FolderSizeLong.Visible = False
        '
        'FolderInfo
        '
        Me.FolderInfo.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.FolderInfo.HeaderText = "FileInfo"
        Me.FolderInfo.Name = "FolderInfo"
        Me.FolderInfo.ReadOnly = True
        Me.FolderInfo.Visible = False
        '
        'FrmUnreferencedFolders
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnClose
        Me.ClientSize = New System.Drawing.Size(912, 432)
        Me.Controls.Add(Me.lblWaiting)
        Me.Controls.Add(Me.LblStatus)
        Me.Controls.Add(Me.BtnDeleteSelected)
        Me.Controls.Add(Me.BtnUnselectAll)
        Me.Controls.Add(Me.BtnSelectAll)
        Me.Controls.Add(Me.BtnClose)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.DgvFolders)
        Me.MinimumSize = New System.Drawing.Size(810, 300)
        Me.Name = "FrmUnreferencedFolders"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Show WSUS Unreferenced Folders"
        CType(Me.DgvFolders, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents DgvFolders As System.Windows.Forms.DataGridView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents BtnClose As System.Windows.Forms.Button
    Friend WithEvents BtnSelectAll As System.Windows.Forms.Button
    Friend WithEvents BtnUnselectAll As System.Windows.Forms.Button
    Friend WithEvents BtnDeleteSelected As System.Windows.Forms.Button
    Friend WithEvents LblStatus As System.Windows.Forms.Label
    Friend WithEvents lblWaiting As Label
    Friend WithEvents Selected As DataGridViewCheckBoxColumn
    Friend WithEvents Path As DataGridViewTextBoxColumn
    Friend WithEvents File As DataGridViewTextBoxColumn
    Friend WithEvents FolderSizeText As DataGridViewTextBoxColumn
    Friend WithEvents FolderSizeLong As DataGridViewTextBoxColumn
    Friend WithEvents FolderInfo As DataGridViewTextBoxColumn
End Class
End Namespace
