Imports System.Reflection
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports SelviNo

''' <summary>
''' The settings program's host (Program.vb's CreateHostBuilder: ConfigureUiServices, then the form's registrations)
''' holds the view models and views the form asks for. Mono has no PresentationFramework: there RegisterWpfViews,
''' which names the WPF views, can't run, so the host holds what is registered before it, and a view model resolves
''' unless its constructor takes a service that only RegisterWpfViews adds.
''' </summary>
<Collection("Config API port")>
Public Class SettingsFormHostTests

    Private Shared ReadOnly UnderMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    ''' <summary>The services RegisterWpfViews adds that the form's view models take.</summary>
    Private Shared ReadOnly WpfServices As String() = {"AlroRex.UI.Services.IMessageDialogService", "CalteVan.DI.ISubFormFactory"}

    Private Shared Function CreateHostBuilder() As IHostBuilder
        If Not UnderMono Then
            Return CType(Type.GetType("ObmeRen.Program, ObmeRen").GetMethod("CreateHostBuilder", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing), IHostBuilder)
        End If
        Dim recorded As Exception = Nothing
        Dim builder = Host.CreateDefaultBuilder().ConfigureServices(Sub(context, services)
                                                                        DependencyInjectionConfig.ConfigureUiServices(services)
                                                                        recorded = Record.Exception(Sub() ObmeRen.FormDependencyInjectionConfig.RegisterFormServices(services))
                                                                    End Sub)
        Return builder.ConfigureServices(Sub(context, services) If recorded IsNot Nothing Then Assert.Contains("PresentationFramework", recorded.Message))
    End Function

    <Fact>
    Public Async Function TheProgramsHostResolvesTheViewModelsTheFormAsksFor() As Task
        Dim registered As IServiceCollection = Nothing
        ' The view models read the settings through the Config API as they are built.
        Using api = New ServedConfigApi(), host = CreateHostBuilder().ConfigureServices(Sub(context, services) registered = services).Build()
            ' Main resolves the form; its constructor and SetupAlertsTab/SetupCloudTab ask the factory for these.
            Dim asked As New List(Of String) From {
                "ObmeRen.FrmSettings", "AlroRex.ICertificateValidationManager",
                "CalteVan.ViewModel.AdvancedTabViewModel", "CalteVan.ViewModel.SyncScheduleTabViewModel",
                "CalteVan.ViewModel.SmtpSettingsViewModel", "CalteVan.ViewModel.WebhookListControlViewModel",
                "CalteVan.ViewModel.SaaS.ManageConnectionViewModel", "CalteVan.ViewModel.Migration.MigrationViewModel"}
            If Not UnderMono Then
                asked.AddRange({"CalteVan.Services.IWpfBootstrapper", "CalteVan.DI.ISubFormFactory", "CalteVan.View.SaaS.CloudView",
                                "CalteVan.View.SaaS.ManageConnectionView", "CalteVan.View.Migration.MigrationView"})
            End If
            Dim types = registered.Select(Function(d) d.ServiceType).ToList()
            Assert.Empty(asked.Except(types.Select(Function(t) t.FullName)))

            For Each name In asked.Where(Function(n) n.StartsWith("CalteVan.ViewModel."))
                Dim failure = Record.Exception(Sub() host.Services.GetRequiredService(types.First(Function(t) t.FullName = name)))
                If failure Is Nothing Then Continue For
                Assert.True(UnderMono, failure.Message)
                Assert.True(WpfServices.Any(Function(s) failure.Message.StartsWith($"Unable to resolve service for type '{s}'")), failure.ToString())
            Next
        End Using
    End Function

    ''' <summary>
    ''' The form's designer reads its resources (ComponentResourceManager over ObmeRen.FrmSettings): the trees' texts.
    ''' </summary>
    <Fact>
    Public Sub TheFormsResourcesHoldTheKeysItsDesignerReads()
        Using stream = Assembly.Load("ObmeRen").GetManifestResourceStream("ObmeRen.FrmSettings.resources"),
              reader As New Resources.ResourceReader(stream)
            Dim keys = reader.Cast(Of DictionaryEntry)().Where(Function(entry) Not String.IsNullOrWhiteSpace(CStr(entry.Value))).Select(Function(entry) CStr(entry.Key))
            Assert.Empty({"trvVendors", "trvBaseInstall", "TrvIntuneApps", "TrvIntuneUpdates"}.Select(Function(tree) tree & ".AccessibleDescription").Except(keys))
        End Using
    End Sub
End Class
