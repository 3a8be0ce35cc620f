' Builds the settings form's product tree and moves selections between two such trees.
' GetVendorNode turns one vendor's catalog products into a vendor node with one child node per
' product. Each product is matched against the saved search patterns: a match checks the node and
' copies the saved options onto the product. In the other direction, catalog script paths and
' architecture data are written back into the matched pattern, the architecture part through
' RestoreCatalogMetadata. Each node's Tag holds its Product or Vendor. The copy routines ask once
' whether to carry customizations and then enable the source's selected products in the
' destination tree, first under the RallaTix root and then, after a second question, under the
' custom-products root.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports AlroRex.Helpers
Imports AlroRex.UI
Imports PelbeFen
Imports TordeNia
Imports ObmeRen.Enums
Imports ObmeRen.UI
Imports VellaRix
Imports AlroRex.Certificate
Imports AlroRex
Imports AlroRex.UI.Services
Imports AlroRex.UI.Helpers
Imports SoltaTo
Imports TorriLor
Imports evlaDex.[Shared].Enums

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits System.Windows.Forms.Form

#Region "Fields"

#End Region

#Region "Methods"


    ''' <summary>
    ''' Returns an unchecked vendor node whose children are the vendor's products, each matched
    ''' against at most one search pattern. The method mutates each Product and each matched
    ''' SearchPattern in place. It also sets InternalScriptsAdded when a catalog script path or
    ''' argument differs from the saved one. When setMetadataState is True, each product label gets
    ''' a suffix saying whether the product is metadata-only or full content. productSelections maps
    ''' a product id string to its stored coexist choice and may be Nothing or empty.
    ''' </summary>
    Private Function GetVendorNode(ByRef vendor As Vendor, ByRef searchPatterns As List(Of SearchPattern), ByRef setMetadataState As Boolean, allowArmSupport As Boolean, productSelections As IDictionary(Of String, Boolean)) As TreeNode

        Dim categoryNode As New TreeNode(vendor.Name)

        ' Both sets are filled only when a product and a pattern that both carry ids are matched.
        ' They keep one saved pattern from configuring two catalog entries that share an id.
        Dim addedProductIds As New HashSet(Of Guid)
        Dim addedPatternProductIds As New HashSet(Of Guid)

        For Each curProduct In vendor.Products
            Try

                ' A later catalog entry whose id was already consumed by a match is dropped
                ' entirely, not even shown. An entry whose earlier twin found no pattern is still
                ' listed.
                If curProduct.ProductId.HasValue AndAlso addedProductIds.Contains(curProduct.ProductId) Then Continue For

                ' Skip adding product to the settings-UI if target architecture is ARM64 but not allowed
                Dim isElevatedForArm As Boolean? = curProduct.ApplicableArchitectures?.RequirementArchitecture = PelbeFen.Enums.ApplicationRequirementArchitecture.ARM64
                ' isElevatedForArm is Nothing when the product has no architecture data, and
                ' Nothing counts as False here. Such products are therefore always kept, even when
                ' ARM support is off.
                If Not allowArmSupport AndAlso isElevatedForArm Then Continue For

                Dim productNode = GetProductNode(curProduct)

                ' Use existing selections stored in .JSON file if ProductSelections != Nothing
                Dim addCandidate As Boolean = If(productSelections IsNot Nothing AndAlso productSelections.Any AndAlso curProduct.ProductId IsNot Nothing, True, False)
                ' Coexists takes the stored value only when selections exist, the product has an
                ' id and that id's string form is a key; in every other case it is reset to False.
                ' For example, an empty dictionary resets every product to False.
                curProduct.Coexists = If(addCandidate AndAlso productSelections.ContainsKey(curProduct.ProductId.ToString), productSelections(curProduct.ProductId.ToString), False)

                ' Patterns are tried in list order. The first one that matches wins, because of
                ' the Exit For below.
                For Each searchPattern In searchPatterns

                    ' A pattern whose id was already paired with an earlier product of this vendor
                    ' is not offered to later products.
                    If searchPattern.ProductId IsNot Nothing AndAlso addedPatternProductIds.Contains(searchPattern.ProductId) Then Continue For

                    If searchPattern.MatchesProduct(curProduct) Then

                        If curProduct.ProductId.HasValue AndAlso searchPattern.ProductId IsNot Nothing Then

                            addedProductIds.Add(curProduct.ProductId)
                            addedPatternProductIds.Add(searchPattern.ProductId)
                        End If

                        ' The exclusion flag is copied whether or not the pattern excludes the
                        ' product, so an excluded product still shows its saved state.
                        curProduct.RightClickOptions.ExcludedFromAutoEnroll = searchPattern.ExcludedFromAutoEnroll

                        If Not searchPattern.ExcludedFromAutoEnroll Then

                            'check checkbox
                            curProduct.Enabled = True
                            ' Checking any product also checks the vendor node, so a vendor with
                            ' at least one enrolled product starts checked.
                            productNode.Checked = True
                            productNode.StateImageIndex = 1
                            categoryNode.Checked = True

                            ' Update information within the RightClickOptions to the most current version 
                            ' (overwrite from current catalog information)

                            If searchPattern.ApplicableArchitectures IsNot Nothing Then
                                ' The catalog values are cloned before the product's object is
                                ' replaced. The saved pattern supplies the architecture set as a
                                ' whole, but the catalog's requirement and defined architectures
                                ' are put back on top of it. The ARM filter above already used the
                                ' catalog value.
                                Dim catalogProductApplicationArchitectures As ApplicableArchitectures = curProduct.ApplicableArchitectures?.Clone()
                                curProduct.ApplicableArchitectures = searchPattern.ApplicableArchitectures.Clone()
                                If catalogProductApplicationArchitectures IsNot Nothing Then
                                    curProduct.ApplicableArchitectures.RequirementArchitecture = catalogProductApplicationArchitectures.RequirementArchitecture
                                    curProduct.ApplicableArchitectures.DefinedApplicableArchitectures = catalogProductApplicationArchitectures.DefinedApplicableArchitectures
                                End If
                            End If

                            curProduct.RightClickOptions.PreCommand = searchPattern.PreCommand
                            curProduct.RightClickOptions.PreCommandArgument = searchPattern.PreCommandArgument
                            curProduct.RightClickOptions.PreCommandUninstall = searchPattern.PreCommandUninstall
                            curProduct.RightClickOptions.PreCommandArgumentUninstall = searchPattern.PreCommandArgumentUninstall
                            curProduct.RightClickOptions.RunPreScriptBeforeSkipOrKill = searchPattern.RunPreScriptBeforeSkipOrKill
                            curProduct.RightClickOptions.RunPreScriptBeforeSkipOrKillUninstall = searchPattern.RunPreScriptBeforeSkipOrKillUninstall
                            curProduct.RightClickOptions.AbortOnPreScriptFail = searchPattern.AbortOnPreScriptFail
                            curProduct.RightClickOptions.AbortOnPreScriptFailUninstall = searchPattern.AbortOnPreScriptFailUninstall
                            curProduct.RightClickOptions.BlockingProcessManagementPolicy = searchPattern.BlockingProcessManagementPolicy
                            curProduct.RightClickOptions.PostCommand = searchPattern.PostCommand
                            curProduct.RightClickOptions.PostCommandArgument = searchPattern.PostCommandArgument
                            curProduct.RightClickOptions.PostCommandUninstall = searchPattern.PostCommandUninstall
                            curProduct.RightClickOptions.PostCommandArgumentUninstall = searchPattern.PostCommandArgumentUninstall

                            For Each returnCode In searchPattern.ReturnCodes

                                ' Saved return codes are merged into the product's list rather
                                ' than replacing it. An entry counts as present only when code,
                                ' type and customer-defined flag all match, so the same code with a
                                ' different type gets a second entry.
                                If Not curProduct.RightClickOptions.ReturnCodes.Exists(Function(returnCodeEntry) returnCodeEntry.Code = returnCode.Code AndAlso
                                                                                                                 returnCodeEntry.Type = returnCode.Type AndAlso
                                                                                                                 returnCodeEntry.IsCustomerDefined = returnCode.IsCustomerDefined) Then

                                    curProduct.RightClickOptions.ReturnCodes.Add(returnCode)

                                End If
                            Next

                            ' Only a non-empty shortcut file name in the pattern turns on shortcut
                            ' deletion; an empty or null name turns it off.
                            curProduct.RightClickOptions.IsDeleteShortCutEnabled = Not String.IsNullOrEmpty(searchPattern.ShortcutFileName)
                            ' Self-updater disabling is on as soon as the pattern lists at least
                            ' one self-updater action.
                            curProduct.RightClickOptions.IsDisableSelfUpdaterEnabled = searchPattern.SelfUpdaterActions.Count() <> 0
                            curProduct.RightClickOptions.LoggingOptions = searchPattern.GetLoggingOptions()
                            curProduct.RightClickOptions.CustomizedKillProcessList = searchPattern.CustomizedKillProcessList
                            curProduct.RightClickOptions.CustomizedSkipProcessList = searchPattern.CustomizedSkipProcessList
                            curProduct.IsRecommendedPreScriptAccepted = searchPattern.IsRecommendedPreScriptAccepted
                            curProduct.RecommendedPreScriptSkipOnBadExit = searchPattern.RecommendedPreScriptSkipOnBadExit
                            curProduct.RequiredPreScriptSkipOnBadExit = searchPattern.RequiredPreScriptSkipOnBadExit
                            curProduct.IsRecommendedPostScriptAccepted = searchPattern.IsRecommendedPostScriptAccepted
                            curProduct.RightClickOptions.AdditionalArg = searchPattern.AdditionalArg
                            curProduct.RightClickOptions.TransformFile = searchPattern.TransformFile
                            curProduct.RightClickOptions.CabTransformFile = searchPattern.CabTransformFile
                            curProduct.RightClickOptions.MetaData = searchPattern.MetaData
                            curProduct.RightClickOptions.AdditionalFiles.Replace(searchPattern.AdditionalFiles)
                            curProduct.RightClickOptions.AdditionalFolders.Replace(searchPattern.AdditionalFolders)
                            curProduct.RightClickOptions.MaxRuntime = searchPattern.MaxRuntime
                            curProduct.RightClickOptions.EstimatedRuntime = searchPattern.EstimatedRuntime

                            ' Apply settings for product-installed behavior
                            If curProduct.InstallationBehavior = ScriptRunnerEnums.InstallationBehavior.System Then

                                ' Optimal behavior [ConfigMgr-default]
                                curProduct.RightClickOptions.ConfigMgrAllowUserInteraction = True
                                ' System-wide installs ignore the saved interaction, behavior and
                                ' logon settings and always get these fixed values. Only other
                                ' behaviors take them from the pattern.
                                curProduct.RightClickOptions.AppInstallBehavior = ScriptRunnerEnums.InstallationBehavior.System
                                curProduct.RightClickOptions.ConfigMgrAppLogonRequirement = PelbeFen.Enums.LogonRequirement.LoggedOnOrOff
                            Else

                                ' > Loading settings from .json (= [searchPattern] here)
                                curProduct.RightClickOptions.ConfigMgrAllowUserInteraction = searchPattern.ConfigMgrAllowUserInteraction
                                curProduct.RightClickOptions.AppInstallBehavior = searchPattern.AppInstallBehavior
                                curProduct.RightClickOptions.ConfigMgrAppLogonRequirement = searchPattern.ConfigMgrAppLogonRequirement
                            End If

                            curProduct.RightClickOptions.ConfigMgrAppProgramVisibility = searchPattern.ConfigMgrAppProgramVisibility
                            curProduct.RightClickOptions.ConfigMgrAppRestartBehavior = searchPattern.ConfigMgrAppRestartBehavior
                            curProduct.RightClickOptions.EnableInstallBehavior = searchPattern.SetInstallBehavior
                            curProduct.RightClickOptions.SccmAppUpdateMode = searchPattern.SccmAppUpdateMode
                            ' Retention settings move as a group and only when all three nullable
                            ' pattern values are present. Otherwise the product keeps whatever
                            ' retention values it already had.
                            If searchPattern.EnableSccmAppRetention IsNot Nothing AndAlso searchPattern.SccmAppRetentionRange IsNot Nothing AndAlso searchPattern.SccmAppRetentionDeleteDeployments IsNot Nothing Then
                                curProduct.RightClickOptions.EnableSccmAppRetention = searchPattern.EnableSccmAppRetention
                                curProduct.RightClickOptions.SccmAppRetentionRange = searchPattern.SccmAppRetentionRange
                                curProduct.RightClickOptions.SccmAppRetentionRemoveAdminCategories = searchPattern.SccmAppRetentionRemoveAdminCategories
                                curProduct.RightClickOptions.SccmAppRetentionDeleteDeployments = searchPattern.SccmAppRetentionDeleteDeployments
                            End If
                            curProduct.RightClickOptions.SccmFolder = searchPattern.SccmFolder
                            ' Both display info collections need at least one entry. If either is
                            ' empty, the index throws, the Catch below logs it, and this product
                            ' is left out of the vendor node.
                            curProduct.DisplayInfoCollection(0).CustomLocalizedDescription = searchPattern.DisplayInfoCollection(0).CustomLocalizedDescription
                            curProduct.DisplayInfoCollection(0).CustomLocalizedIcon = searchPattern.DisplayInfoCollection(0).CustomLocalizedIcon
                            curProduct.DisplayInfoCollection(0).CustomLocalizedName = searchPattern.DisplayInfoCollection(0).CustomLocalizedName
                            curProduct.RightClickOptions.CustomName = searchPattern.CustomName
                            curProduct.RightClickOptions.EnforceIntuneAssignments = searchPattern.EnforceIntuneAssignments
                            curProduct.RightClickOptions.IntuneAssignments.Items.Replace(searchPattern.IntuneAssignments.Items)
                            curProduct.RightClickOptions.PublishingOptionsOverride = searchPattern.PublishingOptionsOverride
                            curProduct.RightClickOptions.IntuneCategoryIDs.Replace(searchPattern.IntuneCategoryIDs)
                            curProduct.RightClickOptions.IntuneAppEspIDs.Replace(searchPattern.IntuneAppEspIDs)

                            ' Role scope tags are replaced only when the saved list has at least
                            ' one entry other than "0". An empty list, or one holding only "0",
                            ' leaves the product's current tags in place.
                            If searchPattern.IntuneAppRoleScopeTagIDs.Any(Function(t) t <> "0") Then

                                curProduct.RightClickOptions.IntuneAppRoleScopeTagIds.Replace(searchPattern.IntuneAppRoleScopeTagIDs)
                            End If

                            curProduct.RightClickOptions.IntuneNamingConvention = searchPattern.IntuneNamingConvention
                            curProduct.RightClickOptions.SccmAdminCategories.Replace(searchPattern.SccmAdminCategories)
                            curProduct.RightClickOptions.SccmUserCategories.Replace(searchPattern.SccmUserCategories)
                            curProduct.RightClickOptions.SccmEnforceRoleScopeTags = searchPattern.SccmEnforceRoleScopeTags
                            curProduct.RightClickOptions.SccmRoleScopeTagIDs.Replace(searchPattern.SccmAppRoleScopeTagIds)
                            curProduct.RightClickOptions.IsFeatured = searchPattern.IsFeatured

                            'Both recommended and required scripts should exist, otherwise we should leave the scripts out. We should also check for version mismatches.
                            If Not String.IsNullOrEmpty(curProduct.RecommendedPreScriptPath) AndAlso searchPattern.IsRecommendedPreScriptAccepted Then

                                If (Not searchPattern.RecommendedPreScriptPath.Equals(curProduct.RecommendedPreScriptPath, StringComparison.InvariantCultureIgnoreCase)) Then

                                    searchPattern.RecommendedPreScriptPath = curProduct.RecommendedPreScriptPath
                                    Logger.Write($"Opted-in for recommended Pre-script {searchPattern.RecommendedPreScriptPath} for {curProduct.Name}.", Logger.Severity.Information)

                                    ' Set on any catalog difference. It stays True for the rest of
                                    ' the form's use, because nothing in this method clears it.
                                    InternalScriptsAdded = True
                                End If


                                If (Not searchPattern.RecommendedPreScriptArgument.Equals(curProduct.RecommendedPreScriptArgument, StringComparison.InvariantCultureIgnoreCase)) Then

                                    searchPattern.RecommendedPreScriptArgument = curProduct.RecommendedPreScriptArgument
                                    Logger.Write($"Configured arguments for recommended pre-script: {searchPattern.RecommendedPreScriptArgument} for {curProduct.Name}.", Logger.Severity.Information)

                                    InternalScriptsAdded = True
                                End If

                            End If

                            If Not String.IsNullOrEmpty(curProduct.RecommendedPostScriptPath) AndAlso searchPattern.IsRecommendedPostScriptAccepted Then

                                If (Not searchPattern.RecommendedPostScriptPath.Equals(curProduct.RecommendedPostScriptPath, StringComparison.InvariantCultureIgnoreCase)) Then

                                    searchPattern.RecommendedPostScriptPath = curProduct.RecommendedPostScriptPath
                                    Logger.Write($"Opted-in for recommended Post-script {searchPattern.RecommendedPostScriptPath} for {curProduct.Name}.", Logger.Severity.Information)

                                    InternalScriptsAdded = True
                                End If


                                If (Not searchPattern.RecommendedPostScriptArgument.Equals(curProduct.RecommendedPostScriptArgument, StringComparison.InvariantCultureIgnoreCase)) Then

                                    searchPattern.RecommendedPostScriptArgument = curProduct.RecommendedPostScriptArgument
                                    Logger.Write($"Configured arguments for recommended post-script: {searchPattern.RecommendedPostScriptArgument} for {curProduct.Name}.", Logger.Severity.Information)

                                    InternalScriptsAdded = True
                                End If
                            End If


                            ' Required scripts need no acceptance flag. Any non-empty catalog path
                            ' is pushed into the pattern when it differs.
                            If Not String.IsNullOrEmpty(curProduct.RequiredPreScriptPath) Then
                                If (Not searchPattern.RequiredPreScriptPath.Equals(curProduct.RequiredPreScriptPath, StringComparison.InvariantCultureIgnoreCase)) Then
                                    searchPattern.RequiredPreScriptPath = curProduct.RequiredPreScriptPath

                                    Logger.Write($"Opted-in for required Pre-script {searchPattern.RequiredPreScriptPath} for {curProduct.Name}.", Logger.Severity.Information)
                                    InternalScriptsAdded = True
                                End If

                                If (Not searchPattern.RequiredPreScriptArgument.Equals(curProduct.RequiredPreScriptArgument, StringComparison.InvariantCultureIgnoreCase)) Then

                                    searchPattern.RequiredPreScriptArgument = curProduct.RequiredPreScriptArgument
                                    Logger.Write($"Configured arguments for required pre-script: {searchPattern.RequiredPreScriptArgument} for {curProduct.Name}.", Logger.Severity.Information)

                                    InternalScriptsAdded = True
                                End If
                            End If


                            If Not String.IsNullOrEmpty(curProduct.RequiredPostScriptPath) Then
                                If (Not searchPattern.RequiredPostScriptPath.Equals(curProduct.RequiredPostScriptPath, StringComparison.InvariantCultureIgnoreCase)) Then
                                    searchPattern.RequiredPostScriptPath = curProduct.RequiredPostScriptPath

                                    Logger.Write($"Opted-in for required Post-script {searchPattern.RequiredPostScriptPath} for {curProduct.Name}.", Logger.Severity.Information)
                                    InternalScriptsAdded = True
                                End If

                                If (Not searchPattern.RequiredPostScriptArgument.Equals(curProduct.RequiredPostScriptArgument, StringComparison.InvariantCultureIgnoreCase)) Then

                                    searchPattern.RequiredPostScriptArgument = curProduct.RequiredPostScriptArgument
                                    Logger.Write($"Configured arguments for required post-script: {searchPattern.RequiredPostScriptArgument} for {curProduct.Name}.", Logger.Severity.Information)

                                    InternalScriptsAdded = True
                                End If

                            End If


                        Else
                            'strikeout ExcludedFromAutoEnroll
                            productNode.NodeFont = _strikeOutFont
                        End If

                        ' Runs for every matched pattern, excluded or not, so the saved pattern
                        ' always carries the current catalog architecture data.
                        RestoreCatalogMetadata(searchPattern, curProduct)

                        Exit For
                    End If
                Next

                ' MetaData here is either the value just copied from a matched pattern or the
                ' product's own value when nothing matched.
                If setMetadataState Then
                    productNode.Text &= If(curProduct.RightClickOptions.MetaData, $" ({My.Resources.Metadata})", $" ({My.Resources.Full_Content})")
                End If
                ' Reached only if nothing above threw, so a failing product is skipped rather than
                ' added half-configured.
                categoryNode.Nodes.Add(productNode)
            Catch ex As Exception
                ' The exception is logged and the loop moves on to the next product, so one bad
                ' product does not stop the vendor node from being built.
                Logger.WriteException("while creating a vendor node:", ex, Logger.Severity.Errors, "", False)
            End Try
        Next

        ' Set after the loop, so the vendor node is returned with its Tag even when no products
        ' were added.
        categoryNode.Tag = vendor

        Return categoryNode

    End Function

    ''' <summary>
    ''' Writes the catalog product's architecture data into the saved pattern, creating the
    ''' pattern's ApplicableArchitectures object if it has none. Nothing happens when the catalog
    ''' product or its architecture data is Nothing.
    ''' </summary>
    Private Sub RestoreCatalogMetadata(searchPattern As SearchPattern, catalogProduct As Product)

        'Restore catalog metadata
        If catalogProduct?.ApplicableArchitectures IsNot Nothing Then
            If searchPattern.ApplicableArchitectures Is Nothing Then searchPattern.ApplicableArchitectures = New ApplicableArchitectures
            searchPattern.ApplicableArchitectures.RequirementArchitecture = catalogProduct.ApplicableArchitectures.RequirementArchitecture
            searchPattern.ApplicableArchitectures.DefinedApplicableArchitectures = catalogProduct.ApplicableArchitectures.DefinedApplicableArchitectures
            ' Supported architectures are taken from the catalog only while the pattern reports
            ' them as not configured, so a user's own choice survives.
            If Not searchPattern.ApplicableArchitectures.IsConfigured() Then searchPattern.ApplicableArchitectures.SupportedArchitectures = catalogProduct.ApplicableArchitectures.SupportedArchitectures
        End If
    End Sub

    ''' <summary>
    ''' The Tag ties the node to its Product, so the tree and the product share the same object.
    ''' </summary>
    Private Function GetProductNode(ByRef product As Product) As TreeNode
        Return New TreeNode(product.Name) With {.Tag = product}
    End Function

    ''' <summary>
    ''' Returns True to allow overwriting when no certificate is found, when it has expired, or when
    ''' reading it throws. For a still-valid certificate, it asks the user and returns True only on
    ''' Yes.
    ''' </summary>
    Private Function WantToOverwriteCertificate() As Boolean

        Try
            Me.Cursor = Cursors.WaitCursor
            Dim coreCert As Security.Cryptography.X509Certificates.X509Certificate2 = CertManager.GetCodeSigningCertificateFromWsus

            If coreCert IsNot Nothing Then
                ' The wait cursor is cleared before the dialog can appear. The return statements
                ' inside this block skip the reset further down.
                Me.Cursor = Cursors.Default
                ' CInt rounds the fractional day count to the nearest integer, and halves go to
                ' the even value. For example, 0.4 days gives 0 and counts as expired without
                ' asking, 0.5 gives 0, and 1.5 gives 2.
                Dim daysUntilExpiration As Integer = CInt(coreCert.NotAfter.Subtract(Date.Now).TotalDays)

                If daysUntilExpiration <= 0 Then
                    Return True
                Else
                    Return _messageDialogService.ShowQuestion($"{My.Resources.Info_CertificateStillValidFor}{daysUntilExpiration.ToString} days.{vbNewLine}{My.Resources.Info_SureToOverwrite}", "Overwrite Current Certificate?", PelbeFen.Enums.MessageDialogButton.YesNo) = PelbeFen.Enums.MessageDialogResult.Yes
                End If

            End If
        Catch
            'Logging is handled in the corresponding function
        End Try

        ' Reached when no certificate came back or the lookup threw, and it restores the cursor
        ' the Try set.
        Me.Cursor = Cursors.Default
        Return True

    End Function

    ''' <summary>
    ''' Only warns; the caller carries on whatever TestCertManagement returns. Without a ConfigMgr
    ''' connection (WSUS alone) there is nothing to ask.
    ''' </summary>
    Private Sub ConfigMgrManagesCertificate()

        ' AndAlso short-circuits, so TestCertManagement is queried only once a connection exists.
        If _configMgrService.IsConnected() AndAlso _configMgrService.TestCertManagement Then

            _messageDialogService.ShowWarning(My.Resources.Info_ConfigMgrManagesCertificate, "ConfigMgr Certificate Management", PelbeFen.Enums.MessageDialogButton.OK)

        End If

    End Sub

    ''' <summary>
    ''' Collapses the whole tree, then selects and scrolls to the first root node. An empty tree
    ''' makes Nodes(0) throw, and that exception is swallowed, leaving the tree collapsed with
    ''' nothing selected.
    ''' </summary>
    Private Sub CollapseProducts(ByRef trv As TreeView)

        Try
            trv.CollapseAll()
            ' Assigning SelectedNode moves the selection to the first root even if a deeper node
            ' was selected before.
            trv.SelectedNode = trv.Nodes(0)
            trv.Select()
            If trv.SelectedNode IsNot Nothing Then
                trv.SelectedNode.EnsureVisible()
                'Force item to stay green.
            End If
            trv.Select()

        Catch
            'wasn't able to scroll down.
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors CollapseProducts but expands every node before selecting and revealing the first
    ''' root. An empty tree is again handled silently by the Catch.
    ''' </summary>
    Private Sub ExpandProducts(ByRef trv As TreeView)

        Try
            trv.ExpandAll()
            trv.SelectedNode = trv.Nodes(0)
            trv.Select()
            If trv.SelectedNode IsNot Nothing Then
                trv.SelectedNode.EnsureVisible()
                'Force item to stay green.
            End If
            trv.Select()

        Catch
            'wasn't able to scroll down.
        End Try

    End Sub

    ''' <summary>
    ''' The first answer controls the whole copy. Cancel stops before anything changes. Yes copies
    ''' customizations and then enables the selected products. No only enables the selected products
    ''' in the destination.
    ''' </summary>
    Private Sub CopySelectedProducts(sourceTreeview As TristateTreeview, destinationTreeview As TristateTreeview)

        Dim retValue As PelbeFen.Enums.MessageDialogResult = _messageDialogService.ShowQuestion(My.Resources.CopyCustomOptions, String.Empty, PelbeFen.Enums.MessageDialogButton.YesNoCancel)

        If retValue = PelbeFen.Enums.MessageDialogResult.Cancel Then Return

        ' Resolved once and passed to every copy and enable step below.
        Dim resolvedProductType As PelbeFen.Enums.ProductType = ResolveProductType()

        Dim sourceTreeviewRallaTix_Root = TreeviewHelper.GetRallaTixProductsNode(sourceTreeview)
        Dim destinationTreeviewRallaTix_Root = TreeviewHelper.GetRallaTixProductsNode(destinationTreeview)

        ' The RallaTix part runs only when both trees have that root.
        If sourceTreeviewRallaTix_Root IsNot Nothing AndAlso destinationTreeviewRallaTix_Root IsNot Nothing Then

            'copy RallaTix-Products now
            Dim candidatesVELVEREN = GetInstallableCandidates(sourceTreeviewRallaTix_Root)

            If retValue = PelbeFen.Enums.MessageDialogResult.Yes Then
                CopySelectedProductsCustomization(sourceTreeviewRallaTix_Root, destinationTreeviewRallaTix_Root, resolvedProductType)
            End If

            ' The last argument tells EnableProducts whether customizations were copied, that is,
            ' whether the answer was Yes.
            EnableProducts(candidatesVELVEREN, destinationTreeviewRallaTix_Root, resolvedProductType, retValue = PelbeFen.Enums.MessageDialogResult.Yes)
        End If

        Dim sourceTreeviewCustomProductsNode = TreeviewHelper.GetCustomProductsNode(sourceTreeview)
        Dim destinationTreeviewCustomProductsNode = TreeviewHelper.GetCustomProductsNode(destinationTreeview)

        ' Custom products are offered only when both trees have the custom-products root and each
        ' has at least one child. The extra question below can skip this part alone.
        If sourceTreeviewCustomProductsNode IsNot Nothing AndAlso sourceTreeviewCustomProductsNode.Nodes.Count > 0 AndAlso destinationTreeviewCustomProductsNode IsNot Nothing AndAlso destinationTreeviewCustomProductsNode.Nodes.Count > 0 Then

            'copy CustomProducts now
            If _messageDialogService.ShowQuestion(My.Resources.CopyCustomProducts, String.Empty, PelbeFen.Enums.MessageDialogButton.YesNo) = PelbeFen.Enums.MessageDialogResult.Yes Then

                Dim candidatesCustomProducts = GetInstallableCandidates(sourceTreeviewCustomProductsNode)

                If retValue = PelbeFen.Enums.MessageDialogResult.Yes Then
                    ' This call resolves the product type again instead of passing the value kept
                    ' in resolvedProductType.
                    CopySelectedProductsCustomization(sourceTreeviewCustomProductsNode, destinationTreeviewCustomProductsNode, ResolveProductType)
                End If

                EnableProducts(candidatesCustomProducts, destinationTreeviewCustomProductsNode, resolvedProductType, retValue = PelbeFen.Enums.MessageDialogResult.Yes)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Asks the same Yes/No/Cancel question and runs the same RallaTix-then-custom-products
    ''' sequence as CopySelectedProducts. Cancel stops the copy, and Yes also copies customizations
    ''' before enabling.
    ''' </summary>
    Private Sub CopySelectedProductsFiltered(sourceTreeview As TristateTreeview, destinationTreeview As TristateTreeview)

        Dim retValue As PelbeFen.Enums.MessageDialogResult = _messageDialogService.ShowQuestion(My.Resources.CopyCustomOptions, String.Empty, PelbeFen.Enums.MessageDialogButton.YesNoCancel)

        If retValue = PelbeFen.Enums.MessageDialogResult.Cancel Then Return

        Dim resolvedProductType As PelbeFen.Enums.ProductType = ResolveProductType()

        Dim sourceTreeviewRallaTix_Root = TreeviewHelper.GetRallaTixProductsNode(sourceTreeview)
        Dim destinationTreeviewRallaTix_Root = TreeviewHelper.GetRallaTixProductsNode(destinationTreeview)

        ' Skipped when either tree has no RallaTix root. The custom-products part below still runs
        ' on its own conditions.
        If sourceTreeviewRallaTix_Root IsNot Nothing AndAlso destinationTreeviewRallaTix_Root IsNot Nothing Then

            'copy RallaTix-Products now
            Dim candidatesVELVEREN = GetInstallableCandidates(sourceTreeviewRallaTix_Root)

            If retValue = PelbeFen.Enums.MessageDialogResult.Yes Then
                CopySelectedProductsCustomization(sourceTreeviewRallaTix_Root, destinationTreeviewRallaTix_Root, resolvedProductType)
            End If

            ' Enables the source candidates in the destination and passes whether customizations
            ' were copied.
            EnableProducts(candidatesVELVEREN, destinationTreeviewRallaTix_Root, resolvedProductType, retValue = PelbeFen.Enums.MessageDialogResult.Yes)
        End If

        Dim sourceTreeviewCustomProductsNode = TreeviewHelper.GetCustomProductsNode(sourceTreeview)
        Dim destinationTreeviewCustomProductsNode = TreeviewHelper.GetCustomProductsNode(destinationTreeview)

        ' Both custom-products roots must exist and be non-empty before the second confirmation is
        ' shown.
        If sourceTreeviewCustomProductsNode IsNot Nothing AndAlso sourceTreeviewCustomProductsNode.Nodes.Count > 0 AndAlso destinationTreeviewCustomProductsNode IsNot Nothing AndAlso destinationTreeviewCustomProductsNode.Nodes.Count > 0 Then

            'copy CustomProducts now
            If _messageDialogService.ShowQuestion(My.Resources.CopyCustomProducts, String.Empty, PelbeFen.Enums.MessageDialogButton.YesNo) = PelbeFen.Enums.MessageDialogResult.Yes Then

                Dim candidatesCustomProducts = GetInstallableCandidates(sourceTreeviewCustomProductsNode)

                If retValue = PelbeFen.Enums.MessageDialogResult.Yes Then
                    CopySelectedProductsCustomization(sourceTreeviewCustomProductsNode, destinationTreeviewCustomProductsNode, ResolveProductType)
                End If

                ' Runs after an optional customization copy. It uses the product type resolved at
                ' the start, while the copy above resolves it afresh.
                EnableProducts(candidatesCustomProducts, destinationTreeviewCustomProductsNode, resolvedProductType, retValue = PelbeFen.Enums.MessageDialogResult.Yes)

            End If

        End If

    End Sub
#End Region

End Class
End Namespace
