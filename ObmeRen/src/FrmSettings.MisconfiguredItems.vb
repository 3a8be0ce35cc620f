' Collects the settings form's configuration problems and colours the affected controls, and
' enables or hides controls according to the licensed feature flags. GetMisconfiguredItems reads
' the licence fields, checkboxes and product trees. For each failed rule it adds a
' MisconfiguredItem with a message and the SettingTab it belongs to, and it repaints that tree or
' button in the highlighting colour. AlignUIWithSubscriptionLevel awaits _featureManagerService
' and the connection services, then clears checkboxes and enables or hides the refresh buttons,
' trees and the cloud tab. Both methods read the same checkbox states, so the checkbox values
' present when validation runs decide which rules apply.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.InteropServices
Imports SoltaTo.Intune
Imports TallaLin
Imports IxnoVik
Imports PelbeFen.Enums
Imports CylaTra
Imports TordeNia
Imports CalteVan
Imports ListView = System.Windows.Forms.ListView
Imports TorriLor

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits Form

#Region "MISC"
    ''' <summary>
    ''' Builds the list of problems in a fixed order: catalog and licence, then updates, then
    ''' ConfigMgr apps, Intune tenant, Intune apps, Intune updates, and last the advanced options.
    ''' When IsSettingValidationDisabled is set, most checks pass. Returns an empty collection
    ''' before any control is repainted if Settings is Nothing.
    ''' </summary>
    Private Async Function GetMisconfiguredItems() As Task(Of MisconfiguredItemCollection)
        Dim result As New MisconfiguredItemCollection
        Dim settingValidationDisabled = IsSettingValidationDisabled
        If Settings Is Nothing Then Return result
        Dim rallaTixVendorsNode = AlroRex.Helpers.TreeviewHelper.GetRallaTixProductsNode(trvVendors)
        Dim patchMyBasePackageNode = AlroRex.Helpers.TreeviewHelper.GetRallaTixProductsNode(trvBaseInstall)
        Dim patchMyIntunePackagesNode = AlroRex.Helpers.TreeviewHelper.GetRallaTixProductsNode(TrvIntuneApps)
        Dim patchMyIntuneUpdatesNode = AlroRex.Helpers.TreeviewHelper.GetRallaTixProductsNode(TrvIntuneUpdates)
        Dim customSccmNode = AlroRex.Helpers.TreeviewHelper.GetCustomProductsNode(trvBaseInstall)
        Dim customIntuneAppsNode = AlroRex.Helpers.TreeviewHelper.GetCustomProductsNode(TrvIntuneApps)
        Dim customIntuneUpdatesNode = AlroRex.Helpers.TreeviewHelper.GetCustomProductsNode(TrvIntuneUpdates)

        'Do we have a license or do we use the trial?
        Dim useTrialCatalog As Boolean = chkBxUseTrialCatalog.Checked
        Dim isLicenseKeySpecified As Boolean = Not String.IsNullOrEmpty(txtBxLicenseKey.Text)
        ' A non-empty key counts as a catalog choice even if it is malformed. Example: validation
        ' on, empty key, trial unchecked, so validCatalogUsed is False and only the catalog
        ' warning is added.
        Dim validCatalogUsed As Boolean = If(settingValidationDisabled Or isLicenseKeySpecified, True, useTrialCatalog)
        If Not validCatalogUsed Then
            result.Add(New MisconfiguredItem(My.Resources.WarningMsg_Catalog, SettingTab.General))
        End If
        'Check if the license key is wellformed
        Dim licenseKeyWellformed As Boolean = If(Not isLicenseKeySpecified, False, Licensing.License.IsLicenseKeyWellformed(txtBxLicenseKey.Text))
        'Check license
        Dim configuredCatalogTypeCanBeUsed = If(settingValidationDisabled Or useTrialCatalog Or (isLicenseKeySpecified AndAlso licenseKeyWellformed), True, False)
        ' The format warning is only added when the catalog check passed, so one missing setting
        ' does not produce two entries. Example: key "abc" that is not well formed, trial
        ' unchecked, so validCatalogUsed is True, the catalog type check fails, and the warning is
        ' added.
        If Not configuredCatalogTypeCanBeUsed AndAlso validCatalogUsed Then
            result.Add(New MisconfiguredItem(My.Resources.WarningMsg_InvalidLicenseKeyFormat, SettingTab.General))
        End If
        ' The licence is fetched once and cached in CustomerLicense, so later calls reuse it
        ' without asking _licenseService again.
        If CustomerLicense Is Nothing Then CustomerLicense = Task.Run(Async Function() Await _licenseService.GetLicense()).GetAwaiter().GetResult
        ' Feature limits are judged later from SubscriptionLevel. A missing license is unusable unless
        ' validation is disabled.
        Dim isLicenseUsable = settingValidationDisabled OrElse (CustomerLicense IsNot Nothing AndAlso CustomerLicense.FailedReason = LicenseValidationFailureTypes.None)
        ' Adds the same resource message as the format check, so an unusable licence can add a
        ' second entry with identical text.
        If Not isLicenseUsable AndAlso validCatalogUsed Then
            result.Add(New MisconfiguredItem(My.Resources.WarningMsg_InvalidLicenseKeyFormat, SettingTab.General))
        End If
        ' The key box turns to the highlighting colour if either the format check or the licence
        ' check failed.
        txtBxLicenseKey.BackColor = If(configuredCatalogTypeCanBeUsed AndAlso isLicenseUsable, _normalColor, _highlightingColor)

        'WSUS
        Dim validWsusConfiguration = False
        ' Passes when WSUS updates are off or the licence level is Basic, Enterprise or
        ' Enterprise_Plus. Otherwise the vendor tree must be enabled and non-empty with its
        ' RallaTix node checked. If neither branch applies, validWsusConfiguration stays False and
        ' the warning below is added.
        If Not ChkBxEnableWsusUpdates.Checked OrElse (CustomerLicense IsNot Nothing AndAlso
                (CustomerLicense.SubscriptionLevel = FeatureLevel.Basic OrElse
                CustomerLicense.SubscriptionLevel = FeatureLevel.Enterprise OrElse
                CustomerLicense.SubscriptionLevel = FeatureLevel.Enterprise_Plus)) Then
            validWsusConfiguration = True
            trvVendors.BackColor = If(validWsusConfiguration, _normalColor, _highlightingColor)
            ' When a custom supported-products file exists, DarkGray replaces the normal or
            ' highlight colour. The same override is applied to every product tree below.
            If Not String.IsNullOrEmpty(CustomSupportedProducts) AndAlso File.Exists(CustomSupportedProducts) Then
                trvVendors.BackColor = Drawing.Color.DarkGray
            End If
        ElseIf trvVendors.Enabled AndAlso trvVendors.Nodes.Count >= 1 Then
            ' Here a disabled WSUS feature or disabled validation also makes the configuration
            ' valid, even though the tree's product node is unchecked.
            validWsusConfiguration = settingValidationDisabled OrElse Settings.DisableWsusFeature OrElse rallaTixVendorsNode.Checked
            trvVendors.BackColor = If(validWsusConfiguration, _normalColor, _highlightingColor)
            If Not String.IsNullOrEmpty(CustomSupportedProducts) AndAlso File.Exists(CustomSupportedProducts) Then
                trvVendors.BackColor = Drawing.Color.DarkGray
            End If
        End If
        'This cannot be extra highlighted, as you do not have a license handy
        If Not validWsusConfiguration Then result.Add(New MisconfiguredItem(My.Resources.WarningMsg_NoUpdateEnabled, SettingTab.Updates))
        'Check standalone
        Dim validSqlLoginSpecified = settingValidationDisabled OrElse (Not UseExternalSql OrElse Not Settings.ShowUpdates OrElse Settings.UseSystemAccount OrElse (Not String.IsNullOrWhiteSpace(Settings.SqlLogin)))
        Dim validSqlPasswordSpecified = settingValidationDisabled OrElse Not UseExternalSql OrElse Not Settings.ShowUpdates OrElse Settings.UseSystemAccount OrElse Not String.IsNullOrWhiteSpace(Settings.SqlPassword)
        Dim hasValidStanaloneWsusConfiguration = validSqlLoginSpecified AndAlso validSqlPasswordSpecified
        If Not hasValidStanaloneWsusConfiguration Then result.Add(New MisconfiguredItem(My.Resources.WarninMsg_StandaloneWsusMode, SettingTab.Updates))
        BtnShowWsusOptions.BackColor = If(hasValidStanaloneWsusConfiguration AndAlso validSqlLoginSpecified AndAlso validSqlPasswordSpecified, _buttonNormalColor, _highlightingColor)
        ' The CVE import button follows the WSUS publishing feature flag on every validation pass,
        ' independent of the checks above.
        BtnCveImport.Enabled = Await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowWsusPublishing)

        'Installable App
        'Is at least one Installable product selected
        If trvBaseInstall.Nodes.Count >= 1 Then
            ' Passes outright when validation is disabled, the SCCM feature is disabled or app
            ' creation is unchecked. Otherwise a checked RallaTix base node passes. If that node
            ' is absent or unchecked, the check passes only when the custom products node exists
            ' and is checked.
            Dim hasSelectedProduct = If(settingValidationDisabled OrElse Settings.DisableSccmFeature OrElse Not chkBxCreateSccmApps.Checked, True, If(patchMyBasePackageNode Is Nothing OrElse Not patchMyBasePackageNode.Checked, If(customSccmNode IsNot Nothing AndAlso customSccmNode.Checked, True, False), True))
            If Not hasSelectedProduct Then
                result.Add(New MisconfiguredItem(My.Resources.WarningMsg_InstallableApp, SettingTab.ConfigMgr_Apps))
            End If
            trvBaseInstall.BackColor = If(hasSelectedProduct, _normalColor, _highlightingColor)
            If Not String.IsNullOrEmpty(CustomSupportedProducts) AndAlso File.Exists(CustomSupportedProducts) Then
                trvBaseInstall.BackColor = Drawing.Color.DarkGray
            End If
            ' Runs only when the base-install tree has nodes, after the tree colour is set.
            CheckIfOptionsButtonsNeedHighlight()
        End If
        'Intune
        'Check Cloud connection data (only if it's needed)
        Dim hasValidTenant = If(settingValidationDisabled OrElse (Not ChkBxCreateIntuneApps.Checked AndAlso Not ChkBxCreateIntuneUpdates.Checked), True, If(tenantMgr?.SelectedTenant IsNot Nothing, If(tenantMgr.SelectedTenant.AuthenticationSettings.IsProperlyConfigured AndAlso tenantMgr.SelectedTenant.PublishingSettings.IsProperlyConfigured(), True, False), True))
        If Not hasValidTenant Then result.Add(New MisconfiguredItem(My.Resources.WarningMsg_InvalidIntuneOptions, SettingTab.Intune_Apps))

        'Intune Apps
        'Check Cloud catalog form configuration
        'Cloud catalog: Package selected in RallaTix products list or in custom product list
        If patchMyIntunePackagesNode IsNot Nothing Then
            ' Either the RallaTix node or the custom node, when it exists, satisfies the selection
            ' rule.
            Dim hasSelectedProductIntune = If(settingValidationDisabled OrElse Not ChkBxCreateIntuneApps.Checked OrElse patchMyIntunePackagesNode.Checked OrElse (customIntuneAppsNode IsNot Nothing AndAlso customIntuneAppsNode.Checked), True, False)
            If Not hasSelectedProductIntune Then
                result.Add(New MisconfiguredItem(My.Resources.WarningMsg_IntuneProducts, SettingTab.Intune_Apps))
            End If
            TrvIntuneApps.BackColor = If(hasSelectedProductIntune, _normalColor, _highlightingColor)
            If Not String.IsNullOrEmpty(CustomSupportedProducts) AndAlso File.Exists(CustomSupportedProducts) Then
                TrvIntuneApps.BackColor = Drawing.Color.DarkGray
            End If
        End If
        'Intune Updates
        'Check Cloud catalog form configuration
        'Cloud catalog: Package selected in RallaTix products list or in custom product list
        If patchMyIntuneUpdatesNode IsNot Nothing Then
            ' Uses the same rule as the apps tree, but keyed to the updates checkbox and the
            ' updates tree's own nodes.
            Dim hasSelectedUpdateIntune = If(settingValidationDisabled OrElse Not ChkBxCreateIntuneUpdates.Checked OrElse patchMyIntuneUpdatesNode.Checked OrElse (customIntuneUpdatesNode IsNot Nothing AndAlso customIntuneUpdatesNode.Checked), True, False)
            If Not hasSelectedUpdateIntune Then
                result.Add(New MisconfiguredItem(My.Resources.WarningMsg_IntuneUpdates, SettingTab.Intune_Updates))
            End If
            TrvIntuneUpdates.BackColor = If(hasSelectedUpdateIntune, _normalColor, _highlightingColor)
            If Not String.IsNullOrEmpty(CustomSupportedProducts) AndAlso File.Exists(CustomSupportedProducts) Then
                TrvIntuneUpdates.BackColor = Drawing.Color.DarkGray
            End If
        End If

        'Advanced options
        _advancedOptionsVM.GetMisconfiguredItemsAdvanced(settingValidationDisabled).ForEach(Sub(x As MisconfiguredItem) result.Add(x))
        Return result
    End Function

    ''' <summary>
    ''' Shows, enables or clears controls according to feature flags, then sets the tenant manager
    ''' mode.
    ''' </summary>
    Private Async Function AlignUIWithSubscriptionLevel() As Task
        'Cloud Catalog
        Try
            ' Every step runs inside one Try. An exception at any await skips all later steps, and
            ' the Catch swallows it silently, leaving those controls in their previous state.
            Dim cloudCatalogAvailable = Await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowCloudConnection)
            ' The refresh buttons and the cloud tab need both the cloud-connection flag and
            ' _configApiAvailable.
            If cloudCatalogAvailable AndAlso _configApiAvailable Then
                btnRefreshTreeviewsIntuneApps.Visible = True
                btnRefreshTreeviewsIntuneApps.Enabled = True
                btnRefreshTreeviewsConfigMgrApps.Visible = True
                btnRefreshTreeviewsConfigMgrApps.Enabled = True
                btnRefreshTreeviewsIntuneUpdates.Visible = True
                btnRefreshTreeviewsIntuneUpdates.Enabled = True

                ' Insert puts the tab just before the last tab page. The Contains check keeps
                ' repeated calls from adding it twice.
                If Not tabSettings.TabPages.Contains(tabCloud) Then tabSettings.TabPages.Insert(tabSettings.TabCount - 1, tabCloud)
            Else
                btnRefreshTreeviewsIntuneApps.Visible = False
                btnRefreshTreeviewsIntuneApps.Enabled = False
                btnRefreshTreeviewsConfigMgrApps.Visible = False
                btnRefreshTreeviewsConfigMgrApps.Enabled = False
                btnRefreshTreeviewsIntuneUpdates.Visible = False
                btnRefreshTreeviewsIntuneUpdates.Enabled = False

                If tabSettings.TabPages.Contains(tabCloud) Then tabSettings.TabPages.Remove(tabCloud)
            End If
            Await UpdateMigrationVisibility()
            'Standalone WSUS
            Dim enableWsus = Await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowWsusPublishing)
            Dim isWsusAvailable = Await _wsusService.IsConnected()

            ' A missing WSUS connection or feature flag clears the checkbox, so the two lines
            ' below compute False for the options button and vendor tree.
            If Not isWsusAvailable OrElse Not enableWsus Then
                ChkBxEnableWsusUpdates.Checked = False
            Else
                ChkBxEnableWsusUpdates.Enabled = enableWsus
            End If
            BtnShowWsusOptions.Enabled = enableWsus AndAlso ChkBxEnableWsusUpdates.Checked
            trvVendors.Enabled = enableWsus AndAlso ChkBxEnableWsusUpdates.Checked
            'SCCM
            Dim enableSccm = Await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowSccmPublishing)
            If Not enableSccm Then
                chkBxCreateSccmApps.Checked = False
            End If
            ' The tree also needs a live ConfigMgr connection. The options button depends only on
            ' the flag and the checkbox.
            trvBaseInstall.Enabled = enableSccm AndAlso chkBxCreateSccmApps.Checked AndAlso _configMgrService.IsConnected()
            btnShowBaseInstallOptions.Enabled = enableSccm AndAlso chkBxCreateSccmApps.Checked
            'Cloud apps
            Dim enableCloudApps = Await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntunePublishing)
            If Not enableCloudApps Then ChkBxCreateIntuneApps.Checked = False
            ' Unlike the tenant check in GetMisconfiguredItems, enabling the tree only looks at
            ' the authentication settings, not the publishing settings.
            TrvIntuneApps.Enabled = enableCloudApps AndAlso ChkBxCreateIntuneApps.Checked AndAlso tenantMgr.SelectedTenant IsNot Nothing AndAlso tenantMgr.SelectedTenant.AuthenticationSettings.IsProperlyConfigured
            ' Cloud updates
            If Not enableCloudApps Then ChkBxCreateIntuneUpdates.Checked = False
            ' Intune updates share the Intune publishing flag with Intune apps, so one flag
            ' controls both checkboxes and the tenant manager.
            TrvIntuneUpdates.Enabled = enableCloudApps AndAlso ChkBxCreateIntuneUpdates.Checked AndAlso tenantMgr.SelectedTenant IsNot Nothing AndAlso tenantMgr.SelectedTenant.AuthenticationSettings.IsProperlyConfigured
            tenantMgr.Enabled = enableCloudApps

            ' The mode is set last and depends only on the multitenancy flag. Without it the
            ' tenant manager runs in SingleTenant mode.
            Dim tenantManager As TenantManager = tenantMgr
            ' The tenant manager lists several tenants when multitenancy is licensed, otherwise one.
            tenantManager.Mode = If(Await _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntuneMultitenancy), TenantManager.WorkingMode.MultiTenant, TenantManager.WorkingMode.SingleTenant)
        Catch
            'not able to load config
        End Try
    End Function

#End Region

End Class

End Namespace
