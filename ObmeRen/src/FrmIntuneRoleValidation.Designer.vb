Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmIntuneRoleValidation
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
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmIntuneRoleValidation))
        Me.btnOK = New System.Windows.Forms.Button()
        Me.roleValidationBox = New System.Windows.Forms.GroupBox()
        Me.link_IntuneAuthenticationMoreInfo = New System.Windows.Forms.LinkLabel()
        Me.dgvRoleScopes = New System.Windows.Forms.DataGridView()
        Me.RoleState = New System.Windows.Forms.DataGridViewImageColumn()
        Me.RoleName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RoleDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BindingSource1 = New System.Windows.Forms.BindingSource(Me.components)
        Me.DataSet1 = New System.Data.DataSet()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.roleValidationBox.SuspendLayout()
        CType(Me.dgvRoleScopes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(684, 383)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(5)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "&Close"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'roleValidationBox
        '
        Me.roleValidationBox.Controls.Add(Me.link_IntuneAuthenticationMoreInfo)
        Me.roleValidationBox.Controls.Add(Me.dgvRoleScopes)
        Me.roleValidationBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.roleValidationBox.Location = New System.Drawing.Point(3, 3)
        Me.roleValidationBox.MinimumSize = New System.Drawing.Size(758, 244)
        Me.roleValidationBox.Name = "roleValidationBox"
        Me.roleValidationBox.Padding = New System.Windows.Forms.Padding(3, 20, 3, 3)
        Me.roleValidationBox.Size = New System.Drawing.Size(758, 372)
        Me.roleValidationBox.TabIndex = 0
        Me.roleValidationBox.TabStop = False
        Me.roleValidationBox.Text = "Intune Connection Status"
        '
        'link_IntuneAuthenticationMoreInfo
        '
        Me.link_IntuneAuthenticationMoreInfo.AutoSize = True
        Me.link_IntuneAuthenticationMoreInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.link_IntuneAuthenticationMoreInfo.LinkBehavior = System.Windows.Forms.LinkBehavior.AlwaysUnderline
        Me.link_IntuneAuthenticationMoreInfo.Location = New System.Drawing.Point(154, 0)
        Me.link_IntuneAuthenticationMoreInfo.Name = "link_IntuneAuthenticationMoreInfo"
        Me.link_IntuneAuthenticationMoreInfo.Size = New System.Drawing.Size(67, 15)
        Me.link_IntuneAuthenticationMoreInfo.TabIndex = 0
        Me.link_IntuneAuthenticationMoreInfo.TabStop = True
        Me.link_IntuneAuthenticationMoreInfo.Text = "(More Info)"
        '
        'dgvRoleScopes
        '
        Me.dgvRoleScopes.AllowUserToAddRows = False
        Me.dgvRoleScopes.AllowUserToDeleteRows = False
        Me.dgvRoleScopes.AllowUserToOrderColumns = True
        Me.dgvRoleScopes.AllowUserToResizeRows = False
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvRoleScopes.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle7
        Me.dgvRoleScopes.AutoGenerateColumns = False
        Me.dgvRoleScopes.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.dgvRoleScopes.BackgroundColor = System.Drawing.SystemColors.Control
        Me.dgvRoleScopes.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvRoleScopes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvRoleScopes.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.RoleState, Me.RoleName, Me.RoleDescription})
        Me.dgvRoleScopes.DataSource = Me.BindingSource1
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle8.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvRoleScopes.DefaultCellStyle = DataGridViewCellStyle8
        Me.dgvRoleScopes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvRoleScopes.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.dgvRoleScopes.EnableHeadersVisualStyles = False
        Me.dgvRoleScopes.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.dgvRoleScopes.Location = New System.Drawing.Point(3, 34)
        Me.dgvRoleScopes.Margin = New System.Windows.Forms.Padding(5)
        Me.dgvRoleScopes.Name = "dgvRoleScopes"
        Me.dgvRoleScopes.ReadOnly = True
        Me.dgvRoleScopes.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.dgvRoleScopes.RowHeadersVisible = False
        Me.dgvRoleScopes.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvRoleScopes.Size = New System.Drawing.Size(752, 335)
        Me.dgvRoleScopes.TabIndex = 1
        '
        'RoleState
        '
        Me.RoleState.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.RoleState.DataPropertyName = "RoleState"
        Me.RoleState.HeaderText = "Enabled"
        Me.RoleState.MinimumWidth = 50
        Me.RoleState.Name = "RoleState"
        Me.RoleState.ReadOnly = True
        Me.RoleState.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.RoleState.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.RoleState.Width = 78
        '
        'RoleName
        '
        Me.RoleName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.RoleName.DataPropertyName = "RoleName"
        Me.RoleName.HeaderText = "Permission"
        Me.RoleName.Name = "RoleName"
        Me.RoleName.ReadOnly = True
        Me.RoleName.Width = 94
        '
        'RoleDescription
        '
        Me.RoleDescription.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.RoleDescription.DataPropertyName = "RoleDescription"
        Me.RoleDescription.HeaderText = "Description"
        Me.RoleDescription.Name = "RoleDescription"
        Me.RoleDescription.ReadOnly = True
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
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "Expired_Catalog.png")
        Me.ImageList1.Images.SetKeyName(1, "Expiring_Within_30_Days.png")
        Me.ImageList1.Images.SetKeyName(2, "Active_Catalog.png")
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btnOK, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.roleValidationBox, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(764, 411)
        Me.TableLayoutPanel1.TabIndex = 2
        '
        'FrmIntuneRoleValidation
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(764, 411)
        Me.ControlBox = False
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MinimumSize = New System.Drawing.Size(780, 200)
        Me.Name = "FrmIntuneRoleValidation"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Intune Connection Status"
        Me.roleValidationBox.ResumeLayout(False)
        Me.roleValidationBox.PerformLayout()
        CType(Me.dgvRoleScopes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOK As Button
    Friend WithEvents roleValidationBox As GroupBox
    Friend WithEvents DataSet1 As DataSet
    Friend WithEvents BindingSource1 As BindingSource
    Private WithEvents dgvRoleScopes As DataGridView
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents link_IntuneAuthenticationMoreInfo As LinkLabel
    Friend WithEvents RoleState As DataGridViewImageColumn
    Friend WithEvents RoleName As DataGridViewTextBoxColumn
    Friend WithEvents RoleDescription As DataGridViewTextBoxColumn
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
End Class
End Namespace
