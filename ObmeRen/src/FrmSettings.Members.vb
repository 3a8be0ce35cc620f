Imports System.IO
Imports System.Net
Imports System.Threading
Imports AlroRex
Imports AlroRex.ConfigApi.Client.Interfaces
Imports AlroRex.ConfigApi.DTOs
Imports AlroRex.Events
Imports AlroRex.Factories.Interfaces
Imports AlroRex.Helpers
Imports AlroRex.Net
Imports AlroRex.Repositories
Imports AlroRex.Repositories.Interfaces
Imports AlroRex.Services.Interfaces
Imports AlroRex.UI.Services
Imports IxnoVik
Imports PelbeFen
Imports SoltaTo
Imports SoltaTo.FeedBackControl
Imports SoltaTo.Intune
Imports TallaLin.Interfaces
Imports TordeNia
Imports TordeNia.Dtos
Imports TordeNia.Intune
Imports evlaDex.Shared.Enums
Imports MelviLio
Imports VellaRix
Imports CalteVan.Services
Imports CalteVan.View
Imports CalteVan.ViewModel

Namespace ObmeRen
''' <summary>
''' The settings form's start (constructor and Load), its state properties, the handlers of its
''' controls, of the tenant manager and of the feedback control, and the helpers its other parts
''' call.
''' </summary>
Partial Public Class FrmSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The catalog a right-click menu acts on. Its values line up with PelbeFen's
    ''' SupportedProductTarget (WSUS, SCCM, IntuneApps, IntuneUpdates), which the WPF views take.
    ''' </summary>
    Public Enum SupportedProductTarget
        Updates
        None
        IntuneApps
        IntuneUpdates
    End Enum

    Private Const _trialLicenseText As String = "Limited Trial Mode Activated"

    Private ReadOnly _subWinFormFactory As ISubWinFormFactory
    Private ReadOnly _selfUpdateClient As ISelfUpdateClient

#Region "Constructor and Load"

    Public Sub New(licenseService As ILicenseService,
                   featureManagerService As IFeatureManagerService,
                   serviceActionClient As IServiceActionClient,
                   progressService As IProgressService,
                   subFormFactory As CalteVan.DI.ISubFormFactory,
                   subWinFormFactory As ISubWinFormFactory,
                   certificateValidator As ICertificateValidationManager,
                   cloudConnectionApiClient As ICloudConnectionApiClient,
                   heartbeatClient As IHeartbeatClient,
                   productSelectionsClient As IProductSelectionsClient,
                   customSupportedProductsClient As ISupportedProductsClient,
                   coreSettingsService As ICoreSettingsService,
                   velverenGeoService As IVelverenGeoService,
                   velverenUserAuthSettingsService As IVelverenUserAuthSettingsService,
                   velverenUsersService As IVelverenUserAuthUsersService,
                   proxyFactory As IFactory(Of IWebProxy),
                   downloaderFactory As IFactory(Of IDownloader),
                   eventAggregator As IEventAggregator,
                   registryHelper As IRegistry,
                   mailNotificationService As INotificationMailService,
                   certificateClient As ICertificateClient,
                   messageDialogService As IMessageDialogService,
                   themeService As IThemeService,
                   usageService As IUsageService,
                   cancellationTokenSource As CancellationTokenSource,
                   configMgrService As IConfigMgrService,
                   sqlDbRepository As ConfigMgrSqlDbRepository,
                   packageRepository As IPackageRepository,
                   intuneClient As IIntuneClient,
                   wsusService As IWsusService,
                   customProductsRepo As ISupportedVendorsRepository,
                   selfUpdateClient As ISelfUpdateClient)

        InitializeComponent()

        _licenseService = licenseService
        _featureManagerService = featureManagerService
        _serviceActionClient = serviceActionClient
        _progressService = progressService
        _subFormFactory = subFormFactory
        _subWinFormFactory = subWinFormFactory
        _certificateValidator = certificateValidator
        _cloudConnectionApiClient = cloudConnectionApiClient
        _heartbeatClient = heartbeatClient
        _productSelectionsClient = productSelectionsClient
        _customSupportedProductsClient = customSupportedProductsClient
        _coreSettingsService = coreSettingsService
        _velverenGeoService = velverenGeoService
        _velverenUserAuthSettingsService = velverenUserAuthSettingsService
        _velverenUsersService = velverenUsersService
        _proxyFactory = proxyFactory
        _downloaderFactory = downloaderFactory
        _eventAggregator = eventAggregator
        _eventLogHelper = New EventLogHelper()
        _registryHelper = registryHelper
        _mailNotificationService = mailNotificationService
        _certificateClient = certificateClient
        _messageDialogService = messageDialogService
        _themeService = themeService
        _usageService = usageService
        _cancellationTokenSource = cancellationTokenSource
        _configMgrService = configMgrService
        _sqlDbRepository = sqlDbRepository
        _packageRepository = packageRepository
        _intuneClient = intuneClient
        _wsusService = wsusService
        _customProductsRepo = customProductsRepo
        _selfUpdateClient = selfUpdateClient

        _disposables = New CompositeDisposable()
        _checkboxCooldowns = New Dictionary(Of CheckBox, DateTime)
        GrayTextBrush = New SolidBrush(SystemColors.GrayText)
        IconCache = New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)
        UnfilteredTreeviewNodes = New Dictionary(Of Enums.ProductType, List(Of TreeNode))
        _productSelections = New Dictionary(Of Guid, IDictionary(Of String, Boolean))
        _semaphoreSlimConfigMgrTreeview = New SemaphoreSlim(1, 1)
        _semaphoreSlimIntuneAppTreeview = New SemaphoreSlim(1, 1)
        _semaphoreSlimIntuneUpdateTreeview = New SemaphoreSlim(1, 1)

        _normalFont = trvVendors.Font
        _strikeOutFont = New Font(trvVendors.Font, FontStyle.Strikeout)
        _highlightingColor = Color.LightYellow
        _normalColor = SystemColors.Window
        _buttonNormalColor = btnShowBaseInstallOptions.BackColor

        ' The tenant manager is not placed by the designer; it sits above the Intune Apps tree.
        tenantMgr = New TenantManager() With {.Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        tenantMgr.Location = New Point(TabIntuneApps.ClientSize.Width - tenantMgr.Width - 3, 3)
        TabIntuneApps.Controls.Add(tenantMgr)
        tenantMgr.BringToFront()

        _advancedOptions = AdvancedOptions
        _advancedOptionsVM = _subFormFactory.CreateAdvancedOptionsViewModel(AdvancedOptions)
        _syncScheduleViewModel = _subFormFactory.CreateSyncScheduleViewModel(SyncSchedule)
        _disposables.Add(_eventAggregator.Subscribe(Of SettingsChangedEvent)(AddressOf HostedTabs_SettingsChanged))
    End Sub

    ''' <summary>
    ''' The hosted WPF tabs' view models announce their edits on the shared event aggregator; such an
    ''' edit is an edit of the form, the form's own loading is not.
    ''' </summary>
    Private Sub HostedTabs_SettingsChanged(e As SettingsChangedEvent)
        If Not _Loading AndAlso e.HasChanges Then HasChanged = True
    End Sub

    Private Async Sub FrmSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _Loading = True
        Cursor = Cursors.WaitCursor
        Try
            feedBackCtrl = TitleBarContainer.CreateInstance(Me)

            Settings = _coreSettingsService.GetCoreSettings()
            Logger.MinimumSeverity = Settings.MinimumSeverity
            _configApiAvailable = (Await _heartbeatClient.CheckHeartbeatAsync()) IsNot Nothing
            Try
                If Await _wsusService.IsConnected() Then
                    _UseExternalSql = (Await _wsusService.GetWsusConfiguration()).UseExternalSql
                End If
            Catch ex As Exception
                Logger.WriteException("while reading the WSUS configuration", ex, Logger.Severity.Warning, "", False)
            End Try

            DisplayServiceStatus()
            CheckAvailableDiskspace()
            CreateContextMenu()
            Await SetUIFromSettings()

            SetupAlertsTab()
            SetupCloudTab()
            CustomerLicense = Await _licenseService.GetLicense()
            Await SetupLicense()
            Await SetupSupportedProducts()
            Await DisplayCertificateStatus()
            CheckIfOptionsButtonsNeedHighlight()
            PrepareDownloadManager()
            btnOpenWsyncmgrLog.Visible = Not String.IsNullOrEmpty(GetSyncMgrLogPath())
            btnUpgradeNow.Enabled = If((Await _selfUpdateClient.GetStatusAsync())?.IsServiceUpdateAvailable, False)
        Catch ex As Exception
            ShowConnectivityError("while loading the settings", ex)
        Finally
            HasChanged = False
            _Loading = False
            Cursor = Cursors.Default
        End Try
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The settings this form edits; Apply saves them through the core settings service.
    ''' </summary>
    Private Property Settings As AlroRex.Settings.CoreSettings

    Private Property CustomerLicense As Licensing.License
        Get
            Return _customerLicense
        End Get
        Set(value As Licensing.License)
            _customerLicense = value
        End Set
    End Property

    ''' <summary>
    ''' Set by every edit that Apply has not saved yet; Apply is offered while it is set.
    ''' </summary>
    Private Property HasChanged As Boolean
        Get
            Return _hasChanged
        End Get
        Set(value As Boolean)
            _hasChanged = value
            btnApply.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Path of a local supported-products file that replaces the catalog while it exists.
    ''' </summary>
    Private Property CustomSupportedProducts As String
        Get
            Return _CustomSupportedProducts
        End Get
        Set(value As String)
            _CustomSupportedProducts = value
        End Set
    End Property

    Private Property InternalScriptsAdded As Boolean
        Get
            Return _InternalScriptsAdded
        End Get
        Set(value As Boolean)
            _InternalScriptsAdded = value
        End Set
    End Property

    ''' <summary>
    ''' True when WSUS keeps its database on an external SQL server, read at Load.
    ''' </summary>
    Private ReadOnly Property UseExternalSql As Boolean
        Get
            Return _UseExternalSql
        End Get
    End Property

    Private Property AutoSelectingTenant As Boolean
        Get
            Return _AutoSelectingTenant
        End Get
        Set(value As Boolean)
            _AutoSelectingTenant = value
        End Set
    End Property

    Private Property AddingNewTenant As Boolean
        Get
            Return _AddingNewTenant
        End Get
        Set(value As Boolean)
            _AddingNewTenant = value
        End Set
    End Property

    ''' <summary>
    ''' While set, the settings are saved without the misconfiguration checks.
    ''' </summary>
    Private Property IsSettingValidationDisabled As Boolean

#End Region

#Region "Setup"

    Private Async Function SetupLicense() As Task
        If CustomerLicense Is Nothing Then
            CustomerLicense = Await _licenseService.GetLicense()
        End If
        DisplayLicenseStatus()
        Await AlignUIWithSubscriptionLevel()
    End Function

    ''' <summary>
    ''' The alerts tab shows the SMTP settings above the webhook list, each with its view model.
    ''' </summary>
    Private Sub SetupAlertsTab()
        _smtpViewModel = _subFormFactory.Retrieve(Of SmtpSettingsViewModel)()
        SmtpSettingsView.DataContext = _smtpViewModel
        _subFormFactory.CreateWebhookListControlViewModel(WebhookListControl2)
        wpfHostAlertsTab.Child = AlertsTabView
        AlertsTabView.TopView = SmtpSettingsView
        AlertsTabView.BottomView = WebhookListControl2
    End Sub

    Private Sub SetupCloudTab()
        CloudView1 = _subFormFactory.CreateCloudView()
        cloudElementHost.Child = CloudView1
    End Sub

    Private Sub PrepareDownloadManager()
        Downloader = _downloaderFactory.CreateInstance()
    End Sub

    Private Sub ShowConnectivityError(context As String, ex As Exception)
        Logger.WriteException(context, ex, Logger.Severity.Errors, "", False)
        If Not _connectivityErrorShown Then
            _connectivityErrorShown = True
            ExceptionDisplayHelper.DisplayExceptionMessage(ex, contextMessage:=$"An error occurred {context}.")
        End If
    End Sub

    Private Function HasCatalogIdentityChanged(licenseKey As String, useTrialCatalog As Boolean) As Boolean
        Return Not String.Equals(licenseKey, Settings.LicenseKey, StringComparison.Ordinal) OrElse useTrialCatalog <> Settings.UseTrialCatalog
    End Function

    Private Function HasProxyConfigurationChanged(proxyMethod As Enums.ProxyMethods, proxyUrl As String, proxyPort As Integer, proxyUsername As String, proxyPassword As String) As Boolean
        Return proxyMethod <> Settings.ProxyMethod OrElse
               Not String.Equals(proxyUrl, Settings.ProxyUrl, StringComparison.OrdinalIgnoreCase) OrElse
               proxyPort <> Settings.ProxyPort OrElse
               Not String.Equals(proxyUsername, Settings.ProxyLogin, StringComparison.Ordinal) OrElse
               Not String.Equals(proxyPassword, Settings.ProxyPassword, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' The service reads the proxy only when it starts, so a changed proxy asks for a restart.
    ''' </summary>
    Private Sub PromptServiceRestartForProxyChange()
        If _messageDialogService.ShowQuestion("The proxy settings have changed. The service uses them only after it restarts. Restart the service now?",
                                              "Restart Service?", Enums.MessageDialogButton.YesNo) = Enums.MessageDialogResult.Yes Then
            RestartService()
        End If
    End Sub

#End Region

#Region "Tree fill, locks and filters"

    Private Sub ReleaseSlim(productType As Enums.ProductType)
        Select Case productType
            Case Enums.ProductType.ConfigMgrApp, Enums.ProductType.ConfigMgrCustomApp
                _semaphoreSlimConfigMgrTreeview.Release()
            Case Enums.ProductType.IntuneApp, Enums.ProductType.IntuneCustomApp
                _semaphoreSlimIntuneAppTreeview.Release()
            Case Enums.ProductType.IntuneUpdate, Enums.ProductType.IntuneCustomUpdate
                _semaphoreSlimIntuneUpdateTreeview.Release()
        End Select
    End Sub

    Private Sub FillIntuneAppTreeview(tenant As Tenant, productSelections As IDictionary(Of String, Boolean))
        If tenant Is Nothing OrElse _supportedProductsForIntuneApps Is Nothing Then Return
        Dim allowArmSupport = _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowArmSupport).GetAwaiter().GetResult()
        FillVendorsTreeView(TrvIntuneApps, _supportedProductsForIntuneApps, tenant.EnabledApplications, tenant.DefaultRightClickOptionsForIntuneApps, False, allowArmSupport, productSelections)
    End Sub

    Private Sub FillIntuneUpdateTreeview(tenant As Tenant, productSelections As IDictionary(Of String, Boolean))
        If tenant Is Nothing OrElse _supportedProductsForIntuneUpdates Is Nothing Then Return
        Dim allowArmSupport = _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowArmSupport).GetAwaiter().GetResult()
        FillVendorsTreeView(TrvIntuneUpdates, _supportedProductsForIntuneUpdates, tenant.EnabledUpdates, tenant.DefaultRightClickOptionsForIntuneUpdates, False, allowArmSupport, productSelections)
    End Sub

    ''' <summary>
    ''' Custom products come from the vendor's cloud catalog, so they are shown only while the
    ''' publisher is connected to it; otherwise their nodes are removed.
    ''' </summary>
    Private Async Function DisplayCustomProducts(connection As PublisherConnection, productSelections As IDictionary(Of String, Boolean)) As Task
        If connection IsNot Nothing AndAlso connection.IsConfigured AndAlso TypeOf _customProductsRepo Is SupportedVendorsRepository Then
            Await LockSlim(Enums.ProductType.ConfigMgrApp)
            Try
                Await FillCustomSccmTreeview()
            Finally
                ReleaseSlim(Enums.ProductType.ConfigMgrApp)
            End Try
            Await LockSlim(Enums.ProductType.IntuneCustomApp)
            Try
                Await FillCustomIntuneAppTreeview(tenantMgr.SelectedTenant, productSelections)
            Finally
                ReleaseSlim(Enums.ProductType.IntuneCustomApp)
            End Try
            Await LockSlim(Enums.ProductType.IntuneCustomUpdate)
            Try
                Await FillCustomIntuneUpdateTreeview(tenantMgr.SelectedTenant, productSelections)
            Finally
                ReleaseSlim(Enums.ProductType.IntuneCustomUpdate)
            End Try
        Else
            ClearCustomConfigMgrAppsNode()
            ClearCustomIntuneAppsNode()
            ClearCustomIntuneUpdatesNode()
        End If
    End Function

    Private Sub ClearCustomConfigMgrAppsNode()
        TreeviewHelper.GetCustomProductsNode(trvBaseInstall)?.Remove()
    End Sub

    Private Sub ClearCustomIntuneAppsNode()
        TreeviewHelper.GetCustomProductsNode(TrvIntuneApps)?.Remove()
    End Sub

    Private Sub ClearCustomIntuneUpdatesNode()
        TreeviewHelper.GetCustomProductsNode(TrvIntuneUpdates)?.Remove()
    End Sub

    ''' <summary>
    ''' Keeps a copy of a tree's nodes, so that the nodes that filtering removes come back.
    ''' </summary>
    Private Sub CacheUnfilteredNodes(productType As Enums.ProductType)
        Dim trv = GetProductTreeview(productType)
        If trv Is Nothing Then Return
        UnfilteredTreeviewNodes(productType) = trv.Nodes.Cast(Of TreeNode)().Select(Function(n) CType(n.Clone(), TreeNode)).ToList()
    End Sub

    Private Function RetrieveUnfilteredNodes(productType As Enums.ProductType) As TreeNode()
        Dim nodes As List(Of TreeNode) = Nothing
        If UnfilteredTreeviewNodes.TryGetValue(productType, nodes) Then
            UnfilteredTreeviewNodes.Remove(productType)
            Return nodes.ToArray()
        End If
        Return Array.Empty(Of TreeNode)()
    End Function

    ''' <summary>
    ''' Removes, below and including node, every node that is unchecked and keeps no checked node
    ''' below it.
    ''' </summary>
    Private Sub RemoveUncheckedNodes(node As TreeNode)
        For cnt = node.Nodes.Count - 1 To 0 Step -1
            RemoveUncheckedNodes(node.Nodes(cnt))
        Next
        If Not node.Checked AndAlso node.Nodes.Count = 0 Then node.Remove()
    End Sub

    Private Function GetProductTreeview(productType As Enums.ProductType) As TristateTreeview
        Select Case productType
            Case Enums.ProductType.ConfigMgrApp, Enums.ProductType.ConfigMgrCustomApp
                Return trvBaseInstall
            Case Enums.ProductType.IntuneApp, Enums.ProductType.IntuneCustomApp
                Return TrvIntuneApps
            Case Enums.ProductType.IntuneUpdate, Enums.ProductType.IntuneCustomUpdate
                Return TrvIntuneUpdates
            Case Enums.ProductType.WsusUpdate
                Return trvVendors
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' After the trees are refilled no filter is in force: the four hide-unselected boxes are
    ''' cleared without refilling the trees from the old copies, and the copy and search buttons
    ''' are offered.
    ''' </summary>
    Private Sub ResetShowHideCheckBoxes()
        RemoveHandler Updates_HideUnSelected.CheckedChanged, AddressOf Updates_HideUnSelected_CheckedChanged
        RemoveHandler CfgMgr_HideUnSelected.CheckedChanged, AddressOf CfgMgr_HideUnSelected_CheckedChanged
        RemoveHandler Intune_HideUnSelected.CheckedChanged, AddressOf Intune_HideUnSelected_CheckedChanged
        RemoveHandler IntuneUpdates_HideUnSelected.CheckedChanged, AddressOf IntuneUpdates_HideUnSelected_CheckedChanged
        Try
            For Each cb In {Updates_HideUnSelected, CfgMgr_HideUnSelected, Intune_HideUnSelected, IntuneUpdates_HideUnSelected}
                cb.Checked = False
                cb.BackgroundImage = My.Resources.Icon___Show_Selected
                toolTipFilterUnselected.SetToolTip(cb, My.Resources.toolTipFilterUnselected)
            Next
            btnCopyUpdatableProductsToSccm.Enabled = True
            BtnCopyUpdatableProductsToIntuneApps.Enabled = True
            BtnCopyIntuneAppProductsToIntuneUpdates.Enabled = True
            For Each btn In {btnSearchProducts, btnSearchInstallableApps, BtnSearchIntuneApps, BtnSearchIntuneUpdates}
                btn.Enabled = True
            Next
            UnfilteredTreeviewNodes.Clear()
        Finally
            AddHandler Updates_HideUnSelected.CheckedChanged, AddressOf Updates_HideUnSelected_CheckedChanged
            AddHandler CfgMgr_HideUnSelected.CheckedChanged, AddressOf CfgMgr_HideUnSelected_CheckedChanged
            AddHandler Intune_HideUnSelected.CheckedChanged, AddressOf Intune_HideUnSelected_CheckedChanged
            AddHandler IntuneUpdates_HideUnSelected.CheckedChanged, AddressOf IntuneUpdates_HideUnSelected_CheckedChanged
        End Try
    End Sub

#End Region

#Region "Copy between trees"

    ''' <summary>
    ''' The products checked below a root node.
    ''' </summary>
    Private Function GetInstallableCandidates(rootNode As TreeNode) As List(Of Product)
        Dim candidates As New List(Of Product)
        For Each vendorNode As TreeNode In rootNode.Nodes
            For Each productNode As TreeNode In vendorNode.Nodes
                Dim product = TryCast(productNode.Tag, Product)
                If productNode.Checked AndAlso product IsNot Nothing Then candidates.Add(product)
            Next
        Next
        Return candidates
    End Function

    Private Shared Function IsSameProduct(a As Product, b As Product) As Boolean
        If a.ProductId.HasValue AndAlso b.ProductId.HasValue Then Return a.ProductId.Value = b.ProductId.Value
        Return String.Equals(a.Name, b.Name, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Checks the destination's products that match a candidate. With copied customizations, a
    ''' product that they exclude from auto-enrolment stays unchecked and struck out.
    ''' </summary>
    Private Sub EnableProducts(candidates As List(Of Product), destinationRoot As TreeNode, productType As Enums.ProductType, withCustomization As Boolean)
        Dim enabledCount As Integer = 0
        For Each vendorNode As TreeNode In destinationRoot.Nodes
            For Each productNode As TreeNode In vendorNode.Nodes
                Dim product = TryCast(productNode.Tag, Product)
                If product Is Nothing OrElse Not candidates.Any(Function(c) IsSameProduct(c, product)) Then Continue For
                If withCustomization AndAlso product.RightClickOptions.ExcludedFromAutoEnroll Then
                    productNode.Checked = False
                    productNode.NodeFont = _strikeOutFont
                Else
                    productNode.Checked = True
                    enabledCount += 1
                End If
            Next
        Next
        TryCast(destinationRoot.TreeView, TristateTreeview)?.UpdateNodesState()
        Logger.Write($"{enabledCount} of {candidates.Count} copied products enabled for {productType}.", Logger.Severity.Information)
        HasChanged = True
    End Sub

    ''' <summary>
    ''' Copies the all-vendors, vendor and product customizations of the source tree onto the
    ''' matching nodes of the destination tree.
    ''' </summary>
    Private Sub CopySelectedProductsCustomization(sourceRoot As TreeNode, destinationRoot As TreeNode, productType As Enums.ProductType)
        Dim sourceAllVendors = TryCast(sourceRoot.Tag, AllVendors)
        Dim destinationAllVendors = TryCast(destinationRoot.Tag, AllVendors)
        If sourceAllVendors IsNot Nothing AndAlso destinationAllVendors IsNot Nothing Then
            destinationAllVendors.DefaultRightClickOptions = sourceAllVendors.DefaultRightClickOptions.Clone()
        End If

        Dim copied As Integer = 0
        For Each sourceVendorNode As TreeNode In sourceRoot.Nodes
            Dim sourceVendor = TryCast(sourceVendorNode.Tag, Vendor)
            If sourceVendor Is Nothing Then Continue For
            Dim destinationVendorNode = destinationRoot.Nodes.Cast(Of TreeNode)().FirstOrDefault(Function(n) TypeOf n.Tag Is Vendor AndAlso String.Equals(CType(n.Tag, Vendor).Name, sourceVendor.Name, StringComparison.OrdinalIgnoreCase))
            If destinationVendorNode Is Nothing Then Continue For
            Dim destinationVendor = CType(destinationVendorNode.Tag, Vendor)
            destinationVendor.DefaultRightClickOptions = sourceVendor.DefaultRightClickOptions.Clone()

            For Each sourceProductNode As TreeNode In sourceVendorNode.Nodes
                Dim sourceProduct = TryCast(sourceProductNode.Tag, Product)
                If sourceProduct Is Nothing OrElse Not sourceProductNode.Checked Then Continue For
                For Each destinationProductNode As TreeNode In destinationVendorNode.Nodes
                    Dim destinationProduct = TryCast(destinationProductNode.Tag, Product)
                    If destinationProduct IsNot Nothing AndAlso IsSameProduct(sourceProduct, destinationProduct) Then
                        destinationProduct.RightClickOptions = sourceProduct.RightClickOptions.Clone()
                        copied += 1
                    End If
                Next
            Next
        Next
        Logger.Write($"Customizations of {copied} products copied for {productType}.", Logger.Severity.Information)
        HasChanged = True
    End Sub

#End Region

#Region "Settings from the trees"

    ''' <summary>
    ''' Keeps the auto-enrolment exclusion of a vendor's products that have no node in the tree.
    ''' </summary>
    Private Sub SaveExcludedProductsNotInTreeview(vendor As Vendor, vendorNode As TreeNode, patterns As List(Of SearchPattern))
        For Each product In vendor.Products
            If Not product.RightClickOptions.ExcludedFromAutoEnroll Then Continue For
            If vendorNode.Nodes.Cast(Of TreeNode)().Any(Function(n) n.Tag Is product) Then Continue For
            If patterns.Any(Function(p) p.ProductId.HasValue AndAlso product.ProductId.HasValue AndAlso p.ProductId.Value = product.ProductId.Value) Then Continue For
            patterns.Add(New SearchPattern(product.ProductId, vendor.VendorId) With {
                .Vendor = vendor.Name,
                .Product = product.Name,
                .ExcludedFromAutoEnroll = True
            })
        Next
    End Sub

    ''' <summary>
    ''' Keeps the exclusions of the vendors that the root's catalog holds and the tree does not show.
    ''' </summary>
    Private Sub SaveExcludedVendorsNotInTreeview(rootNode As TreeNode, patterns As List(Of SearchPattern))
        Dim allVendors = TryCast(rootNode.Tag, AllVendors)
        If allVendors Is Nothing Then Return
        For Each vendor In allVendors.Vendors
            Dim shown = rootNode.Nodes.Cast(Of TreeNode)().Any(Function(n) n.Tag Is vendor)
            If Not shown Then SaveExcludedProductsNotInTreeview(vendor, New TreeNode(), patterns)
        Next
    End Sub

    ''' <summary>
    ''' The saved form of a ConfigMgr application, as the WSUS entries are built in
    ''' SetSettingsFromUI, with the ConfigMgr options added.
    ''' </summary>
    Private Function GetSccmProduct(vendor As Vendor, product As Product) As SearchPattern
        Dim rco = product.RightClickOptions
        Dim sp = New SearchPattern(product.ProductId, vendor.VendorId) With {
            .AdditionalArg = rco.AdditionalArg,
            .Vendor = vendor.Name,
            .Product = product.Name,
            .CustomName = rco.CustomName,
            .ExcludedFromAutoEnroll = rco.ExcludedFromAutoEnroll,
            .Include = product.IncludeRule,
            .Exclude = product.ExcludeRule,
            .SqlSearchInclude = product.SqlSearchInclude,
            .SqlSearchExclude = product.SqlSearchExclude,
            .SqlSearchTarget = product.SqlSearchTarget,
            .SqlSearchVersionInclude = product.SqlSearchVersionInclude,
            .RunAs32On64 = product.RunAs32On64,
            .SilentUninstallArg = product.SilentUninstallArgument,
            .UninstallUseMainFile = product.UninstallUseMainFile,
            .UseUninstallString = product.UseUninstallString,
            .SkipRegistryKeyValidation = product.SkipRegistryKeyValidation,
            .SkipMsiCodeValidation = product.SkipMsiCodeValidation,
            .AppInstallBehavior = product.InstallationBehavior,
            .BlockingProcessManagementPolicy = rco.BlockingProcessManagementPolicy.Clone(),
            .CustomizedKillProcessList = rco.CustomizedKillProcessList,
            .CustomizedSkipProcessList = rco.CustomizedSkipProcessList,
            .PreCommand = rco.PreCommand,
            .PreCommandArgument = rco.PreCommandArgument,
            .PostCommand = rco.PostCommand,
            .PostCommandArgument = rco.PostCommandArgument,
            .TransformFile = rco.TransformFile,
            .CabTransformFile = rco.CabTransformFile,
            .IsFeatured = rco.IsFeatured,
            .ApplicableArchitectures = product.ApplicableArchitectures
        }
        sp.DisplayInfoCollection.Clear()
        sp.DisplayInfoCollection.AddRange(product.DisplayInfoCollection)
        sp.KillProcessList = If(rco.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip OrElse rco.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.None, String.Empty, product.KillProcessList)
        sp.SkipProcessList = If(rco.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip, product.SkipProcessList, String.Empty)
        sp.RegKeyDetection.Clear()
        sp.RegKeyDetection.AddRange(product.RegKeyDetection)
        If rco.ReturnCodes.Any() Then
            sp.ReturnCodes.AddRange(rco.ReturnCodes)
        ElseIf product.ReturnCodes.Any() Then
            sp.ReturnCodes.AddRange(product.ReturnCodes)
        End If
        sp.ShortcutFileName = If(rco.IsDeleteShortCutEnabled, product.ShortcutFileName, String.Empty)
        If rco.IsDisableSelfUpdaterEnabled AndAlso product.SelfUpdaterActions.Count <> 0 Then
            sp.SelfUpdaterActions.Clear()
            sp.SelfUpdaterActions.AddRange(product.SelfUpdaterActions)
        End If
        If product.SupportsLogging Then
            sp.ConfigureLogging(rco.LoggingOptions)
            sp.LoggingSwitch = product.LoggingSwitch
        End If
        sp.AdditionalFiles.AddRange(rco.AdditionalFiles)
        sp.AdditionalFolders.AddRange(rco.AdditionalFolders)
        sp.SccmFolder = rco.SccmFolder
        sp.SccmAdminCategories.AddRange(rco.SccmAdminCategories)
        sp.SccmUserCategories.AddRange(rco.SccmUserCategories)
        sp.SccmAppRoleScopeTagIds.AddRange(rco.SccmRoleScopeTagIDs)
        sp.SccmEnforceRoleScopeTags = rco.SccmEnforceRoleScopeTags
        sp.SccmAppUpdateMode = rco.SccmAppUpdateMode
        sp.SccmAppRetentionRange = rco.SccmAppRetentionRange
        sp.SccmAppUpgradeDelay = rco.SccmAppUpgradeDelay
        Return sp
    End Function

    Private Sub UpdateIntuneApplicationsSettingsFromUI(tenant As Tenant)
        If tenant Is Nothing OrElse AutoSelectingTenant Then Return
        tenant.EnableApplicationsPublishing = ChkBxCreateIntuneApps.Checked
        UpdateIntuneTenantListFromTree(TrvIntuneApps, tenant, tenant.EnabledApplications, tenant.DefaultRightClickOptionsForIntuneApps)
    End Sub

    Private Sub UpdateIntuneUpdateSettingsFromUI(tenant As Tenant)
        If tenant Is Nothing OrElse AutoSelectingTenant Then Return
        tenant.EnableUpdatesPublishing = ChkBxCreateIntuneUpdates.Checked
        UpdateIntuneTenantListFromTree(TrvIntuneUpdates, tenant, tenant.EnabledUpdates, tenant.DefaultRightClickOptionsForIntuneUpdates)
    End Sub

    ''' <summary>
    ''' Rebuilds a tenant's catalog entries and default options from a tree, as the custom entries
    ''' are rebuilt in UpdateIntuneCustomApplicationsSettingsFromUI. An empty tree keeps the
    ''' previous entries.
    ''' </summary>
    Private Sub UpdateIntuneTenantListFromTree(trv As TristateTreeview, tenant As Tenant, patterns As List(Of SearchPattern), defaults As Dictionary(Of String, RightClickOptions))
        Dim rootNode = TreeviewHelper.GetRallaTixProductsNode(trv)
        If rootNode Is Nothing OrElse rootNode.Nodes.Count = 0 Then Return
        patterns.Clear()
        defaults.Clear()
        Dim allVendors = TryCast(rootNode.Tag, AllVendors)
        If allVendors IsNot Nothing Then defaults.Add("AllVendors", allVendors.DefaultRightClickOptions)
        For Each vendorNode As TreeNode In rootNode.Nodes
            Dim vendor = TryCast(vendorNode.Tag, Vendor)
            If vendor Is Nothing Then Continue For
            If Not defaults.ContainsKey(vendor.Name) Then defaults.Add(vendor.Name, vendor.DefaultRightClickOptions)
            If Not TreeviewHelper.HasCheckedChildNodes(vendorNode) AndAlso vendor.GetExcludeProductCount <= 0 Then Continue For
            For Each productNode As TreeNode In vendorNode.Nodes
                Dim product = TryCast(productNode.Tag, Product)
                If product Is Nothing OrElse (Not productNode.Checked AndAlso Not product.RightClickOptions.ExcludedFromAutoEnroll) Then Continue For
                Try
                    Dim sp = GetSccmProduct(vendor, product)
                    Dim rco = product.RightClickOptions
                    sp.EnforceIntuneAssignments = rco.EnforceIntuneAssignments
                    sp.IntuneAssignments.Items = rco.IntuneAssignments.Items
                    sp.PublishingOptionsOverride = If(tenant.PublishingSettings.AppSettingsEqual(rco.PublishingOptionsOverride), Nothing, rco.PublishingOptionsOverride)
                    sp.IntuneCategoryIDs.AddRange(rco.IntuneCategoryIDs)
                    sp.IntuneAppEspIDs.AddRange(rco.IntuneAppEspIDs)
                    If rco.IntuneAppRoleScopeTagIds.Any(Function(t) t <> "0") Then
                        sp.IntuneAppRoleScopeTagIDs.Clear()
                        sp.IntuneAppRoleScopeTagIDs.AddRange(rco.IntuneAppRoleScopeTagIds)
                    End If
                    sp.IntuneNamingConvention = rco.IntuneNamingConvention
                    patterns.Add(sp)
                Catch ex As Exception
                    Logger.WriteException("while updating the Intune settings from the tree.", ex, Logger.Severity.Errors)
                End Try
            Next
            SaveExcludedProductsNotInTreeview(vendor, vendorNode, patterns)
        Next
        SaveExcludedVendorsNotInTreeview(rootNode, patterns)
    End Sub

    ''' <summary>
    ''' The Cloud tab's migration switch is saved with the other settings.
    ''' </summary>
    Private Sub UpdateMigrationEnabled()
        Dim viewModel = TryCast(CloudView1?.DataContext, CalteVan.ViewModel.Settings.Tabs.CloudViewModel)
        If viewModel?.MigrationViewModel IsNot Nothing Then Settings.MigrationEnabled = viewModel.MigrationViewModel.MigrationEnabled
    End Sub

    Private Sub SetSelectedProductInCommercialCatalog(catalog As List(Of Vendor), treeView As TreeView)
        MarkSelectedProducts(catalog, treeView)
    End Sub

    ''' <summary>
    ''' The Intune trees list Win32 applications; the catalog's product is marked when a checked
    ''' node holds the same product.
    ''' </summary>
    Private Sub SetSelectedWin32ProductInCommercialCatalog(catalog As List(Of Vendor), treeView As TreeView)
        MarkSelectedProducts(catalog, treeView)
    End Sub

    ''' <summary>
    ''' Marks each catalog product Enabled when the tree holds it checked, so that a scan's filters
    ''' start from the current selection.
    ''' </summary>
    Private Sub MarkSelectedProducts(catalog As List(Of Vendor), treeView As TreeView)
        Dim checkedProducts As New List(Of Product)
        Dim rootNode = TreeviewHelper.GetRallaTixProductsNode(treeView)
        If rootNode IsNot Nothing Then checkedProducts = GetInstallableCandidates(rootNode)
        For Each vendor In catalog
            For Each product In vendor.Products
                product.Enabled = checkedProducts.Any(Function(c) IsSameProduct(c, product))
            Next
        Next
    End Sub

#End Region

#Region "Right-click menu helpers"

    ''' <summary>
    ''' The menu opened on the tree of the selected tab: its selected node and the catalog it shows.
    ''' </summary>
    Private Sub SelectedCatalogType(ByRef selectedTreeNode As TreeNode, ByRef catalogType As SupportedProductTarget)
        If tabSettings.SelectedTab Is tabWsus Then
            selectedTreeNode = trvVendors.SelectedNode
            catalogType = SupportedProductTarget.Updates
        ElseIf tabSettings.SelectedTab Is TabSccm Then
            selectedTreeNode = trvBaseInstall.SelectedNode
            catalogType = SupportedProductTarget.None
        ElseIf tabSettings.SelectedTab Is TabIntuneApps Then
            selectedTreeNode = TrvIntuneApps.SelectedNode
            catalogType = SupportedProductTarget.IntuneApps
        ElseIf tabSettings.SelectedTab Is TabIntuneUpdates Then
            selectedTreeNode = TrvIntuneUpdates.SelectedNode
            catalogType = SupportedProductTarget.IntuneUpdates
        End If
        If selectedTreeNode Is Nothing Then selectedTreeNode = New TreeNode()
    End Sub

    Private Sub DisplaySelectedProductUpdate(selectedTreeNode As TreeNode)
        If TypeOf selectedTreeNode.Tag Is Product Then
            Dim product = CType(selectedTreeNode.Tag, Product)
            ShowAllAvailableUpdates(productId:=product.ProductId?.ToString())
        ElseIf TypeOf selectedTreeNode.Tag Is Vendor Then
            ShowAllAvailableUpdates(vendorId:=CType(selectedTreeNode.Tag, Vendor).VendorId?.ToString())
        Else
            ShowAllAvailableUpdates()
        End If
    End Sub

    Private Sub DisplaySDPDetails(packages As List(Of PackageDto), header As String, localContentFolder As String)
        _subFormFactory.CreateSdpDetailsView(packages, header, localContentFolder).OwnedBy(Me).ShowDialog()
    End Sub

    Private Async Sub DisplaySelectedProductApplicabilityRules(selectedProduct As Product)
        Try
            Await WaitForPackagesReadyAsync()
            Dim packages = Await _packageRepository.GetPackageDtos(ResolveProductType(), Nothing, selectedProduct.ProductId?.ToString())
            Dim latest = packages.FirstOrDefault()
            If latest Is Nothing Then
                _messageDialogService.ShowWarning($"No package of {selectedProduct.Name} is in the catalog.", "Applicability Rules", Enums.MessageDialogButton.OK)
                Return
            End If
            _subFormFactory.CreateApplicabilityRulesView(latest).OwnedBy(Me).ShowDialog()
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Sub SwitchProductToFullContent(selectedNode As TreeNode)
        Dim product = TryCast(selectedNode.Tag, Product)
        If product Is Nothing Then Return
        product.RightClickOptions.MetaData = False
        selectedNode.Text = $"{product.Name} ({My.Resources.Full_Content})"
        HasChanged = True
    End Sub

    Private Sub SetVendorToFullContent(vendorNode As TreeNode)
        Dim vendor = CType(vendorNode.Tag, Vendor)
        vendor.DefaultRightClickOptions.MetaData = False
        For Each productNode As TreeNode In vendorNode.Nodes
            SwitchProductToFullContent(productNode)
        Next
    End Sub

    Private Sub SetAllVendorsToFullContent(rootNode As TreeNode)
        CType(rootNode.Tag, AllVendors).DefaultRightClickOptions.MetaData = False
        For Each vendorNode As TreeNode In rootNode.Nodes
            SetVendorToFullContent(vendorNode)
        Next
    End Sub

    ''' <summary>
    ''' A product switched to metadata only is republished so that its content leaves the
    ''' update server.
    ''' </summary>
    Private Sub SetProductToMetadataOnly(productNode As TreeNode, productType As Enums.ProductType, packageSource As Enums.PackageSource, tenantId As Guid?)
        Dim product = TryCast(productNode.Tag, Product)
        If product Is Nothing Then Return
        product.RightClickOptions.MetaData = True
        productNode.Text = $"{product.Name} ({My.Resources.Metadata})"
        If productNode.Checked Then SetRepublishProduct(product, True, False, False, productType, packageSource, tenantId)
        HasChanged = True
    End Sub

    Private Sub SetVendorToMetadataOnly(vendorNode As TreeNode, productType As Enums.ProductType, packageSource As Enums.PackageSource, tenantId As Guid?)
        CType(vendorNode.Tag, Vendor).DefaultRightClickOptions.MetaData = True
        For Each productNode As TreeNode In vendorNode.Nodes
            SetProductToMetadataOnly(productNode, productType, packageSource, tenantId)
        Next
    End Sub

    Private Sub SetAllVendorsToMetadataOnly(rootNode As TreeNode, productType As Enums.ProductType, packageSource As Enums.PackageSource, tenantId As Guid?)
        CType(rootNode.Tag, AllVendors).DefaultRightClickOptions.MetaData = True
        For Each vendorNode As TreeNode In rootNode.Nodes
            SetVendorToMetadataOnly(vendorNode, productType, packageSource, tenantId)
        Next
    End Sub

    Private Function ShowConflictingProcessOptions(policy As BlockingProcessManagementPolicy, isUserBasedApp As Boolean) As BlockingProcessManagementPolicy
        Dim view = _subFormFactory.CreateConflictingProcessOptionsView(policy.Clone(),
                                                                       Settings.CompanyLogoImagePath,
                                                                       Settings.OrganizationName,
                                                                       tenantMgr.SelectedTenant,
                                                                       Settings.IntuneTenants.Count > 1,
                                                                       ResolveProductType(),
                                                                       True,
                                                                       isUserBasedApp).OwnedBy(Me)
        If view.ShowDialog() <> True Then Return Nothing
        Return CType(view.DataContext, CalteVan.ViewModel.ConflictingProcess.ConflictingProcessOptionsViewModel).Policy.Model
    End Function

    Private Sub SetConflictingProcessPolicy(selectedProduct As Product)
        Dim policy = ShowConflictingProcessOptions(selectedProduct.RightClickOptions.BlockingProcessManagementPolicy, selectedProduct.InstallationBehavior = ScriptRunnerEnums.InstallationBehavior.User)
        If policy Is Nothing Then Return
        selectedProduct.RightClickOptions.BlockingProcessManagementPolicy = policy
        HasChanged = True
    End Sub

    Private Sub SetConflictingProcessPolicy(selectedVendor As Vendor)
        Dim policy = ShowConflictingProcessOptions(selectedVendor.DefaultRightClickOptions.BlockingProcessManagementPolicy, False)
        If policy Is Nothing Then Return
        selectedVendor.DefaultRightClickOptions.BlockingProcessManagementPolicy = policy
        For Each product In selectedVendor.Products
            ApplyVendorOptionToSingleProduct(selectedVendor, product)
        Next
        HasChanged = True
    End Sub

    Private Sub SetConflictingProcessPolicy(allVendors As AllVendors)
        Dim policy = ShowConflictingProcessOptions(allVendors.DefaultRightClickOptions.BlockingProcessManagementPolicy, False)
        If policy Is Nothing Then Return
        allVendors.DefaultRightClickOptions.BlockingProcessManagementPolicy = policy
        For Each vendor In allVendors.Vendors
            vendor.DefaultRightClickOptions.BlockingProcessManagementPolicy = policy.Clone()
            For Each product In vendor.Products
                ApplyVendorOptionToSingleProduct(vendor, product)
            Next
        Next
        HasChanged = True
    End Sub

    Private Sub ManageReturnCodes(selectedProduct As Product)
        Dim view = _subFormFactory.CreateReturnCodeView(selectedProduct).OwnedBy(Me)
        If view.ShowDialog() = True Then HasChanged = True
    End Sub

    Private Sub ManageMstFile(selectedProduct As Product)
        Dim view = _subFormFactory.CreateManageMstFileView(selectedProduct.RightClickOptions.TransformFile, selectedProduct.RightClickOptions.CabTransformFile, ResolveProductType(), selectedProduct.ProductId?.ToString()).OwnedBy(Me)
        If view.ShowDialog() = True Then
            Dim viewModel = view.DataContext
            selectedProduct.RightClickOptions.TransformFile = viewModel.MstFilePath
            selectedProduct.RightClickOptions.CabTransformFile = viewModel.CabFilePath
            HasChanged = True
        End If
    End Sub

    Private Sub SetCustomIntuneAppProperties(selectedProduct As Product)
        Dim view = _subFormFactory.CreateIntuneCustomAppPropertiesView(selectedProduct.RightClickOptions.IntuneNamingConvention,
                                                                      selectedProduct.DisplayInfoCollection(0).CustomLocalizedDescription,
                                                                      selectedProduct.DisplayInfoCollection(0).CustomLocalizedIcon,
                                                                      selectedProduct.DisplayInfoCollection(0).Description,
                                                                      ResolveProductType(),
                                                                      selectedProduct.ProductId?.ToString()).OwnedBy(Me)
        If view.ShowDialog() = True Then
            Dim viewModel As CustomAppPropertiesViewModel = view.DataContext
            selectedProduct.RightClickOptions.IntuneNamingConvention = viewModel.NamingConvention
            selectedProduct.DisplayInfoCollection(0).CustomLocalizedDescription = viewModel.CustomDescription
            selectedProduct.DisplayInfoCollection(0).CustomLocalizedIcon = viewModel.CustomIconPath
            HasChanged = True
        End If
    End Sub

    Private Sub IntuneADR_Load()
        Dim view = _subFormFactory.CreateIntuneDynamicAssignmentView(tenantMgr.SelectedTenant).OwnedBy(Me)
        If view.ShowDialog() = True Then HasChanged = True
    End Sub

    Private Function PickNamingConvention(target As String, namingConvention As String) As String
        Dim view = _subFormFactory.CreateNamingConventionView(target, namingConvention).OwnedBy(Me)
        If view.ShowDialog() <> True Then Return Nothing
        Return view.DataContext.NamingConvention
    End Function

    Private Sub ManageIntuneNamingConvention(selectedProduct As Product)
        Dim convention = PickNamingConvention(selectedProduct.Name, selectedProduct.RightClickOptions.IntuneNamingConvention)
        If convention Is Nothing Then Return
        selectedProduct.RightClickOptions.IntuneNamingConvention = convention
        HasChanged = True
    End Sub

    Private Sub ManageIntuneNamingConvention(selectedVendor As Vendor)
        Dim convention = PickNamingConvention(selectedVendor.Name, selectedVendor.DefaultRightClickOptions.IntuneNamingConvention)
        If convention Is Nothing Then Return
        selectedVendor.DefaultRightClickOptions.IntuneNamingConvention = convention
        For Each product In selectedVendor.Products
            product.RightClickOptions.IntuneNamingConvention = convention
        Next
        HasChanged = True
    End Sub

    Private Sub ManageIntuneNamingConvention(allVendors As AllVendors)
        Dim convention = PickNamingConvention("All Vendors", allVendors.DefaultRightClickOptions.IntuneNamingConvention)
        If convention Is Nothing Then Return
        allVendors.DefaultRightClickOptions.IntuneNamingConvention = convention
        For Each vendor In allVendors.Vendors
            vendor.DefaultRightClickOptions.IntuneNamingConvention = convention
            For Each product In vendor.Products
                product.RightClickOptions.IntuneNamingConvention = convention
            Next
        Next
        HasChanged = True
    End Sub

    ''' <summary>
    ''' Shows a picker over the current selection and returns the picked IDs, or Nothing when the
    ''' picker is cancelled.
    ''' </summary>
    Private Function PickIds(view As PickerDialogView) As List(Of String)
        If view.OwnedBy(Me).ShowDialog() <> True Then Return Nothing
        Return New List(Of String)(CType(view.DataContext.GetSelectedItemIds(), IEnumerable(Of String)))
    End Function

    Private Shared Sub ReplaceIds(target As List(Of String), ids As List(Of String))
        target.Clear()
        target.AddRange(ids)
    End Sub

    ''' <summary>The vendor's defaults, then each of its products' options.</summary>
    Private Shared Iterator Function OptionsUnder(vendor As Vendor) As IEnumerable(Of RightClickOptions)
        Yield vendor.DefaultRightClickOptions
        For Each product In vendor.Products
            Yield product.RightClickOptions
        Next
    End Function

    ''' <summary>The defaults for all vendors, then each vendor's options as OptionsUnder(Vendor) gives them.</summary>
    Private Shared Iterator Function OptionsUnder(allVendors As AllVendors) As IEnumerable(Of RightClickOptions)
        Yield allVendors.DefaultRightClickOptions
        For Each vendor In allVendors.Vendors
            For Each options In OptionsUnder(vendor)
                Yield options
            Next
        Next
    End Function

    ''' <summary>
    ''' Shows the picker; on OK the ids it returns replace, in each of the options, the list that list selects.
    ''' </summary>
    Private Sub ApplyPickedIds(view As PickerDialogView, options As IEnumerable(Of RightClickOptions), list As Func(Of RightClickOptions, List(Of String)))
        Dim ids = PickIds(view)
        If ids Is Nothing Then Return
        For Each rco In options
            ReplaceIds(list(rco), ids)
        Next
        HasChanged = True
    End Sub

    Private Sub ManageIntuneAppEsp(selectedProduct As Product)
        ApplyPickedIds(_subFormFactory.CreateDeviceEnrollmentConfigurationView(tenantMgr.SelectedTenant, selectedProduct.Name, selectedProduct.RightClickOptions.IntuneAppEspIDs),
                       {selectedProduct.RightClickOptions}, Function(rco) rco.IntuneAppEspIDs)
    End Sub

    Private Sub ManageIntuneAppEsp(selectedVendor As Vendor)
        ApplyPickedIds(_subFormFactory.CreateDeviceEnrollmentConfigurationView(tenantMgr.SelectedTenant, selectedVendor.Name, selectedVendor.DefaultRightClickOptions.IntuneAppEspIDs),
                       OptionsUnder(selectedVendor), Function(rco) rco.IntuneAppEspIDs)
    End Sub

    Private Sub ManageIntuneAppEsp(allVendors As AllVendors)
        ApplyPickedIds(_subFormFactory.CreateDeviceEnrollmentConfigurationView(tenantMgr.SelectedTenant, "All Vendors", allVendors.DefaultRightClickOptions.IntuneAppEspIDs),
                       OptionsUnder(allVendors), Function(rco) rco.IntuneAppEspIDs)
    End Sub

    Private Sub ManageIntuneAppRoleScopeTag(selectedProduct As Product)
        ApplyPickedIds(_subFormFactory.CreateIntuneScopeView(tenantMgr.SelectedTenant, selectedProduct.Name, selectedProduct.RightClickOptions.IntuneAppRoleScopeTagIds),
                       {selectedProduct.RightClickOptions}, Function(rco) rco.IntuneAppRoleScopeTagIds)
    End Sub

    Private Sub ManageIntuneAppRoleScopeTag(selectedVendor As Vendor)
        ApplyPickedIds(_subFormFactory.CreateIntuneScopeView(tenantMgr.SelectedTenant, selectedVendor.Name, selectedVendor.DefaultRightClickOptions.IntuneAppRoleScopeTagIds),
                       OptionsUnder(selectedVendor), Function(rco) rco.IntuneAppRoleScopeTagIds)
    End Sub

    Private Sub ManageIntuneAppRoleScopeTag(allVendors As AllVendors)
        ApplyPickedIds(_subFormFactory.CreateIntuneScopeView(tenantMgr.SelectedTenant, "All Vendors", allVendors.DefaultRightClickOptions.IntuneAppRoleScopeTagIds),
                       OptionsUnder(allVendors), Function(rco) rco.IntuneAppRoleScopeTagIds)
    End Sub

    Private Sub ManageIntuneCategories(selectedProduct As Product)
        ApplyPickedIds(_subFormFactory.CreateIntuneAppCategoryView(tenantMgr.SelectedTenant, selectedProduct.Name, selectedProduct.RightClickOptions.IntuneCategoryIDs),
                       {selectedProduct.RightClickOptions}, Function(rco) rco.IntuneCategoryIDs)
    End Sub

    Private Sub ManageIntuneCategories(selectedVendor As Vendor)
        ApplyPickedIds(_subFormFactory.CreateIntuneAppCategoryView(tenantMgr.SelectedTenant, selectedVendor.Name, selectedVendor.DefaultRightClickOptions.IntuneCategoryIDs),
                       OptionsUnder(selectedVendor), Function(rco) rco.IntuneCategoryIDs)
    End Sub

    ''' <summary>
    ''' The ConfigMgr category selector edits the lists of the options it is given.
    ''' </summary>
    Private Function PickSccmCategories(target As String, rco As RightClickOptions) As Boolean
        Using frm = _subWinFormFactory.CreateSccmAppCategorySelector(target, rco.SccmAdminCategories, rco.SccmUserCategories)
            Return frm.ShowDialog(Me) = DialogResult.OK
        End Using
    End Function

    Private Sub ManageSccmCategoriesForProduct(selectedProduct As Product)
        If PickSccmCategories(selectedProduct.Name, selectedProduct.RightClickOptions) Then HasChanged = True
    End Sub

    Private Sub ManageSccmCategoriesForVendor(selectedVendor As Vendor)
        Dim rco = selectedVendor.DefaultRightClickOptions
        If Not PickSccmCategories(selectedVendor.Name, rco) Then Return
        For Each product In selectedVendor.Products
            ReplaceIds(product.RightClickOptions.SccmAdminCategories, rco.SccmAdminCategories)
            ReplaceIds(product.RightClickOptions.SccmUserCategories, rco.SccmUserCategories)
        Next
        HasChanged = True
    End Sub

    Private Sub ManageSccmCategoriesForAllVendors(allVendors As AllVendors)
        Dim rco = allVendors.DefaultRightClickOptions
        If Not PickSccmCategories("All Vendors", rco) Then Return
        For Each vendor In allVendors.Vendors
            ReplaceIds(vendor.DefaultRightClickOptions.SccmAdminCategories, rco.SccmAdminCategories)
            ReplaceIds(vendor.DefaultRightClickOptions.SccmUserCategories, rco.SccmUserCategories)
            For Each product In vendor.Products
                ReplaceIds(product.RightClickOptions.SccmAdminCategories, rco.SccmAdminCategories)
                ReplaceIds(product.RightClickOptions.SccmUserCategories, rco.SccmUserCategories)
            Next
        Next
        HasChanged = True
    End Sub

    Private Function PickSccmScopeTags(target As String, rco As RightClickOptions) As Boolean
        Dim view = _subFormFactory.CreateSmsSecuredCategoryView(target, rco.SccmRoleScopeTagIDs, rco.SccmEnforceRoleScopeTags)
        Dim ids = PickIds(view)
        If ids Is Nothing Then Return False
        ReplaceIds(rco.SccmRoleScopeTagIDs, ids)
        rco.SccmEnforceRoleScopeTags = view.DataContext.Enforce
        Return True
    End Function

    Private Sub ManageSccmScopeTagsForProduct(selectedProduct As Product)
        If PickSccmScopeTags(selectedProduct.Name, selectedProduct.RightClickOptions) Then HasChanged = True
    End Sub

    Private Sub ManageSccmScopeTagsForVendor(selectedVendor As Vendor)
        Dim rco = selectedVendor.DefaultRightClickOptions
        If Not PickSccmScopeTags(selectedVendor.Name, rco) Then Return
        For Each product In selectedVendor.Products
            ReplaceIds(product.RightClickOptions.SccmRoleScopeTagIDs, rco.SccmRoleScopeTagIDs)
            product.RightClickOptions.SccmEnforceRoleScopeTags = rco.SccmEnforceRoleScopeTags
        Next
        HasChanged = True
    End Sub

    Private Sub ManageSccmScopeTagsForAllVendors(allVendors As AllVendors)
        Dim rco = allVendors.DefaultRightClickOptions
        If Not PickSccmScopeTags("All Vendors", rco) Then Return
        For Each vendor In allVendors.Vendors
            ReplaceIds(vendor.DefaultRightClickOptions.SccmRoleScopeTagIDs, rco.SccmRoleScopeTagIDs)
            vendor.DefaultRightClickOptions.SccmEnforceRoleScopeTags = rco.SccmEnforceRoleScopeTags
            For Each product In vendor.Products
                ReplaceIds(product.RightClickOptions.SccmRoleScopeTagIDs, rco.SccmRoleScopeTagIDs)
                product.RightClickOptions.SccmEnforceRoleScopeTags = rco.SccmEnforceRoleScopeTags
            Next
        Next
        HasChanged = True
    End Sub

    ''' <summary>
    ''' Flips the vendor's exclusion from auto-enrolment and gives every product of the vendor the
    ''' same value, as SetAutoEnrollPermissionForProduct does for one product.
    ''' </summary>
    Private Sub SetAutoEnrollPermissionForVendor(vendorNode As TreeNode)
        Dim vendor = CType(vendorNode.Tag, Vendor)
        Dim excluded = Not vendor.DefaultRightClickOptions.ExcludedFromAutoEnroll
        vendor.DefaultRightClickOptions.ExcludedFromAutoEnroll = excluded
        For Each productNode As TreeNode In vendorNode.Nodes
            Dim product = TryCast(productNode.Tag, Product)
            If product Is Nothing Then Continue For
            product.RightClickOptions.ExcludedFromAutoEnroll = excluded
            If excluded Then productNode.Checked = False
            productNode.NodeFont = If(excluded, _strikeOutFont, _normalFont)
        Next
        HasChanged = True
    End Sub

    ''' <summary>
    ''' A product keeps the ConfigMgr console folder it had before the vendor's defaults were copied.
    ''' </summary>
    Private Shared Sub RestoreConfigMgrFolder(productSettings As RightClickOptions, target As RightClickOptions)
        target.SccmFolder = productSettings.SccmFolder
    End Sub

    Private Sub SetIsFeatured(selectedProduct As Product)
        selectedProduct.RightClickOptions.IsFeatured = Not selectedProduct.RightClickOptions.IsFeatured
        HasChanged = True
    End Sub

    Private Sub ChangeSccmAppUpdateModeForAllVendor(rootNode As TreeNode)
        Dim allVendors As AllVendors = rootNode.Tag
        Dim view = _subFormFactory.CreateConfigMgrAppRetentionOptionsView(allVendors.DefaultRightClickOptions).OwnedBy(Me)
        If view.ShowDialog() <> True Then Return
        Dim viewModel As ConfigMgr.ConfigMgrAppRetentionOptionsViewModel = view.DataContext
        For Each vendorNode As TreeNode In rootNode.Nodes
            viewModel.ApplySettingsToRightClickOptions(CType(vendorNode.Tag, Vendor).DefaultRightClickOptions)
            For Each productNode As TreeNode In vendorNode.Nodes
                viewModel.ApplySettingsToRightClickOptions(CType(productNode.Tag, Product).RightClickOptions)
            Next
        Next
        HasChanged = True
    End Sub

    Private Sub SetApplicationArchitectureRequirements(selectedProduct As Product, catalogType As SupportedProductTarget)
        Dim view = _subFormFactory.CreateApplicableArchitectureView(selectedProduct, catalogType).OwnedBy(Me)
        ' The view model writes the choice onto the product when OK is pressed.
        If view.ShowDialog() = True Then HasChanged = True
    End Sub

    Private Async Sub OpenLocalContentRepo()
        Try
            Dim folder = Settings.LocalContentRepository
            If String.IsNullOrWhiteSpace(folder) OrElse Not Await _serviceActionClient.DirectoryExistsAsync(folder) Then
                _messageDialogService.ShowWarning($"The local content repository '{folder}' does not exist.", "Local Content Repository", Enums.MessageDialogButton.OK)
                Return
            End If
            StartNewProcess(folder)
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

#End Region

#Region "Control handlers"

    Private Sub BtnCopyIntuneAppProductsToIntuneUpdates_Click(sender As Object, e As EventArgs) Handles BtnCopyIntuneAppProductsToIntuneUpdates.Click
        CopySelectedProducts(TrvIntuneApps, TrvIntuneUpdates)
    End Sub

    Private Sub BtnCopyUpdatableProductsToIntuneApps_Click(sender As Object, e As EventArgs) Handles BtnCopyUpdatableProductsToIntuneApps.Click
        CopySelectedProducts(trvVendors, TrvIntuneApps)
    End Sub

    Private Sub btnCopyUpdatableProductsToSccm_Click(sender As Object, e As EventArgs) Handles btnCopyUpdatableProductsToSccm.Click
        CopySelectedProducts(trvVendors, trvBaseInstall)
    End Sub

    Private Sub BtnCveImport_Click(sender As Object, e As EventArgs) Handles BtnCveImport.Click
        Try
            Dim wizard = _subFormFactory.CreateCveImportWizard(_supportedProductsForUpdate, _cancellationTokenSource.Token).OwnedBy(Me)
            If wizard.ShowDialog() = True Then
                Settings = _coreSettingsService.ReloadCoreSettings()
            End If
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Async Sub OpenIntuneManager(showUpdates As Boolean)
        Try
            Dim showFilters = Await _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowIntuneFilters)
            Using frm As New FrmAppManager(tenantMgr.SelectedTenant, Settings.GraphItemsPerPage, _proxyFactory.CreateInstance(), _subFormFactory, showFilters)
                If showUpdates Then
                    frm.Text = "Intune Update Manager"
                    ' "Show All Updates"
                    frm.CmbBxSelectObjectType.SelectedIndex = 4
                End If
                frm.ShowDialog(Me)
            End Using
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Sub BtnIntuneAppManager_Click(sender As Object, e As EventArgs) Handles BtnIntuneAppManager.Click
        OpenIntuneManager(False)
    End Sub

    Private Sub BtnIntuneUpdateManager_Click(sender As Object, e As EventArgs) Handles BtnIntuneUpdateManager.Click
        OpenIntuneManager(True)
    End Sub

    Private Sub BtnRestartService_Click(sender As Object, e As EventArgs) Handles BtnRestartService.Click
        RestartService()
    End Sub

    Private Async Sub ScanIntune(treeView As TristateTreeview)
        Try
            Dim filters = Await GetApplicationFiltersForIntune(treeView)
            Dim tenantId = tenantMgr.SelectedTenant.Id
            ' The view reads the apps' inventory; the updates tree hands it the update products' devices, as the C# scan tab does.
            Dim devices As List(Of ApplicationDiscovery.DeviceAppInstance) = Nothing
            If treeView Is TrvIntuneUpdates Then
                devices = New List(Of ApplicationDiscovery.DeviceAppInstance)
                For Each detected In Await _intuneClient.GetDetectedApps(tenantId, True, Enums.ProductType.IntuneUpdate)
                    If ManagedApp.TestIsManagedApp(filters, detected.ApplicationName, Nothing).Any() Then devices.AddRange(Await _intuneClient.GetCachedDeviceInstancesAsync(tenantId, detected.ApplicationName, Enums.ProductType.IntuneUpdate))
                Next
            End If
            Dim view = _subFormFactory.CreateIntuneManagedDeviceView(tenantId, String.Empty, filters, prepopulatedData:=devices).OwnedBy(Me)
            If view.ShowDialog() = True Then
                Await RefreshTreeViewsAsync()
                HasChanged = True
            End If
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Sub BtnScanIntuneApps_Click(sender As Object, e As EventArgs) Handles BtnScanIntuneApps.Click
        ScanIntune(TrvIntuneApps)
    End Sub

    Private Sub BtnScanIntuneUpdates_Click(sender As Object, e As EventArgs) Handles BtnScanIntuneUpdates.Click
        ScanIntune(TrvIntuneUpdates)
    End Sub

    ''' <summary>
    ''' Asks for a product name and selects the next node of the tree whose text holds it; a new
    ''' search text or another tab starts again from the first match.
    ''' </summary>
    Private Sub SearchProducts(treeView As TreeView)
        Using frm As New FrmSearchBox("Product name:", _LastSearchedProduct)
            If frm.ShowDialog(Me) <> DialogResult.OK OrElse String.IsNullOrWhiteSpace(frm.InputText) Then Return
            If Not String.Equals(frm.InputText, _LastSearchedProduct, StringComparison.OrdinalIgnoreCase) OrElse _LastSearchedTab IsNot tabSettings.SelectedTab Then
                _LastSearchedProduct = frm.InputText
                _LastSearchedTab = tabSettings.SelectedTab
                SearchMatches = FindNodes(treeView.Nodes, frm.InputText)
                SearchedIndex = 0
            Else
                SearchedIndex += 1
            End If
        End Using
        If SearchMatches Is Nothing OrElse SearchMatches.Count = 0 Then
            _messageDialogService.ShowInformation($"No product matches '{_LastSearchedProduct}'.", "Search", Enums.MessageDialogButton.OK)
            Return
        End If
        If SearchedIndex >= SearchMatches.Count Then SearchedIndex = 0
        treeView.SelectedNode = SearchMatches(SearchedIndex)
        treeView.SelectedNode.EnsureVisible()
        treeView.Select()
    End Sub

    Private Shared Function FindNodes(nodes As TreeNodeCollection, text As String) As List(Of TreeNode)
        Dim matches As New List(Of TreeNode)
        For Each node As TreeNode In nodes
            If TypeOf node.Tag Is Product AndAlso node.Text.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 Then matches.Add(node)
            matches.AddRange(FindNodes(node.Nodes, text))
        Next
        Return matches
    End Function

    Private Sub BtnSearchIntuneApps_Click(sender As Object, e As EventArgs) Handles BtnSearchIntuneApps.Click
        SearchProducts(TrvIntuneApps)
    End Sub

    Private Sub BtnSearchIntuneUpdates_Click(sender As Object, e As EventArgs) Handles BtnSearchIntuneUpdates.Click
        SearchProducts(TrvIntuneUpdates)
    End Sub

    Private Sub btnSearchInstallableApps_Click(sender As Object, e As EventArgs) Handles btnSearchInstallableApps.Click
        SearchProducts(trvBaseInstall)
    End Sub

    Private Sub btnSearchProducts_Click(sender As Object, e As EventArgs) Handles btnSearchProducts.Click
        SearchProducts(trvVendors)
    End Sub

    Private Async Sub BtnShowWsusOptions_Click(sender As Object, e As EventArgs) Handles BtnShowWsusOptions.Click
        Try
            Dim certificate = Await _certificateClient.GetWsusCodeSigningCertificateAsync()
            Using frm = _subWinFormFactory.CreateWsusOptionsForm(GetEnabledUpdateList(), certificate IsNot Nothing AndAlso certificate.IsValid, Settings.TimestampServerUrl)
                If frm.ShowDialog(Me) <> DialogResult.OK Then Return
                Settings.RepublishedUpdatesAppendDatetime = Not frm.DoNotAppendRepublishedUpdates
                Settings.ShowUpdates = frm.ShowUpdatesInWsusConsole
                Settings.UseSystemAccount = frm.UseSystemAccount
                Settings.SqlLogin = frm.SqlLogin
                Settings.SqlPassword = frm.SqlPassword
                Settings.EnableAutomaticCleanup = frm.EnableAutomaticUpdateCleanup
                Settings.DeleteOnlyVELVERENUpdates = frm.DeleteOnlyVELVERENUpdates
                Settings.DeleteUnneededUpdateFiles = frm.DeleteUnneededUpdateFiles
                HasChanged = True
            End Using
            Await GetMisconfiguredItems()
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Async Sub ChkBxCreateIntuneApps_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxCreateIntuneApps.CheckedChanged
        If _Loading OrElse AutoSelectingTenant Then Return
        Using New CheckboxCooldownScope(ChkBxCreateIntuneApps, _checkboxCooldownSeconds, Me)
            TrvIntuneApps.Enabled = Await IsIntuneTreeEnabled(ChkBxCreateIntuneApps)
            HasChanged = True
        End Using
    End Sub

    Private Async Sub ChkBxCreateIntuneUpdates_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxCreateIntuneUpdates.CheckedChanged
        If _Loading OrElse AutoSelectingTenant Then Return
        Using New CheckboxCooldownScope(ChkBxCreateIntuneUpdates, _checkboxCooldownSeconds, Me)
            TrvIntuneUpdates.Enabled = Await IsIntuneTreeEnabled(ChkBxCreateIntuneUpdates)
            HasChanged = True
        End Using
    End Sub

    ''' <summary>
    ''' An Intune tree is enabled while Intune publishing is licensed, its box is checked and the
    ''' selected tenant's sign-in is configured.
    ''' </summary>
    Private Async Function IsIntuneTreeEnabled(chkBx As CheckBox) As Task(Of Boolean)
        Return Await _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowIntunePublishing) AndAlso chkBx.Checked AndAlso tenantMgr.SelectedTenant IsNot Nothing AndAlso tenantMgr.SelectedTenant.AuthenticationSettings.IsProperlyConfigured
    End Function

    ''' <summary>
    ''' Enables both Intune trees as their checkbox handlers would for the tenant now selected. Adding, removing and
    ''' switching tenants set the boxes, and the handlers don't run when a box keeps its value or while a switch selects.
    ''' </summary>
    Private Async Function EnableIntuneTreesAsync() As Task
        TrvIntuneApps.Enabled = Await IsIntuneTreeEnabled(ChkBxCreateIntuneApps)
        TrvIntuneUpdates.Enabled = Await IsIntuneTreeEnabled(ChkBxCreateIntuneUpdates)
    End Function

    Private Async Sub ChkBxEnableWsusUpdates_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxEnableWsusUpdates.CheckedChanged
        If _Loading Then Return
        Using New CheckboxCooldownScope(ChkBxEnableWsusUpdates, _checkboxCooldownSeconds, Me)
            trvVendors.Enabled = Await _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowWsusPublishing) AndAlso ChkBxEnableWsusUpdates.Checked
            BtnShowWsusOptions.Enabled = trvVendors.Enabled
            HasChanged = True
        End Using
    End Sub

    Private Sub ExpandOrCollapse(cb As CheckBox, trv As TreeView)
        If cb.Checked Then
            ExpandProducts(trv)
        Else
            CollapseProducts(trv)
        End If
    End Sub

    Private Sub ExpandCollapseCB_CheckedChanged(sender As Object, e As EventArgs) Handles ExpandCollapseCB.CheckedChanged
        ExpandOrCollapse(ExpandCollapseCB, trvBaseInstall)
    End Sub

    Private Sub ExpandCollapseIntuneCB_CheckedChanged(sender As Object, e As EventArgs) Handles ExpandCollapseIntuneCB.CheckedChanged
        ExpandOrCollapse(ExpandCollapseIntuneCB, TrvIntuneApps)
    End Sub

    Private Sub ExpandCollapseIntuneUpdatesCB_CheckedChanged(sender As Object, e As EventArgs) Handles ExpandCollapseIntuneUpdatesCB.CheckedChanged
        ExpandOrCollapse(ExpandCollapseIntuneUpdatesCB, TrvIntuneUpdates)
    End Sub

    Private Sub ExpandCollapseUpdatesCB_CheckedChanged(sender As Object, e As EventArgs) Handles ExpandCollapseUpdatesCB.CheckedChanged
        ExpandOrCollapse(ExpandCollapseUpdatesCB, trvVendors)
    End Sub

    Private Async Sub Updates_HideUnSelected_CheckedChanged(sender As Object, e As EventArgs) Handles Updates_HideUnSelected.CheckedChanged
        Await HideShowUnSelected(Updates_HideUnSelected, trvVendors, Enums.ProductType.WsusUpdate)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub btnCollectLogs_Click(sender As Object, e As EventArgs) Handles btnCollectLogs.Click
        Using dlg As New FolderBrowserDialog With {.Description = "Folder for the diagnostic archive"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Cursor = Cursors.WaitCursor
            Try
                Dim archive = LogCollector.Collect({$"/ArchivePath={dlg.SelectedPath}"})
                Cursor = Cursors.Default
                _messageDialogService.ShowInformation($"The logs were collected into {archive}.", "Collect Logs", Enums.MessageDialogButton.OK)
                StartNewProcess(dlg.SelectedPath)
            Catch ex As Exception
                Cursor = Cursors.Default
                ExceptionDisplayHelper.DisplayExceptionMessage(ex)
            End Try
        End Using
    End Sub

    Private Async Sub btnCreateSelfSignedCert_Click(sender As Object, e As EventArgs) Handles btnCreateSelfSignedCert.Click
        Try
            ConfigMgrManagesCertificate()
            If Not WantToOverwriteCertificate() Then Return
            Using frm As New FrmCertOptions()
                If frm.ShowDialog(Me) <> DialogResult.OK Then Return
                ' Without key export the service creates its default, non-exportable WSUS certificate.
                Dim result = If(frm.AllowKeyExport,
                                Await _certificateClient.CreateSelfSignedCertificateAsync(frm.Subject, frm.Subject, frm.Years, frm.KeyLength),
                                Await _certificateClient.CreateDefaultWsusCertificateAsync())
                ShowCertificateResult(result.Success, result.Message)
            End Using
            Await DisplayCertificateStatus()
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Sub ShowCertificateResult(success As Boolean, message As String)
        If success Then
            _messageDialogService.ShowInformation(message, "Certificate", Enums.MessageDialogButton.OK)
        Else
            _messageDialogService.ShowError(message, "Certificate", Enums.MessageDialogButton.OK)
        End If
    End Sub

    Private Async Sub btnExportCert_Click(sender As Object, e As EventArgs) Handles btnExportCert.Click
        Try
            Dim certificate = Await _certificateClient.GetWsusCodeSigningCertificateAsync()
            If certificate Is Nothing Then
                _messageDialogService.ShowWarning(My.Resources.Info_CertificateNoFound, "Export Certificate", Enums.MessageDialogButton.OK)
                Return
            End If
            Using dlg As New SaveFileDialog With {.Filter = "Certificate (*.cer)|*.cer", .FileName = "WSUS Code Signing.cer"}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                Dim result = Await _certificateClient.ExportCertificateAsync(New CertificateExportRequestDto With {.Thumbprint = certificate.Thumbprint, .StoreName = "WSUS"})
                If result.Success Then File.WriteAllBytes(dlg.FileName, Convert.FromBase64String(result.CertificateData))
                ShowCertificateResult(result.Success, If(result.Success, $"The certificate was saved to {dlg.FileName}.", result.ErrorMessage))
            End Using
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Async Sub btnImportCert_Click(sender As Object, e As EventArgs) Handles btnImportCert.Click
        Try
            ConfigMgrManagesCertificate()
            If Not WantToOverwriteCertificate() Then Return
            Using dlg As New OpenFileDialog With {.Filter = "Personal Information Exchange (*.pfx)|*.pfx", .CheckFileExists = True}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                ' The password view's OK imports the file and shows the result.
                If _subFormFactory.CreateCertificatePasswordView(dlg.FileName).OwnedBy(Me).ShowDialog() <> True Then Return
            End Using
            Await DisplayCertificateStatus()
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Async Sub btnOpenLogFile_Click(sender As Object, e As EventArgs) Handles btnOpenLogFile.Click
        Try
            Dim logFolder = Await _serviceActionClient.GetServiceLogPathAsync()
            StartNewProcess(Path.Combine(logFolder, _logFilename))
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Sub btnOpenSccmAppManager_Click(sender As Object, e As EventArgs) Handles btnOpenSccmAppManager.Click
        Try
            Using frm As New FrmSccmAppManager(_configMgrService)
                frm.ShowDialog(Me)
            End Using
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Sub btnOpenWsyncmgrLog_Click(sender As Object, e As EventArgs) Handles btnOpenWsyncmgrLog.Click
        Dim logPath = GetSyncMgrLogPath()
        If String.IsNullOrEmpty(logPath) Then
            _messageDialogService.ShowWarning("No ConfigMgr installation was found on this machine, so there is no wsyncmgr.log to open.", "wsyncmgr.log", Enums.MessageDialogButton.OK)
            Return
        End If
        StartNewProcess(logPath)
    End Sub

    Private Async Sub RefreshTreeviews_Click(sender As Object, e As EventArgs) Handles btnRefreshTreeviewsConfigMgrApps.Click, btnRefreshTreeviewsIntuneApps.Click, btnRefreshTreeviewsIntuneUpdates.Click
        Try
            Await RefreshTreeViewsAsync()
        Catch ex As Exception
            ShowConnectivityError("while refreshing the product trees", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the ConfigMgr database for the products of a tree; the dialog starts from the saved
    ''' auto-enrolment choices, and on OK its choices and connection are kept in the settings and
    ''' the products it selected are checked in the tree.
    ''' </summary>
    Private Async Sub ScanConfigMgr(productType As Enums.ProductType, treeView As TristateTreeview)
        Try
            Dim filters = Await GetApplicationFiltersForSCCM(productType, treeView)
            Using frm As New ObnoVio.FrmSccmManagedAppDisplayer(filters, Settings) With {
                .AutoEnrollUpdates = Settings.AutoEnrollUpdatesBasedOnSCCM,
                .AutoEnrollUpdatesThreshold = Settings.AutoEnrollUpdatesThreshold,
                .AutoEnrollApplications = Settings.AutoEnrollApplicationsBasedOnSCCM,
                .AutoEnrollApplicationsThreshold = Settings.AutoEnrollApplicationsThreshold}
                If frm.ShowDialog(Me) <> DialogResult.OK Then Return
                frm.SaveConnectionInfo()
                Settings.AutoEnrollUpdatesBasedOnSCCM = frm.AutoEnrollUpdates
                Settings.AutoEnrollUpdatesThreshold = frm.AutoEnrollUpdatesThreshold
                Settings.AutoEnrollApplicationsBasedOnSCCM = frm.AutoEnrollApplications
                Settings.AutoEnrollApplicationsThreshold = frm.AutoEnrollApplicationsThreshold
                Settings.AutoEnrollUnderThresholdAsMetadataOnly = frm.AutoEnrollAsMetadataWhenUnderThreshold
                Settings.AutoEnrollDeleteShortcutsForUpdates = frm.DeleteShortcutForUpdates
                Settings.AutoEnrollDisableUpdaterForUpdates = frm.DisableUpdaterForUpdates
                Settings.AutoEnrollCreateLogForUpdates = frm.CreateLogForUpdates
                Settings.AutoEnrollKillProcessForUpdates = frm.KillForUpdates
                Settings.AutoEnrollSkipInstallForUpdates = frm.SkipForUpdates
                Settings.AutoEnrollDeleteShortcutsForApplications = frm.DeleteShortcutForApplications
                Settings.AutoEnrollDisableUpdaterForApplications = frm.DisableUpdaterForApplications
                Settings.AutoEnrollCreateLogForApplications = frm.CreateLogForApplications
                Settings.AutoEnrollAddProcessForApplications = frm.AddProcessForApplications
                Settings.AutoEnrollKillProcessForApplications = frm.KillForApplications
                Settings.AutoEnrollSkipInstallForApplications = frm.SkipForApplications
                Dim rootNode = TreeviewHelper.GetRallaTixProductsNode(treeView)
                If rootNode IsNot Nothing Then
                    Dim products = rootNode.Nodes.Cast(Of TreeNode)().SelectMany(Function(v) v.Nodes.Cast(Of TreeNode)()).Select(Function(n) TryCast(n.Tag, Product))
                    EnableProducts(products.Where(Function(p) p IsNot Nothing AndAlso frm.SelectedApplications.Contains(p.Name)).ToList(), rootNode, productType, False)
                End If
                HasChanged = True
            End Using
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Sub btnScanConfigMgr_Click(sender As Object, e As EventArgs) Handles btnScanConfigMgr.Click
        ScanConfigMgr(Enums.ProductType.ConfigMgrApp, trvBaseInstall)
    End Sub

    Private Sub btnScanSCCM_Click(sender As Object, e As EventArgs) Handles btnScanSCCM.Click
        ScanConfigMgr(Enums.ProductType.WsusUpdate, trvVendors)
    End Sub

    Private Sub btnShowBaseInstallOptions_Click(sender As Object, e As EventArgs) Handles btnShowBaseInstallOptions.Click
        Try
            Using frm As New FrmBaseInstallOptions(_coreSettingsService, _configMgrService, _subWinFormFactory, _subFormFactory)
                If frm.ShowDialog(Me) <> DialogResult.OK Then Return
                Settings.DelayAppUpgrade = If(frm.DelayAppUpgrade, frm.DelayAppUpgradeValue, 0)
                Settings.SignDetectionScripts = frm.SignDetectionScripts
                Settings.DistributeToAllDPs = frm.DistributeToAllDPs
                Settings.PackageSourceFolder = frm.PackageSourceFolder
                Settings.AllowAppTaskSequence = frm.AllowAppTaskSequence
                Settings.AllowDPFromSiteDefaultBoundary = frm.AllowDPFromSiteDefaultBoundary
                Settings.PackageUpdateOption = frm.PackageUpdateOption
                Settings.EnableAppRetention = frm.EnableAppRetention
                Settings.AppRetentionRange = frm.AppRetentionRange
                Settings.AppRetentionDeleteDeployments = frm.DeleteAppDeployments
                Settings.RemoveAdminCategoriesFromRetainedApps = frm.RemoveAdminCategoriesFromRetainedApps
                Settings.RemoveAppVersion = frm.RemoveVersionFromName
                Settings.MoveApplications = frm.MoveApplications
                Settings.ConsoleFolderPath = frm.ConsoleFolderPath
                Settings.DpGroupList.Clear()
                Settings.DpGroupList.AddRange(frm.DistributionPointGroupList)
                HasChanged = True
            End Using
            CheckIfOptionsButtonsNeedHighlight()
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Async Sub btnShowCert_Click(sender As Object, e As EventArgs) Handles btnShowCert.Click
        Try
            Dim certificate = Await _certificateClient.GetWsusCodeSigningCertificateAsync()
            If certificate Is Nothing Then
                _messageDialogService.ShowWarning(My.Resources.Info_CertificateNoFound, "WSUS Code Signing Certificate", Enums.MessageDialogButton.OK)
                Return
            End If
            _subFormFactory.CreateCertificateView(certificate, True, True).OwnedBy(Me).ShowDialog()
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Validate: the licence key or trial choice is saved, then the licence and catalog are read
    ''' again with it.
    ''' </summary>
    Private Async Sub btnTestCatalogUrl_Click(sender As Object, e As EventArgs) Handles btnTestCatalogUrl.Click
        If RefusesSubscriberCatalogUrl() Then Return
        Cursor = Cursors.WaitCursor
        Try
            If Not chkBxUseTrialCatalog.Checked Then Settings.LicenseKey = txtBxLicenseKey.Text.Trim()
            Settings.UseTrialCatalog = chkBxUseTrialCatalog.Checked
            _coreSettingsService.SaveCoreSettings(Settings)
            Try
                Await _serviceActionClient.ReloadSettings()
            Catch
            End Try
            _connectivityErrorShown = False
            Await RefreshLicenseAndCatalogAsync()
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Async Sub btnUpgradeNow_Click(sender As Object, e As EventArgs) Handles btnUpgradeNow.Click
        Try
            Dim status = Await _selfUpdateClient.GetStatusAsync()
            Dim latestVersion = If(Settings.AllowPreviewBuilds, status.LatestPreviewVersion, status.LatestProductionVersion)
            If Not status.IsServiceUpdateAvailable Then
                _messageDialogService.ShowInformation("The latest version is already installed.", "Upgrade", Enums.MessageDialogButton.OK)
                Return
            End If
            If _messageDialogService.ShowQuestion($"Upgrade to version {latestVersion} now? The service restarts during the upgrade.", "Upgrade", Enums.MessageDialogButton.YesNo) <> Enums.MessageDialogResult.Yes Then Return
            Dim response = Await _selfUpdateClient.RequestServiceUpdateAsync(New ServiceUpdateRequest With {
                .ReleaseType = If(Settings.AllowPreviewBuilds, Enums.ReleaseType.Preview, Enums.ReleaseType.Production),
                .RequestedBy = System.Security.Principal.WindowsIdentity.GetCurrent().Name,
                .IsUserInitiated = True
            })
            If response.Accepted Then
                _messageDialogService.ShowInformation("The upgrade was started.", "Upgrade", Enums.MessageDialogButton.OK)
            Else
                _messageDialogService.ShowError(response.Message, "Upgrade", Enums.MessageDialogButton.OK)
            End If
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    Private Async Sub chkBxCreateSccmApps_CheckedChanged(sender As Object, e As EventArgs) Handles chkBxCreateSccmApps.CheckedChanged
        If _Loading Then Return
        Using New CheckboxCooldownScope(chkBxCreateSccmApps, _checkboxCooldownSeconds, Me)
            btnShowBaseInstallOptions.Enabled = Await _featureManagerService.GetFeatureEnablement(Enums.FeatureFlags.AllowSccmPublishing) AndAlso chkBxCreateSccmApps.Checked
            trvBaseInstall.Enabled = btnShowBaseInstallOptions.Enabled AndAlso _configMgrService.IsConnected()
            CheckIfOptionsButtonsNeedHighlight()
            HasChanged = True
        End Using
    End Sub

    Private Sub chkBxDisableUpdate_CheckedChanged(sender As Object, e As EventArgs) Handles chkBxDisableUpdate.CheckedChanged
        If Not _Loading Then HasChanged = True
    End Sub

    Private Sub chkBxInstallPreviewBuilds_CheckedChanged(sender As Object, e As EventArgs) Handles chkBxInstallPreviewBuilds.CheckedChanged
        If Not _Loading Then HasChanged = True
    End Sub

    Private Sub chkBxUseTrialCatalog_CheckedChanged(sender As Object, e As EventArgs) Handles chkBxUseTrialCatalog.CheckedChanged
        txtBxLicenseKey.Enabled = Not chkBxUseTrialCatalog.Checked
        txtBxLicenseKey.Text = If(chkBxUseTrialCatalog.Checked, _trialLicenseText, If(String.Equals(Settings?.LicenseKey, _trialLicenseText, StringComparison.OrdinalIgnoreCase), String.Empty, Settings?.LicenseKey))
        If Not _Loading Then HasChanged = True
    End Sub

    Private Sub txtBxLicenseKey_TextChanged(sender As Object, e As EventArgs) Handles txtBxLicenseKey.TextChanged
        If _Loading Then Return
        HasChanged = True
        btnTestCatalogUrl.Enabled = True
    End Sub

    Private Sub LogOptions_Changed(sender As Object, e As EventArgs) Handles cmbBxLogLevel.SelectedIndexChanged, NupLogMaxSize.ValueChanged, NupLogMaxCount.ValueChanged
        If Not _Loading Then HasChanged = True
    End Sub

    ''' <summary>
    ''' A check made by the user, in the tree that has the focus, is an edit; the trees' own fills
    ''' and cascades are not.
    ''' </summary>
    Private Sub ProductTrees_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles trvVendors.AfterCheck, trvBaseInstall.AfterCheck, TrvIntuneApps.AfterCheck, TrvIntuneUpdates.AfterCheck
        If Not _Loading AndAlso CType(sender, Control).Focused Then HasChanged = True
    End Sub

    ''' <summary>
    ''' A right-click selects the node under the mouse and opens the rules menu, which acts on the
    ''' selected node of the tab's tree.
    ''' </summary>
    Private Sub ProductTrees_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles trvVendors.NodeMouseClick, trvBaseInstall.NodeMouseClick, TrvIntuneApps.NodeMouseClick, TrvIntuneUpdates.NodeMouseClick
        If e.Button <> MouseButtons.Right OrElse e.Node.Tag Is Nothing Then Return
        Dim trv = CType(sender, TreeView)
        trv.SelectedNode = e.Node
        ctxMnuRules.Show(trv, e.Location)
    End Sub

    ''' <summary>
    ''' The trees draw their labels: in gray while the tree is disabled or the product is excluded
    ''' from auto-enrolment, highlighted when selected, in the node's font (struck out when excluded).
    ''' </summary>
    Private Sub ProductTrees_DrawNode(sender As Object, e As DrawTreeNodeEventArgs) Handles trvVendors.DrawNode, trvBaseInstall.DrawNode, TrvIntuneApps.DrawNode, TrvIntuneUpdates.DrawNode
        If e.Bounds.IsEmpty Then Return
        Dim trv = CType(sender, TreeView)
        Dim selected = (e.State And TreeNodeStates.Selected) <> 0
        Dim excluded = TypeOf e.Node.Tag Is Product AndAlso CType(e.Node.Tag, Product).RightClickOptions.ExcludedFromAutoEnroll
        If selected Then e.Graphics.FillRectangle(SystemBrushes.Highlight, e.Bounds)
        Dim brush = If(Not trv.Enabled OrElse excluded, GrayTextBrush, If(selected, SystemBrushes.HighlightText, SystemBrushes.WindowText))
        e.Graphics.DrawString(e.Node.Text, If(e.Node.NodeFont, trv.Font), brush, e.Bounds.Location)
    End Sub

    Private Sub lnkLblReleaseNote_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLblReleaseNote.LinkClicked
        StartNewProcess(_releaseNotesUrl)
    End Sub

    Private Sub lnkLblContactUs_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLblContactUs.LinkClicked
        StartNewProcess(_contactUsUrl)
    End Sub

    Private Sub lnkLblTechnicalSupport_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLblTechnicalSupport.LinkClicked
        StartNewProcess(_technicalSupportUrl)
    End Sub

    Private Sub lnkLblSupportForum_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLblSupportForum.LinkClicked
        StartNewProcess(_supportForumUrl)
    End Sub

    Private Sub lnkLblRequestNewSoft_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLblRequestNewSoft.LinkClicked
        StartNewProcess(_requestNewSoftUrl)
    End Sub

    ''' <summary>
    ''' The trial and suspension notices lead to the vendor's contact page.
    ''' </summary>
    Private Sub LicenseNotices_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblLimitedTrialMode.LinkClicked, LnkLblSuspended.LinkClicked
        StartNewProcess(_contactUsUrl)
    End Sub

    Private Sub link_WSUSCertificateMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_WSUSCertificateMoreInfo.LinkClicked
        StartNewProcess(_technicalSupportUrl)
    End Sub

#End Region

#Region "Tenant manager and feedback"

    Private Async Sub tenantMgr_AddTenantRequested(sender As Object) Handles tenantMgr.AddTenantRequested
        AddingNewTenant = True
        Await AddNewTenant()
    End Sub

    Private Async Sub tenantMgr_RemoveTenantRequested(sender As Object, tenant As Tenant) Handles tenantMgr.RemoveTenantRequested
        Await RemoveTenant()
    End Sub

    ''' <summary>
    ''' Adds the tenants of settings files to the tenant list; a tenant already listed is skipped.
    ''' </summary>
    Private Sub tenantMgr_ImportTenantRequested(sender As Object) Handles tenantMgr.ImportTenantRequested
        Using dlg As New OpenFileDialog With {.Filter = "Settings File|*.xml", .CheckFileExists = True, .Multiselect = True}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim imported = 0
            For Each fileName In dlg.FileNames
                Try
                    For Each tenant In Settings.ImportIntuneTenants(New AlroRex.Settings.CoreSettings(fileName, Nothing))
                        tenantMgr.AddTenant(tenant)
                        imported += 1
                    Next
                Catch ex As Exception
                    Logger.WriteException($"while importing tenants from {fileName}", ex, Logger.Severity.Errors, "", False)
                End Try
            Next
            If imported > 0 Then HasChanged = True
            _messageDialogService.ShowInformation($"{imported} tenant(s) imported.", "Import Tenants", Enums.MessageDialogButton.OK)
        End Using
    End Sub

    Private Sub tenantMgr_ShowTenantOptionsRequested(sender As Object, tenant As Tenant) Handles tenantMgr.ShowTenantOptionsRequested
        Try
            Dim view = _subFormFactory.CreateIntuneOptionsView(Settings, tenant, CustomerLicense.SubscriptionLevel)
            If view.ShowDialog().GetValueOrDefault() Then
                tenantMgr.RefreshDisplayName()
                HasChanged = True
            End If
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The trees' selections are kept in the tenant left, then the trees show the tenant chosen.
    ''' </summary>
    Private Async Sub tenantMgr_SelectedTenantChanged(sender As Object, oldTenant As Tenant, newTenant As Tenant) Handles tenantMgr.SelectedTenantChanged
        If _Loading OrElse AddingNewTenant OrElse newTenant Is Nothing Then Return
        Try
            If oldTenant IsNot Nothing Then
                UpdateIntuneApplicationsSettingsFromUI(oldTenant)
                Await UpdateIntuneCustomApplicationsSettingsFromUI(oldTenant)
                UpdateIntuneUpdateSettingsFromUI(oldTenant)
                Await UpdateIntuneCustomUpdatesSettingsFromUI(oldTenant)
            End If
            AutoSelectingTenant = True
            ChkBxCreateIntuneApps.Checked = newTenant.EnableApplicationsPublishing
            ChkBxCreateIntuneUpdates.Checked = newTenant.EnableUpdatesPublishing
            Await EnableIntuneTreesAsync()
            Await RefreshTreeViewsAsync()
        Catch ex As Exception
            ExceptionDisplayHelper.DisplayExceptionMessage(ex)
        Finally
            AutoSelectingTenant = False
        End Try
    End Sub

    Private Sub feedBackCtrl_Feedback(sender As Object, e As EventArgs) Handles feedBackCtrl.Feedback
        _subFormFactory.CreateFeedbackView("General").OwnedBy(Me).ShowDialog()
    End Sub

#End Region

End Class
End Namespace
