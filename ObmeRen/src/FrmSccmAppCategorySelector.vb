Imports AlroRex.ConfigMgr
Imports AlroRex.Services.Interfaces
Imports TordeNia

Namespace ObmeRen
''' <summary>
''' Picks the ConfigMgr administrative and user categories of a product or vendor (the target): the site's categories are
''' listed, those in the given lists start checked, and OK writes the unique IDs of the checked ones back into the lists.
''' </summary>
Public Class FrmSccmAppCategorySelector

    Private ReadOnly _selectedAdminCategories As List(Of String)
    Private ReadOnly _selectedUserCategories As List(Of String)
    Private ReadOnly _loadCategories As Func(Of Task(Of Tuple(Of IList(Of SmsCategory), IList(Of SmsCategory))))
    Private _loaded As Boolean = False

    Public Sub New(target As String, configMgrService As IConfigMgrService, selectedAdminCategories As List(Of String), selectedUserCategories As List(Of String))
        Me.New(target,
               Async Function() Tuple.Create(Of IList(Of SmsCategory), IList(Of SmsCategory))(Await configMgrService.GetAdminCategoriesAsync(), Await configMgrService.GetUserCategoriesAsync()),
               selectedAdminCategories, selectedUserCategories)
    End Sub

    Public Sub New(target As String, smsProvider As ConfigMgrSmsProviderHelper, selectedAdminCategories As List(Of String), selectedUserCategories As List(Of String))
        Me.New(target,
               Function() Task.FromResult(Tuple.Create(smsProvider.GetAdminCategories(), smsProvider.GetUserCategories())),
               selectedAdminCategories, selectedUserCategories)
    End Sub

    Private Sub New(target As String, loadCategories As Func(Of Task(Of Tuple(Of IList(Of SmsCategory), IList(Of SmsCategory)))), selectedAdminCategories As List(Of String), selectedUserCategories As List(Of String))
        InitializeComponent()
        Text = $"ConfigMgr Categories for {target}"
        _loadCategories = loadCategories
        _selectedAdminCategories = selectedAdminCategories
        _selectedUserCategories = selectedUserCategories
    End Sub

    Private Shared Sub Fill(list As CheckedListBox, categories As IEnumerable(Of SmsCategory), selectedIds As List(Of String))
        list.Items.Clear()
        For Each category In categories.OrderBy(Function(c) c.Name, StringComparer.OrdinalIgnoreCase)
            list.Items.Add(category, selectedIds.Contains(category.UniqueID, StringComparer.OrdinalIgnoreCase))
        Next
    End Sub

    Private Shared Sub Keep(selectedIds As List(Of String), list As CheckedListBox)
        selectedIds.Clear()
        selectedIds.AddRange(list.CheckedItems.Cast(Of SmsCategory)().Select(Function(c) c.UniqueID))
    End Sub

    Private Async Sub FrmSccmAppCategorySelector_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim categories = Await _loadCategories()
            Fill(ClbAdminCategories, categories.Item1, _selectedAdminCategories)
            Fill(ClbUserCategories, categories.Item2, _selectedUserCategories)
            _loaded = True
        Catch ex As Exception
            MessageBox.Show($"The ConfigMgr categories could not be read: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        BtnOk.Enabled = _loaded
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        Keep(_selectedAdminCategories, ClbAdminCategories)
        Keep(_selectedUserCategories, ClbUserCategories)
        DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub

End Class
End Namespace
