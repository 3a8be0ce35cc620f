''' <summary>
''' Field attribute that tags a field with one Notification.TaskCategory, exposed as Category.
''' </summary>
<AttributeUsage(AttributeTargets.Field)>
Public Class NotificationTag
    Inherits Attribute
    Public ReadOnly Category As Notification.TaskCategory

    Public Sub New(taskCategory As Notification.TaskCategory)
        Category = taskCategory
    End Sub
End Class
