' Backs the settings form's right-click actions on the product tree, together with a set of small
' registry, service, tab and disk helpers. Most actions follow one pattern: build a WPF dialog
' through _subFormFactory, own it by this form, and act only when ShowDialog returns True, then
' raise HasChanged. Several settings come in three overloads chosen by argument type (AllVendors,
' Vendor, Product), and the wider ones push a vendor-level default down to each product.
' Republish, recreate-detection and publish-now flags are not stored on the tree objects; they go
' to _coreSettingsService, scoped by vendor or product ID when one is given.
Imports Microsoft.Win32
Imports System.ServiceProcess
Imports TordeNia
Imports AlroRex.Services
Imports AlroRex.UI.Services
Imports VellaRix
Imports AlroRex.Helpers
Imports AlroRex.Helpers.ProductHelper
Imports CalteVan.DI
Imports CalteVan.View.ConfigMgr
Imports CalteVan.View
Imports CalteVan.View.Intune
Imports CalteVan.Services
Imports CalteVan.ViewModel
Imports CalteVan.ViewModel.ConfigMgr
Imports CalteVan.ViewModel.Intune
Imports AlroRex.Services.Interfaces
Imports CylaTra.FileType
Imports ComboBox = System.Windows.Forms.ComboBox
Imports Enums = PelbeFen.Enums
Imports Application = System.Windows.Application
Imports CalteVan.Extensions
Imports CalteVan.Extensions.Interop

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Toggles whether the node's product is excluded from auto-enroll and mirrors the new state in
    ''' the tree. Excluding unchecks the node and strikes its text through. Re-including only
    ''' restores the normal font and leaves the node unchecked, so the user must check it again.
    ''' </summary>
    Private Sub SetAutoEnrollPermissionForProduct(ByRef selectedNode As TreeNode)
        Dim selectedProduct As Product = TryCast(selectedNode.Tag, Product)

        selectedProduct.RightClickOptions.ExcludedFromAutoEnroll = Not selectedProduct.RightClickOptions.ExcludedFromAutoEnroll

        If selectedProduct.RightClickOptions.ExcludedFromAutoEnroll = True Then
            selectedNode.Checked = False
            selectedNode.NodeFont = _strikeOutFont
        Else
            selectedNode.NodeFont = _normalFont
        End If

        HasChanged = True
    End Sub

    ''' <summary>
    ''' Only the first entry of DisplayInfoCollection seeds the dialog, so the product needs at
    ''' least one display entry. The edited values reach the product only through the view model's
    ''' ApplyToConfigMgrProduct, and only when the dialog is accepted.
    ''' </summary>
    Private Sub SetCustomAppProperties(ByRef selectedProduct As Product)
        ' Passing the actual localized properties to here to preserve them
        ' This is NOT a mistake and can be used instead of custom values
        Dim customAppPropertiesView As CustomAppPropertiesView =
            _subFormFactory.CreateConfigMgrCustomAppPropertiesView(selectedProduct.RightClickOptions.CustomName,
                                                                   selectedProduct.DisplayInfoCollection(0).CustomLocalizedName,
                                                                   selectedProduct.DisplayInfoCollection(0).CustomLocalizedDescription,
                                                                   selectedProduct.DisplayInfoCollection(0).CustomLocalizedIcon,
                                                                   selectedProduct.DisplayInfoCollection(0).Description _
                                                                  ).OwnedBy(Me)

        ' ShowDialog returns a nullable Boolean. A Nothing result makes the comparison Nothing,
        ' which If treats as False, so only an explicit True applies anything.
        If customAppPropertiesView.ShowDialog = True Then
            Dim customAppPropertiesViewModel As CustomAppPropertiesViewModel = customAppPropertiesView.DataContext
            customAppPropertiesViewModel.ApplyToConfigMgrProduct(selectedProduct)

            HasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the custom-script editor for one product. Any exception is logged and swallowed, so a
    ''' failure leaves HasChanged untouched.
    ''' </summary>
    Private Sub ManageScriptCommand(ByRef selectedProduct As Product, ByRef selectedNode As TreeNode, ByRef productCapability As SupportedProductTarget)
        Try
            ' The uninstall controls appear only when the product can be uninstalled and has some
            ' target capability. A product with capability None (zero) never gets them.
            Dim isUninstallControlVisible As Boolean = selectedProduct.CanBeUninstalled AndAlso productCapability <> 0
            Dim manageScriptsView As ManageScriptsView =
                    _subFormFactory.CreateManageScriptsView(selectedProduct,
                                                            isUninstallControlVisible,
                                                            ScriptManagementMode.CustomScriptsOnly,
                                                            ResolveProductType(), selectedProduct.ProductId?.ToString()).OwnedBy(Me)

            Dim manageScriptsDialogResult As Boolean? = manageScriptsView.ShowDialog()
            If manageScriptsDialogResult = True Then
                ' Any pre-command, post-command or additional file means the product carries
                ' custom content. A product with no target capability is then moved to full
                ' content so that content is used; with none of the three present, no switch
                ' happens.
                If Not String.IsNullOrEmpty(selectedProduct.RightClickOptions.PreCommand) OrElse
                   Not String.IsNullOrEmpty(selectedProduct.RightClickOptions.PostCommand) OrElse
                   selectedProduct.RightClickOptions.AdditionalFiles.Count <> 0 Then
                    If productCapability = SupportedProductTarget.None Then
                        SwitchProductToFullContent(selectedNode)
                    End If
                End If

                HasChanged = True
            End If

        Catch ex As Exception
            Logger.WriteException("while managing scripts", ex, Logger.Severity.Errors, "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors ManageScriptCommand for catalog scripts. Uninstall controls are always off here, and
    ''' errors are logged as warnings instead of errors.
    ''' </summary>
    Private Sub ManagePredefinedScripts(selectedProduct As Product, selectedNode As TreeNode, productCapability As SupportedProductTarget)
        Try
            Dim manageScriptsView As ManageScriptsView = _subFormFactory.CreateManageScriptsView(selectedProduct,
                                                                                                 uninstallAllowed:=False,
                                                                                                 scriptManagementMode:=ScriptManagementMode.CatalogScriptsOnly,
                                                                                                 productType:=ResolveProductType(),
                                                                                                 appId:=selectedProduct.ProductId?.ToString()) _
                                                                        .OwnedBy(Me)

            Dim manageScriptsDialogResult As Boolean? = manageScriptsView.ShowDialog()
            If manageScriptsDialogResult = True Then
                Dim manageScriptsViewModel As ManageScriptsViewModel = manageScriptsView.DataContext

                ' Accepting either recommended pre- or post-script counts as added content, so a
                ' product with capability None is switched to full content, as for custom scripts.
                If selectedProduct.IsRecommendedPreScriptAccepted OrElse
                   selectedProduct.IsRecommendedPostScriptAccepted Then
                    If productCapability = SupportedProductTarget.None Then
                        SwitchProductToFullContent(selectedNode)
                    End If
                End If

                HasChanged = True
            End If

        Catch ex As Exception
            Logger.WriteException("while managing predefined scripts", ex, Logger.Severity.WARNING)
        End Try
    End Sub

    ''' <summary>
    ''' Flips the all-vendors delete-shortcut default and copies it to every vendor. A product ends
    ''' up True only when it also has a shortcut file name. For example, turning the flag on leaves
    ''' a product with an empty ShortcutFileName at False.
    ''' </summary>
    Private Sub SetDeleteShortcut(ByRef allvendor As AllVendors)
        allvendor.DefaultRightClickOptions.IsDeleteShortCutEnabled = Not allvendor.DefaultRightClickOptions.IsDeleteShortCutEnabled

        'updating all vendor according to flag value
        For Each vendor As Vendor In allvendor.Vendors
            vendor.DefaultRightClickOptions.IsDeleteShortCutEnabled = allvendor.DefaultRightClickOptions.IsDeleteShortCutEnabled

            'updating products according to flags
            For Each product As Product In vendor.Products
                product.RightClickOptions.IsDeleteShortCutEnabled = Not String.IsNullOrEmpty(product.ShortcutFileName) AndAlso allvendor.DefaultRightClickOptions.IsDeleteShortCutEnabled
            Next
        Next
    End Sub

    ''' <summary>
    ''' Vendor-level form of the same toggle: only this vendor's default and its products change,
    ''' using the same shortcut-name rule.
    ''' </summary>
    Private Sub SetDeleteShortcut(ByRef selectedVendor As Vendor)
        selectedVendor.DefaultRightClickOptions.IsDeleteShortCutEnabled = Not selectedVendor.DefaultRightClickOptions.IsDeleteShortCutEnabled

        'updating product settings
        For Each product As Product In selectedVendor.Products
            product.RightClickOptions.IsDeleteShortCutEnabled = Not String.IsNullOrEmpty(product.ShortcutFileName) AndAlso selectedVendor.DefaultRightClickOptions.IsDeleteShortCutEnabled
        Next
    End Sub

    ''' <summary>
    ''' Flips the all-vendors disable-self-updater default and copies it to each vendor. A product
    ''' is set True only if it has at least one self-updater action, so products without actions are
    ''' forced to False either way.
    ''' </summary>
    Private Sub SetSelfUpdater(ByRef allvendor As AllVendors)
        allvendor.DefaultRightClickOptions.IsDisableSelfUpdaterEnabled = Not allvendor.DefaultRightClickOptions.IsDisableSelfUpdaterEnabled

        'updating all vendor
        For Each vendor As Vendor In allvendor.Vendors
            vendor.DefaultRightClickOptions.IsDisableSelfUpdaterEnabled = allvendor.DefaultRightClickOptions.IsDisableSelfUpdaterEnabled

            'updating product according to flags
            For Each product As Product In vendor.Products
                product.RightClickOptions.IsDisableSelfUpdaterEnabled = product.SelfUpdaterActions.Count <> 0 AndAlso allvendor.DefaultRightClickOptions.IsDisableSelfUpdaterEnabled
            Next
        Next
    End Sub

    ''' <summary>
    ''' Vendor-only form of SetSelfUpdater. Count &gt; 0 and the Count &lt;&gt; 0 test in the
    ''' all-vendors form give the same result for a count.
    ''' </summary>
    Private Sub SetSelfUpdater(ByRef selectedVendor As Vendor)
        selectedVendor.DefaultRightClickOptions.IsDisableSelfUpdaterEnabled = Not selectedVendor.DefaultRightClickOptions.IsDisableSelfUpdaterEnabled

        'updating vendor product
        For Each product As Product In selectedVendor.Products
            product.RightClickOptions.IsDisableSelfUpdaterEnabled = product.SelfUpdaterActions.Count > 0 AndAlso selectedVendor.DefaultRightClickOptions.IsDisableSelfUpdaterEnabled
        Next
    End Sub

    ''' <summary>
    ''' The second argument tells the dialog whether the target is one of the two Intune kinds. On
    ''' OK the chosen options become the all-vendors default, every vendor default, and the options
    ''' of each product that supports logging. Any exception ends the method silently, without
    ''' setting HasChanged.
    ''' </summary>
    Private Sub ManageLoggingOptionsForAllVendors(ByRef allVendors As AllVendors, ByRef target As SupportedProductTarget)
        Try
            Dim loggingOptionsView As ManageLoggingOptionsView =
            _subFormFactory.CreateLoggingOptionsView(allVendors.DefaultRightClickOptions.LoggingOptions,
                                                     target = SupportedProductTarget.IntuneApps OrElse target = SupportedProductTarget.IntuneUpdates).OwnedBy(Me)

            Dim loggingOptionsDialogResult As Boolean? = loggingOptionsView.ShowDialog
            If loggingOptionsDialogResult = True Then
                Dim loggingOptionsViewModel As ManageLoggingOptionsViewModel = loggingOptionsView.DataContext
                ' CloneModel is called separately for each assignment, so the defaults and each
                ' product receive their own result, not one shared reference.
                allVendors.DefaultRightClickOptions.LoggingOptions = loggingOptionsViewModel.ProductLoggingOptions.CloneModel()
                ' Apply the default logging options
                For Each vendor As Vendor In allVendors.Vendors
                    vendor.DefaultRightClickOptions.LoggingOptions = loggingOptionsViewModel.ProductLoggingOptions.CloneModel()
                    ' Apply the default logging options
                    For Each product As Product In vendor.Products
                        ' Products that do not support logging keep whatever options they had.
                        If product.SupportsLogging Then
                            product.RightClickOptions.LoggingOptions = loggingOptionsViewModel.ProductLoggingOptions.CloneModel()
                        End If
                    Next
                Next
                HasChanged = True
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Vendor-scoped form: updates the vendor default and each of its products that supports
    ''' logging, with the same silent handling of exceptions.
    ''' </summary>
    Private Sub ManageLoggingOptionsForVendor(ByRef selectedVendor As Vendor, ByRef target As SupportedProductTarget)
        Try
            Dim loggingOptionsView As ManageLoggingOptionsView =
            _subFormFactory.CreateLoggingOptionsView(selectedVendor.DefaultRightClickOptions.LoggingOptions,
                                                     target = SupportedProductTarget.IntuneApps OrElse target = SupportedProductTarget.IntuneUpdates).OwnedBy(Me)

            Dim loggingOptionsDialogResult As Boolean? = loggingOptionsView.ShowDialog
            If loggingOptionsDialogResult = True Then
                Dim loggingOptionsViewModel As ManageLoggingOptionsViewModel = loggingOptionsView.DataContext
                selectedVendor.DefaultRightClickOptions.LoggingOptions = loggingOptionsViewModel.ProductLoggingOptions.CloneModel()
                ' Apply the default logging options
                For Each product As Product In selectedVendor.Products
                    If product.SupportsLogging Then
                        product.RightClickOptions.LoggingOptions = loggingOptionsViewModel.ProductLoggingOptions.CloneModel()
                    End If
                Next
                HasChanged = True
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Product-scoped form: only this product's options are replaced, and only on OK.
    ''' </summary>
    Private Sub ManageLoggingOptionsForProduct(ByRef selectedProduct As Product, ByRef target As SupportedProductTarget)
        Try
            Dim loggingOptionsView As ManageLoggingOptionsView =
            _subFormFactory.CreateLoggingOptionsView(selectedProduct.RightClickOptions.LoggingOptions,
                                                     target = SupportedProductTarget.IntuneApps OrElse target = SupportedProductTarget.IntuneUpdates).OwnedBy(Me)

            Dim loggingOptionsDialogResult As Boolean? = loggingOptionsView.ShowDialog
            If loggingOptionsDialogResult = True Then
                Dim loggingOptionsViewModel As ManageLoggingOptionsViewModel = loggingOptionsView.DataContext
                selectedProduct.RightClickOptions.LoggingOptions = loggingOptionsViewModel.ProductLoggingOptions.CloneModel()
                HasChanged = True
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The three SetRepublishProduct overloads differ only in scope. This one builds a flag with no
    ''' vendor or product ID and passes it to UpdateRepublishFlags; its AllVendors argument only
    ''' selects the overload. Note that RepublishFlag takes recreateAssignments before
    ''' supersedeOption, the reverse of this method's parameters.
    ''' </summary>
    Private Sub SetRepublishProduct(ByRef selectedVendor As AllVendors, republish As Boolean, supersedeOption As Boolean, recreateAssignments As Boolean, productType As Enums.ProductType, packageSource As Enums.PackageSource, tenantId As Guid?)
        Dim republishFlag As New RepublishFlag(productType, packageSource, republish, recreateAssignments, supersedeOption, tenantId)
        _coreSettingsService.UpdateRepublishFlags(republishFlag)
    End Sub

    ''' <summary>
    ''' Scopes the republish flag to this vendor through its VendorId.
    ''' </summary>
    Private Sub SetRepublishProduct(ByRef selectedVendor As Vendor, republish As Boolean, supersedeOption As Boolean, recreateAssignments As Boolean, productType As Enums.ProductType, packageSource As Enums.PackageSource, tenantId As Guid?)
        Dim republishFlag As New RepublishFlag(selectedVendor.VendorId, productType, packageSource, republish, recreateAssignments, supersedeOption, tenantId)
        _coreSettingsService.UpdateRepublishFlags(republishFlag)
    End Sub

    ''' <summary>
    ''' Scopes the flag to one product and goes through UpdateRepublishFlag (singular). Unlike the
    ''' recreate-detection and publish-now product overloads, it is applied whether or not the
    ''' product is enabled.
    ''' </summary>
    Private Sub SetRepublishProduct(ByRef selectedProduct As Product, republish As Boolean, supersedeOption As Boolean, recreateAssignments As Boolean, productType As Enums.ProductType, packageSource As Enums.PackageSource, tenantId As Guid?)
        Dim republishFlag As New RepublishFlag(selectedProduct.ProductId, productType, packageSource, republish, recreateAssignments, supersedeOption, tenantId)
        _coreSettingsService.UpdateRepublishFlag(republishFlag)
    End Sub

    ''' <summary>
    ''' Writes a recreate-detection flag with no vendor or product ID; the AllVendors argument only
    ''' picks this overload.
    ''' </summary>
    Private Sub SetRecreateDetection(ByRef allVendors As AllVendors, recreateDetection As Boolean, productType As Enums.ProductType, packageSource As Enums.PackageSource, tenantId As Guid?)
        Dim republishFlag As New RecreateDetectionFlag(productType, packageSource, recreateDetection, tenantId)
        _coreSettingsService.UpdateRecreateDetectionFlags(republishFlag)
    End Sub

    ''' <summary>
    ''' Scopes the recreate-detection flag to the vendor's ID.
    ''' </summary>
    Private Sub SetRecreateDetection(ByRef selectedVendor As Vendor, recreateDetection As Boolean, productType As Enums.ProductType, packageSource As Enums.PackageSource, tenantId As Guid?)
        Dim recreateDetectionFlag As New RecreateDetectionFlag(selectedVendor.VendorId, productType, packageSource, recreateDetection, tenantId)
        _coreSettingsService.UpdateRecreateDetectionFlags(recreateDetectionFlag)
    End Sub

    Private Sub SetRecreateDetection(ByRef selectedProduct As Product, recreateDetection As Boolean, productType As Enums.ProductType, packageSource As Enums.PackageSource, tenantId As Guid?)
        ' A disabled product is skipped entirely, so its stored flag stays as it was.
        If selectedProduct.Enabled Then
            Dim recreateDetectionFlag As New RecreateDetectionFlag(selectedProduct.ProductId, productType, packageSource, recreateDetection, tenantId)
            _coreSettingsService.UpdateRecreateDetectionFlag(recreateDetectionFlag)
        End If
    End Sub

    ''' <summary>
    ''' Publish-now flag with no vendor or product ID; the three overloads match the
    ''' recreate-detection ones.
    ''' </summary>
    Private Sub SetPublishNow(ByRef allVendors As AllVendors, publishNow As Boolean, productType As Enums.ProductType, packageSource As Enums.PackageSource, tenantId As Guid?)
        Dim publishNowFlag As New PublishNowFlag(productType, packageSource, publishNow, tenantId)
        _coreSettingsService.UpdatePublishNowFlags(publishNowFlag)
    End Sub

    ''' <summary>
    ''' Scopes the publish-now flag to the vendor's ID.
    ''' </summary>
    Private Sub SetPublishNow(ByRef selectedVendor As Vendor, publishNow As Boolean, productType As Enums.ProductType, packageSource As Enums.PackageSource, tenantId As Guid?)
        Dim publishNowFlag As New PublishNowFlag(selectedVendor.VendorId, productType, packageSource, publishNow, tenantId)
        _coreSettingsService.UpdatePublishNowFlags(publishNowFlag)
    End Sub

    Private Sub SetPublishNow(ByRef selectedProduct As Product, publishNow As Boolean, productType As Enums.ProductType, packageSource As Enums.PackageSource, tenantId As Guid?)
        ' As with recreate detection, disabled products are left untouched.
        If selectedProduct.Enabled Then
            Dim publishNowFlag As New PublishNowFlag(selectedProduct.ProductId, productType, packageSource, publishNow, tenantId)
            _coreSettingsService.UpdatePublishNowFlag(publishNowFlag)
        End If
    End Sub

    ''' <summary>
    ''' Builds the wsyncmgr.log path from the product's install directory in HKLM. For example, an
    ''' "Installation directory" of D:\Dir gives D:\Dir\Logs\wsyncmgr.log. A missing key returns an
    ''' empty string. A missing value makes ToString run on Nothing and throw; the exception is
    ''' caught, so the result is also empty.
    ''' </summary>
    Private Function GetSyncMgrLogPath() As String
        Try
            'If installation is present then the below registry key must not be null
            Dim regkey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\SMS\Setup", False)

            If Not regkey Is Nothing Then
                Dim configMgrDirectory As String = regkey.GetValue("Installation directory").ToString
                Return IO.Path.Combine(configMgrDirectory, "Logs", "wsyncmgr.log")
            End If
        Catch
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Hands the string to Process.Start, so the shell opens it with its associated handler.
    ''' Failures appear as an error message box instead of propagating.
    ''' </summary>
    Friend Shared Sub StartNewProcess(ByRef url As String)
        Try
            Process.Start(url)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one of the service's custom commands (named for the log) through the service control manager; the service
    ''' runs it in OnCustomCommand. Failures go to an error dialog.
    ''' </summary>
    Friend Shared Sub SendSmartCommand(commandName As String, commandCode As Integer)
        Try
            Logger.Write($"Sending the command {commandName} ({commandCode}) to the service", Logger.Severity.Information)
            ' The controller is disposed as soon as the command is sent. ExecuteCommand only
            ' accepts custom command codes the service control manager allows (128 to 255); others
            ' raise an exception, which lands in the error dialog.
            Using controller As New ServiceController(_serviceName)
                controller.ExecuteCommand(commandCode)
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the Product objects of checked product nodes, in tree order. Each Tag is added
    ''' as-is, so every checked node there is expected to carry a Product.
    ''' </summary>
    Friend Function GetEnabledUpdateList() As List(Of Product)
        'for storing all enabled updates
        Dim EnabledUpdateList As New List(Of Product)

        Try
            ' Only checked product nodes under the RallaTix products node are collected. If an
            ' error occurs partway, the products gathered so far are still returned.
            For Each vendorNode As TreeNode In TreeviewHelper.GetRallaTixProductsNode(trvVendors).Nodes
                For Each productNode As TreeNode In vendorNode.Nodes
                    If productNode.Checked Then
                        'Add to Enabled Products
                        EnabledUpdateList.Add(productNode.Tag)
                    End If
                Next
            Next
        Catch ex As Exception
            Logger.Write($"An error occurred while listing enabled updates: {ex.Message}", Logger.Severity.Errors)
        End Try

        Return EnabledUpdateList
    End Function

    ''' <summary>
    ''' Returns defaultData when the key is missing (OpenSubKey gives Nothing and the call throws)
    ''' or when the stored value cannot be converted to Integer. A missing value also yields
    ''' defaultData through GetValue's default argument.
    ''' </summary>
    Private Function GetRegistryValueAsInteger(keyName As String, valueName As String, defaultData As Integer) As Integer
        Try
            Return Registry.LocalMachine.OpenSubKey(keyName, False).GetValue(valueName, defaultData)
        Catch
        End Try

        Return defaultData
    End Function

    ''' <summary>
    ''' Hides a tab by removing it from tabSettings; ShowTab puts it back. The Contains check keeps
    ''' a repeated hide from failing. Any exception is swallowed.
    ''' </summary>
    Private Sub HideTab(ByRef tab As TabPage)
        Try
            If tabSettings.Contains(tab) Then
                tabSettings.TabPages.Remove(tab)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reinserts the tab at the given index only if it is absent, so showing twice adds no
    ''' duplicate. An index outside the current tab range throws and is swallowed, which leaves the
    ''' tab hidden.
    ''' </summary>
    Private Sub ShowTab(ByRef tab As TabPage, ByRef index As Integer)
        Try
            If Not tabSettings.Contains(tab) Then
                tabSettings.TabPages.Insert(index, tab)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Despite its name, this switches Enabled, not Visible, on the four certificate buttons
    ''' together.
    ''' </summary>
    Private Sub ChangeManageCertButtonsVisibility(ByRef isEnable As Boolean)
        btnShowCert.Enabled = isEnable
        btnImportCert.Enabled = isEnable
        btnExportCert.Enabled = isEnable
        btnCreateSelfSignedCert.Enabled = isEnable
    End Sub

    Private Sub CheckAvailableDiskspace()
        ' The progress scope is open for the whole check and closes through Using even when an
        ' exception occurs.
        Using _progressService.BeginScope(Nothing, Nothing, Nothing)
            _progressService.SetMessage("Checking available disk space...")

            Try
                Dim currentDirectory = CylaTra.FileSystem.GetCurrentDirectory()

                Logger.Write($"Checking free disk space on [{currentDirectory}]", Logger.Severity.Information)

                ' The threshold is FIFTY_MEGABYTES, measured on the current directory. Falling
                ' short logs a warning and shows a dialog but does not stop anything. Errors from
                ' the check are only logged.
                If Not CylaTra.FileSystem.HasEnoughFreespace(currentDirectory, FIFTY_MEGABYTES) Then
                    Logger.Write($"The available disk space on [{currentDirectory}] is less than [{FIFTY_MEGABYTES}] bytes.", Logger.Severity.WARNING)

                    _messageDialogService.ShowWarning(My.Resources.WarninMsg_NotMuchFreeDiskspace, "Warning", Enums.MessageDialogButton.OK)
                End If
            Catch ex As Exception
                Logger.Write($"An error occurred while checking available disk space: {ex.Message}", Logger.Severity.Errors)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Shows the service state in LblServiceStatus. Running, Stopped and the two pending states get
    ''' their own text and colour. Any other state, such as Paused, or any failure to query the
    ''' service (for instance when it is not installed) leaves the default "Unknown" in black.
    ''' </summary>
    Private Sub DisplayServiceStatus()
        Dim statusLabel As String = "Unknown"
        Dim colorValue = Color.Black

        Try
            Dim controller As New ServiceController(_serviceName)

            Select Case controller.Status
                Case ServiceControllerStatus.Running
                    statusLabel = controller.Status.ToString
                    colorValue = Color.LimeGreen
                Case ServiceControllerStatus.Stopped
                    statusLabel = controller.Status.ToString
                    colorValue = Color.Red
                Case ServiceControllerStatus.StartPending
                    statusLabel = "Start Pending"
                    colorValue = Color.Gold
                Case ServiceControllerStatus.StopPending
                    statusLabel = "Stop Pending"
                    colorValue = Color.Gold
            End Select
        Catch ex As Exception
            Logger.Write($"Unable to get service's status: {ex.Message}", Logger.Severity.Errors)
        End Try

        LblServiceStatus.ForeColor = colorValue
        LblServiceStatus.Text = statusLabel
        ' Refresh repaints the label at once, so the new status shows even if the UI thread stays
        ' busy afterwards.
        LblServiceStatus.Refresh()
    End Sub

    ''' <summary>
    ''' The dialog is given the product's RightClickOptions directly. Here an accepted dialog only
    ''' raises HasChanged; nothing else is copied back in this method.
    ''' </summary>
    Private Sub ChangeSccmAppUpdateModeForProduct(clickedProduct As Product)
        Dim configMgrAppRetentionOptionsView As ConfigMgrAppRetentionOptionsView =
            _subFormFactory.CreateConfigMgrAppRetentionOptionsView(clickedProduct.RightClickOptions).OwnedBy(Me)

        If configMgrAppRetentionOptionsView.ShowDialog = True Then
            HasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Seeds the dialog with the vendor's default options. On OK the view model writes its settings
    ''' into the options of each product under the vendor's tree node. The loop walks child nodes,
    ''' not the vendor's Products list, so only products shown under that node are changed.
    ''' </summary>
    Private Sub ChangeSccmAppUpdateModeForVendor(vendorNode As TreeNode)
        Dim selectedVendor As Vendor = vendorNode.Tag
        Dim configMgrAppRetentionOptionsView As ConfigMgrAppRetentionOptionsView =
            _subFormFactory.CreateConfigMgrAppRetentionOptionsView(selectedVendor.DefaultRightClickOptions).OwnedBy(Me)

        If configMgrAppRetentionOptionsView.ShowDialog = True Then
            Dim configMgrAppRetentionOptionsViewModel As ConfigMgrAppRetentionOptionsViewModel = configMgrAppRetentionOptionsView.DataContext

            For Each productNode As TreeNode In vendorNode.Nodes
                Dim selectedProduct As Product = productNode.Tag
                configMgrAppRetentionOptionsViewModel.ApplySettingsToRightClickOptions(selectedProduct.RightClickOptions)
            Next

            HasChanged = True
        End If
    End Sub
End Class
End Namespace
