Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmManageMstFile
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        btnCancel = New Button()
        btnOk = New Button()
        lblMst = New Label()
        txtBxMstFilePath = New TextBox()
        btnBrowseMstFile = New Button()
        lblCAB = New Label()
        txtBxCabFilePath = New TextBox()
        btnBrowseCabFile = New Button()
        btnRemoveMstFile = New Button()
        btnRemoveCabFile = New Button()
        TableLayoutPanel1 = New TableLayoutPanel()
        FlowLayoutPanel1 = New FlowLayoutPanel()
        TableLayoutPanel1.SuspendLayout()
        FlowLayoutPanel1.SuspendLayout()
        SuspendLayout()
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(84, 3)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 9
        btnCancel.Text = "&Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' btnOk
        ' 
        btnOk.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnOk.Location = New Point(3, 3)
        btnOk.Name = "btnOk"
        btnOk.Size = New Size(75, 23)
        btnOk.TabIndex = 8
        btnOk.Text = "&Ok"
        btnOk.UseVisualStyleBackColor = True
        ' 
        ' lblMst
        ' 
        lblMst.Anchor = AnchorStyles.Left
        lblMst.AutoSize = True
        lblMst.Location = New Point(3, 16)
        lblMst.Margin = New Padding(3, 10, 3, 3)
        lblMst.Name = "lblMst"
        lblMst.Size = New Size(55, 13)
        lblMst.TabIndex = 0
        lblMst.Text = "MST File: "
        ' 
        ' txtBxMstFilePath
        ' 
        txtBxMstFilePath.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        txtBxMstFilePath.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        txtBxMstFilePath.AutoCompleteSource = AutoCompleteSource.FileSystemDirectories
        txtBxMstFilePath.Location = New Point(108, 12)
        txtBxMstFilePath.Margin = New Padding(3, 10, 3, 3)
        txtBxMstFilePath.Name = "txtBxMstFilePath"
        txtBxMstFilePath.Size = New Size(394, 20)
        txtBxMstFilePath.TabIndex = 1
        ' 
        ' btnBrowseMstFile
        ' 
        btnBrowseMstFile.Dock = DockStyle.Left
        btnBrowseMstFile.Location = New Point(539, 10)
        btnBrowseMstFile.Margin = New Padding(3, 10, 3, 3)
        btnBrowseMstFile.Name = "btnBrowseMstFile"
        btnBrowseMstFile.Size = New Size(75, 25)
        btnBrowseMstFile.TabIndex = 3
        btnBrowseMstFile.Text = "Browse…"
        btnBrowseMstFile.UseVisualStyleBackColor = True
        ' 
        ' lblCAB
        ' 
        lblCAB.Anchor = AnchorStyles.Left
        lblCAB.AutoSize = True
        lblCAB.Location = New Point(3, 54)
        lblCAB.Margin = New Padding(3, 10, 3, 3)
        lblCAB.Name = "lblCAB"
        lblCAB.Size = New Size(99, 13)
        lblCAB.TabIndex = 4
        lblCAB.Text = "CAB File (optional): "
        ' 
        ' txtBxCabFilePath
        ' 
        txtBxCabFilePath.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        txtBxCabFilePath.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        txtBxCabFilePath.AutoCompleteSource = AutoCompleteSource.FileSystemDirectories
        txtBxCabFilePath.Location = New Point(108, 50)
        txtBxCabFilePath.Margin = New Padding(3, 10, 3, 3)
        txtBxCabFilePath.Name = "txtBxCabFilePath"
        txtBxCabFilePath.Size = New Size(394, 20)
        txtBxCabFilePath.TabIndex = 5
        ' 
        ' btnBrowseCabFile
        ' 
        btnBrowseCabFile.Dock = DockStyle.Left
        btnBrowseCabFile.Location = New Point(539, 48)
        btnBrowseCabFile.Margin = New Padding(3, 10, 3, 3)
        btnBrowseCabFile.Name = "btnBrowseCabFile"
        btnBrowseCabFile.Size = New Size(75, 25)
        btnBrowseCabFile.TabIndex = 7
        btnBrowseCabFile.Text = "Browse…"
        btnBrowseCabFile.UseVisualStyleBackColor = True
        ' 
        ' btnRemoveMstFile
        ' 
        btnRemoveMstFile.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnRemoveMstFile.BackgroundImage = My.Resources.Resources.Remove
        btnRemoveMstFile.BackgroundImageLayout = ImageLayout.Zoom
        btnRemoveMstFile.Location = New Point(508, 10)
        btnRemoveMstFile.Margin = New Padding(3, 10, 3, 3)
        btnRemoveMstFile.Name = "btnRemoveMstFile"
        btnRemoveMstFile.Size = New Size(25, 25)
        btnRemoveMstFile.TabIndex = 2
        btnRemoveMstFile.UseVisualStyleBackColor = True
        ' 
        ' btnRemoveCabFile
        ' 
        btnRemoveCabFile.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnRemoveCabFile.BackgroundImage = My.Resources.Resources.Remove
        btnRemoveCabFile.BackgroundImageLayout = ImageLayout.Zoom
        btnRemoveCabFile.Location = New Point(508, 48)
        btnRemoveCabFile.Margin = New Padding(3, 10, 3, 3)
        btnRemoveCabFile.Name = "btnRemoveCabFile"
        btnRemoveCabFile.Size = New Size(25, 25)
        btnRemoveCabFile.TabIndex = 6
        btnRemoveCabFile.UseVisualStyleBackColor = True
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.AutoSize = True
        TableLayoutPanel1.AutoSizeMode = AutoSizeMode.GrowAndShrink
        TableLayoutPanel1.ColumnCount = 4
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle())
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle())
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle())
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle())
        TableLayoutPanel1.Controls.Add(lblMst, 0, 0)
        TableLayoutPanel1.Controls.Add(txtBxMstFilePath, 1, 0)
        TableLayoutPanel1.Controls.Add(btnRemoveMstFile, 2, 0)
        TableLayoutPanel1.Controls.Add(btnBrowseMstFile, 3, 0)
        TableLayoutPanel1.Controls.Add(lblCAB, 0, 1)
        TableLayoutPanel1.Controls.Add(txtBxCabFilePath, 1, 1)
        TableLayoutPanel1.Controls.Add(btnRemoveCabFile, 2, 1)
        TableLayoutPanel1.Controls.Add(btnBrowseCabFile, 3, 1)
        TableLayoutPanel1.Controls.Add(FlowLayoutPanel1, 0, 2)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 4
        TableLayoutPanel1.RowStyles.Add(New RowStyle())
        TableLayoutPanel1.RowStyles.Add(New RowStyle())
        TableLayoutPanel1.RowStyles.Add(New RowStyle())
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 0F))
        TableLayoutPanel1.Size = New Size(618, 115)
        TableLayoutPanel1.TabIndex = 10
        ' 
        ' FlowLayoutPanel1
        ' 
        FlowLayoutPanel1.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        FlowLayoutPanel1.AutoSize = True
        FlowLayoutPanel1.AutoSizeMode = AutoSizeMode.GrowAndShrink
        TableLayoutPanel1.SetColumnSpan(FlowLayoutPanel1, 4)
        FlowLayoutPanel1.Controls.Add(btnOk)
        FlowLayoutPanel1.Controls.Add(btnCancel)
        FlowLayoutPanel1.Location = New Point(456, 86)
        FlowLayoutPanel1.Margin = New Padding(0, 10, 0, 0)
        FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        FlowLayoutPanel1.Size = New Size(162, 29)
        FlowLayoutPanel1.TabIndex = 10
        ' 
        ' FrmManageMstFile
        ' 
        AcceptButton = btnOk
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        CancelButton = btnCancel
        ClientSize = New Size(618, 115)
        ControlBox = False
        Controls.Add(TableLayoutPanel1)
        MaximumSize = New Size(1600, 200)
        Name = "FrmManageMstFile"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Manage MST" & ChrW(160) & "file"
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel1.PerformLayout()
        FlowLayoutPanel1.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents btnCancel As Button
    Friend WithEvents btnOk As Button
    Friend WithEvents lblMst As Label
    Friend WithEvents txtBxMstFilePath As TextBox
    Friend WithEvents btnBrowseMstFile As Button
    Friend WithEvents lblCAB As Label
    Friend WithEvents txtBxCabFilePath As TextBox
    Friend WithEvents btnBrowseCabFile As Button
    Friend WithEvents btnRemoveMstFile As Button
    Friend WithEvents btnRemoveCabFile As Button
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
End Class
End Namespace
