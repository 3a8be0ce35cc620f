Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmIntuneExtractInfo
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtBxEncryptionKey = New System.Windows.Forms.TextBox()
        Me.BtnExtract = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TxtBxInitializationVector = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxtBxFolderPath = New System.Windows.Forms.TextBox()
        Me.BtnBrowse = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TxtBxAppId = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 41)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(84, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Encryption Key: "
        '
        'TxtBxEncryptionKey
        '
        Me.TxtBxEncryptionKey.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxEncryptionKey.Location = New System.Drawing.Point(119, 38)
        Me.TxtBxEncryptionKey.Name = "TxtBxEncryptionKey"
        Me.TxtBxEncryptionKey.Size = New System.Drawing.Size(571, 20)
        Me.TxtBxEncryptionKey.TabIndex = 9
        '
        'BtnExtract
        '
        Me.BtnExtract.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnExtract.Enabled = False
        Me.BtnExtract.Location = New System.Drawing.Point(534, 130)
        Me.BtnExtract.Name = "BtnExtract"
        Me.BtnExtract.Size = New System.Drawing.Size(75, 23)
        Me.BtnExtract.TabIndex = 4
        Me.BtnExtract.Text = "&Extract"
        Me.BtnExtract.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.Location = New System.Drawing.Point(615, 130)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 5
        Me.BtnCancel.Text = "&Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 67)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(101, 13)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Initialization Vector: "
        '
        'TxtBxInitializationVector
        '
        Me.TxtBxInitializationVector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxInitializationVector.Location = New System.Drawing.Point(119, 64)
        Me.TxtBxInitializationVector.Name = "TxtBxInitializationVector"
        Me.TxtBxInitializationVector.Size = New System.Drawing.Size(571, 20)
        Me.TxtBxInitializationVector.TabIndex = 11
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 93)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(70, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Output Path: "
        '
        'TxtBxFolderPath
        '
        Me.TxtBxFolderPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxFolderPath.Location = New System.Drawing.Point(119, 90)
        Me.TxtBxFolderPath.Name = "TxtBxFolderPath"
        Me.TxtBxFolderPath.Size = New System.Drawing.Size(490, 20)
        Me.TxtBxFolderPath.TabIndex = 1
        '
        'BtnBrowse
        '
        Me.BtnBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnBrowse.Location = New System.Drawing.Point(615, 90)
        Me.BtnBrowse.Name = "BtnBrowse"
        Me.BtnBrowse.Size = New System.Drawing.Size(75, 23)
        Me.BtnBrowse.TabIndex = 2
        Me.BtnBrowse.Text = "&Browse…"
        Me.BtnBrowse.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 15)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(46, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "App ID: "
        '
        'TxtBxAppId
        '
        Me.TxtBxAppId.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBxAppId.Location = New System.Drawing.Point(119, 12)
        Me.TxtBxAppId.Name = "TxtBxAppId"
        Me.TxtBxAppId.ReadOnly = True
        Me.TxtBxAppId.Size = New System.Drawing.Size(571, 20)
        Me.TxtBxAppId.TabIndex = 7
        '
        'FrmIntuneExtractInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(702, 165)
        Me.ControlBox = False
        Me.Controls.Add(Me.BtnBrowse)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.BtnExtract)
        Me.Controls.Add(Me.TxtBxFolderPath)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TxtBxInitializationVector)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TxtBxAppId)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TxtBxEncryptionKey)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "FrmIntuneExtractInfo"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Extract Intune Package"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents TxtBxEncryptionKey As TextBox
    Friend WithEvents BtnExtract As Button
    Friend WithEvents BtnCancel As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents TxtBxInitializationVector As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents TxtBxFolderPath As TextBox
    Friend WithEvents BtnBrowse As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents TxtBxAppId As TextBox
End Class
End Namespace
