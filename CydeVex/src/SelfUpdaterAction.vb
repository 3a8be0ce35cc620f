' Base for actions that each write themselves as an XML element and as a command-line switch. Base
' Equals holds for any two instances of the same runtime type, and subclasses add their own
' fields.
Imports System.Xml

Public MustInherit Class SelfUpdaterAction

    Public MustOverride Sub WriteXmlFormattedAction(ByRef writer As XmlWriter)
    Public MustOverride Function GetCommandLineFormattedAction() As String

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not Me.GetType().Equals(obj.GetType()) Then
            Return False
        End If
        Return True
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode()
    End Function

End Class
