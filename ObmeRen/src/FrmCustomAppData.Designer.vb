Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmCustomAppData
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtBxIconPath = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.BtnBrowseForIcon = New System.Windows.Forms.Button()
        Me.TxtBxLocalizedName = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxtBxLocalizedDescription = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TxtBxAppName = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.PctBxIcon = New System.Windows.Forms.PictureBox()
        Me.LnkLblShowDefaultDescription = New System.Windows.Forms.LinkLabel()
        Me.LnkLblOriginalName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblVersion = New System.Windows.Forms.LinkLabel()
        Me.LnkLblProductName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblVendorName = New System.Windows.Forms.LinkLabel()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.LnkLblLocalizedOriginalName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblLocalizedVersion = New System.Windows.Forms.LinkLabel()
        Me.LnkLblLocalizedProductName = New System.Windows.Forms.LinkLabel()
        Me.LnkLblLocalizedVendorName = New System.Windows.Forms.LinkLabel()
        Me.Label7 = New System.Windows.Forms.Label()
        CType(Me.PctBxIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(382, 393)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 22
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Location = New System.Drawing.Point(301, 393)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 21
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(445, 46)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "You can choose the name, description and what icon we will use when we publish/up" & _
    "date an application into ConfigMgr. Leave empty to use default values."
        '
        'TxtBxIconPath
        '
        Me.TxtBxIconPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxIconPath.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.TxtBxIconPath.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories
        Me.TxtBxIconPath.Location = New System.Drawing.Point(12, 324)
        Me.TxtBxIconPath.Name = "TxtBxIconPath"
        Me.TxtBxIconPath.Size = New System.Drawing.Size(364, 20)
        Me.TxtBxIconPath.TabIndex = 19
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 308)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(34, 13)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "Icon: "
        '
        'BtnBrowseForIcon
        '
        Me.BtnBrowseForIcon.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnBrowseForIcon.Location = New System.Drawing.Point(382, 322)
        Me.BtnBrowseForIcon.Name = "BtnBrowseForIcon"
        Me.BtnBrowseForIcon.Size = New System.Drawing.Size(75, 23)
        Me.BtnBrowseForIcon.TabIndex = 20
        Me.BtnBrowseForIcon.Text = "&Browse…"
        Me.BtnBrowseForIcon.UseVisualStyleBackColor = True
        '
        'TxtBxLocalizedName
        '
        Me.TxtBxLocalizedName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxLocalizedName.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.TxtBxLocalizedName.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TxtBxLocalizedName.Location = New System.Drawing.Point(12, 157)
        Me.TxtBxLocalizedName.Name = "TxtBxLocalizedName"
        Me.TxtBxLocalizedName.Size = New System.Drawing.Size(445, 20)
        Me.TxtBxLocalizedName.TabIndex = 9
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 141)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(141, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Localized application name: "
        '
        'TxtBxLocalizedDescription
        '
        Me.TxtBxLocalizedDescription.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxLocalizedDescription.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.TxtBxLocalizedDescription.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TxtBxLocalizedDescription.Location = New System.Drawing.Point(12, 237)
        Me.TxtBxLocalizedDescription.Multiline = True
        Me.TxtBxLocalizedDescription.Name = "TxtBxLocalizedDescription"
        Me.TxtBxLocalizedDescription.Size = New System.Drawing.Size(445, 57)
        Me.TxtBxLocalizedDescription.TabIndex = 16
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 221)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(112, 13)
        Me.Label4.TabIndex = 15
        Me.Label4.Text = "Localized description: "
        '
        'TxtBxAppName
        '
        Me.TxtBxAppName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxAppName.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.TxtBxAppName.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TxtBxAppName.Location = New System.Drawing.Point(12, 76)
        Me.TxtBxAppName.Name = "TxtBxAppName"
        Me.TxtBxAppName.Size = New System.Drawing.Size(445, 20)
        Me.TxtBxAppName.TabIndex = 2
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 60)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(94, 13)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Application name: "
        '
        'PctBxIcon
        '
        Me.PctBxIcon.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.PctBxIcon.Location = New System.Drawing.Point(12, 352)
        Me.PctBxIcon.Name = "PctBxIcon"
        Me.PctBxIcon.Size = New System.Drawing.Size(64, 64)
        Me.PctBxIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PctBxIcon.TabIndex = 12
        Me.PctBxIcon.TabStop = False
        '
        'LnkLblShowDefaultDescription
        '
        Me.LnkLblShowDefaultDescription.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LnkLblShowDefaultDescription.AutoSize = True
        Me.LnkLblShowDefaultDescription.Location = New System.Drawing.Point(290, 297)
        Me.LnkLblShowDefaultDescription.Name = "LnkLblShowDefaultDescription"
        Me.LnkLblShowDefaultDescription.Size = New System.Drawing.Size(167, 13)
        Me.LnkLblShowDefaultDescription.TabIndex = 17
        Me.LnkLblShowDefaultDescription.TabStop = True
        Me.LnkLblShowDefaultDescription.Text = "Show default localized description"
        '
        'LnkLblOriginalName
        '
        Me.LnkLblOriginalName.AutoSize = True
        Me.LnkLblOriginalName.Location = New System.Drawing.Point(258, 114)
        Me.LnkLblOriginalName.Name = "LnkLblOriginalName"
        Me.LnkLblOriginalName.Size = New System.Drawing.Size(86, 13)
        Me.LnkLblOriginalName.TabIndex = 7
        Me.LnkLblOriginalName.TabStop = True
        Me.LnkLblOriginalName.Text = "%OriginalName%"
        '
        'LnkLblVersion
        '
        Me.LnkLblVersion.AutoSize = True
        Me.LnkLblVersion.Location = New System.Drawing.Point(194, 114)
        Me.LnkLblVersion.Name = "LnkLblVersion"
        Me.LnkLblVersion.Size = New System.Drawing.Size(58, 13)
        Me.LnkLblVersion.TabIndex = 6
        Me.LnkLblVersion.TabStop = True
        Me.LnkLblVersion.Text = "%Version%"
        '
        'LnkLblProductName
        '
        Me.LnkLblProductName.AutoSize = True
        Me.LnkLblProductName.Location = New System.Drawing.Point(100, 114)
        Me.LnkLblProductName.Name = "LnkLblProductName"
        Me.LnkLblProductName.Size = New System.Drawing.Size(88, 13)
        Me.LnkLblProductName.TabIndex = 5
        Me.LnkLblProductName.TabStop = True
        Me.LnkLblProductName.Text = "%ProductName%"
        '
        'LnkLblVendorName
        '
        Me.LnkLblVendorName.AutoSize = True
        Me.LnkLblVendorName.Location = New System.Drawing.Point(9, 114)
        Me.LnkLblVendorName.Name = "LnkLblVendorName"
        Me.LnkLblVendorName.Size = New System.Drawing.Size(85, 13)
        Me.LnkLblVendorName.TabIndex = 4
        Me.LnkLblVendorName.TabStop = True
        Me.LnkLblVendorName.Text = "%VendorName%"
        '
        'Label6
        '
        Me.Label6.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 99)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(155, 13)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = "Possible values (Click to insert):"
        '
        'LnkLblLocalizedOriginalName
        '
        Me.LnkLblLocalizedOriginalName.AutoSize = True
        Me.LnkLblLocalizedOriginalName.Location = New System.Drawing.Point(258, 195)
        Me.LnkLblLocalizedOriginalName.Name = "LnkLblLocalizedOriginalName"
        Me.LnkLblLocalizedOriginalName.Size = New System.Drawing.Size(86, 13)
        Me.LnkLblLocalizedOriginalName.TabIndex = 14
        Me.LnkLblLocalizedOriginalName.TabStop = True
        Me.LnkLblLocalizedOriginalName.Text = "%OriginalName%"
        '
        'LnkLblLocalizedVersion
        '
        Me.LnkLblLocalizedVersion.AutoSize = True
        Me.LnkLblLocalizedVersion.Location = New System.Drawing.Point(194, 195)
        Me.LnkLblLocalizedVersion.Name = "LnkLblLocalizedVersion"
        Me.LnkLblLocalizedVersion.Size = New System.Drawing.Size(58, 13)
        Me.LnkLblLocalizedVersion.TabIndex = 13
        Me.LnkLblLocalizedVersion.TabStop = True
        Me.LnkLblLocalizedVersion.Text = "%Version%"
        '
        'LnkLblLocalizedProductName
        '
        Me.LnkLblLocalizedProductName.AutoSize = True
        Me.LnkLblLocalizedProductName.Location = New System.Drawing.Point(100, 195)
        Me.LnkLblLocalizedProductName.Name = "LnkLblLocalizedProductName"
        Me.LnkLblLocalizedProductName.Size = New System.Drawing.Size(88, 13)
        Me.LnkLblLocalizedProductName.TabIndex = 12
        Me.LnkLblLocalizedProductName.TabStop = True
        Me.LnkLblLocalizedProductName.Text = "%ProductName%"
        '
        'LnkLblLocalizedVendorName
        '
        Me.LnkLblLocalizedVendorName.AutoSize = True
        Me.LnkLblLocalizedVendorName.Location = New System.Drawing.Point(9, 195)
        Me.LnkLblLocalizedVendorName.Name = "LnkLblLocalizedVendorName"
        Me.LnkLblLocalizedVendorName.Size = New System.Drawing.Size(85, 13)
        Me.LnkLblLocalizedVendorName.TabIndex = 11
        Me.LnkLblLocalizedVendorName.TabStop = True
        Me.LnkLblLocalizedVendorName.Text = "%VendorName%"
        '
        'Label7
        '
        Me.Label7.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 180)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(155, 13)
        Me.Label7.TabIndex = 10
        Me.Label7.Text = "Possible values (Click to insert):"
        '
        'FrmCustomAppData
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(469, 428)
        Me.Controls.Add(Me.LnkLblLocalizedOriginalName)
        Me.Controls.Add(Me.LnkLblLocalizedVersion)
        Me.Controls.Add(Me.LnkLblLocalizedProductName)
        Me.Controls.Add(Me.LnkLblLocalizedVendorName)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.LnkLblOriginalName)
        Me.Controls.Add(Me.LnkLblVersion)
        Me.Controls.Add(Me.LnkLblProductName)
        Me.Controls.Add(Me.LnkLblVendorName)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.LnkLblShowDefaultDescription)
        Me.Controls.Add(Me.PctBxIcon)
        Me.Controls.Add(Me.BtnBrowseForIcon)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TxtBxAppName)
        Me.Controls.Add(Me.TxtBxLocalizedDescription)
        Me.Controls.Add(Me.TxtBxLocalizedName)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TxtBxIconPath)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MinimumSize = New System.Drawing.Size(485, 450)
        Me.Name = "FrmCustomAppData"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        CType(Me.PctBxIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnCancel As Button
    Friend WithEvents BtnOk As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents TxtBxIconPath As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents BtnBrowseForIcon As Button
    Friend WithEvents TxtBxLocalizedName As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents TxtBxLocalizedDescription As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents TxtBxAppName As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents PctBxIcon As PictureBox
    Friend WithEvents LnkLblShowDefaultDescription As LinkLabel
    Friend WithEvents LnkLblOriginalName As LinkLabel
    Friend WithEvents LnkLblVersion As LinkLabel
    Friend WithEvents LnkLblProductName As LinkLabel
    Friend WithEvents LnkLblVendorName As LinkLabel
    Friend WithEvents Label6 As Label
    Friend WithEvents LnkLblLocalizedOriginalName As LinkLabel
    Friend WithEvents LnkLblLocalizedVersion As LinkLabel
    Friend WithEvents LnkLblLocalizedProductName As LinkLabel
    Friend WithEvents LnkLblLocalizedVendorName As LinkLabel
    Friend WithEvents Label7 As Label
End Class
End Namespace
