' Handles the settings form's OK, Apply and hide-unselected controls. OK and Apply both validate
' first, let the user abandon the save from a warning dialog, and copy the edited values into
' Settings. OK then saves and reloads only when something changed, prompts for a restart if the
' proxy changed, sends telemetry and exits the application. Apply refreshes either the full
' license and catalog state or just the tree views. Each button handler shows the wait cursor
' while it runs and reports exceptions through the dialog service and the logger.
Imports System.Security.Cryptography
Imports System.ServiceProcess

Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports AlroRex.Events
Imports PelbeFen
Imports VellaRix
Imports TordeNia
Imports ObmeRen.Classes
Imports CalteVan

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits System.Windows.Forms.Form

    Private Async Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Cursor = Cursors.WaitCursor
        Try
            Dim misconfiguredItemCollection As MisconfiguredItemCollection = Await GetMisconfiguredItems()
            ' Count is used as a Boolean here, so any non-zero count shows the warning. Any answer
            ' other than Ok leaves through Exit Try, which skips the save and only resets the
            ' cursor.
            If misconfiguredItemCollection.Count Then
                If AlroRex.Helpers.UIHelper.DisplayWarningMessage(misconfiguredItemCollection, _messageDialogService, "Some settings need your attention:") <> Enums.MessageDialogResult.Ok Then
                    Exit Try
                End If

            End If

            ' The proxy values are captured before the view models and UI overwrite Settings, so
            ' HasProxyConfigurationChanged can compare the old values with the new ones
            ' afterwards.
            Dim oProxyMethod As Enums.ProxyMethods = Settings.ProxyMethod
            Dim oProxyUrl As String = Settings.ProxyUrl
            Dim oProxyPort As Integer = Settings.ProxyPort
            Dim oProxyUsername As String = Settings.ProxyLogin
            Dim oProxyPassword As String = Settings.ProxyPassword
            _advancedOptionsVM.SetSettings(Settings)
            _smtpViewModel.SetSettings(Settings)
            _syncScheduleViewModel.SetSettings(Settings)
            Await SetSettingsFromUI()
            ' A failed save is shown and logged, but the flow still continues. Logging severity is
            ' updated, the service reload is attempted, the proxy check and telemetry run, and the
            ' application exits.
            If HasChanged Then
                Try
                    _coreSettingsService.SaveCoreSettings(Settings)
                    Logger.Write($"Publisher settings saved by {Security.Principal.WindowsIdentity.GetCurrent().Name} clicking Apply.", Logger.Severity.Information)
                Catch ex As Exception
                    DisplayExceptionMessage(ex)
                    Logger.WriteException($"while saving settings. {Security.Principal.WindowsIdentity.GetCurrent().Name} clicked Apply.", ex, Logger.Severity.Errors, "", False)
                End Try

                Logger.MinimumSeverity = Settings.MinimumSeverity
                ' Any failure from ReloadSettings is discarded, so it never prevents the form from
                ' closing.
                Try
                    Await _serviceActionClient.ReloadSettings()
                Catch
                End Try

            End If

            If HasProxyConfigurationChanged(oProxyMethod, oProxyUrl, oProxyPort, oProxyUsername, oProxyPassword) Then
                PromptServiceRestartForProxyChange()
            End If

            Await SendTelemetry()
            Cursor = Cursors.Default
            Application.Exit(New System.ComponentModel.CancelEventArgs(False))
        Catch ex As Exception
            Cursor = Cursors.Default
            _messageDialogService.ShowError(My.Resources.Err_FailedToSaveSettings & ex.Message, "Error", Enums.MessageDialogButton.Ok)
            Logger.Write(My.Resources.Err_FailedToSaveSettings & ex.Message, Logger.Severity.Errors)
        End Try

        Cursor = Cursors.Default
    End Sub

    Private Async Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        Cursor = Cursors.WaitCursor

        Try
            Dim misconfiguredItemCollection As MisconfiguredItemCollection = Await GetMisconfiguredItems()
            If misconfiguredItemCollection.Count Then
                ' Unlike OK, declining here refreshes the tree views before abandoning the apply.
                If AlroRex.Helpers.UIHelper.DisplayWarningMessage(misconfiguredItemCollection, _messageDialogService, "Some settings need your attention:") <> Enums.MessageDialogResult.Ok Then
                    Await RefreshTreeViewsAsync()
                    Exit Try
                End If

            End If

            ' The license key and trial flag are read before ApplySettings replaces them. They are
            ' the inputs used to decide whether the catalog identity changed.
            Dim licenseKey As String = Settings.LicenseKey
            Dim useTrialCatalog As Boolean = Settings.UseTrialCatalog
            Await ApplySettings()
            ' For example, switching the trial catalog on triggers the full license and catalog
            ' rebuild. Leaving both values unchanged only refreshes the tree views.
            If HasCatalogIdentityChanged(licenseKey, useTrialCatalog) Then
                Await RefreshLicenseAndCatalogAsync()
            Else
                Await RefreshTreeViewsAsync()
            End If

        Catch ex As Exception
            Cursor = Cursors.Default
            _messageDialogService.ShowError(My.Resources.Err_FailedToSaveSettings & ex.Message, "Error", Enums.MessageDialogButton.Ok)
            Logger.Write(My.Resources.Err_FailedToSaveSettings & ex.Message, Logger.Severity.Errors)
        End Try

        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' The license is refreshed first because the setup steps below use it; the cloud view is built before the
    ''' licence gates, which act on it. Products are set up only after packages are ready.
    ''' </summary>
    Private Async Function RefreshLicenseAndCatalogAsync() As Task
        ' A fresh license is fetched unconditionally, replacing CustomerLicense before any tab
        ' setup reads it.
        CustomerLicense = Await _licenseService.ForceRefreshLicense()
        SetupAlertsTab()
        SetupCloudTab()
        Await SetupLicense()
        Await WaitForPackagesReadyAsync()
        Await SetupSupportedProducts()
    End Function

    ''' <summary>
    ''' All three hide-unselected handlers pass their own checkbox, tree view, product type, copy
    ''' button and tooltip to the shared HideShowUnSelected.
    ''' </summary>
    Private Async Sub CfgMgr_HideUnSelected_CheckedChanged(sender As Object, e As EventArgs) Handles CfgMgr_HideUnSelected.CheckedChanged
        Await HideShowUnSelected(CfgMgr_HideUnSelected, trvBaseInstall, Enums.ProductType.ConfigMgrApp, btnCopyUpdatableProductsToSccm, My.Resources.ToolTipCopyUpdatableProducts)
    End Sub

    Private Async Sub Intune_HideUnSelected_CheckedChanged(sender As Object, e As EventArgs) Handles Intune_HideUnSelected.CheckedChanged
        Await HideShowUnSelected(Intune_HideUnSelected, TrvIntuneApps, Enums.ProductType.IntuneApp, BtnCopyUpdatableProductsToIntuneApps, My.Resources.ToolTipCopyUpdatableProducts)
    End Sub

    ''' <summary>
    ''' The Intune updates tree pairs with the button and tooltip for copying Intune app products,
    ''' not the updatable-products ones used by the other two handlers.
    ''' </summary>
    Private Async Sub IntuneUpdates_HideUnSelected_CheckedChanged(sender As Object, e As EventArgs) Handles IntuneUpdates_HideUnSelected.CheckedChanged
        Await HideShowUnSelected(IntuneUpdates_HideUnSelected, TrvIntuneUpdates, Enums.ProductType.IntuneUpdate, BtnCopyIntuneAppProductsToIntuneUpdates, My.Resources.ToolTipCopyIntuneAppProducts)
    End Sub
End Class
End Namespace
