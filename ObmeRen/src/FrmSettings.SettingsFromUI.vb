' Copies the settings form's controls into the shared Settings object. SetSettingsFromUI stops
' early if RefusesSubscriberCatalogUrl rejects the license key text. Otherwise it writes the
' license, log, update-tree, install-tree, custom-product, tenant, webhook and self-update values,
' in that order. Each product collection is cleared and rebuilt from the checked or excluded nodes
' of its tree view, with SaveExcludedProductsNotInTreeview run after each visited vendor and
' SaveExcludedVendorsNotInTreeview after each tree. Most steps sit in their own Try blocks that
' log and continue, so one failing product or section does not stop the rest.
' UpdateMigrationVisibility shows or collapses the cloud view's bottom panel according to a
' feature flag.
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports Microsoft.Extensions.DependencyInjection
Imports RallaTix_DependencyInjection
Imports RallaTix_DependencyInjection.Provider
Imports AlroRex.Helpers
Imports PelbeFen.Enums
Imports VellaRix
Imports TordeNia
Imports My.Resources
Imports CalteVan.View.SaaS
Imports CalteVan.ViewModel
Imports CalteVan.Wrapper
Imports evlaDex.[Shared].Enums.ScriptRunnerEnums
Imports Enums = PelbeFen.Enums
Imports Logger = VellaRix.Logger

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits Form

    ''' <summary>
    ''' Settings is only complete once the returned task finishes, because the custom-product pass
    ''' and two tenant helpers are awaited part way through; callers must await it before using
    ''' Settings.
    ''' </summary>
    Private Async Function SetSettingsFromUI() As Task

        ' A refused key returns before any Settings property changes, so every stored value keeps
        ' its previous state.
        If RefusesSubscriberCatalogUrl() Then Return

        ' With the trial catalog box checked, the key text is not copied, so LicenseKey keeps
        ' whatever value it already had.
        If chkBxUseTrialCatalog.Checked = False Then
            Settings.LicenseKey = txtBxLicenseKey.Text
        End If

        'Keys must be available for SCCM applications
        Settings.UseTrialCatalog = chkBxUseTrialCatalog.Checked

        'Severity
        Try
            ' Parse throws if nothing is selected or the text is not a Severity name; because the
            ' log size and count share this Try, they are then skipped too.
            Settings.MinimumSeverity = DirectCast([Enum].Parse(GetType(Logger.Severity), CStr(cmbBxLogLevel.SelectedItem)), Logger.Severity)
            ' The registry MaxLogCount value, defaulting to 10, caps the count spinner before its
            ' value is read; a non-numeric registry value makes Integer.Parse throw into the Catch
            ' below.
            NupLogMaxCount.Maximum = Integer.Parse(_registryHelper.GetRegistryValueOrDefault("MaxLogCount", CStr(10), RegistryBaseKey.LocalMachine))

            'log configuration
            Settings.LogMaxSize = CInt(NupLogMaxSize.Value)
            Settings.LogMaxCount = CInt(NupLogMaxCount.Value)
        Catch ex As Exception
            ' Only logged, so the rest of the settings are still written.
            Logger.Write(Resources.Err_SetSettingsFromUI & ex.Message, Logger.Severity.Errors)
        End Try

        'Use WSUS injection
        Settings.EnableWsusUpdates = (ChkBxEnableWsusUpdates.Checked AndAlso
                                      Not Settings.DisableWsusFeature)

        ' Requires exactly one root node whose products node has at least one vendor; otherwise
        ' UpdatableApplications and its defaults keep their previous contents and the user is sent
        ' to the tab with a warning.
        If trvVendors.Nodes.Count = 1 AndAlso
        TreeviewHelper.GetRallaTixProductsNode(trvVendors).Nodes.Count > 0 Then
            'Only proceed with saving if WSUS Treeview contains at least one product. Don't save empty DB in config.xml

            Settings.UpdatableApplications.Clear()
            ' Both collections are cleared together, so the rebuilt lists carry nothing from an
            ' earlier save.
            Settings.DefaultRightClickOptionsForWsus.Clear()
            Dim currentNode = TreeviewHelper.GetRallaTixProductsNode(trvVendors)
            ' Counts qualifying products across all vendors; zero after the loop produces a
            ' warning.
            Dim monitoredProductsNotInTreeviewCount As Integer = 0

            Try
                If currentNode IsNot Nothing Then
                    ' The root's Tag must hold an AllVendors object, whose defaults go under the
                    ' fixed key AllVendors; any other Tag type makes CType throw, which is logged.
                    Settings.DefaultRightClickOptionsForWsus.Add("AllVendors", CType(currentNode.Tag, AllVendors).DefaultRightClickOptions)
                End If
            Catch ex As Exception
                Logger.WriteException("while setting Default Right-Click options for SCCM", ex, Logger.Severity.Errors, "", False)
            End Try

            With currentNode
                For Each vendorNode As TreeNode In .Nodes

                    Dim vendorCurrent = TryCast(vendorNode.Tag, Vendor)

                    With vendorCurrent
                        ' Vendor defaults are added only for a new key, so a vendor named
                        ' AllVendors cannot replace the tree-wide defaults added above.
                        If Not Settings.DefaultRightClickOptionsForWsus.ContainsKey(.Name) Then
                            Settings.DefaultRightClickOptionsForWsus.Add(.Name, .DefaultRightClickOptions)
                        End If

                        'After a refresh or restart of VELVEREN ConfigMan Settings, in case WSUS monitored products are missing (not available in this release),
                        'the Vendor node is unchecked, which would prevent settings from being saved again.
                        If (TreeviewHelper.HasCheckedChildNodes(vendorNode) = True) OrElse (vendorCurrent.GetExcludeProductCount > 0) Then
                            ' Products are visited when any child is checked or the vendor has
                            ' excluded products, so a vendor whose products are all unchecked but
                            ' excluded still has their custom configuration written.
                            For Each productNode As TreeNode In vendorNode.Nodes

                                Dim productCurrent = TryCast(productNode.Tag, Product)

                                With productCurrent
                                    'product is enrolled in WSUS
                                    'OR
                                    'product is disabled, but has custom configuration
                                    If productNode.Checked = True OrElse .RightClickOptions.ExcludedFromAutoEnroll = True Then
                                        ' Incremented before the build below, so a product that
                                        ' then fails is still counted.
                                        monitoredProductsNotInTreeviewCount += 1

                                        Try

                                            ' Each qualifying product becomes a SearchPattern
                                            ' keyed by product and vendor id, carrying its
                                            ' right-click options and rules; an exception drops
                                            ' only this product and is logged.
                                            Dim sp = New SearchPattern(.ProductId, vendorCurrent.VendorId)
                                            sp.AdditionalArg = .RightClickOptions.AdditionalArg
                                            sp.Vendor = vendorCurrent.Name
                                            sp.Product = .Name
                                            sp.ExcludedFromAutoEnroll = .RightClickOptions.ExcludedFromAutoEnroll
                                            sp.Include = .IncludeRule
                                            sp.Exclude = .ExcludeRule
                                            sp.MetaData = .RightClickOptions.MetaData
                                            ' The kill list is kept for every policy except None
                                            ' and Skip, and the skip list only for Skip, so at
                                            ' most one of them is non-empty.
                                            sp.KillProcessList = If(
                                                .RightClickOptions.BlockingProcessManagementPolicy.Policy <> BlockingProcessMgmtPolicy.None AndAlso
                                                .RightClickOptions.BlockingProcessManagementPolicy.Policy <> BlockingProcessMgmtPolicy.Skip,
                                                .KillProcessList, String.Empty)

                                            ' The customized lists are copied under every policy,
                                            ' unlike the base kill and skip lists above.
                                            sp.CustomizedKillProcessList = .RightClickOptions.CustomizedKillProcessList
                                            sp.SkipProcessList = If(.RightClickOptions.BlockingProcessManagementPolicy.Policy = BlockingProcessMgmtPolicy.Skip, .SkipProcessList, String.Empty)
                                            sp.CustomizedSkipProcessList = .RightClickOptions.CustomizedSkipProcessList
                                            ' A clone is stored rather than the object the
                                            ' product's options hold.
                                            sp.BlockingProcessManagementPolicy = .RightClickOptions.BlockingProcessManagementPolicy.Clone
                                            sp.PreCommand = .RightClickOptions.PreCommand
                                            sp.PreCommandArgument = .RightClickOptions.PreCommandArgument
                                            sp.RunPreScriptBeforeSkipOrKill = .RightClickOptions.RunPreScriptBeforeSkipOrKill
                                            sp.AbortOnPreScriptFail = .RightClickOptions.AbortOnPreScriptFail

                                            ' Recommended pre-script path, argument and skip flag
                                            ' are copied only when accepted; otherwise only the
                                            ' flag is set False and those fields keep the
                                            ' pattern's own values.
                                            If .IsRecommendedPreScriptAccepted Then
                                                sp.RecommendedPreScriptPath = .RecommendedPreScriptPath
                                                sp.RecommendedPreScriptArgument = .RecommendedPreScriptArgument
                                                sp.RecommendedPreScriptSkipOnBadExit = .RecommendedPreScriptSkipOnBadExit
                                                sp.IsRecommendedPreScriptAccepted = True
                                            Else
                                                sp.IsRecommendedPreScriptAccepted = False
                                            End If

                                            ' Required pre-script fields are copied whether or not
                                            ' the recommended script was accepted.
                                            sp.RequiredPreScriptPath = .RequiredPreScriptPath
                                            sp.RequiredPreScriptArgument = .RequiredPreScriptArgument
                                            sp.RequiredPreScriptSkipOnBadExit = .RequiredPreScriptSkipOnBadExit
                                            sp.RunAs32On64 = .RunAs32On64
                                            sp.PostCommand = .RightClickOptions.PostCommand
                                            sp.PostCommandArgument = .RightClickOptions.PostCommandArgument

                                            ' Same acceptance rule as the pre-script, but no
                                            ' skip-on-bad-exit flag is copied for the post-script.
                                            If .IsRecommendedPostScriptAccepted Then
                                                sp.RecommendedPostScriptPath = .RecommendedPostScriptPath
                                                sp.RecommendedPostScriptArgument = .RecommendedPostScriptArgument
                                                sp.IsRecommendedPostScriptAccepted = True
                                            Else
                                                sp.IsRecommendedPostScriptAccepted = False
                                            End If

                                            sp.RequiredPostScriptPath = .RequiredPostScriptPath
                                            sp.RequiredPostScriptArgument = .RequiredPostScriptArgument
                                            ' Option return codes win over the product's own:
                                            ' options [1, 2] with product [5] gives [1, 2], and
                                            ' [5] is used only when the options list is empty.
                                            If .RightClickOptions.ReturnCodes.Any() Then
                                                sp.ReturnCodes.AddRange(.RightClickOptions.ReturnCodes)
                                            ElseIf .ReturnCodes.Any() Then
                                                sp.ReturnCodes.AddRange(.ReturnCodes)
                                            End If

                                            ' The shortcut name is kept only when shortcut
                                            ' deletion is enabled; otherwise an empty string is
                                            ' stored.
                                            sp.ShortcutFileName = If(.RightClickOptions.IsDeleteShortCutEnabled, .ShortcutFileName, String.Empty)
                                            ' The pattern's list is replaced only when the option
                                            ' is on and the product has at least one action;
                                            ' otherwise it keeps whatever the new SearchPattern
                                            ' started with.
                                            If .RightClickOptions.IsDisableSelfUpdaterEnabled AndAlso .SelfUpdaterActions.Count <> 0 Then
                                                sp.SelfUpdaterActions.Clear()
                                                sp.SelfUpdaterActions.AddRange(.SelfUpdaterActions)
                                            End If

                                            ' Logging options and switch are applied only to
                                            ' products that support logging.
                                            If .SupportsLogging Then
                                                sp.ConfigureLogging(.RightClickOptions.LoggingOptions)
                                                sp.LoggingSwitch = .LoggingSwitch

                                            End If
                                            sp.TransformFile = .RightClickOptions.TransformFile

                                            sp.CabTransformFile = .RightClickOptions.CabTransformFile
                                            sp.AdditionalFiles.AddRange(.RightClickOptions.AdditionalFiles)
                                            sp.AdditionalFolders.AddRange(.RightClickOptions.AdditionalFolders)

                                            ' Added last, so a pattern that throws part way
                                            ' through is never stored half built.
                                            Settings.UpdatableApplications.Add(sp)
                                        Catch ex As Exception
                                            Logger.Write(Resources.Err_SetSettingsFromUI & ex.Message, Logger.Severity.Errors)
                                        End Try
                                    End If
                                End With
                            Next
                            ' Called once per visited vendor, with the list as filled so far.
                            SaveExcludedProductsNotInTreeview(vendorCurrent, vendorNode, Settings.UpdatableApplications)
                        End If
                    End With
                Next
            End With
            ' Called once after all vendors, with the complete update list.
            SaveExcludedVendorsNotInTreeview(currentNode, Settings.UpdatableApplications)

            ' Zero means no product in any vendor was checked or excluded; the result is still
            ' kept but a warning is logged.
            If monitoredProductsNotInTreeviewCount = 0 Then
                Logger.Write(Resources.Warning_NoEnabledProductSaved, Logger.Severity.Warning)
            End If

        Else
            Try
                ' Switching tabs shows the user the empty tree; if that fails it is logged and the
                ' warning still follows.
                tabSettings.SelectTab(tabWsus.Name)
            Catch ex As Exception
                Logger.WriteException("while selecting WSUS tab", ex, Logger.Severity.Errors, "", False)
            End Try

            Logger.Write(Resources.WarningMsg_EmptyUpdatableTreeview, Logger.Severity.Warning)
            ' The same warning is both logged and shown in a dialog.
            _messageDialogService.ShowWarning(Resources.WarningMsg_EmptyUpdatableTreeview, String.Empty, MessageDialogButton.OK)
        End If

        ' Cleared here, outside the baseNode check below, so it ends up empty when the install
        ' tree has no products node.
        Settings.InstallableApplications.Clear()


        'Install SCCM applications
        Settings.EnableSccmApplications = chkBxCreateSccmApps.Checked AndAlso Not Settings.DisableSccmFeature
        ' Cleared on every save, so vendor defaults from earlier saves do not survive.
        Settings.DefaultRightClickOptionsForSccm.Clear()

        ' Both nodes come from the install tree; either may be Nothing, and each is checked before
        ' use.
        Dim currentCustomPackagesNode = TreeviewHelper.GetCustomProductsNode(trvBaseInstall)
        Dim baseNode = TreeviewHelper.GetRallaTixProductsNode(trvBaseInstall)

        'Default SCCM settings
        Try
            If baseNode IsNot Nothing Then
                Settings.DefaultRightClickOptionsForSccm.Add("AllVendors", CType(baseNode.Tag, AllVendors).DefaultRightClickOptions)
            End If
        Catch ex As Exception
            Logger.WriteException("while setting Default Right-Click options for SCCM", ex, Logger.Severity.Errors, "", False)
        End Try

        ' Runs only with the AllowCustomProducts flag on and at least one custom vendor; otherwise
        ' CustomInstallableApplications and its defaults keep their previous contents, since both
        ' are cleared only inside this block.
        If Await _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowCustomProducts) AndAlso
            currentCustomPackagesNode IsNot Nothing AndAlso currentCustomPackagesNode.Nodes.Count > 0 Then 'At least one vendor that has selected packages

            'Default custom SCCM settings
            Try
                Settings.DefaultRightClickOptionsForCustomSccm.Clear()
                ' The custom root's Tag must be AllCustomVendors; another type throws and is
                ' logged.
                Settings.DefaultRightClickOptionsForCustomSccm.Add("AllVendors", CType(currentCustomPackagesNode.Tag, AllCustomVendors).DefaultRightClickOptions)
            Catch ex As Exception
                Logger.WriteException("while setting Default Right-Click options for custom SCCM applications", ex, Logger.Severity.Errors, "", False)
            End Try

            'Add products to list
            Settings.CustomInstallableApplications.Clear()

            With currentCustomPackagesNode
                For Each vendorNode As TreeNode In .Nodes

                    Dim vendorCurrent = TryCast(vendorNode.Tag, Vendor)

                    With vendorCurrent
                        If Not Settings.DefaultRightClickOptionsForCustomSccm.ContainsKey(.Name) Then
                            Settings.DefaultRightClickOptionsForCustomSccm.Add(.Name, .DefaultRightClickOptions)
                        End If

                        If (TreeviewHelper.HasCheckedChildNodes(vendorNode) = True) OrElse (vendorCurrent.GetExcludeProductCount > 0) Then
                            For Each productNode As TreeNode In vendorNode.Nodes

                                Dim productCurrent = TryCast(productNode.Tag, Product)

                                With productCurrent
                                    ' Same selection rule as the update tree, but each product
                                    ' becomes an install entry built by GetSccmProduct.
                                    If productNode.Checked OrElse .RightClickOptions.ExcludedFromAutoEnroll Then
                                        Try
                                            ' A failure drops only this product and is logged.
                                            Settings.CustomInstallableApplications.Add(GetSccmProduct(vendorCurrent, productCurrent))
                                        Catch ex As Exception
                                            Logger.Write(Resources.Err_SetSettingsFromUI & ex.Message, Logger.Severity.Errors)

                                        End Try
                                    End If
                                End With
                            Next
                            SaveExcludedProductsNotInTreeview(vendorCurrent, vendorNode, Settings.CustomInstallableApplications)
                        End If
                    End With
                Next
            End With
            SaveExcludedVendorsNotInTreeview(currentCustomPackagesNode, Settings.CustomInstallableApplications)
        End If

        ' Mirrors the custom pass for the standard install tree, filling InstallableApplications.
        If baseNode IsNot Nothing Then

            With baseNode
                For Each vendorNode As TreeNode In .Nodes

                    Dim vendorCurrent = TryCast(vendorNode.Tag, Vendor)

                    With vendorCurrent
                        ' ContainsKey keeps the AllVendors entry added above from being
                        ' overwritten by a vendor of that name.
                        If Not Settings.DefaultRightClickOptionsForSccm.ContainsKey(.Name) Then
                            Settings.DefaultRightClickOptionsForSccm.Add(.Name, .DefaultRightClickOptions)
                        End If

                        If (TreeviewHelper.HasCheckedChildNodes(vendorNode) = True) OrElse (vendorCurrent.GetExcludeProductCount > 0) Then
                            For Each productNode As TreeNode In vendorNode.Nodes

                                Dim productCurrent = TryCast(productNode.Tag, Product)

                                With productCurrent
                                    If productNode.Checked OrElse .RightClickOptions.ExcludedFromAutoEnroll Then
                                        Try
                                            Settings.InstallableApplications.Add(GetSccmProduct(vendorCurrent, productCurrent))
                                        Catch ex As Exception
                                            Logger.Write(Resources.Err_SetSettingsFromUI & ex.Message, Logger.Severity.Errors)
                                        End Try
                                    End If
                                End With
                            Next
                            SaveExcludedProductsNotInTreeview(vendorCurrent, vendorNode, Settings.InstallableApplications)
                        End If
                    End With
                Next
            End With
            SaveExcludedVendorsNotInTreeview(baseNode, Settings.InstallableApplications)
        End If

        'Save Intune Settings into config.xml
        UpdateIntuneApplicationsSettingsFromUI(tenantMgr.SelectedTenant)
        ' All four helpers use the tenant selected in tenantMgr; the two custom ones are awaited,
        ' so each step finishes before the next begins.
        Await UpdateIntuneCustomApplicationsSettingsFromUI(tenantMgr.SelectedTenant)
        UpdateIntuneUpdateSettingsFromUI(tenantMgr.SelectedTenant)
        Await UpdateIntuneCustomUpdatesSettingsFromUI(tenantMgr.SelectedTenant)

        Try
            ' Cleared before the cast, so a failing cast leaves the list empty rather than stale.
            Settings.NotificationWebhooks.Clear()

            ' The DataContext must be a WebhookListControlViewModel; its enabled flag and each
            ' wrapper's Model are copied.
            Dim viewModel = DirectCast(WebhookListControl2.DataContext, WebhookListControlViewModel)
            Settings.WebhookNotifications = viewModel.WebhooksEnabled
            For Each webhook As NotificationWebhookWrapper In viewModel.Webhooks
                Settings.NotificationWebhooks.Add(webhook.Model)
            Next
        Catch ex As Exception
            Logger.Write(Resources.Err_SetSettingsFromUI & ex.Message, Logger.Severity.Errors)
        End Try

        UpdateMigrationEnabled()

        Try
            ' Self-update flags are written last.
            Settings.DisableSelfUpdate = chkBxDisableUpdate.Checked
            Settings.AllowPreviewBuilds = chkBxInstallPreviewBuilds.Checked
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Prevent setting "old" style activation url for the subscribers' catalog: the user is told, and True is returned.
    ''' </summary>
    Private Function RefusesSubscriberCatalogUrl() As Boolean
        ' The text is lower-cased so the match ignores case; any key containing this path is
        ' refused.
        If Not txtBxLicenseKey.Text.ToLower.Contains("catalog-provider.example/scupcatalog/subscribers") Then Return False
        ' The error dialog is shown here, so the caller only has to stop when True is returned.
        _messageDialogService.ShowError(Resources.Info_CatalogNotEnableForPublishingService, "Save Not Successful", MessageDialogButton.OK)
        Return True
    End Function

    ''' <summary>
    ''' Reads the AllowMigration flag and shows or collapses the bottom view; the host's Child must
    ''' be a CloudView for the cast to succeed.
    ''' </summary>
    Private Async Function UpdateMigrationVisibility() As Task
        If Await _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowMigration) Then
            CType(cloudElementHost.Child, CloudView).BottomView.Visibility = System.Windows.Visibility.Visible
        Else
            CType(cloudElementHost.Child, CloudView).BottomView.Visibility = System.Windows.Visibility.Collapsed
        End If
    End Function

End Class
End Namespace
