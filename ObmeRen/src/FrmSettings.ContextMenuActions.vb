' Handles clicks on the catalog tree's right-click menu in the settings form, dispatching on the
' clicked item's Name to per-action helpers for the node under the menu. A click first resolves
' the selected node and its catalog type and stops if the node has no Tag. Otherwise it derives
' the package source, the product type and, for the two Intune product types only, the selected
' tenant's Id, and passes these to most helpers. The node's Tag sets the scope: a Product, a
' Vendor or the AllVendors root, and most actions have one branch for each. Pause, republish,
' publish now and recreate detection first ask to save unsaved selections through ApplySettings,
' while in-place edits set HasChanged; any exception that escapes a branch is logged.
Imports Microsoft.Extensions.Hosting
Imports SelviNo
Imports PelbeFen
Imports PelbeFen.Enums
Imports VellaRix
Imports TordeNia
Imports TordeNia.Intune
Imports My.Resources
Imports ObmeRen.FrmSettings
Imports CalteVan.ViewModel
Imports CalteVan.View
Imports CalteVan.View.Intune
Imports CalteVan.ViewModel.Intune
Imports evlaDex.Shared.Models

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits Form

    ''' <summary>
    ''' Runs as an Async Sub event handler, so the menu never waits for it. In the branches that
    ''' Await ApplySettings, the rest of that branch resumes after the save with the same local
    ''' values it had before.
    ''' </summary>
    Private Async Sub ctxMnuRules_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ctxMnuRules.ItemClicked
        ' The single outer Try means a failure in any branch, including the awaited save, ends the
        ' handler and is only logged. Branches that call the SetRepublishProduct, SetPublishNow
        ' and SetRecreateDetection helpers wrap them in their own inner Try so those errors are
        ' shown through DisplayExceptionMessage.
        Try
            ' The cast assumes every item on this menu is a ToolStripMenuItem. Its Name is what
            ' the Select Case below matches against the form's name fields.
            Dim clickedItem = CType(e.ClickedItem, ToolStripMenuItem)


            ' Retrieve Required Selected TreeNode
            Dim selectedTreeNode As TreeNode = Nothing
            ' Declared without a value. SelectedCatalogType is expected to fill both this and
            ' selectedTreeNode. The catalog type later chooses the republish prompts and is handed
            ' to the logging, script, requirements and assignment helpers.
            Dim CatalogType As SupportedProductTarget
            ' Retrieve Reference Selected Node
            SelectedCatalogType(selectedTreeNode, CatalogType)

            ' Only tagged nodes carry a Product, Vendor or AllVendors object, so a node without a
            ' Tag has nothing to act on and the click is ignored.
            If selectedTreeNode.Tag Is Nothing Then Exit Sub

            ' The package source comes from the node and the product type from the form's current
            ' state. Together with tenantId, these key the per-product flags read through
            ' _coreSettingsService further down.
            Dim selectedPackageSource = ResolvePackageSource(selectedTreeNode)
            Dim selectedProductType = ResolveProductType()
            ' The selected tenant is read only for IntuneApp and IntuneUpdate. Every other product
            ' type passes Nothing as the tenant to the flag lookups and setters.
            Dim tenantId As Guid = If((selectedProductType = Enums.ProductType.IntuneApp OrElse selectedProductType = Enums.ProductType.IntuneUpdate), tenantMgr.SelectedTenant.Id, Nothing)
            ' Each Case compares the item's Name to a form field. A Name that matches none of them
            ' falls through, and the click does nothing.
            Select Case clickedItem.Name

                Case _learnMoreAboutRightClick
                    ' Nearly every case hides the menu before starting any dialog, process or
                    ' helper, so the menu does not stay open over what follows.
                    ctxMnuRules.Hide()
                    ' Opens the help page that describes these right-click options in a separate
                    ' process.
                    StartNewProcess("https://docs.example/ui-doc-custom-right-click-options")

                Case _showAllUpdatesInTheCatalog
                    ctxMnuRules.Hide()
                    ' Passes the node itself rather than its Tag, so the helper works from the
                    ' node.
                    DisplaySelectedProductUpdate(selectedTreeNode)

                Case _showApplicabilityRules
                    ctxMnuRules.Hide()
                    'Product Applicability Rules
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' Only products have applicability rules here. Vendor and AllVendors nodes
                        ' are ignored for this item.
                        DisplaySelectedProductApplicabilityRules(selectedProduct)
                    End If

                Case _ProductPause
                    ctxMnuRules.Hide()
                    'Product right-click option to pause product updates

                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' Flags are looked up by product type, package source, product id and
                        ' tenant. The same product under another source or tenant therefore has
                        ' separate flags.
                        Dim productFlags = _coreSettingsService.GetProductFlags(selectedProductType, selectedPackageSource, selectedProduct.ProductId, tenantId)
                        ' IsSelected False means the product's selection has not been saved yet.
                        ' The user must save first, and answering No leaves the Select without
                        ' opening the pause view.
                        If Not productFlags.IsSelected Then

                            ' Check for changes in the tree
                            If _messageDialogService.ShowQuestion("You must save before selecting Pause product updates on newly selected products. Would you like to save?",
                                                                  "Save Settings?",
                                                                  MessageDialogButton.YesNo) = MessageDialogResult.Yes Then

                                ' Awaited so the save completes before the pause flag is prepared
                                ' and the view is opened.
                                Await ApplySettings()
                            Else

                                Exit Select
                            End If


                        End If

                        ' A missing PauseFlag is replaced by a new one built from the same product
                        ' id, product type, package source and tenant as the lookup. This gives
                        ' the view a flag object to edit; the fourth argument is passed as
                        ' Nothing.
                        If productFlags.PauseFlag Is Nothing Then
                            'If PauseFlag was deleted before it was set to pending delete the fresh produced flag from our collection
                            productFlags.PauseFlag = New PauseFlag(selectedProduct.ProductId, selectedProductType, selectedPackageSource, Nothing, tenantId)
                        End If
                        'Open the Product Pause view for settings
                        Dim view As ProductPauseView = _subFormFactory.CreateProductPauseView(selectedProduct, productFlags.PauseFlag, selectedProductType, selectedPackageSource, tenantId)
                        ' The view is modal and owned by this form, so the tree cannot be used
                        ' until it closes. The view receives the PauseFlag instance held in
                        ' productFlags.
                        view.OwnedBy(Me).ShowDialog()

                    End If


                Case _switchToFullContent
                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        ' Full content has a separate helper for each scope. All three receive the
                        ' node rather than its Tag.
                        SwitchProductToFullContent(selectedTreeNode)
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        SetVendorToFullContent(selectedTreeNode)
                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        SetAllVendorsToFullContent(selectedTreeNode)
                    End If

                    ' Set after the branch so the form treats the tree as modified. The vendor and
                    ' root republish, publish-now and recreate-detection paths check this flag and
                    ' ask to save before continuing.
                    HasChanged = True

                Case _switchToMetadataOnly
                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        ' Unlike the full-content helpers, the metadata-only helpers also receive
                        ' the product type, package source and tenantId, the same keys used for
                        ' product flags.
                        SetProductToMetadataOnly(selectedTreeNode, selectedProductType, selectedPackageSource, tenantId)
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        SetVendorToMetadataOnly(selectedTreeNode, selectedProductType, selectedPackageSource, tenantId)
                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        SetAllVendorsToMetadataOnly(selectedTreeNode, selectedProductType, selectedPackageSource, tenantId)
                    End If

                    HasChanged = True

                Case _ManageBlockingProcesses
                    ctxMnuRules.Hide()


                    ' SetConflictingProcessPolicy is overloaded for each scope. The branch picks
                    ' the overload by the runtime type of the Tag.
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        SetConflictingProcessPolicy(selectedProduct)
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim selectedVendor As Vendor = selectedTreeNode.Tag
                        SetConflictingProcessPolicy(selectedVendor)
                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        Dim selectedAllVendors As AllVendors = selectedTreeNode.Tag
                        SetConflictingProcessPolicy(selectedAllVendors)
                    End If

                ' Adding and managing a command share one handler. ManageScriptCommand receives
                ' the node and catalog type as well as the product.
                Case _addCommand, _manageCommand
                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ManageScriptCommand(selectedProduct, selectedTreeNode, CatalogType)
                    End If


                Case _deleteShortcut
                    ctxMnuRules.Hide()

                    'Product right-click option to delete the shortcut file after installation
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim shortcutProduct As Product = selectedTreeNode.Tag
                        ' For a single product, the option is inverted in place on its
                        ' RightClickOptions without any dialog, and HasChanged records the edit.
                        shortcutProduct.RightClickOptions.IsDeleteShortCutEnabled = Not shortcutProduct.RightClickOptions.IsDeleteShortCutEnabled
                        HasChanged = True
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim shortcutVendor As Vendor = selectedTreeNode.Tag

                        ' Names of the vendor's products that support this action. The list is
                        ' shown in the dialog, and its Count is written into the question text.
                        Dim currentList As List(Of String) = shortcutVendor.GetProductListWithDeleteShortcutSupport()

                        ' The vendor default, not each product, chooses the wording. When deletion
                        ' is currently enabled, the Disable title and
                        ' DontDeleteShortcutAllQuestion are used; otherwise the Enable title and
                        ' DeleteShortcutAllQuestion.
                        Dim isDeleteShortCutEnabled As Boolean = shortcutVendor.DefaultRightClickOptions.IsDeleteShortCutEnabled
                        ' Example: with the vendor default enabled and 5 supporting products, the
                        ' title is the DisableShortcutFileName resource. The text is
                        ' DontDeleteShortcutAllQuestion followed by "There are 5 products that
                        ' support this action." and the pointer to the list.
                        Dim results As Boolean? = _subFormFactory.CreateProductListDialogView(If(isDeleteShortCutEnabled,
                                                                                      My.Resources.DisableShortcutFileName,
                                                                                      My.Resources.EnableShortcutFileName),
                            $"{If(isDeleteShortCutEnabled, My.Resources.DontDeleteShortcutAllQuestion, My.Resources.DeleteShortcutAllQuestion)}
                                {Environment.NewLine}There are {currentList.Count} products that support this action.{Environment.NewLine}{Environment.NewLine}(See supported products below)",
                       currentList).OwnedBy(Me).ShowDialog()


                        ' results is a Boolean?, and VB treats a Nothing nullable as False in an
                        ' If. Closing the dialog without a choice therefore takes the Exit Sub
                        ' path, the same as answering No.
                        If results Then
                            ' A wait cursor is shown while SetDeleteShortcut applies the change
                            ' for the whole vendor, then reset to the default.
                            Cursor = Cursors.WaitCursor
                            SetDeleteShortcut(shortcutVendor)
                            Cursor = Cursors.Default
                            HasChanged = True
                        Else
                            ' Exit Sub has the same effect as Exit Select here, because nothing
                            ' follows the Select inside the Try.
                            Exit Sub
                        End If

                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        ' Same confirm-then-apply flow as the vendor branch, but the product list
                        ' and the default come from the AllVendors root.
                        Dim allVendor = CType(selectedTreeNode.Tag, AllVendors)

                        Dim currentList As List(Of String) = allVendor.GetProductListWithDeleteShortcutSupport()

                        Dim isDeleteShortCutEnabled As Boolean = allVendor.DefaultRightClickOptions.IsDeleteShortCutEnabled

                        Dim results As Boolean? = _subFormFactory.CreateProductListDialogView(If(isDeleteShortCutEnabled,
                                                                                      My.Resources.DisableShortcutFileName,
                                                                                      My.Resources.EnableShortcutFileName),
                            $"{If(isDeleteShortCutEnabled, My.Resources.DontDeleteShortcutAllQuestion, My.Resources.DeleteShortcutAllQuestion)}
                                {Environment.NewLine}There are {currentList.Count} products that support this action.{Environment.NewLine}{Environment.NewLine}(See supported products below)",
                       currentList).OwnedBy(Me).ShowDialog()


                        If results Then
                            Cursor = Cursors.WaitCursor
                            SetDeleteShortcut(allVendor)
                            Cursor = Cursors.Default
                            HasChanged = True
                        Else
                            Exit Sub
                        End If

                    End If

                Case _disableSelfUpdater
                    ctxMnuRules.Hide()
                    'Disable Self-Updater
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' Inverts the product's self-updater option in place. No dialog is shown
                        ' for a single product.
                        selectedProduct.RightClickOptions.IsDisableSelfUpdaterEnabled = Not selectedProduct.RightClickOptions.IsDisableSelfUpdaterEnabled
                        HasChanged = True
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim selectedVendor As Vendor = selectedTreeNode.Tag

                        ' Only products that support a self-updater are listed and counted.
                        Dim currentList As List(Of String) = selectedVendor.GetProductListWithSelfUpdaterSupport()

                        ' The vendor default picks the title and question text.
                        Dim isSelfUpdaterDisabled As Boolean = selectedVendor.DefaultRightClickOptions.IsDisableSelfUpdaterEnabled
                        ' When the default's IsDisableSelfUpdaterEnabled is True, the
                        ' DisableSelfUpdaterTitle and DontDisableSelfUpdaterAllQuestion resources
                        ' are used. Otherwise, EnableSelfUpdaterTitle and
                        ' DisableSelfUpdaterAllQuestion are used.
                        Dim results As Boolean? = _subFormFactory.CreateProductListDialogView(If(isSelfUpdaterDisabled,
                                                                                      My.Resources.DisableSelfUpdaterTitle,
                                                                                      My.Resources.EnableSelfUpdaterTitle),
                                                                          $"{If(isSelfUpdaterDisabled, My.Resources.DontDisableSelfUpdaterAllQuestion, My.Resources.DisableSelfUpdaterAllQuestion)}
                                {Environment.NewLine}There are {currentList.Count} products that support this action.{Environment.NewLine}{Environment.NewLine}(See supported products below)",
                                                                          currentList).OwnedBy(Me).ShowDialog()


                        ' Only an explicit True from the dialog applies SetSelfUpdater. False or
                        ' Nothing leaves the handler without marking a change.
                        If results Then
                            Cursor = Cursors.WaitCursor
                            SetSelfUpdater(selectedVendor)
                            Cursor = Cursors.Default
                            HasChanged = True
                        Else
                            Exit Sub
                        End If

                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        ' Mirror of the vendor branch for the AllVendors root, reading the root's
                        ' default options and product list.
                        Dim allVendor = CType(selectedTreeNode.Tag, AllVendors)

                        Dim currentList As List(Of String) = allVendor.GetProductListWithSelfUpdaterSupport()

                        Dim isSelfUpdaterDisabled As Boolean = allVendor.DefaultRightClickOptions.IsDisableSelfUpdaterEnabled

                        Dim results As Boolean? = _subFormFactory.CreateProductListDialogView(If(isSelfUpdaterDisabled,
                                                                                      My.Resources.DisableSelfUpdaterTitle,
                                                                                      My.Resources.EnableSelfUpdaterTitle),
                                                                          $"{If(isSelfUpdaterDisabled, My.Resources.DontDisableSelfUpdaterAllQuestion, My.Resources.DisableSelfUpdaterAllQuestion)}
                                {Environment.NewLine}There are {currentList.Count} products that support this action.{Environment.NewLine}{Environment.NewLine}(See supported products below)",
                                                                          currentList).OwnedBy(Me).ShowDialog()


                        If results Then
                            Cursor = Cursors.WaitCursor
                            SetSelfUpdater(allVendor)
                            Cursor = Cursors.Default
                            HasChanged = True
                        Else
                            Exit Sub
                        End If

                    End If

                Case _manageLogging
                    ctxMnuRules.Hide()
                    'Log Customization
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag

                        ' Logging has a separate helper for each scope, and each one is given the
                        ' catalog type.
                        ManageLoggingOptionsForProduct(selectedProduct, CatalogType)

                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim selectedVendor As Vendor = selectedTreeNode.Tag
                        ManageLoggingOptionsForVendor(selectedVendor, CatalogType)

                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        Dim selectedAllVendors As AllVendors = selectedTreeNode.Tag
                        ManageLoggingOptionsForAllVendors(selectedAllVendors, CatalogType)
                    End If

                Case _republishProduct

                    ctxMnuRules.Hide()
                    'Re-Publish product right-click option
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' Read before any prompt, so the current RepublishProduct value decides
                        ' which path the click takes below.
                        Dim productFlags = _coreSettingsService.GetProductFlags(selectedProductType, selectedPackageSource, selectedProduct.ProductId, tenantId)

                        ' Same save-first rule as pause: a product whose selection is unsaved must
                        ' be applied before republish can be set on it.
                        If Not productFlags.IsSelected Then
                            ' Check for changes in the tree
                            If _messageDialogService.ShowQuestion("You must save before selecting Republish on a newly selected product. Would you like to save?",
                                                                  "Save Settings?",
                                                                  MessageDialogButton.YesNo) = MessageDialogResult.Yes Then

                                Await ApplySettings()
                            Else

                                Exit Select
                            End If

                        End If

                        ' A missing flag value is treated as not marked for republish.
                        Dim isRepublishProduct As Boolean = If(productFlags?.RepublishProduct, False)
                        ' Defaults for the three options passed to SetRepublishProduct. The
                        ' catalog-type branches below overwrite them.
                        Dim isSupersedesUpdate As Boolean = False
                        Dim deleteAssignments As Boolean = False
                        Dim enableAssignment As Boolean = False

                        ' Products set to metadata-only, or not enabled, are left alone, and the
                        ' click ends without a message.
                        If selectedProduct.RightClickOptions.MetaData OrElse Not selectedProduct.Enabled Then Exit Select


                        ' For the Updates catalog, OrElse short-circuits: a product already marked
                        ' skips the confirmation and goes straight to SetRepublishProduct. An
                        ' unmarked product needs Yes to MsgBxSureRepublishUpdate before
                        ' continuing.
                        If CatalogType = SupportedProductTarget.Updates Then
                            'PatchPub Updates
                            If isRepublishProduct OrElse
                                _messageDialogService.ShowQuestion(My.Resources.MsgBxSureRepublishUpdate,
                                                                  "Republish Update(s)",
                                                                  MessageDialogButton.YesNo
                                                                  ) = MessageDialogResult.Yes Then

                                If Not isRepublishProduct Then
                                    ' The supersede question is asked only when the product was
                                    ' not already marked.
                                    isSupersedesUpdate = _messageDialogService.ShowQuestion(My.Resources.MsgBxSupersedesUppdate,
                                                                                           "Supersede Previously Published Update(s)?",
                                                                                           MessageDialogButton.YesNo) = MessageDialogResult.Yes
                                End If
                                enableAssignment = Not isRepublishProduct
                            Else
                                ' Answering No to the republish confirmation leaves the Select
                                ' without calling the setter.
                                Exit Select
                            End If
                        ElseIf CatalogType = SupportedProductTarget.IntuneApps OrElse
                                CatalogType = SupportedProductTarget.IntuneUpdates Then

                            'Intune
                            If isRepublishProduct Then
                                ' An already-marked product in an Intune catalog passes False for
                                ' both assignment options and is not asked about assignments.
                                deleteAssignments = False
                                enableAssignment = False
                            Else
                                ' isRepublishProduct is False in this branch, so deleteAssignments
                                ' is simply the answer to the recreate-assignments question.
                                deleteAssignments = isRepublishProduct OrElse
                                                   _messageDialogService.ShowQuestion(My.Resources.MsgBxRecreateAssignments,
                                                                                      "Recreate Assignment(s)",
                                                                                      MessageDialogButton.YesNo) = MessageDialogResult.Yes
                                ' Prevent Disabled Assignment by Default
                                enableAssignment = Not isRepublishProduct
                            End If
                        Else
                            ' Any other catalog type asks nothing. Supersede stays False, and the
                            ' assignment argument again follows Not isRepublishProduct.
                            isSupersedesUpdate = False
                            enableAssignment = Not isRepublishProduct
                        End If

                        ' In all three branches, enableAssignment ends up equal to Not
                        ' isRepublishProduct: an unmarked product sends True and a marked one
                        ' sends False. The vendor and root calls below always pass True in that
                        ' position.
                        Try
                            SetRepublishProduct(selectedProduct, enableAssignment, isSupersedesUpdate, deleteAssignments, selectedProductType, selectedPackageSource, tenantId)
                        Catch es As Exception
                            ' Setter failures are shown to the user here, instead of reaching the
                            ' outer handler that only logs.
                            DisplayExceptionMessage(es)
                        End Try

                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        'Re-Publish vendor product right-click option

                        If HasChanged Then
                            ' Check for changes in the tree
                            If _messageDialogService.ShowQuestion("You must save your product selections before selecting Republish. Would you like to save?",
                                                                  "Save Settings?",
                                                                  MessageDialogButton.YesNo) = MessageDialogResult.Yes Then

                                ' Vendors have no IsSelected flag, so this path uses HasChanged
                                ' instead: any unsaved edit in the tree must be saved before a
                                ' vendor-wide republish.
                                Await ApplySettings()
                            Else

                                Exit Select
                            End If

                        End If

                        ' The vendor path always asks for confirmation, because it has no marked
                        ' state of its own to toggle.
                        Dim isSupersedesUpdate As Boolean = False
                        Dim deleteAssignments As Boolean = False

                        If CatalogType = SupportedProductTarget.Updates Then
                            'PatchPub Updates

                            If _messageDialogService.ShowQuestion(My.Resources.MsgBxSureRepublishUpdate, "Republish Update(s)", MessageDialogButton.YesNo) =
                                MessageDialogResult.Yes Then

                                isSupersedesUpdate = _messageDialogService.ShowQuestion(My.Resources.MsgBxSupersedesUppdate,
                                                                                        "Supersede Previously Published Update(s)?",
                                                                                        MessageDialogButton.YesNo) = MessageDialogResult.Yes

                            Else
                                ' Answering No to the confirmation cancels the vendor republish
                                ' before the setter is called.
                                Exit Select
                            End If
                        ElseIf CatalogType = SupportedProductTarget.IntuneUpdates OrElse CatalogType = SupportedProductTarget.IntuneApps Then
                            'Intune
                            deleteAssignments = _messageDialogService.ShowQuestion(My.Resources.MsgBxRecreateAssignments,
                                                                                   "Recreate Assignment(s)",
                                                                                   MessageDialogButton.YesNo) = MessageDialogResult.Yes
                        End If

                        Dim selectedVendor As Vendor = selectedTreeNode.Tag
                        Try
                            ' True is passed as the second argument, so the vendor path always
                            ' marks rather than toggles.
                            SetRepublishProduct(selectedVendor, True, isSupersedesUpdate, deleteAssignments, selectedProductType, selectedPackageSource, tenantId)
                        Catch es As Exception

                            DisplayExceptionMessage(es)
                        End Try

                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then

                        ' Same HasChanged save check as the vendor path, applied at the AllVendors
                        ' root.
                        If HasChanged Then
                            ' Check for changes in the tree
                            If _messageDialogService.ShowQuestion("You must save your product selections before selecting Republish. Would you like to save?",
                                                                  "Save Settings?",
                                                                  MessageDialogButton.YesNo) = MessageDialogResult.Yes Then

                                Await ApplySettings()
                            Else

                                Exit Select
                            End If

                        End If

                        'Re-Publish all vendor product right-click option
                        Dim isSupersedesUpdate As Boolean = False
                        Dim deleteAssignments As Boolean = False

                        ' The Updates catalog asks for confirmation and then about superseding.
                        ' The two Intune catalogs ask only about recreating assignments, and other
                        ' catalogs ask nothing.
                        If CatalogType = SupportedProductTarget.Updates Then
                            'PatchPub Updates
                            If _messageDialogService.ShowQuestion(My.Resources.MsgBxSureRepublishUpdate, "Republish Update(s)", MessageDialogButton.YesNo) =
                                MessageDialogResult.Yes Then

                                isSupersedesUpdate = _messageDialogService.ShowQuestion(My.Resources.MsgBxSupersedesUppdate,
                                                                                        "Supersede Previously Published Update(s)?",
                                                                                        MessageDialogButton.YesNo) = MessageDialogResult.Yes
                            Else

                                Exit Select
                            End If
                        ElseIf CatalogType = SupportedProductTarget.IntuneUpdates OrElse CatalogType = SupportedProductTarget.IntuneApps Then
                            'Intune
                            deleteAssignments = _messageDialogService.ShowQuestion(My.Resources.MsgBxRecreateAssignments,
                                                                                   "Recreate Assignment(s)",
                                                                                   MessageDialogButton.YesNo) = MessageDialogResult.Yes
                        End If

                        Dim selectedAllVendors As AllVendors = selectedTreeNode.Tag

                        Try
                            ' Like the vendor call, the root always passes True with the collected
                            ' supersede and assignment answers.
                            SetRepublishProduct(selectedAllVendors, True, isSupersedesUpdate, deleteAssignments, selectedProductType, selectedPackageSource, tenantId)
                        Catch es As Exception
                            DisplayExceptionMessage(es)
                        End Try

                    End If

                Case _publishNow
                    ctxMnuRules.Hide()
                    'Publish Now in Intune
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag

                        ' Flags are read as for republish. The current PublishNow value decides
                        ' both whether to confirm and what value is sent.
                        Dim productFlags = _coreSettingsService.GetProductFlags(selectedProductType, selectedPackageSource, selectedProduct.ProductId, tenantId)

                        ' An unsaved product selection must be saved before Publish Now; answering
                        ' No leaves the Select.
                        If Not productFlags.IsSelected Then

                            ' Check for changes in the tree
                            If _messageDialogService.ShowQuestion("You must save before selecting Publish Now on a newly selected product. " &
                                                                  "Would you like to save?",
                                                                  "Save Settings?",
                                                                  MessageDialogButton.YesNo) = MessageDialogResult.Yes Then

                                Await ApplySettings()
                            Else

                                Exit Select
                            End If
                        End If

                        ' Confirmation is needed only when PublishNow is not yet True, with a
                        ' missing value counting as False. When it is already True, AndAlso
                        ' short-circuits and no question is asked. Any answer other than Yes ends
                        ' the handler.
                        If Not If(productFlags?.PublishNow, False) AndAlso
                           _messageDialogService.ShowQuestion(My.Resources.MsgBxSurePublishNow,
                                                             $"Selective Sync for {selectedProduct.Name}",
                                                             MessageDialogButton.YesNo) <> MessageDialogResult.Yes Then

                            Exit Sub
                        End If

                        Try
                            ' Sends the inverse of the current value: a product currently False is
                            ' sent True, and one currently True is sent False.
                            SetPublishNow(selectedProduct, Not productFlags?.PublishNow, selectedProductType, selectedPackageSource, tenantId)
                        Catch es As Exception
                            DisplayExceptionMessage(es)
                        End Try

                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        'Publish Now all vendor product right-click option
                        Dim selectedVendor As Vendor = selectedTreeNode.Tag

                        ' The vendor and root paths always confirm and always pass True, after the
                        ' same HasChanged save check used for republish.
                        If HasChanged Then
                            ' Check for changes in the tree
                            If _messageDialogService.ShowQuestion("You must save your product selections before selecting Publish Now. " &
                                                                  "Would you like to save?",
                                                                  "Save Settings?",
                                                                  MessageDialogButton.YesNo) = MessageDialogResult.Yes Then

                                Await ApplySettings()
                            Else

                                Exit Select
                            End If
                        End If

                        If _messageDialogService.ShowQuestion(My.Resources.MsgBxSurePublishNow,
                                                             $"Selective Sync for {selectedVendor.Name}",
                                                             MessageDialogButton.YesNo) <> MessageDialogResult.Yes Then

                            Exit Sub
                        End If

                        Try
                            SetPublishNow(selectedVendor, True, selectedProductType, selectedPackageSource, tenantId)
                        Catch es As Exception
                            DisplayExceptionMessage(es)
                        End Try


                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        'Publish now all products right-click options
                        Dim selectedAllVendors As AllVendors = selectedTreeNode.Tag

                        If HasChanged Then
                            ' Check for changes in the tree
                            If _messageDialogService.ShowQuestion("You must save your product selections before selecting Publish Now. " &
                                                                  "Would you like to save?",
                                                                  "Save Settings?",
                                                                  MessageDialogButton.YesNo) = MessageDialogResult.Yes Then

                                Await ApplySettings()
                            Else

                                Exit Select
                            End If
                        End If

                        ' The root uses a fixed caption instead of a vendor name.
                        If _messageDialogService.ShowQuestion(My.Resources.MsgBxSurePublishNow,
                                                             "Selective Sync for All Products",
                                                             MessageDialogButton.YesNo) <> MessageDialogResult.Yes Then

                            Exit Sub
                        End If

                        Try
                            SetPublishNow(selectedAllVendors, True, selectedProductType, selectedPackageSource, tenantId)
                        Catch es As Exception
                            DisplayExceptionMessage(es)
                        End Try

                    End If

                Case _modifyCommandLine
                    ctxMnuRules.Hide()
                    'Install/Uninstall string modification
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' The only awaited per-product manager in this handler; the branch
                        ' finishes once it returns.
                        Await ManageAdditionalArg(selectedProduct, selectedProductType)
                    End If

                Case _manageReturnCodes
                    ctxMnuRules.Hide()
                    'Manage Return Codes
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' Return codes, predefined scripts and MST files are handled for products
                        ' only; other node kinds are ignored.
                        ManageReturnCodes(selectedProduct)
                    End If

                Case _predefinedScripts
                    ctxMnuRules.Hide()
                    'Manage PreScript and Predefined scripts
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' Like ManageScriptCommand, this helper also receives the node and the
                        ' catalog type.
                        ManagePredefinedScripts(selectedProduct, selectedTreeNode, CatalogType)
                    End If

                Case _manageMstFile
                    ctxMnuRules.Hide()
                    'Manage MST file
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ManageMstFile(selectedProduct)
                    Else
                        Exit Select
                    End If

                Case _managedAppExperience
                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' App experience is overloaded for all three scopes, with no catalog or
                        ' tenant arguments.
                        ManageAppExperience(selectedProduct)
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim selectedVendor As Vendor = selectedTreeNode.Tag
                        ManageAppExperience(selectedVendor)
                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        Dim selectedAllVendors As AllVendors = selectedTreeNode.Tag
                        ManageAppExperience(selectedAllVendors)
                    End If

                Case _setInstallBehavior
                    ctxMnuRules.Hide()
                    ' Manage Package Behavior
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        SetInstallBehavior(selectedProduct)
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim selectedVendor As Vendor = selectedTreeNode.Tag
                        SetInstallBehavior(selectedVendor)
                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        Dim selectedAllVendors As AllVendors = selectedTreeNode.Tag
                        SetInstallBehavior(selectedAllVendors)
                    End If

                Case _excludedFromAutoEnroll

                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        ' Auto-enroll exclusion has product and vendor helpers, both taking the
                        ' node, but none for the AllVendors root, so the item does nothing there.
                        SetAutoEnrollPermissionForProduct(selectedTreeNode)
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        SetAutoEnrollPermissionForVendor(selectedTreeNode)
                    End If

                Case _customAppProperties

                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' Custom properties, both the general and the Intune variant, apply to
                        ' products only; any other tag leaves the Select.
                        SetCustomAppProperties(selectedProduct)
                    Else
                        Exit Select
                    End If

                Case _customIntuneAppProperties
                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        SetCustomIntuneAppProperties(selectedProduct)
                    Else
                        Exit Select
                    End If

                Case _moveApplication

                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' Folder moves are handled for products and vendors; any other tag leaves
                        ' the Select.
                        SetSccmFolder(selectedProduct)
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim selectedVendor As Vendor = selectedTreeNode.Tag
                        SetSccmFolder(selectedVendor)
                    Else
                        Exit Select
                    End If

                Case _manageAssignments

                    ctxMnuRules.Hide()
                    'Manage Intune Assignments
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' The Boolean tells the helper whether the current catalog is
                        ' IntuneUpdates. It is False for IntuneApps and for every other catalog.
                        ManageAssignmentsForProduct(selectedProduct, CatalogType = SupportedProductTarget.IntuneUpdates)

                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim selectedVendor As Vendor = selectedTreeNode.Tag
                        ManageAssignmentsForVendor(selectedVendor, CatalogType = SupportedProductTarget.IntuneUpdates)

                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        Dim selectedAllVendors As AllVendors = selectedTreeNode.Tag
                        ManageAssignmentsForAllVendors(selectedAllVendors, CatalogType = SupportedProductTarget.IntuneUpdates)
                    End If

                Case _manageDynamicAssignments
                    ctxMnuRules.Hide()

                    ' Manage Intune Assignments
                    If TypeOf selectedTreeNode.Tag IsNot AllVendors Then Exit Select

                    ' Dynamic assignment management is reachable only from the AllVendors root;
                    ' the guard above leaves for any other tag.
                    IntuneADR_Load()

                Case _manageIntuneCategories

                    ctxMnuRules.Hide()
                    'Manage Intune Categories
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' The category, naming convention, ESP and role scope tag managers are
                        ' overloaded for Product, Vendor and AllVendors and receive no catalog,
                        ' source or tenant arguments.
                        ManageIntuneCategories(selectedProduct)
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim selectedVendor As Vendor = selectedTreeNode.Tag
                        ManageIntuneCategories(selectedVendor)
                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        Dim selectedAllVendors As AllVendors = selectedTreeNode.Tag
                        ManageIntuneCategories(selectedAllVendors)
                    End If

                Case _manageIntuneNamingConvention

                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ManageIntuneNamingConvention(selectedProduct)
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim selectedVendor As Vendor = selectedTreeNode.Tag
                        ManageIntuneNamingConvention(selectedVendor)
                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        Dim selectedAllVendors As AllVendors = selectedTreeNode.Tag
                        ManageIntuneNamingConvention(selectedAllVendors)
                    End If

                Case _manageIntuneAppEsp

                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ManageIntuneAppEsp(selectedProduct)
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim selectedVendor As Vendor = selectedTreeNode.Tag
                        ManageIntuneAppEsp(selectedVendor)
                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        Dim selectedAllVendors As AllVendors = selectedTreeNode.Tag
                        ManageIntuneAppEsp(selectedAllVendors)
                    End If

                Case _manageIntuneAppRoleScopeTag

                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ManageIntuneAppRoleScopeTag(selectedProduct)
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim selectedVendor As Vendor = selectedTreeNode.Tag
                        ManageIntuneAppRoleScopeTag(selectedVendor)
                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        Dim selectedAllVendors As AllVendors = selectedTreeNode.Tag
                        ManageIntuneAppRoleScopeTag(selectedAllVendors)
                    End If


                Case _manageSccmCategories

                    ctxMnuRules.Hide()
                    'Manage SCCM Categories
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim categoryProduct As Product = selectedTreeNode.Tag
                        ' The Sccm categories and scope tags use separately named helpers for each
                        ' scope rather than overloads.
                        ManageSccmCategoriesForProduct(categoryProduct)

                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim categoryVendor As Vendor = selectedTreeNode.Tag
                        ManageSccmCategoriesForVendor(categoryVendor)

                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        Dim categoryAllVendors As AllVendors = selectedTreeNode.Tag
                        ManageSccmCategoriesForAllVendors(categoryAllVendors)
                    End If

                Case _manageSccmRoleScopeTags

                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim scopeProduct As Product = selectedTreeNode.Tag
                        ManageSccmScopeTagsForProduct(scopeProduct)

                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        Dim scopeVendor As Vendor = selectedTreeNode.Tag
                        ManageSccmScopeTagsForVendor(scopeVendor)

                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        Dim scopeAllVendors As AllVendors = selectedTreeNode.Tag
                        ManageSccmScopeTagsForAllVendors(scopeAllVendors)

                    End If

                Case _isFeaturedApp

                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' Featured status is set on products only.
                        SetIsFeatured(selectedProduct)
                    End If


                Case _sccmAppUpdateAndRetention

                    ctxMnuRules.Hide()
                    'SCCM App Update and Retention modifications

                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' The product helper takes the Product itself, while the vendor and root
                        ' helpers take the node.
                        ChangeSccmAppUpdateModeForProduct(selectedProduct)
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
                        ChangeSccmAppUpdateModeForVendor(selectedTreeNode)
                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then
                        ChangeSccmAppUpdateModeForAllVendor(selectedTreeNode)
                    End If

                Case _setApplicationRequirements

                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag
                        ' Architecture requirements are set on products only and depend on the
                        ' catalog type.
                        SetApplicationArchitectureRequirements(selectedProduct, CatalogType)
                    Else
                        Exit Select
                    End If

                Case _showLocalContentRepo
                    ' Opens the local content repository regardless of which kind of node was
                    ' clicked.
                    OpenLocalContentRepo()


                Case _recreateDetection

                    ctxMnuRules.Hide()
                    'SCCM RecreateDetection option
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct As Product = selectedTreeNode.Tag

                        ' Recreate detection follows the publish-now pattern: read the flags, save
                        ' first if the product is unsaved, then send the inverse of
                        ' RecreateDetection.
                        Dim productFlags = _coreSettingsService.GetProductFlags(selectedProductType, selectedPackageSource, selectedProduct.ProductId, tenantId)
                        If Not productFlags.IsSelected Then

                            'Check for changes in the tree
                            If _messageDialogService.ShowQuestion("You must save before selecting Recreate Detection on a newly selected product. " &
                                                                  "Would you like to save?",
                                                                  "Save Settings?",
                                                                  MessageDialogButton.YesNo) = MessageDialogResult.Yes Then

                                Await ApplySettings()
                            Else

                                Exit Select
                            End If
                        End If

                        ' A missing value counts as False, so a product with no value is sent
                        ' True, and one currently True is sent False.
                        Dim isRecreateDetection As Boolean = If(productFlags?.RecreateDetection, False)

                        Try
                            SetRecreateDetection(selectedProduct, Not isRecreateDetection, selectedProductType, selectedPackageSource, tenantId)
                        Catch es As Exception
                            DisplayExceptionMessage(es)
                        End Try

                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then

                        ' Neither the vendor nor the root path asks for confirmation. After the
                        ' HasChanged save check, both always pass True.
                        Dim selectedVendor As Vendor = selectedTreeNode.Tag
                        'Check for changes in the tree
                        If HasChanged Then
                            ' Check for changes in the tree
                            If _messageDialogService.ShowQuestion("You must save your product selections before selecting Recreate Detection. " &
                                                                            "Would you like to save?",
                                                                            "Save Settings?",
                                                                            MessageDialogButton.YesNo) = MessageDialogResult.Yes Then

                                Await ApplySettings()
                            Else

                                Exit Select
                            End If
                        End If

                        Try
                            SetRecreateDetection(selectedVendor, True, selectedProductType, selectedPackageSource, tenantId)
                        Catch es As Exception
                            DisplayExceptionMessage(es)
                        End Try

                    ElseIf TypeOf selectedTreeNode.Tag Is AllVendors Then

                        Dim selectedAllVendors As AllVendors = selectedTreeNode.Tag
                        'Check for changes in the tree
                        If HasChanged Then
                            ' Check for changes in the tree
                            If _messageDialogService.ShowQuestion("You must save your product selections before selecting Recreate Detection. " &
                                                                            "Would you like to save?",
                                                                            "Save Settings?",
                                                                            MessageDialogButton.YesNo) = MessageDialogResult.Yes Then

                                Await ApplySettings()
                            Else

                                Exit Select
                            End If
                        End If

                        Try
                            SetRecreateDetection(selectedAllVendors, True, selectedProductType, selectedPackageSource, tenantId)
                        Catch es As Exception
                            DisplayExceptionMessage(es)
                        End Try

                    End If


                Case _overrideWin32Options

                    ctxMnuRules.Hide()
                    If TypeOf selectedTreeNode.Tag Is Product Then
                        Dim selectedProduct = DirectCast(selectedTreeNode.Tag, Product)

                        ' IIf is a function, so both branches are evaluated and the tenant's
                        ' PublishingSettings are cloned on every click. When the product already
                        ' has an override, that same instance is what the view edits. Otherwise
                        ' the view edits the fresh clone of the tenant settings.
                        Dim publishingSettings As PublishingOptions = IIf(selectedProduct.RightClickOptions.PublishingOptionsOverride Is Nothing,
                                                                        CType(tenantMgr.SelectedTenant.PublishingSettings, Model(Of PublishingOptions)).Clone(),
                                                                        selectedProduct.RightClickOptions.PublishingOptionsOverride)

                        ' Besides the settings to edit, the view receives a second, separate clone
                        ' of the tenant settings. That clone is independent of the instance being
                        ' edited.
                        Dim view As IntuneAppOptionsView = _subFormFactory.CreateIntuneAppOptionsView(selectedProduct.Name,
                                                                                                       CatalogType,
                                                                                                       publishingSettings,
                                                                                                       CType(tenantMgr.SelectedTenant.PublishingSettings, Model(Of PublishingOptions)).Clone()
                                                                                                       ).OwnedBy(Me)
                        Dim result = view.ShowDialog()

                        ' The override is written back, and HasChanged set, only when the dialog
                        ' returns a positive result.
                        If result Then

                            ' IsCustomized on the view model decides the outcome. Customised
                            ' settings are stored as the product's override; otherwise the
                            ' override is cleared to Nothing, so the next open starts again from a
                            ' clone of the tenant settings.
                            If DirectCast(view.DataContext, IntuneAppOptionsViewModel).IsCustomized Then
                                selectedProduct.RightClickOptions.PublishingOptionsOverride = publishingSettings

                            Else
                                selectedProduct.RightClickOptions.PublishingOptionsOverride = Nothing

                            End If
                            HasChanged = True
                        End If
                    ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then

                        Dim VendorProduct = DirectCast(selectedTreeNode.Tag, Vendor)
                        ' Same source choice as the product branch, but using the vendor's
                        ' DefaultRightClickOptions override.
                        Dim publishingSettings As PublishingOptions = IIf(VendorProduct.DefaultRightClickOptions.PublishingOptionsOverride Is Nothing,
                                                                        CType(tenantMgr.SelectedTenant.PublishingSettings, Model(Of PublishingOptions)).Clone(),
                                                                        VendorProduct.DefaultRightClickOptions.PublishingOptionsOverride)

                        Dim view As IntuneAppOptionsView = _subFormFactory.CreateIntuneAppOptionsView(VendorProduct.Name,
                                                                                                       CatalogType,
                                                                                                       publishingSettings,
                                                                                                       CType(tenantMgr.SelectedTenant.PublishingSettings, Model(Of PublishingOptions)).Clone()
                                                                                                       ).OwnedBy(Me)
                        Dim result = view.ShowDialog()

                        If result Then

                            ' Vendor-level customisations are stored on the vendor default and
                            ' copied to every product under the vendor.
                            If DirectCast(view.DataContext, IntuneAppOptionsViewModel).IsCustomized Then
                                VendorProduct.DefaultRightClickOptions.PublishingOptionsOverride = publishingSettings
                                For Each item In VendorProduct.Products
                                    ' Each product gets its own Clone, so the products do not
                                    ' share one instance with each other or with the vendor
                                    ' default, which keeps the edited instance itself.
                                    item.RightClickOptions.PublishingOptionsOverride = publishingSettings.Clone()
                                Next

                            Else
                                ' Clearing at vendor level also sets every product's override
                                ' under that vendor to Nothing, including overrides set per
                                ' product.
                                VendorProduct.DefaultRightClickOptions.PublishingOptionsOverride = Nothing
                                For Each item In VendorProduct.Products
                                    item.RightClickOptions.PublishingOptionsOverride = Nothing
                                Next
                            End If
                            HasChanged = True
                        End If

                    End If

            End Select
        Catch ex As Exception
            ' Exceptions that escape any branch are written to the log with their message and are
            ' not shown to the user.
            Logger.WriteException(ex.Message, ex, Logger.Severity.Errors, "", False)
        End Try
    End Sub

End Class
End Namespace
