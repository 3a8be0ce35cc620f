''' <summary>
''' Holds one collection's ID, name and member count, all set by the constructor from its three
''' arguments.
''' </summary>
Public Class SmsCollection

    Public Sub New(ByRef collectionID As String, ByRef collectionName As String, ByRef membersCount As Integer)
        Me.CollectionID = collectionID
        Me.CollectionName = collectionName
        Me.MemberCount = membersCount
    End Sub

    Public Property CollectionID As String = String.Empty
    Public Property MemberCount As Integer = 0
    Public Property CollectionName As String = String.Empty

End Class
