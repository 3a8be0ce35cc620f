' Lists package folders that the injected service reports as unreferenced, shows each folder's
' main installer file and its total size, and lets the user tick rows and delete them from disk.
' Loading runs on a worker thread started when the form is shown, and every control access from
' that thread goes through Invoke. The "Selected" checkbox column is the shared state. Clicks,
' double-clicks, the space key and the select buttons flip it, and each of those paths ends in
' UpdateCount. Each row keeps its size twice: as text for display and as a Long for sorting and
' totals.
Imports System.IO
Imports AlroRex.Services.Interfaces

Namespace ObmeRen
Public Class FrmUnreferencedFolders
    Private ReadOnly _wsusService As IWsusService

    ''' <summary>
    ''' Bytes in one mebibyte (1024 × 1024); FormatSize divides by it.
    ''' </summary>
    Const oneMegabyte As Long = 1048576

    ''' <summary>
    ''' Only stores the service. Nothing is queried until the Shown handler starts InitializeUI.
    ''' </summary>
    Public Sub New(wsusService As IWsusService)
        ' Following call is necessary for the designer
        InitializeComponent()

        ' Initialise Form
        _wsusService = wsusService
    End Sub

    ''' <summary>
    ''' Runs on the thread started in FrmUnreferencedFolders_Shown. Control.Invoke blocks this
    ''' thread until the UI thread has run each delegate, and it rethrows any exception the delegate
    ''' raises back to this thread.
    ''' </summary>
    Private Sub InitializeUI()
        ' Show waiting label
        Me.Invoke(Sub()
                      lblWaiting.Text = My.Resources.Info_CollectingData
                      ' Centres the label; for example, a form width of 400 and a label width of
                      ' 100 gives X = 150. The Double from "/" is converted implicitly to Integer.
                      lblWaiting.Location = New Point((Me.Size.Width - lblWaiting.Width) / 2, (Me.Size.Height - lblWaiting.Height) / 2)
                      lblWaiting.Visible = True
                  End Sub)

        ' Get package folders
        Dim lstFolders As New List(Of String)

        Try
            ' The service call is awaited synchronously, which blocks only this worker thread. On
            ' failure the outer Catch shows the error, lstFolders stays empty, and the finishing
            ' block below still re-enables the form.
            lstFolders = _wsusService.GetUnreferencedPackageFolders().GetAwaiter().GetResult()

            Me.Invoke(Sub() DgvFolders.Rows.Clear())

            ' Add the retrieved package folders to the datagrid
            For Each strFolder As String In lstFolders
                ' A folder whose delegate throws is skipped, and the remaining folders are still
                ' listed.
                Try
                    Me.Invoke(Sub()
                                  Dim intRow As Integer = DgvFolders.Rows.Add
                                  Dim objFolder As New DirectoryInfo(strFolder)

                                  DgvFolders.Rows(intRow).Cells("Selected").Value = False
                                  DgvFolders.Rows(intRow).Cells("Path").Value = strFolder
                                  DgvFolders.Rows(intRow).Cells("File").Value = GetMainFile(objFolder)
                                  ' The DirectoryInfo is kept on the row so that
                                  ' BtnDeleteSelected_Click can delete the folder directly.
                                  DgvFolders.Rows(intRow).Cells("FolderInfo").Value = objFolder

                                  ' The delegate runs on the UI thread, so the recursive size walk
                                  ' also happens there.
                                  Dim lngFolderSize As Long = GetFolderSize(objFolder)
                                  DgvFolders.Rows(intRow).Cells("FolderSizeText").Value = FormatSize(lngFolderSize)
                                  DgvFolders.Rows(intRow).Cells("FolderSizeLong").Value = lngFolderSize
                              End Sub)
                Catch
                    ' Do not display errors
                End Try
            Next
        Catch ex As Exception
            MessageBox.Show(String.Format("{0} {1}", My.Resources.Err_UnableToQueryWsus, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Runs whether or not loading succeeded. Invoke throws one of the two caught exceptions if
        ' the form has already been closed or disposed.
        Try
            Me.Invoke(Sub()
                          ' Sort datagrid by foldersize
                          DgvFolders.Sort(Me.DgvFolders.Columns("FolderSizeLong"), System.ComponentModel.ListSortDirection.Descending)

                          ' Allow +/- all folders if there's at least one
                          BtnSelectAll.Enabled = lstFolders.Count > 0
                          BtnUnselectAll.Enabled = lstFolders.Count > 0

                          ' Allow close button
                          BtnClose.Enabled = True

                          ' Revert state
                          Me.Cursor = Cursors.Default
                          lblWaiting.Visible = False

                          ' Fills the status label for the first time now that the rows exist.
                          UpdateCount()
                      End Sub)
        Catch ex As ObjectDisposedException
            ' The form was closed while loading
        Catch ex As InvalidOperationException
            ' The form was closed while loading
        End Try
    End Sub

    ''' <summary>
    ''' Adds the lengths of all files, then recurses into each subdirectory. If any listing throws,
    ''' for example because access is denied, the rest of that directory is skipped and a partial
    ''' total is returned, which the caller still adds to its own.
    ''' </summary>
    Private Function GetFolderSize(ByRef directory As DirectoryInfo) As Long
        Dim lngRet As Long = 0

        Try
            For Each objFile In directory.GetFiles()
                lngRet += objFile.Length
            Next

            For Each objSubDir In directory.GetDirectories()
                lngRet += GetFolderSize(objSubDir)
            Next
        Catch
            ' Do not display errors
        End Try

        Return lngRet
    End Function

    Private Function FormatSize(size As Long) As String
        ' "/" yields a Double, so fractions are kept. For example, 5,242,880 bytes gives "5.00
        ' MB", using the current culture's decimal separator.
        Return $"{(size / oneMegabyte):0.00} MB"
    End Function

    ''' <summary>
    ''' Looks only at the top level of the folder's first subdirectory and returns the first .exe,
    ''' .msi or .msp name, compared case-insensitively, that is not the excluded script runner. A
    ''' folder with no subdirectory makes index 0 throw, which returns an empty string, as does
    ''' finding no match.
    ''' </summary>
    Private Function GetMainFile(folder As DirectoryInfo) As String
        Try
            ' Ignore all subfolders except the first one
            For Each objFile In folder.GetDirectories()(0).GetFiles("*", SearchOption.TopDirectoryOnly)

                ' Only includes EXE, MSI and MSP files
                If String.Compare(objFile.Extension, ".exe", True) = 0 OrElse
                   String.Compare(objFile.Extension, ".msi", True) = 0 OrElse
                   String.Compare(objFile.Extension, ".msp", True) = 0 Then

                    ' Exclude RallaTix-ScriptRunner.exe
                    If String.Compare(objFile.Name, "RallaTix-ScriptRunner.exe", True) <> 0 Then
                        Return objFile.Name
                    End If
                End If
            Next
        Catch
            ' Do not display errors
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Recounts every row on each call rather than tracking changes. For example, 3 rows with one
    ''' ticked row of 2,097,152 bytes gives "3 folders displayed, 1 folder selected (2.00 MB)"; a
    ''' count of 0 uses the singular "folder".
    ''' </summary>
    Private Sub UpdateCount()
        Try
            Dim intNumFolders As Integer = DgvFolders.Rows.Count
            Dim intSelectedFolders As Integer = 0
            Dim lngSizeSelectedFolders As Long = 0

            For Each row As DataGridViewRow In DgvFolders.Rows
                If row.Cells("Selected").Value = True Then
                    intSelectedFolders += 1
                    lngSizeSelectedFolders += row.Cells("FolderSizeLong").Value
                End If
            Next

            ' Enable or disable delete button
            BtnDeleteSelected.Enabled = intSelectedFolders <> 0

            ' Update status
            LblStatus.Text = $"{intNumFolders} {If(intNumFolders > 1, "folders", "folder")} displayed, {intSelectedFolders} {If(intSelectedFolders > 1, "folders", "folder")} selected ({FormatSize(lngSizeSelectedFolders)})"
        Catch
            ' Do not display errors
        End Try
    End Sub

    ''' <summary>
    ''' Shows the wait cursor and moves loading off the UI thread so the form can paint.
    ''' InitializeUI restores the cursor when it finishes.
    ''' </summary>
    Private Sub FrmUnreferencedFolders_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Me.Cursor = Cursors.WaitCursor
        Dim thrInitialize As New Threading.Thread(AddressOf InitializeUI)

        thrInitialize.Start()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        ' Setting DialogResult closes a form shown modally. InitializeUI enables this button once
        ' loading is done.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnSelectAll_Click(sender As Object, e As EventArgs) Handles BtnSelectAll.Click
        Try
            For Each objRow As DataGridViewRow In DgvFolders.Rows
                objRow.Cells("Selected").Value = True
            Next
        Catch
            ' Do not display errors
        End Try

        UpdateCount()
    End Sub

    Private Sub BtnUnselectAll_Click(sender As Object, e As EventArgs) Handles BtnUnselectAll.Click
        Try
            For Each objRow As DataGridViewRow In DgvFolders.Rows
                objRow.Cells("Selected").Value = False
            Next
        Catch
            ' Do not display errors
        End Try

        UpdateCount()
    End Sub

    ''' <summary>
    ''' Deletes each ticked folder. Deleted rows are collected in a list and removed only after the
    ''' loop, because removing rows from the collection being enumerated would break the For Each.
    ''' </summary>
    Private Sub BtnDeleteSelected_Click(sender As Object, e As EventArgs) Handles BtnDeleteSelected.Click
        ' Ask for delete confirmation

        If MessageBox.Show(My.Resources.Confirm_DeleteFolders, "Delete unreferenced folders?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
            ' Selected folders to delete
            Dim lstSelectedFolders As New List(Of DataGridViewRow)

            ' Delete selected folders
            Dim intNumSuccess As Integer = 0
            Dim lngDeletedSize As Long = 0

            For Each row As DataGridViewRow In DgvFolders.Rows
                If row.Cells("Selected").Value = True Then
                    Try
                        ' Delete(True) removes the folder together with all of its contents. If it
                        ' throws, the row stays, it is not counted, and it is not removed from the
                        ' grid.
                        DirectCast(row.Cells("FolderInfo").Value, DirectoryInfo).Delete(True)

                        intNumSuccess += 1
                        ' Uses the size measured at load time, not a fresh measurement.
                        lngDeletedSize += CLng(row.Cells("FolderSizeLong").Value)

                        lstSelectedFolders.Add(row)
                    Catch
                        ' Do not display errors
                    End Try
                End If
            Next

            ' Remove deleted folders from the list
            Try
                For Each row As DataGridViewRow In lstSelectedFolders
                    DgvFolders.Rows.Remove(row)
                Next

                UpdateCount()
            Catch
                ' Do not display errors
            End Try

            ' Display result
            MessageBox.Show($"{intNumSuccess} folders deleted [{FormatSize(lngDeletedSize)}]", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

#Region "DGV Events"
    ''' <summary>
    ''' Ctrl+click on the checkbox column sets every highlighted row to the opposite of the clicked
    ''' row's value, so a mixed selection becomes uniform. A plain click toggles only the clicked
    ''' cell. Alt+click on the path column passes the path to Process.Start. A header click has
    ''' RowIndex -1, so Rows(-1) throws and the Catch absorbs it.
    ''' </summary>
    Private Sub DgvFolders_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DgvFolders.CellMouseClick
        ' Check selected column
        Try
            If e.ColumnIndex = DgvFolders.Columns("Selected").Index Then
                If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
                    DgvFolders.Rows(e.RowIndex).Selected = True

                    ' Read before the loop because the loop also changes the clicked row.
                    Dim blSelected As Boolean = DirectCast(DgvFolders.Rows(e.RowIndex).Cells(DgvFolders.Columns("Selected").Index).Value, Boolean)

                    For Each objRow As DataGridViewRow In DgvFolders.SelectedRows
                        objRow.Cells("Selected").Value = Not blSelected
                    Next
                Else
                    DgvFolders.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = Not DgvFolders.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
                End If
            ElseIf e.ColumnIndex = DgvFolders.Columns("Path").Index Then
                ' Check path column
                Try
                    If (Control.ModifierKeys And Keys.Alt) = Keys.Alt Then
                        Diagnostics.Process.Start(CStr(DgvFolders.Rows(e.RowIndex).Cells("Path").Value))
                    End If
                Catch
                    ' Do not display errors
                End Try
            End If
        Catch
            ' Do not display errors
        End Try

        UpdateCount()
    End Sub

    ''' <summary>
    ''' Same Ctrl rule as the single click, but it applies to any column, and a plain double-click
    ''' toggles the row's checkbox.
    ''' </summary>
    Private Sub DgvFolders_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DgvFolders.CellDoubleClick
        ' Change selection with CTRL
        Try
            If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
                DgvFolders.Rows(e.RowIndex).Selected = True

                Dim blSelected As Boolean = DirectCast(DgvFolders.Rows(e.RowIndex).Cells(DgvFolders.Columns("Selected").Index).Value, Boolean)

                For Each objRow As DataGridViewRow In DgvFolders.SelectedRows
                    objRow.Cells("Selected").Value = Not blSelected
                Next
            Else
                DgvFolders.Rows(e.RowIndex).Cells("Selected").Value = Not DgvFolders.Rows(e.RowIndex).Cells("Selected").Value
            End If
        Catch
            ' Do not display errors
        End Try

        UpdateCount()
    End Sub

    ''' <summary>
    ''' Space inverts each highlighted row on its own, so a mixed selection stays mixed. UpdateCount
    ''' runs on every key press, not only on space.
    ''' </summary>
    Private Sub DgvFolders_KeyPress(sender As Object, e As KeyPressEventArgs) Handles DgvFolders.KeyPress
        ' Change selection with space
        If e.KeyChar = " " AndAlso DgvFolders.SelectedRows IsNot Nothing Then
            For Each objRow As DataGridViewRow In DgvFolders.SelectedRows
                objRow.Cells("Selected").Value = Not objRow.Cells("Selected").Value
            Next
        End If

        UpdateCount()
    End Sub

    ''' <summary>
    ''' Sorting on the size text column compares the stored Long values, because compared as strings
    ''' "10.00 MB" would come before "9.00 MB". Equal sizes return 0. All other columns, and any
    ''' read failure, fall back to the grid's default comparison.
    ''' </summary>
    Private Sub DgvFolders_SortCompare(sender As Object, e As System.Windows.Forms.DataGridViewSortCompareEventArgs) _
        Handles DgvFolders.SortCompare

        If e.Column Is DgvFolders.Columns("FolderSizeText") Then
            Try
                Dim lngSize1 As Long = DgvFolders.Rows(e.RowIndex1).Cells("FolderSizeLong").Value
                Dim lngSize2 As Long = DgvFolders.Rows(e.RowIndex2).Cells("FolderSizeLong").Value

                e.SortResult = If(lngSize1 = lngSize2, 0, If(lngSize1 > lngSize2, 1, -1))
                e.Handled = True
            Catch ex As Exception
                e.Handled = False
            End Try
        Else
            e.Handled = False
        End If
    End Sub
#End Region
End Class
End Namespace
