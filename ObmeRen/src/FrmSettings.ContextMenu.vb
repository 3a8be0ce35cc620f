' Builds the settings form's right-click menu, ctxMnuRules, in one pass. Each entry is a
' ToolStripMenuItem made from a localized caption and an icon in My.Resources, then given a Name
' taken from a form-level field, then appended to the menu. Creation order, naming order and
' display order differ, and only the order of the Items.Add calls decides what the user sees.
' Items are appended without clearing the collection first, so the method expects to run once for
' a given form instance.
Namespace ObmeRen
Partial Public Class FrmSettings
    
    Inherits System.Windows.Forms.Form


#Region "RightClick Context Menu"
    

    ''' <summary>
    ''' Creates, names and appends every menu entry. Two entries end up pre-checked. It returns
    ''' nothing; the result is the filled ctxMnuRules.Items collection.
    ''' </summary>
    Private Sub CreateContextMenu()
        ' The (text, image) constructor sets the caption from a resource string and the left-hand
        ' image from a resource bitmap. No click handler is attached here.
        Dim addLearnMoreAboutRightClick As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_LearnMoreAboutRightClick, My.Resources.about_version_details)
        Dim addShowAllUpdatesInTheCatalog As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ShowPackageDetails, My.Resources.list_of_packages_from_catalog)
        Dim addShowApplicabilityRules As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ShowApplicabilityRules, My.Resources.Show_Applicabilty_Icon)
        
        ' This pair of items shares the DowloadFullContent icon with the local content repository
        ' item created further down.
        Dim addSwitchToFullContent As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.SwitchToFullContent, My.Resources.DowloadFullContent)
        Dim addSwitchToMetadataOnly As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.SwitchToMetadataOnly, My.Resources.MetadataOnly)
        Dim addProductPause As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ProductPause, My.Resources.ProductPause)
        ' This separator is kept in a variable so it can be given a Name. The two separators added
        ' inline later stay unnamed.
        Dim addSeparatorPublish As ToolStripSeparator = New ToolStripSeparator

        Dim addManageBlockingProcesses As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ManageConflictingProcesses, My.Resources.MCP_blue)
        Dim addCommand As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.Add_CommandScripts, My.Resources.Add_Scripts)
        Dim manageCommand As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.Manage_CommandScripts, My.Resources.Manage_Scripts)
        Dim deleteShortcut As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.DeleteDesktopShorcuts, My.Resources.delete_desktop_shortcut_red_x)
        Dim disableSelfUpdater As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.DisableSelfUpdater, My.Resources.Disable_SelfUpdater)
        Dim addManageLogging As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ManageLogging, My.Resources.Manage_Logging)
        Dim addSeparatorLogging As ToolStripSeparator = New ToolStripSeparator

        Dim addRepublishProduct As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_RepublishProduct, My.Resources.Republish_Update)
        Dim addPublishNow As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_PublishNow, My.Resources.publish_now)
        Dim addModifyCommandLine As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ModifyCommandLine, My.Resources.modify_command_line)
        Dim addPredefinedScripts As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.PredefinedScripts, My.Resources.rallatix_defined_scripts)
        Dim addManageMstFile As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.Manage_MstFile, My.Resources.mst_transforms_file)
        Dim addSetInstallBehavior As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.Set_InstallBehavior, My.Resources.search_process_names)
        Dim addManageReturnCodes As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ManageReturnCodes, My.Resources.manageReturnCodes)
        Dim addExcludeFromAutoEnroll As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ExcludeFromAutoPublish, My.Resources.Exclude_From_AutoEnroll)
        ' This item and the next share both the ContextMnu_CustomIcon caption and the CustomIcon
        ' image. Only their Name values (_customAppProperties and _customIntuneAppProperties) tell
        ' them apart.
        Dim addCustomAppProperties As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_CustomIcon, My.Resources.CustomIcon)
        Dim addCustomIntuneAppProperties As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_CustomIcon, My.Resources.CustomIcon)
        Dim addMoveApplication As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_MoveApplication, My.Resources.Move_Application)
        Dim addManageAssignments As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ManageAssignments, My.Resources.Assign_to_Group)
        Dim addManageDynamicAssignments As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ManageDynamicAssignments, My.Resources.intune_adr_darkblue_64)
        Dim addManageIntuneCategories As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ManageCategories, My.Resources.manage_categories)
        Dim addManageIntuneAppEsp As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ManageIntuneAppEsp, My.Resources.Esp_Modify)
        Dim addManageIntuneAppRoleScopeTag As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ManageIntuneAppRoleScopeTag, My.Resources.intune_scoping_blue)
        Dim addManageIntuneNamingConvention As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ManageIntuneNamingConvention, My.Resources.Naming_Convention)
                
        ' This item shares the SCCM_App_Update_Based_On icon with the update mode item created
        ' last.
        Dim addOverrideWin32AppOptions As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_OverrideWin32AppOptions, My.Resources.SCCM_App_Update_Based_On)
        ' The caption and icon are the same as the Intune categories item. The Name
        ' _manageSccmCategories is the only distinguishing property.
        Dim addManageSccmCategories As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ManageCategories, My.Resources.manage_categories)
        ' This item has its own caption, ContextMnu_ManageSecurityScopes, but reuses the
        ' intune_scoping_blue icon of the Intune role scope tag item.
        Dim addManageSccmRoleScopeTag As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ManageSecurityScopes, My.Resources.intune_scoping_blue)
        Dim addIsFeaturedApp As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_IsFeaturedApp, My.Resources.Featured_Application)
        Dim addShowLocalContentRepo As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ShowLocalContentRepo, My.Resources.DowloadFullContent)
        Dim addManageAppUserExperience As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_ManageAppUserExperience, My.Resources.application_window_ux)
        Dim addRecreateDetection As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_RecreateDetection, My.Resources.recreate_sccm_detection_method)
        Dim addSetApplicationRequirements As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_SetArchitectureRequirements, My.Resources.cpu)
        Dim addSccmAppUpdateMode As ToolStripMenuItem = New ToolStripMenuItem(My.Resources.ContextMnu_SccmAppUpdateMode, My.Resources.SCCM_App_Update_Based_On)

        ' Name is a plain string property on the item. ToolStripItemCollection's string indexer
        ' and its Find method match on it, so each field used below must hold a distinct value.
        ' Otherwise a key lookup cannot tell apart items whose captions repeat.
        addSetApplicationRequirements.Name = _setApplicationRequirements

        ' The names are assigned in a different order from the Add calls below. Moving a line in
        ' this block has no effect on the menu layout.
        addLearnMoreAboutRightClick.Name = _learnMoreAboutRightClick
        addShowAllUpdatesInTheCatalog.Name = _showAllUpdatesInTheCatalog
        addShowApplicabilityRules.Name = _showApplicabilityRules
        addSwitchToFullContent.Name = _switchToFullContent
        addSwitchToMetadataOnly.Name = _switchToMetadataOnly
        addProductPause.Name = _ProductPause
        ' The separator gets a Name as well, so it can be addressed by key like the menu items.
        addSeparatorPublish.Name = _publishingSeparator
        addManageBlockingProcesses.Name = _ManageBlockingProcesses
        addCommand.Name = _addCommand
        manageCommand.Name = _manageCommand
        addMoveApplication.Name = _moveApplication
        deleteShortcut.Name = _deleteShortcut
        disableSelfUpdater.Name = _disableSelfUpdater
        addManageLogging.Name = _manageLogging
        addRepublishProduct.Name = _republishProduct
        addPublishNow.Name = _publishNow
        addExcludeFromAutoEnroll.Name = _excludedFromAutoEnroll
        addCustomAppProperties.Name = _customAppProperties
        addCustomIntuneAppProperties.Name = _customIntuneAppProperties
        ' The separator created alongside the logging item is stored under
        ' _manageLoggingSeparator. Where it actually sits is decided by its Add call, not by this
        ' name.
        addSeparatorLogging.Name = _manageLoggingSeparator
        addModifyCommandLine.Name = _modifyCommandLine
        addPredefinedScripts.Name = _predefinedScripts
        addManageMstFile.Name = _manageMstFile
        addManageAppUserExperience.Name = _managedAppExperience
        addRecreateDetection.Name = _recreateDetection
        addSetInstallBehavior.Name = _setInstallBehavior
        addManageReturnCodes.Name = _manageReturnCodes
        addManageAssignments.Name = _manageAssignments
        addManageDynamicAssignments.Name = _manageDynamicAssignments
        addManageIntuneCategories.Name = _manageIntuneCategories
        addManageIntuneAppEsp.Name = _manageIntuneAppEsp
        addManageIntuneAppRoleScopeTag.Name = _manageIntuneAppRoleScopeTag
        addManageIntuneNamingConvention.Name = _manageIntuneNamingConvention
        addManageSccmCategories.Name = _manageSccmCategories
        addManageSccmRoleScopeTag.Name = _manageSccmRoleScopeTags
        addIsFeaturedApp.Name = _isFeaturedApp
        addShowLocalContentRepo.Name = _showLocalContentRepo
        addSccmAppUpdateMode.Name = _sccmAppUpdateAndRetention
        addSetApplicationRequirements.Name = _setApplicationRequirements
        addOverrideWin32AppOptions.Name = _overrideWin32Options

        ' The Add sequence fixes top-to-bottom order. For example, the application requirements
        ' item was created last among the first group of declarations but is added first in its
        ' block. Reordering these calls is the way to move an entry.
        ctxMnuRules.Items.Add(addLearnMoreAboutRightClick)
        ctxMnuRules.Items.Add(addShowAllUpdatesInTheCatalog)
        ctxMnuRules.Items.Add(addShowApplicabilityRules)
        ctxMnuRules.Items.Add(addProductPause)
        ' This separator is created inline with no Name. No key lookup can reach it; it can only
        ' be reached by index.
        ctxMnuRules.Items.Add(New ToolStripSeparator)
        ctxMnuRules.Items.Add(addSwitchToFullContent)
        ctxMnuRules.Items.Add(addSwitchToMetadataOnly)
        ' The named publishing separator comes right after the metadata-only item, closing the
        ' content-mode group.
        ctxMnuRules.Items.Add(addSeparatorPublish)
        ctxMnuRules.Items.Add(addManageBlockingProcesses)
        ' Another unnamed separator opens the long block of per-application management commands.
        ctxMnuRules.Items.Add(New ToolStripSeparator)
        ctxMnuRules.Items.Add(addSetApplicationRequirements)
        ctxMnuRules.Items.Add(addCommand)
        ctxMnuRules.Items.Add(manageCommand)
        ctxMnuRules.Items.Add(addPredefinedScripts)
        ctxMnuRules.Items.Add(deleteShortcut)
        ctxMnuRules.Items.Add(disableSelfUpdater)
        ctxMnuRules.Items.Add(addManageLogging)
        ctxMnuRules.Items.Add(addModifyCommandLine)
        ctxMnuRules.Items.Add(addManageReturnCodes)
        ctxMnuRules.Items.Add(addManageMstFile)
        ' The Intune-related entries run consecutively from assignments through the naming
        ' convention, as do the SCCM category and security scope entries that follow.
        ctxMnuRules.Items.Add(addManageAssignments)
        ctxMnuRules.Items.Add(addManageDynamicAssignments)
        ctxMnuRules.Items.Add(addManageIntuneCategories)
        ctxMnuRules.Items.Add(addManageIntuneAppEsp)
        ctxMnuRules.Items.Add(addManageIntuneAppRoleScopeTag)
        ctxMnuRules.Items.Add(addManageIntuneNamingConvention)
        ctxMnuRules.Items.Add(addOverrideWin32AppOptions)
        ctxMnuRules.Items.Add(addManageSccmCategories)
        ctxMnuRules.Items.Add(addManageSccmRoleScopeTag)
        ctxMnuRules.Items.Add(addManageAppUserExperience)
        ctxMnuRules.Items.Add(addSetInstallBehavior)
        ctxMnuRules.Items.Add(addMoveApplication)
        ' This is the separator stored under _manageLoggingSeparator. It sits after the move
        ' application item and before the custom properties items, not next to the logging item.
        ctxMnuRules.Items.Add(addSeparatorLogging)
        ' Both items with the identical custom icon caption are added side by side. The menu shows
        ' two entries that look the same.
        ctxMnuRules.Items.Add(addCustomAppProperties)
        ctxMnuRules.Items.Add(addCustomIntuneAppProperties)
        ctxMnuRules.Items.Add(addIsFeaturedApp)
        ctxMnuRules.Items.Add(addExcludeFromAutoEnroll)
        ctxMnuRules.Items.Add(addRepublishProduct)
        ctxMnuRules.Items.Add(addPublishNow)
        ctxMnuRules.Items.Add(addRecreateDetection)
        ' The update mode, local content repository and recreate detection items are all added
        ' after the publishing commands, at the bottom of the menu.
        ctxMnuRules.Items.Add(addSccmAppUpdateMode)
        ctxMnuRules.Items.Add(addShowLocalContentRepo)

        ' Setting Checked draws a check mark beside the item. CheckOnClick is left at its default
        ' of False, so a click does not clear the mark. The mark stays until code sets Checked
        ' again.
        manageCommand.Checked = True
        ' The install behavior item starts checked in the same way as the manage command item. All
        ' other entries start unchecked.
        addSetInstallBehavior.Checked = True
    End Sub
#End Region


End Class
End Namespace
