Imports Microsoft.Extensions.DependencyInjection
Imports CalteVan.DI

Namespace ObmeRen
''' <summary>
''' Configures dependency injection for the settings application.
''' </summary>
Public Module FormDependencyInjectionConfig
    ''' <summary>
    ''' Registers the settings form and the WPF views in the dependency injection container.
    ''' </summary>
    Public Sub RegisterFormServices(services As IServiceCollection)
        ' Transient, so every resolve builds a new settings form and a form closed earlier is
        ' never reused.
        services.AddTransient(Of FrmSettings)()
        services.RegisterWpfViews()
    End Sub
End Module
End Namespace
