' Holds the constants and per-instance state of a settings form, an `ObmeRen` WinForms `Form`
' split across partial class declarations. String constants act as keys for context-menu entries,
' and numeric constants pair with command names for sending commands. Injected service and client
' references are `ReadOnly`, so they can be set only in a constructor, while search, loading and
' tree-view fields change as the form runs. Semaphores, a cancellation source and a shared mutex
' coordinate concurrent and repeated use of the form.
Imports System.Net
Imports System.Threading
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports SoltaTo
Imports SoltaTo.Intune
Imports AlroRex
Imports AlroRex.ConfigApi.Client.Interfaces
Imports AlroRex.Events
Imports AlroRex.Factories.Interfaces
Imports AlroRex.Net
Imports AlroRex.Repositories
Imports AlroRex.Repositories.Interfaces
Imports AlroRex.Services
Imports AlroRex.Services.Interfaces
Imports AlroRex.UI.Services
Imports TallaLin.Interfaces
Imports PelbeFen
Imports VellaRix
Imports TordeNia
Imports CalteVan.DI
Imports CalteVan.Services
Imports CalteVan.View
Imports CalteVan.View.ConfigMgr
Imports CalteVan.ViewModel

Namespace ObmeRen
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FrmSettings : Inherits Form


#Region " Class Constants "

    ''' <summary>
    ''' 52428800 is 50 × 1024 × 1024 bytes, a binary fifty megabytes rather than 50,000,000.
    ''' </summary>
    Private Const FIFTY_MEGABYTES As Long = 52428800

    ' Context Menu Key Constants
    ' Common
    Private Const _learnMoreAboutRightClick As String = "LearnMoreAboutRightClick"

    ' Cloud
    Private Const _recreateDetection As String = "RecreateDetection"

    ' App Catalog
    Private Const _managedAppExperience As String = "ManageAppExperience"
    ''' <summary>
    ''' These two keys name opposite modes, so a menu built from them can offer whichever one the
    ''' selection is not already in.
    ''' </summary>
    Private Const _switchToFullContent As String = "SwitchToFullContent"
    Private Const _switchToMetadataOnly As String = "SwitchToMetadataOnly"

    ' Base Catalog
    Private Const _publishingSeparator As String = "PublishingSeparator"
    ''' <summary>
    ''' Separator keys let dividers in a context menu be found and shown or hidden by key, just like
    ''' the real items.
    ''' </summary>
    Private Const _manageLoggingSeparator As String = "ManageLoggingSeparator"
    Private Const _ManageBlockingProcesses As String = "ManageBlockingProcesses"
    Private Const _addCommand As String = "AddCommand"
    Private Const _manageCommand As String = "ManageCommand"
    Private Const _deleteShortcut As String = "DeleteShortcut"

    Private Const _disableSelfUpdater As String = "DisableSelfUpdater"
    Private Const _manageLogging As String = "ManageLogging"
    ''' <summary>
    ''' Lookups use the string value, which can differ from the constant's name: this key is
    ''' "Republish", not "RepublishProduct", and the same applies to entries such as the auto-enroll
    ''' and naming-convention keys.
    ''' </summary>
    Private Const _republishProduct As String = "Republish"
    Private Const _publishNow As String = "PublishNow"
    Private Const _modifyCommandLine As String = "ModifyCommandLine"
    Private Const _predefinedScripts As String = "PredefinedScripts"
    Private Const _manageMstFile As String = "ManageMstFile"
    Private Const _moveApplication As String = "MoveApplication"
    Private Const _setRunTimes As String = "SetRunTimes"
    Private Const _setInstallBehavior As String = "SetInstallBehavior"
    Private Const _manageReturnCodes As String = "ManageReturnCodes"
    Private Const _excludedFromAutoEnroll As String = "ExcludeFromAutoEnroll"
    Private Const _customAppProperties As String = "CustomAppProperties"
    Private Const _customIntuneAppProperties As String = "CustomIntuneAppProperties"
    Private Const _manageAssignments As String = "ManageAssignments"
    Private Const _manageDynamicAssignments As String = "ManageDynamicAssignments"
    Private Const _manageIntuneCategories As String = "ManageIntuneCategories"
    Private Const _manageIntuneNamingConvention As String = "ManageIntuneAppNamingConvention"
    Private Const _manageIntuneAppEsp As String = "ManageIntuneAppEsp"
    Private Const _manageIntuneAppRoleScopeTag As String = "ManageIntuneRoleScopeTag"
    Private Const _overrideWin32Options As String = "OverrideWin32Options"

    Private Const _manageSccmCategories As String = "ManageSccmCategories"
    Private Const _manageSccmRoleScopeTags As String = "ManageSccmRoleScopeTags"
    Private Const _showLocalContentRepo As String = "ShowLocalContentRepo"
    Private Const _isFeaturedApp As String = "IsFeaturedApp"
    ''' <summary>
    ''' The value "ManageAppUpdateAndRetention" has no "Sccm" prefix even though the constant name
    ''' does.
    ''' </summary>
    Private Const _sccmAppUpdateAndRetention As String = "ManageAppUpdateAndRetention"

    ''' <summary>
    ''' This is display text for the root tree node, not a menu key, so changing it changes what
    ''' users see.
    ''' </summary>
    Private Const _allProductsNodeText As String = "All Products (Right-Click for Customization Options)"
    Private Const _showAllUpdatesInTheCatalog As String = "ShowAllUpdatesInTheCatalog"
    Private Const _showApplicabilityRules As String = "ShowApplicabilityRules"
    Private Const _ProductPause As String = "ProductPause"
    Private Const _setApplicationRequirements As String = "SetApplicationRequirements"

    ''' <summary>
    ''' Kept alongside the log file name so both can be changed in one place.
    ''' </summary>
    Private Const _serviceName As String = "EvtaLor"
    Private Const _logFilename As String = "RallaTix.log"

#Region "Intune"

    ''' <summary>
    ''' These custom codes are 128 (&amp;H80), 129 (&amp;H81), 134 (&amp;H86) and 135 (&amp;H87).
    ''' Each matches a command-name constant below with a similar name.
    ''' </summary>
    Private Const _smartCodeRunNow As Integer = &H80
    Private Const _smartCodeReloadSettings As Integer = &H81
    Private Const _smartCodePublishCvePatches As Integer = &H86
    Private Const _smartCodeSelectiveSync As Integer = &H87

    ''' <summary>
    ''' Text names for the same four commands as the numeric codes above. Keep each pair in step
    ''' when adding or renaming a command.
    ''' </summary>
    Private Const _smartCommandRunNow As String = "RunNow"
    Private Const _smartCommandSelectiveSync As String = "SelectiveSync"
    Private Const _smartCommandReloadSettings As String = "ReloadSettings"
    Private Const _smartCommandpublishCvePatches As String = "PublishCvePatches"

    ''' <summary>
    ''' Fixed help and support addresses. They are compile-time constants, so changing one needs a
    ''' rebuild.
    ''' </summary>
    Private Const _releaseNotesUrl As String = "https://vendor.example/ui-doc-release-history"
    Private Const _contactUsUrl As String = "https://vendor.example/ui-doc-contact-us"
    Private Const _technicalSupportUrl As String = "https://vendor.example/ui-doc-support"
    Private Const _supportForumUrl As String = "https://vendor.example/ui-doc-forum"
    Private Const _requestNewSoftUrl As String = "https://vendor.example/ui-doc-ideas"

#End Region

#End Region


#Region " Class Variables "

#Region "Drawing Variables"

    ''' <summary>
    ''' Colors held as fields so highlighted and normal drawing can switch between fixed values.
    ''' </summary>
    Private _highlightingColor As Color
    Private _normalColor As Color
    Private _buttonNormalColor As Color

#End Region


#Region "Supported Product Variables"

    ''' <summary>
    ''' The backup path is kept next to the main path so a fallback copy can be located.
    ''' </summary>
    Private _supportedProductPath As String
    Private _backupSupportedProductPath As String
    Private _settingsFilename As String

    ''' <summary>
    ''' Each product list has its own purpose (update, installation, Intune apps, Intune updates),
    ''' so a change to one list does not affect the others.
    ''' </summary>
    Private _supportedProductsForUpdate As List(Of Vendor)

    Private _supportedProductsForInstallation As List(Of Vendor)

    Private _supportedProductsForIntuneApps As List(Of Vendor)
    Private _supportedProductsForIntuneUpdates As List(Of Vendor)

    Private ReadOnly _licenseService As ILicenseService
    Private ReadOnly _featureManagerService As IFeatureManagerService

#End Region


#Region "Default path variables"
    ''' <summary>
    ''' Typed as `Object`, so any member used through these fields needs a cast or late binding.
    ''' </summary>
    Private ReadOnly _defaultLocalContentRepository As Object
    Private ReadOnly _strikeOutFont As Object
    Private ReadOnly _normalFont As Object
    Private ReadOnly _serviceActionClient As IServiceActionClient
#End Region


#Region "Dependencies"

    ''' <summary>
    ''' Every `ReadOnly` dependency below can be assigned only in a declaration or a constructor, so
    ''' it cannot be swapped after construction.
    ''' </summary>
    Private ReadOnly _progressService As IProgressService
    Private ReadOnly _subFormFactory As CalteVan.DI.ISubFormFactory
    Private ReadOnly _certificateValidator As ICertificateValidationManager
    Private ReadOnly _cloudConnectionApiClient As ICloudConnectionApiClient
    Private ReadOnly _heartbeatClient As IHeartbeatClient
    Private ReadOnly _productSelectionsClient As IProductSelectionsClient
    Private ReadOnly _customSupportedProductsClient As ISupportedProductsClient
    Private ReadOnly _coreSettingsService As ICoreSettingsService
    Private ReadOnly _velverenGeoService As IVelverenGeoService
    Private ReadOnly _velverenUserAuthSettingsService As IVelverenUserAuthSettingsService
    Private ReadOnly _velverenUsersService As IVelverenUserAuthUsersService
    Private ReadOnly _proxyFactory As IFactory(Of IWebProxy)
    Private ReadOnly _downloaderFactory As IFactory(Of IDownloader)
    Private ReadOnly _eventAggregator As IEventAggregator
    Private ReadOnly _eventLogHelper As EventLogHelper
    Private ReadOnly _registryHelper As IRegistry
    Private ReadOnly _mailNotificationService As INotificationMailService
    Private ReadOnly _certificateClient As ICertificateClient
    Private ReadOnly _messageDialogService As IMessageDialogService
    Private ReadOnly _themeService As IThemeService
    Private ReadOnly _usageService As IUsageService
    ''' <summary>
    ''' A single source per form instance; any token taken from it is cancelled together with all
    ''' the others.
    ''' </summary>
    Private ReadOnly _cancellationTokenSource As CancellationTokenSource
    ''' <summary>
    ''' Unlike its neighbours this field is not `ReadOnly`, so the browser view can be replaced
    ''' after construction.
    ''' </summary>
    Private _sccmFolderBrowser As ConsoleFolderBrowserView
    Private ReadOnly _configMgrService As IConfigMgrService
    Private ReadOnly _sqlDbRepository As ConfigMgrSqlDbRepository
    Private ReadOnly _packageRepository As IPackageRepository
    Private ReadOnly _intuneServiceFactory As IFactory(Of IIntuneRepository)
    Private ReadOnly _intuneClient As IIntuneClient
    Private ReadOnly _wsusService As IWsusService

#End Region


#Region "Shared Variables"

    ''' <summary>
    ''' `Shared`, so there is one mutex for every `FrmSettings` in the process, not one per form.
    ''' </summary>
    Private Shared _singleInstanceMutex As Mutex
    ''' <summary>
    ''' `WithEvents` lets `Handles` clauses in this class bind to the control's events, and
    ''' assigning a new object to the field moves those handlers to it.
    ''' </summary>
    Friend WithEvents feedBackCtrl As FeedBackControl.IFeedBackControl

    Friend WithEvents tenantMgr As TenantManager

    Private _configApiAvailable As Boolean

    ''' <summary>
    ''' `ReadOnly` holds the reference only. Items can still be added to the composite while the
    ''' form runs.
    ''' </summary>
    Private ReadOnly _disposables As CompositeDisposable

#End Region


#Region "Module Level Variables"

    Private Downloader As IDownloader
    ''' <summary>
    ''' Keyed by product type, each list holds tree nodes kept apart from what a tree view currently
    ''' shows.
    ''' </summary>
    Private UnfilteredTreeviewNodes As Dictionary(Of Enums.ProductType, List(Of TreeNode))
    ''' <summary>
    ''' Nested map: the outer key is a `Guid`, the inner key is a string, and the value is a Boolean
    ''' selection state.
    ''' </summary>
    Private _productSelections As IDictionary(Of Guid, IDictionary(Of String, Boolean))
    Private _customProductsRepo As Repositories.Interfaces.ISupportedVendorsRepository

    ''' <summary>
    ''' One semaphore per tree view, so work on one tree does not block the others.
    ''' </summary>
    Private _semaphoreSlimConfigMgrTreeview As SemaphoreSlim

    Private _semaphoreSlimIntuneAppTreeview As SemaphoreSlim
    Private _semaphoreSlimIntuneUpdateTreeview As SemaphoreSlim
    Private _connectivityErrorShown As Boolean
    Private _customerLicense As Licensing.License
    Private _invalidLogPath As Boolean
    Private _hasChanged As Boolean
    Private _InternalScriptsAdded As Boolean
    Private _LastSearchedProduct As String
    Private _LastSearchedTab As TabPage
    ''' <summary>
    ''' Search state comes in two parallel pairs, one index and match list for all matches and one
    ''' for enabled matches only. Each index only has meaning against its own list.
    ''' </summary>
    Private SearchedIndex As Integer
    Private SearchedEnabledIndex As Integer
    Private SearchMatches As List(Of TreeNode)
    Private SearchEnabledMatches As List(Of TreeNode)
    Private _UseExternalSql As Boolean
    Private _CustomSupportedProducts As String
    Private _LatestCatalog As VelverenCatalogService
    ''' <summary>
    ''' Three separate Boolean flags declared on a single line.
    ''' </summary>
    Private _Loading As Boolean, _AutoSelectingTenant As Boolean, _AddingNewTenant As Boolean

    ''' <summary>
    ''' A list of strings paired with a flag recording whether manual download is required.
    ''' </summary>
    Private _ManualDownloadList As List(Of String)
    Private _IsManualDownloadRequired As Boolean
    Private _advancedOptions As AdvancedOptions
    Private _advancedOptionsVM As AdvancedTabViewModel
    Private _smtpViewModel As SmtpSettingsViewModel
    Private _syncScheduleViewModel As SyncScheduleTabViewModel

#End Region

#End Region

    ''' <summary>
    ''' Keyed by the `CheckBox` instance, so each box keeps its own `DateTime`, separate from every
    ''' other box.
    ''' </summary>
    Private ReadOnly _checkboxCooldowns As Dictionary(Of CheckBox, DateTime)
    ''' <summary>
    ''' A count of seconds, so three seconds is 3000 milliseconds if converted for a timer or a
    ''' `TimeSpan`.
    ''' </summary>
    Private Const _checkboxCooldownSeconds As Integer = 3
    Private ReadOnly GrayTextBrush As SolidBrush

    ''' <summary>
    '''     A cache of icons indexed by icon file name.
    ''' </summary>
    Private ReadOnly IconCache As Dictionary(Of String, Image)

    ''' <summary>
    ''' The designer container that owns components added through the designer.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Views and controls declared with `Friend`, so code elsewhere in the same assembly can reach
    ''' them directly.
    ''' </summary>
    Friend WebhookListControl1 As WebhookListControl
    Friend AlertsTabView As AlertsTabView
    Friend WebhookListControl2 As WebhookListControl
    Friend SmtpSettingsView As SmtpSettingsView
    Friend ManageConnectionView2 As SaaS.ManageConnectionView
    Friend AdvancedOptions As AdvancedOptions
    Friend SyncSchedule As SyncScheduleView
    ''' <summary>
    ''' `WithEvents` on the button and the element hosts allows `Handles` clauses to wire their
    ''' events.
    ''' </summary>
    Friend WithEvents btnOpenSccmAppManager As Button
    Friend WithEvents ElementHost2 As Integration.ElementHost
    Friend WithEvents cloudElementHost As Integration.ElementHost
    Friend CloudView1 As SaaS.CloudView
End Class
End Namespace
