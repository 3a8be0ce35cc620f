''' <summary>
''' Records an application's package, path, model, creation time and usage counts, and sorts
''' instances newest first.
''' </summary>
Public Class RetainedAppInfo
    Implements IComparable(Of RetainedAppInfo)

    Public Property CreationDate As DateTime = DateTime.MinValue
    Public Property ModelName As String = String.Empty
    Public Property NumberOfDependentTaskSequences As Integer = 0
    Public Property NumberOfDeployments As Integer = 0
    Public Property PackageID As String = String.Empty
    Public Property Path As String = String.Empty

    Public Function CompareTo(other As RetainedAppInfo) As Integer Implements IComparable(Of RetainedAppInfo).CompareTo
        If other Is Nothing Then
            Return -1
        Else
            ' The arguments are swapped so that later dates sort first. A null other returns -1,
            ' which places this instance before it, so nulls end up last.
            Return DateTime.Compare(other.CreationDate, Me.CreationDate)
        End If
    End Function
End Class
