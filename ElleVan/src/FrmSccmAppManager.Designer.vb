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
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.BtnReloadApplications = New System.Windows.Forms.Button()
        Me.DgvApplications = New System.Windows.Forms.DataGridView()
        Me.Publisher = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Title = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Version = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Deployments = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DependencyOf = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DependentDTs = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DependentTS = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ReleaseDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AppObj = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BtnDeleteDeployments = New System.Windows.Forms.Button()
        Me.BtnDeleteApplications = New System.Windows.Forms.Button()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.LblLoadingData = New System.Windows.Forms.Label()
        Me.lnk_MoreInfo = New System.Windows.Forms.LinkLabel()
        Me.BtnExtractContent = New System.Windows.Forms.Button()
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
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvApplications.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DgvApplications.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DgvApplications.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Publisher, Me.Title, Me.Version, Me.Deployments, Me.DependencyOf, Me.DependentDTs, Me.DependentTS, Me.ReleaseDate, Me.AppObj})
        Me.DgvApplications.Enabled = False
        Me.DgvApplications.Location = New System.Drawing.Point(3, 3)
        Me.DgvApplications.Name = "DgvApplications"
        Me.DgvApplications.ReadOnly = True
        Me.DgvApplications.RowHeadersVisible = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvApplications.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DgvApplications.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvApplications.Size = New System.Drawing.Size(862, 235)
        Me.DgvApplications.TabIndex = 0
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
        'DependencyOf
        '
        Me.DependencyOf.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.DependencyOf.HeaderText = "Dependency Of"
        Me.DependencyOf.Name = "DependencyOf"
        Me.DependencyOf.ReadOnly = True
        Me.DependencyOf.Width = 107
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
        'AppObj
        '
        Me.AppObj.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.AppObj.HeaderText = "AppObj"
        Me.AppObj.Name = "AppObj"
        Me.AppObj.ReadOnly = True
        Me.AppObj.Visible = False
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
    Friend WithEvents Publisher As DataGridViewTextBoxColumn
    Friend WithEvents Title As DataGridViewTextBoxColumn
    Friend WithEvents Version As DataGridViewTextBoxColumn
    Friend WithEvents Deployments As DataGridViewTextBoxColumn
    Friend WithEvents DependencyOf As DataGridViewTextBoxColumn
    Friend WithEvents DependentDTs As DataGridViewTextBoxColumn
    Friend WithEvents DependentTS As DataGridViewTextBoxColumn
    Friend WithEvents ReleaseDate As DataGridViewTextBoxColumn
    Friend WithEvents AppObj As DataGridViewTextBoxColumn
    Friend WithEvents lnk_MoreInfo As LinkLabel
    Friend WithEvents BtnExtractContent As Button
End Class
