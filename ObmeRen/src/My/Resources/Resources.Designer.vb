Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "18.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ObmeRen.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property about_application_request() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("about_application_request", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property about_release_history() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("about_release_history", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property about_tech_support() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("about_tech_support", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property about_version_details() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("about_version_details", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Active() As String
            Get
                Return ResourceManager.GetString("Active", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Active_Catalog() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Active_Catalog", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Add_CommandScripts() As String
            Get
                Return ResourceManager.GetString("Add_CommandScripts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Add_MstFile() As String
            Get
                Return ResourceManager.GetString("Add_MstFile", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Add_Scripts() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Add_Scripts", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property appcat_refresh() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("appcat-refresh", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property appcat_refresh_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("appcat-refresh-blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property application_window_ux() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("application_window_ux", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Assign_to_Group() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Assign_to_Group", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Certificate() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Certificate", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property client_os() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("client_os", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property coexists() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("coexists", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Collapse_Products() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Collapse_Products", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ConfigureEmail() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ConfigureEmail", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Confirm_DeleteFolders() As String
            Get
                Return ResourceManager.GetString("Confirm_DeleteFolders", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_Add32BitOSRequirement() As String
            Get
                Return ResourceManager.GetString("ContextMnu_Add32BitOSRequirement", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_Add64BitOSRequirement() As String
            Get
                Return ResourceManager.GetString("ContextMnu_Add64BitOSRequirement", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_AddArm64OSRequirement() As String
            Get
                Return ResourceManager.GetString("ContextMnu_AddArm64OSRequirement", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_CustomIcon() As String
            Get
                Return ResourceManager.GetString("ContextMnu_CustomIcon", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ExcludeFromAutoPublish() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ExcludeFromAutoPublish", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_IsFeaturedApp() As String
            Get
                Return ResourceManager.GetString("ContextMnu_IsFeaturedApp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_LearnMoreAboutRightClick() As String
            Get
                Return ResourceManager.GetString("ContextMnu_LearnMoreAboutRightClick", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ManageAppUserExperience() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ManageAppUserExperience", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ManageAssignments() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ManageAssignments", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ManageCategories() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ManageCategories", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ManageConflictingProcesses() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ManageConflictingProcesses", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ManageDynamicAssignments() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ManageDynamicAssignments", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ManageIntuneAppEsp() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ManageIntuneAppEsp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ManageIntuneAppRoleScopeTag() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ManageIntuneAppRoleScopeTag", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ManageIntuneNamingConvention() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ManageIntuneNamingConvention", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ManageReturnCodes() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ManageReturnCodes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ManageSecurityScopes() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ManageSecurityScopes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_MoveApplication() As String
            Get
                Return ResourceManager.GetString("ContextMnu_MoveApplication", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_OverrideWin32AppOptions() As String
            Get
                Return ResourceManager.GetString("ContextMnu_OverrideWin32AppOptions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ProductPause() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ProductPause", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_PublishNow() As String
            Get
                Return ResourceManager.GetString("ContextMnu_PublishNow", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_RecreateDetection() As String
            Get
                Return ResourceManager.GetString("ContextMnu_RecreateDetection", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_RepublishProduct() As String
            Get
                Return ResourceManager.GetString("ContextMnu_RepublishProduct", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_SccmAppUpdateMode() As String
            Get
                Return ResourceManager.GetString("ContextMnu_SccmAppUpdateMode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_SetApplicationRequirements() As String
            Get
                Return ResourceManager.GetString("ContextMnu_SetApplicationRequirements", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_SetArchitectureRequirements() As String
            Get
                Return ResourceManager.GetString("ContextMnu_SetArchitectureRequirements", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_SetServerOSRequirement() As String
            Get
                Return ResourceManager.GetString("ContextMnu_SetServerOSRequirement", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_SetWorkstationOSRequirement() As String
            Get
                Return ResourceManager.GetString("ContextMnu_SetWorkstationOSRequirement", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ShowApplicabilityRules() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ShowApplicabilityRules", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ShowLocalContentRepo() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ShowLocalContentRepo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContextMnu_ShowPackageDetails() As String
            Get
                Return ResourceManager.GetString("ContextMnu_ShowPackageDetails", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CopyCustomOptions() As String
            Get
                Return ResourceManager.GetString("CopyCustomOptions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CopyCustomProducts() As String
            Get
                Return ResourceManager.GetString("CopyCustomProducts", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property cpu() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cpu", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Current_Cert() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Current_Cert", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property CurrentVersion() As String
            Get
                Return ResourceManager.GetString("CurrentVersion", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property custom_max_runtime() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("custom_max_runtime", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property CustomIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CustomIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property CVE_Import() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CVE_Import", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property CVE_Import_darkblue_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CVE-Import-darkblue_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Debug_ApplyingNewSettings() As String
            Get
                Return ResourceManager.GetString("Debug_ApplyingNewSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_CertIsExpired() As String
            Get
                Return ResourceManager.GetString("Debug_CertIsExpired", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_FilterIs() As String
            Get
                Return ResourceManager.GetString("Debug_FilterIs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_ReportedLastApplicationState() As String
            Get
                Return ResourceManager.GetString("Debug_ReportedLastApplicationState", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_ReportedLastPreviewState() As String
            Get
                Return ResourceManager.GetString("Debug_ReportedLastPreviewState", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_ReportedLastSynchSchedule() As String
            Get
                Return ResourceManager.GetString("Debug_ReportedLastSynchSchedule", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_ReportingLastApplicationState() As String
            Get
                Return ResourceManager.GetString("Debug_ReportingLastApplicationState", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_ReportingLastPreviewState() As String
            Get
                Return ResourceManager.GetString("Debug_ReportingLastPreviewState", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_ReportingLastSyncSchedule() As String
            Get
                Return ResourceManager.GetString("Debug_ReportingLastSyncSchedule", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_UpdatingBackupSupportedProductsFile() As String
            Get
                Return ResourceManager.GetString("Debug_UpdatingBackupSupportedProductsFile", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Default_Company_Logo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Default_Company_Logo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property delete_desktop_shortcut_red_x() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete_desktop_shortcut_red_x", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DeleteDesktopShorcuts() As String
            Get
                Return ResourceManager.GetString("DeleteDesktopShorcuts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DeleteShortcutAllQuestion() As String
            Get
                Return ResourceManager.GetString("DeleteShortcutAllQuestion", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Disable_SelfUpdater() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Disable_SelfUpdater", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DisableKillConflictingProcess() As String
            Get
                Return ResourceManager.GetString("DisableKillConflictingProcess", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DisableSelfUpdater() As String
            Get
                Return ResourceManager.GetString("DisableSelfUpdater", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DisableSelfUpdaterAllQuestion() As String
            Get
                Return ResourceManager.GetString("DisableSelfUpdaterAllQuestion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DisableSelfUpdaterTitle() As String
            Get
                Return ResourceManager.GetString("DisableSelfUpdaterTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DisableShortcutFileName() As String
            Get
                Return ResourceManager.GetString("DisableShortcutFileName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DisableSkipUpdate() As String
            Get
                Return ResourceManager.GetString("DisableSkipUpdate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DontDeleteShortcutAllQuestion() As String
            Get
                Return ResourceManager.GetString("DontDeleteShortcutAllQuestion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DontDisableSelfUpdaterAllQuestion() As String
            Get
                Return ResourceManager.GetString("DontDisableSelfUpdaterAllQuestion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DontKillAllQuestion() As String
            Get
                Return ResourceManager.GetString("DontKillAllQuestion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DontSkipAllQuestion() As String
            Get
                Return ResourceManager.GetString("DontSkipAllQuestion", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DowloadFullContent() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DowloadFullContent", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DownloadMetaData() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DownloadMetaData", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property duplicate_products_from_updates_to_base_installs() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("duplicate_products_from_updates_to_base_installs", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property EmptyOrUnkown_Catalog_Expiration() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("EmptyOrUnkown_Catalog_Expiration", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property EnableKillConflictingProcess() As String
            Get
                Return ResourceManager.GetString("EnableKillConflictingProcess", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EnableSelfUpdaterTitle() As String
            Get
                Return ResourceManager.GetString("EnableSelfUpdaterTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EnableShortcutFileName() As String
            Get
                Return ResourceManager.GetString("EnableShortcutFileName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EnableSkipUpdate() As String
            Get
                Return ResourceManager.GetString("EnableSkipUpdate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_CantDownloadSupportedProductsFile1() As String
            Get
                Return ResourceManager.GetString("Err_CantDownloadSupportedProductsFile1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_CantDownloadSupportedProductsFile2() As String
            Get
                Return ResourceManager.GetString("Err_CantDownloadSupportedProductsFile2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ConnectAsSystemFailed() As String
            Get
                Return ResourceManager.GetString("Err_ConnectAsSystemFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ConnectingToIntune() As String
            Get
                Return ResourceManager.GetString("Err_ConnectingToIntune", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_CreateFolder() As String
            Get
                Return ResourceManager.GetString("Err_CreateFolder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_DownloadSupportedProducts() As String
            Get
                Return ResourceManager.GetString("Err_DownloadSupportedProducts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ErrOnRunNow() As String
            Get
                Return ResourceManager.GetString("Err_ErrOnRunNow", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ExtractingRoleName() As String
            Get
                Return ResourceManager.GetString("Err_ExtractingRoleName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_FailedToSaveSettings() As String
            Get
                Return ResourceManager.GetString("Err_FailedToSaveSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_FailToImportCertificate() As String
            Get
                Return ResourceManager.GetString("Err_FailToImportCertificate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_FillVendorsTreeView() As String
            Get
                Return ResourceManager.GetString("Err_FillVendorsTreeView", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetAzureGroupsPermissions() As String
            Get
                Return ResourceManager.GetString("Err_GetAzureGroupsPermissions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetEspProfiles() As String
            Get
                Return ResourceManager.GetString("Err_GetEspProfiles", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetEspProfilesPermissions() As String
            Get
                Return ResourceManager.GetString("Err_GetEspProfilesPermissions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetIntuneAppsPermissions() As String
            Get
                Return ResourceManager.GetString("Err_GetIntuneAppsPermissions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetProxy() As String
            Get
                Return ResourceManager.GetString("Err_GetProxy", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetRoleScopeTags() As String
            Get
                Return ResourceManager.GetString("Err_GetRoleScopeTags", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetRoleScopeTagsPermissions() As String
            Get
                Return ResourceManager.GetString("Err_GetRoleScopeTagsPermissions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ImportingIntuneSettingsFromFile() As String
            Get
                Return ResourceManager.GetString("Err_ImportingIntuneSettingsFromFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ImportingSettings() As String
            Get
                Return ResourceManager.GetString("Err_ImportingSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_IsAlreadyInSearchPatterns() As String
            Get
                Return ResourceManager.GetString("Err_IsAlreadyInSearchPatterns", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_NoSettingsFileInCabinetFile() As String
            Get
                Return ResourceManager.GetString("Err_NoSettingsFileInCabinetFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_OnSiteServerNotSup() As String
            Get
                Return ResourceManager.GetString("Err_OnSiteServerNotSup", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ProcessingErrorSummary() As String
            Get
                Return ResourceManager.GetString("Err_ProcessingErrorSummary", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ProcessingUpdate() As String
            Get
                Return ResourceManager.GetString("Err_ProcessingUpdate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ProductExport() As String
            Get
                Return ResourceManager.GetString("Err_ProductExport", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ProxyMethodChange() As String
            Get
                Return ResourceManager.GetString("Err_ProxyMethodChange", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ReadingLocalization() As String
            Get
                Return ResourceManager.GetString("Err_ReadingLocalization", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ReportingOption() As String
            Get
                Return ResourceManager.GetString("Err_ReportingOption", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_RoleExists() As String
            Get
                Return ResourceManager.GetString("Err_RoleExists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_RoleImport() As String
            Get
                Return ResourceManager.GetString("Err_RoleImport", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SavingLocalization() As String
            Get
                Return ResourceManager.GetString("Err_SavingLocalization", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SelectingFromIntuneScan() As String
            Get
                Return ResourceManager.GetString("Err_SelectingFromIntuneScan", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SelectingFromSccmScan() As String
            Get
                Return ResourceManager.GetString("Err_SelectingFromSccmScan", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SetSettingsFromUI() As String
            Get
                Return ResourceManager.GetString("Err_SetSettingsFromUI", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SetSettingsFromXml() As String
            Get
                Return ResourceManager.GetString("Err_SetSettingsFromXml", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SetUiFromSettings() As String
            Get
                Return ResourceManager.GetString("Err_SetUiFromSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SmsConnectionAuthFailed() As String
            Get
                Return ResourceManager.GetString("Err_SmsConnectionAuthFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SmsConnectionFailed() As String
            Get
                Return ResourceManager.GetString("Err_SmsConnectionFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_UnableToConnectToWsus() As String
            Get
                Return ResourceManager.GetString("Err_UnableToConnectToWsus", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_UnableToQueryWsus() As String
            Get
                Return ResourceManager.GetString("Err_UnableToQueryWsus", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_UnableToSaveCertificate() As String
            Get
                Return ResourceManager.GetString("Err_UnableToSaveCertificate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_UnhandledException() As String
            Get
                Return ResourceManager.GetString("Err_UnhandledException", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_WhileExportingSettings() As String
            Get
                Return ResourceManager.GetString("Err_WhileExportingSettings", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Esp_Modify() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Esp_Modify", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Exclude_From_AutoEnroll() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Exclude_From_AutoEnroll", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Expand_Products() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Expand_Products", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Expired_Catalog() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Expired_Catalog", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Expiring_Within_30_Days() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Expiring_Within_30_Days", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Export_Certificate() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Export_Certificate", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Featured_Application() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Featured_Application", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Full_Content() As String
            Get
                Return ResourceManager.GetString("Full_Content", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Icon___ConfigMgrAppManager() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon___ConfigMgrAppManager", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Icon___Copy_Apps() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon___Copy_Apps", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Icon___Database_Scan() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon___Database_Scan", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Icon___Expand_List() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon___Expand_List", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Icon___Manage_Intune_Apps() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon___Manage_Intune_Apps", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Icon___Refresh_List() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon___Refresh_List", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Icon___Search() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon___Search", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Icon___Show_All() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon___Show_All", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Icon___Show_Selected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon___Show_Selected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Icons___Collapse_List() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Icons___Collapse_List", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Inactive() As String
            Get
                Return ResourceManager.GetString("Inactive", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_AdditionalFiles() As String
            Get
                Return ResourceManager.GetString("Info_AdditionalFiles", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_AdditionalFolders() As String
            Get
                Return ResourceManager.GetString("Info_AdditionalFolders", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CatalogNotEnableForPublishingService() As String
            Get
                Return ResourceManager.GetString("Info_CatalogNotEnableForPublishingService", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CatalogUrlTestedFailed() As String
            Get
                Return ResourceManager.GetString("Info_CatalogUrlTestedFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CatalogUrlTestedSuccess() As String
            Get
                Return ResourceManager.GetString("Info_CatalogUrlTestedSuccess", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CertificateCreated() As String
            Get
                Return ResourceManager.GetString("Info_CertificateCreated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CertificateCreationFailed() As String
            Get
                Return ResourceManager.GetString("Info_CertificateCreationFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CertificateExported() As String
            Get
                Return ResourceManager.GetString("Info_CertificateExported", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CertificateImported() As String
            Get
                Return ResourceManager.GetString("Info_CertificateImported", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CertificateNoFound() As String
            Get
                Return ResourceManager.GetString("Info_CertificateNoFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CertificateStillValidFor() As String
            Get
                Return ResourceManager.GetString("Info_CertificateStillValidFor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CertIsNearExpiration() As String
            Get
                Return ResourceManager.GetString("Info_CertIsNearExpiration", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CertIsOk() As String
            Get
                Return ResourceManager.GetString("Info_CertIsOk", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CertNotNeeded() As String
            Get
                Return ResourceManager.GetString("Info_CertNotNeeded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CertNotTestedYet() As String
            Get
                Return ResourceManager.GetString("Info_CertNotTestedYet", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_ChechingCertStatus() As String
            Get
                Return ResourceManager.GetString("Info_ChechingCertStatus", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_ChooseCodeSigningCertForIntune() As String
            Get
                Return ResourceManager.GetString("Info_ChooseCodeSigningCertForIntune", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CollectingData() As String
            Get
                Return ResourceManager.GetString("Info_CollectingData", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_ConfigMgrManagesCertificate() As String
            Get
                Return ResourceManager.GetString("Info_ConfigMgrManagesCertificate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_ConnectAsSystemSuccess() As String
            Get
                Return ResourceManager.GetString("Info_ConnectAsSystemSuccess", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_DeclineSelectedUpdates() As String
            Get
                Return ResourceManager.GetString("Info_DeclineSelectedUpdates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_DeleteSelectedUpdates() As String
            Get
                Return ResourceManager.GetString("Info_DeleteSelectedUpdates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_DeletionConfirmation() As String
            Get
                Return ResourceManager.GetString("Info_DeletionConfirmation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_ExclusionIsPointInTimeOpe() As String
            Get
                Return ResourceManager.GetString("Info_ExclusionIsPointInTimeOpe", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_Expiration() As String
            Get
                Return ResourceManager.GetString("Info_Expiration", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_FileNotFound() As String
            Get
                Return ResourceManager.GetString("Info_FileNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_HideSelectedUpdates() As String
            Get
                Return ResourceManager.GetString("Info_HideSelectedUpdates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_IntuneScanAppsAdded() As String
            Get
                Return ResourceManager.GetString("Info_IntuneScanAppsAdded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_LaunchingSelfUpgrade() As String
            Get
                Return ResourceManager.GetString("Info_LaunchingSelfUpgrade", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_LicensedTo() As String
            Get
                Return ResourceManager.GetString("Info_LicensedTo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_MaxRuntimeConfigMgrApps() As String
            Get
                Return ResourceManager.GetString("Info_MaxRuntimeConfigMgrApps", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_MaxRuntimeConfigMgrUpdate() As String
            Get
                Return ResourceManager.GetString("Info_MaxRuntimeConfigMgrUpdate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_NoUpdatesToWorkWith() As String
            Get
                Return ResourceManager.GetString("Info_NoUpdatesToWorkWith", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_PreventRestartConflictingProcesses_UserBasedApp() As String
            Get
                Return ResourceManager.GetString("Info_PreventRestartConflictingProcesses_UserBasedApp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_ProxyUrlNotSupported() As String
            Get
                Return ResourceManager.GetString("Info_ProxyUrlNotSupported", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_PublishCveSent() As String
            Get
                Return ResourceManager.GetString("Info_PublishCveSent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_ReSignSelectedUpdates() As String
            Get
                Return ResourceManager.GetString("Info_ReSignSelectedUpdates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_RestartingService() As String
            Get
                Return ResourceManager.GetString("Info_RestartingService", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_RoleImported() As String
            Get
                Return ResourceManager.GetString("Info_RoleImported", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_RunNowSent() As String
            Get
                Return ResourceManager.GetString("Info_RunNowSent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SelectAtLeastOneUpdate() As String
            Get
                Return ResourceManager.GetString("Info_SelectAtLeastOneUpdate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SelectOneApplication() As String
            Get
                Return ResourceManager.GetString("Info_SelectOneApplication", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_ServiceStarted() As String
            Get
                Return ResourceManager.GetString("Info_ServiceStarted", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_ServiceStopped() As String
            Get
                Return ResourceManager.GetString("Info_ServiceStopped", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_ShowSelectedUpdates() As String
            Get
                Return ResourceManager.GetString("Info_ShowSelectedUpdates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SmsConnectionSuccess() As String
            Get
                Return ResourceManager.GetString("Info_SmsConnectionSuccess", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SqlConnectionFailed() As String
            Get
                Return ResourceManager.GetString("Info_SqlConnectionFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SqlConnectionSuccess() As String
            Get
                Return ResourceManager.GetString("Info_SqlConnectionSuccess", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_StoppingService() As String
            Get
                Return ResourceManager.GetString("Info_StoppingService", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SuccessfullyConnectedToIntune() As String
            Get
                Return ResourceManager.GetString("Info_SuccessfullyConnectedToIntune", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SuccessfullyConnectedToSccmAsSystem() As String
            Get
                Return ResourceManager.GetString("Info_SuccessfullyConnectedToSccmAsSystem", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SupSyncLaunched() As String
            Get
                Return ResourceManager.GetString("Info_SupSyncLaunched", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SureToOverwrite() As String
            Get
                Return ResourceManager.GetString("Info_SureToOverwrite", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SwitchingFromFullToTrialCatalog() As String
            Get
                Return ResourceManager.GetString("Info_SwitchingFromFullToTrialCatalog", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SyncAborted() As String
            Get
                Return ResourceManager.GetString("Info_SyncAborted", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_UndeclineSelectedUpdates() As String
            Get
                Return ResourceManager.GetString("Info_UndeclineSelectedUpdates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_UnsuccessfullyConnectedToSccmAsSystem() As String
            Get
                Return ResourceManager.GetString("Info_UnsuccessfullyConnectedToSccmAsSystem", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_UpdatesProcessedCount() As String
            Get
                Return ResourceManager.GetString("Info_UpdatesProcessedCount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_UpgradeAborted() As String
            Get
                Return ResourceManager.GetString("Info_UpgradeAborted", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_UsingLocalSupportedProducts() As String
            Get
                Return ResourceManager.GetString("Info_UsingLocalSupportedProducts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InfoMsg_FileFoundInLocalContentFolder() As String
            Get
                Return ResourceManager.GetString("InfoMsg_FileFoundInLocalContentFolder", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property intune_adr_darkblue_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("intune_adr_darkblue_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property intune_app_management_darkblue_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("intune_app_management-darkblue_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Intune_App_Protection() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Intune_App_Protection", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property intune_scoping_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("intune_scoping_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property KillAllQuestion() As String
            Get
                Return ResourceManager.GetString("KillAllQuestion", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property KillSwitch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("KillSwitch", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Label_CurrentSubscription() As String
            Get
                Return ResourceManager.GetString("Label_CurrentSubscription", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Label_CurrentSubscriptionNoLicense() As String
            Get
                Return ResourceManager.GetString("Label_CurrentSubscriptionNoLicense", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LatestAvailableInternalPreviewVersion() As String
            Get
                Return ResourceManager.GetString("LatestAvailableInternalPreviewVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LatestAvailablePreviewVersion() As String
            Get
                Return ResourceManager.GetString("LatestAvailablePreviewVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LatestAvailableStableVersion() As String
            Get
                Return ResourceManager.GetString("LatestAvailableStableVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Lbl_LastCheckForNewVersion() As String
            Get
                Return ResourceManager.GetString("Lbl_LastCheckForNewVersion", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property license_activation() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("license_activation", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property License_DeviceCount() As String
            Get
                Return ResourceManager.GetString("License_DeviceCount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property License_RequestAQuote() As String
            Get
                Return ResourceManager.GetString("License_RequestAQuote", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property License_StatusEmpty() As String
            Get
                Return ResourceManager.GetString("License_StatusEmpty", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property License_StatusNotTested() As String
            Get
                Return ResourceManager.GetString("License_StatusNotTested", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property License_StatusTrial() As String
            Get
                Return ResourceManager.GetString("License_StatusTrial", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property License_StatusUnknown() As String
            Get
                Return ResourceManager.GetString("License_StatusUnknown", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property list_of_packages_from_catalog() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("list_of_packages_from_catalog", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Local_Content() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Local_Content", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property LogFileOpen() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LogFileOpen", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Mail_KbSmtpErrors() As String
            Get
                Return ResourceManager.GetString("Mail_KbSmtpErrors", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Mail_TestMailFailed() As String
            Get
                Return ResourceManager.GetString("Mail_TestMailFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Mail_TestMailSuccess() As String
            Get
                Return ResourceManager.GetString("Mail_TestMailSuccess", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property manage_categories() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("manage_categories", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Manage_CommandScripts() As String
            Get
                Return ResourceManager.GetString("Manage_CommandScripts", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Manage_Logging() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Manage_Logging", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Manage_MstFile() As String
            Get
                Return ResourceManager.GetString("Manage_MstFile", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Manage_Scripts() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Manage_Scripts", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ManageLogging() As String
            Get
                Return ResourceManager.GetString("ManageLogging", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property manageReturnCodes() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("manageReturnCodes", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MCP_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MCP_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Metadata() As String
            Get
                Return ResourceManager.GetString("Metadata", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MetadataOnly() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MetadataOnly", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property modify_command_line() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("modify_command_line", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ModifyCommandLine() As String
            Get
                Return ResourceManager.GetString("ModifyCommandLine", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Move_Application() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Move_Application", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MS_Teams_Logo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MS_Teams_Logo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MsgBx_CategoryAlreadyExists() As String
            Get
                Return ResourceManager.GetString("MsgBx_CategoryAlreadyExists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBx_NewSettingsImported() As String
            Get
                Return ResourceManager.GetString("MsgBx_NewSettingsImported", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBxIntuneTenantImported() As String
            Get
                Return ResourceManager.GetString("MsgBxIntuneTenantImported", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBxIntuneTenantsImported() As String
            Get
                Return ResourceManager.GetString("MsgBxIntuneTenantsImported", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBxNoSubscriptionForBaseInstall() As String
            Get
                Return ResourceManager.GetString("MsgBxNoSubscriptionForBaseInstall", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBxNoSubscriptionForIntune() As String
            Get
                Return ResourceManager.GetString("MsgBxNoSubscriptionForIntune", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBxRecreateAssignments() As String
            Get
                Return ResourceManager.GetString("MsgBxRecreateAssignments", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBxSettingsNeedToBeUpdated() As String
            Get
                Return ResourceManager.GetString("MsgBxSettingsNeedToBeUpdated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBxSupersedesUppdate() As String
            Get
                Return ResourceManager.GetString("MsgBxSupersedesUppdate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBxSurePublishNow() As String
            Get
                Return ResourceManager.GetString("MsgBxSurePublishNow", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgBxSureRepublishUpdate() As String
            Get
                Return ResourceManager.GetString("MsgBxSureRepublishUpdate", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property mst_transforms_file() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mst_transforms_file", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Naming_Convention() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Naming_Convention", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property rallatix_defined_scripts() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rallatix_defined_scripts", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property RallaTix_Logo_256x256() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("RallaTix_Logo_256x256", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property PctBxSmsProvider() As String
            Get
                Return ResourceManager.GetString("PctBxSmsProvider", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PctBxSourceFolderPck() As String
            Get
                Return ResourceManager.GetString("PctBxSourceFolderPck", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property post_update_icon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("post_update_icon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property pre_update_icon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pre_update_icon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PredefinedScripts() As String
            Get
                Return ResourceManager.GetString("PredefinedScripts", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ProductPause() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ProductPause", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Proxy() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Proxy", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property publish_now() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("publish_now", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PublishAsFullContent() As String
            Get
                Return ResourceManager.GetString("PublishAsFullContent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PublishAsMeta() As String
            Get
                Return ResourceManager.GetString("PublishAsMeta", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Question_ImportSettings() As String
            Get
                Return ResourceManager.GetString("Question_ImportSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Question_QuitWithoutSaving() As String
            Get
                Return ResourceManager.GetString("Question_QuitWithoutSaving", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Question_UseInvalidMainFolderPath() As String
            Get
                Return ResourceManager.GetString("Question_UseInvalidMainFolderPath", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Question_UseInvalidSecondaryFolderPath() As String
            Get
                Return ResourceManager.GetString("Question_UseInvalidSecondaryFolderPath", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property recreate_sccm_detection_method() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("recreate_sccm_detection_method", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property refresh() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("refresh", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Remove() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Remove", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Republish_Update() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Republish_Update", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RepublishUpdate() As String
            Get
                Return ResourceManager.GetString("RepublishUpdate", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Restore_Script() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Restore_Script", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SaveSettings() As String
            Get
                Return ResourceManager.GetString("SaveSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SaveSettingsBeforeExport() As String
            Get
                Return ResourceManager.GetString("SaveSettingsBeforeExport", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SaveSettingsBeforeSync() As String
            Get
                Return ResourceManager.GetString("SaveSettingsBeforeSync", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SaveSettingsBeforeUpgrade() As String
            Get
                Return ResourceManager.GetString("SaveSettingsBeforeUpgrade", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SCCM_App_Update_Based_On() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SCCM_App_Update_Based_On", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SCCM_database_scanning_icon_refresh() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SCCM_database_scanning_icon_refresh", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SCCM_database_scanning_icon_refresh_darkblue_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SCCM-database-scanning-icon-refresh-darkblue_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property search_process_names() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_process_names", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SearchIcon_64_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SearchIcon_64_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SendEmail() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SendEmail", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SendEmail_v2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SendEmail_v2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property server_os() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("server_os", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Set_InstallBehavior() As String
            Get
                Return ResourceManager.GetString("Set_InstallBehavior", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Set_Runtimes() As String
            Get
                Return ResourceManager.GetString("Set_Runtimes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Show_Applicabilty_Icon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Show_Applicabilty_Icon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property show_package_details_icon() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("show_package_details_icon", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ShowPassword() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ShowPassword", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SkipAllQuestion() As String
            Get
                Return ResourceManager.GetString("SkipAllQuestion", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SkipSwitch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SkipSwitch", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Slack_Logo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Slack_Logo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Smtp_AdditionalBodyText() As String
            Get
                Return ResourceManager.GetString("Smtp_AdditionalBodyText", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SplittedProduct() As String
            Get
                Return ResourceManager.GetString("SplittedProduct", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property String1() As String
            Get
                Return ResourceManager.GetString("String1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property subscription_at_risk() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("subscription_at_risk", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property subscription_suspended() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("subscription_suspended", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SwitchToFullContent() As String
            Get
                Return ResourceManager.GetString("SwitchToFullContent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SwitchToMetadataOnly() As String
            Get
                Return ResourceManager.GetString("SwitchToMetadataOnly", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipAdditionalLoggingNotSupportedByProduct() As String
            Get
                Return ResourceManager.GetString("ToolTipAdditionalLoggingNotSupportedByProduct", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipAdditionalLoggingNotSupportedByVendor() As String
            Get
                Return ResourceManager.GetString("ToolTipAdditionalLoggingNotSupportedByVendor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipCollapseAll() As String
            Get
                Return ResourceManager.GetString("ToolTipCollapseAll", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipCopyIntuneAppProducts() As String
            Get
                Return ResourceManager.GetString("ToolTipCopyIntuneAppProducts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipCopyUpdatableProducts() As String
            Get
                Return ResourceManager.GetString("ToolTipCopyUpdatableProducts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipDeletingDesktopShortcutsNotSupportedByProduct() As String
            Get
                Return ResourceManager.GetString("ToolTipDeletingDesktopShortcutsNotSupportedByProduct", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipDeletingDesktopShortcutsNotSupportedByVendor() As String
            Get
                Return ResourceManager.GetString("ToolTipDeletingDesktopShortcutsNotSupportedByVendor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipDisablingSelfUpdateNotSupportedByProduct() As String
            Get
                Return ResourceManager.GetString("ToolTipDisablingSelfUpdateNotSupportedByProduct", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipDisablingSelfUpdateNotSupportedByVendor() As String
            Get
                Return ResourceManager.GetString("ToolTipDisablingSelfUpdateNotSupportedByVendor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipExpandAll() As String
            Get
                Return ResourceManager.GetString("ToolTipExpandAll", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property toolTipFilterUnselected() As String
            Get
                Return ResourceManager.GetString("toolTipFilterUnselected", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property toolTipImportCVEs() As String
            Get
                Return ResourceManager.GetString("toolTipImportCVEs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipIntuneAppManagement() As String
            Get
                Return ResourceManager.GetString("ToolTipIntuneAppManagement", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property toolTipLogRetentionDays() As String
            Get
                Return ResourceManager.GetString("toolTipLogRetentionDays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipMetadataCannotBeRepublished() As String
            Get
                Return ResourceManager.GetString("ToolTipMetadataCannotBeRepublished", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipOnlyMsiSupportMstFiles() As String
            Get
                Return ResourceManager.GetString("ToolTipOnlyMsiSupportMstFiles", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipRefreshAppTreeview() As String
            Get
                Return ResourceManager.GetString("ToolTipRefreshAppTreeview", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipRepublisingNotSupported() As String
            Get
                Return ResourceManager.GetString("ToolTipRepublisingNotSupported", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipScanIntune() As String
            Get
                Return ResourceManager.GetString("ToolTipScanIntune", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipScanSCCM() As String
            Get
                Return ResourceManager.GetString("ToolTipScanSCCM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ToolTipSearchKeys() As String
            Get
                Return ResourceManager.GetString("ToolTipSearchKeys", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property toolTipSearchProducts() As String
            Get
                Return ResourceManager.GetString("toolTipSearchProducts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property toolTipSendEmail() As String
            Get
                Return ResourceManager.GetString("toolTipSendEmail", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property toolTipShowAll() As String
            Get
                Return ResourceManager.GetString("toolTipShowAll", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property usage_statistics() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("usage_statistics", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property WariningMsg_InvalidLocalContentFolder() As String
            Get
                Return ResourceManager.GetString("WariningMsg_InvalidLocalContentFolder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_ApplyingFilter() As String
            Get
                Return ResourceManager.GetString("Warning_ApplyingFilter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_BackupSupportedProductsLoaded() As String
            Get
                Return ResourceManager.GetString("Warning_BackupSupportedProductsLoaded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_CatalogUrl() As String
            Get
                Return ResourceManager.GetString("Warning_CatalogUrl", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_CertIsNotSuitable() As String
            Get
                Return ResourceManager.GetString("Warning_CertIsNotSuitable", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_ErrWhileUpdatingBackupSupportedProductsFile() As String
            Get
                Return ResourceManager.GetString("Warning_ErrWhileUpdatingBackupSupportedProductsFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_IncorrectSettings() As String
            Get
                Return ResourceManager.GetString("Warning_IncorrectSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_LicenceInvalidID() As String
            Get
                Return ResourceManager.GetString("Warning_LicenceInvalidID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_LicenceIssue() As String
            Get
                Return ResourceManager.GetString("Warning_LicenceIssue", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_LoadingBackupSupportedProducts() As String
            Get
                Return ResourceManager.GetString("Warning_LoadingBackupSupportedProducts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_NoEnabledProductSaved() As String
            Get
                Return ResourceManager.GetString("Warning_NoEnabledProductSaved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_NotReportedLastApplicationState() As String
            Get
                Return ResourceManager.GetString("Warning_NotReportedLastApplicationState", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_NotReportedLastPreviewState() As String
            Get
                Return ResourceManager.GetString("Warning_NotReportedLastPreviewState", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_NotReportedLastSynchSchedule() As String
            Get
                Return ResourceManager.GetString("Warning_NotReportedLastSynchSchedule", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_ProductSelection() As String
            Get
                Return ResourceManager.GetString("Warning_ProductSelection", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_ProxyLogin() As String
            Get
                Return ResourceManager.GetString("Warning_ProxyLogin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_ProxyPassword() As String
            Get
                Return ResourceManager.GetString("Warning_ProxyPassword", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_ProxyUrl() As String
            Get
                Return ResourceManager.GetString("Warning_ProxyUrl", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_ReviewSettings() As String
            Get
                Return ResourceManager.GetString("Warning_ReviewSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_SmtpLogin() As String
            Get
                Return ResourceManager.GetString("Warning_SmtpLogin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_SmtpPassword() As String
            Get
                Return ResourceManager.GetString("Warning_SmtpPassword", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_SmtpRecipients() As String
            Get
                Return ResourceManager.GetString("Warning_SmtpRecipients", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_SmtpSender() As String
            Get
                Return ResourceManager.GetString("Warning_SmtpSender", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_SmtpServer() As String
            Get
                Return ResourceManager.GetString("Warning_SmtpServer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_TimestampServerUrl() As String
            Get
                Return ResourceManager.GetString("Warning_TimestampServerUrl", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_UnknownSettingsError() As String
            Get
                Return ResourceManager.GetString("Warning_UnknownSettingsError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_UnknownSmtpProvider() As String
            Get
                Return ResourceManager.GetString("Warning_UnknownSmtpProvider", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_BaseInstallOptions() As String
            Get
                Return ResourceManager.GetString("WarningMsg_BaseInstallOptions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_Catalog() As String
            Get
                Return ResourceManager.GetString("WarningMsg_Catalog", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_Cert() As String
            Get
                Return ResourceManager.GetString("WarningMsg_Cert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_CertIssue() As String
            Get
                Return ResourceManager.GetString("WarningMsg_CertIssue", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_EmptyUpdatableTreeview() As String
            Get
                Return ResourceManager.GetString("WarningMsg_EmptyUpdatableTreeview", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_FileNotFound() As String
            Get
                Return ResourceManager.GetString("WarningMsg_FileNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_FileNotFoundInLocalContentFolder() As String
            Get
                Return ResourceManager.GetString("WarningMsg_FileNotFoundInLocalContentFolder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_InstallableApp() As String
            Get
                Return ResourceManager.GetString("WarningMsg_InstallableApp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_IntuneProducts() As String
            Get
                Return ResourceManager.GetString("WarningMsg_IntuneProducts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_IntuneUpdates() As String
            Get
                Return ResourceManager.GetString("WarningMsg_IntuneUpdates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_InvalidIntuneOptions() As String
            Get
                Return ResourceManager.GetString("WarningMsg_InvalidIntuneOptions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_InvalidLicenseKey() As String
            Get
                Return ResourceManager.GetString("WarningMsg_InvalidLicenseKey", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_InvalidLicenseKeyFormat() As String
            Get
                Return ResourceManager.GetString("WarningMsg_InvalidLicenseKeyFormat", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_InvalidProxyLogin() As String
            Get
                Return ResourceManager.GetString("WarningMsg_InvalidProxyLogin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_InvalidProxyPassword() As String
            Get
                Return ResourceManager.GetString("WarningMsg_InvalidProxyPassword", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_InvalidProxyUrl() As String
            Get
                Return ResourceManager.GetString("WarningMsg_InvalidProxyUrl", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_InvalidTimestampServerUrl() As String
            Get
                Return ResourceManager.GetString("WarningMsg_InvalidTimestampServerUrl", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_InvalidWebhook() As String
            Get
                Return ResourceManager.GetString("WarningMsg_InvalidWebhook", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_LocalContent() As String
            Get
                Return ResourceManager.GetString("WarningMsg_LocalContent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_LocalContentFolder() As String
            Get
                Return ResourceManager.GetString("WarningMsg_LocalContentFolder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_NoUpdateEnabled() As String
            Get
                Return ResourceManager.GetString("WarningMsg_NoUpdateEnabled", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_PathCouldBeTooLong() As String
            Get
                Return ResourceManager.GetString("WarningMsg_PathCouldBeTooLong", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_RemoveTenant() As String
            Get
                Return ResourceManager.GetString("WarningMsg_RemoveTenant", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_SmtpConfiguration() As String
            Get
                Return ResourceManager.GetString("WarningMsg_SmtpConfiguration", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarningMsg_UnableToFindAdminConsole() As String
            Get
                Return ResourceManager.GetString("WarningMsg_UnableToFindAdminConsole", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarninMsg_InvalidLogFolder() As String
            Get
                Return ResourceManager.GetString("WarninMsg_InvalidLogFolder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarninMsg_NotMuchFreeDiskspace() As String
            Get
                Return ResourceManager.GetString("WarninMsg_NotMuchFreeDiskspace", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WarninMsg_StandaloneWsusMode() As String
            Get
                Return ResourceManager.GetString("WarninMsg_StandaloneWsusMode", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
