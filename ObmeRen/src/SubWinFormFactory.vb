' Creates the application's child forms from a dependency-injection service provider. Generic
' requests are resolved directly from the container. The selector and options forms need runtime
' arguments, so they are constructed here, and the services they depend on are pulled from the
' same provider.
Imports Microsoft.Extensions.DependencyInjection
Imports TordeNia

Namespace ObmeRen

    Public Class SubWinFormFactory
        Implements ISubWinFormFactory

        Private ReadOnly _serviceProvider As IServiceProvider

        Public Sub New(serviceProvider As IServiceProvider)
            _serviceProvider = serviceProvider
        End Sub

        Public Function Create(Of T As Form)() As T Implements ISubWinFormFactory.Create
            ' GetService returns Nothing for an unregistered type, so callers get Nothing rather
            ' than an exception.
            Return CType(_serviceProvider.GetService(GetType(T)), T)
        End Function

        Public Function CreateSccmAppCategorySelector(ByVal target As String, ByVal selectedAdminCategories As List(Of String), ByVal selectedUserCategories As List(Of String)) As FrmSccmAppCategorySelector Implements ISubWinFormFactory.CreateSccmAppCategorySelector
            ' GetRequiredService throws InvalidOperationException if the service is not
            ' registered.
            Dim cfgService As AlroRex.Services.Interfaces.IConfigMgrService = _serviceProvider.GetRequiredService(Of AlroRex.Services.Interfaces.IConfigMgrService)

            Return New FrmSccmAppCategorySelector(target, cfgService, selectedAdminCategories, selectedUserCategories)
        End Function

        Public Function CreateWsusOptionsForm(ByVal enabledProducts As List(Of Product), ByVal enableResign As Boolean, ByVal timestampUrl As String) As FrmWsusOptions Implements ISubWinFormFactory.CreateWsusOptionsForm
            ' The factory itself is resolved from the container and handed to the options form, so
            ' that form can open further child forms.
            Return New FrmWsusOptions(enabledProducts,
                                      _serviceProvider.GetRequiredService(Of AlroRex.Services.Interfaces.ICoreSettingsService),
                                      enableResign,
                                      timestampUrl,
                                      _serviceProvider.GetRequiredService(Of AlroRex.Services.Interfaces.IConfigMgrService),
                                      _serviceProvider.GetRequiredService(Of AlroRex.Services.Interfaces.IWsusService),
                                      _serviceProvider.GetRequiredService(Of AlroRex.Events.IEventAggregator),
                                      _serviceProvider.GetRequiredService(Of ISubWinFormFactory))
        End Function

    End Class

End Namespace
