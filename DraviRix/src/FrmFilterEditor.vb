' A dialog that fetches filter objects from an IntuneServer into a DataTable, which is shown in a
' grid through BindingSource1, and reports the chosen row through SelectedFilter. On first Shown,
' a worker thread runs GrabAllFilters, which fetches the first page and hands it to LoadFilters.
' LoadFilters marshals onto the UI thread, clears and refills the table, and sorts the grid. A
' server search also replaces the rows, while Load More appends the page found at NextLink. That
' link is shared state: each load overwrites it, and BtnLoadMore is enabled only while it is
' non-empty. The name and description boxes narrow the already loaded rows locally, without
' calling the server.
Imports TordeNia.Intune

Public Class FrmFilterEditor

    Sub New(ByRef intuneSrv As AlroRex.Intune.IntuneServer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        _filterTable = Me.DataSet1.Tables.Add("Filters")
        ' The table is bound before its columns exist; InitializeDataTable adds them next, and
        ' their names must match those used by DisplayFilters, FilterResult, LoadFilters and the
        ' selection handler.
        Me.BindingSource1.DataMember = Me._filterTable.TableName
        InitializeDataTable()
        Me.DgvAzureFilters.Select()
        'assign stringOperator value
        Me.CmbBxStringOperators.SelectedIndex = 0

        ' The server is not used during construction; the first use is the fetch started from the
        ' Shown handler.
        _intuneSrv = intuneSrv

    End Sub

    'thread control
    Private _intuneSrv As AlroRex.Intune.IntuneServer
    ''' <summary>
    ''' Holds the thread started on first Shown; it is never joined or checked afterwards.
    ''' </summary>
    Private _loadFilterThread As Threading.Thread
    'data source
    Private _filterTable As DataTable

    'pagination link
    Private Property NextLink As String = String.Empty

    ''' <summary>
    ''' Stays Nothing until a grid row is selected; afterwards it holds only id, displayName and
    ''' description copied from that row.
    ''' </summary>
    Property SelectedFilter As AzureFilterObject
        Get
            Return _SelectedFilter
        End Get
        Set(value As AzureFilterObject)
            _SelectedFilter = value
        End Set
    End Property

    Private _SelectedFilter As AzureFilterObject

    ''' <summary>
    ''' Appends rows without clearing first, so callers that replace the contents must clear the
    ''' table beforehand. An item whose values fail to convert (for example a createdDateTime that
    ''' cannot become a Date) is skipped silently, and the remaining items are still added.
    ''' </summary>
    Private Sub DisplayFilters(ByRef filters As AzureFilterObjectCollection)
        For Each item In filters.Items
            Try
                Dim newFilter As DataRow = Me._filterTable.NewRow
                newFilter("FilterId") = item.id
                newFilter("FilterName") = item.displayName
                newFilter("FilterDescription") = item.description
                newFilter("FilterRule") = item.rule
                newFilter("CreatedDate") = item.createdDateTime
                newFilter("FilterPlatform") = item.platform

                _filterTable.Rows.Add(newFilter)
            Catch

            End Try

        Next
    End Sub

    Private Sub FilterResult()
        Try

            ' Both texts empty gives "FilterName LIKE '%'", which matches every non-null name. A
            ' name of "ab" with a description of "x" gives "FilterName LIKE '%ab%' AND
            ' FilterDescription LIKE '%x%'".
            Dim nameLike As String = If(String.IsNullOrEmpty(Me.TxtBxNameFilter.Text), "%", String.Format("%{0}%", EscapeLikeValue(TxtBxNameFilter.Text)))
            Dim descriptionLike As String = If(String.IsNullOrEmpty(Me.TxtBxDescriptionFilter.Text), String.Empty, String.Format(" AND FilterDescription LIKE '%{0}%'", EscapeLikeValue(Me.TxtBxDescriptionFilter.Text)))
            Dim filterExpression As String = String.Format("FilterName LIKE '{0}'{1}", nameLike, descriptionLike)
            Me.BindingSource1.Filter = filterExpression
        Catch ex As Exception
            ' If the expression is rejected, the filter is dropped entirely so that all loaded
            ' rows show again.
            Me.BindingSource1.RemoveFilter()
        End Try
    End Sub

    ''' <summary>
    ''' Bracketing [ ] * % makes them match literally in a LIKE pattern, and doubling a quote keeps
    ''' it inside the quoted literal. So "50%" becomes "50[%]" and "O'Neil" becomes "O''Neil".
    ''' </summary>
    Private Shared Function EscapeLikeValue(value As String) As String
        Dim escaped As New System.Text.StringBuilder()
        For Each ch As Char In value
            Select Case ch
                Case "["c, "]"c, "*"c, "%"c
                    escaped.Append("[").Append(ch).Append("]")
                Case "'"c
                    escaped.Append("''")
                Case Else
                    escaped.Append(ch)
            End Select
        Next
        Return escaped.ToString()
    End Function

    Private Sub InitializeDataTable()

        'clear datatable
        _filterTable.Columns.Clear()
        _filterTable.Columns.Add("FilterName", GetType(String))
        _filterTable.Columns.Add("FilterDescription", GetType(String))
        _filterTable.Columns.Add("FilterPlatform", GetType(String))
        _filterTable.Columns.Add("FilterRule", GetType(String))
        ' This is the only non-string column, so values assigned to it are converted to Date.
        _filterTable.Columns.Add("CreatedDate", GetType(Date))
        _filterTable.Columns.Add("FilterId", GetType(String))

    End Sub

    ''' <summary>
    ''' Runs on the worker thread when called from Shown, and on the UI thread when called from
    ''' BtnReload, so the server call blocks whichever thread calls it.
    ''' </summary>
    Private Sub GrabAllFilters()

        Try
            'get filters
            Dim filterCollection As AzureFilterObjectCollection = _intuneSrv.GetFilterCollection()

            'add filters to datatable
            LoadFilters(filterCollection)

        Catch ex As Exception
            VellaRix.Logger.Write($"An error occurred while listing Azure filters: {ex.Message}", VellaRix.Logger.Severity.Errors)

            MessageBox.Show($"An error occurred while listing Azure filters: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


    End Sub

    ''' <summary>
    ''' The parameter is typed Object, so NextLink and Items are resolved late-bound at run time. If
    ''' the form's handle has not been created yet, the results are dropped.
    ''' </summary>
    Private Sub LoadFilters(filterCollection As Object)

        If Me.Created Then

            ' Invoke runs the block on the UI thread and blocks the calling thread until it
            ' finishes; when called from the UI thread, it runs the block directly.
            Invoke(Sub()
                       Me.Cursor = Cursors.WaitCursor
                       Me.BtnLoadMore.Enabled = False
                       Me.BtnReload.Enabled = False
                       Me.DgvAzureFilters.Enabled = False

                       Try
                           'clear datatable
                           _filterTable.Clear()

                           Me.NextLink = filterCollection.NextLink
                           VellaRix.Logger.Write($"{filterCollection.Items.Count} filters found.", VellaRix.Logger.Severity.Information)
                           'add filters to datatable
                           DisplayFilters(filterCollection)

                           ' The grid must contain a column named FilterName, or this line throws
                           ' and the error is reported by the catch below.
                           Me.DgvAzureFilters.Sort(Me.DgvAzureFilters.Columns("FilterName"), System.ComponentModel.ListSortDirection.Ascending)

                       Catch ex As Exception

                           VellaRix.Logger.Write($"An error occurred while listing Azure filters: {ex.Message}", VellaRix.Logger.Severity.Errors)

                           MessageBox.Show($"An error occurred while listing Azure filters: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                       End Try

                       Me.Cursor = Cursors.Default
                       ' The controls are restored after the Try block, so the form is usable
                       ' again even when loading fails.
                       Me.BtnLoadMore.Enabled = Not String.IsNullOrEmpty(Me.NextLink)
                       Me.BtnReload.Enabled = True
                       Me.DgvAzureFilters.Enabled = True

                       ' OK is enabled only when the newest replacing batch has items;
                       ' LoadMoreFilters never changes this.
                       Me.BtnOk.Enabled = (filterCollection.Items.Count > 0)
                   End Sub)

        End If

    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so the form stays unresponsive during the server call.
    ''' </summary>
    Private Sub LoadMoreFilters()
        Me.Cursor = Cursors.WaitCursor
        Me.BtnLoadMore.Enabled = False
        Me.BtnReload.Enabled = False
        Me.DgvAzureFilters.Enabled = False

        Try
            Dim filterCollection As AzureFilterObjectCollection = _intuneSrv.GetFilterCollection(Me.NextLink)

            ' On the last page this link is empty, which disables Load More below. On failure the
            ' old link is kept, so the same page can be retried.
            Me.NextLink = filterCollection.NextLink

            VellaRix.Logger.Write($"{filterCollection.Items.Count} other security groups found.", VellaRix.Logger.Severity.Information)
            'add filters to datatable
            DisplayFilters(filterCollection)

        Catch ex As Exception

            VellaRix.Logger.Write($"An error occurred while listing more Azure filters: {ex.Message}", VellaRix.Logger.Severity.Errors)

            MessageBox.Show($"An error occurred while listing more Azure filters: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Me.Cursor = Cursors.Default
        Me.BtnLoadMore.Enabled = Not String.IsNullOrEmpty(Me.NextLink)
        Me.BtnReload.Enabled = True
        Me.DgvAzureFilters.Enabled = True
    End Sub

    Private Sub SearchFilters()

        Try
            ' Index 0 maps to Contains and any other index to StartsWith, matching the selection
            ' made in the constructor.
            Dim filterDisplayOperator As AlroRex.Intune.RequestFilter.FilterDisplayName.Operator = If(Me.CmbBxStringOperators.SelectedIndex = 0, AlroRex.Intune.RequestFilter.FilterDisplayName.Operator.Contains, AlroRex.Intune.RequestFilter.FilterDisplayName.Operator.StartsWith)

            'get filters
            Dim filterCollection As AzureFilterObjectCollection = _intuneSrv.SearchFilterGroup(Me.TxtBxSearch.Text, filterDisplayOperator)

            'clear datatable
            LoadFilters(filterCollection)

        Catch ex As Exception

            VellaRix.Logger.Write($"An error occurred while listing Azure filters: {ex.Message}", VellaRix.Logger.Severity.Errors)

            MessageBox.Show($"An error occurred while listing Azure filters: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnReload_Click(sender As Object, e As EventArgs) Handles BtnReload.Click
        GrabAllFilters()
    End Sub

    Private Sub BtnLoadMore_Click(sender As Object, e As EventArgs) Handles BtnLoadMore.Click
        LoadMoreFilters()
    End Sub

    Private Sub BtnSearch_Click(sender As Object, e As EventArgs) Handles BtnSearch.Click
        SearchFilters()
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        ' Setting DialogResult on a form shown with ShowDialog closes it and returns this value.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub DgvAzureFilters_SelectionChanged(sender As Object, e As EventArgs) Handles DgvAzureFilters.SelectionChanged

        ' Only the first selected row is used. When nothing is selected, the previous
        ' SelectedFilter is kept.
        If Me.DgvAzureFilters.SelectedRows.Count > 0 Then
            Dim selectedRow As DataGridViewRow = Me.DgvAzureFilters.SelectedRows.Item(0)

            Dim selectedFilter As New AzureFilterObject

            ' TryCast turns a DBNull cell into Nothing instead of throwing.
            selectedFilter.id = TryCast(selectedRow.Cells("FilterId").Value, String)
            selectedFilter.displayName = TryCast(selectedRow.Cells("FilterName").Value, String)
            selectedFilter.description = TryCast(selectedRow.Cells("FilterDescription").Value, String)

            Me.SelectedFilter = selectedFilter

        End If
    End Sub

    Private Sub TxtBxSearch_TextChanged(sender As Object, e As EventArgs) Handles TxtBxSearch.TextChanged
        ' Search stays disabled while the box is empty or contains only whitespace.
        Me.BtnSearch.Enabled = (Not String.IsNullOrWhiteSpace(Me.TxtBxSearch.Text))
    End Sub

    Private Sub GroupFilter_TextChanges(sender As Object, e As EventArgs) Handles TxtBxDescriptionFilter.TextChanged, TxtBxNameFilter.TextChanged
        ' The local filter is rebuilt on every keystroke in either box.
        FilterResult()
    End Sub

    Private Sub FrmAzureFilterSelector_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        ' The load runs only while the grid is empty, so showing the form again keeps rows that
        ' are already loaded.
        If Me.DgvAzureFilters.Rows.Count = 0 Then
            'Start thread to display filters
            _loadFilterThread = New Threading.Thread(AddressOf GrabAllFilters)
            ' A new Thread is a foreground thread by default, so an unfinished fetch keeps the
            ' process alive after the form closes.
            _loadFilterThread.Start()
        End If

    End Sub
End Class
