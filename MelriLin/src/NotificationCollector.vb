' Collects Notification objects in a concurrent bag and answers queries that filter them by task
' kind, category, result status and tenant. Add, AddRange and Sort take a private lock. Clear,
' Count, IsEmpty and the queries do not take it; they read or replace the bag reference directly.
' Most query overloads return a List snapshot built with ToList, and each Count overload counts
' the result of the matching GetItems overload. Sort rebuilds the bag from a sorted copy, so it
' swaps the field like Clear does.
Imports PelbeFen.Enums

Public Class NotificationCollector

    ''' <summary>
    ''' Not ReadOnly because Clear and Sort replace the whole bag rather than emptying it.
    ''' </summary>
    Private _notifList As System.Collections.Concurrent.ConcurrentBag(Of Notification)
    ''' <summary>
    ''' Serialises Add, AddRange and Sort, so Sort cannot copy the bag while an add is halfway
    ''' through.
    ''' </summary>
    Private ReadOnly _syncRoot As New Object()

    Public Sub New()
        _notifList = New System.Collections.Concurrent.ConcurrentBag(Of Notification)
    End Sub

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return _notifList.IsEmpty
        End Get
    End Property

    Public Sub Add(notification As Notification)
        SyncLock _syncRoot
            _notifList.Add(notification)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The lock is held for the whole enumeration, so a Sort cannot interleave with a partial
    ''' range. An empty sequence adds nothing.
    ''' </summary>
    Public Sub AddRange(notifications As IEnumerable(Of Notification))
        SyncLock _syncRoot
            For Each item As Notification In notifications
                _notifList.Add(item)
            Next item
        End SyncLock
    End Sub

    ''' <summary>
    ''' Swaps in a new bag without taking the lock. A query that was built on the old bag keeps
    ''' reading the old one.
    ''' </summary>
    Public Sub Clear()
        _notifList = New System.Collections.Concurrent.ConcurrentBag(Of Notification)
    End Sub

    Public Function Count() As Integer
        Return _notifList.Count
    End Function

    ''' <summary>
    ''' Filters on one kind plus one status, via the public GetItems(kind, result) snapshot.
    ''' </summary>
    Public Function Count(kind As Notification.TaskKind, result As Notification.Result) As Integer
        Return GetItems(kind, result).Count
    End Function

    Public Function Count(kinds As IEnumerable(Of Notification.TaskKind), result As Notification.Result) As Integer
        Return GetItems(kinds, result).Count
    End Function

    Public Function Count(categories As IEnumerable(Of Notification.TaskCategory), result As Notification.Result) As Integer
        Return GetItems(categories, result).Count
    End Function

    Public Function Count(kind As Notification.TaskKind, result As Notification.Result, tenant As KeyValuePair(Of Guid, String)) As Integer
        Return GetItems(kind, result, tenant).Count
    End Function

    ''' <summary>
    ''' Uses the private deferred GetItems overload, which matches the kind list, the status and
    ''' both parts of the tenant pair.
    ''' </summary>
    Public Function Count(kinds As IEnumerable(Of Notification.TaskKind), result As Notification.Result, tenant As KeyValuePair(Of Guid, String)) As Integer
        Return GetItems(kinds, result, tenant).Count
    End Function

    Public Function Count(kind As Notification.TaskKind) As Integer
        Return GetItems(kind).Count
    End Function

    Public Function Count(kinds As IEnumerable(Of Notification.TaskKind)) As Integer
        Return GetItems(kinds).Count
    End Function

    ''' <summary>
    ''' Unlike the other overloads, this returns a deferred query and not a list. The bag is fixed
    ''' when this is called, but its items are read only when the caller enumerates.
    ''' </summary>
    Public Function GetItems() As IEnumerable(Of Notification)
        Return From n As Notification In _notifList Select n
    End Function

    ''' <summary>
    ''' Deferred and private; only the tenant-aware Count overload uses it. A tenant matches only
    ''' when both the friendly name (Value) and the id (Key) are equal. An empty kinds list matches
    ''' nothing.
    ''' </summary>
    Private Function GetItems(kinds As IEnumerable(Of Notification.TaskKind),
                               result As Notification.Result,
                               tenant As KeyValuePair(Of Guid, String)) As IEnumerable(Of Notification)

        Return From n As Notification In _notifList
               Where kinds.Contains(n.TaskType) AndAlso
                         n.Status = result AndAlso
                         n.TenantFriendlyName = tenant.Value AndAlso
                         n.TenantId = tenant.Key
    End Function

    Public Function GetItems(kinds As IEnumerable(Of Notification.TaskKind),
                             result As Notification.Result) As IEnumerable(Of Notification)

        Return (From n As Notification In _notifList
                Where kinds.Contains(n.TaskType) AndAlso
                          n.Status = result).ToList
    End Function

    ''' <summary>
    ''' A notification matches when TestNotificationCategory is true for at least one given category
    ''' and its status equals result. An empty category list matches nothing.
    ''' </summary>
    Public Function GetItems(categories As IEnumerable(Of Notification.TaskCategory),
                             result As Notification.Result) As IEnumerable(Of Notification)

        Return (From n As Notification In _notifList
                Where categories.Any(Function(c) n.TestNotificationCategory(c)) AndAlso
                    n.Status = result).ToList
    End Function

    Public Function GetItems(kind As Notification.TaskKind,
                             result As Notification.Result) As IEnumerable(Of Notification)

        Return (From n As Notification In _notifList
                Where n.TaskType = kind AndAlso
                        n.Status = result).ToList
    End Function

    ''' <summary>
    ''' Always restricted to Warning status. The title is compared ordinal and case-insensitive, so
    ''' "Disk Full" matches "disk full".
    ''' </summary>
    Public Function GetWarningItems(kind As Notification.TaskKind,
                                    title As String) As IEnumerable(Of Notification)

        Return (From n As Notification In _notifList
                Where n.TaskType = kind AndAlso
                        n.Status = Notification.Result.Warning AndAlso
                        n.Title.Equals(title, StringComparison.OrdinalIgnoreCase)).ToList
    End Function

    ''' <summary>
    ''' Matches the tenant by friendly name only, so two tenants sharing a name are returned
    ''' together.
    ''' </summary>
    Public Function GetItems(kind As Notification.TaskKind,
                             result As Notification.Result,
                             tenantName As String) As IEnumerable(Of Notification)

        Return (From n As Notification In _notifList
                Where n.TaskType = kind AndAlso
                        n.Status = result AndAlso
                        n.TenantFriendlyName = tenantName).ToList
    End Function

    Public Function GetItems(kind As Notification.TaskKind,
                             result As Notification.Result,
                             tenant As KeyValuePair(Of Guid, String)) As IEnumerable(Of Notification)

        Return (From n As Notification In _notifList
                Where n.TaskType = kind AndAlso
                    n.Status = result AndAlso
                    n.TenantFriendlyName = tenant.Value AndAlso
                        n.TenantId = tenant.Key).ToList
    End Function

    ''' <summary>
    ''' Any status is accepted here; only kind and the full tenant pair (name and id) are checked.
    ''' </summary>
    Public Function GetItems(kind As Notification.TaskKind, tenant As KeyValuePair(Of Guid, String)) As IEnumerable(Of Notification)

        Return (From n As Notification In _notifList
                Where n.TaskType = kind AndAlso
                            n.TenantFriendlyName = tenant.Value AndAlso
                            n.TenantId = tenant.Key).ToList
    End Function

    Public Function GetItems(kind As Notification.TaskKind) As IEnumerable(Of Notification)

        Return (From n As Notification In _notifList
                Where n.TaskType = kind).ToList
    End Function

    Public Function GetItems(kinds As IEnumerable(Of Notification.TaskKind)) As IEnumerable(Of Notification)

        Return (From n As Notification In _notifList
                Where kinds.Contains(n.TaskType)).ToList
    End Function

    ''' <summary>
    ''' Builds an id-to-name map of every tenant seen. Notifications are ordered by friendly name
    ''' first, and the first one seen for an id wins. For example, if id X appears with names "B"
    ''' and "A", X maps to "A".
    ''' </summary>
    Public Function GetTenants() As Dictionary(Of Guid, String)
        Dim tenants As Dictionary(Of Guid, String) = New Dictionary(Of Guid, String)()
        For Each n In (From s In _notifList
                       Order By s.TenantFriendlyName)
            If Not tenants.ContainsKey(n.TenantId) Then
                tenants.Add(n.TenantId, n.TenantFriendlyName)
            End If
        Next
        Return tenants
    End Function

    ''' <summary>
    ''' Rebuilds the bag under the lock from a copy sorted by Notification's default comparison.
    ''' </summary>
    Public Sub Sort()
        SyncLock _syncRoot
            Dim tmp As List(Of Notification) = _notifList.ToList()
            ' List.Sort with no comparer needs Notification to be comparable; otherwise it throws
            ' InvalidOperationException.
            tmp.Sort()
            _notifList = New System.Collections.Concurrent.ConcurrentBag(Of Notification)(tmp)
        End SyncLock
    End Sub

End Class
