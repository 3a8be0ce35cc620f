Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmIntuneNamingConvention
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
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.LblTitle = New System.Windows.Forms.Label()
        Me.TxtBxNamingConvention = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LnkLblVendorName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblProductName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblVersion = New System.Windows.Forms.LinkLabel()
        Me.LnkLblOriginalName = New System.Windows.Forms.LinkLabel()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(297, 176)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 9
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.BtnOk.Location = New System.Drawing.Point(216, 176)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 8
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'LblTitle
        '
        Me.LblTitle.Location = New System.Drawing.Point(12, 15)
        Me.LblTitle.Name = "LblTitle"
        Me.LblTitle.Size = New System.Drawing.Size(776, 39)
        Me.LblTitle.TabIndex = 0
        Me.LblTitle.Text = "Define naming convention for: "
        '
        'TxtBxNamingConvention
        '
        Me.TxtBxNamingConvention.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxNamingConvention.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.TxtBxNamingConvention.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TxtBxNamingConvention.Location = New System.Drawing.Point(65, 57)
        Me.TxtBxNamingConvention.Name = "TxtBxNamingConvention"
        Me.TxtBxNamingConvention.Size = New System.Drawing.Size(307, 20)
        Me.TxtBxNamingConvention.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 60)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(47, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Pattern: "
        '
        'Label3
        '
        Me.Label3.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 94)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(155, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Possible values (Click to insert):"
        '
        'LnkLblVendorName
        '
        Me.LnkLblVendorName.AutoSize = True
        Me.LnkLblVendorName.CausesValidation = False
        Me.LnkLblVendorName.Location = New System.Drawing.Point(20, 109)
        Me.LnkLblVendorName.Name = "LnkLblVendorName"
        Me.LnkLblVendorName.Size = New System.Drawing.Size(85, 13)
        Me.LnkLblVendorName.TabIndex = 4
        Me.LnkLblVendorName.TabStop = True
        Me.LnkLblVendorName.Text = "%VendorName%"
        '
        'LnkLblProductName
        '
        Me.LnkLblProductName.AutoSize = True
        Me.LnkLblProductName.CausesValidation = False
        Me.LnkLblProductName.Location = New System.Drawing.Point(20, 127)
        Me.LnkLblProductName.Name = "LnkLblProductName"
        Me.LnkLblProductName.Size = New System.Drawing.Size(88, 13)
        Me.LnkLblProductName.TabIndex = 5
        Me.LnkLblProductName.TabStop = True
        Me.LnkLblProductName.Text = "%ProductName%"
        '
        'LnkLblVersion
        '
        Me.LnkLblVersion.AutoSize = True
        Me.LnkLblVersion.CausesValidation = False
        Me.LnkLblVersion.Location = New System.Drawing.Point(20, 145)
        Me.LnkLblVersion.Name = "LnkLblVersion"
        Me.LnkLblVersion.Size = New System.Drawing.Size(58, 13)
        Me.LnkLblVersion.TabIndex = 6
        Me.LnkLblVersion.TabStop = True
        Me.LnkLblVersion.Text = "%Version%"
        '
        'LnkLblOriginalName
        '
        Me.LnkLblOriginalName.AutoSize = True
        Me.LnkLblOriginalName.CausesValidation = False
        Me.LnkLblOriginalName.Location = New System.Drawing.Point(20, 163)
        Me.LnkLblOriginalName.Name = "LnkLblOriginalName"
        Me.LnkLblOriginalName.Size = New System.Drawing.Size(86, 13)
        Me.LnkLblOriginalName.TabIndex = 7
        Me.LnkLblOriginalName.TabStop = True
        Me.LnkLblOriginalName.Text = "%OriginalName%"
        '
        'FrmIntuneNamingConvention
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(384, 211)
        Me.Controls.Add(Me.LnkLblOriginalName)
        Me.Controls.Add(Me.LnkLblVersion)
        Me.Controls.Add(Me.LnkLblProductName)
        Me.Controls.Add(Me.LnkLblVendorName)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TxtBxNamingConvention)
        Me.Controls.Add(Me.LblTitle)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.MinimumSize = New System.Drawing.Size(400, 250)
        Me.Name = "FrmIntuneNamingConvention"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Intune naming convention"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents BtnOk As System.Windows.Forms.Button
    Friend WithEvents LblTitle As System.Windows.Forms.Label
    Friend WithEvents TxtBxNamingConvention As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents LnkLblVendorName As System.Windows.Forms.LinkLabel
    Friend WithEvents LnkLblProductName As System.Windows.Forms.LinkLabel
    Friend WithEvents LnkLblVersion As System.Windows.Forms.LinkLabel
    Friend WithEvents LnkLblOriginalName As System.Windows.Forms.LinkLabel
End Class
End Namespace
