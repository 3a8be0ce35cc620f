Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmCertOptions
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
        Me.btnGenerateCert = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.nupYears = New System.Windows.Forms.NumericUpDown()
        Me.nupKeyLength = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TxtBxSubject = New System.Windows.Forms.TextBox()
        Me.LnkLblDefault = New System.Windows.Forms.LinkLabel()
        Me.chkbox_DisablePrivateKeyExport = New System.Windows.Forms.CheckBox()
        Me.grpbx_Certificate = New System.Windows.Forms.GroupBox()
        Me.seperator = New System.Windows.Forms.GroupBox()
        Me.LnkLblMoreInfo = New System.Windows.Forms.LinkLabel()
        CType(Me.nupYears, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupKeyLength, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpbx_Certificate.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnGenerateCert
        '
        Me.btnGenerateCert.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnGenerateCert.Enabled = False
        Me.btnGenerateCert.Location = New System.Drawing.Point(109, 246)
        Me.btnGenerateCert.Name = "btnGenerateCert"
        Me.btnGenerateCert.Size = New System.Drawing.Size(122, 23)
        Me.btnGenerateCert.TabIndex = 2
        Me.btnGenerateCert.Text = "&Generate Certificate"
        Me.btnGenerateCert.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 139)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(45, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Valid for"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(124, 139)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(32, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "years"
        '
        'nupYears
        '
        Me.nupYears.Location = New System.Drawing.Point(69, 137)
        Me.nupYears.Maximum = New Decimal(New Integer() {25, 0, 0, 0})
        Me.nupYears.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nupYears.Name = "nupYears"
        Me.nupYears.Size = New System.Drawing.Size(49, 20)
        Me.nupYears.TabIndex = 7
        Me.nupYears.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'nupKeyLength
        '
        Me.nupKeyLength.Increment = New Decimal(New Integer() {1024, 0, 0, 0})
        Me.nupKeyLength.Location = New System.Drawing.Point(69, 163)
        Me.nupKeyLength.Maximum = New Decimal(New Integer() {4096, 0, 0, 0})
        Me.nupKeyLength.Minimum = New Decimal(New Integer() {2048, 0, 0, 0})
        Me.nupKeyLength.Name = "nupKeyLength"
        Me.nupKeyLength.Size = New System.Drawing.Size(49, 20)
        Me.nupKeyLength.TabIndex = 10
        Me.nupKeyLength.Value = New Decimal(New Integer() {2048, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 165)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(57, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Key length"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(124, 165)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(23, 13)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "bits"
        '
        'Label5
        '
        Me.Label5.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label5.Location = New System.Drawing.Point(5, 16)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(286, 67)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "You can define how many years the certificate is valid for, and the length of the " &
    "private key. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Note: If y" &
    "ou choose to mark the private key as non-exportable, these options are disabled."
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(237, 246)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(3, 99)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(49, 13)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = "Subject: "
        '
        'TxtBxSubject
        '
        Me.TxtBxSubject.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxSubject.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.TxtBxSubject.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TxtBxSubject.Location = New System.Drawing.Point(63, 96)
        Me.TxtBxSubject.Name = "TxtBxSubject"
        Me.TxtBxSubject.Size = New System.Drawing.Size(228, 20)
        Me.TxtBxSubject.TabIndex = 4
        Me.TxtBxSubject.Text = "RallaTix Service"
        '
        'LnkLblDefault
        '
        Me.LnkLblDefault.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LnkLblDefault.AutoSize = True
        Me.LnkLblDefault.Location = New System.Drawing.Point(250, 119)
        Me.LnkLblDefault.Name = "LnkLblDefault"
        Me.LnkLblDefault.Size = New System.Drawing.Size(41, 13)
        Me.LnkLblDefault.TabIndex = 5
        Me.LnkLblDefault.TabStop = True
        Me.LnkLblDefault.Text = "Default"
        '
        'chkbox_DisablePrivateKeyExport
        '
        Me.chkbox_DisablePrivateKeyExport.AutoSize = True
        Me.chkbox_DisablePrivateKeyExport.Location = New System.Drawing.Point(12, 223)
        Me.chkbox_DisablePrivateKeyExport.Name = "chkbox_DisablePrivateKeyExport"
        Me.chkbox_DisablePrivateKeyExport.Size = New System.Drawing.Size(151, 17)
        Me.chkbox_DisablePrivateKeyExport.TabIndex = 1
        Me.chkbox_DisablePrivateKeyExport.Text = "Disable Private Key Export"
        Me.chkbox_DisablePrivateKeyExport.UseVisualStyleBackColor = True
        '
        'grpbx_Certificate
        '
        Me.grpbx_Certificate.Controls.Add(Me.seperator)
        Me.grpbx_Certificate.Controls.Add(Me.LnkLblMoreInfo)
        Me.grpbx_Certificate.Controls.Add(Me.LnkLblDefault)
        Me.grpbx_Certificate.Controls.Add(Me.nupKeyLength)
        Me.grpbx_Certificate.Controls.Add(Me.nupYears)
        Me.grpbx_Certificate.Controls.Add(Me.TxtBxSubject)
        Me.grpbx_Certificate.Controls.Add(Me.Label3)
        Me.grpbx_Certificate.Controls.Add(Me.Label4)
        Me.grpbx_Certificate.Controls.Add(Me.Label6)
        Me.grpbx_Certificate.Controls.Add(Me.Label2)
        Me.grpbx_Certificate.Controls.Add(Me.Label5)
        Me.grpbx_Certificate.Controls.Add(Me.Label1)
        Me.grpbx_Certificate.Location = New System.Drawing.Point(12, 12)
        Me.grpbx_Certificate.Name = "grpbx_Certificate"
        Me.grpbx_Certificate.Size = New System.Drawing.Size(300, 196)
        Me.grpbx_Certificate.TabIndex = 0
        Me.grpbx_Certificate.TabStop = False
        Me.grpbx_Certificate.Text = "WSUS Code Signing Certificate"
        '
        'seperator
        '
        Me.seperator.Location = New System.Drawing.Point(6, 79)
        Me.seperator.Name = "seperator"
        Me.seperator.Size = New System.Drawing.Size(285, 10)
        Me.seperator.TabIndex = 2
        Me.seperator.TabStop = False
        '
        'LnkLblMoreInfo
        '
        Me.LnkLblMoreInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LnkLblMoreInfo.AutoSize = True
        Me.LnkLblMoreInfo.Location = New System.Drawing.Point(177, 0)
        Me.LnkLblMoreInfo.Name = "LnkLblMoreInfo"
        Me.LnkLblMoreInfo.Size = New System.Drawing.Size(52, 13)
        Me.LnkLblMoreInfo.TabIndex = 0
        Me.LnkLblMoreInfo.TabStop = True
        Me.LnkLblMoreInfo.Text = "More Info"
        '
        'FrmCertOptions
        '
        Me.AcceptButton = Me.btnGenerateCert
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(324, 276)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnGenerateCert)
        Me.Controls.Add(Me.grpbx_Certificate)
        Me.Controls.Add(Me.chkbox_DisablePrivateKeyExport)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(330, 255)
        Me.Name = "FrmCertOptions"
        Me.ShowIcon = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Certificate Options"
        CType(Me.nupYears, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupKeyLength, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpbx_Certificate.ResumeLayout(False)
        Me.grpbx_Certificate.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnGenerateCert As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents nupYears As NumericUpDown
    Friend WithEvents nupKeyLength As NumericUpDown
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents btnCancel As Button
    Friend WithEvents Label6 As Label
    Friend WithEvents TxtBxSubject As TextBox
    Friend WithEvents LnkLblDefault As LinkLabel
    Friend WithEvents chkbox_DisablePrivateKeyExport As CheckBox
    Friend WithEvents grpbx_Certificate As GroupBox
    Friend WithEvents LnkLblMoreInfo As LinkLabel
    Friend WithEvents seperator As GroupBox
End Class
End Namespace
