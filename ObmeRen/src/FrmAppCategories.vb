' Shows the categories assigned to one app in a grid and lets the user unassign the selected ones.
' The app name, id and server object are fixed at construction. The grid is first filled when the
' form is shown. After each removal pass, the form waits and reloads the list. Errors from the
' server calls appear in a message box rather than being thrown.
Imports System.ComponentModel
Imports System.Threading
Imports AlroRex.Intune
Imports TordeNia.Intune

Namespace ObmeRen
Public Class FrmAppCategories
    Private ReadOnly _AppName As String
    Private ReadOnly _AppId As String
    Private ReadOnly _IntuneSrv As IntuneServer
    Private ReadOnly Property AppName As String
        Get
            Return _AppName
        End Get
    End Property

    Private ReadOnly Property AppId As String
        Get
            Return _AppId
        End Get
    End Property

    Private ReadOnly Property IntuneSrv As IntuneServer
        Get
            Return _IntuneSrv
        End Get
    End Property

    ''' <summary>
    ''' Only the title is set here; the categories are loaded on Shown, once the form is visible.
    ''' </summary>
    Public Sub New(ByVal appName As String, ByVal appId As String, ByVal intuneSrv As IntuneServer)
        InitializeComponent()
        LblTitle.Text = $"Showing categories associated with: {appName}"
        _AppName = appName
        _AppId = appId
        _IntuneSrv = intuneSrv
    End Sub

    Private Sub DisplayCategories()
        Cursor = Cursors.WaitCursor

        'Remove all existing items
        DgvCategories.Rows.Clear()

        Try
            ' If this call or the loop throws, the error is shown and the grid keeps whatever rows
            ' were added before the failure.
            Dim availableCategories As MobileAppCategoryCollection = IntuneSrv.GetAppCategories(AppId)

            For Each appCategory As MobileAppCategory In availableCategories.Items
                Dim row As Integer = DgvCategories.Rows.Add()
                DgvCategories.Rows(row).Cells("CategoryId").Value = appCategory.id
                DgvCategories.Rows(row).Cells("CategoryName").Value = appCategory.displayName
            Next
            ' Clearing the selection after sorting leaves no row preselected, so SelectionChanged
            ' keeps the remove button disabled until the user picks one.
            DgvCategories.Sort(DgvCategories.Columns("CategoryName"), ListSortDirection.Ascending)
            DgvCategories.ClearSelection()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Cursor = Cursors.Default
    End Sub

    Private Sub FrmAppCategories_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        DisplayCategories()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        ' On a modal form, setting DialogResult closes it.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnRemoveCategories_Click(sender As Object, e As EventArgs) Handles BtnRemoveCategories.Click
        Cursor = Cursors.WaitCursor
        Try
            ' The first failing unassign ends the loop, so the remaining selected rows are not
            ' processed.
            For Each row As DataGridViewRow In DgvCategories.SelectedRows
                Dim categoryId As String = row.Cells("CategoryId").Value.ToString()
                Dim categoryName As String = row.Cells("CategoryName").Value.ToString()
                Dim intuneCategory = New MobileAppCategory With {
                    .id = categoryId,
                    .displayName = categoryName
                }
                IntuneSrv.UnassignAppCategory(AppId, intuneCategory)
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Blocks the UI thread for 2000 ms before reloading, even when an error occurred.
        Thread.Sleep(2000)
        'Reload Category list since it may have changed.
        DisplayCategories()
        Cursor = Cursors.Default
    End Sub

    Private Sub DgvCategories_SelectionChanged(sender As Object, e As EventArgs) Handles DgvCategories.SelectionChanged
        ' Removal is offered only while at least one whole row is selected.
        BtnRemoveCategories.Enabled = DgvCategories.SelectedRows.Count > 0
    End Sub
End Class
End Namespace
