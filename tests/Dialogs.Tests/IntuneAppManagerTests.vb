Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports DraviRix
Imports Microsoft.Identity.Client
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ObmeRen
Imports TordeNia.Intune

''' <summary>
''' The Intune Application Manager (ObmeRen FrmAppManager), created as the settings' Intune App Manager button creates it,
''' over a listener on this machine that stands in for Graph (the tenant's app-only sign-in is taken as done), and the
''' assignment dialogs it opens.
''' </summary>
Public Class IntuneAppManagerTests

    ''' <summary>
    ''' The app manager lists the tenant's Win32 app; a double click opens its assignments (install-time mode none), whose
    ''' fixed dates are shown; the deadline edited in the assignment editor comes back and is sent to Graph.
    ''' </summary>
    <Fact>
    Public Sub AssignmentEditedFromTheAppManagerGoesBackWithItsDates()
        Dim start = New Date(Date.UtcNow.Year + 1, 3, 1, 8, 0, 0, DateTimeKind.Utc)
        Dim deadline = start.AddDays(3)
        Dim assignment = JObject.FromObject(New With {
            .id = "as-1", .intent = "required",
            .target = New Dictionary(Of String, Object) From {{"@odata.type", "#microsoft.graph.groupAssignmentTarget"}, {"groupId", "g-fin"}},
            .settings = New Dictionary(Of String, Object) From {
                {"@odata.type", "#microsoft.graph.win32LobAppAssignmentSettings"}, {"notifications", "showAll"},
                {"installTimeSettings", New With {.useLocalTime = False, .startDateTime = start, .deadlineDateTime = deadline}}}})
        Dim posted As New List(Of String)
        Using graph As New LoopbackGraph(
            Function(context)
                Dim request = context.Request
                Dim path = request.Url.AbsolutePath
                Dim json = "{""value"":[]}"
                If request.HttpMethod = "POST" AndAlso path.EndsWith("/assignments") Then
                    Using reader As New StreamReader(request.InputStream)
                        json = reader.ReadToEnd()
                    End Using
                    SyncLock posted
                        posted.Add(json)
                    End SyncLock
                ElseIf request.HttpMethod = "DELETE" Then
                    json = String.Empty
                ElseIf path.EndsWith("/app-1/assignments") Then
                    json = New JObject(New JProperty("value", New JArray(assignment))).ToString()
                ElseIf path.Contains("/reports/") Then
                    ' No installation status reports: the app manager shows its counters as n/a.
                    context.Response.StatusCode = 400
                    json = "{""error"":{""message"":""No reports here.""}}"
                ElseIf path.TrimEnd("/"c).EndsWith("/mobileApps") Then
                    json = "{""value"":[{""@odata.type"":""#microsoft.graph.win32LobApp"",""id"":""app-1"",""displayName"":""Foo Editor"",""publisher"":""Foo Inc"",""notes"":""PmpAppId:0a1b"",""isAssigned"":true,""createdDateTime"":""2024-01-02T00:00:00Z"",""lastModifiedDateTime"":""2024-01-02T00:00:00Z""}]}"
                End If
                Return json
            End Function)
            Dim tenant = SignedInTenant(graph)
            Dim shown As New List(Of String)
            Dim messages = AnswerMessageBoxes(Sub() EditFirstAssignment(tenant, deadline.AddDays(2), shown), DialogResult.OK)

            Assert.Equal({"The new assignments have been applied."}, messages)
            Assert.Equal({$"{start}|{deadline}", $"{start}|{deadline.AddDays(2)}"}, shown)
            Dim sent = JObject.Parse(posted.Single())
            Assert.Equal("g-fin", CStr(sent("target")("groupId")))
            Assert.Equal(start, CDate(sent("settings")("installTimeSettings")("startDateTime")).ToUniversalTime())
            Assert.Equal(deadline.AddDays(2), CDate(sent("settings")("installTimeSettings")("deadlineDateTime")).ToUniversalTime())
        End Using
    End Sub

    ''' <summary>
    ''' Two of three apps whose keys are stored are selected and deleted with the button, answered Yes: Graph answers each
    ''' DELETE of the batch with 204, so no failure is reported, the reload lists the third app alone and the key file
    ''' keeps only its key.
    ''' </summary>
    <Fact>
    Public Sub DeletedApplicationsAreCountedAsDeletedAndLoseTheirKeys()
        Dim names As New Dictionary(Of String, String) From {{Guid.NewGuid().ToString(), "Foo Editor"}, {Guid.NewGuid().ToString(), "Bar Viewer"}, {Guid.NewGuid().ToString(), "Baz Player"}}
        Dim kept = names.Keys.Last()
        Dim deleted As New List(Of String)
        Using graph As New LoopbackGraph(
            Function(context)
                Dim path = context.Request.Url.AbsolutePath
                If path.EndsWith("/$batch") Then
                    Dim requests As JArray
                    Using reader As New StreamReader(context.Request.InputStream)
                        requests = CType(JObject.Parse(reader.ReadToEnd())("requests"), JArray)
                    End Using
                    If requests.Any(Function(r) CStr(r("method")) <> "DELETE") Then Return "{""responses"":[]}"
                    SyncLock names
                        deleted.AddRange(requests.Select(Function(r) CStr(r("url")).Split("/"c).Last()))
                        deleted.ForEach(Sub(id) names.Remove(id))
                    End SyncLock
                    Return New JObject(New JProperty("responses", New JArray(requests.Select(Function(r) New JObject(New JProperty("id", CStr(r("id"))), New JProperty("status", 204)))))).ToString()
                ElseIf path.Contains("/reports/") Then
                    context.Response.StatusCode = 400
                    Return "{""error"":{""message"":""No reports here.""}}"
                ElseIf path.TrimEnd("/"c).EndsWith("/mobileApps") Then
                    SyncLock names
                        Return New JObject(New JProperty("value", New JArray(names.Select(Function(app) JObject.FromObject(New Dictionary(Of String, Object) From {
                            {"@odata.type", "#microsoft.graph.win32LobApp"}, {"id", app.Key}, {"displayName", app.Value}, {"publisher", "Foo Inc"}, {"notes", "PmpAppId:0a1b"},
                            {"isAssigned", False}, {"createdDateTime", "2024-01-02T00:00:00Z"}, {"lastModifiedDateTime", "2024-01-02T00:00:00Z"}}))))).ToString()
                    End SyncLock
                End If
                Return "{""value"":[]}"
            End Function)
            Dim tenant = SignedInTenant(graph)
            Dim repository = AlroRex.Intune.TenantEncryptionInfoCollectionRepositoryFactory.GetInstance(True)
            Dim keyFile = IO.Path.Combine(CylaTra.FileSystem.GetInstallDirectory(), AlroRex.Intune.TenantEncryptionInfoCollectionRepositoryBase.DEFAULT_FILENAME)
            Dim previous = If(File.Exists(keyFile), File.ReadAllBytes(keyFile), Nothing)
            Try
                Dim keys = repository.Load()
                For Each appId In names.Keys
                    keys.GetItemOrCreateNew(tenant.Id).PackageEncryptionInfos.AddItem(New PackageEncryptionInfo(New Guid(appId), "key-" & appId, "iv-" & appId))
                Next
                repository.Save(keys)

                Dim messages As List(Of String)
                Using manager As New FrmAppManager(tenant, 20, Nothing, Nothing, False)
                    manager.Show()
                    Dim apps = Find(Of DataGridView)(manager, "DgvApplications")
                    Assert.True(WaitFor(Function() apps.Rows.Count = 3 AndAlso apps.Enabled))
                    For Each row As DataGridViewRow In apps.Rows
                        row.Selected = CStr(row.Cells("AppId").Value) <> kept
                    Next
                    messages = AnswerMessageBoxes(
                        Sub()
                            Find(Of Button)(manager, "BtnDeleteApps").PerformClick()
                            Assert.True(WaitFor(Function() apps.Rows.Count = 1 AndAlso apps.Enabled))
                        End Sub, DialogResult.Yes)
                    Assert.Equal(kept, CStr(apps.Rows(0).Cells("AppId").Value))
                End Using

                Assert.Equal({"Are you sure you want to delete 2 applications?"}, messages)
                Assert.Equal(2, deleted.Count)
                Assert.Equal({kept}, repository.Load().GetItemOrCreateNew(tenant.Id).PackageEncryptionInfos.Select(Function(info) info.AppId.ToString()))
            Finally
                If previous Is Nothing Then File.Delete(keyFile) Else File.WriteAllBytes(keyFile, previous)
            End Try
        End Using
    End Sub

    ''' <summary>A tenant whose Graph is the loopback listener, its application signed in with the app manager's roles.</summary>
    Private Shared Function SignedInTenant(graph As LoopbackGraph) As Tenant
        Dim tenant As New Tenant With {.AuthenticationSettings = New TenantAuth With {
            .ApplicationId = "app-manager-" & Guid.NewGuid().ToString("N"), .ApplicationSecret = "secret", .FriendlyName = "Contoso",
            .Authority = "https://127.0.0.1:1/contoso.test", .AuthenticationUrl = graph.Url, .GraphBaseUrl = graph.Url & "/beta"}}
        SignIn(tenant.AuthenticationSettings, "DeviceManagementApps.ReadWrite.All", "GroupMember.Read.All")
        Return tenant
    End Function

    ''' <summary>
    ''' Opens the app manager and double-clicks its app; in the assignments that opens, the required assignment's
    ''' availability and deadline are noted, its deadline is set in the editor, they are noted again and confirmed.
    ''' </summary>
    Private Shared Sub EditFirstAssignment(tenant As Tenant, newDeadline As Date, shown As List(Of String))
        Using manager As New FrmAppManager(tenant, 20, Nothing, Nothing, False)
            manager.Show()
            Dim apps = Find(Of DataGridView)(manager, "DgvApplications")
            Assert.True(WaitFor(Function() apps.Rows.Count = 1 AndAlso apps.Enabled))
            Assert.Equal("Foo Editor", CStr(apps.Rows(0).Cells("AppName").Value))
            apps.Rows(0).Selected = True

            Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
            Using driver As New System.Windows.Forms.Timer With {.Interval = 100}
                Dim edited = False
                Dim giveUp = Date.UtcNow.AddMinutes(1)
                AddHandler driver.Tick,
                    Sub()
                        Dim forms = Application.OpenForms.Cast(Of Form)().ToList()
                        If Date.UtcNow > giveUp Then
                            forms.Where(Function(f) f IsNot manager).ToList().ForEach(Sub(f) f.DialogResult = DialogResult.Abort)
                            Return
                        End If
                        Dim editor = forms.OfType(Of FrmAssignmentEditor)().FirstOrDefault()
                        If editor IsNot Nothing Then
                            If editor.Visible AndAlso Not edited Then
                                Find(Of DateTimePicker)(editor, "DtDeadline").Value = newDeadline
                                Find(Of Button)(editor, "BtnOk").PerformClick()
                                edited = True
                            End If
                            Return
                        End If
                        Dim dialog = forms.OfType(Of FrmManageAssignments)().FirstOrDefault()
                        If dialog Is Nothing OrElse Not dialog.Visible Then Return
                        Dim required = Find(Of DataGridView)(dialog, "DgvRequired")
                        If required.Rows.Count <> 1 Then Return
                        If Not edited AndAlso shown.Count = 0 Then
                            shown.Add($"{required.Rows(0).Cells(6).Value}|{required.Rows(0).Cells(7).Value}")
                            ' A click on the availability cell opens the editor (modal), after this tick.
                            dialog.BeginInvoke(Sub() GetType(DataGridView).GetMethod("OnCellContentClick", flags).Invoke(required, {New DataGridViewCellEventArgs(6, 0)}))
                        ElseIf edited AndAlso shown.Count = 1 Then
                            shown.Add($"{required.Rows(0).Cells(6).Value}|{required.Rows(0).Cells(7).Value}")
                            Find(Of Button)(dialog, "BtnOk").PerformClick()
                        End If
                    End Sub
                driver.Start()
                GetType(DataGridView).GetMethod("OnCellMouseDoubleClick", flags).Invoke(apps, {New DataGridViewCellMouseEventArgs(1, 0, 0, 0, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))})
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Signs the tenant's application in, as Entra ID would, into MSAL's in-process shared token cache, where the
    ''' program's own sign-in for the same application and authority finds it. The token grants the given roles.
    ''' </summary>
    Private Shared Sub SignIn(auth As TenantAuth, ParamArray roles As String())
        Dim app = ConfidentialClientApplicationBuilder.Create(auth.ApplicationId) _
            .WithClientSecret(auth.ApplicationSecret) _
            .WithAuthority(auth.Authority) _
            .WithLegacyCacheCompatibility(False) _
            .WithCacheOptions(CacheOptions.EnableSharedCacheOptions) _
            .WithHttpClientFactory(New EntraId(roles)) _
            .Build()
        app.AcquireTokenForClient({auth.AuthenticationUrl & "/.default"}).ExecuteAsync().GetAwaiter().GetResult()
    End Sub

    ''' <summary>Answers the token request with an unsigned token holding the roles; instance discovery finds nothing.</summary>
    Private NotInheritable Class EntraId
        Inherits HttpMessageHandler
        Implements IMsalHttpClientFactory

        Private ReadOnly _token As String

        Public Sub New(roles As String())
            Dim part = Function(value As Object) Convert.ToBase64String(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(value))).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
            _token = part(New With {.alg = "none", .typ = "JWT"}) & "." & part(New With {.roles = roles, .tid = "contoso", .exp = DateTimeOffset.UtcNow.AddHours(1).ToUnixTimeSeconds()}) & "."
        End Sub

        Public Function GetHttpClient() As HttpClient Implements IMsalHttpClientFactory.GetHttpClient
            Return New HttpClient(Me, False)
        End Function

        Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
            Dim isToken = request.RequestUri.AbsolutePath.EndsWith("/oauth2/v2.0/token")
            Return Task.FromResult(New HttpResponseMessage(If(isToken, HttpStatusCode.OK, HttpStatusCode.NotFound)) With {
                .Content = New StringContent(If(isToken, "{""token_type"":""Bearer"",""expires_in"":3600,""access_token"":""" & _token & """}", "{}"), Encoding.UTF8, "application/json")})
        End Function
    End Class

End Class
