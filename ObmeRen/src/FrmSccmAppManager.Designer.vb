Imports System.ComponentModel
Imports System.Windows.Forms.DataGridViewAutoSizeColumnMode

Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmSccmAppManager
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim dataGridViewCellStyle1 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim dataGridViewCellStyle2 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Me.BtnReloadApplications = New System.Windows.Forms.Button()
        Me.DgvApplications = New System.Windows.Forms.DataGridView()
        Me.BtnDeleteDeployments = New System.Windows.Forms.Button()
        Me.BtnDeleteApplications = New System.Windows.Forms.Button()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.LblLoadingData = New System.Windows.Forms.Label()
        Me.lnk_MoreInfo = New System.Windows.Forms.LinkLabel()
        Me.BtnExtractContent = New System.Windows.Forms.Button()
        Me.Publisher = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Title = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Version = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Deployments = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Dependencies = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DependentDTs = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DependentTS = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ReleaseDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ModelName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.DgvApplications, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnReloadApplications
        '
        Me.BtnReloadApplications.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnReloadApplications.Enabled = False
        Me.BtnReloadApplications.Location = New System.Drawing.Point(3, 244)
        Me.BtnReloadApplications.Name = "BtnReloadApplications"
        Me.BtnReloadApplications.Size = New System.Drawing.Size(86, 42)
        Me.BtnReloadApplications.TabIndex = 1
        Me.BtnReloadApplications.Text = "&Reload Applications"
        Me.BtnReloadApplications.UseVisualStyleBackColor = True
        '
        'DgvApplications
        '
        Me.DgvApplications.AllowUserToAddRows = False
        Me.DgvApplications.AllowUserToDeleteRows = False
        Me.DgvApplications.AllowUserToOrderColumns = True
        Me.DgvApplications.AllowUserToResizeRows = False
        dataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro
        dataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvApplications.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1
        Me.DgvApplications.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DgvApplications.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Publisher, Me.Title, Me.Version, Me.Deployments, Me.Dependencies, Me.DependentDTs, Me.DependentTS, Me.ReleaseDate, Me.ModelName})
        Me.DgvApplications.Enabled = False
        Me.DgvApplications.Location = New System.Drawing.Point(3, 3)
        Me.DgvApplications.Name = "DgvApplications"
        Me.DgvApplications.ReadOnly = True
        Me.DgvApplications.RowHeadersVisible = False
        dataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        dataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvApplications.RowsDefaultCellStyle = dataGridViewCellStyle2
        Me.DgvApplications.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvApplications.Size = New System.Drawing.Size(862, 235)
        Me.DgvApplications.TabIndex = 0
        '
        'BtnDeleteDeployments
        '
        Me.BtnDeleteDeployments.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnDeleteDeployments.Enabled = False
        Me.BtnDeleteDeployments.Location = New System.Drawing.Point(187, 244)
        Me.BtnDeleteDeployments.Name = "BtnDeleteDeployments"
        Me.BtnDeleteDeployments.Size = New System.Drawing.Size(86, 42)
        Me.BtnDeleteDeployments.TabIndex = 3
        Me.BtnDeleteDeployments.Text = "Delete &Deployments"
        Me.BtnDeleteDeployments.UseVisualStyleBackColor = True
        '
        'BtnDeleteApplications
        '
        Me.BtnDeleteApplications.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnDeleteApplications.Enabled = False
        Me.BtnDeleteApplications.Location = New System.Drawing.Point(279, 244)
        Me.BtnDeleteApplications.Name = "BtnDeleteApplications"
        Me.BtnDeleteApplications.Size = New System.Drawing.Size(86, 42)
        Me.BtnDeleteApplications.TabIndex = 4
        Me.BtnDeleteApplications.Text = "Delete &Applications"
        Me.BtnDeleteApplications.UseVisualStyleBackColor = True
        '
        'BtnClose
        '
        Me.BtnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnClose.Enabled = False
        Me.BtnClose.Location = New System.Drawing.Point(781, 244)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(75, 42)
        Me.BtnClose.TabIndex = 7
        Me.BtnClose.Text = "&Close"
        Me.BtnClose.UseVisualStyleBackColor = True
        '
        'LblLoadingData
        '
        Me.LblLoadingData.AutoSize = True
        Me.LblLoadingData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblLoadingData.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblLoadingData.Location = New System.Drawing.Point(374, 113)
        Me.LblLoadingData.Name = "LblLoadingData"
        Me.LblLoadingData.Size = New System.Drawing.Size(113, 22)
        Me.LblLoadingData.TabIndex = 5
        Me.LblLoadingData.Text = "Loading Data…"
        Me.LblLoadingData.Visible = False
        '
        'lnk_MoreInfo
        '
        Me.lnk_MoreInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnk_MoreInfo.AutoSize = True
        Me.lnk_MoreInfo.Location = New System.Drawing.Point(717, 259)
        Me.lnk_MoreInfo.Name = "lnk_MoreInfo"
        Me.lnk_MoreInfo.Size = New System.Drawing.Size(58, 13)
        Me.lnk_MoreInfo.TabIndex = 6
        Me.lnk_MoreInfo.TabStop = True
        Me.lnk_MoreInfo.Text = "(More Info)"
        '
        'BtnExtractContent
        '
        Me.BtnExtractContent.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnExtractContent.Enabled = False
        Me.BtnExtractContent.Location = New System.Drawing.Point(95, 244)
        Me.BtnExtractContent.Name = "BtnExtractContent"
        Me.BtnExtractContent.Size = New System.Drawing.Size(86, 42)
        Me.BtnExtractContent.TabIndex = 2
        Me.BtnExtractContent.Text = "Extract Content…"
        Me.BtnExtractContent.UseVisualStyleBackColor = True
        '
        'Publisher
        '
        Me.Publisher.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Publisher.HeaderText = "Publisher"
        Me.Publisher.Name = "Publisher"
        Me.Publisher.ReadOnly = True
        Me.Publisher.Width = 75
        '
        'Title
        '
        Me.Title.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Title.HeaderText = "Title"
        Me.Title.Name = "Title"
        Me.Title.ReadOnly = True
        '
        'Version
        '
        Me.Version.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Version.HeaderText = "Version"
        Me.Version.Name = "Version"
        Me.Version.ReadOnly = True
        Me.Version.Width = 67
        '
        'Deployments
        '
        Me.Deployments.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Deployments.HeaderText = "Deployments"
        Me.Deployments.Name = "Deployments"
        Me.Deployments.ReadOnly = True
        Me.Deployments.Width = 93
        '
        'Dependencies
        '
        Me.Dependencies.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Dependencies.HeaderText = "Dependencies"
        Me.Dependencies.Name = "Dependencies"
        Me.Dependencies.ReadOnly = True
        Me.Dependencies.Width = 101
        '
        'DependentDTs
        '
        Me.DependentDTs.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.DependentDTs.HeaderText = "Dependent DTs"
        Me.DependentDTs.Name = "DependentDTs"
        Me.DependentDTs.ReadOnly = True
        Me.DependentDTs.Width = 108
        '
        'DependentTS
        '
        Me.DependentTS.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.DependentTS.HeaderText = "Dependent TS"
        Me.DependentTS.Name = "DependentTS"
        Me.DependentTS.ReadOnly = True
        Me.DependentTS.Width = 102
        '
        'ReleaseDate
        '
        Me.ReleaseDate.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ReleaseDate.HeaderText = "Release Date"
        Me.ReleaseDate.Name = "ReleaseDate"
        Me.ReleaseDate.ReadOnly = True
        Me.ReleaseDate.Width = 97
        '
        'ModelName
        '
        Me.ModelName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.ModelName.HeaderText = "AppObj"
        Me.ModelName.Name = "ModelName"
        Me.ModelName.ReadOnly = True
        Me.ModelName.Visible = False
        Me.ModelName.Width = 67
        '
        'FrmSccmAppManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnClose
        Me.ClientSize = New System.Drawing.Size(868, 298)
        Me.Controls.Add(Me.BtnExtractContent)
        Me.Controls.Add(Me.lnk_MoreInfo)
        Me.Controls.Add(Me.LblLoadingData)
        Me.Controls.Add(Me.BtnClose)
        Me.Controls.Add(Me.BtnDeleteApplications)
        Me.Controls.Add(Me.BtnDeleteDeployments)
        Me.Controls.Add(Me.DgvApplications)
        Me.Controls.Add(Me.BtnReloadApplications)
        Me.MinimumSize = New System.Drawing.Size(600, 200)
        Me.Name = "FrmSccmAppManager"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ConfigMgr Application Manager"
        CType(Me.DgvApplications, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnReloadApplications As Button
    Friend WithEvents DgvApplications As DataGridView
    Friend WithEvents BtnDeleteDeployments As Button
    Friend WithEvents BtnDeleteApplications As Button
    Friend WithEvents BtnClose As Button
    Friend WithEvents LblLoadingData As Label
    Friend WithEvents lnk_MoreInfo As LinkLabel
    Friend WithEvents BtnExtractContent As Button
    Friend WithEvents Publisher As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Title As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Version As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Deployments As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Dependencies As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DependentDTs As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DependentTS As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ReleaseDate As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ModelName As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
End Namespace
