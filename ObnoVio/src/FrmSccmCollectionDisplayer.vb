' A dialog that lists computer collections fetched through a SqlHelper and lets the user pick one.
' When the form is shown, a background thread runs the query and then uses Invoke to fill a
' DataTable bound to the grid and preselect the row whose ID matches the one given to the
' constructor. Double-clicking a cell clicks the OK button, and the caller reads SelectedID
' afterwards.
Imports System.Threading
Imports VellaRix
Imports TorvaDex
Imports ElleVan

Public Class FrmSccmCollectionDisplayer

#Region " Variables "
    Private _InitialCollectionID As String = String.Empty
    Private _SqlHelper As SqlHelper = Nothing
#End Region

#Region " Constructors "
    Public Sub New(ByVal sqlHelper As SqlHelper,
                   ByVal initialCollecionID As String)
        InitializeComponent()
        _SqlHelper = sqlHelper
        _InitialCollectionID = initialCollecionID
    End Sub
#End Region

#Region " Properties "
    Private ReadOnly Property InitialCollectionID() As String
        Get
            Return _InitialCollectionID
        End Get
    End Property

    Public ReadOnly Property SelectedID() As String
        Get
            ' If no row is selected, the failed lookup is swallowed and this fallback ID is
            ' returned instead.
            Dim selected As String = "SMS00001"
            Try
                selected = DgvCollections.SelectedRows(0).Cells("CollectionID").Value.ToString
            Catch ex As Exception
            End Try
            Return selected
        End Get
    End Property

    Public ReadOnly Property SqlHelper() As SqlHelper
        Get
            Return _SqlHelper
        End Get
    End Property

#End Region

#Region " Methods "
    Private Sub DisplayCollections()
        Try
            Dim collectionDt As New DataTable
            collectionDt.Columns.Add("CollectionID", GetType(String))
            collectionDt.Columns.Add("CollectionName", GetType(String))
            collectionDt.Columns.Add("Members", GetType(Integer))

            ' The query runs on the worker thread, while grid and table work is done inside Invoke
            ' because controls must be touched on the UI thread.
            Dim collections As List(Of SmsCollection) = SqlHelper.GetSmsComputerCollections()
            Invoke(Sub()
                       For Each smsCollection As SmsCollection In collections
                           collectionDt.Rows.Add(smsCollection.CollectionID, smsCollection.CollectionName, smsCollection.MemberCount)
                       Next
                       ' On a repeated load the new rows are merged into the already bound table
                       ' rather than replacing it.
                       If (DgvCollections.DataSource IsNot Nothing) Then
                           CType(DgvCollections.DataSource, DataTable).Merge(collectionDt)
                       Else
                           DgvCollections.DataSource = collectionDt
                       End If
                       ' Columns are addressed by position, matching the order they were added
                       ' above: ID, name, member count.
                       DgvCollections.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
                       DgvCollections.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                       DgvCollections.Columns(2).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                       ' The default selection is cleared so only the matching row ends up
                       ' selected; the comparison ignores case, so "sms00001" matches "SMS00001".
                       DgvCollections.ClearSelection()
                       For Each row As DataGridViewRow In DgvCollections.Rows
                           If (String.Compare(row.Cells("CollectionID").Value.ToString, InitialCollectionID, True) = 0) Then
                               row.Selected = True
                               Exit For
                           End If
                       Next
                   End Sub)
        Catch ex As Exception
            ' Any failure, including one raised through Invoke, is only logged.
            Logger.Write(String.Format("{0}", ex.Message), Logger.Severity.Errors)
        End Try
    End Sub

#End Region

#Region " Events "
    Private Sub DgvCollections_CellMouseDoubleClick_1(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DgvCollections.CellMouseDoubleClick
        BtnOk.PerformClick()
    End Sub

    Private Sub FrmSccmCollectionDisplayer_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Starting from Shown lets the form appear before the query runs.
        Dim collectionPopulate As New Thread(AddressOf DisplayCollections)
        collectionPopulate.Start()
    End Sub
#End Region

End Class
