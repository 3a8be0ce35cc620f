''' <summary>
''' Holds a distribution point's name, description and member count, all set by the constructor from
''' its three arguments.
''' </summary>
Public Class SmsDistributionPoint

    Public Sub New(ByRef name As String, ByRef description As String, ByRef membersCount As Integer)
        Me.Name = name
        Me.Description = description
        Me.MemberCount = membersCount
    End Sub

    Public Property Description As String = String.Empty
    Public Property MemberCount As Integer = 0
    Public Property Name As String = String.Empty

End Class
