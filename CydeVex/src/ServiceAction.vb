' Describes stopping or disabling one named service. It converts the action to an XML element or
' to a '/service=' command-line switch, and the single-string constructor reads 'Operation|Name'
' back.
Imports System.Xml

Public Class ServiceAction
    Inherits SelfUpdaterAction

#Region "Enums"
    Public Enum ServiceOperation
        Shutdown
        Disable
    End Enum
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(ByRef operation As String, ByRef serviceName As String)
        ' Any operation text other than "stop", in any case, yields Disable.
        Me.Operation = If(operation.ToLower = "stop", ServiceOperation.Shutdown, ServiceOperation.Disable)
        Me.ServiceName = serviceName
    End Sub

    Public Sub New(ByRef argument As String)
        If argument.ToLower.StartsWith("stop") Then
            Me.Operation = ServiceOperation.Shutdown
        ElseIf argument.ToLower.StartsWith("disable") Then
            Me.Operation = ServiceOperation.Disable
        Else
            Throw New ArgumentOutOfRangeException("argument", "Operation must be «Stop» or «Disable»")
        End If

        If argument.Contains("|") Then
            ' The name is everything after the first pipe, so "Stop|My Svc" gives Shutdown and "My
            ' Svc".
            Me.ServiceName = argument.Substring(argument.IndexOf("|") + 1)
        Else
            Throw New ArgumentOutOfRangeException("argument", "Operation and service name must separated by a '|' character")
        End If
    End Sub
#End Region

#Region "Properties"
    Public Property Operation As ServiceOperation = ServiceOperation.Shutdown
    Public Property ServiceName As String = String.Empty
#End Region

    Public Overrides Sub WriteXmlFormattedAction(ByRef writer As XmlWriter)
        writer.WriteStartElement("Service")
        ' Operation 0 is Shutdown, written as "Stop" to match the text the constructors accept.
        writer.WriteAttributeString("Action", If(Me.Operation = 0, "Stop", "Disable"))
        writer.WriteValue(Me.ServiceName)
        writer.WriteEndElement()
    End Sub

    Public Overrides Function GetCommandLineFormattedAction() As String
        ' Double quotes wrap the whole switch only when the name contains a space. Disable of "My
        ' Svc" gives "/service=Disable|My Svc" inside double quotes, while a name with no space
        ' stays unquoted.
        Return String.Format("{0}/service={1}|{2}{3}", {If(Me.ServiceName.Contains(" "), """", String.Empty), If(Me.Operation = ServiceOperation.Shutdown, "Stop", "Disable"), Me.ServiceName, If(Me.ServiceName.Contains(" "), """", String.Empty)})
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not Me.GetType().Equals(obj.GetType()) Then
            Return False
        End If
        Dim sa As ServiceAction = DirectCast(obj, ServiceAction)
        ' Service names match ignoring case.
        Return (sa.Operation = Me.Operation AndAlso
                String.Compare(sa.ServiceName, Me.ServiceName, True) = 0)
    End Function

End Class
