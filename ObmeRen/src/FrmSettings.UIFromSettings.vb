' Loads the settings form from stored settings and from service calls. SetUIFromSettings copies
' setting values into the form's controls and tabs, loads the tenant list and selects the first
' tenant; most groups of steps sit in their own Try, so a failure is logged and the later groups
' still run. RefreshTreeViewsAsync fills the product tree views and stores the selected tenant's
' product selections in _productSelections, which both Intune trees and the custom product display
' then read. GetCommercialCatalog returns vendors parsed from a custom supported-products file
' when one exists, otherwise from the package repository.
Imports My.Resources
Imports AlroRex.Factories
Imports AlroRex.Utilities
Imports PelbeFen.Enums
Imports VellaRix
Imports TordeNia

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits Form

    Private Async Function RefreshTreeViewsAsync() As Task
        Using ProgressScope = _progressService.BeginScope(Nothing, Nothing, Nothing)
            _progressService.SetMessage("Refreshing product tree views...")
            Await FillNonIntuneTreeviews()


            ' Will fill both Intune treeviews using same product selections.
            Dim CurrentConnection As PublisherConnection = Await _cloudConnectionApiClient.GetConnectionAsync()


            ' The entry for the selected tenant is written before the reads below use it.
            ' Selections are fetched only when the connection is up and the tenant's
            ' authentication is configured; otherwise the entry is Nothing, and the Intune fills
            ' and DisplayCustomProducts receive Nothing.
            _productSelections(tenantMgr.SelectedTenant.Id) = If(CurrentConnection.Connected AndAlso tenantMgr.SelectedTenant.AuthenticationSettings.IsProperlyConfigured(),
                                                         Await _productSelectionsClient.GetProductSelectionsAsync(tenantMgr.SelectedTenant.Id),
                                                         Nothing) 'We don't need the wholistic product selection object here.

            ' Each Intune tree fill is bracketed by LockSlim and ReleaseSlim for its own product
            ' type.
            Await LockSlim(ProductType.IntuneApp)
            FillIntuneAppTreeview(tenantMgr.SelectedTenant, _productSelections.Item(tenantMgr.SelectedTenant.Id))
            ReleaseSlim(ProductType.IntuneApp)

            Await LockSlim(ProductType.IntuneUpdate)
            FillIntuneUpdateTreeview(tenantMgr.SelectedTenant, _productSelections.Item(tenantMgr.SelectedTenant.Id))
            ReleaseSlim(ProductType.IntuneUpdate)
            ResetShowHideCheckBoxes()

            Await DisplayCustomProducts(CurrentConnection, _productSelections.Item(tenantMgr.SelectedTenant.Id))
        End Using

        ' Runs after the Using block, so the progress scope has already ended.
        Await GetMisconfiguredItems()
    End Function

    ''' <summary>
    ''' Any exception is logged and an empty list is returned, so callers see a failure the same way
    ''' as a catalog with no products.
    ''' </summary>
    Private Async Function GetCommercialCatalog(productTye As ProductType) As Task(Of List(Of Vendor))

        Dim downloadedProducts = New List(Of Vendor)()

        Try
            Dim vendorFactory As New VelverenVendorFactory()

            ' The custom file is used only when its path is set and the file exists; otherwise the
            ' method waits for packages and queries the repository.
            If Not String.IsNullOrEmpty(CustomSupportedProducts) AndAlso IO.File.Exists(CustomSupportedProducts) Then
                Dim json = Await CylaTra.FileSystem.ReadAllTextAsync(CustomSupportedProducts)

                ' Worked cases: IntuneUpdate gives Install with optWithUpdates True, IntuneApp
                ' gives Install with False, and any other type gives Update with False.
                Dim userSelection = If(productTye = ProductType.IntuneApp OrElse productTye = ProductType.IntuneUpdate,
                       Product.Capabilities.Install, Product.Capabilities.Update)

                Dim optWithUpdates = productTye = ProductType.IntuneUpdate

                downloadedProducts = SupportedProductHandler.GetSupportedProducts(vendorFactory, json, userSelection, optWithUpdates)
            Else
                Await WaitForPackagesReadyAsync()
                downloadedProducts = Await _packageRepository.GetSupportedProducts(productTye)
            End If
        Catch ex As Exception
            Logger.Write($"{Err_DownloadSupportedProducts}{ex.Message}", Logger.Severity.Errors)
        End Try

        Return downloadedProducts
    End Function
    Private Async Function SetUIFromSettings() As Task
        Using ProgressScope = _progressService.BeginScope(Nothing, Nothing, Nothing)
            _progressService.SetMessage("Setting up UI from settings...")
            Try
                chkBxUseTrialCatalog.Checked = Settings.UseTrialCatalog
                txtBxLicenseKey.Enabled = Not Settings.UseTrialCatalog

                ' The box shows the trial text when trial is checked or when the stored key
                ' already equals that text, compared case-insensitively; otherwise it shows the
                ' stored key.
                txtBxLicenseKey.Text = If(chkBxUseTrialCatalog.Checked, $"Limited Trial Mode Activated", If(String.Compare(Settings.LicenseKey, "Limited Trial Mode Activated", True) = 0, "Limited Trial Mode Activated", Settings.LicenseKey))

            Catch ex As Exception
                Logger.Write(Err_SetUiFromSettings & ex.Message, Logger.Severity.Errors)
            End Try

            ChangeManageCertButtonsVisibility(Not Settings.DisableWsusFeature)

            If Settings.DisableSccmFeature Then
                HideTab(TabSccm)
            Else
                ' Passes 1 when WSUS is disabled and 2 otherwise.
                ShowTab(TabSccm, If(Settings.DisableWsusFeature, 1, 2))
            End If

            If Settings.DisableWsusFeature Then
                HideTab(tabWsus)
            Else
                ShowTab(tabWsus, 1)
            End If

            ' The saved WSUS setting is applied only when WSUS is connected; otherwise the box is
            ' forced off.
            If Not Await _wsusService.IsConnected() Then
                ChkBxEnableWsusUpdates.Checked = False
            Else
                ChkBxEnableWsusUpdates.Checked = Settings.EnableWsusUpdates
            End If

            chkBxCreateSccmApps.Checked = Settings.EnableSccmApplications

            ' Reads the checkbox set just above, so the vendor tree is enabled only when the
            ' feature flag is on and WSUS updates are checked.
            trvVendors.Enabled = If(Await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowWsusPublishing), ChkBxEnableWsusUpdates.Checked, False)

            Try
                cmbBxLogLevel.SelectedItem = Settings.MinimumSeverity.ToString()

                ' The maximum comes from the registry, defaulting to "10", and is set before the
                ' values are assigned. If parsing fails or a value lies outside its control's
                ' range, the catch logs and the remaining steps in this block are skipped.
                NupLogMaxCount.Maximum = Int32.Parse(_registryHelper.GetRegistryValueOrDefault("MaxLogCount", CStr(10), RegistryBaseKey.LocalMachine))
                NupLogMaxSize.Value = Settings.LogMaxSize
                NupLogMaxCount.Value = Settings.LogMaxCount
            Catch ex As Exception
                Logger.Write(Err_SetUiFromSettings & ex.Message, Logger.Severity.Errors)
            End Try

            Try
                ' Clearing first keeps repeated calls from adding tenants twice.
                tenantMgr.ClearTenants()
                For Each tenant In Settings.IntuneTenants
                    tenantMgr.AddTenant(tenant)
                Next

                ' An empty tenant list throws here, so the catch logs and the Intune checkboxes
                ' are left unchanged.
                tenantMgr.SelectTenant(Settings.IntuneTenants(0))


                ChkBxCreateIntuneApps.Checked = tenantMgr.SelectedTenant.EnableApplicationsPublishing
                ChkBxCreateIntuneUpdates.Checked = tenantMgr.SelectedTenant.EnableUpdatesPublishing
            Catch ex As Exception
                Logger.Write(Err_SetUiFromSettings & ex.Message, Logger.Severity.Errors)
            End Try

            Try
                chkBxDisableUpdate.Checked = Settings.DisableSelfUpdate
                chkBxInstallPreviewBuilds.Checked = Settings.AllowPreviewBuilds
            Catch ex As Exception
                Logger.Write(Err_SetUiFromSettings & ex.Message, Logger.Severity.Errors)
            End Try
        End Using
    End Function

End Class
End Namespace
