Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmUpdateDetailsViewer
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtBxTitle = New System.Windows.Forms.TextBox()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TxtBxUpdateID = New System.Windows.Forms.TextBox()
        Me.TxtBxFilename = New System.Windows.Forms.TextBox()
        Me.TxtBxCommandLine = New System.Windows.Forms.TextBox()
        Me.TxtBxClassification = New System.Windows.Forms.TextBox()
        Me.TxtBxSeverity = New System.Windows.Forms.TextBox()
        Me.TxtBxCveIDs = New System.Windows.Forms.TextBox()
        Me.TxtBxRevision = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TxtBxArrivalDate = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.TxtBxCreationDate = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.ChkBxIsApproved = New System.Windows.Forms.CheckBox()
        Me.ChkBxIsExpired = New System.Windows.Forms.CheckBox()
        Me.ChkBxIsDeclined = New System.Windows.Forms.CheckBox()
        Me.ChkBxIsSuperseded = New System.Windows.Forms.CheckBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.LnkLblAdditionalInfoUrl = New System.Windows.Forms.LinkLabel()
        Me.TxtBxDescription = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.LnkLblUpdateState = New System.Windows.Forms.LinkLabel()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.LnkLblSupportUrl = New System.Windows.Forms.LinkLabel()
        Me.LnkLblDigest = New System.Windows.Forms.LinkLabel()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(33, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Title: "
        '
        'TxtBxTitle
        '
        Me.TxtBxTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxTitle.Location = New System.Drawing.Point(84, 12)
        Me.TxtBxTitle.Name = "TxtBxTitle"
        Me.TxtBxTitle.ReadOnly = True
        Me.TxtBxTitle.Size = New System.Drawing.Size(488, 20)
        Me.TxtBxTitle.TabIndex = 1
        '
        'BtnClose
        '
        Me.BtnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnClose.Location = New System.Drawing.Point(713, 381)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(75, 23)
        Me.BtnClose.TabIndex = 34
        Me.BtnClose.Text = "&Close"
        Me.BtnClose.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 244)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(59, 13)
        Me.Label2.TabIndex = 22
        Me.Label2.Text = "UpdateID: "
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 270)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 26
        Me.Label3.Text = "Filename: "
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(564, 270)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(38, 13)
        Me.Label4.TabIndex = 28
        Me.Label4.Text = "Hash: "
        '
        'Label5
        '
        Me.Label5.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 296)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(83, 13)
        Me.Label5.TabIndex = 30
        Me.Label5.Text = "Command Line: "
        '
        'Label6
        '
        Me.Label6.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(262, 192)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(74, 13)
        Me.Label6.TabIndex = 12
        Me.Label6.Text = "Classification: "
        '
        'Label7
        '
        Me.Label7.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(262, 217)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(51, 13)
        Me.Label7.TabIndex = 18
        Me.Label7.Text = "Severity: "
        '
        'Label8
        '
        Me.Label8.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 322)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(53, 13)
        Me.Label8.TabIndex = 32
        Me.Label8.Text = "CVE IDs: "
        '
        'TxtBxUpdateID
        '
        Me.TxtBxUpdateID.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TxtBxUpdateID.Location = New System.Drawing.Point(101, 241)
        Me.TxtBxUpdateID.Name = "TxtBxUpdateID"
        Me.TxtBxUpdateID.ReadOnly = True
        Me.TxtBxUpdateID.Size = New System.Drawing.Size(391, 20)
        Me.TxtBxUpdateID.TabIndex = 23
        '
        'TxtBxFilename
        '
        Me.TxtBxFilename.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TxtBxFilename.Location = New System.Drawing.Point(101, 267)
        Me.TxtBxFilename.Name = "TxtBxFilename"
        Me.TxtBxFilename.ReadOnly = True
        Me.TxtBxFilename.Size = New System.Drawing.Size(391, 20)
        Me.TxtBxFilename.TabIndex = 27
        '
        'TxtBxCommandLine
        '
        Me.TxtBxCommandLine.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxCommandLine.Location = New System.Drawing.Point(101, 293)
        Me.TxtBxCommandLine.Name = "TxtBxCommandLine"
        Me.TxtBxCommandLine.ReadOnly = True
        Me.TxtBxCommandLine.Size = New System.Drawing.Size(687, 20)
        Me.TxtBxCommandLine.TabIndex = 31
        '
        'TxtBxClassification
        '
        Me.TxtBxClassification.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TxtBxClassification.Location = New System.Drawing.Point(342, 189)
        Me.TxtBxClassification.Name = "TxtBxClassification"
        Me.TxtBxClassification.ReadOnly = True
        Me.TxtBxClassification.Size = New System.Drawing.Size(150, 20)
        Me.TxtBxClassification.TabIndex = 13
        '
        'TxtBxSeverity
        '
        Me.TxtBxSeverity.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TxtBxSeverity.Location = New System.Drawing.Point(342, 214)
        Me.TxtBxSeverity.Name = "TxtBxSeverity"
        Me.TxtBxSeverity.ReadOnly = True
        Me.TxtBxSeverity.Size = New System.Drawing.Size(150, 20)
        Me.TxtBxSeverity.TabIndex = 19
        '
        'TxtBxCveIDs
        '
        Me.TxtBxCveIDs.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxCveIDs.Location = New System.Drawing.Point(101, 319)
        Me.TxtBxCveIDs.Multiline = True
        Me.TxtBxCveIDs.Name = "TxtBxCveIDs"
        Me.TxtBxCveIDs.ReadOnly = True
        Me.TxtBxCveIDs.Size = New System.Drawing.Size(687, 56)
        Me.TxtBxCveIDs.TabIndex = 33
        '
        'TxtBxRevision
        '
        Me.TxtBxRevision.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxRevision.Location = New System.Drawing.Point(675, 241)
        Me.TxtBxRevision.Name = "TxtBxRevision"
        Me.TxtBxRevision.ReadOnly = True
        Me.TxtBxRevision.Size = New System.Drawing.Size(113, 20)
        Me.TxtBxRevision.TabIndex = 25
        '
        'Label9
        '
        Me.Label9.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(615, 244)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(54, 13)
        Me.Label9.TabIndex = 24
        Me.Label9.Text = "Revision: "
        '
        'TxtBxArrivalDate
        '
        Me.TxtBxArrivalDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TxtBxArrivalDate.Location = New System.Drawing.Point(101, 214)
        Me.TxtBxArrivalDate.Name = "TxtBxArrivalDate"
        Me.TxtBxArrivalDate.ReadOnly = True
        Me.TxtBxArrivalDate.Size = New System.Drawing.Size(155, 20)
        Me.TxtBxArrivalDate.TabIndex = 17
        '
        'Label10
        '
        Me.Label10.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(12, 218)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(68, 13)
        Me.Label10.TabIndex = 16
        Me.Label10.Text = "Arrival Date: "
        '
        'TxtBxCreationDate
        '
        Me.TxtBxCreationDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TxtBxCreationDate.Location = New System.Drawing.Point(101, 189)
        Me.TxtBxCreationDate.Name = "TxtBxCreationDate"
        Me.TxtBxCreationDate.ReadOnly = True
        Me.TxtBxCreationDate.Size = New System.Drawing.Size(155, 20)
        Me.TxtBxCreationDate.TabIndex = 11
        '
        'Label11
        '
        Me.Label11.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(12, 192)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(78, 13)
        Me.Label11.TabIndex = 10
        Me.Label11.Text = "Creation Date: "
        '
        'ChkBxIsApproved
        '
        Me.ChkBxIsApproved.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ChkBxIsApproved.AutoSize = True
        Me.ChkBxIsApproved.Enabled = False
        Me.ChkBxIsApproved.Location = New System.Drawing.Point(611, 194)
        Me.ChkBxIsApproved.Name = "ChkBxIsApproved"
        Me.ChkBxIsApproved.Size = New System.Drawing.Size(72, 17)
        Me.ChkBxIsApproved.TabIndex = 14
        Me.ChkBxIsApproved.Text = "Approved"
        Me.ChkBxIsApproved.UseVisualStyleBackColor = True
        '
        'ChkBxIsExpired
        '
        Me.ChkBxIsExpired.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ChkBxIsExpired.AutoSize = True
        Me.ChkBxIsExpired.Enabled = False
        Me.ChkBxIsExpired.Location = New System.Drawing.Point(705, 194)
        Me.ChkBxIsExpired.Name = "ChkBxIsExpired"
        Me.ChkBxIsExpired.Size = New System.Drawing.Size(61, 17)
        Me.ChkBxIsExpired.TabIndex = 15
        Me.ChkBxIsExpired.Text = "Expired"
        Me.ChkBxIsExpired.UseVisualStyleBackColor = True
        '
        'ChkBxIsDeclined
        '
        Me.ChkBxIsDeclined.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ChkBxIsDeclined.AutoSize = True
        Me.ChkBxIsDeclined.Enabled = False
        Me.ChkBxIsDeclined.Location = New System.Drawing.Point(611, 217)
        Me.ChkBxIsDeclined.Name = "ChkBxIsDeclined"
        Me.ChkBxIsDeclined.Size = New System.Drawing.Size(68, 17)
        Me.ChkBxIsDeclined.TabIndex = 20
        Me.ChkBxIsDeclined.Text = "Declined"
        Me.ChkBxIsDeclined.UseVisualStyleBackColor = True
        '
        'ChkBxIsSuperseded
        '
        Me.ChkBxIsSuperseded.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ChkBxIsSuperseded.AutoSize = True
        Me.ChkBxIsSuperseded.Enabled = False
        Me.ChkBxIsSuperseded.Location = New System.Drawing.Point(705, 217)
        Me.ChkBxIsSuperseded.Name = "ChkBxIsSuperseded"
        Me.ChkBxIsSuperseded.Size = New System.Drawing.Size(83, 17)
        Me.ChkBxIsSuperseded.TabIndex = 21
        Me.ChkBxIsSuperseded.Text = "Superseded"
        Me.ChkBxIsSuperseded.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(12, 134)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(90, 13)
        Me.Label12.TabIndex = 6
        Me.Label12.Text = "Information URL: "
        '
        'LnkLblAdditionalInfoUrl
        '
        Me.LnkLblAdditionalInfoUrl.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LnkLblAdditionalInfoUrl.AutoSize = True
        Me.LnkLblAdditionalInfoUrl.Location = New System.Drawing.Point(108, 134)
        Me.LnkLblAdditionalInfoUrl.Name = "LnkLblAdditionalInfoUrl"
        Me.LnkLblAdditionalInfoUrl.Size = New System.Drawing.Size(53, 13)
        Me.LnkLblAdditionalInfoUrl.TabIndex = 7
        Me.LnkLblAdditionalInfoUrl.TabStop = True
        Me.LnkLblAdditionalInfoUrl.Text = "Unknown"
        '
        'TxtBxDescription
        '
        Me.TxtBxDescription.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxDescription.Location = New System.Drawing.Point(84, 38)
        Me.TxtBxDescription.Multiline = True
        Me.TxtBxDescription.Name = "TxtBxDescription"
        Me.TxtBxDescription.ReadOnly = True
        Me.TxtBxDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtBxDescription.Size = New System.Drawing.Size(704, 80)
        Me.TxtBxDescription.TabIndex = 5
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(12, 38)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(66, 13)
        Me.Label13.TabIndex = 4
        Me.Label13.Text = "Description: "
        '
        'Label14
        '
        Me.Label14.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(592, 15)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(38, 13)
        Me.Label14.TabIndex = 2
        Me.Label14.Text = "State: "
        '
        'LnkLblUpdateState
        '
        Me.LnkLblUpdateState.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LnkLblUpdateState.AutoSize = True
        Me.LnkLblUpdateState.Location = New System.Drawing.Point(636, 15)
        Me.LnkLblUpdateState.Name = "LnkLblUpdateState"
        Me.LnkLblUpdateState.Size = New System.Drawing.Size(53, 13)
        Me.LnkLblUpdateState.TabIndex = 3
        Me.LnkLblUpdateState.TabStop = True
        Me.LnkLblUpdateState.Text = "Unknown"
        '
        'Label15
        '
        Me.Label15.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(12, 155)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(75, 13)
        Me.Label15.TabIndex = 8
        Me.Label15.Text = "Support URL: "
        '
        'LnkLblSupportUrl
        '
        Me.LnkLblSupportUrl.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LnkLblSupportUrl.AutoSize = True
        Me.LnkLblSupportUrl.Enabled = False
        Me.LnkLblSupportUrl.Location = New System.Drawing.Point(108, 155)
        Me.LnkLblSupportUrl.Name = "LnkLblSupportUrl"
        Me.LnkLblSupportUrl.Size = New System.Drawing.Size(53, 13)
        Me.LnkLblSupportUrl.TabIndex = 9
        Me.LnkLblSupportUrl.TabStop = True
        Me.LnkLblSupportUrl.Text = "Unknown"
        '
        'LnkLblDigest
        '
        Me.LnkLblDigest.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LnkLblDigest.AutoSize = True
        Me.LnkLblDigest.Location = New System.Drawing.Point(608, 270)
        Me.LnkLblDigest.Name = "LnkLblDigest"
        Me.LnkLblDigest.Size = New System.Drawing.Size(35, 13)
        Me.LnkLblDigest.TabIndex = 35
        Me.LnkLblDigest.TabStop = True
        Me.LnkLblDigest.Text = "digest"
        '
        'FrmUpdateDetailsViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnClose
        Me.ClientSize = New System.Drawing.Size(800, 416)
        Me.Controls.Add(Me.LnkLblDigest)
        Me.Controls.Add(Me.LnkLblUpdateState)
        Me.Controls.Add(Me.LnkLblSupportUrl)
        Me.Controls.Add(Me.LnkLblAdditionalInfoUrl)
        Me.Controls.Add(Me.ChkBxIsSuperseded)
        Me.Controls.Add(Me.ChkBxIsDeclined)
        Me.Controls.Add(Me.ChkBxIsExpired)
        Me.Controls.Add(Me.ChkBxIsApproved)
        Me.Controls.Add(Me.BtnClose)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TxtBxDescription)
        Me.Controls.Add(Me.TxtBxCveIDs)
        Me.Controls.Add(Me.TxtBxSeverity)
        Me.Controls.Add(Me.TxtBxClassification)
        Me.Controls.Add(Me.TxtBxCommandLine)
        Me.Controls.Add(Me.TxtBxCreationDate)
        Me.Controls.Add(Me.TxtBxArrivalDate)
        Me.Controls.Add(Me.TxtBxRevision)
        Me.Controls.Add(Me.TxtBxFilename)
        Me.Controls.Add(Me.TxtBxUpdateID)
        Me.Controls.Add(Me.TxtBxTitle)
        Me.Controls.Add(Me.Label1)
        Me.MinimumSize = New System.Drawing.Size(816, 455)
        Me.Name = "FrmUpdateDetailsViewer"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Update Details"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As Label
    Friend WithEvents TxtBxTitle As TextBox
    Friend WithEvents BtnClose As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents TxtBxUpdateID As TextBox
    Friend WithEvents TxtBxFilename As TextBox
    Friend WithEvents TxtBxCommandLine As TextBox
    Friend WithEvents TxtBxClassification As TextBox
    Friend WithEvents TxtBxSeverity As TextBox
    Friend WithEvents TxtBxCveIDs As TextBox
    Friend WithEvents TxtBxRevision As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents TxtBxArrivalDate As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents TxtBxCreationDate As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents ChkBxIsApproved As CheckBox
    Friend WithEvents ChkBxIsExpired As CheckBox
    Friend WithEvents ChkBxIsDeclined As CheckBox
    Friend WithEvents ChkBxIsSuperseded As CheckBox
    Friend WithEvents Label12 As Label
    Friend WithEvents LnkLblAdditionalInfoUrl As LinkLabel
    Friend WithEvents TxtBxDescription As TextBox
    Friend WithEvents Label13 As Label
    Friend WithEvents Label14 As Label
    Friend WithEvents LnkLblUpdateState As LinkLabel
    Friend WithEvents Label15 As Label
    Friend WithEvents LnkLblSupportUrl As LinkLabel
    Friend WithEvents LnkLblDigest As LinkLabel
End Class
End Namespace
