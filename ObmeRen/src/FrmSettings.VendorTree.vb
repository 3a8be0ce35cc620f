' Builds the vendor part of a settings tree, where each vendor node's tag is a clone of a supplied
' vendor and all of them sit under a root tagged with the aggregate vendor object. Each vendor's
' default right-click options come from the defaults dictionary under its name, or else from the
' aggregate's defaults. The "AllVendors" entry, if present, is applied to the aggregate first so
' that it flows down. A per-product step copies vendor defaults onto a product while keeping some
' of the product's earlier choices.
Option Strict On

Imports System.Windows.Forms
Imports Microsoft.Extensions.DependencyInjection
Imports AlroRex
Imports AlroRex.Helpers
Imports AlroRex.Services.Interfaces
Imports AlroRex.Settings
Imports SoltaTo
Imports VellaRix
Imports TordeNia

Imports evlaDex.[Shared].Enums

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits System.Windows.Forms.Form

#Region "Members"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Rebuilds the vendor tree from scratch: any earlier products node is removed, and a new root
    ''' tagged with a fresh AllVelverenVendors holds one node per vendor.
    ''' </summary>
    Private Sub FillVendorsTreeView(targetTreeview As TristateTreeview,
                                    supportedProducts As List(Of Vendor),
                                    enabledProducts As List(Of SearchPattern),
                                    defaultOptions As Dictionary(Of String, RightClickOptions),
                                    displayMetadataState As Boolean,
                                    allowArmSupport As Boolean,
                                    Optional productSelections As IDictionary(Of String, Boolean) = Nothing)

        ' A fresh aggregate on each call means repeated rebuilds never carry vendors over from an
        ' earlier fill.
        Dim allVendors As New AllVelverenVendors
        ' An "AllVendors" entry replaces the aggregate defaults. Without it, the defaults that
        ' AllVelverenVendors starts with are kept.
        If defaultOptions.ContainsKey("AllVendors") Then
            allVendors.DefaultRightClickOptions = defaultOptions.Item("AllVendors")
        End If

        ' The tree stays hidden while nodes are removed and added, and is shown again only after
        ' the loop and the settings save.
        targetTreeview.Hide()
        ' An earlier products node is found and removed first, so calling this again replaces the
        ' root instead of adding a second one.
        Dim rootCleanupNode As TreeNode = TreeviewHelper.GetRallaTixProductsNode(targetTreeview)
        If rootCleanupNode IsNot Nothing Then
            rootCleanupNode.Remove()
        End If

        ' Nodes.Add returns the index of the new node, which is used to fetch that node back as
        ' the root.
        Dim rootNode As TreeNode = targetTreeview.Nodes(targetTreeview.Nodes.Add(New TreeNode(_allProductsNodeText)))
        rootNode.Tag = allVendors

        For Each supportedProduct In supportedProducts
            Try
                ' The vendor is cloned so the options assigned below go onto the tree's copy, not
                ' onto the item in supportedProducts.
                Dim vendor As Vendor = supportedProduct.Clone()
                Dim vendorNode As TreeNode = GetVendorNode(vendor, enabledProducts, displayMetadataState, allowArmSupport, productSelections)

                ' A vendor's own entry wins. Otherwise it gets a clone of the aggregate defaults,
                ' which by now include any "AllVendors" override.
                If defaultOptions.ContainsKey(vendor.Name) Then
                    vendor.DefaultRightClickOptions = defaultOptions.Item(vendor.Name)
                Else
                    vendor.DefaultRightClickOptions = allVendors.DefaultRightClickOptions.Clone()
                End If

                ' Both adds come after every step that can throw, so a vendor that fails earlier
                ' is logged and left out of both the tree and the aggregate, and the loop
                ' continues.
                rootNode.Nodes.Add(vendorNode)
                allVendors.Vendors.Add(vendor)
            Catch ex As Exception
                Logger.Write($"{My.Resources.Err_FillVendorsTreeView}{ex.Message}", Logger.Severity.Errors)
            End Try
        Next

        ' The flag is cleared only when the save succeeds. If the save throws, the error is shown
        ' and the flag stays set, so a later fill tries again.
        If InternalScriptsAdded = True Then
            Try
                _coreSettingsService.SaveCoreSettings(Settings)
                InternalScriptsAdded = False
            Catch ex As Exception
                DisplayExceptionMessage(ex)
            End Try
        End If

        targetTreeview.Show()

        ' This runs once the whole tree exists and is visible, so it covers every vendor node just
        ' added.
        targetTreeview.UpdateNodesState()

        rootNode.Expand()
        targetTreeview.SelectedNode = rootNode
    End Sub

    ''' <summary>
    ''' Does the same vendor fill as FillVendorsTreeView, but into a node and aggregate that the
    ''' caller supplies. It does no hiding, root removal, showing, expanding or selection, and it
    ''' appends to whatever Vendors the given aggregate already holds.
    ''' </summary>
    Private Sub FillVendorsNode(rootNode As TreeNode,
                                allVendors As AllVendors,
                                supportedProducts As IEnumerable(Of Vendor),
                                enabledProducts As List(Of SearchPattern),
                                defaultOptions As Dictionary(Of String, RightClickOptions),
                                displayMetadata As Boolean,
                                allowArmSupport As Boolean,
                                Optional productSelections As IDictionary(Of String, Boolean) = Nothing)

        If defaultOptions.ContainsKey("AllVendors") Then
            allVendors.DefaultRightClickOptions = defaultOptions.Item("AllVendors")
        End If

        ' The tag is set before the loop, so the node points to the caller's aggregate even if
        ' every vendor fails.
        rootNode.Tag = allVendors

        For Each supportedProduct In supportedProducts
            Try
                Dim vendor As Vendor = supportedProduct.Clone()
                Dim vendorNode As TreeNode = GetVendorNode(vendor, enabledProducts, displayMetadata, allowArmSupport, productSelections)

                If defaultOptions.ContainsKey(vendor.Name) Then
                    vendor.DefaultRightClickOptions = defaultOptions.Item(vendor.Name)
                Else
                    vendor.DefaultRightClickOptions = allVendors.DefaultRightClickOptions.Clone()
                End If

                rootNode.Nodes.Add(vendorNode)
                allVendors.Vendors.Add(vendor)
            Catch ex As Exception
                Logger.Write($"{My.Resources.Err_FillVendorsTreeView}{ex.Message}", Logger.Severity.Errors)
            End Try
        Next

        If InternalScriptsAdded = True Then
            Try
                _coreSettingsService.SaveCoreSettings(Settings)
            Catch ex As Exception
                DisplayExceptionMessage(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Overwrites a product's right-click options with its vendor's defaults. A snapshot taken
    ''' first keeps a product's enabled install behaviour, its own SCCM folder and its own Intune
    ''' assignments.
    ''' </summary>
    Private Sub ApplyVendorOptionToSingleProduct(ByRef selectedVendor As Vendor, ByRef selectedProduct As Product)

        Dim cloneProductSettings As RightClickOptions = selectedProduct.RightClickOptions.Clone()
        selectedProduct.RightClickOptions.MetaData = selectedVendor.DefaultRightClickOptions.MetaData
        ' The first match wins. For example, with a vendor policy of Kill and an empty kill list,
        ' the first three tests fail; the product gets Skip if McpDefaultEnabled is set, or
        ' otherwise a clone of the vendor's Kill policy. The first two branches change only Policy
        ' on the product's existing object, while the others replace the whole object.
        If selectedVendor.DefaultRightClickOptions.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Kill AndAlso Not String.IsNullOrEmpty(selectedProduct.KillProcessList) Then
            selectedProduct.RightClickOptions.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Kill
        ElseIf selectedVendor.DefaultRightClickOptions.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip AndAlso Not String.IsNullOrEmpty(selectedProduct.SkipProcessList) Then
            selectedProduct.RightClickOptions.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip
        ElseIf selectedVendor.DefaultRightClickOptions.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.None AndAlso Not String.IsNullOrEmpty(selectedProduct.KillProcessList) Then
            selectedProduct.RightClickOptions.BlockingProcessManagementPolicy = selectedVendor.DefaultRightClickOptions.BlockingProcessManagementPolicy.Clone()
        ElseIf selectedProduct.McpDefaultEnabled Then
            selectedProduct.RightClickOptions.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip
        Else
            selectedProduct.RightClickOptions.BlockingProcessManagementPolicy = selectedVendor.DefaultRightClickOptions.BlockingProcessManagementPolicy.Clone()
        End If

        ' Each of these two flags is on only when the product has something to act on (a shortcut
        ' file name, or at least one self-updater action) and the vendor has it on.
        selectedProduct.RightClickOptions.IsDeleteShortCutEnabled = Not String.IsNullOrEmpty(selectedProduct.ShortcutFileName) AndAlso selectedVendor.DefaultRightClickOptions.IsDeleteShortCutEnabled
        selectedProduct.RightClickOptions.IsDisableSelfUpdaterEnabled = selectedProduct.SelfUpdaterActions.Count > 0 AndAlso selectedVendor.DefaultRightClickOptions.IsDisableSelfUpdaterEnabled
        ' Products that do not support logging keep their current logging options.
        If selectedProduct.SupportsLogging Then
            selectedProduct.RightClickOptions.LoggingOptions = selectedVendor.DefaultRightClickOptions.LoggingOptions
        End If
        ' Only products that are not enabled can inherit the exclusion; for enabled products this
        ' is always False.
        selectedProduct.RightClickOptions.ExcludedFromAutoEnroll = Not selectedProduct.Enabled AndAlso selectedVendor.DefaultRightClickOptions.ExcludedFromAutoEnroll

        selectedProduct.ResolveUserExperience(selectedVendor.DefaultRightClickOptions)

        ' Install behaviour cannot be turned off this way: if the product had it on, it stays on,
        ' and otherwise it takes the vendor's value.
        If cloneProductSettings.EnableInstallBehavior Then
            selectedProduct.RightClickOptions.EnableInstallBehavior = True
        Else
            selectedProduct.RightClickOptions.EnableInstallBehavior = selectedVendor.DefaultRightClickOptions.EnableInstallBehavior
        End If

        ' A folder the product already had is restored from the snapshot, and only an empty or
        ' blank one falls back to the vendor's folder.
        If Not String.IsNullOrWhiteSpace(cloneProductSettings.SccmFolder) Then
            RestoreConfigMgrFolder(cloneProductSettings, selectedProduct.RightClickOptions)
        Else
            selectedProduct.RightClickOptions.SccmFolder = selectedVendor.DefaultRightClickOptions.SccmFolder
        End If

        ' Assignments start from the vendor's set, and each earlier product assignment is added
        ' back unless one with the same target group is already there. For example, vendor {A} and
        ' product {A, B} give the vendor's A plus the product's B.
        selectedProduct.RightClickOptions.IntuneAssignments = selectedVendor.DefaultRightClickOptions.IntuneAssignments.Clone()
        For Each intuneAfterInstallAssignments In cloneProductSettings.IntuneAssignments.Items
            Dim hasTargetGroup As Boolean = False
            For Each app In selectedProduct.RightClickOptions.IntuneAssignments.Items
                If app.IsSameTargetGroup(intuneAfterInstallAssignments) Then
                    hasTargetGroup = True
                    Exit For
                End If
            Next
            If hasTargetGroup = False Then
                selectedProduct.RightClickOptions.IntuneAssignments.Items.Add(intuneAfterInstallAssignments)
            End If
        Next

        ' These lists are cleared before refilling, so the product ends up with exactly the
        ' vendor's IDs rather than a merge with its own.
        selectedProduct.RightClickOptions.IntuneCategoryIDs.Clear()
        selectedProduct.RightClickOptions.IntuneCategoryIDs.AddRange(selectedVendor.DefaultRightClickOptions.IntuneCategoryIDs)
        selectedProduct.RightClickOptions.IntuneAppEspIDs.Clear()
        selectedProduct.RightClickOptions.IntuneAppEspIDs.AddRange(selectedVendor.DefaultRightClickOptions.IntuneAppEspIDs)
        selectedProduct.RightClickOptions.IntuneNamingConvention = selectedVendor.DefaultRightClickOptions.IntuneNamingConvention
        selectedProduct.RightClickOptions.IntuneAppRoleScopeTagIds.Clear()
        selectedProduct.RightClickOptions.IntuneAppRoleScopeTagIds.AddRange(selectedVendor.DefaultRightClickOptions.IntuneAppRoleScopeTagIds)
        selectedProduct.RightClickOptions.SccmRoleScopeTagIDs.Clear()
        selectedProduct.RightClickOptions.SccmRoleScopeTagIDs.AddRange(selectedVendor.DefaultRightClickOptions.SccmRoleScopeTagIDs)
    End Sub

#End Region

End Class
End Namespace
