' Builds forms from a dependency-injection service provider. Generic forms come straight from the
' container. The category selector is constructed directly from the caller's arguments plus a
' provider helper resolved from the container.
Imports Microsoft.Extensions.DependencyInjection
Imports AlroRex.ConfigMgr

Namespace ObmeRen
Public Class SubFormFactory
    Implements ISubFormFactory

    Private ReadOnly _serviceProvider As IServiceProvider

    Public Sub New(serviceProvider As IServiceProvider)
        _serviceProvider = serviceProvider
    End Sub

    Public Function Create(Of T As Form)() As T Implements ISubFormFactory.Create
        ' GetService returns Nothing when T is not registered, so callers can receive Nothing
        ' rather than an exception.
        Return _serviceProvider.GetService(GetType(T))
    End Function

    Public Function CreateSccmAppCategorySelector(target As String, selectedAdminCategories As List(Of String), selectedUserCategories As List(Of String)) As FrmSccmAppCategorySelector Implements ISubFormFactory.CreateSccmAppCategorySelector
        ' Unlike Create, a missing registration here throws instead of returning Nothing.
        Dim smsProvider As ConfigMgrSmsProviderHelper = _serviceProvider.GetRequiredService(Of ConfigMgrSmsProviderHelper)
        Return New FrmSccmAppCategorySelector(target, smsProvider, selectedAdminCategories, selectedUserCategories)
    End Function
End Class
End Namespace
