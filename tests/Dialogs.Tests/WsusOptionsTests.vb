Imports System.IO
Imports System.Threading
Imports AlroRex.ConfigApi.Controllers
Imports AlroRex.Events
Imports AlroRex.Factories
Imports AlroRex.Repositories
Imports AlroRex.Services
Imports AlroRex.Services.Interfaces
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports Microsoft.UpdateServices.Administration
Imports ObmeRen
Imports SelviNo
Imports TordeNia

''' <summary>
''' ObmeRen's WSUS options, created as the settings' "WSUS Options" button creates them (the program's dialog factory over
''' its own Config API clients, ConfigureUiServices), against the service's Config API served in-process over the WSUS
''' stand-in of stubs/ in a folder of its own; from them the published-updates wizard and Unreferenced Folders open, and
''' the site server's WSUS configuration manager component restarts (the SMS Provider setting names this machine, which
''' the WMI stand-in of stubs/ serves as the site server).
''' Sets the service's machine-wide Config API port while it runs.
''' </summary>
Public Class WsusOptionsTests
    Implements IDisposable

    Private ReadOnly _dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "WsusOptions_" & Guid.NewGuid().ToString("N"))).FullName

    Private ReadOnly _loggers As ILoggerFactory = New TestLoggerFactory()

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable(AdminProxy.FolderSetting, Nothing)
        Directory.Delete(_dir, True)
    End Sub

    Private Function OpenSettings(events As IEventAggregator) As CoreSettingsService
        Return New CoreSettingsService(New XmlCoreSettingsRepository(Path.Combine(_dir, "Settings.xml"), "test-private-key", "test-salt-value", "0123456789abcdef"), events, _loggers, Nothing)
    End Function

    ''' <summary>The controllers that the Config API serves, over the given WSUS repository.</summary>
    Private Function ConfigApiServices(settings As CoreSettingsService, events As IEventAggregator, wsus As SdkWsusRepository) As IServiceProvider
        Dim cancellation As New CancellationTokenSource()
        Return New ServiceCollection() _
            .AddSingleton(_loggers) _
            .AddSingleton(Of TallaLin.Interfaces.IRegistry)(New TallaLin.Implementations.Registry("SOFTWARE\Dialogs.Tests")) _
            .AddSingleton(events) _
            .AddSingleton(cancellation) _
            .AddSingleton(Of IWsusService)(New WsusService(wsus, events)) _
            .AddSingleton(Of IConfigMgrService)(Function(sp) New ConfigMgrService(New SmsProviderConfigMgrRepository(settings, events, _loggers), New WmiConfigMgrComponentManager(settings, events, _loggers), sp.GetRequiredService(Of IServiceScopeFactory)())) _
            .AddTransient(Of HeartbeatController)() _
            .AddTransient(Function(sp) New CoreSettingsController(settings, Nothing, Nothing, events, _loggers, cancellation)) _
            .AddTransient(Of WsusController)() _
            .AddTransient(Function(sp) New ConfigMgrController(sp.GetRequiredService(Of IConfigMgrService)(), settings, events, _loggers, cancellation, Nothing)) _
            .BuildServiceProvider()
    End Function

    ''' <summary>
    ''' The program's dialog factory, registered as RegisterFormServices registers it; that also registers CalteVan's WPF
    ''' views, which Mono can't load. The host is not disposed: as in the program, it outlives the dialogs.
    ''' </summary>
    Private Shared Function DialogFactory() As ISubWinFormFactory
        Dim ui = Host.CreateDefaultBuilder().ConfigureServices(
            Sub(context, s)
                DependencyInjectionConfig.ConfigureUiServices(s)
                s.AddSingleton(Of ISubWinFormFactory, SubWinFormFactory)()
            End Sub).Build()
        Return ui.Services.GetRequiredService(Of ISubWinFormFactory)()
    End Function

    <Fact>
    Public Sub WsusOptionsOpenThePublishedUpdatesWizardAndTheUnreferencedFoldersAndRestartTheWcmComponent()
        Dim wsus = Directory.CreateDirectory(Path.Combine(_dir, "Wsus")).FullName
        Environment.SetEnvironmentVariable(AdminProxy.FolderSetting, wsus)
        For Each title In {"Foo 1.0", "Bar 2.0"}
            Dim sdp As New SoftwareDistributionPackage With {.PackageId = Guid.NewGuid(), .Title = title, .VendorName = "RallaTix"}
            sdp.ProductNames.Add(title.Split(" "c)(0))
            sdp.Save(Path.Combine(Directory.CreateDirectory(Path.Combine(wsus, "Updates")).FullName, sdp.PackageId.ToString("D") & ".xml"))
        Next
        Dim orphan = Directory.CreateDirectory(Path.Combine(wsus, "WsusContent", "UpdateServicesPackages", Guid.NewGuid().ToString("D"), "0")).FullName
        File.WriteAllBytes(Path.Combine(orphan, "setup.msi"), New Byte(1023) {})

        Dim events As New EventAggregator()
        Dim settings = OpenSettings(events)
        Dim site = settings.GetCoreSettings()
        site.SmsProviderName = Environment.MachineName
        settings.SaveCoreSettings(site)

        Dim opened As New List(Of String)
        Using New InProcessConfigApi(ConfigApiServices(settings, events, New SdkWsusRepository(Nothing, events, Nothing)))
            Dim factory = DialogFactory()
            ' Foo is enabled, as a catalog product with its ids; the published updates name their product only.
            Using options = factory.CreateWsusOptionsForm(New List(Of Product) From {New Product(Guid.NewGuid(), Guid.NewGuid(), "foo", "", "")}, False, String.Empty)
                options.Show()
                Assert.NotEmpty(Find(Of Label)(options, "Label20").Text)
                Using driver As New System.Windows.Forms.Timer With {.Interval = 100}
                    Dim giveUp = Date.UtcNow.AddMinutes(1)
                    AddHandler driver.Tick,
                        Sub()
                            For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot options AndAlso f.Visible).ToList()
                                If Date.UtcNow > giveUp Then dialog.Close()
                                Dim grid = dialog.Controls.Find(If(TypeOf dialog Is FrmUnreferencedFolders, "DgvFolders", "DgvUpdates"), True).OfType(Of DataGridView)().FirstOrDefault()
                                If grid IsNot Nothing AndAlso grid.Rows.Count > 0 Then
                                    Dim rows = Function() String.Join(",", grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(If(TypeOf dialog Is FrmUnreferencedFolders, "Path", "Title")).Value)).OrderBy(Function(t) t))
                                    opened.Add($"{dialog.GetType().Name}: {rows()}")
                                    Dim onlyEnabled = dialog.Controls.Find("ChkBxEnabledProductsOnly", True).OfType(Of CheckBox)().FirstOrDefault()
                                    If onlyEnabled?.Checked Then
                                        onlyEnabled.Checked = False
                                        opened.Add($"cleared: {rows()}")
                                    End If
                                    dialog.Close()
                                End If
                            Next
                        End Sub
                    driver.Start()
                    Assert.Empty(AnswerMessageBoxes(
                        Sub()
                            Find(Of Button)(options, "btnRunWsusModificationWizard").PerformClick()
                            Find(Of Button)(options, "BtnShowUnreferencedFolders").PerformClick()
                            Find(Of Button)(options, "btnRestartWCM").PerformClick()
                        End Sub, DialogResult.OK))
                End Using
                Assert.Equal("Running", Find(Of Label)(options, "lblWCMComponentStatus").Text)
            End Using
        End Using

        Assert.Equal({"FrmUpdatesModificationWizard: Foo 1.0", "cleared: Bar 2.0,Foo 1.0", $"FrmUnreferencedFolders: {Path.GetDirectoryName(orphan)}"}, opened)
    End Sub

    ''' <summary>
    ''' The update server's database as an external SQL server: the WSUS stand-in of stubs/ reports WID, and all else is
    ''' the stand-in's.
    ''' </summary>
    Private NotInheritable Class ExternalSqlWsusRepository
        Inherits SdkWsusRepository
        Implements AlroRex.Repositories.Interfaces.IWsusRepository

        Public Sub New(events As IEventAggregator)
            MyBase.New(Nothing, events, Nothing)
        End Sub

        Private Async Function GetExternalSqlConfiguration() As Task(Of TordeNia.Wsus.WsusConfiguration) Implements AlroRex.Repositories.Interfaces.IWsusRepository.GetWsusConfiguration
            Dim configuration = Await GetWsusConfiguration()
            configuration.UseExternalSql = True
            Return configuration
        End Function
    End Class

    <Fact>
    Public Sub WsusOptionsOnAnExternalSqlServerWithUpdatesShownInTheConsoleLetTheSystemAccountBeChosen()
        Environment.SetEnvironmentVariable(AdminProxy.FolderSetting, Directory.CreateDirectory(Path.Combine(_dir, "Wsus")).FullName)
        Dim events As New EventAggregator()
        Dim settings = OpenSettings(events)
        Dim site = settings.GetCoreSettings()
        site.ShowUpdates = True
        settings.SaveCoreSettings(site)
        Using New InProcessConfigApi(ConfigApiServices(settings, events, New ExternalSqlWsusRepository(events)))
            Using options = DialogFactory().CreateWsusOptionsForm(New List(Of Product), False, String.Empty)
                options.Show()
                ' Shown applies what rests on the external SQL server: the credential fields are then usable.
                Assert.True(WaitFor(Function() Find(Of TextBox)(options, "txtBxSqlLogin").Enabled))
                Assert.True(Find(Of CheckBox)(options, "chkBxUseSystemAccount").Enabled)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WsusOptionsOpenWithTheSqlFieldsOffWhenTheWsusConfigurationCantBeRead()
        ' The update server can't be reached: the stand-in's folder is a file.
        Dim unreachable = Path.Combine(_dir, "Wsus")
        File.WriteAllText(unreachable, String.Empty)
        Environment.SetEnvironmentVariable(AdminProxy.FolderSetting, unreachable)
        Dim events As New EventAggregator()
        Using New InProcessConfigApi(ConfigApiServices(OpenSettings(events), events, New SdkWsusRepository(Nothing, events, Nothing)))
            Using options = DialogFactory().CreateWsusOptionsForm(New List(Of Product), False, String.Empty)
                options.Show()
                Application.DoEvents()
                Assert.False(Find(Of TextBox)(options, "txtBxSqlLogin").Enabled)
                Assert.False(Find(Of CheckBox)(options, "chkBxUseSystemAccount").Enabled)
            End Using
        End Using
    End Sub

End Class
