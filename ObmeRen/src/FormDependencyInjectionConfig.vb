Imports Microsoft.Extensions.DependencyInjection
Imports CalteVan.DI

Namespace ObmeRen
''' <summary>
''' Configures dependency injection for the settings application.
''' </summary>
Public Module FormDependencyInjectionConfig
    ''' <summary>
    ''' Registers the settings form, the WinForms dialog factory and the dialogs it is asked for, and the WPF view models
    ''' and views in the dependency injection container.
    ''' </summary>
    Public Sub RegisterFormServices(services As IServiceCollection)
        ' Transient, so every resolve builds a new form and a form closed earlier is never reused.
        services.AddTransient(Of FrmSettings)()
        services.AddSingleton(Of ISubWinFormFactory, SubWinFormFactory)()
        services.AddTransient(Of FrmSccmAppManager)()
        services.AddTransient(Of FrmConsoleFolderBrowser)()
        services.AddTransient(Of FrmSccmConnectionOptions)()
        services.RegisterWpfViewModels()
        services.RegisterWpfViews()
    End Sub
End Module
End Namespace
