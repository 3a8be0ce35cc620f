Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports AlroRex.Settings
Imports ElleVanManagedApp
Imports evlaDex.Shared.Enums
Imports ObnoVio
Imports TordeNia

''' <summary>
''' "Scan SCCM Database for Supported Products" (ObnoVio) and the site-database queries it runs through TorvaDex.SqlHelper.
''' No SQL Server can be had here: the queries' text and parameters are checked, and an unreachable server is
''' reported by the dialog.
''' </summary>
Public Class SccmScanTests

    Private Shared Function App(name As String, include As String, exclude As String, version As String, target As ScriptRunnerEnums.SQLSearchTargets) As ManagedApp
        Return New ManagedApp With {.ApplicationName = name, .SqlIncludeFilter = include, .SqlExcludeFilter = exclude, .SqlVersionInclude = version, .SqlSearchTarget = target}
    End Function

    <Fact>
    Public Sub ScanQueriesTakeTheFiltersAndCollectionAsParametersPerInventoryView()
        Dim apps As New List(Of ManagedApp) From {
            App("Foo Reader", "Foo Reader%", "Foo Reader Beta%", "%", ScriptRunnerEnums.SQLSearchTargets.TargetDefault),
            App("Bar's Tool", "Bar's Tool", String.Empty, "2.%", ScriptRunnerEnums.SQLSearchTargets.Target32Bit),
            App("Not searched", String.Empty, String.Empty, "%", ScriptRunnerEnums.SQLSearchTargets.TargetDefault)}

        Dim withInventory = GetManagedAppQueries(apps, "SMS00001", True)
        Assert.Equal(2, withInventory.Count)
        Dim installed = withInventory(0).Command
        Assert.Equal("SELECT arp.ProductName0 AS [ProductName], arp.ProductVersion0 AS [ProductVersion], COUNT(DISTINCT arp.ResourceID) AS [InstallCount] FROM dbo.v_GS_INSTALLED_SOFTWARE arp INNER JOIN dbo.v_FullCollectionMembership fcm ON fcm.ResourceID = arp.ResourceID AND fcm.CollectionID = @collectionId WHERE (arp.ProductName0 LIKE @include0 AND NOT arp.ProductName0 LIKE @exclude0) GROUP BY arp.ProductName0, arp.ProductVersion0", installed.CommandText)
        Assert.Equal({"@include0=Foo Reader%", "@exclude0=Foo Reader Beta%", "@collectionId=SMS00001"},
                     installed.Parameters.Cast(Of SqlParameter)().Select(Function(p) $"{p.ParameterName}={p.Value}"))
        Dim arp32 = withInventory(1).Command
        Assert.Contains("FROM dbo.v_GS_ADD_REMOVE_PROGRAMS arp", arp32.CommandText)
        Assert.Contains("(arp.DisplayName0 = @include0 AND arp.Version0 LIKE @version0)", arp32.CommandText)
        Assert.DoesNotContain("Bar", arp32.CommandText)
        Assert.Equal("Bar's Tool", arp32.Parameters("@include0").Value)
        Assert.Equal({"Bar's Tool"}, withInventory(1).Applications.Select(Function(a) a.ApplicationName))

        ' Without installed-software inventory the default-target product is looked for in both add/remove programs
        ' views; without a collection there is no membership join.
        Dim withoutInventory = GetManagedAppQueries(apps, String.Empty, False)
        Assert.Equal({"Foo Reader|Bar's Tool", "Foo Reader"}, withoutInventory.Select(Function(q) String.Join("|", q.Applications.Select(Function(a) a.ApplicationName))))
        Assert.Contains("FROM dbo.v_GS_ADD_REMOVE_PROGRAMS_64 arp WHERE", withoutInventory(1).Command.CommandText)
        Assert.All(withoutInventory, Sub(q) Assert.DoesNotContain("@collectionId", q.Command.CommandText))
    End Sub

    <Fact>
    Public Sub ScanDialogReportsAnUnreachableSiteDatabase()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim closedPort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim settings As New CoreSettings With {
            .ScanSccmServerName = $"127.0.0.1,{closedPort}", .ScanSccmDatabaseName = "CM_ABC",
            .ScanSccmConnectionMethod = PelbeFen.Enums.ScanSccmAuthMethod.SqlUser, .ScanSccmUsername = "scan", .ScanSccmPassword = "secret"}
        Dim filters As New List(Of ManagedApp) From {App("Foo Reader", "Foo Reader%", String.Empty, "%", ScriptRunnerEnums.SQLSearchTargets.TargetDefault)}

        Using dialog As New FrmSccmManagedAppDisplayer(filters, settings)
            dialog.Show()
            Dim query = Find(Of Button)(dialog, "btnQuery")
            Assert.True(query.Enabled)

            Dim messages = AnswerMessageBoxes(Sub() query.PerformClick(), DialogResult.OK)

            Assert.Equal({"Unable to connect to the ConfigMgr site database. Check the server name, the database name and the credentials."}, messages)
            Assert.Equal(0, Find(Of DataGridView)(dialog, "dgvProducts").Rows.Count)

            ' Nothing reached the database, so the connection given in the dialog is not kept in the settings.
            Find(Of TextBox)(dialog, "txtBxDbName").Text = "CM_XYZ"
            dialog.SaveConnectionInfo()
            Assert.Equal("CM_ABC", settings.ScanSccmDatabaseName)
        End Using
    End Sub

End Class
