' Holds part of the settings form's behaviour: it shows the code-signing certificate status, lists
' available packages, edits a product's extra command-line arguments and adds an Intune tenant.
' Package-related actions first await WaitForPackagesReadyAsync. Each dialog that is confirmed
' sets HasChanged so the form knows there are unsaved edits. Adding a tenant rebuilds the Intune
' app and update trees, each inside a LockSlim/ReleaseSlim pair for its product type.
Imports AlroRex.Repositories
Imports PelbeFen
Imports VellaRix
Imports TordeNia
Imports CalteVan
Imports CalteVan.ViewModel

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits Form

    Private Async Function DisplayCertificateStatus() As Task

        Try
            ' When the WSUS feature is disabled, no certificate lookup is made and the status
            ' shows that none is needed.
            If Settings.DisableWsusFeature Then
                pctBxCertStatus.BackgroundImage = My.Resources.about_version_details
                lblCertStatus.Text = My.Resources.Info_CertNotNeeded
                Return
            End If

            Dim cert = Await _certificateClient.GetWsusCodeSigningCertificateAsync()

            If cert Is Nothing Then
                pctBxCertStatus.BackgroundImage = My.Resources.Expired_Catalog
                lblCertStatus.Text = My.Resources.Info_CertificateNoFound
            ElseIf Not cert.IsValid Then
                pctBxCertStatus.BackgroundImage = My.Resources.Expired_Catalog
                ' Shows the first validation error, or falls back to the not-found text when the
                ' invalid certificate reports no errors.
                lblCertStatus.Text = If(cert.ValidationErrors.Any(), cert.ValidationErrors.First(), My.Resources.Info_CertificateNoFound)
            ElseIf cert.IsExpiringSoon Then
                pctBxCertStatus.BackgroundImage = My.Resources.Expiring_Within_30_Days
                lblCertStatus.Text = $"{My.Resources.Info_CertIsNearExpiration} {cert.NotAfter.ToShortDateString()} ({cert.DaysUntilExpiration} days remaining)"
            Else
                pctBxCertStatus.BackgroundImage = My.Resources.Active_Catalog
                lblCertStatus.Text = $"{My.Resources.Info_CertIsOk} {cert.NotAfter.ToShortDateString()}"
            End If
        Catch ex As Exception
            ' Any failure, including the certificate lookup itself, is logged and shown as "not
            ' tested yet" instead of leaving an earlier status on screen.
            Logger.WriteException("while displaying certificate status", ex, Logger.Severity.Errors, "", False)
            pctBxCertStatus.BackgroundImage = My.Resources.Expiring_Within_30_Days
            lblCertStatus.Text = My.Resources.Info_CertNotTestedYet
        End Try

    End Function

    ''' <summary>
    ''' Async Sub, so callers cannot await it. The readiness wait sits outside the Try, so errors
    ''' raised there are not caught by this handler.
    ''' </summary>
    Private Async Sub ShowAllAvailableUpdates(Optional ByVal vendorId As String = Nothing, Optional ByVal productId As String = Nothing)
        Await WaitForPackagesReadyAsync()

        Try
            Cursor = Cursors.WaitCursor

            Dim lstSDP = Await _packageRepository.GetPackageDtos(ResolveProductType(), vendorId, productId)

            ' A product filter takes precedence over a vendor filter. For example, vendorId "v1"
            ' with no productId gives "For vendor '<Vendor of first result>'". First() throws on
            ' an empty result, and the catch then logs the error without displaying anything.
            Dim strDetails = If(String.IsNullOrEmpty(productId),
                If(String.IsNullOrEmpty(vendorId),
                    $"For all vendors",
                    $"For vendor '{lstSDP.First().Vendor}'"
                ),
                $"for product '{lstSDP.First().Product}'"
            )

            Logger.Write($"Getting package details {strDetails}", Logger.Severity.Information)

            DisplaySDPDetails(lstSDP, $"Displaying available packages {strDetails}.", Settings.LocalContentRepository)
        Catch ex As Exception
            Logger.WriteException("while getting package details", ex, Logger.Severity.Errors, "", False)
        End Try

        ' Reset after the Try so the cursor is restored even when an error was caught.
        Cursor = Cursors.Default
    End Sub

    Private Async Function ManageAdditionalArg(ByVal selectedProduct As TordeNia.Product, productType As PelbeFen.Enums.ProductType) As Task

        Await WaitForPackagesReadyAsync()

        Dim frm = _subFormFactory.CreateAdditionalCommandLineView(selectedProduct, productType).OwnedBy(Me)

        ' ShowDialog returns a nullable Boolean, and Nothing counts as cancel, leaving
        ' AdditionalArg unchanged.
        If frm.ShowDialog().GetValueOrDefault() Then
            Dim vm = DirectCast(frm.DataContext, CalteVan.ViewModel.AdditionalCommandLineViewModel)
            selectedProduct.RightClickOptions.AdditionalArg = vm.AdditionalArguments
            HasChanged = True
        End If

    End Function

    Private Async Function AddNewTenant() As Task
        Try
            Dim tenant As New TordeNia.Intune.Tenant()

            Dim frm = _subFormFactory.CreateIntuneOptionsView(Settings, tenant, CustomerLicense.SubscriptionLevel)
            If frm.ShowDialog().GetValueOrDefault() Then

                ' The UI's settings are saved to the tenant that is still selected before
                ' selection moves to the new tenant, so those edits are not lost.
                UpdateIntuneApplicationsSettingsFromUI(tenantMgr.SelectedTenant)
                Await UpdateIntuneCustomApplicationsSettingsFromUI(tenantMgr.SelectedTenant)
                UpdateIntuneUpdateSettingsFromUI(tenantMgr.SelectedTenant)
                Await UpdateIntuneCustomUpdatesSettingsFromUI(tenantMgr.SelectedTenant)
                tenantMgr.SelectTenantById(tenant.Id)
                ' The clear and refill of each tree are bracketed by the lock for that tree's
                ' product type.
                Await LockSlim(Enums.ProductType.IntuneApp)
                TrvIntuneApps.Nodes.Clear()
                FillIntuneAppTreeview(tenant, Nothing)
                ' Custom entries are added only when the custom products repository is a
                ' SupportedVendorsRepository.
                If TypeOf _customProductsRepo Is SupportedVendorsRepository Then
                    Await FillCustomIntuneAppTreeview(tenant, Nothing)
                End If
                ReleaseSlim(Enums.ProductType.IntuneApp)
                Await LockSlim(Enums.ProductType.IntuneUpdate)
                TrvIntuneUpdates.Nodes.Clear()
                FillIntuneUpdateTreeview(tenant, Nothing)
                If TypeOf _customProductsRepo Is SupportedVendorsRepository Then
                    Await FillCustomIntuneUpdateTreeview(tenant, Nothing)
                End If
                ReleaseSlim(Enums.ProductType.IntuneUpdate)
                ChkBxCreateIntuneApps.Checked = tenant.EnableApplicationsPublishing
                ChkBxCreateIntuneUpdates.Checked = tenant.EnableUpdatesPublishing
                Await EnableIntuneTreesAsync()
                HasChanged = True
            End If
        Catch ex As Exception
            DisplayExceptionMessage(ex)
        End Try
        ' Runs after confirm, cancel and caught errors alike, so the adding flag is always
        ' cleared.
        AddingNewTenant = False
    End Function

End Class
End Namespace
