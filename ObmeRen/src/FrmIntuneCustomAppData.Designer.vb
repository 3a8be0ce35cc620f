Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmIntuneCustomAppData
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
		Me.LnkLblShowDefaultDescription = New System.Windows.Forms.LinkLabel()
		Me.PctBxIcon = New System.Windows.Forms.PictureBox()
		Me.BtnBrowseForIcon = New System.Windows.Forms.Button()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.TxtBxLocalizedDescription = New System.Windows.Forms.TextBox()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.TxtBxIconPath = New System.Windows.Forms.TextBox()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.BtnOk = New System.Windows.Forms.Button()
		Me.BtnCancel = New System.Windows.Forms.Button()
		Me.LnkLblOriginalName = New System.Windows.Forms.LinkLabel()
		Me.LnkLblVersion = New System.Windows.Forms.LinkLabel()
		Me.LnkLblProductName = New System.Windows.Forms.LinkLabel()
		Me.LnkLblVendorName = New System.Windows.Forms.LinkLabel()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.Label5 = New System.Windows.Forms.Label()
		Me.TxtBxNamingConvention = New System.Windows.Forms.TextBox()
		CType(Me.PctBxIcon, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'LnkLblShowDefaultDescription
		'
		Me.LnkLblShowDefaultDescription.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.LnkLblShowDefaultDescription.AutoSize = True
		Me.LnkLblShowDefaultDescription.Location = New System.Drawing.Point(290, 228)
		Me.LnkLblShowDefaultDescription.Name = "LnkLblShowDefaultDescription"
		Me.LnkLblShowDefaultDescription.Size = New System.Drawing.Size(167, 13)
		Me.LnkLblShowDefaultDescription.TabIndex = 10
		Me.LnkLblShowDefaultDescription.TabStop = True
		Me.LnkLblShowDefaultDescription.Text = "Show default localized description"
		'
		'PctBxIcon
		'
		Me.PctBxIcon.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.PctBxIcon.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.PctBxIcon.Location = New System.Drawing.Point(12, 283)
		Me.PctBxIcon.Name = "PctBxIcon"
		Me.PctBxIcon.Size = New System.Drawing.Size(128, 128)
		Me.PctBxIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
		Me.PctBxIcon.TabIndex = 22
		Me.PctBxIcon.TabStop = False
		'
		'BtnBrowseForIcon
		'
		Me.BtnBrowseForIcon.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.BtnBrowseForIcon.Location = New System.Drawing.Point(382, 253)
		Me.BtnBrowseForIcon.Name = "BtnBrowseForIcon"
		Me.BtnBrowseForIcon.Size = New System.Drawing.Size(75, 23)
		Me.BtnBrowseForIcon.TabIndex = 13
		Me.BtnBrowseForIcon.Text = "&Browse…"
		Me.BtnBrowseForIcon.UseVisualStyleBackColor = True
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.Location = New System.Drawing.Point(12, 138)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(101, 13)
		Me.Label4.TabIndex = 8
		Me.Label4.Text = "Custom Description:"
		'
		'TxtBxLocalizedDescription
		'
		Me.TxtBxLocalizedDescription.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.TxtBxLocalizedDescription.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
		Me.TxtBxLocalizedDescription.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
		Me.TxtBxLocalizedDescription.Location = New System.Drawing.Point(12, 154)
		Me.TxtBxLocalizedDescription.Multiline = True
		Me.TxtBxLocalizedDescription.Name = "TxtBxLocalizedDescription"
		Me.TxtBxLocalizedDescription.Size = New System.Drawing.Size(445, 66)
		Me.TxtBxLocalizedDescription.TabIndex = 9
		'
		'Label2
		'
		Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Label2.AutoSize = True
		Me.Label2.Location = New System.Drawing.Point(12, 239)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(72, 13)
		Me.Label2.TabIndex = 11
		Me.Label2.Text = "Custom Icon: "
		'
		'TxtBxIconPath
		'
		Me.TxtBxIconPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.TxtBxIconPath.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
		Me.TxtBxIconPath.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories
		Me.TxtBxIconPath.Location = New System.Drawing.Point(12, 255)
		Me.TxtBxIconPath.Name = "TxtBxIconPath"
		Me.TxtBxIconPath.Size = New System.Drawing.Size(364, 20)
		Me.TxtBxIconPath.TabIndex = 12
		'
		'Label1
		'
		Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Label1.Location = New System.Drawing.Point(12, 9)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(445, 46)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "You can choose the name, description and what icon we will use when we publish/up" &
    "date an application into Intune. Leave empty to use default values."
		'
		'BtnOk
		'
		Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.BtnOk.Location = New System.Drawing.Point(301, 398)
		Me.BtnOk.Name = "BtnOk"
		Me.BtnOk.Size = New System.Drawing.Size(75, 23)
		Me.BtnOk.TabIndex = 14
		Me.BtnOk.Text = "&Ok"
		Me.BtnOk.UseVisualStyleBackColor = True
		'
		'BtnCancel
		'
		Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.BtnCancel.Location = New System.Drawing.Point(382, 398)
		Me.BtnCancel.Name = "BtnCancel"
		Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
		Me.BtnCancel.TabIndex = 15
		Me.BtnCancel.Text = "&Cancel"
		Me.BtnCancel.UseVisualStyleBackColor = True
		'
		'LnkLblOriginalName
		'
		Me.LnkLblOriginalName.AutoSize = True
		Me.LnkLblOriginalName.Location = New System.Drawing.Point(258, 109)
		Me.LnkLblOriginalName.Name = "LnkLblOriginalName"
		Me.LnkLblOriginalName.Size = New System.Drawing.Size(86, 13)
		Me.LnkLblOriginalName.TabIndex = 7
		Me.LnkLblOriginalName.TabStop = True
		Me.LnkLblOriginalName.Text = "%OriginalName%"
		'
		'LnkLblVersion
		'
		Me.LnkLblVersion.AutoSize = True
		Me.LnkLblVersion.Location = New System.Drawing.Point(194, 109)
		Me.LnkLblVersion.Name = "LnkLblVersion"
		Me.LnkLblVersion.Size = New System.Drawing.Size(58, 13)
		Me.LnkLblVersion.TabIndex = 6
		Me.LnkLblVersion.TabStop = True
		Me.LnkLblVersion.Text = "%Version%"
		'
		'LnkLblProductName
		'
		Me.LnkLblProductName.AutoSize = True
		Me.LnkLblProductName.Location = New System.Drawing.Point(100, 109)
		Me.LnkLblProductName.Name = "LnkLblProductName"
		Me.LnkLblProductName.Size = New System.Drawing.Size(88, 13)
		Me.LnkLblProductName.TabIndex = 5
		Me.LnkLblProductName.TabStop = True
		Me.LnkLblProductName.Text = "%ProductName%"
		'
		'LnkLblVendorName
		'
		Me.LnkLblVendorName.AutoSize = True
		Me.LnkLblVendorName.Location = New System.Drawing.Point(9, 109)
		Me.LnkLblVendorName.Name = "LnkLblVendorName"
		Me.LnkLblVendorName.Size = New System.Drawing.Size(85, 13)
		Me.LnkLblVendorName.TabIndex = 4
		Me.LnkLblVendorName.TabStop = True
		Me.LnkLblVendorName.Text = "%VendorName%"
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
		'Label5
		'
		Me.Label5.AutoSize = True
		Me.Label5.Location = New System.Drawing.Point(12, 55)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(76, 13)
		Me.Label5.TabIndex = 1
		Me.Label5.Text = "Custom Name:"
		'
		'TxtBxNamingConvention
		'
		Me.TxtBxNamingConvention.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.TxtBxNamingConvention.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
		Me.TxtBxNamingConvention.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
		Me.TxtBxNamingConvention.Location = New System.Drawing.Point(12, 71)
		Me.TxtBxNamingConvention.Name = "TxtBxNamingConvention"
		Me.TxtBxNamingConvention.Size = New System.Drawing.Size(445, 20)
		Me.TxtBxNamingConvention.TabIndex = 2
		'
		'FrmIntuneCustomAppData
		'
		Me.AcceptButton = Me.BtnOk
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.CancelButton = Me.BtnCancel
		Me.ClientSize = New System.Drawing.Size(469, 431)
		Me.Controls.Add(Me.LnkLblOriginalName)
		Me.Controls.Add(Me.LnkLblVersion)
		Me.Controls.Add(Me.LnkLblProductName)
		Me.Controls.Add(Me.LnkLblVendorName)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.Label5)
		Me.Controls.Add(Me.TxtBxNamingConvention)
		Me.Controls.Add(Me.LnkLblShowDefaultDescription)
		Me.Controls.Add(Me.PctBxIcon)
		Me.Controls.Add(Me.BtnBrowseForIcon)
		Me.Controls.Add(Me.Label4)
		Me.Controls.Add(Me.TxtBxLocalizedDescription)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.TxtBxIconPath)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.BtnOk)
		Me.Controls.Add(Me.BtnCancel)
		Me.MinimumSize = New System.Drawing.Size(485, 450)
		Me.Name = "FrmIntuneCustomAppData"
		Me.ShowIcon = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Custom Icon and Properties"
		CType(Me.PctBxIcon, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

    Friend WithEvents LnkLblShowDefaultDescription As System.Windows.Forms.LinkLabel
    Friend WithEvents PctBxIcon As System.Windows.Forms.PictureBox
    Friend WithEvents BtnBrowseForIcon As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TxtBxLocalizedDescription As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TxtBxIconPath As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents BtnOk As System.Windows.Forms.Button
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents LnkLblOriginalName As System.Windows.Forms.LinkLabel
    Friend WithEvents LnkLblVersion As System.Windows.Forms.LinkLabel
    Friend WithEvents LnkLblProductName As System.Windows.Forms.LinkLabel
    Friend WithEvents LnkLblVendorName As System.Windows.Forms.LinkLabel
    Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents Label5 As System.Windows.Forms.Label
	Friend WithEvents TxtBxNamingConvention As System.Windows.Forms.TextBox
End Class
End Namespace
