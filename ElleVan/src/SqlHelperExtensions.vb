Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports evlaDex.Shared.Enums
Imports TordeNia
Imports TorvaDex
Imports VellaRix

Namespace Global.ElleVanManagedApp

    ''' <summary>
    ''' One query of the managed-application scan and the applications whose rows it returns.
    ''' </summary>
    Public Class ManagedAppQuery
        Public Property Command As SqlCommand
        Public Property Applications As List(Of ManagedApp)
    End Class

    ''' <summary>
    ''' The ConfigMgr site-database queries that the SCCM scan dialogs run through TorvaDex.SqlHelper: whether the
    ''' installed-software inventory has rows, the device collections, and the supported products found on devices,
    ''' with their device counts. Filters and the collection ID go in as parameters.
    ''' </summary>
    Public Module SqlHelperExtensions

        <Extension>
        Public Function IsInstalledSoftwareAvailable(sqlHlp As SqlHelper) As Boolean
            Using command As New SqlCommand("IF OBJECT_ID('v_GS_INSTALLED_SOFTWARE', 'V') IS NOT NULL SELECT COUNT(*) FROM v_GS_INSTALLED_SOFTWARE ELSE SELECT 0", sqlHlp.Connection)
                command.CommandTimeout = sqlHlp.SqlQueryTimeout
                Return Convert.ToInt32(command.ExecuteScalar()) > 0
            End Using
        End Function

        ''' <summary>
        ''' The device collections (CollectionType 2) of the site.
        ''' </summary>
        <Extension>
        Public Function GetSmsComputerCollections(sqlHlp As SqlHelper) As List(Of ElleVan.SmsCollection)
            Dim collections As New List(Of ElleVan.SmsCollection)
            Using command As New SqlCommand("SELECT CollectionID, Name, MemberCount FROM v_Collection WHERE CollectionType = 2", sqlHlp.Connection)
                command.CommandTimeout = sqlHlp.SqlQueryTimeout
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        collections.Add(New ElleVan.SmsCollection(reader.GetString(0), reader.GetString(1), If(reader.IsDBNull(2), 0, reader.GetInt32(2))))
                    End While
                End Using
            End Using
            Return collections
        End Function

        ''' <summary>
        ''' Runs the scan's queries and returns a copy of each application found, with the number of devices it was
        ''' found on (summed over the product versions and views that matched it).
        ''' </summary>
        <Extension>
        Public Function SearchManagedApplicationsInSCCM(sqlHlp As SqlHelper, apps As List(Of ManagedApp), collectionID As String, installedSoftwareAvailable As Boolean) As List(Of ManagedApp)
            Dim found As New List(Of ManagedApp)
            For Each query In GetManagedAppQueries(apps, collectionID, installedSoftwareAvailable)
                Using command = query.Command
                    command.Connection = sqlHlp.Connection
                    command.CommandTimeout = sqlHlp.SqlQueryTimeout
                    Logger.Write($"Performing SQL Query: {command.CommandText}", Logger.Severity.Debug)
                    Using reader = command.ExecuteReader()
                        While reader.Read()
                            Dim productName = If(reader.IsDBNull(0), String.Empty, reader.GetString(0))
                            Dim productVersion = If(reader.IsDBNull(1), String.Empty, reader.GetString(1))
                            For Each app In ManagedApp.TestIsManagedApp(query.Applications, productName, productVersion)
                                Dim foundApp = found.Find(Function(a) a.ApplicationName = app.ApplicationName)
                                If foundApp Is Nothing Then
                                    foundApp = app.Clone()
                                    found.Add(foundApp)
                                End If
                                foundApp.Count += reader.GetInt32(2)
                            Next
                        End While
                    End Using
                End Using
            Next
            Return found
        End Function

        ''' <summary>
        ''' One query per inventory view: applications searched by default go to v_GS_INSTALLED_SOFTWARE when it has
        ''' rows, else to both add/remove programs views; 32-bit and 64-bit ones to their add/remove programs view.
        ''' Applications without an include filter are not searched.
        ''' </summary>
        Public Function GetManagedAppQueries(apps As IEnumerable(Of ManagedApp), collectionID As String, installedSoftwareAvailable As Boolean) As List(Of ManagedAppQuery)
            Dim searched = apps.Where(Function(a) Not String.IsNullOrWhiteSpace(a.SqlIncludeFilter)).ToList()
            Dim isDefault = Function(a As ManagedApp) a.SqlSearchTarget = ScriptRunnerEnums.SQLSearchTargets.TargetDefault
            Dim queries As New List(Of ManagedAppQuery)
            AddQuery(queries, "v_GS_INSTALLED_SOFTWARE", "ProductName0", "ProductVersion0",
                     searched.Where(Function(a) installedSoftwareAvailable AndAlso isDefault(a)).ToList(), collectionID)
            AddQuery(queries, "v_GS_ADD_REMOVE_PROGRAMS", "DisplayName0", "Version0",
                     searched.Where(Function(a) a.SqlSearchTarget = ScriptRunnerEnums.SQLSearchTargets.Target32Bit OrElse (Not installedSoftwareAvailable AndAlso isDefault(a))).ToList(), collectionID)
            AddQuery(queries, "v_GS_ADD_REMOVE_PROGRAMS_64", "DisplayName0", "Version0",
                     searched.Where(Function(a) a.SqlSearchTarget = ScriptRunnerEnums.SQLSearchTargets.Target64Bit OrElse (Not installedSoftwareAvailable AndAlso isDefault(a))).ToList(), collectionID)
            Return queries
        End Function

        Private Sub AddQuery(queries As List(Of ManagedAppQuery), view As String, nameColumn As String, versionColumn As String, apps As List(Of ManagedApp), collectionID As String)
            If apps.Count = 0 Then Return
            Dim command As New SqlCommand()
            Dim filters As New List(Of String)
            For i = 0 To apps.Count - 1
                Dim app = apps(i)
                Dim filter = $"arp.{nameColumn} {LikeOrEquals(app.SqlIncludeFilter)} @include{i}"
                command.Parameters.AddWithValue($"@include{i}", app.SqlIncludeFilter)
                If Not String.IsNullOrWhiteSpace(app.SqlExcludeFilter) Then
                    filter &= $" AND NOT arp.{nameColumn} {LikeOrEquals(app.SqlExcludeFilter)} @exclude{i}"
                    command.Parameters.AddWithValue($"@exclude{i}", app.SqlExcludeFilter)
                End If
                If Not String.IsNullOrWhiteSpace(app.SqlVersionInclude) AndAlso app.SqlVersionInclude <> "%" Then
                    filter &= $" AND arp.{versionColumn} LIKE @version{i}"
                    command.Parameters.AddWithValue($"@version{i}", app.SqlVersionInclude)
                End If
                filters.Add($"({filter})")
            Next
            Dim collectionJoin = String.Empty
            If Not String.IsNullOrWhiteSpace(collectionID) Then
                collectionJoin = " INNER JOIN dbo.v_FullCollectionMembership fcm ON fcm.ResourceID = arp.ResourceID AND fcm.CollectionID = @collectionId"
                command.Parameters.AddWithValue("@collectionId", collectionID)
            End If
            command.CommandText = $"SELECT arp.{nameColumn} AS [ProductName], arp.{versionColumn} AS [ProductVersion], COUNT(DISTINCT arp.ResourceID) AS [InstallCount] FROM dbo.{view} arp{collectionJoin} WHERE {String.Join(" OR ", filters)} GROUP BY arp.{nameColumn}, arp.{versionColumn}"
            queries.Add(New ManagedAppQuery With {.Command = command, .Applications = apps})
        End Sub

        ''' <summary>
        ''' A filter holding a SQL wildcard (%, _ or a [ ] set) is compared with LIKE, any other with =.
        ''' </summary>
        Private Function LikeOrEquals(filter As String) As String
            Return If(filter.Contains("%") OrElse filter.Contains("_") OrElse (filter.Contains("[") AndAlso filter.Contains("]")), "LIKE", "=")
        End Function

    End Module

End Namespace
