<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmCertificateChooser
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
        Me.DgvCertificate = New System.Windows.Forms.DataGridView()
        Me.Selected = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Issuer = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Subject = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ValidFrom = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ValidUntil = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FriendlyName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SerialNumber = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Thumbprint = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StoreName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BtnOk = New System.Windows.Forms.Button()
        CType(Me.DgvCertificate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(973, 196)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 2
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'DgvCertificate
        '
        Me.DgvCertificate.AllowUserToAddRows = False
        Me.DgvCertificate.AllowUserToDeleteRows = False
        Me.DgvCertificate.AllowUserToOrderColumns = True
        Me.DgvCertificate.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvCertificate.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DgvCertificate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.DgvCertificate.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvCertificate.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Selected, Me.Issuer, Me.Subject, Me.ValidFrom, Me.ValidUntil, Me.FriendlyName, Me.SerialNumber, Me.Thumbprint, Me.StoreName})
        Me.DgvCertificate.EnableHeadersVisualStyles = False
        Me.DgvCertificate.Location = New System.Drawing.Point(12, 12)
        Me.DgvCertificate.MultiSelect = False
        Me.DgvCertificate.Name = "DgvCertificate"
        Me.DgvCertificate.ReadOnly = True
        Me.DgvCertificate.RowHeadersVisible = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Gray
        Me.DgvCertificate.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DgvCertificate.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DgvCertificate.Size = New System.Drawing.Size(1036, 178)
        Me.DgvCertificate.TabIndex = 0
        '
        'Selected
        '
        Me.Selected.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.Selected.HeaderText = "Selected"
        Me.Selected.Name = "Selected"
        Me.Selected.ReadOnly = True
        Me.Selected.Width = 55
        '
        'Issuer
        '
        Me.Issuer.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Issuer.HeaderText = "Issuer"
        Me.Issuer.Name = "Issuer"
        Me.Issuer.ReadOnly = True
        Me.Issuer.Width = 60
        '
        'Subject
        '
        Me.Subject.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Subject.HeaderText = "Subject"
        Me.Subject.Name = "Subject"
        Me.Subject.ReadOnly = True
        Me.Subject.Width = 68
        '
        'ValidFrom
        '
        Me.ValidFrom.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ValidFrom.HeaderText = "Valid From"
        Me.ValidFrom.Name = "ValidFrom"
        Me.ValidFrom.ReadOnly = True
        Me.ValidFrom.Width = 75
        '
        'ValidUntil
        '
        Me.ValidUntil.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ValidUntil.HeaderText = "Expiration Date"
        Me.ValidUntil.Name = "ValidUntil"
        Me.ValidUntil.ReadOnly = True
        Me.ValidUntil.Width = 96
        '
        'FriendlyName
        '
        Me.FriendlyName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.FriendlyName.HeaderText = "Friendly Name"
        Me.FriendlyName.Name = "FriendlyName"
        Me.FriendlyName.ReadOnly = True
        '
        'SerialNumber
        '
        Me.SerialNumber.HeaderText = "SerialNumber"
        Me.SerialNumber.Name = "SerialNumber"
        Me.SerialNumber.ReadOnly = True
        Me.SerialNumber.Visible = False
        '
        'Thumbprint
        '
        Me.Thumbprint.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Thumbprint.HeaderText = "Thumbprint"
        Me.Thumbprint.Name = "Thumbprint"
        Me.Thumbprint.ReadOnly = True
        Me.Thumbprint.Width = 85
        '
        'StoreName
        '
        Me.StoreName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.StoreName.HeaderText = "Store"
        Me.StoreName.Name = "StoreName"
        Me.StoreName.ReadOnly = True
        Me.StoreName.Width = 57
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Enabled = False
        Me.BtnOk.Location = New System.Drawing.Point(892, 196)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 3
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'FrmCertificateChooser
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(1060, 231)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.DgvCertificate)
        Me.Controls.Add(Me.BtnCancel)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(440, 270)
        Me.Name = "FrmCertificateChooser"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Choose a code-signing certificate from local computer's personal store"
        CType(Me.DgvCertificate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BtnCancel As Button
    Friend WithEvents DgvCertificate As DataGridView
    Friend WithEvents BtnOk As Button
    Friend WithEvents Selected As DataGridViewCheckBoxColumn
    Friend WithEvents Issuer As DataGridViewTextBoxColumn
    Friend WithEvents Subject As DataGridViewTextBoxColumn
    Friend WithEvents ValidFrom As DataGridViewTextBoxColumn
    Friend WithEvents ValidUntil As DataGridViewTextBoxColumn
    Friend WithEvents FriendlyName As DataGridViewTextBoxColumn
    Friend WithEvents SerialNumber As DataGridViewTextBoxColumn
    Friend WithEvents Thumbprint As DataGridViewTextBoxColumn
    Friend WithEvents StoreName As DataGridViewTextBoxColumn
End Class
