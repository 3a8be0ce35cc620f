' Removes a tenant and applies the settings form's values. RemoveTenant asks for confirmation and
' removes the selected tenant from both Settings and the tenant manager. It then rebuilds the app
' and update trees, each under its own product-type lock, for whichever tenant the manager selects
' next. The two filter builders load the commercial catalog, mark selections from a tree and keep
' only products with a SQL include filter. ApplySettings snapshots the proxy values, copies
' view-model and UI values into Settings, saves them and then refreshes dependent services, asking
' for a restart when the proxy changed.
Imports System.Security.Principal
Imports SoltaTo
Imports AlroRex.Helper
Imports AlroRex.Repositories
Imports IxnoVik.Interfaces
Imports PelbeFen
Imports VellaRix
Imports TordeNia
Imports ObmeRen.Helper
Imports ObmeRen.ScriptSpecification
Imports ObmeRen.ups.VelverenTrustedPublishersService
Imports CalteVan
Imports CalteVan.Services

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits Form

    ''' <summary>
    ''' Removes the selected tenant from the list and settings.
    ''' </summary>
    Private Async Function RemoveTenant() As Task
        Try
            ' Any answer other than Yes returns before anything is logged or removed.
            If _messageDialogService.ShowWarning(My.Resources.WarningMsg_RemoveTenant, "Remove Tenant", Enums.MessageDialogButton.YesNo) <> Enums.MessageDialogResult.Yes Then Return

            ' Logged before removal, while SelectedTenant still refers to the tenant being
            ' removed.
            Logger.Write($"Removing Intune tenant {tenantMgr.SelectedTenant.AuthenticationSettings.FriendlyName}", Logger.Severity.Information)
            ' Must run before tenantMgr.RemoveTenant, because afterwards SelectedTenant points at
            ' a different tenant; reversing the two would remove the wrong tenant from Settings.
            Settings.IntuneTenants.Remove(tenantMgr.SelectedTenant)
            tenantMgr.RemoveTenant()

            ' The lock for this product type is held while the tree is cleared and refilled for
            ' the newly selected tenant.
            Await LockSlim(Enums.ProductType.IntuneCustomApp)
            TrvIntuneApps.Nodes.Clear()
            FillIntuneAppTreeview(tenantMgr.SelectedTenant, Nothing)
            ' Custom entries are added only when the repository is a SupportedVendorsRepository.
            If TypeOf _customProductsRepo Is SupportedVendorsRepository Then
                Await FillCustomIntuneAppTreeview(tenantMgr.SelectedTenant, Nothing)
            End If
            ReleaseSlim(Enums.ProductType.IntuneCustomApp)

            Await LockSlim(Enums.ProductType.IntuneCustomUpdate)
            TrvIntuneUpdates.Nodes.Clear()
            FillIntuneUpdateTreeview(tenantMgr.SelectedTenant, Nothing)
            If TypeOf _customProductsRepo Is SupportedVendorsRepository Then
                Await FillCustomIntuneUpdateTreeview(tenantMgr.SelectedTenant, Nothing)
            End If
            ReleaseSlim(Enums.ProductType.IntuneCustomUpdate)

            ' The checkboxes take their values from the tenant that is selected after the removal.
            ChkBxCreateIntuneApps.Checked = tenantMgr.SelectedTenant.EnableApplicationsPublishing
            ChkBxCreateIntuneUpdates.Checked = tenantMgr.SelectedTenant.EnableUpdatesPublishing
            Await EnableIntuneTreesAsync()
            ' Marks the form dirty so the removal is persisted by ApplySettings, which clears the
            ' flag again.
            HasChanged = True
        Catch ex As Exception
            DisplayExceptionMessage(ex)
        End Try
    End Function

    Private Async Function GetApplicationFiltersForSCCM(productType As Enums.ProductType, treeView As TreeView) As Task(Of List(Of ManagedApp))
        Dim apps As New List(Of ManagedApp)

        Dim catalog = Await GetCommercialCatalog(productType)
        ' The catalog's selection state is updated from the given tree before products are
        ' collected.
        SetSelectedProductInCommercialCatalog(catalog, treeView)
        For Each vendor In catalog
            For Each product In vendor.Products
                ' Products without a SqlSearchInclude value are skipped, so an empty catalog, or
                ' one with no such filters, yields an empty list.
                If Not String.IsNullOrEmpty(product.SqlSearchInclude) Then
                    apps.Add(New ManagedApp(product, vendor.Name))
                End If
            Next
        Next

        Return apps
    End Function

    Private Async Function GetApplicationFiltersForIntune(treeView As TreeView) As Task(Of List(Of ManagedApp))
        Dim apps As New List(Of ManagedApp)

        ' Unlike the SCCM variant, the product type is resolved here instead of being passed in.
        Dim productType = ResolveProductType()
        Dim catalog = Await GetCommercialCatalog(productType)
        SetSelectedWin32ProductInCommercialCatalog(catalog, treeView)
        For Each vendor In catalog
            For Each product In vendor.Products
                If Not String.IsNullOrEmpty(product.SqlSearchInclude) Then
                    apps.Add(New ManagedApp(product, vendor.Name))
                End If
            Next
        Next

        Return apps
    End Function

    Private Async Function ApplySettings() As Task
        ' scoped progress service to keep UI input blocked and inform the user
        Using progress = _progressService.BeginScope(New ProgressOptions With {
            .Title = "Saving Settings",
            .Message = My.Resources.Debug_ApplyingNewSettings,
            .IsIndeterminate = True, .BlockOwnerInput = True
        }, Nothing, Nothing)
            Logger.Write(My.Resources.Debug_ApplyingNewSettings, Logger.Severity.Debug)
            ' Track proxy changes
            Dim currentProxyMethod = Settings.ProxyMethod
            ' These values are read before the view models and the UI overwrite Settings, so the
            ' check at the end can detect a proxy change.
            Dim currentProxyUrl = Settings.ProxyUrl
            Dim currentProxyPort = Settings.ProxyPort
            Dim currentProxyLogin = Settings.ProxyLogin
            Dim currentProxyPassword = Settings.ProxyPassword

            _advancedOptionsVM.SetSettings(Settings)
            _smtpViewModel.SetSettings(Settings)
            _syncScheduleViewModel.SetSettings(Settings)
            ' Fetches settings from ui elements and defines the settings object
            Await SetSettingsFromUI()

            Try
                ' If the save throws, the outer Catch shows the error and the remaining steps
                ' still run.
                _coreSettingsService.SaveCoreSettings(Settings)
                Logger.Write(String.Format("Publisher settings saved by {0} clicking Apply.", WindowsIdentity.GetCurrent().Name), Logger.Severity.Information)
                _progressService.SetMessage(String.Format("Publisher settings saved by {0}.", WindowsIdentity.GetCurrent().Name)) ' update the user with the current username
                If _configMgrService.IsConfigured() Then
                    Try
                        ' A connection failure is logged only as a warning and shown in the
                        ' progress message. The save has already succeeded by then.
                        _configMgrService.EnsureConnection()
                    Catch ex As Exception
                        Logger.WriteException("while connecting to the SMS Provider.", ex, Logger.Severity.Warning, "https://vendor.example/ui-doc-sms-provider-permissions", False)
                        _progressService.SetMessage("Error while connecting to the SMS Provider")
                    End Try
                End If
            Catch ex As Exception
                DisplayExceptionMessage(ex)
            End Try
            ' Telemetry, the download manager and the logger limits are refreshed whether or not
            ' the save succeeded.
            Await SendTelemetry()
            PrepareDownloadManager()
            HasChanged = False
            Logger.MinimumSeverity = Settings.MinimumSeverity
            Logger.MaximumFileSize = Settings.LogMaxSize
            Logger.MaximumLogCount = Settings.LogMaxCount
            Try
                ' Any failure from the reload is swallowed, so applying still finishes.
                Await _serviceActionClient.ReloadSettings()
            Catch
            End Try
            ' Compares the snapshot with the new Settings and prompts for a service restart only
            ' on a difference.
            If HasProxyConfigurationChanged(currentProxyMethod, currentProxyUrl, currentProxyPort, currentProxyLogin, currentProxyPassword) Then
                PromptServiceRestartForProxyChange()
            End If
        End Using
    End Function

End Class
End Namespace
