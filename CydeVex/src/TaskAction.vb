''' <summary>
''' A self-updater action that deletes or disables a named task. It is built either from catalog XML
''' attributes or from an "Operation|name" argument, and written back out as an XML Task element or
''' as a command-line switch.
''' </summary>
Public Class TaskAction
  Inherits SelfUpdaterAction

  Public Enum TaskOperation
    Delete = 0
    Disable = 1
  End Enum

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByRef operation As String, ByRef taskName As String)
    MyBase.New()
    ' Enum.Parse is case-sensitive and throws for anything other than Delete or Disable.
    Me.Operation = DirectCast([Enum].Parse(GetType(TaskOperation), operation), TaskOperation)
    Me.TaskName = taskName
  End Sub

  Public Sub New(ByRef argument As String)
    MyBase.New()
    ' The prefix match ignores case. The name is everything after the first bar, so "disable|A|B"
    ' gives Disable with the name "A|B".
    If argument.ToLower.StartsWith("delete") Then
      Operation = TaskOperation.Delete
    ElseIf argument.ToLower.StartsWith("disable") Then
      Operation = TaskOperation.Disable
    Else
      Throw New ArgumentOutOfRangeException("argument", "Operation must be «Delete» or «Disable»")
    End If
    If argument.Contains("|") Then
      TaskName = argument.Substring(argument.IndexOf("|") + 1)
    Else
      Throw New ArgumentOutOfRangeException("argument", "Operation and task name must separated by a '|' character")
    End If
  End Sub

  Public Property Operation As TaskOperation = TaskOperation.Disable
  Public Property TaskName As String = String.Empty

  Public Overrides Sub WriteXmlFormattedAction(ByRef writer As Xml.XmlWriter)
    writer.WriteStartElement("Task")
    writer.WriteAttributeString("Action", Operation.ToString)
    writer.WriteValue(TaskName)
    writer.WriteEndElement()
  End Sub

  Public Overrides Function GetCommandLineFormattedAction() As String
    ' Example: Disable with the name "My Task" gives /task=Disable|My Task wrapped in double
    ' quotes; a name without spaces gets no quotes.
    Return String.Format("{0}/task={1}|{2}{3}",
                         If(TaskName.Contains(" "), """", String.Empty),
                         Operation.ToString(),
                         TaskName,
                         If(TaskName.Contains(" "), """", String.Empty))
  End Function

  Public Overrides Function Equals(obj As Object) As Boolean
    If obj Is Nothing OrElse Not Me.GetType.Equals(obj.GetType) Then Return False
    Dim otherTaskAction As TaskAction = DirectCast(obj, TaskAction)
    ' Equal when the exact type and the operation match and the task names are the same ignoring
    ' case.
    Return Me.Operation = otherTaskAction.Operation AndAlso String.Compare(Me.TaskName, otherTaskAction.TaskName, True) = 0
  End Function

End Class
