' Populates the settings form's product tree views: the standard update and ConfigMgr install
' trees, plus an "All Custom Products" node in the ConfigMgr install, Intune apps and Intune
' updates trees. Each method reads the ARM feature flag, then passes vendors, saved selections and
' default right-click options to FillVendorsTreeView or FillVendorsNode. The three custom methods
' share one pattern: reuse or create the custom node at index 0, clear and refill it, relabel it
' when it ends up empty, then refresh node states. When the repository returns no vendors, a
' matching Clear method runs instead.
Imports System.ServiceProcess
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports AlroRex.Helpers
Imports AlroRex.Service_Abstractions
Imports TallaLin
Imports PelbeFen
Imports VellaRix
Imports TordeNia
Imports TordeNia.Intune
Imports ObmeRen.Helpers
Imports ObmeRen.Models
Imports ObmeRen.Services.Abstractions
Imports CalteVan.Theme
Imports Task = System.Threading.Tasks.Task
Imports TorriLor
Imports CylaTra
Imports RallaTix_Manager.Abstractions

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits Form


    ''' <summary>
    ''' Fill the Non Intune tree views with applications
    ''' </summary>
    Private Async Function FillNonIntuneTreeviews() As Task

        ' The flag is read once and passed to both fills, so both trees use the same value.
        Dim supportsShouldUpdate As Boolean = Await _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowArmSupport)
        ' The update tree gets the WSUS right-click defaults; its fifth argument is True, while
        ' every other fill in this code passes False.
        FillVendorsTreeView(trvVendors, _supportedProductsForUpdate, Settings.UpdatableApplications, Settings.DefaultRightClickOptionsForWsus, True, supportsShouldUpdate, Nothing)
        ' The ConfigMgr install tree is filled only while the ConfigMgr lock is held; ReleaseSlim must
        ' follow with the same product type.
        Await LockSlim(Enums.ProductType.ConfigMgrApp)
        FillVendorsTreeView(trvBaseInstall, _supportedProductsForInstallation, Settings.InstallableApplications, Settings.DefaultRightClickOptionsForSccm, False, supportsShouldUpdate, Nothing)
        ' The lock is released right after the install fill, so the update tree above is built
        ' outside it.
        ReleaseSlim(Enums.ProductType.ConfigMgrApp)

    End Function

    ''' <summary>
    ''' Fill the Custom SCCM Treeview 
    ''' </summary>
    Private Async Function FillCustomSccmTreeview() As Task
        ' Only install-capable vendors are requested; the second argument is False here and for
        ' the Intune apps tree, but True for the Intune updates tree.
        Dim supportedVendors As SupportedVendorCollection = Await _customProductsRepo.GetSupportedVendors(Product.Capabilities.Install, False)
        If supportedVendors.Count > 0 Then
            Dim supportsShouldUpdate As Boolean = Await _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowArmSupport)
            ' A result of Nothing means the tree has no custom node yet, as on a first fill.
            Dim customNode As TreeNode = TreeviewHelper.GetCustomProductsNode(trvBaseInstall)
            Dim allCustomVendors As AllCustomVendors = New AllCustomVendors()
            If customNode Is Nothing Then
                customNode = New TreeNode("All Custom Products")
                ' Inserting at index 0 keeps the custom products above the vendor nodes.
                trvBaseInstall.Nodes.Insert(0, customNode)
            Else
                ' Clearing the children and resetting the text lets a refill replace earlier
                ' content, including an earlier "(No custom products found)" label.
                customNode.Nodes.Clear()
                customNode.Text = "All Custom Products"
            End If

            FillVendorsNode(customNode, allCustomVendors, supportedVendors, Settings.CustomInstallableApplications, Settings.DefaultRightClickOptionsForCustomSccm, False, supportsShouldUpdate, Nothing)

            ' The repository can report vendors while FillVendorsNode still adds no children; the
            ' label then tells the user so.
            If customNode.Nodes.Count = 0 Then
                customNode.Text = "All Custom Products (No custom products found)"
            End If

            ' Node states are refreshed after the rebuild, since the child nodes were replaced.
            trvBaseInstall.UpdateNodesState()
        Else
            ' With zero vendors, the custom node is cleared instead of being filled.
            ClearCustomConfigMgrAppsNode()
        End If
    End Function

    ''' <summary>
    ''' Fill the Custom Install Treeview 
    ''' </summary>
    Private Async Function FillCustomIntuneAppTreeview(tenant As Tenant, Optional productSelections As IDictionary(Of String, Boolean) = Nothing) As Task
        ' Without a tenant the method returns and leaves TrvIntuneApps unchanged.
        If tenant IsNot Nothing Then
            Dim supportedVendors As SupportedVendorCollection = Await _customProductsRepo.GetSupportedVendors(Product.Capabilities.Install, False)
            If supportedVendors.Count > 0 Then
                Dim supportsShouldUpdate As Boolean = Await _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowArmSupport)
                Dim customNode As TreeNode = TreeviewHelper.GetCustomProductsNode(TrvIntuneApps)
                Dim allCustomVendors As AllCustomVendors = New AllCustomVendors()
                If customNode Is Nothing Then
                    customNode = New TreeNode("All Custom Products")
                    TrvIntuneApps.Nodes.Insert(0, customNode)
                Else
                    customNode.Nodes.Clear()
                    customNode.Text = "All Custom Products"
                End If

                ' Enabled apps and right-click defaults come from the tenant, not the global
                ' Settings; productSelections is passed through and is Nothing unless the caller
                ' supplies it.
                FillVendorsNode(customNode, allCustomVendors, supportedVendors, tenant.EnabledCustomApplications, tenant.DefaultRightClickOptionsForCustomIntuneApps, False, supportsShouldUpdate, productSelections)

                If customNode.Nodes.Count = 0 Then
                    customNode.Text = "All Custom Products (No custom products found)"
                End If

                TrvIntuneApps.UpdateNodesState()
            Else
                ClearCustomIntuneAppsNode()
            End If
        End If
    End Function

    ''' <summary>
    ''' Fill the Custom Update Treeview 
    ''' </summary>
    Private Async Function FillCustomIntuneUpdateTreeview(tenant As Tenant, Optional productSelections As IDictionary(Of String, Boolean) = Nothing) As Task
        If tenant IsNot Nothing Then
            ' The second argument is True here, unlike the apps and ConfigMgr custom fills.
            Dim supportedVendors As SupportedVendorCollection = Await _customProductsRepo.GetSupportedVendors(Product.Capabilities.Install, True)
            If supportedVendors.Count > 0 Then
                Dim supportsShouldUpdate As Boolean = Await _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowArmSupport)
                Dim customNode As TreeNode = TreeviewHelper.GetCustomProductsNode(TrvIntuneUpdates)
                Dim allCustomVendors As AllCustomVendors = New AllCustomVendors()
                If customNode Is Nothing Then
                    customNode = New TreeNode("All Custom Products")
                    TrvIntuneUpdates.Nodes.Insert(0, customNode)
                Else
                    customNode.Nodes.Clear()
                    customNode.Text = "All Custom Products"
                End If

                ' Uses the tenant's enabled custom updates and its update right-click defaults.
                FillVendorsNode(customNode, allCustomVendors, supportedVendors, tenant.EnabledCustomUpdates, tenant.DefaultRightClickOptionsForCustomIntuneUpdates, False, supportsShouldUpdate, productSelections)

                If customNode.Nodes.Count = 0 Then
                    customNode.Text = "All Custom Products (No custom products found)"
                End If

                TrvIntuneUpdates.UpdateNodesState()
            Else
                ' No vendors leaves the Intune updates custom node cleared.
                ClearCustomIntuneUpdatesNode()
            End If
        End If
    End Function

End Class
End Namespace
