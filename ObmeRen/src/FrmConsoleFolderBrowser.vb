Imports AlroRex.Services.Interfaces
Imports TordeNia

Namespace ObmeRen
''' <summary>
''' Picks the ConfigMgr console folder that applications are moved into: the site's application folders are shown under
''' "Applications", and OK gives the chosen folder's path (for example Applications\Vendor\Product).
''' </summary>
Public Class FrmConsoleFolderBrowser

    Private ReadOnly _configMgrService As IConfigMgrService

    Public Sub New(configMgrService As IConfigMgrService)
        InitializeComponent()
        _configMgrService = configMgrService
    End Sub

    Public ReadOnly Property ConsoleFolderPath As String
        Get
            Return TrvFolders.SelectedNode?.FullPath
        End Get
    End Property

    Private Shared Sub AddFolders(parent As TreeNode, folders As IEnumerable(Of SmsConsoleFolder))
        For Each folder In folders.OrderBy(Function(f) f.Name, StringComparer.OrdinalIgnoreCase)
            AddFolders(parent.Nodes.Add(folder.Name), folder.ChildFolders)
        Next
    End Sub

    Private Async Sub FrmConsoleFolderBrowser_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim root = TrvFolders.Nodes.Add("Applications")
        TrvFolders.SelectedNode = root
        Try
            AddFolders(root, Await _configMgrService.GetConsoleFolderStructureAsync())
            root.Expand()
        Catch ex As Exception
            MessageBox.Show($"The ConfigMgr console folders could not be read: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub

End Class
End Namespace
