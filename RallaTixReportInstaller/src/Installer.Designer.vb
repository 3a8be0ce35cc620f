<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Installer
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Installer))
        Me.Btn_StartReportInstall = New System.Windows.Forms.Button()
        Me.Btn_ReadMe = New System.Windows.Forms.Button()
        Me.Label_SSRSName = New System.Windows.Forms.Label()
        Me.TextBox_SSRS = New System.Windows.Forms.TextBox()
        Me.TextBox_SiteCode = New System.Windows.Forms.TextBox()
        Me.Label_SiteCode = New System.Windows.Forms.Label()
        Me.TextBox_SSRSManagerFolder = New System.Windows.Forms.TextBox()
        Me.Label_ReportManager = New System.Windows.Forms.Label()
        Me.TextBox_WebServiceFolder = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button_Instructions = New System.Windows.Forms.Button()
        Me.TextBox_ReportFolder = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Btn_StartReportInstall
        '
        Me.Btn_StartReportInstall.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Btn_StartReportInstall.Location = New System.Drawing.Point(16, 401)
        Me.Btn_StartReportInstall.MinimumSize = New System.Drawing.Size(292, 29)
        Me.Btn_StartReportInstall.Name = "Btn_StartReportInstall"
        Me.Btn_StartReportInstall.Size = New System.Drawing.Size(300, 29)
        Me.Btn_StartReportInstall.TabIndex = 8
        Me.Btn_StartReportInstall.Text = "Start Report Install"
        Me.Btn_StartReportInstall.UseVisualStyleBackColor = True
        '
        'Btn_ReadMe
        '
        Me.Btn_ReadMe.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Btn_ReadMe.Location = New System.Drawing.Point(16, 331)
        Me.Btn_ReadMe.Name = "Btn_ReadMe"
        Me.Btn_ReadMe.Size = New System.Drawing.Size(300, 29)
        Me.Btn_ReadMe.TabIndex = 6
        Me.Btn_ReadMe.Text = "Open Change Log for This Version"
        Me.Btn_ReadMe.UseVisualStyleBackColor = True
        '
        'Label_SSRSName
        '
        Me.Label_SSRSName.AutoSize = True
        Me.Label_SSRSName.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Label_SSRSName.Location = New System.Drawing.Point(12, 120)
        Me.Label_SSRSName.Name = "Label_SSRSName"
        Me.Label_SSRSName.Size = New System.Drawing.Size(274, 19)
        Me.Label_SSRSName.TabIndex = 3
        Me.Label_SSRSName.Text = "Enter ConfigMgr SQL Reporting Server:"
        '
        'TextBox_SSRS
        '
        Me.TextBox_SSRS.BackColor = System.Drawing.Color.White
        Me.TextBox_SSRS.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox_SSRS.Location = New System.Drawing.Point(16, 142)
        Me.TextBox_SSRS.MaxLength = 111111
        Me.TextBox_SSRS.Name = "TextBox_SSRS"
        Me.TextBox_SSRS.Size = New System.Drawing.Size(300, 27)
        Me.TextBox_SSRS.TabIndex = 2
        '
        'TextBox_SiteCode
        '
        Me.TextBox_SiteCode.BackColor = System.Drawing.Color.White
        Me.TextBox_SiteCode.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox_SiteCode.Location = New System.Drawing.Point(16, 90)
        Me.TextBox_SiteCode.MaxLength = 3222
        Me.TextBox_SiteCode.Name = "TextBox_SiteCode"
        Me.TextBox_SiteCode.Size = New System.Drawing.Size(300, 27)
        Me.TextBox_SiteCode.TabIndex = 1
        '
        'Label_SiteCode
        '
        Me.Label_SiteCode.AutoSize = True
        Me.Label_SiteCode.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Label_SiteCode.Location = New System.Drawing.Point(12, 68)
        Me.Label_SiteCode.Name = "Label_SiteCode"
        Me.Label_SiteCode.Size = New System.Drawing.Size(290, 19)
        Me.Label_SiteCode.TabIndex = 5
        Me.Label_SiteCode.Text = "Enter ConfigMgr Root SSRS Folder Name:"
        '
        'TextBox_SSRSManagerFolder
        '
        Me.TextBox_SSRSManagerFolder.BackColor = System.Drawing.Color.White
        Me.TextBox_SSRSManagerFolder.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox_SSRSManagerFolder.Location = New System.Drawing.Point(16, 246)
        Me.TextBox_SSRSManagerFolder.Name = "TextBox_SSRSManagerFolder"
        Me.TextBox_SSRSManagerFolder.Size = New System.Drawing.Size(300, 27)
        Me.TextBox_SSRSManagerFolder.TabIndex = 4
        Me.TextBox_SSRSManagerFolder.Text = "Reports"
        '
        'Label_ReportManager
        '
        Me.Label_ReportManager.AutoSize = True
        Me.Label_ReportManager.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Label_ReportManager.Location = New System.Drawing.Point(12, 224)
        Me.Label_ReportManager.Name = "Label_ReportManager"
        Me.Label_ReportManager.Size = New System.Drawing.Size(209, 19)
        Me.Label_ReportManager.TabIndex = 7
        Me.Label_ReportManager.Text = "SSRS Report Manager Folder:"
        '
        'TextBox_WebServiceFolder
        '
        Me.TextBox_WebServiceFolder.BackColor = System.Drawing.Color.White
        Me.TextBox_WebServiceFolder.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox_WebServiceFolder.Location = New System.Drawing.Point(16, 298)
        Me.TextBox_WebServiceFolder.Name = "TextBox_WebServiceFolder"
        Me.TextBox_WebServiceFolder.Size = New System.Drawing.Size(300, 27)
        Me.TextBox_WebServiceFolder.TabIndex = 5
        Me.TextBox_WebServiceFolder.Text = "ReportServer"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.Location = New System.Drawing.Point(12, 276)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(177, 19)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "SSRS Web Service Folder"
        '
        'Button_Instructions
        '
        Me.Button_Instructions.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Button_Instructions.Location = New System.Drawing.Point(16, 366)
        Me.Button_Instructions.Name = "Button_Instructions"
        Me.Button_Instructions.Size = New System.Drawing.Size(300, 29)
        Me.Button_Instructions.TabIndex = 7
        Me.Button_Instructions.Text = "Open Install and Uninstall Instructions"
        Me.Button_Instructions.UseVisualStyleBackColor = True
        '
        'TextBox_ReportFolder
        '
        Me.TextBox_ReportFolder.BackColor = System.Drawing.Color.White
        Me.TextBox_ReportFolder.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox_ReportFolder.Location = New System.Drawing.Point(16, 194)
        Me.TextBox_ReportFolder.Name = "TextBox_ReportFolder"
        Me.TextBox_ReportFolder.Size = New System.Drawing.Size(300, 27)
        Me.TextBox_ReportFolder.TabIndex = 3
        Me.TextBox_ReportFolder.Text = "RallaTix Reports"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Label2.Location = New System.Drawing.Point(12, 172)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(241, 19)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "SSRS Folder to Upload Reports to:"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(16, 11)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(2)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(220, 50)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Installer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(333, 440)
        Me.Controls.Add(Me.TextBox_ReportFolder)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Button_Instructions)
        Me.Controls.Add(Me.TextBox_WebServiceFolder)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBox_SSRSManagerFolder)
        Me.Controls.Add(Me.Label_ReportManager)
        Me.Controls.Add(Me.TextBox_SiteCode)
        Me.Controls.Add(Me.Label_SiteCode)
        Me.Controls.Add(Me.TextBox_SSRS)
        Me.Controls.Add(Me.Label_SSRSName)
        Me.Controls.Add(Me.Btn_ReadMe)
        Me.Controls.Add(Me.Btn_StartReportInstall)
        Me.Controls.Add(Me.PictureBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "Installer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RallaTix Report Installer"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Btn_StartReportInstall As System.Windows.Forms.Button
    Friend WithEvents Btn_ReadMe As System.Windows.Forms.Button
    Friend WithEvents Label_SSRSName As System.Windows.Forms.Label
    Friend WithEvents TextBox_SSRS As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_SiteCode As System.Windows.Forms.TextBox
    Friend WithEvents Label_SiteCode As System.Windows.Forms.Label
    Friend WithEvents TextBox_SSRSManagerFolder As System.Windows.Forms.TextBox
    Friend WithEvents Label_ReportManager As System.Windows.Forms.Label
    Friend WithEvents TextBox_WebServiceFolder As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Button_Instructions As System.Windows.Forms.Button
    Friend WithEvents TextBox_ReportFolder As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
End Class
