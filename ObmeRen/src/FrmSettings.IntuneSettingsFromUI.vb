' Copies the custom-product choices from two tree views on the settings form, one for Intune
' applications and one for Intune updates, into a Tenant. Each async method runs only when no
' tenant is being auto-selected and the custom-products feature flag is on. It then finds the
' custom-products root node, clears the tenant's custom list and its default right-click options,
' and rebuilds them. The rebuild adds one options entry for "AllVendors", one per vendor name, and
' one SearchPattern per product that is checked or excluded from auto-enroll. The two methods
' share the same copy logic, so a change to one usually belongs in the other.
Imports evlaDex.Shared
Imports evlaDex.Shared.Enums
Imports VellaRix
Imports TordeNia
Imports TordeNia.Intune
Imports CalteVan
Imports AlroRex.Helpers
Imports AlroRex.Services
Imports PelbeFen
Imports TordeNia.Services

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits Form


#Region "Custom Intune App Settings"


    ''' <summary>
    ''' Rebuilds tenant.EnabledCustomApplications and
    ''' tenant.DefaultRightClickOptionsForCustomIntuneApps from TrvIntuneApps. Every early exit
    ''' happens before the clears, so on those paths the tenant keeps whatever it held before the
    ''' call.
    ''' </summary>
    Private Async Function UpdateIntuneCustomApplicationsSettingsFromUI(tenant As Tenant) As Task

        ' While AutoSelectingTenant is set, nothing at all is written to the tenant.
        If Not AutoSelectingTenant Then
            If Await _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowCustomProducts) Then
                Dim cn As TreeNode = TreeviewHelper.GetCustomProductsNode(TrvIntuneApps)
                ' This exits before EnableApplicationsPublishing is set and before the clears. So
                ' an empty or missing custom node leaves the old custom apps and the old
                ' publishing flag in place.
                If IsNothing(cn) OrElse cn.Nodes.Count = 0 Then
                    Logger.Write("There is no custom products defined in the Intune Applications tab.", Logger.Severity.Information)
                    Exit Function
                End If
                tenant.EnableApplicationsPublishing = ChkBxCreateIntuneApps.Checked

                ' Clearing both collections makes this a full replacement. Any entry not added
                ' again below, or by the two SaveExcluded helpers, is dropped.
                tenant.EnabledCustomApplications.Clear()
                tenant.DefaultRightClickOptionsForCustomIntuneApps.Clear()

                '' Add default right-click options for All Vendors
                Dim avNode = DirectCast(cn.Tag, AllVendors)
                ' The dictionary was just cleared, so ContainsKey("AllVendors") is false here. The
                ' entry is added whenever the root node's Tag holds an AllVendors object. A
                ' failure is logged and the vendor loop still runs.
                Try
                    If Not tenant.DefaultRightClickOptionsForCustomIntuneApps.ContainsKey("AllVendors") And Not IsNothing(avNode) Then
                        Call tenant.DefaultRightClickOptionsForCustomIntuneApps.Add("AllVendors", avNode.DefaultRightClickOptions)
                    End If
                Catch ex As Exception
                    Logger.WriteException("while setting default right-click options for custom Intune Apps", ex, Logger.Severity.Errors)
                End Try

                ' Each child of the custom node must carry a Vendor in its Tag, because v is used
                ' below without a null check.
                For Each vn As TreeNode In cn.Nodes
                    Dim v As Vendor = TryCast(vn.Tag, Vendor)

                    ' Vendor defaults are stored before the skip test, so a vendor with nothing
                    ' selected still keeps its default right-click options. Vendor names share
                    ' keys with "AllVendors", and the first entry for a key is kept.
                    If Not tenant.DefaultRightClickOptionsForCustomIntuneApps.ContainsKey(v.Name) Then
                        Call tenant.DefaultRightClickOptionsForCustomIntuneApps.Add(v.Name, v.DefaultRightClickOptions)
                    End If
                    ' A vendor is skipped only when it has no checked product nodes and no
                    ' excluded products. For example, 0 checked nodes but GetExcludeProductCount =
                    ' 2 still enters the loop, so the excluded products are captured. A skipped
                    ' vendor also bypasses SaveExcludedProductsNotInTreeview.
                    If Not TreeviewHelper.HasCheckedChildNodes(vn) AndAlso v.GetExcludeProductCount <= 0 Then
                        Continue For
                    End If
                    For Each pn As TreeNode In vn.Nodes
                        Dim p As Product = TryCast(pn.Tag, Product)
                        ' A product is saved if it is checked or if it is excluded from
                        ' auto-enroll. An unchecked, excluded product is still written, carrying
                        ' ExcludedFromAutoEnroll = True, so the exclusion survives the rebuild.
                        If Not pn.Checked AndAlso Not p.RightClickOptions.ExcludedFromAutoEnroll Then
                            Continue For
                        End If

                        ' Each product has its own Try. The pattern is added only as the last
                        ' step, so a product that throws partway is logged and left out, and the
                        ' other products are still processed.
                        Try
                            Dim sp As New SearchPattern(p.ProductId, v.VendorId) With {
                                .AdditionalArg = p.RightClickOptions.AdditionalArg,
                                .Vendor = v.Name,
                                .Product = p.Name,
                                .CustomName = p.RightClickOptions.CustomName,
                                .ExcludedFromAutoEnroll = p.RightClickOptions.ExcludedFromAutoEnroll,
                                .Include = p.IncludeRule
                            }
                            ' The collection is cleared first, so the pattern holds exactly the
                            ' product's display info, whatever the constructor placed there.
                            sp.DisplayInfoCollection.Clear()
                            sp.DisplayInfoCollection.AddRange(p.DisplayInfoCollection)
                            sp.SilentUninstallArg = p.SilentUninstallArgument
                            sp.UninstallUseMainFile = p.UninstallUseMainFile
                            sp.UseUninstallString = p.UseUninstallString
                            sp.SqlSearchInclude = p.SqlSearchInclude
                            sp.SqlSearchTarget = p.SqlSearchTarget
                            sp.SqlSearchVersionInclude = p.SqlSearchVersionInclude
                            sp.Exclude = p.ExcludeRule
                            sp.RunAs32On64 = p.RunAs32On64
                            sp.SqlSearchExclude = p.SqlSearchExclude
                            ' With policy Skip or None, the kill list is saved empty; with any
                            ' other policy, the product's kill list is used.
                            sp.KillProcessList = If(p.RightClickOptions.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip OrElse p.RightClickOptions.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.None, String.Empty, p.KillProcessList)
                            sp.CustomizedKillProcessList = p.RightClickOptions.CustomizedKillProcessList
                            ' Together with the line above, at most one list is filled. Skip keeps
                            ' only the skip list, None leaves both empty, and any other policy
                            ' keeps only the kill list.
                            sp.SkipProcessList = If(p.RightClickOptions.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip, p.SkipProcessList, String.Empty)
                            sp.CustomizedSkipProcessList = p.RightClickOptions.CustomizedSkipProcessList
                            sp.BlockingProcessManagementPolicy = p.RightClickOptions.BlockingProcessManagementPolicy.Clone
                            sp.PreCommand = p.RightClickOptions.PreCommand
                            sp.PreCommandArgument = p.RightClickOptions.PreCommandArgument
                            sp.PreCommandUninstall = p.RightClickOptions.PreCommandUninstall
                            sp.PreCommandArgumentUninstall = p.RightClickOptions.PreCommandArgumentUninstall
                            sp.RunPreScriptBeforeSkipOrKill = p.RightClickOptions.RunPreScriptBeforeSkipOrKill
                            sp.RunPreScriptBeforeSkipOrKillUninstall = p.RightClickOptions.RunPreScriptBeforeSkipOrKillUninstall
                            sp.AbortOnPreScriptFail = p.RightClickOptions.AbortOnPreScriptFail
                            sp.AbortOnPreScriptFailUninstall = p.RightClickOptions.AbortOnPreScriptFailUninstall
                            sp.IsFeatured = p.RightClickOptions.IsFeatured
                            ' The detection list is cleared and then filled only from the product,
                            ' so a product with no registry keys yields an empty list.
                            sp.RegKeyDetection.Clear()
                            If p.RegKeyDetection.Any Then
                                sp.RegKeyDetection.AddRange(p.RegKeyDetection)
                            End If
                            sp.PostCommand = p.RightClickOptions.PostCommand
                            sp.PostCommandArgument = p.RightClickOptions.PostCommandArgument
                            sp.PostCommandUninstall = p.RightClickOptions.PostCommandUninstall
                            sp.PostCommandArgumentUninstall = p.RightClickOptions.PostCommandArgumentUninstall
                            ' Return codes set in the right-click options take precedence.
                            ' Product-level codes are used only when that list is empty. If both
                            ' lists are empty, sp.ReturnCodes gets nothing added.
                            If p.RightClickOptions.ReturnCodes.Any Then
                                sp.ReturnCodes.AddRange(p.RightClickOptions.ReturnCodes)
                            ElseIf p.ReturnCodes.Any Then 'keep for legacy settings
                                sp.ReturnCodes.AddRange(p.ReturnCodes)
                            End If
                            ' Logging options and the switch are copied only for products that
                            ' support logging. Otherwise the pattern keeps whatever logging setup
                            ' it was constructed with.
                            If p.SupportsLogging Then
                                sp.ConfigureLogging(p.RightClickOptions.LoggingOptions)
                                sp.LoggingSwitch = p.LoggingSwitch
                            End If
                            sp.TransformFile = p.RightClickOptions.TransformFile
                            sp.CabTransformFile = p.RightClickOptions.CabTransformFile
                            ' These collections are appended to without a clear first, unlike
                            ' DisplayInfoCollection and RegKeyDetection.
                            sp.AdditionalFiles.AddRange(p.RightClickOptions.AdditionalFiles)
                            sp.AdditionalFolders.AddRange(p.RightClickOptions.AdditionalFolders)
                            sp.SkipRegistryKeyValidation = p.SkipRegistryKeyValidation
                            sp.SkipMsiCodeValidation = p.SkipMsiCodeValidation
                            sp.AppInstallBehavior = p.InstallationBehavior
                            sp.EnforceIntuneAssignments = p.RightClickOptions.EnforceIntuneAssignments
                            sp.IntuneAssignments.Items = p.RightClickOptions.IntuneAssignments.Items
                            ' An override is stored only when it differs from the tenant's own
                            ' publishing settings. If they are equal, Nothing is stored, so the
                            ' app follows the tenant-wide settings, including any later changes to
                            ' them.
                            If Not tenant.PublishingSettings.AppSettingsEqual(p.RightClickOptions.PublishingOptionsOverride) Then
                                sp.PublishingOptionsOverride = p.RightClickOptions.PublishingOptionsOverride
                            Else
                                sp.PublishingOptionsOverride = Nothing
                            End If
                            sp.IntuneCategoryIDs.AddRange(p.RightClickOptions.IntuneCategoryIDs)
                            sp.IntuneAppEspIDs.AddRange(p.RightClickOptions.IntuneAppEspIDs)
                            ' Scope tags are replaced only when at least one tag is not "0". For
                            ' example, {"0"} or an empty list leaves the pattern's own tags, while
                            ' {"0","5"} copies both tags.
                            If p.RightClickOptions.IntuneAppRoleScopeTagIds.Any(Function(t) t <> "0") Then
                                sp.IntuneAppRoleScopeTagIDs.Clear()
                                sp.IntuneAppRoleScopeTagIDs.AddRange(p.RightClickOptions.IntuneAppRoleScopeTagIds)
                            End If
                            sp.IntuneNamingConvention = p.RightClickOptions.IntuneNamingConvention
                            sp.ApplicableArchitectures = p.ApplicableArchitectures
                            ' Reached only when every copy above succeeded for this product.
                            tenant.EnabledCustomApplications.Add(sp)
                        Catch ex As Exception
                            Logger.WriteException("while updating settings based on UI Intune Custom Apps.", ex, Logger.Severity.Errors)
                        End Try

                    Next
                    ' Runs once per vendor that was not skipped, and receives the list as built so
                    ' far.
                    SaveExcludedProductsNotInTreeview(v, vn, tenant.EnabledCustomApplications)
                Next
                ' Runs once, after all vendors, against the fully rebuilt application list.
                SaveExcludedVendorsNotInTreeview(cn, tenant.EnabledCustomApplications)
            End If
        End If

    End Function




#End Region

#Region "Custom Intune Update Settings"

    ''' <summary>
    ''' Same rebuild as the applications method, but for TrvIntuneUpdates. It fills
    ''' tenant.EnabledCustomUpdates and DefaultRightClickOptionsForCustomIntuneUpdates and sets
    ''' EnableUpdatesPublishing from ChkBxCreateIntuneUpdates.
    ''' </summary>
    Private Async Function UpdateIntuneCustomUpdatesSettingsFromUI(tenant As Tenant) As Task

        If Not AutoSelectingTenant Then
            If Await _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowCustomProducts) Then
                Dim cn As TreeNode = TreeviewHelper.GetCustomProductsNode(TrvIntuneUpdates)
                ' Exits before anything is cleared, so the tenant keeps its previous custom
                ' updates and EnableUpdatesPublishing value.
                If IsNothing(cn) OrElse cn.Nodes.Count = 0 Then
                    Logger.Write("There are no custom products defined in the Intune Updates tab.", Logger.Severity.Information)
                    Exit Function
                End If
                tenant.EnableUpdatesPublishing = ChkBxCreateIntuneUpdates.Checked

                ' Full replacement. Updates not added again below, or by the SaveExcluded helpers,
                ' are removed from the tenant.
                tenant.EnabledCustomUpdates.Clear()
                tenant.DefaultRightClickOptionsForCustomIntuneUpdates.Clear()

                '' Add default right-click options for All Vendors
                Dim avNode = DirectCast(cn.Tag, AllVendors)
                Try
                    ' No ContainsKey check is needed before Add, because the dictionary was
                    ' cleared just above.
                    If Not IsNothing(avNode) Then
                        Call tenant.DefaultRightClickOptionsForCustomIntuneUpdates.Add("AllVendors", avNode.DefaultRightClickOptions)
                    End If
                Catch ex As Exception
                    Logger.WriteException("while setting default right-click options for custom Intune Updates", ex, Logger.Severity.Errors)
                End Try

                '' Iterate through Vendors
                For Each vn As TreeNode In cn.Nodes
                    Dim v As Vendor = TryCast(vn.Tag, Vendor)
                    ' Defaults are stored for every vendor, including vendors skipped by the next
                    ' test. The first vendor with a given name wins.
                    If Not tenant.DefaultRightClickOptionsForCustomIntuneUpdates.ContainsKey(v.Name) Then
                        Call tenant.DefaultRightClickOptionsForCustomIntuneUpdates.Add(v.Name, v.DefaultRightClickOptions)
                    End If
                    ' A vendor is skipped only when it has no checked products and
                    ' GetExcludeProductCount is 0 or less. A skipped vendor does not reach
                    ' SaveExcludedProductsNotInTreeview.
                    If Not TreeviewHelper.HasCheckedChildNodes(vn) AndAlso v.GetExcludeProductCount <= 0 Then
                        Continue For
                    End If

                    '' Iterate through the vendor's products
                    For Each pn As TreeNode In vn.Nodes
                        Dim p As Product = TryCast(pn.Tag, Product)
                        ' Checked products and auto-enroll-excluded products are both kept. Only
                        ' unchecked products that are not excluded are dropped.
                        If Not pn.Checked AndAlso Not p.RightClickOptions.ExcludedFromAutoEnroll Then
                            Continue For
                        End If
                        ' A failure inside this block logs and omits only the current product,
                        ' because the Add is the final statement.
                        Try
                            Dim sp As New SearchPattern(p.ProductId, v.VendorId) With {
                                .AdditionalArg = p.RightClickOptions.AdditionalArg,
                                .Vendor = v.Name,
                                .Product = p.Name,
                                .CustomName = p.RightClickOptions.CustomName,
                                .ExcludedFromAutoEnroll = p.RightClickOptions.ExcludedFromAutoEnroll,
                                .Include = p.IncludeRule
                            }
                            sp.DisplayInfoCollection.Clear()
                            sp.DisplayInfoCollection.AddRange(p.DisplayInfoCollection)
                            sp.SilentUninstallArg = p.SilentUninstallArgument
                            sp.UninstallUseMainFile = p.UninstallUseMainFile
                            sp.UseUninstallString = p.UseUninstallString
                            sp.SqlSearchInclude = p.SqlSearchInclude
                            sp.RunAs32On64 = p.RunAs32On64
                            sp.SqlSearchTarget = p.SqlSearchTarget
                            sp.SqlSearchVersionInclude = p.SqlSearchVersionInclude
                            sp.Exclude = p.ExcludeRule
                            sp.SqlSearchExclude = p.SqlSearchExclude
                            ' Kill list is empty under Skip or None, otherwise it is the product's
                            ' list.
                            sp.KillProcessList = If(p.RightClickOptions.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip OrElse p.RightClickOptions.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.None, String.Empty, p.KillProcessList)
                            sp.CustomizedKillProcessList = p.RightClickOptions.CustomizedKillProcessList
                            ' Skip list is kept only under Skip, so the two lists are never both
                            ' filled.
                            sp.SkipProcessList = If(p.RightClickOptions.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip, p.SkipProcessList, String.Empty)
                            sp.CustomizedSkipProcessList = p.RightClickOptions.CustomizedSkipProcessList
                            sp.BlockingProcessManagementPolicy = p.RightClickOptions.BlockingProcessManagementPolicy.Clone
                            sp.PreCommand = p.RightClickOptions.PreCommand
                            sp.PreCommandArgument = p.RightClickOptions.PreCommandArgument
                            sp.PreCommandUninstall = p.RightClickOptions.PreCommandUninstall
                            sp.PreCommandArgumentUninstall = p.RightClickOptions.PreCommandArgumentUninstall
                            sp.RunPreScriptBeforeSkipOrKill = p.RightClickOptions.RunPreScriptBeforeSkipOrKill
                            sp.RunPreScriptBeforeSkipOrKillUninstall = p.RightClickOptions.RunPreScriptBeforeSkipOrKillUninstall
                            sp.AbortOnPreScriptFail = p.RightClickOptions.AbortOnPreScriptFail
                            sp.AbortOnPreScriptFailUninstall = p.RightClickOptions.AbortOnPreScriptFailUninstall
                            sp.IsFeatured = p.RightClickOptions.IsFeatured
                            sp.RegKeyDetection.Clear()
                            If p.RegKeyDetection.Any Then
                                sp.RegKeyDetection.AddRange(p.RegKeyDetection)
                            End If
                            sp.PostCommand = p.RightClickOptions.PostCommand
                            sp.PostCommandArgument = p.RightClickOptions.PostCommandArgument
                            sp.PostCommandUninstall = p.RightClickOptions.PostCommandUninstall
                            sp.PostCommandArgumentUninstall = p.RightClickOptions.PostCommandArgumentUninstall
                            ' Right-click return codes win. The product's own codes are a fallback
                            ' only when the right-click list is empty.
                            If p.RightClickOptions.ReturnCodes.Any Then
                                sp.ReturnCodes.AddRange(p.RightClickOptions.ReturnCodes)
                            ElseIf p.ReturnCodes.Any Then 'keep for legacy settings
                                sp.ReturnCodes.AddRange(p.ReturnCodes)
                            End If
                            If p.SupportsLogging Then
                                sp.ConfigureLogging(p.RightClickOptions.LoggingOptions)
                                sp.LoggingSwitch = p.LoggingSwitch
                            End If
                            sp.TransformFile = p.RightClickOptions.TransformFile
                            sp.CabTransformFile = p.RightClickOptions.CabTransformFile
                            sp.AdditionalFiles.AddRange(p.RightClickOptions.AdditionalFiles)
                            sp.AdditionalFolders.AddRange(p.RightClickOptions.AdditionalFolders)
                            sp.SkipRegistryKeyValidation = p.SkipRegistryKeyValidation
                            sp.SkipMsiCodeValidation = p.SkipMsiCodeValidation
                            sp.AppInstallBehavior = p.InstallationBehavior
                            sp.EnforceIntuneAssignments = p.RightClickOptions.EnforceIntuneAssignments
                            sp.IntuneAssignments.Items = p.RightClickOptions.IntuneAssignments.Items
                            ' Stores Nothing when the product's override matches the tenant's
                            ' publishing settings, so only real differences are kept per app.
                            If Not tenant.PublishingSettings.AppSettingsEqual(p.RightClickOptions.PublishingOptionsOverride) Then
                                sp.PublishingOptionsOverride = p.RightClickOptions.PublishingOptionsOverride
                            Else
                                sp.PublishingOptionsOverride = Nothing
                            End If
                            sp.IntuneCategoryIDs.AddRange(p.RightClickOptions.IntuneCategoryIDs)
                            sp.IntuneAppEspIDs.AddRange(p.RightClickOptions.IntuneAppEspIDs)
                            ' A list holding only "0" leaves the pattern's default scope tags in
                            ' place. Any other tag causes the whole list to be copied.
                            If p.RightClickOptions.IntuneAppRoleScopeTagIds.Any(Function(t) t <> "0") Then
                                sp.IntuneAppRoleScopeTagIDs.Clear()
                                sp.IntuneAppRoleScopeTagIDs.AddRange(p.RightClickOptions.IntuneAppRoleScopeTagIds)
                            End If
                            sp.IntuneNamingConvention = p.RightClickOptions.IntuneNamingConvention
                            sp.ApplicableArchitectures = p.ApplicableArchitectures
                            tenant.EnabledCustomUpdates.Add(sp)
                        Catch ex As Exception
                            Logger.WriteException("while updating settings based on UI Intune Custom Updates.", ex, Logger.Severity.Errors)
                        End Try

                    Next
                    ' Called per vendor, after its products, against EnabledCustomUpdates.
                    SaveExcludedProductsNotInTreeview(v, vn, tenant.EnabledCustomUpdates)
                Next
                ' Called once, after the vendor loop, against the fully rebuilt update list.
                SaveExcludedVendorsNotInTreeview(cn, tenant.EnabledCustomUpdates)
            End If

        End If

    End Function

#End Region

End Class
End Namespace
