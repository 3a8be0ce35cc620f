' Describes one registry change, either updating a value with typed data or deleting it, and moves
' it between three forms: constructor input, an XML element and a pipe-delimited command-line
' switch. The string-argument constructor reads fields in the same order that
' GetCommandLineFormattedAction writes them after its '/registry=' prefix, so the two must change
' together. Update actions carry a value type and data, and delete actions carry neither. Both
' output methods leave those two fields out for deletes.
Imports System.Xml

Public Class RegistryAction
    Inherits SelfUpdaterAction

#Region "Enums"
    Public Enum RegistryOperation
        Update
        Delete
    End Enum

    Public Enum RegistryValueTypes
        DWORD
        REGSZ
    End Enum
#End Region

#Region "Constructors"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Enum.Parse is case-sensitive here, so operation, and regType when it is not empty, must
    ''' match a member name exactly, such as "Update" or "REGSZ"; otherwise Enum.Parse throws. An
    ''' empty regType falls back to DWORD.
    ''' </summary>
    Public Sub New(ByRef operation As String, ByRef key As String, ByRef value As String, ByRef data As String, ByRef wow6432Node As Boolean, ByRef regType As String)

        Me.Operation = CType([Enum].Parse(GetType(RegistryOperation), operation), RegistryOperation)
        Me.RegistryKey = key
        Me.RegistryValue = value
        Me.IsWow6432Node = wow6432Node
        Me.RegistryValueType = If(Not String.IsNullOrEmpty(regType), CType([Enum].Parse(GetType(RegistryValueTypes), regType), RegistryValueTypes), RegistryValueTypes.DWORD)
        ' Delete actions keep no data. For DWORD (member 0) the data must parse as an integer or
        ' Integer.Parse throws, and the parsed number is what gets stored, so "042" becomes "42".
        ' REGSZ data is kept as given.
        Me.RegistryData = If(Me.Operation = RegistryOperation.Update, If(Me.RegistryValueType = 0, Integer.Parse(data), data), String.Empty)

    End Sub

    ''' <summary>
    ''' Expects 'Operation|Key|Value|Wow' for deletes and 'Operation|Key|Value|Wow|Type|Data' for
    ''' updates, with the operation matched case-insensitively by prefix. For
    ''' "update|HKLM\Soft\X|Ver|false|regsz|1.0" the key is "HKLM\Soft\X", the value "Ver", the flag
    ''' False, the type REGSZ and the data "1.0". Any type text other than "dword" gives REGSZ. The
    ''' data takes the whole remainder, pipes included. A missing separator makes Substring throw.
    ''' </summary>
    Public Sub New(ByRef argument As String)
        If argument.ToLower.StartsWith("update") Then
            Me.Operation = RegistryOperation.Update
        ElseIf argument.ToLower.StartsWith("delete") Then
            Me.Operation = RegistryOperation.Delete
        Else
            Throw New ArgumentOutOfRangeException("argument", "Operation must be «Update» or «Delete»")
        End If
        argument = argument.Substring(argument.IndexOf("|") + 1)

        Me.RegistryKey = argument.Substring(0, argument.IndexOf("|"))
        argument = argument.Substring(argument.IndexOf("|") + 1)

        Me.RegistryValue = argument.Substring(0, argument.IndexOf("|"))
        argument = argument.Substring(argument.IndexOf("|") + 1)

        If Me.Operation = RegistryOperation.Delete Then
            ' For deletes the whole remainder must be Boolean text such as "True", or
            ' Boolean.Parse throws.
            Me.IsWow6432Node = Boolean.Parse(argument)
        Else

            Me.IsWow6432Node = Boolean.Parse(argument.Substring(0, argument.IndexOf("|")))
            argument = argument.Substring(argument.IndexOf("|") + 1)

            If argument.Substring(0, argument.IndexOf("|")).ToLower = "dword" Then
                Me.RegistryValueType = RegistryValueTypes.DWORD
            Else
                Me.RegistryValueType = RegistryValueTypes.REGSZ
            End If
            argument = argument.Substring(argument.IndexOf("|") + 1)

            Me.RegistryData = argument
        End If

    End Sub

#End Region

#Region "Properties"
    Public Property Operation As RegistryOperation = RegistryOperation.Update
    Public Property RegistryKey As String = String.Empty
    Public Property RegistryValue As String = String.Empty
    Public Property RegistryData As String = String.Empty
    Public Property IsWow6432Node As Boolean = False
    Public Property RegistryValueType As RegistryValueTypes = RegistryValueTypes.DWORD
#End Region

    Public Overrides Sub WriteXmlFormattedAction(ByRef writer As XmlWriter)
        writer.WriteStartElement("Registry")
        writer.WriteAttributeString("Action", Me.Operation.ToString)
        writer.WriteAttributeString("Key", Me.RegistryKey)
        writer.WriteAttributeString("Value", Me.RegistryValue)
        writer.WriteAttributeString("WOW6432Node", Me.IsWow6432Node.ToString)
        ' Operation 0 is Update, and only then are the Type attribute and the data text written,
        ' for example Type="DWORD" with content "1".
        If Me.Operation = 0 Then
            writer.WriteAttributeString("Type", Me.RegistryValueType.ToString())
            writer.WriteValue(Me.RegistryData.ToString)
        End If
        writer.WriteEndElement()
    End Sub

    Public Overrides Function GetCommandLineFormattedAction() As String

        Dim result As String = String.Empty
        Select Case Me.Operation
            Case RegistryOperation.Update
                result = String.Format("""/registry={0}|{1}|{2}|{3}|{4}|{5}""", {Me.Operation.ToString, Me.RegistryKey, Me.RegistryValue, Me.IsWow6432Node.ToString, Me.RegistryValueType.ToString, Me.RegistryData})
            Case RegistryOperation.Delete
                result = String.Format("""/registry={0}|{1}|{2}|{3}""", {Me.Operation.ToString, Me.RegistryKey, Me.RegistryValue, Me.IsWow6432Node.ToString})
        End Select
        Return result
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not Me.GetType().Equals(obj.GetType()) Then
            Return False
        End If
        Dim ra As RegistryAction = DirectCast(obj, RegistryAction)
        ' Key, value and data match ignoring case, while the operation, the WOW6432Node flag and
        ' the value type must be equal.
        Return (ra.Operation = Me.Operation AndAlso
                String.Compare(ra.RegistryKey, Me.RegistryKey, True) = 0 AndAlso
                String.Compare(ra.RegistryValue, Me.RegistryValue, True) = 0 AndAlso
                String.Compare(ra.RegistryData, Me.RegistryData, True) = 0 AndAlso
                ra.IsWow6432Node = Me.IsWow6432Node AndAlso
                ra.RegistryValueType = Me.RegistryValueType)
    End Function

End Class
