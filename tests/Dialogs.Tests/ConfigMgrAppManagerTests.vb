Imports System.IO
Imports AlroRex.ConfigMgr
Imports AlroRex.Crypto
Imports AlroRex.Events
Imports AlroRex.Factories
Imports AlroRex.Repositories
Imports AlroRex.Services
Imports AlroRex.Settings
Imports AppModel = Microsoft.ConfigurationManagement.ApplicationManagement
Imports Microsoft.ConfigurationManagement.ManagementProvider
Imports Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine
Imports Microsoft.Extensions.DependencyInjection
Imports ObmeRen
Imports velveren.Logger

''' <summary>
''' The ConfigMgr Application Manager (ObmeRen FrmSccmAppManager) over the program's ConfigMgrService and SMS Provider
''' repository, the category selector that the factories create and the SMS Provider connection's role import, against
''' the ConfigMgr stand-in of stubs/ (the SMS Provider setting names its server).
''' </summary>
Public Class ConfigMgrAppManagerTests
    Implements IDisposable

    Private Const PrivateKey = "test-private-key", Salt = "test-salt-value", Iv = "0123456789abcdef"
    Private ReadOnly _dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "AppManager_" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly _server As String = "cm-" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private _services As ServiceProvider
    Private _loggers As LoggerFactory

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    Private Sub Store(connection As WqlConnectionManager, className As String, values As Dictionary(Of String, Object))
        Dim instance = connection.CreateInstance(className)
        For Each pair In values
            instance(pair.Key).StringValue = Convert.ToString(pair.Value)
        Next
        instance.Put()
    End Sub

    ''' <summary>Two published applications: one with a deployment, one without.</summary>
    Private Function Seed() As WqlConnectionManager
        Dim site As New WqlConnectionManager()
        site.Connect(_server)
        For Each app In {("ScopeId_1/Application_A", "Foo Reader", "Foo Inc", 1), ("ScopeId_1/Application_B", "Bar Tool", "Bar Ltd", 0)}
            Store(site, "SMS_Application", New Dictionary(Of String, Object) From {
                {"CI_ID", If(app.Item4 = 1, 16777001, 16777002)}, {"CI_UniqueID", app.Item1 & "/1"}, {"ModelName", app.Item1},
                {"CIVersion", 1}, {"IsLatest", "True"}, {"IsExpired", "False"},
                {"LocalizedDisplayName", app.Item2}, {"Manufacturer", app.Item3}, {"SoftwareVersion", "1.0"},
                {"NumberOfDeployments", app.Item4}, {"NumberOfDependentTS", 0}, {"NumberOfDependentDTs", 0}, {"DateCreated", "2024-01-02"}})
        Next
        Store(site, "SMS_ApplicationAssignment", New Dictionary(Of String, Object) From {{"AssignmentID", 1}, {"AssignedCI_UniqueID", "ScopeId_1/Application_A/1"}})
        Return site
    End Function

    Private Function OpenService() As ConfigMgrService
        Dim coreSettings = OpenSettings()
        Dim events As New EventAggregator()
        Return New ConfigMgrService(New SmsProviderConfigMgrRepository(coreSettings, events, _loggers),
                                    New WmiConfigMgrComponentManager(coreSettings, events, _loggers),
                                    _services.GetRequiredService(Of IServiceScopeFactory)())
    End Function

    ''' <summary>The program's settings service over a settings file whose SMS Provider is the stand-in's server.</summary>
    Private Function OpenSettings() As CoreSettingsService
        Dim logConfig As New VelverenLoggerConfiguration With {.LogPath = _dir}
        _services = New ServiceCollection().
            AddSingleton(Of Func(Of String, VelverenLogger))(Function(sp) Function(name) New VelverenLogger(name, Function() logConfig)).
            BuildServiceProvider()
        _loggers = New LoggerFactory(_services)
        Dim settingsPath = Path.Combine(_dir, "Settings.xml")
        Dim repository As New XmlCoreSettingsRepository(settingsPath, PrivateKey, Salt, Iv)
        Dim settings As New CoreSettings(settingsPath, New VelverenCrypto(PrivateKey, Salt, Iv)) With {.SmsProviderName = _server, .EnableSccmApplications = True}
        Assert.True(repository.SaveCoreSettings(settings).Success)
        Return New CoreSettingsService(repository, New EventAggregator(), _loggers, Nothing)
    End Function

    Private Shared Function Titles(grid As DataGridView) As String()
        Return grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("Title").Value)).ToArray()
    End Function

    <Fact>
    Public Sub AppManagerListsAndDeletesStoredApplications()
        Dim site = Seed()

        Dim messages = AnswerMessageBoxes(Sub() DriveAppManager(site), DialogResult.Yes)
        Assert.Equal({"Are you sure you want to delete all deployments for the selected applications?", "Are you sure you want to delete all the selected applications?"}, messages)
    End Sub

    Private Sub DriveAppManager(site As WqlConnectionManager)
        Using manager As New FrmSccmAppManager(OpenService())
            manager.Show()
            Dim grid = Find(Of DataGridView)(manager, "DgvApplications")
            Assert.True(WaitFor(Function() grid.Rows.Count = 2))
            Assert.Equal({"Bar Tool", "Foo Reader"}, Titles(grid))

            ' Delete deployments, then the application without deployments: each is asked for and reaches the site.
            grid.ClearSelection()
            grid.Rows(1).Selected = True
            Find(Of Button)(manager, "BtnDeleteDeployments").PerformClick()
            Assert.Equal(0, CInt(grid.Rows(1).Cells("Deployments").Value))
            Assert.Equal(0, CType(site.QueryProcessor.ExecuteQuery("SELECT * FROM SMS_ApplicationAssignment"), WqlQueryResultsObject).Count)

            grid.ClearSelection()
            grid.Rows(0).Selected = True
            Find(Of Button)(manager, "BtnDeleteApplications").PerformClick()
            Assert.Equal({"Foo Reader"}, Titles(grid))
            Assert.Equal(0, CType(site.QueryProcessor.ExecuteQuery("SELECT * FROM SMS_Application WHERE ModelName = 'ScopeId_1/Application_B'"), WqlQueryResultsObject).Count)
        End Using
    End Sub

    ''' <summary>
    ''' Applications published through the program's own call are stored on the site the SMS Provider setting names (the
    ''' stand-in answers for a server it holds nothing for) and the Application Manager lists them with their deployment
    ''' counts (one made on the site, as the console does, for the stored revision of the first, none for the second);
    ''' the deployments are deleted from the Application Manager and a reload counts none, then the applications are
    ''' deleted and a reload does not bring them back. Extract Content copies the content the site recorded for the selected
    ''' application into the chosen folder under its content ID, and warns of a content folder that is gone.
    ''' </summary>
    <Fact>
    Public Sub PublishedApplicationIsListedAndDeletedByTheAppManager()
        Dim content = Directory.CreateDirectory(Path.Combine(_dir, "Content")).FullName
        Dim bar = Directory.CreateDirectory(Path.Combine(_dir, "Bar")).FullName
        For Each folder In {content, bar}
            File.WriteAllText(Path.Combine(folder, "setup.msi"), "msi of " & folder)
            File.WriteAllText(Path.Combine(folder, "readme.txt"), "readme of " & folder)
        Next
        Dim service = OpenService()
        Dim app As New TordeNia.ConfigMgr.SmsApplication("Foo Editor 7.1", "Foo Editor%", content) With {.Manufacturer = "Foo Inc"}

        service.PublishSMSApplication(app)
        Dim site As New WqlConnectionManager()
        site.Connect(_server)
        Dim revision = site.QueryProcessor.ExecuteQuery("SELECT CI_UniqueID FROM SMS_ApplicationLatest").Cast(Of IResultObject)().Single()
        Store(site, "SMS_ApplicationAssignment", New Dictionary(Of String, Object) From {{"AssignmentID", 1}, {"AssignedCI_UniqueID", revision("CI_UniqueID").StringValue}})
        service.PublishSMSApplication(New TordeNia.ConfigMgr.SmsApplication("Bar Tool 2.0", "Bar Tool%", bar) With {.Manufacturer = "Bar Ltd"})
        ' The site's id names the scope, and each application gets its own CI_ID from the site.
        Dim siteId = CStr(site.NamedValueDictionary("SupportID")).Trim("{"c, "}"c)
        Assert.Equal("ScopeID_" & siteId, service.GetSiteScopeId())
        Dim published = service.GetApplicationDTOs()
        Assert.All(published, Sub(a) Assert.StartsWith("ScopeId_" & siteId & "/", a.ModelName))
        Assert.Equal(2, published.Select(Function(a) a.CI_ID).Where(Function(id) id <> 0).Distinct().Count())

        Using manager As New FrmSccmAppManager(service)
            manager.Show()
            Dim grid = Find(Of DataGridView)(manager, "DgvApplications")
            Dim deployments = Function() grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CInt(r.Cells("Deployments").Value)).ToArray()
            Assert.True(WaitFor(Function() grid.Rows.Count = 2))
            Assert.Equal({"Bar Tool 2.0", "Foo Editor 7.1"}, Titles(grid))
            Assert.Equal({0, 1}, deployments())

            Dim target = Directory.CreateDirectory(Path.Combine(_dir, "Extracted")).FullName
            Dim contentId = site.QueryProcessor.ExecuteQuery("SELECT ContentID, ContentSource FROM SMS_Content").Cast(Of IResultObject)().
                Single(Function(c) c("ContentSource").StringValue = content)("ContentID").StringValue
            Directory.Delete(bar, True)
            Dim warnings = AnswerMessageBoxes(
                Sub()
                    ExtractContent(manager, grid, 1, target)
                    ExtractContent(manager, grid, 0, target)
                End Sub, DialogResult.OK)
            Assert.Equal({bar & " does not exist."}, warnings)
            Assert.Equal({Path.Combine(target, contentId)}, Directory.GetDirectories(target))
            For Each name In {"setup.msi", "readme.txt"}
                Assert.Equal(File.ReadAllText(Path.Combine(content, name)), File.ReadAllText(Path.Combine(target, contentId, name)))
            Next

            grid.SelectAll()
            Dim messages = AnswerMessageBoxes(
                Sub()
                    Find(Of Button)(manager, "BtnDeleteDeployments").PerformClick()
                    Find(Of Button)(manager, "BtnReloadApplications").PerformClick()
                    Assert.Equal({0, 0}, deployments())
                    grid.SelectAll()
                    Find(Of Button)(manager, "BtnDeleteApplications").PerformClick()
                End Sub, DialogResult.Yes)
            Assert.Equal({"Are you sure you want to delete all deployments for the selected applications?", "Are you sure you want to delete all the selected applications?"}, messages)
            Assert.Equal(0, site.QueryProcessor.ExecuteQuery("SELECT * FROM SMS_ApplicationAssignment").Count)

            Find(Of Button)(manager, "BtnReloadApplications").PerformClick()
            Assert.Empty(Titles(grid))
            Assert.Equal(0, site.QueryProcessor.ExecuteQuery("SELECT * FROM SMS_Application").Count)
            Assert.Equal(0, site.QueryProcessor.ExecuteQuery("SELECT * FROM SMS_CIContentPackage").Count + site.QueryProcessor.ExecuteQuery("SELECT * FROM SMS_Content").Count)
            Assert.False(Directory.Exists(content))
        End Using
    End Sub

    ''' <summary>
    ''' The logon requirement reaches the published deployment type as RequiresLogOn: True when the install runs only
    ''' when a user is logged on, and Nothing whether or not one is, after the install context is corrected.
    ''' </summary>
    <Fact>
    Public Sub LogonRequirementReachesTheDeploymentType()
        Dim content = Directory.CreateDirectory(Path.Combine(_dir, "Content")).FullName
        File.WriteAllText(Path.Combine(content, "setup.msi"), "msi")
        Dim service = OpenService()
        Dim app As New TordeNia.ConfigMgr.SmsApplication("Foo Editor 7.1", "Foo Editor%", content) With {.Manufacturer = "Foo Inc", .LogonRequirement = PelbeFen.Enums.LogonRequirement.OnlyLoggedOn}
        app.PackageID = service.PublishSMSApplication(app)
        Dim requiresLogOn = Function() CType(StoredApplication().DeploymentTypes.Single().Installer, AppModel.ScriptInstaller).RequiresLogOn
        Assert.True(requiresLogOn())

        app.LogonRequirement = PelbeFen.Enums.LogonRequirement.LoggedOnOrOff
        service.UpdateInstallContext(app)
        Assert.Null(requiresLogOn())
    End Sub

    ''' <summary>
    ''' A detection script update saves the new script on the application's script deployment type beside a deployment
    ''' type of another kind, which it passes over.
    ''' </summary>
    <Fact>
    Public Sub DetectionScriptIsSavedBesideADeploymentTypeOfAnotherKind()
        Dim content = Directory.CreateDirectory(Path.Combine(_dir, "Content")).FullName
        File.WriteAllText(Path.Combine(content, "setup.msi"), "msi")
        Dim service = OpenService()
        Dim app As New TordeNia.ConfigMgr.SmsApplication("Foo Editor 7.1", "Foo Editor%", content) With {.Manufacturer = "Foo Inc", .PowerShellDetectionScript = "Test-Path C:\Foo\7.1"}
        app.PackageID = service.PublishSMSApplication(app)
        Dim stored = StoredApplication()
        stored.DeploymentTypes.Add(New AppModel.DeploymentType(New VirtualAppInstaller(), "AppV5X", "AppV5X"))
        Dim site As New WqlConnectionManager()
        site.Connect(_server)
        Dim instance = site.QueryProcessor.ExecuteQuery("SELECT * FROM SMS_Application").Cast(Of IResultObject)().Single()
        instance("Application").ObjectArrayValue = {stored}
        instance.Put()

        app.PowerShellDetectionScript = "Test-Path C:\Foo\7.2"
        service.UpdateDetectionMethod(app)
        Assert.Equal("Test-Path C:\Foo\7.2", CType(StoredApplication().DeploymentTypes(0).Installer, AppModel.ScriptInstaller).DetectionScript.Text)
    End Sub

    ''' <summary>An installer that is not a script installer, as a virtual application's is.</summary>
    Private Class VirtualAppInstaller
        Inherits AppModel.Installer
    End Class

    ''' <summary>The application that the site holds.</summary>
    Private Function StoredApplication() As AppModel.Application
        Dim site As New WqlConnectionManager()
        site.Connect(_server)
        Return CType(site.QueryProcessor.ExecuteQuery("SELECT * FROM SMS_Application").Cast(Of IResultObject)().Single()("Application").ObjectArrayValue(0), AppModel.Application)
    End Function

    ''' <summary>Categories created through the program's own call are listed by name in the category selector.</summary>
    <Fact>
    Public Sub CategorySelectorFromTheFactoryKeepsTheCheckedCategories()
        Dim service = OpenService()
        Dim created = {service.CreateAdminCategory("Browsers"), service.CreateAdminCategory("Tools"), service.CreateUserCategory("Office")}
        Assert.Equal(3, created.Select(Function(c) c.InstanceID).Where(Function(id) id <> 0).Distinct().Count())
        Dim factory As New SubFormFactory(New ServiceCollection().AddSingleton(New ConfigMgrSmsProviderHelper(OpenSettings())).BuildServiceProvider())
        Dim adminIds As New List(Of String) From {created(1).UniqueID}
        Dim userIds As New List(Of String)

        Using selector = factory.CreateSccmAppCategorySelector("Foo Reader", adminIds, userIds)
            selector.Show()
            Dim admin = Find(Of CheckedListBox)(selector, "ClbAdminCategories")
            Dim user = Find(Of CheckedListBox)(selector, "ClbUserCategories")
            Assert.True(WaitFor(Function() admin.Items.Count = 2 AndAlso user.Items.Count = 1))
            Assert.Equal({"Tools"}, admin.CheckedItems.Cast(Of Object)().Select(Function(c) c.ToString()))

            admin.SetItemChecked(0, True)
            admin.SetItemChecked(1, False)
            user.SetItemChecked(0, True)
            Find(Of Button)(selector, "BtnOk").PerformClick()

            Assert.Equal(DialogResult.OK, selector.DialogResult)
        End Using
        Assert.Equal({created(0).UniqueID}, adminIds)
        Assert.Equal({created(2).UniqueID}, userIds)
    End Sub

    ''' <summary>A folder and its sub-folder created through the program's own call are shown nested in the console folder picker.</summary>
    <Fact>
    Public Sub ConsoleFolderPickerShowsTheCreatedFolders()
        Dim service = OpenService()
        Assert.NotEqual(service.CreateNewFolder("Applications\Vendor").Result, service.CreateNewFolder("Applications\Vendor\Tools").Result)

        Using picker As New FrmConsoleFolderBrowser(service)
            picker.Show()
            Dim tree = Find(Of TreeView)(picker, "TrvFolders")
            Assert.True(WaitFor(Function() tree.Nodes(0).Nodes.Count = 1 AndAlso tree.Nodes(0).Nodes(0).Nodes.Count = 1))
            tree.SelectedNode = tree.Nodes(0).Nodes(0).Nodes(0)
            Assert.Equal("Applications\Vendor\Tools", picker.ConsoleFolderPath)
        End Using
    End Sub

    ''' <summary>A first folder whose name begins with Applications is created under the root with its whole name.</summary>
    <Fact>
    Public Sub FolderNamedLikeTheApplicationsNodeKeepsItsName()
        Dim service = OpenService()
        Assert.NotEqual(0, service.CreateNewFolder("Applications Archive\Tools").Result)

        Dim site As New WqlConnectionManager()
        site.Connect(_server)
        Dim rootFolders = site.QueryProcessor.ExecuteQuery("SELECT Name FROM SMS_ObjectContainerNode WHERE ParentContainerNodeID='0' AND ObjectType=6000").Cast(Of IResultObject)()
        Assert.Equal({"Applications Archive"}, rootFolders.Select(Function(r) r("Name").StringValue))
    End Sub

    ''' <summary>A folder that can't be found or created, here with no SMS Provider set, fails instead of answering the root's 0.</summary>
    <Fact>
    Public Sub FolderThatCannotBeCreatedIsNotTakenForTheRoot()
        Dim settings = OpenSettings()
        Dim stored = settings.GetCoreSettings()
        stored.SmsProviderName = String.Empty
        settings.SaveCoreSettings(stored)
        Dim repository As New SmsProviderConfigMgrRepository(settings, New EventAggregator(), _loggers)
        Assert.ThrowsAny(Of Exception)(Function() repository.CreateNewFolder("Applications\Vendor").Result)
    End Sub

    ''' <summary>
    ''' The SMS Provider connection imports the role embedded in the settings program; the site then holds it, and a
    ''' second import asks before overwriting it and, declined, imports nothing.
    ''' </summary>
    <Fact>
    Public Sub ConnectionOptionsImportTheEmbeddedRoleOnce()
        Dim settings = OpenSettings()
        Dim events As New EventAggregator()
        Dim repository As New SmsProviderConfigMgrRepository(settings, events, _loggers)
        Using options As New FrmSccmConnectionOptions(events, settings, Nothing, repository)
            options.Show()
            Dim import = Find(Of Button)(options, "BtnImportRole")
            Assert.Equal({"Security Role 'RallaTix Administrator' has been imported."}, AnswerMessageBoxes(Sub() import.PerformClick(), DialogResult.OK))
            Assert.True(repository.TestAdminRoleExists("RallaTix Administrator"))
            Assert.Equal({"Security Role 'RallaTix Administrator' already exists. Do you want to overwrite it?"}, AnswerMessageBoxes(Sub() import.PerformClick(), DialogResult.No))
        End Using
        Dim site As New WqlConnectionManager()
        site.Connect(_server)
        Assert.Equal(1, site.QueryProcessor.ExecuteQuery("SELECT RoleID FROM SMS_Role").Count)
    End Sub

    <Fact>
    Public Sub ConnectionOptionsApplySavesAlternateCredentialsTurnedOff()
        Dim settings = OpenSettings()
        Dim stored = settings.GetCoreSettings()
        stored.SmsImpersonation = True
        stored.SmsLogin = "cm\admin"
        stored.SmsPassword = "secret"
        settings.SaveCoreSettings(stored)
        Dim events As New EventAggregator()
        Using options As New FrmSccmConnectionOptions(events, settings, Nothing, New SmsProviderConfigMgrRepository(settings, events, _loggers))
            options.Show()
            Find(Of CheckBox)(options, "chkBxSmsImpersonalisation").Checked = False
            Find(Of Button)(options, "BtnApply").PerformClick()
        End Using
        Dim saved = New XmlCoreSettingsRepository(Path.Combine(_dir, "Settings.xml"), PrivateKey, Salt, Iv).GetCoreSettings()
        Assert.False(saved.SmsImpersonation)
    End Sub

    ''' <summary>Extract Content of the application in the given row, with the folder browser answered with the target.</summary>
    Private Shared Sub ExtractContent(manager As Form, grid As DataGridView, row As Integer, target As String)
        grid.ClearSelection()
        grid.Rows(row).Selected = True
        Using browser As New Timer With {.Interval = 50}
            AddHandler browser.Tick,
                Sub()
                    For Each dialog In Application.OpenForms.Cast(Of Form)().ToList()
                        SelectFolder(dialog, target)
                    Next
                End Sub
            browser.Start()
            Find(Of Button)(manager, "BtnExtractContent").PerformClick()
            Assert.True(WaitFor(Function() grid.Enabled))
        End Using
    End Sub

    ''' <summary>
    ''' Answers Mono's folder browser (the form that holds its tree) with the given folder, as a user picking it.
    ''' </summary>
    Private Shared Sub SelectFolder(form As Form, folder As String)
        Dim tree = AllControls(form).FirstOrDefault(Function(c) c.GetType().Name = "FolderBrowserTreeView")
        If tree Is Nothing Then Return
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim dialog = tree.GetType().GetField("parentDialog", flags).GetValue(tree)
        dialog.GetType().GetField("selectedPath", flags).SetValue(dialog, folder)
        form.DialogResult = DialogResult.OK
    End Sub

    Private Shared Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each child As Control In parent.Controls
            Yield child
            For Each grandChild In AllControls(child)
                Yield grandChild
            Next
        Next
    End Function

End Class
