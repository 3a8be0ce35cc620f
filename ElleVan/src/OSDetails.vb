''' <summary>
''' Holds text fields describing an operating system, each defaulting to empty, and checks whether
''' its identifier names Windows 10 or certain server editions.
''' </summary>
Public Class OSDetails
    Public Property MaxVersion As String = String.Empty
    Public Property MinVersion As String = String.Empty
    Public Property Name As String = String.Empty
    Public Property Platform As String = String.Empty
    Public Property UniqueID As String = String.Empty

    Public Function IsWindows10OrHigher() As Boolean
        ' The match is a case-sensitive substring test, so an identifier such as "Windows_10_x64"
        ' also counts.
        Return Me.UniqueID.Contains("Windows_10") OrElse Me.UniqueID.Contains("Windows_Server_2016") OrElse Me.UniqueID.Contains("Windows_Server_2019_and_higher")
    End Function
End Class
