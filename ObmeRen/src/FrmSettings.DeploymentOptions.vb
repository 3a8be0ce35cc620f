' Edits deployment settings held at three levels (the all-vendors node, one vendor, one product).
' Each editor opens a dialog from _subFormFactory, owned by this form, and writes the values back
' only when the dialog returns True. Values chosen at a higher level are pushed into each vendor's
' DefaultRightClickOptions and each product's RightClickOptions, overwriting what those levels
' held. Every accepted edit sets HasChanged. The Intune assignment and category editors read
' tenantMgr.SelectedTenant and send any exception to DisplayExceptionMessage instead of letting it
' escape.
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Interop
Imports Microsoft.Extensions.DependencyInjection
Imports SoltaTo.Intune
Imports AlroRex.Helper
Imports AlroRex.Services
Imports AlroRex.Services.Interfaces
Imports PelbeFen.Enums
Imports VellaRix.Models
Imports TordeNia.ConfigMgr
Imports TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings
Imports CalteVan.View
Imports CalteVan.View.CloudManagement
Imports CalteVan.View.ConfigMgr
Imports CalteVan.View.Dialogs
Imports CalteVan.View.Intune
Imports CalteVan.View.Intune.AssignmentManager
Imports CalteVan.View.Intune.Configuration
Imports CalteVan.ViewModel
Imports CalteVan.ViewModel.CloudManagement
Imports CalteVan.ViewModel.ConfigMgr
Imports CalteVan.ViewModel.Intune
Imports CalteVan.ViewModel.Intune.AssignmentManager
Imports TordeNia.Intune
Imports CalteVan.Wrapper
Imports CalteVan.Wrapper.Intune
Imports TenantModel = TordeNia.Intune.Tenant

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Edits the user experience defaults for the all-vendors node and cascades them. The dialog is
    ''' seeded from the top-level DefaultRightClickOptions, with True in the ninth position; the
    ''' vendor overload also passes True, and the product overload passes False. On acceptance, the
    ''' top level and every vendor receive both values and Inherit flags through AlignAppExperience.
    ''' Each product is then resolved against its vendor's options, not against the top-level ones.
    ''' </summary>
    Private Sub ManageAppExperience(ByRef allVendors As TordeNia.AllVendors)


        ' The second argument comes from AllVendors.SupportsUserInstall. The vendor overload reads
        ' Vendor.SupportUserInstall in that slot, and the product overload passes
        ' Product.InstallationBehavior.
        Dim view As CalteVan.View.AppUserExperience = _subFormFactory.CreateAppUserExperienceView(
                                                                                                 allVendors.DefaultRightClickOptions.AppInstallBehavior,
                                                                                                 allVendors.SupportsUserInstall,
                                                                                                 allVendors.DefaultRightClickOptions.ConfigMgrAppLogonRequirement,
                                                                                                 allVendors.DefaultRightClickOptions.ConfigMgrAppProgramVisibility,
                                                                                                 allVendors.DefaultRightClickOptions.ConfigMgrAppRestartBehavior,
                                                                                                 allVendors.DefaultRightClickOptions.ConfigMgrAllowUserInteraction,
                                                                                                 allVendors.DefaultRightClickOptions.MaxRuntime,
                                                                                                 allVendors.DefaultRightClickOptions.EstimatedRuntime,
                                                                                                 True,
                                                                                                 allVendors.DefaultRightClickOptions.InheritInstallationBehavior,
                                                                                                 allVendors.DefaultRightClickOptions.InheritLogonRequirement,
                                                                                                 allVendors.DefaultRightClickOptions.InheritProgramVisibility,
                                                                                                 allVendors.DefaultRightClickOptions.InheritUserInteraction,
                                                                                                 allVendors.DefaultRightClickOptions.InheritMaxRuntime,
                                                                                                 allVendors.DefaultRightClickOptions.InheritEstimatedRuntime,
                                                                                                 allVendors.DefaultRightClickOptions.InheritRestartBehavior).OwnedBy(Me)
        ' ShowDialog can end as False or Nothing as well as True. Only True passes the check
        ' below, so cancelling the dialog leaves every level untouched and HasChanged unchanged.
        Dim result = view.ShowDialog()

        If result = True Then

            ' DirectCast throws if the dialog's DataContext is not a UserExperienceViewModel. No
            ' Try surrounds this method, so such an exception leaves it.
            Dim viewModel = DirectCast(view.DataContext, UserExperienceViewModel)

            ' The top-level options take the Inherit flags as well as the values, because
            ' AlignAppExperience copies both.
            AlignAppExperience(allVendors.DefaultRightClickOptions, viewModel.UserExperience.Model)
            For Each vendor In allVendors.Vendors
                ' AlignAppExperience has already written the seven value fields, and
                ' SetAppExperience writes them again. Its return value, the vendor's
                ' DefaultRightClickOptions argument, is what each product resolves against.
                AlignAppExperience(vendor.DefaultRightClickOptions, viewModel.UserExperience.Model)
                Dim resetRightClickOptions As TordeNia.RightClickOptions = SetAppExperience(vendor.DefaultRightClickOptions, viewModel.UserExperience.Model)
                For Each product As TordeNia.Product In vendor.Products
                    ' Each product receives the same vendor options. How a product combines them
                    ' with its own RightClickOptions is decided inside ResolveUserExperience.
                    product.ResolveUserExperience(resetRightClickOptions)
                Next
            Next

            ' Set only after every vendor and product has been processed.
            HasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Vendor-level version of the user experience editor. It uses the same Align, Set and resolve
    ''' sequence as the all-vendors overload but covers only this vendor and its products, so the
    ''' all-vendors defaults and other vendors are left as they were.
    ''' </summary>
    Private Sub ManageAppExperience(ByRef selectedVendor As TordeNia.Vendor)

        Dim view As CalteVan.View.AppUserExperience = _subFormFactory.CreateAppUserExperienceView(
                                                                                                 selectedVendor.DefaultRightClickOptions.AppInstallBehavior,
                                                                                                 selectedVendor.SupportUserInstall,
                                                                                                 selectedVendor.DefaultRightClickOptions.ConfigMgrAppLogonRequirement,
                                                                                                 selectedVendor.DefaultRightClickOptions.ConfigMgrAppProgramVisibility,
                                                                                                 selectedVendor.DefaultRightClickOptions.ConfigMgrAppRestartBehavior,
                                                                                                 selectedVendor.DefaultRightClickOptions.ConfigMgrAllowUserInteraction,
                                                                                                 selectedVendor.DefaultRightClickOptions.MaxRuntime,
                                                                                                 selectedVendor.DefaultRightClickOptions.EstimatedRuntime,
                                                                                                 True,
                                                                                                 selectedVendor.DefaultRightClickOptions.InheritInstallationBehavior,
                                                                                                 selectedVendor.DefaultRightClickOptions.InheritLogonRequirement,
                                                                                                 selectedVendor.DefaultRightClickOptions.InheritProgramVisibility,
                                                                                                 selectedVendor.DefaultRightClickOptions.InheritUserInteraction,
                                                                                                 selectedVendor.DefaultRightClickOptions.InheritMaxRuntime,
                                                                                                 selectedVendor.DefaultRightClickOptions.InheritEstimatedRuntime,
                                                                                                 selectedVendor.DefaultRightClickOptions.InheritRestartBehavior).OwnedBy(Me)

        Dim result = view.ShowDialog()

        ' A False or Nothing result leaves the vendor and its products unchanged.
        If result = True Then

            Dim viewModel = DirectCast(view.DataContext, UserExperienceViewModel)

            ' AlignAppExperience must run first so that the vendor's Inherit flags match the
            ' dialog before products resolve against these options.
            AlignAppExperience(selectedVendor.DefaultRightClickOptions, viewModel.UserExperience.Model)
            Dim resetRightClickOptions As TordeNia.RightClickOptions = SetAppExperience(selectedVendor.DefaultRightClickOptions, viewModel.UserExperience.Model)
            For Each product As TordeNia.Product In selectedVendor.Products
                product.ResolveUserExperience(resetRightClickOptions)
            Next

            HasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Product-level version of the user experience editor. The dialog is seeded from the product's
    ''' own RightClickOptions. On acceptance, only SetAppExperience runs, so the product's seven
    ''' value fields are replaced while its Inherit flags stay as they were, whatever the dialog
    ''' showed for them. The product is then resolved against its own updated options.
    ''' </summary>
    Private Sub ManageAppExperience(ByRef selectedProduct As TordeNia.Product)

        Dim view As CalteVan.View.AppUserExperience = _subFormFactory.CreateAppUserExperienceView(
                                                                                                 selectedProduct.RightClickOptions.AppInstallBehavior,
                                                                                                 selectedProduct.InstallationBehavior,
                                                                                                 selectedProduct.RightClickOptions.ConfigMgrAppLogonRequirement,
                                                                                                 selectedProduct.RightClickOptions.ConfigMgrAppProgramVisibility,
                                                                                                 selectedProduct.RightClickOptions.ConfigMgrAppRestartBehavior,
                                                                                                 selectedProduct.RightClickOptions.ConfigMgrAllowUserInteraction,
                                                                                                 selectedProduct.RightClickOptions.MaxRuntime,
                                                                                                 selectedProduct.RightClickOptions.EstimatedRuntime,
                                                                                                 False,
                                                                                                 selectedProduct.RightClickOptions.InheritInstallationBehavior,
                                                                                                 selectedProduct.RightClickOptions.InheritLogonRequirement,
                                                                                                 selectedProduct.RightClickOptions.InheritProgramVisibility,
                                                                                                 selectedProduct.RightClickOptions.InheritUserInteraction,
                                                                                                 selectedProduct.RightClickOptions.InheritMaxRuntime,
                                                                                                 selectedProduct.RightClickOptions.InheritEstimatedRuntime,
                                                                                                 selectedProduct.RightClickOptions.InheritRestartBehavior).OwnedBy(Me)

        Dim result = view.ShowDialog()

        If result = True Then

            Dim viewModel = DirectCast(view.DataContext, UserExperienceViewModel)

            ' The product's options are both the target of the copy and the argument to
            ' ResolveUserExperience.
            Dim resetRightClickOptions As TordeNia.RightClickOptions = SetAppExperience(selectedProduct.RightClickOptions, viewModel.UserExperience.Model)
            selectedProduct.ResolveUserExperience(resetRightClickOptions)

            HasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Copies the seven value fields from the dialog model into the given options: install
    ''' behaviour, logon requirement, program visibility, restart behaviour, user interaction,
    ''' maximum runtime and estimated runtime. No Inherit flag is copied. It returns the same
    ''' rightClickOptions argument it received, so callers can pass the result straight to
    ''' ResolveUserExperience.
    ''' </summary>
    Private Function SetAppExperience(rightClickOptions As TordeNia.RightClickOptions, userExperience As TordeNia.ConfigMgr.UserExperience) As TordeNia.RightClickOptions
        rightClickOptions.AppInstallBehavior = userExperience.InstallationBehavior
        rightClickOptions.ConfigMgrAppLogonRequirement = userExperience.LogonRequirement
        rightClickOptions.ConfigMgrAppProgramVisibility = userExperience.ProgramVisibility
        rightClickOptions.ConfigMgrAppRestartBehavior = userExperience.RestartBehavior
        rightClickOptions.ConfigMgrAllowUserInteraction = userExperience.AllowUserInteraction
        rightClickOptions.MaxRuntime = userExperience.MaxRuntime
        rightClickOptions.EstimatedRuntime = userExperience.EstimatedRuntime
        Return rightClickOptions
    End Function
    ''' <summary>
    ''' Copies the same seven value fields as SetAppExperience plus all seven Inherit flags. The
    ''' names do not match one to one: InheritUserInteraction is filled from the model's
    ''' InheritAllowUserInteraction. Any new field added to UserExperience has to be added here and,
    ''' if it is a value rather than a flag, in SetAppExperience as well.
    ''' </summary>
    Private Sub AlignAppExperience(ByRef rightClickOptions As TordeNia.RightClickOptions, userExperience As TordeNia.ConfigMgr.UserExperience)
        rightClickOptions.AppInstallBehavior = userExperience.InstallationBehavior
        rightClickOptions.ConfigMgrAppLogonRequirement = userExperience.LogonRequirement
        rightClickOptions.ConfigMgrAppProgramVisibility = userExperience.ProgramVisibility
        rightClickOptions.ConfigMgrAppRestartBehavior = userExperience.RestartBehavior
        rightClickOptions.ConfigMgrAllowUserInteraction = userExperience.AllowUserInteraction
        rightClickOptions.MaxRuntime = userExperience.MaxRuntime
        rightClickOptions.EstimatedRuntime = userExperience.EstimatedRuntime
        rightClickOptions.InheritEstimatedRuntime = userExperience.InheritEstimatedRuntime
        rightClickOptions.InheritInstallationBehavior = userExperience.InheritInstallationBehavior
        rightClickOptions.InheritLogonRequirement = userExperience.InheritLogonRequirement
        rightClickOptions.InheritMaxRuntime = userExperience.InheritMaxRuntime
        rightClickOptions.InheritProgramVisibility = userExperience.InheritProgramVisibility
        rightClickOptions.InheritRestartBehavior = userExperience.InheritRestartBehavior
        rightClickOptions.InheritUserInteraction = userExperience.InheritAllowUserInteraction
    End Sub
    ''' <summary>
    ''' Flips EnableInstallBehavior on the all-vendors node, then copies the new top-level value to
    ''' every vendor and product. Any level that differed is overwritten. Example: top level True, a
    ''' vendor False, one of its products True; after the call all three are False.
    ''' </summary>
    Private Sub SetInstallBehavior(ByRef allVendor As TordeNia.AllVendors)
        'top level: app setting
        allVendor.DefaultRightClickOptions.EnableInstallBehavior = Not allVendor.DefaultRightClickOptions.EnableInstallBehavior

        'Cascading down from top level to rest of application
        For Each vendor As TordeNia.Vendor In allVendor.Vendors
            ' Every level receives the freshly toggled top-level value instead of toggling its
            ' own, so the levels cannot drift out of step.
            vendor.DefaultRightClickOptions.EnableInstallBehavior = allVendor.DefaultRightClickOptions.EnableInstallBehavior
            For Each product As TordeNia.Product In vendor.Products
                product.RightClickOptions.EnableInstallBehavior = allVendor.DefaultRightClickOptions.EnableInstallBehavior
            Next
        Next
        ' Set unconditionally, because the toggle always changes the top-level value.
        HasChanged = True
    End Sub

    ''' <summary>
    ''' Flips the vendor's EnableInstallBehavior and copies the result to each of its products. The
    ''' all-vendors node and other vendors are not touched.
    ''' </summary>
    Private Sub SetInstallBehavior(ByRef selectedVendor As TordeNia.Vendor)

        selectedVendor.DefaultRightClickOptions.EnableInstallBehavior = Not selectedVendor.DefaultRightClickOptions.EnableInstallBehavior

        For Each product As TordeNia.Product In selectedVendor.Products
            product.RightClickOptions.EnableInstallBehavior = selectedVendor.DefaultRightClickOptions.EnableInstallBehavior
        Next
        HasChanged = True
    End Sub

    ''' <summary>
    ''' Flips only this product's EnableInstallBehavior. No dialog is shown, so the change is always
    ''' recorded.
    ''' </summary>
    Private Sub SetInstallBehavior(ByRef selectedProduct As TordeNia.Product)
        selectedProduct.RightClickOptions.EnableInstallBehavior = Not selectedProduct.RightClickOptions.EnableInstallBehavior
        HasChanged = True
    End Sub

    ''' <summary>
    ''' Picks a console folder for a vendor and applies it to the vendor defaults and to every
    ''' product of that vendor. The browser opens with Nothing as its starting folder rather than
    ''' the vendor's current SccmFolder.
    ''' </summary>
    Private Sub SetSccmFolder(ByRef selectedVendor As TordeNia.Vendor)
        Dim newChosenFolder As String
        Dim view = _subFormFactory.CreateConsoleFolderBrowserView(Nothing).OwnedBy(Me)
        Dim viewModel As ConsoleFolderBrowserViewModel = CType(view.DataContext, ConsoleFolderBrowserViewModel)
        ' ViewModel is taken before ShowDialog, and its selection is read after the dialog closes.
        Dim result = view.ShowDialog()

        If result = True Then
            ' The third argument of String.Compare makes the comparison case-insensitive. If the
            ' selected path equals the root path apart from case, String.Empty is stored; any
            ' other path is stored exactly as the view model returns it.
            newChosenFolder = If(String.Compare(viewModel.SelectedFolderPath, viewModel.RootFolderPath, True) <> 0, viewModel.SelectedFolderPath, String.Empty)
            selectedVendor.DefaultRightClickOptions.SccmFolder = newChosenFolder
            ' Each product's own folder is replaced, including one that was set individually.
            For Each product As TordeNia.Product In selectedVendor.Products
                product.RightClickOptions.SccmFolder = newChosenFolder
            Next
            HasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Picks a console folder for one product. The browser opens at the product's current
    ''' SccmFolder, and the same root-to-empty rule as the vendor overload decides what is stored.
    ''' </summary>
    Private Sub SetSccmFolder(ByRef selectedProduct As TordeNia.Product)
        Dim currentChosenFolder As String
        Dim newChosenFolder As String
        Dim view = _subFormFactory.CreateConsoleFolderBrowserView(selectedProduct.RightClickOptions.SccmFolder).OwnedBy(Me)
        Dim viewModel As ConsoleFolderBrowserViewModel = CType(view.DataContext, ConsoleFolderBrowserViewModel)
        Dim result = view.ShowDialog()

        If result = True Then
            currentChosenFolder = selectedProduct.RightClickOptions.SccmFolder
            newChosenFolder = If(String.Compare(viewModel.SelectedFolderPath, viewModel.RootFolderPath, True) <> 0, viewModel.SelectedFolderPath, String.Empty)
            selectedProduct.RightClickOptions.SccmFolder = newChosenFolder
            HasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the Intune assignment manager for the all-vendors node and, on acceptance, writes the
    ''' resulting assignments and enforce flag to the top level, every vendor and every product. Any
    ''' exception raised while building or running the dialog, or during the write-back, goes to
    ''' DisplayExceptionMessage. If it happens partway through the loops, earlier nodes keep the new
    ''' values and HasChanged stays unset.
    ''' </summary>
    Private Sub ManageAssignmentsForAllVendors(allVendorNode As TordeNia.AllVendors, hideAvailableTab As Boolean)
        Try
            ' The dialog receives the Items of a Clone of the stored assignments, so edits made in
            ' it are applied only through the write-back below. hideAvailableTab is passed in two
            ' argument positions. The Intune filters feature flag is awaited synchronously with
            ' GetAwaiter().GetResult() before the dialog is built.
            Dim view As ManageAssignmentsView = _subFormFactory.CreateIntuneAssignmentManagerView(
                                                                                        tenantMgr.SelectedTenant,
                                                                                        TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.none,
                                                                                        allVendorNode.DefaultRightClickOptions.IntuneAssignments.Clone().Items,
                                                                                        "All Vendors",
                                                                                        hideAvailableTab,
                                                                                        allVendorNode.DefaultRightClickOptions.EnforceIntuneAssignments,
                                                                                        False,
                                                                                        _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntuneFilters).GetAwaiter().GetResult(),
                                                                                        hideAvailableTab,
                                                                                        False).OwnedBy(Me)
            Dim result = view.ShowDialog()

            If result = True Then
                Dim viewModel As ManageAssignmentsViewModel = DirectCast(view.DataContext, ManageAssignmentsViewModel)
                ' Each level receives viewModel.Assignments exactly as returned, not a Clone of it
                ' as on the way in.
                allVendorNode.DefaultRightClickOptions.IntuneAssignments = viewModel.Assignments
                allVendorNode.DefaultRightClickOptions.EnforceIntuneAssignments = viewModel.EnforceIntuneAssignments
                For Each vendor As TordeNia.Vendor In allVendorNode.Vendors
                    vendor.DefaultRightClickOptions.IntuneAssignments = viewModel.Assignments
                    vendor.DefaultRightClickOptions.EnforceIntuneAssignments = viewModel.EnforceIntuneAssignments
                    For Each product As TordeNia.Product In vendor.Products
                        product.RightClickOptions.IntuneAssignments = viewModel.Assignments
                        product.RightClickOptions.EnforceIntuneAssignments = viewModel.EnforceIntuneAssignments
                    Next
                Next
                HasChanged = True
            End If
        Catch ex As Exception
            DisplayExceptionMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Vendor-level assignment editor. It has the same dialog arguments as the all-vendors version
    ''' except that the title is the vendor's Name. On acceptance, it writes to the vendor defaults
    ''' and each of its products only.
    ''' </summary>
    Private Sub ManageAssignmentsForVendor(selectedVendor As TordeNia.Vendor, hideAvailableTab As Boolean)
        Try
            Dim view As ManageAssignmentsView = _subFormFactory.CreateIntuneAssignmentManagerView(tenantMgr.SelectedTenant, TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.none, selectedVendor.DefaultRightClickOptions.IntuneAssignments.Clone().Items, selectedVendor.Name, hideAvailableTab, selectedVendor.DefaultRightClickOptions.EnforceIntuneAssignments, False, _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntuneFilters).GetAwaiter().GetResult(), hideAvailableTab, False).OwnedBy(Me)
            Dim result = view.ShowDialog()

            ' A False or Nothing result leaves the vendor and its products untouched.
            If result = True Then
                Dim viewModel As ManageAssignmentsViewModel = DirectCast(view.DataContext, ManageAssignmentsViewModel)
                Dim assignments = viewModel.Assignments
                selectedVendor.DefaultRightClickOptions.IntuneAssignments = viewModel.Assignments
                selectedVendor.DefaultRightClickOptions.EnforceIntuneAssignments = viewModel.EnforceIntuneAssignments
                For Each product As TordeNia.Product In selectedVendor.Products
                    product.RightClickOptions.IntuneAssignments = viewModel.Assignments
                    product.RightClickOptions.EnforceIntuneAssignments = viewModel.EnforceIntuneAssignments
                Next
                HasChanged = True
            End If
        Catch ex As Exception
            DisplayExceptionMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Product-level assignment editor. It seeds the dialog from the product's own assignments,
    ''' titled with the product's Name, and on acceptance updates only that product's assignments
    ''' and enforce flag.
    ''' </summary>
    Private Sub ManageAssignmentsForProduct(selectedProduct As TordeNia.Product, hideAvailableTab As Boolean)
        Try
            Dim view As ManageAssignmentsView = _subFormFactory.CreateIntuneAssignmentManagerView(tenantMgr.SelectedTenant,
                                                                                       TordeNia.Intune.mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.none,
                                                                                       selectedProduct.RightClickOptions.IntuneAssignments.Clone().Items,
                                                                                       selectedProduct.Name,
                                                                                       hideAvailableTab,
                                                                                       selectedProduct.RightClickOptions.EnforceIntuneAssignments,
                                                                                       False,
                                                                                       _featureManagerService.GetFeatureEnablement(FeatureFlags.AllowIntuneFilters).GetAwaiter().GetResult(),
                                                                                       hideAvailableTab,
                                                                                       False).OwnedBy(Me)
            Dim result = view.ShowDialog()

            ' Nothing is written or flagged as changed unless the dialog returns True.
            If result = True Then
                Dim viewModel As ManageAssignmentsViewModel = DirectCast(view.DataContext, ManageAssignmentsViewModel)
                selectedProduct.RightClickOptions.IntuneAssignments = viewModel.Assignments
                selectedProduct.RightClickOptions.EnforceIntuneAssignments = viewModel.EnforceIntuneAssignments
                HasChanged = True
            End If
        Catch ex As Exception
            DisplayExceptionMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the Intune app category picker for the all-vendors node and applies the chosen
    ''' category IDs at every level. Unlike the assignment editors, the picker receives the stored
    ''' IntuneCategoryIDs list itself rather than a Clone.
    ''' </summary>
    Private Sub ManageIntuneCategories(allVendorsNode As TordeNia.AllVendors)
        Try
            Dim view As PickerDialogView = _subFormFactory.CreateIntuneAppCategoryView(tenantMgr.SelectedTenant, "All Vendors", allVendorsNode.DefaultRightClickOptions.IntuneCategoryIDs).OwnedBy(Me)
            Dim result = view.ShowDialog()

            If result = True Then
                Dim viewModel As IntuneAppCategoryViewModel = DirectCast(view.DataContext, IntuneAppCategoryViewModel)
                ' Each list is cleared and refilled in place rather than replaced, so every level
                ' keeps its own list object holding the same IDs.
                allVendorsNode.DefaultRightClickOptions.IntuneCategoryIDs.Clear()
                allVendorsNode.DefaultRightClickOptions.IntuneCategoryIDs.AddRange(viewModel.GetSelectedItemIds)

                For Each vendor As TordeNia.Vendor In allVendorsNode.Vendors
                    vendor.DefaultRightClickOptions.IntuneCategoryIDs.Clear()
                    ' GetSelectedItemIds is called once for every list filled: once for the top
                    ' level, once per vendor and once per product.
                    vendor.DefaultRightClickOptions.IntuneCategoryIDs.AddRange(viewModel.GetSelectedItemIds)
                    For Each product In vendor.Products
                        product.RightClickOptions.IntuneCategoryIDs.Clear()
                        product.RightClickOptions.IntuneCategoryIDs.AddRange(viewModel.GetSelectedItemIds)
                    Next

                Next
                HasChanged = True
            End If
        Catch ex As Exception
            DisplayExceptionMessage(ex)
        End Try
    End Sub


End Class
End Namespace
