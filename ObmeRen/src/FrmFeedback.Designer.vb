Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmFeedBack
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
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtBxName = New System.Windows.Forms.TextBox()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TxtBxEmail = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxtBxComment = New System.Windows.Forms.TextBox()
        Me.LblTitle = New System.Windows.Forms.Label()
        Me.ChkBxIncludeScreenshot = New System.Windows.Forms.CheckBox()
        Me.PctBxScreenshot = New System.Windows.Forms.PictureBox()
        Me.LnkLblIdeaPortal = New System.Windows.Forms.LinkLabel()
        Me.ChkBxIncludeAppLog = New System.Windows.Forms.CheckBox()
        Me.CmbBxScreenIndex = New System.Windows.Forms.ComboBox()
        Me.PctBxRefresh = New System.Windows.Forms.PictureBox()
        Me.LblCharacterCount = New System.Windows.Forms.Label()
        CType(Me.PctBxScreenshot, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PctBxRefresh, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(446, 486)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 11
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 49)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(41, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Name: "
        '
        'TxtBxName
        '
        Me.TxtBxName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxName.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.TxtBxName.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TxtBxName.Location = New System.Drawing.Point(75, 46)
        Me.TxtBxName.Name = "TxtBxName"
        Me.TxtBxName.Size = New System.Drawing.Size(446, 20)
        Me.TxtBxName.TabIndex = 2
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.BtnOk.Enabled = False
        Me.BtnOk.Location = New System.Drawing.Point(365, 486)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(75, 23)
        Me.BtnOk.TabIndex = 10
        Me.BtnOk.Text = "&Ok"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 75)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(38, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Email: "
        '
        'TxtBxEmail
        '
        Me.TxtBxEmail.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxEmail.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.TxtBxEmail.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TxtBxEmail.Location = New System.Drawing.Point(75, 72)
        Me.TxtBxEmail.Name = "TxtBxEmail"
        Me.TxtBxEmail.Size = New System.Drawing.Size(446, 20)
        Me.TxtBxEmail.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 98)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(57, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Comment: "
        '
        'TxtBxComment
        '
        Me.TxtBxComment.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxComment.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.TxtBxComment.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TxtBxComment.BackColor = System.Drawing.Color.LightYellow
        Me.TxtBxComment.Location = New System.Drawing.Point(75, 98)
        Me.TxtBxComment.MaxLength = 10000
        Me.TxtBxComment.Multiline = True
        Me.TxtBxComment.Name = "TxtBxComment"
        Me.TxtBxComment.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtBxComment.Size = New System.Drawing.Size(446, 176)
        Me.TxtBxComment.TabIndex = 6
        '
        'LblTitle
        '
        Me.LblTitle.AutoSize = True
        Me.LblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblTitle.Location = New System.Drawing.Point(12, 9)
        Me.LblTitle.Name = "LblTitle"
        Me.LblTitle.Size = New System.Drawing.Size(124, 17)
        Me.LblTitle.TabIndex = 0
        Me.LblTitle.Text = "We love feedback!"
        '
        'ChkBxIncludeScreenshot
        '
        Me.ChkBxIncludeScreenshot.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ChkBxIncludeScreenshot.AutoSize = True
        Me.ChkBxIncludeScreenshot.Location = New System.Drawing.Point(12, 318)
        Me.ChkBxIncludeScreenshot.Name = "ChkBxIncludeScreenshot"
        Me.ChkBxIncludeScreenshot.Size = New System.Drawing.Size(116, 17)
        Me.ChkBxIncludeScreenshot.TabIndex = 8
        Me.ChkBxIncludeScreenshot.Text = "Include screenshot"
        Me.ChkBxIncludeScreenshot.UseVisualStyleBackColor = True
        '
        'PctBxScreenshot
        '
        Me.PctBxScreenshot.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.PctBxScreenshot.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.PctBxScreenshot.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PctBxScreenshot.Location = New System.Drawing.Point(12, 341)
        Me.PctBxScreenshot.Name = "PctBxScreenshot"
        Me.PctBxScreenshot.Size = New System.Drawing.Size(230, 136)
        Me.PctBxScreenshot.TabIndex = 10
        Me.PctBxScreenshot.TabStop = False
        '
        'LnkLblIdeaPortal
        '
        Me.LnkLblIdeaPortal.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LnkLblIdeaPortal.AutoSize = True
        Me.LnkLblIdeaPortal.Location = New System.Drawing.Point(12, 499)
        Me.LnkLblIdeaPortal.Name = "LnkLblIdeaPortal"
        Me.LnkLblIdeaPortal.Size = New System.Drawing.Size(183, 13)
        Me.LnkLblIdeaPortal.TabIndex = 9
        Me.LnkLblIdeaPortal.TabStop = True
        Me.LnkLblIdeaPortal.Text = "Request a feature on our Ideas portal"
        '
        'ChkBxIncludeAppLog
        '
        Me.ChkBxIncludeAppLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ChkBxIncludeAppLog.AutoSize = True
        Me.ChkBxIncludeAppLog.Location = New System.Drawing.Point(12, 295)
        Me.ChkBxIncludeAppLog.Name = "ChkBxIncludeAppLog"
        Me.ChkBxIncludeAppLog.Size = New System.Drawing.Size(132, 17)
        Me.ChkBxIncludeAppLog.TabIndex = 7
        Me.ChkBxIncludeAppLog.Text = "Include application log"
        Me.ChkBxIncludeAppLog.UseVisualStyleBackColor = True
        '
        'CmbBxScreenIndex
        '
        Me.CmbBxScreenIndex.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CmbBxScreenIndex.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbBxScreenIndex.Enabled = False
        Me.CmbBxScreenIndex.FormattingEnabled = True
        Me.CmbBxScreenIndex.Location = New System.Drawing.Point(150, 314)
        Me.CmbBxScreenIndex.Name = "CmbBxScreenIndex"
        Me.CmbBxScreenIndex.Size = New System.Drawing.Size(59, 21)
        Me.CmbBxScreenIndex.TabIndex = 12
        '
        'PctBxRefresh
        '
        Me.PctBxRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.PctBxRefresh.BackgroundImage = Global.My.Resources.Resources.refresh
        Me.PctBxRefresh.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.PctBxRefresh.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PctBxRefresh.Enabled = False
        Me.PctBxRefresh.Location = New System.Drawing.Point(218, 313)
        Me.PctBxRefresh.Name = "PctBxRefresh"
        Me.PctBxRefresh.Size = New System.Drawing.Size(24, 24)
        Me.PctBxRefresh.TabIndex = 13
        Me.PctBxRefresh.TabStop = False
        '
        'LblCharacterCount
        '
        Me.LblCharacterCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblCharacterCount.Location = New System.Drawing.Point(466, 277)
        Me.LblCharacterCount.Name = "LblCharacterCount"
        Me.LblCharacterCount.Size = New System.Drawing.Size(55, 21)
        Me.LblCharacterCount.TabIndex = 14
        Me.LblCharacterCount.Text = "10 000"
        Me.LblCharacterCount.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'FrmFeedBack
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(533, 521)
        Me.Controls.Add(Me.LblCharacterCount)
        Me.Controls.Add(Me.PctBxRefresh)
        Me.Controls.Add(Me.CmbBxScreenIndex)
        Me.Controls.Add(Me.ChkBxIncludeAppLog)
        Me.Controls.Add(Me.LnkLblIdeaPortal)
        Me.Controls.Add(Me.PctBxScreenshot)
        Me.Controls.Add(Me.ChkBxIncludeScreenshot)
        Me.Controls.Add(Me.LblTitle)
        Me.Controls.Add(Me.TxtBxComment)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TxtBxEmail)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TxtBxName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(458, 467)
        Me.Name = "FrmFeedBack"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Send feedback"
        CType(Me.PctBxScreenshot, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PctBxRefresh, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TxtBxName As System.Windows.Forms.TextBox
    Friend WithEvents BtnOk As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TxtBxEmail As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TxtBxComment As System.Windows.Forms.TextBox
    Friend WithEvents LblTitle As System.Windows.Forms.Label
    Friend WithEvents ChkBxIncludeScreenshot As System.Windows.Forms.CheckBox
    Friend WithEvents PctBxScreenshot As System.Windows.Forms.PictureBox
    Friend WithEvents LnkLblIdeaPortal As System.Windows.Forms.LinkLabel
    Friend WithEvents ChkBxIncludeAppLog As System.Windows.Forms.CheckBox
    Friend WithEvents CmbBxScreenIndex As System.Windows.Forms.ComboBox
    Friend WithEvents PctBxRefresh As System.Windows.Forms.PictureBox
    Friend WithEvents LblCharacterCount As System.Windows.Forms.Label
End Class
End Namespace
