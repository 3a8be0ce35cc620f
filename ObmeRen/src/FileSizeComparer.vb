' Orders data rows by the size of the original source file of the first installable item in each
' row's "SdpObj" package, either ascending or, by swapping the operands, descending.
Imports System.Collections
Imports System.ComponentModel
Imports System.Data

Namespace ObmeRen
Friend Class FileSizeComparer
    Implements IComparer(Of DataRow)

    ''' <summary>
    ''' The constructor always overwrites this default value.
    ''' </summary>
    Private ReadOnly _sortOrder As SortOrder = SortOrder.Ascending

    Public Sub New(ByVal order As SortOrder)
        _sortOrder = order
    End Sub

    Public Function Compare(ByVal row1 As DataRow, ByVal row2 As DataRow) As Integer Implements IComparer(Of DataRow).Compare
        Dim xV As Long
        Dim yV As Long

        ' Any order other than Ascending, including None, swaps the rows. For example, sizes 10
        ' and 20 give -1 when ascending and 1 otherwise.
        If _sortOrder = SortOrder.Ascending Then
            xV = row1.Field(Of Microsoft.UpdateServices.Administration.SoftwareDistributionPackage)("SdpObj").InstallableItems(0).OriginalSourceFile.Size
            yV = row2.Field(Of Microsoft.UpdateServices.Administration.SoftwareDistributionPackage)("SdpObj").InstallableItems(0).OriginalSourceFile.Size
        Else
            xV = row2.Field(Of Microsoft.UpdateServices.Administration.SoftwareDistributionPackage)("SdpObj").InstallableItems(0).OriginalSourceFile.Size
            yV = row1.Field(Of Microsoft.UpdateServices.Administration.SoftwareDistributionPackage)("SdpObj").InstallableItems(0).OriginalSourceFile.Size
        End If

        Return xV.CompareTo(yV)
    End Function

End Class
End Namespace
