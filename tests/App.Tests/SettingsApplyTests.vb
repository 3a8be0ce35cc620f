Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports AlroRex.ConfigApi.Client.Interfaces
Imports AlroRex.Events
Imports AlroRex.Repositories
Imports AlroRex.Services.Interfaces
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports SelviNo

''' <summary>
''' What the VB settings program's Apply hands to the service: the settings its controls set go
''' through the program's own Config API clients (ConfigureUiServices, as Program.vb builds its
''' host) to the service's controllers served in-process, and the service is told to reload them.
''' </summary>
<Collection("Config API port")>
Public Class SettingsApplyTests

    <Fact>
    Public Async Function ApplySavesTheFormsSettingsThroughTheProgramsClientsAndTheServiceReloadsThem() As Task
        Dim reloads As Integer = 0
        Using api = New ServedConfigApi()
            Dim events = api.Events
            Dim settingsFile = api.SettingsFile
            Using events.Subscribe(Of ReloadSettingsCommand)(Sub(c) Interlocked.Increment(reloads))
                Using ui = Host.CreateDefaultBuilder().ConfigureServices(Sub(context, s) DependencyInjectionConfig.ConfigureUiServices(s)).Build()
                    Dim coreSettingsService = ui.Services.GetRequiredService(Of ICoreSettingsService)()
                    Dim serviceActionClient = ui.Services.GetRequiredService(Of IServiceActionClient)()

                    ' Load reads the settings; the General tab's boxes and the Advanced tab's proxy write into them.
                    Dim settings = coreSettingsService.GetCoreSettings()
                    settings.DisableSelfUpdate = True
                    settings.AllowPreviewBuilds = True
                    settings.UseTrialCatalog = True
                    settings.MinimumSeverity = VellaRix.Logger.Severity.Warning
                    settings.ProxyMethod = PelbeFen.Enums.ProxyMethods.ExpliciteProxyWithAuth
                    settings.ProxyUrl = "127.0.0.1"
                    settings.ProxyPort = 3128
                    settings.ProxyLogin = "proxy-user"
                    settings.ProxyPassword = "proxy-secret"

                    ' Apply: save, then ask the service to reload.
                    coreSettingsService.SaveCoreSettings(settings)
                    Await serviceActionClient.ReloadSettings()
                    Assert.Equal(1, reloads)

                    ' What the service now reads from its file is what the form set; the password is not stored as typed.
                    Dim saved = New XmlCoreSettingsRepository(settingsFile, "test-private-key", "test-salt-value", "0123456789abcdef").GetCoreSettings()
                    Assert.True(saved.DisableSelfUpdate)
                    Assert.True(saved.AllowPreviewBuilds)
                    Assert.True(saved.UseTrialCatalog)
                    Assert.Equal(VellaRix.Logger.Severity.Warning, saved.MinimumSeverity)
                    Assert.Equal(PelbeFen.Enums.ProxyMethods.ExpliciteProxyWithAuth, saved.ProxyMethod)
                    Assert.Equal("127.0.0.1", saved.ProxyUrl)
                    Assert.Equal(3128, saved.ProxyPort)
                    Assert.Equal("proxy-user", saved.ProxyLogin)
                    Assert.Equal("proxy-secret", saved.ProxyPassword)
                    Assert.DoesNotContain("proxy-secret", File.ReadAllText(settingsFile))

                    ' The CVE import's reload (and a later Load) reads them back through the client.
                    Dim reread = coreSettingsService.ReloadCoreSettings()
                    Assert.True(reread.UseTrialCatalog)
                    Assert.Equal(3128, reread.ProxyPort)
                    Assert.Equal("proxy-secret", reread.ProxyPassword)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The Alerts tab's SMTP page, as SetupAlertsTab gets it from the host, tells FrmSettings of an edit on the host's
    ''' event aggregator (not of its loading), and Apply's SetSettings and save bring the edit to the service.
    ''' </summary>
    <Fact>
    Public Sub AnEditMadeOnlyInAHostedTabIsAnnouncedToTheFormAndApplySavesIt()
        Using api = New ServedConfigApi(),
              ui = Host.CreateDefaultBuilder().ConfigureServices(Sub(context, s) DependencyInjectionConfig.ConfigureUiServices(s)).Build()
            Dim coreSettingsService = ui.Services.GetRequiredService(Of ICoreSettingsService)()
            Dim announced As New List(Of Boolean)
            Using ui.Services.GetRequiredService(Of IEventAggregator)().Subscribe(Of SettingsChangedEvent)(Sub(e) announced.Add(e.HasChanges))
                Dim smtp = New CalteVan.ViewModel.SmtpSettingsViewModel(coreSettingsService, ui.Services.GetRequiredService(Of ISettingsConfigApiClient)(), ui.Services.GetRequiredService(Of IEventAggregator)(), Nothing)
                Dim settings = coreSettingsService.GetCoreSettings()
                Assert.Empty(announced)

                smtp.Settings.SmtpServerName = "mail.test"
                Assert.Equal({True}, announced)

                smtp.SetSettings(settings)
                coreSettingsService.SaveCoreSettings(settings)
                Assert.Equal("mail.test", New XmlCoreSettingsRepository(api.SettingsFile, "test-private-key", "test-salt-value", "0123456789abcdef").GetCoreSettings().SmtpServer)
            End Using
        End Using
    End Sub
End Class
