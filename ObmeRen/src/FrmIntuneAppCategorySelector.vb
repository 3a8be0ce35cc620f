' Shows the tenant's Intune app categories in a grid of check boxes, so the user can tick which
' ones apply to a target, and returns the ticked category ids. The constructor copies the caller's
' ids and starts a background load. That load connects to the server, fetches the categories, and
' then rebuilds the grid on the UI thread through Invoke. Refresh and New Category ask the server
' to reload or add a category and then repeat the same load. OK replaces SelectedCategories with
' the ticked ids, and the caller reads that list once the dialog closes with OK.
Imports CyraTia
Imports AlroRex.Intune
Imports TordeNia.Intune

Namespace ObmeRen
Public Class FrmIntuneAppCategorySelector
    Private Property AllCategories As MobileAppCategoryCollection
    Private ReadOnly Property IntuneSrv As IntuneServer
    Private ReadOnly Property AuthenticationSettings As TenantAuth
    ''' <summary>
    ''' Holds category ids, not display names. It starts as a copy of the caller's ids, so the
    ''' caller's own list is never changed.
    ''' </summary>
    Public ReadOnly Property SelectedCategories As New List(Of String)
    Public Property Target As String = String.Empty

    Public Sub New(target As String, selectedCategories As List(Of String), tenant As Tenant, webProxy As Net.IWebProxy)
        InitializeComponent()
        Me.Target = target
        ' One server client is built per dialog and reused by the initial load, refresh and
        ' create.
        _IntuneSrv = IntuneServerBuilder.Create(tenant.AuthenticationSettings).WithInternetProxy(webProxy).BuildWithoutContentUploadCapability(False)
        _AuthenticationSettings = tenant.AuthenticationSettings

        For Each selCat In selectedCategories
            Me.SelectedCategories.Add(selCat)
        Next

        Me.Cursor = Cursors.WaitCursor
        ' InitializeCategories is Async Sub, so the constructor returns while the load still runs.
        ' The form handle may not exist yet, which is why the Shown handler also draws the grid.
        Call InitializeCategories()
    End Sub

    Private Sub DisplayCategories()
        ' Invoke needs a window handle. If the load finishes before the form is shown, drawing is
        ' skipped here and left to the Shown handler.
        If Not Me.IsHandleCreated Then Return
        Me.Invoke(Sub()
                      Me.Cursor = Cursors.WaitCursor

                      ' On the first fill the grid is empty, so ticks come from the caller's ids.
                      ' On a reload they are read from the current rows. This way a box ticked but
                      ' not yet confirmed with OK survives a refresh.
                      Dim tickedIds As List(Of String) = Me.SelectedCategories
                      If DgvCategories.Rows.Count > 0 Then
                          tickedIds = New List(Of String)
                          For Each dgvr As DataGridViewRow In DgvCategories.Rows
                              If CBool(dgvr.Cells("IsSelected").Value) Then
                                  tickedIds.Add(CStr(dgvr.Cells("CategoryId").Value))
                              End If
                          Next
                      End If

                      DgvCategories.Rows.Clear()

                      Try
                          For Each cat In AllCategories.Items
                              Dim rowIndx = DgvCategories.Rows.Add()
                              ' Ids in tickedIds that match no fetched category get no row, so
                              ' they drop out of the OK result.
                              DgvCategories.Rows(rowIndx).Cells("IsSelected").Value = tickedIds.Contains(cat.id)
                              DgvCategories.Rows(rowIndx).Cells("CategoryId").Value = cat.id
                              DgvCategories.Rows(rowIndx).Cells("CategoryName").Value = cat.displayName
                          Next

                          ' Rows are sorted by name after filling. Selection is then cleared so
                          ' the space key doesn't toggle a row the user never picked.
                          Call DgvCategories.Sort(DgvCategories.Columns("CategoryName"), System.ComponentModel.ListSortDirection.Ascending)
                          DgvCategories.ClearSelection()
                      Catch ex As Exception
                          MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                      End Try

                      ' The wait state is reset whether or not the fill threw.
                      Me.Cursor = Cursors.Default
                      Me.LblWaiting.Visible = False
                      Me.BtnNewCategory.Enabled = True
                      Me.BtnRefresh.Enabled = True
                  End Sub)
    End Sub

    Private Sub GetAllCategories()
        ' This runs on a worker thread, and AllCategories is later read on the UI thread by Shown
        ' and DisplayCategories.
        Call IntuneSrv.ConnectAndGetRoles(Me.AuthenticationSettings)
        AllCategories = IntuneSrv.AppCategories
    End Sub

    Private Sub FrmIntuneAppCategorySelector_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        LblTitle.Text = String.Format("Showing categories for {0}", Me.Target)

        ' AllCategories is still Nothing while the load is running; in that case the load draws
        ' the grid itself when it finishes.
        If AllCategories IsNot Nothing Then
            Call DisplayCategories()
        End If
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        Me.SelectedCategories.Clear()
        For Each dgvr As DataGridViewRow In DgvCategories.Rows
            Try
                ' The empty Catch silently skips any row whose check cell can't be cast or
                ' compared.
                If DirectCast(dgvr.Cells("IsSelected"), DataGridViewCheckBoxCell).Value = True Then
                    Me.SelectedCategories.Add(dgvr.Cells("CategoryId").Value)
                End If

            Catch

            End Try
        Next

        ' Setting DialogResult closes the modal dialog.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub BtnRefresh_Click(sender As Object, e As EventArgs) Handles BtnRefresh.Click
        Me.Cursor = Cursors.WaitCursor

        Try
            ' InitializeCategories returns at its first Await. Because of that, the cursor reset
            ' below happens before the grid is redrawn, and load errors are reported inside
            ' InitializeCategories rather than by this Catch.
            Call IntuneSrv.RefreshAppCategories()
            Call InitializeCategories()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub BtnNewCategory_Click(sender As Object, e As EventArgs) Handles BtnNewCategory.Click
        Try
            Dim sInput As String = InputBox("Name of the new category", "Create a new category")
            ' InputBox returns an empty string on Cancel, so no request is sent. A name with a
            ' double quote is rejected before any server call.
            If IsNothing(sInput) = False AndAlso String.IsNullOrEmpty(sInput) = False Then
                If sInput.Contains(Chr(34)) Then
                    MessageBox.Show("The name of the category cannot contains a double-quote", "Invalid name", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    Me.Cursor = Cursors.WaitCursor
                    Call IntuneSrv.CreateAppCategory(sInput)
                    Call IntuneSrv.RefreshAppCategories()
                    Call InitializeCategories()
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub DgvCategories_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles DgvCategories.MouseDoubleClick
        Try
            Dim doubleClickCellInfo As DataGridView.HitTestInfo = DgvCategories.HitTest(e.X, e.Y)

            ' RowIndex is -1 for the header row or the empty area below the rows. The stored value
            ' and the editing value are both flipped so the visible tick follows Value.
            If Not (doubleClickCellInfo.RowIndex = -1) Then
                Dim selectionCell = DirectCast(DgvCategories.Rows(doubleClickCellInfo.RowIndex).Cells("IsSelected"), DataGridViewCheckBoxCell)
                selectionCell.Value = Not selectionCell.Value
                selectionCell.EditingCellFormattedValue = Not selectionCell.EditingCellFormattedValue
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub DgvCategories_KeyPress(sender As Object, e As KeyPressEventArgs) Handles DgvCategories.KeyPress
        Try
            ' Space toggles every selected row at once, and a row that fails is skipped by the
            ' inner Catch.
            If e.KeyChar = Chr(Keys.Space) Then
                For Each selectedRows As DataGridViewRow In DgvCategories.SelectedRows
                    Try
                        Dim selectionCell = DirectCast(selectedRows.Cells("IsSelected"), DataGridViewCheckBoxCell)
                        selectionCell.Value = Not selectionCell.Value
                        selectionCell.EditingCellFormattedValue = Not selectionCell.EditingCellFormattedValue
                    Catch

                    End Try
                Next
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Async Sub InitializeCategories()
        Try
            ' After the Await, the Catch runs back on the UI thread. Because of that, it can reset
            ' the cursor and show any error from fetching the categories.
            Await Task.Run(Sub()
                               Call GetAllCategories()
                               Call DisplayCategories()
                           End Sub)
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
End Namespace
