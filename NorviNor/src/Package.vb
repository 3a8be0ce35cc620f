' Pairs a software distribution package with the search pattern that matched it, plus flags for
' caching its download and for whether publishing succeeded.
Imports Microsoft.UpdateServices.Administration
Imports LanviNor

Namespace NorviNor
Public Class Package
    Sub New(ByRef sdp As SoftwareDistributionPackage, pattern As SearchPattern)
        MyBase.New()
        Me.Sdp = sdp
        Me.MatchingSearchPattern = pattern
    End Sub

    Property CacheDownload As Boolean = False
    Property MatchingSearchPattern As SearchPattern = Nothing
    Property Sdp As SoftwareDistributionPackage = Nothing
    Property SuccessfullyPublished As Boolean = False

    Public Overrides Function ToString() As String
        ' Shows the package title when there is one, and otherwise falls back to the default type
        ' name.
        If Me.Sdp IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Sdp.Title) Then Return Me.Sdp.Title
        Return MyBase.ToString()
    End Function

End Class
End Namespace
