using AlroRex.Events;
using AlroRex.Factories;
using CalteVan.Services;
using CalteVan.ViewModel.Settings;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Media3D;
using System.Windows.Controls;
using System.Windows.Threading;

namespace CalteVan.View.Settings
{
    /// <summary>
    /// Interaction logic for MainSettingsWindow.xaml
    /// </summary>
    public partial class MainSettingsWindow : UIResources.BaseWindow
    {
        private NavigationService? _navigationService;
        private System.ComponentModel.PropertyChangedEventHandler? _tenantManagerPropertyChangedHandler;
        private readonly IServiceAvailabilityChecker _serviceAvailabilityChecker;
        private velveren.Logger.VelverenLogger? _logger;

        // Nav item pressed on mouse-down, and whether the press landed on a header's collapse button.
        private TabItem? _mouseDownNavTab;
        private bool _mouseDownWasCollapseButton;
        /// <summary>
        /// Item the rail last moved focus to; a background check puts focus back on it if focus
        /// lands outside the rail. Presses outside the rail and moves into the content clear it.
        /// </summary>
        private TabItem? _pendingNavFocus;
        /// <summary>
        /// True only around focus and Tag changes made by the collapse and expand paths. While it
        /// is set, neither keyboard focus nor selection changes swap the page.
        /// </summary>
        private bool _suppressFocusSelection;
        /// <summary>
        /// Maps a group header to the registered name of the sub tab shown in place of the header.
        /// </summary>
        private Dictionary<TabItem, string>? _redirectingGroupDefaults;
        // Sub item that was selected when its header was collapsed; re-selected when the header is expanded again.
        private TabItem? _collapsedChildSelection;

        // Window style constants
        private const int GWL_STYLE = -16;
        private const int WS_MAXIMIZEBOX = 0x10000;
        private const int WS_MINIMIZEBOX = 0x20000;
        private const int WM_SYSCOMMAND = 0x0112;
        private const int SC_MINIMIZE = 0xF020;
        private const int SC_MAXIMIZE = 0xF030;
        private const int SC_RESTORE = 0xF120;

        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern int GetWindowLong(IntPtr hWnd, int nIndex);

        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong);

        /// <summary>
        /// Constructor for XAML designer only.
        /// </summary>
        public MainSettingsWindow()
        {
            InitializeComponent();
            // Every state change refreshes the maximize glyph and tooltip, whether it comes from
            // the button, the title bar double-click or WndProc.
            StateChanged += (s, e) => UpdateMaximizeButtonContent();
        }

        /// <summary>
        /// Constructor with ViewModel injection for DI.
        /// </summary>
        /// <param name="viewModel">The injected ViewModel.</param>
        /// <param name="serviceAvailabilityChecker">The service used to verify the service status before opening.</param>
        public MainSettingsWindow(MainSettingsWindowViewModel viewModel, IServiceAvailabilityChecker serviceAvailabilityChecker, ILoggerFactory? loggerFactory = null) : this()
        {
            // Loaded is hooked only in this constructor, so the designer constructor never reaches
            // the checker and leaves this field unset.
            _serviceAvailabilityChecker = serviceAvailabilityChecker ?? throw new ArgumentNullException(nameof(serviceAvailabilityChecker));
            _logger = loggerFactory?.CreateInstance(nameof(MainSettingsWindow));
            // OnWindowLoaded reads the view model back from DataContext, so this must be set
            // before Loaded fires.
            DataContext = viewModel;

            // Subscribe to close request
            viewModel.RequestClose += OnViewModelRequestClose;

            // Initialize navigation after load to ensure visual tree is ready
            Loaded += OnWindowLoaded;

            // Track user activity when mouse moves or key is pressed inside the window
            PreviewMouseMove += (s, e) => viewModel.NotifyUserActivity();
            // Preview events see the input even when a child control marks it handled.
            PreviewKeyDown += (s, e) => viewModel.NotifyUserActivity();
        }

        /// <summary>
        /// Handles window load event.
        /// </summary>
        private async void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            if (DataContext is not MainSettingsWindowViewModel viewModel)
            {
                return;
            }

            try
            {
                // Verify service is running before allowing settings to open
                if (!await _serviceAvailabilityChecker.IsServiceRunningAsync(showMessageOnFailure: true))
                {
                    // This close goes through OnClosing and OnClosed like any other, and
                    // navigation is never set up.
                    Close();
                    return;
                }

                if (!await _serviceAvailabilityChecker.AreWsusAdministrationToolsInstalledAsync(showMessageOnFailure: true))
                {
                    // A missing WSUS prerequisite only marks the view model; the window still
                    // opens.
                    viewModel.MarkWsusPrerequisiteMissing();
                }

                // Initialize navigation service
                InitializeNavigation(viewModel);

                // Set inline progress host
                viewModel.SetInlineProgressHost(SettingsContentHost);

                // Hand the SMTP settings view to the ViewModel
                if (SmtpSettingsContent != null)
                {
                    viewModel.InitializeSmtpSettings(SmtpSettingsContent);
                }

                // Initialize webhook list pane
                if (WebhookListContent != null)
                {
                    viewModel.InitializeWebhookList(WebhookListContent);
                }

                // Preload tab data in the background after window is fully loaded
                _ = Dispatcher.InvokeAsync(async () => await viewModel.PreloadTabDataAsync(), DispatcherPriority.Background);
            }
            catch (Exception)
            {
                // Continue with normal initialization on error
            }
        }

        /// <summary>
        /// Initializes all navigation tabs.
        /// </summary>
        private void InitializeNavigation(MainSettingsWindowViewModel viewModel)
        {
            _navigationService = new NavigationService(MainTabControl);

            // Track which settings pages the user visits
            _navigationService.TabNavigated += viewModel.TrackFeatureUsage;

            // Main tabs
            _navigationService.RegisterMainTab("General", GeneralTab);
            // These string names are what NavigateToTab receives, as in _redirectingGroupDefaults
            // below.
            _navigationService.RegisterMainTab("Wsus", WsusParentTab);
            _navigationService.RegisterMainTab("ConfigMgr", ConfigMgrParentTab);
            _navigationService.RegisterMainTab("IntuneApps", IntuneAppsParentTab);
            _navigationService.RegisterMainTab("IntuneUpdates", IntuneUpdatesParentTab);
            _navigationService.RegisterMainTab("Sync", SyncParentTab);
            _navigationService.RegisterMainTab("Alerts", AlertsTab);
            _navigationService.RegisterMainTab("Advanced", AdvancedTab);
            _navigationService.RegisterMainTab("Cloud", CloudTab);
            _navigationService.RegisterMainTab("About", AboutTab);

            // Wsus child tabs
            _navigationService.RegisterContentSubTab("WsusOptions", WsusOptionsTab, WsusParentTab);
            // Command sub items run an action instead of showing a page. The view model and
            // command are read when the item is used, so a null one does nothing.
            _navigationService.RegisterCommandSubItem(WsusCveTab, WsusParentTab, () => viewModel.WsusUpdatesTabViewModel?.ImportCVEIds?.Execute(null));
            _navigationService.RegisterContentSubTab("WsusScan", WsusScanTab, WsusParentTab);
            _navigationService.RegisterCommandSubItem(WsusUpdateMgrTab, WsusParentTab, () => viewModel.WsusOptionsViewModel?.RunWizardCommand?.Execute(null));

            // ConfigMgr child tabs
            _navigationService.RegisterContentSubTab("ConfigMgrOptions", ConfigMgrOptionsTab, ConfigMgrParentTab);
            _navigationService.RegisterContentSubTab("ConfigMgrScan", ConfigMgrScanTab, ConfigMgrParentTab);
            _navigationService.RegisterCommandSubItem(ConfigMgrAppMgrTab, ConfigMgrParentTab, () => viewModel.ConfigMgrAppsTabViewModel?.ConfigMgrAppManagerCommand?.Execute(null));

            // IntuneApps child tabs
            _navigationService.RegisterContentSubTab("IntuneAppsOptions", IntuneAppsOptionsTab, IntuneAppsParentTab);
            _navigationService.RegisterContentSubTab("IntuneAppsScan", IntuneAppsScanTab, IntuneAppsParentTab);
            _navigationService.RegisterCommandSubItem(IntuneAppsAppMgrTab, IntuneAppsParentTab, () => viewModel.IntuneAppsTabViewModel?.IntuneAppManagerCommand?.Execute(null));

            // IntuneUpdates child tabs
            _navigationService.RegisterContentSubTab("IntuneUpdatesOptions", IntuneUpdatesOptionsTab, IntuneUpdatesParentTab);
            _navigationService.RegisterContentSubTab("IntuneUpdatesScan", IntuneUpdatesScanTab, IntuneUpdatesParentTab);
            _navigationService.RegisterCommandSubItem(IntuneUpdatesAppMgrTab, IntuneUpdatesParentTab, () => viewModel.IntuneUpdatesTabViewModel?.IntuneUpdateManagerCommand?.Execute(null));

            // Tenant Manager tabs (only when multitenancy enabled)
            RegisterTenantManagerTabs(viewModel);

            // Register the Tenant Manager tabs again when the setting changes after the window opened
            _tenantManagerPropertyChangedHandler = (s, e) =>
            {
                if (e.PropertyName == nameof(MainSettingsWindowViewModel.TenantManagerEnabled))
                {
                    RegisterTenantManagerTabs(viewModel);
                }
            };
            // Kept in a field so OnClosed can remove this exact delegate.
            viewModel.PropertyChanged += _tenantManagerPropertyChangedHandler;

            // About child tabs
            _navigationService.RegisterContentSubTab("ServiceStatus", ServiceStatusTab, AboutTab);
            _navigationService.RegisterCommandSubItem(FeedbackTab, AboutTab, () => viewModel.SuggestionFeedbackCommand?.Execute(null));

            // Alerts child tabs
            _navigationService.RegisterContentSubTab("AlertsEmail", AlertsEmailTab, AlertsTab);
            _navigationService.RegisterContentSubTab("AlertsWebhooks", AlertsWebhookTab, AlertsTab);

            // Sync child tabs
            _navigationService.RegisterContentSubTab("SyncSchedule", SyncScheduleTab, SyncParentTab);
            _navigationService.RegisterContentSubTab("SyncTimeline", SyncTimelineTab, SyncParentTab);
            _navigationService.RegisterContentSubTab("SyncConfiguration", SyncConfigurationTab, SyncParentTab);
            _navigationService.RegisterContentSubTab("SyncHistory", SyncHistoryTab, SyncParentTab);

            // Handle selection changes
            MainTabControl.SelectionChanged += MainTabControl_SelectionChanged;
            // Set initial content based on actual selected item
            if (MainTabControl.SelectedItem is TabItem initialTab)
            {
                // SelectionChanged is attached after the initial selection already exists, so the
                // first page is placed by hand.
                ContentHost.Content = initialTab.Content;
            }

            // Handle keyboard navigation within the nav rail
            MainTabControl.PreviewKeyDown += MainTabControl_PreviewKeyDown;

            // Page switch gestures anywhere in the window
            KeyDown += MainSettingsWindow_KeyDown;

            // Handle Backspace to return focus to navigation rail
            ContentHost.PreviewKeyDown += ContentHost_PreviewKeyDown;

            // A press outside the nav rail drops the pending focus re-assert.
            PreviewMouseDown += (s, e) =>
            {
                // Presses inside the rail keep the pending item, and the mouse-up handler
                // refocuses the pressed item.
                if (FindNavTabItem(e.OriginalSource as DependencyObject) != null)
                {
                    return;
                }

                _pendingNavFocus = null;
            };

            // Selection follows keyboard focus on the rail, also for events already handled.
            MainTabControl.AddHandler(GotKeyboardFocusEvent,
                new KeyboardFocusChangedEventHandler(NavTabItem_GotKeyboardFocus), handledEventsToo: true);

            // A press on a header's collapse button expands or collapses the header instead of selecting it.
            MainTabControl.PreviewMouseLeftButtonDown += (s, e) =>
            {
                // Collapse detection runs first, and the pressed tab is only recorded when the
                // press is not a collapse press.
                _mouseDownWasCollapseButton = IsCollapseButtonClick(e.OriginalSource as DependencyObject);
                // The pressed tab is only remembered for presses outside the collapse button.
                _mouseDownNavTab = _mouseDownWasCollapseButton
                    ? null
                    : FindNavTabItem(e.OriginalSource as DependencyObject);

                _logger?.LogDebug($"Nav mouse-down: capturedTab='{_mouseDownNavTab?.Name ?? "<none>"}', isCollapseButton={_mouseDownWasCollapseButton}");

                if (!_mouseDownWasCollapseButton)
                {
                    return;
                }

                var collapseHost = FindNavTabItem(e.OriginalSource as DependencyObject);
                // A collapse button on a header with no sub items falls back to normal TabItem
                // handling.
                if (collapseHost == null || _navigationService?.HasSubItems(collapseHost) != true)
                {
                    return;
                }

                // Marking the preview as handled keeps the TabItem from selecting itself on this
                // press.
                e.Handled = true;

                var currentItem = MainTabControl.SelectedItem as TabItem;
                bool headerIsCurrent = currentItem == collapseHost
                    || _navigationService.GetParentTab(currentItem) == collapseHost;
                // headerIsCurrent is true when the header or one of its sub items is selected.
                if (!headerIsCurrent)
                {
                    // Not the active page: expand and select it.
                    collapseHost.Tag = true;
                    // Selecting AlertsTab or SyncParentTab this way goes on to their default sub
                    // tab through the redirect handler.
                    collapseHost.IsSelected = true;
                    return;
                }

                // Tag holds the expanded state. Only an explicit false counts as collapsed, so a
                // null or non-bool Tag is treated as expanded.
                bool collapsed = collapseHost.Tag is bool pad && !pad;
                // This also makes MainTabControl_SelectionChanged return early, so a re-selection
                // below does not swap ContentHost content or reach the navigation service.
                _suppressFocusSelection = true;
                if (collapsed)
                {
                    // Expand, and re-select the sub item that was selected when the header was collapsed.
                    collapseHost.Tag = true;
                    if (_collapsedChildSelection != null)
                    {
                        _collapsedChildSelection.IsSelected = true;
                        _collapsedChildSelection.Focus();
                        _collapsedChildSelection = null;
                    }
                }
                else
                {
                    // Collapse, remembering the selected sub item, and move focus onto the header.
                    var currentTab = MainTabControl.SelectedItem as TabItem;
                    // Only a selected sub item of this header is remembered; when the header
                    // itself is selected, nothing is stored.
                    if (currentTab != null && currentTab != collapseHost
                        && _navigationService.GetParentTab(currentTab) == collapseHost)
                    {
                        _collapsedChildSelection = currentTab;
                    }
                    else
                    {
                        _collapsedChildSelection = null;
                    }

                    collapseHost.Tag = false;
                    // Focus moves to the header because the selected sub item is about to be
                    // hidden.
                    collapseHost.Focus();
                }
                _suppressFocusSelection = false;
            };

            MainTabControl.PreviewMouseLeftButtonUp += (s, e) =>
            {
                // Both fields are read and reset before any return, so one press never carries
                // over to the next release.
                var pressedTab = _mouseDownNavTab;
                bool wasCollapseButton = _mouseDownWasCollapseButton;
                _mouseDownNavTab = null;
                _mouseDownWasCollapseButton = false;

                // The collapse button path is handled on mouse-down.
                if (wasCollapseButton)
                {
                    return;
                }

                // A plain click puts focus on the pressed nav item, the same way keyboard navigation does.
                if (pressedTab != null && _navigationService?.IsCommandSubItem(pressedTab) != true)
                {
                    _logger?.LogDebug($"Nav mouse-up: focusing pressed tab '{pressedTab.Name}'");
                    FocusNavItem(pressedTab);
                }
            };

            // Selecting one of these group headers navigates to its default sub tab.
            _redirectingGroupDefaults = new Dictionary<TabItem, string>
            {
                [AlertsTab] = "AlertsEmail",
                [SyncParentTab] = "SyncSchedule",
            };

            // Attached after MainTabControl_SelectionChanged, so it runs second. For example,
            // selecting SyncParentTab first shows its own content and then navigates to
            // "SyncSchedule".
            MainTabControl.SelectionChanged += (s, e) =>
            {
                // Selectors inside page content also raise SelectionChanged events that bubble;
                // only the rail's own events count.
                if (!ReferenceEquals(e.Source, MainTabControl))
                {
                    return;
                }

                if (MainTabControl.SelectedItem is TabItem selected
                    && _redirectingGroupDefaults.TryGetValue(selected, out var defaultTag))
                {
                    // NavigateToTab changes the selection again and re-enters this handler with
                    // the sub tab. The sub tab is not a key, so the redirect stops there.
                    _navigationService!.NavigateToTab(defaultTag);
                }
            };

            // Subscribe to navigation events
            viewModel.EventAggregator.Subscribe<NavigateToSettingsTabEvent>(OnNavigationRequested);
        }

        /// <summary>
        /// Registers Tenant Manager tabs if multitenancy is enabled.
        /// </summary>
        private void RegisterTenantManagerTabs(MainSettingsWindowViewModel viewModel)
        {
            // This also runs again on each later TenantManagerEnabled change; when it is disabled,
            // nothing is registered.
            if (!viewModel.TenantManagerEnabled)
            {
                return;
            }

            _navigationService!.RegisterMainTab("IntuneTenants", IntuneTenantsParentTab);
            // IntuneAppsParentTab and IntuneUpdatesParentTab, already registered as main tabs, are
            // registered again here under the same names as sub tabs of the tenants header.
            _navigationService.RegisterContentSubTab("IntuneApps", IntuneAppsParentTab, IntuneTenantsParentTab);
            _navigationService.RegisterContentSubTab("IntuneUpdates", IntuneUpdatesParentTab, IntuneTenantsParentTab);
        }

        /// <summary>
        /// Handles keyboard focus reaching a nav item: selection follows focus on the rail.
        /// </summary>
        private void NavTabItem_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // NewFocus may be any element inside a tab item, such as its header text.
            var tab = FindNavTabItem(e.NewFocus as DependencyObject);
            if (tab == null)
            {
                return;
            }

            // Hidden or disabled items do not take the selection even when they get focus.
            if (!tab.IsEnabled || tab.Visibility != Visibility.Visible)
            {
                return;
            }

            // Command-only items never follow selection.
            if (_navigationService?.IsCommandSubItem(tab) == true)
            {
                return;
            }

            // Focus changes made by the collapse/expand paths do not change the selection.
            if (_suppressFocusSelection)
            {
                return;
            }

            // Items that are already selected are not selected again, so repeated focus events
            // raise no SelectionChanged.
            if (!tab.IsSelected)
            {
                _logger?.LogDebug($"Selection-follows-focus selecting nav tab '{tab.Name}' (SelectedItem was '{(MainTabControl.SelectedItem as TabItem)?.Name ?? "<none>"}')");
                tab.IsSelected = true;
            }

            // Arm the focus re-assert once per focused item, not once per event.
            if (!ReferenceEquals(_pendingNavFocus, tab))
            {
                _pendingNavFocus = tab;
                ArmPendingNavFocusReassert(tab);
            }
        }

        /// <summary>
        /// Resolves the nav item an element belongs to, or null when it is outside the rail.
        /// Tab items that belong to another ItemsControl (e.g. a nested tab control) end the search.
        /// </summary>
        private TabItem? FindNavTabItem(DependencyObject? focused)
        {
            while (focused != null)
            {
                if (focused is TabItem tab)
                {
                    // The first TabItem found decides. One owned by a nested control returns null
                    // rather than continuing up to an outer nav item.
                    return ItemsControl.ItemsControlFromItemContainer(tab) == MainTabControl
                        ? tab
                        : null;
                }

                focused = GetParentObject(focused);
            }

            return null;
        }

        /// <summary>
        /// Parent lookup that also continues through content elements.
        /// </summary>
        private static DependencyObject? GetParentObject(DependencyObject child)
        {
            if (child == null)
            {
                return null;
            }

            // Content elements such as a Run are not visuals, and VisualTreeHelper.GetParent
            // accepts only Visual or Visual3D. They are walked through their content parent or
            // logical parent instead.
            if (child is ContentElement content)
            {
                return ContentOperations.GetParent(content) ?? (content as FrameworkContentElement)?.Parent;
            }

            if (child is Visual or Visual3D)
            {
                return VisualTreeHelper.GetParent(child);
            }

            return LogicalTreeHelper.GetParent(child);
        }

        /// <summary>
        /// True when the press lands on a header's collapse button: a ContentControl in the
        /// visual ancestry carrying the "Expand or collapse" tooltip. A TabItem boundary ends the search.
        /// </summary>
        private static bool IsCollapseButtonClick(DependencyObject? source)
        {
            while (source != null)
            {
                // Detection depends on this exact tooltip text in the header template; if that
                // text changes, collapse presses become ordinary selections.
                if (source is ContentControl { ToolTip: "Expand or collapse" })
                {
                    return true;
                }

                // Stops at the first TabItem, so elements outside the pressed item are never
                // inspected.
                if (source is TabItem)
                {
                    return false;
                }

                source = VisualTreeHelper.GetParent(source);
            }

            return false;
        }

        /// <summary>
        /// Follows the selection only for the top-level nav rail TabControl. A bubbled selection
        /// raised by a nested TabControl inside content is ignored here.
        /// </summary>
        private void MainTabControl_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!ReferenceEquals(e.Source, MainTabControl))
            {
                return;
            }

            if (_suppressFocusSelection)
            {
                return;
            }

            if (MainTabControl.SelectedItem is TabItem selectedItem)
            {
                // Command sub items have no page, so whatever page was shown before stays in
                // ContentHost.
                if (_navigationService?.IsCommandSubItem(selectedItem) != true)
                {
                    ContentHost.Content = selectedItem.Content;
                }

                // Runs on every rail selection, so leaving an Intune options tab clears the tenant
                // request.
                UpdateIntuneOptionsTenantContext(selectedItem);

                _navigationService?.HandleSelectionChanged(selectedItem);
            }
        }

        /// <summary>
        /// Passes the tenant selected on the Intune page to the options tab when multitenancy is
        /// enabled; otherwise requests the generic options. Any other tab clears the tenant request.
        /// </summary>
        private void UpdateIntuneOptionsTenantContext(TabItem? selectedTab)
        {
            if (DataContext is not MainSettingsWindowViewModel viewModel)
            {
                return;
            }

            bool multitenancyEnabled = IsIntuneMultitenancyEnabled(viewModel);

            if (ReferenceEquals(selectedTab, IntuneAppsOptionsTab))
            {
                // With multitenancy enabled, this passes the tenant selected on the page (or null)
                // with false. With it off, it passes null with true, which requests the generic
                // options.
                viewModel.SetRequestedIntuneOptionsTenant(
                    multitenancyEnabled ? viewModel.IntuneAppsTabViewModel?.SelectedTenant?.Id : null,
                    !multitenancyEnabled);
            }
            else if (ReferenceEquals(selectedTab, IntuneUpdatesOptionsTab))
            {
                viewModel.SetRequestedIntuneOptionsTenant(
                    multitenancyEnabled ? viewModel.IntuneUpdatesTabViewModel?.SelectedTenant?.Id : null,
                    !multitenancyEnabled);
            }
            else
            {
                viewModel.SetRequestedIntuneOptionsTenant(null, false);
            }
        }

        private static bool IsIntuneMultitenancyEnabled(MainSettingsWindowViewModel viewModel)
        {
            // Multitenancy counts as enabled when either Intune view model reports IsMSP.
            return viewModel.IntuneAppsTabViewModel?.IsMSP == true
                || viewModel.IntuneUpdatesTabViewModel?.IsMSP == true;
        }

        private void MainTabControl_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Page gestures are checked before the traversal keys. If the switch is not applied,
            // the key stays unhandled and no traversal below runs.
            if (NavRailTraversal.IsPageSwitchGesture(e.Key, Keyboard.Modifiers, out bool pageBackward))
            {
                if (SwitchPageFromKeyboard(pageBackward))
                {
                    e.Handled = true;
                }
                return;
            }

            var isTabKey = e.Key == Key.Tab;
            var isUpKey = e.Key == Key.Up;
            var isRightOrEnterKey = e.Key == Key.Return || e.Key == Key.Right;
            var isLeftKey = e.Key == Key.Left;

            // Left collapses the focused header, Right expands it, Enter/Right move into the content.
            if (!isTabKey && !isUpKey && !isRightOrEnterKey && !isLeftKey)
            {
                // Every other key, including Down, keeps WPF's default handling.
                return;
            }

            var focused = FindNavTabItem(Keyboard.FocusedElement as DependencyObject);
            if (focused == null)
            {
                return;
            }

            // Left on a collapsed header, or on an item with no sub items, continues to the
            // traversal step below.
            if (isLeftKey && _navigationService?.HasSubItems(focused) == true &&
                !(focused.Tag is bool isExpanded && !isExpanded))
            {
                // Collapse the focused header.
                _suppressFocusSelection = true;
                focused.Tag = false;
                _suppressFocusSelection = false;

                e.Handled = true;
                return;
            }

            if (isRightOrEnterKey)
            {
                // Command-only items keep Enter/Right for themselves.
                if (_navigationService != null && _navigationService.IsCommandSubItem(focused))
                {
                    return;
                }

                if (e.Key == Key.Right && _navigationService?.HasSubItems(focused) == true &&
                    focused.Tag is bool expanded && !expanded)
                {
                    // Right expands a collapsed header and keeps keyboard focus on it.
                    _suppressFocusSelection = true;
                    focused.Tag = true;
                    _suppressFocusSelection = false;
                    e.Handled = true;
                    return;
                }

                // The key stays unhandled when the content has nothing focusable.
                if (DiveIntoContent())
                {
                    e.Handled = true;
                }
                return;
            }

            // Move selection with Up and Tab keys.
            var navigableItems = GetNavigableItems();
            // The index is -1 when the focused item is disabled or hidden; the key is then left
            // alone.
            var currentIndex = navigableItems.IndexOf(focused);
            if (currentIndex < 0)
            {
                return;
            }

            var backward = NavRailTraversal.IsBackwardStep(e.Key, Keyboard.Modifiers);
            var nextIndex = NavRailTraversal.Resolve(currentIndex, navigableItems.Count, backward);

            // For example, Shift+Tab from Schedule would land on SyncParentTab, its parent.
            // Selecting that header redirects straight back to SyncSchedule, so focus could never
            // leave the group; the step goes past the header instead.
            if (backward && nextIndex >= 0)
            {
                // Stepping back from a sub tab onto its own redirecting group header steps over that header.
                bool inTransitToDefaultSubTab = _redirectingGroupDefaults != null
                    && _redirectingGroupDefaults.ContainsKey(navigableItems[nextIndex])
                    && _navigationService?.GetParentTab(focused) == navigableItems[nextIndex];

                int skipped = NavRailTraversal.StepOverRedirectingHeader(
                    nextIndex, navigableItems.Count, inTransitToDefaultSubTab);
                if (skipped != nextIndex)
                {
                    _logger?.LogDebug($"Backward nav step from '{focused.Name}' stepping over redirecting group header '{navigableItems[nextIndex].Name}' onto '{(skipped >= 0 ? navigableItems[skipped].Name : "<none>")}'");
                    nextIndex = skipped;
                }
            }

            // -2 means WPF moves focus out of the rail.
            if (nextIndex == -2)
            {
                // Let WPF handle the key and move focus out of the rail.
                return;
            }

            // -1 means the step went past the last navigable item.
            if (nextIndex == -1)
            {
                // Past the last navigable item: move focus into the content area.
                if (DiveIntoContent())
                {
                    e.Handled = true;
                }
                return;
            }

            if (backward)
            {
                // Backward steps use FocusPreviousNavItem, so entering a group from below lands on
                // its last sub item.
                FocusPreviousNavItem(navigableItems[nextIndex]);
            }
            else
            {
                FocusNavItem(navigableItems[nextIndex]);
            }

            e.Handled = true;
        }

        private void MainSettingsWindow_KeyDown(object sender, KeyEventArgs e)
        {
            // Keys already handled, by the rail's preview handler or by a control in the content,
            // are not taken as page gestures.
            if (e.Handled)
            {
                return;
            }

            if (!NavRailTraversal.IsPageSwitchGesture(e.Key, Keyboard.Modifiers, out bool backward))
            {
                return;
            }

            if (SwitchPageFromKeyboard(backward))
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Switches the rail page one step from the keyboard, skipping command-only items.
        /// </summary>
        /// <returns>True when a page switch was applied.</returns>
        private bool SwitchPageFromKeyboard(bool backward)
        {
            // Page switches are ignored while the rail is disabled or before navigation is set up.
            if (_navigationService == null || !MainTabControl.IsEnabled)
            {
                return false;
            }

            var navigableItems = GetNavigableItems();
            // The focused rail item wins over the selection. With focus in the content, the
            // selected item is the starting point; -1 is passed on when neither is navigable.
            var current = FindNavTabItem(Keyboard.FocusedElement as DependencyObject)
                          ?? MainTabControl.SelectedItem as TabItem;
            int currentIndex = current == null ? -1 : navigableItems.IndexOf(current);

            // Command-only items are never a page.
            var panelBoundary = navigableItems
                .Select(t => !_navigationService.IsCommandSubItem(t))
                .ToList();

            // panelBoundary has one entry per navigable item, true for pages. A result of -2 means
            // no page switch applies.
            int settled = NavRailTraversal.ResolvePageStep(currentIndex, panelBoundary, backward);
            if (settled == -2)
            {
                _logger?.LogDebug($"Keyboard page switch ignored: current='{current?.Name ?? "<none>"}', index={currentIndex}, items={navigableItems.Count}");
                return false;
            }

            _logger?.LogDebug($"Keyboard page switch ({(backward ? "previous" : "next")}): '{current?.Name}' -> '{navigableItems[settled].Name}'");
            FocusNavItem(navigableItems[settled]);
            return true;
        }

        /// <summary>
        /// Backward (Up / Shift+Tab) keyboard entry into a nav tab item. When the item is a header
        /// whose sub items were not shown before the move, focus continues to the revealed group's tail.
        /// </summary>
        private void FocusPreviousNavItem(TabItem previous)
        {
            // This must be computed before the focus move. A header counts as a group here only
            // when none of its sub items are navigable yet, so they become visible once the header
            // is selected.
            bool hasGroup = _navigationService?.HasSubItems(previous) == true
                && !GetNavigableItems().Any(t => _navigationService.GetParentTab(t) == previous);
            FocusNavItem(previous);

            if (!hasGroup)
            {
                return;
            }

            // Measure the group after the focus move has revealed its sub items.
            var navigableItems = GetNavigableItems();
            int previousIndex = navigableItems.IndexOf(previous);
            if (previousIndex < 0)
            {
                return;
            }

            // Only the contiguous run after the header counts. For example, with the header at
            // index 3 and four revealed sub items, they sit at indexes 4 to 7.
            int subItemCount = navigableItems.Skip(previousIndex + 1).TakeWhile(
                t => _navigationService!.GetParentTab(t) == previous).Count();
            int target = NavRailTraversal.ResolveRevealedGroupTail(previousIndex, subItemCount, navigableItems.Count);
            if (target == -2)
            {
                return;
            }

            _logger?.LogDebug($"Shift+Tab opened nav group '{previous.Name}' ({subItemCount} sub-item(s)); " +
                $"continuing to its last one '{navigableItems[target].Name}'");
            FocusNavItem(navigableItems[target]);
        }

        /// <summary>
        /// Moves keyboard focus from the nav rail into the content area. Returns false when
        /// nothing in the content is focusable.
        /// </summary>
        private bool DiveIntoContent()
        {
            // Cleared first so the background re-assert does not pull focus back to the rail.
            _pendingNavFocus = null;
            return ContentHost?.MoveFocus(new TraversalRequest(FocusNavigationDirection.First)) == true;
        }

        /// <summary>
        /// Handles Backspace key in content area to return focus to navigation rail.
        /// </summary>
        private void ContentHost_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key != Key.Back)
            {
                return;
            }

            // Only intercept when focus is not in a text input
            if (Keyboard.FocusedElement is System.Windows.Controls.Primitives.TextBoxBase or PasswordBox)
            {
                return;
            }

            // Return focus to the currently selected tab
            if (MainTabControl.SelectedItem is TabItem currentTab)
            {
                // Focus returns to the selected item, which may not be the item last focused on
                // the rail.
                FocusNavItem(currentTab);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Focuses a navigation item and arms the focus re-assert.
        /// </summary>
        private void FocusNavItem(TabItem item)
        {
            // Set before Focus so NavTabItem_GotKeyboardFocus sees this item as already pending
            // and does not schedule a second check.
            _pendingNavFocus = item;
            item.Focus();
            ArmPendingNavFocusReassert(item);
        }

        /// <summary>
        /// Schedules a one-shot check at background priority: if keyboard focus did not settle
        /// inside the nav rail and the item is still the pending one, focus is re-asserted.
        /// </summary>
        private void ArmPendingNavFocusReassert(TabItem item)
        {
            // Background priority runs after the input, layout and render work queued by the
            // selection change, so focus taken by the newly shown page is seen first.
            Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() =>
            {
                // A newer FocusNavItem, a press outside the rail or a move into the content
                // replaces or clears the pending item, which cancels this check.
                if (!ReferenceEquals(_pendingNavFocus, item))
                {
                    return;
                }

                if (FindNavTabItem(Keyboard.FocusedElement as DependencyObject) == null &&
                    item.IsEnabled && item.Visibility == Visibility.Visible)
                {
                    item.Focus();
                    Keyboard.Focus(item);
                }
            }));
        }

        /// <summary>
        /// Gets all navigable tab items (enabled and visible).
        /// </summary>
        private List<TabItem> GetNavigableItems()
        {
            // Rebuilt on every call because visibility follows the selection and group state. The
            // order is the rail's order.
            return MainTabControl.Items.OfType<TabItem>()
                .Where(t => t.IsEnabled && t.Visibility == Visibility.Visible)
                .ToList();
        }

        /// <summary>
        /// Handles navigation requests from ViewModel via event.
        /// </summary>
        private void OnNavigationRequested(NavigateToSettingsTabEvent navigationEvent)
        {
            if (_navigationService == null)
            {
                return;
            }

            // Intune requests without a tenant open the generic options when multitenancy is not enabled.
            if (DataContext is MainSettingsWindowViewModel viewModel)
            {
                // The request is set for every target. For example, IntuneUpdates with no TenantId
                // and multitenancy off sends (null, true); targets outside Intune send the event's
                // TenantId with false.
                bool isIntuneOptionsTarget =
                    navigationEvent.Target == NavigateToSettingsTabEvent.TargetTab.IntuneApps ||
                    navigationEvent.Target == NavigateToSettingsTabEvent.TargetTab.IntuneUpdates;
                bool openGenericGrid = isIntuneOptionsTarget
                    && !navigationEvent.TenantId.HasValue
                    && !IsIntuneMultitenancyEnabled(viewModel);

                viewModel.SetRequestedIntuneOptionsTenant(
                    navigationEvent.TenantId,
                    openGenericGrid);
            }

            bool navigated = _navigationService.NavigateToTarget(navigationEvent.Target);
        }

        /// <summary>
        /// Handles close request from ViewModel.
        /// </summary>
        private void OnViewModelRequestClose(object? sender, bool saveChanges)
        {
            // Close the window - actual saving is handled by ViewModel
            Close();
        }

        /// <summary>
        /// Handles window closing.
        /// </summary>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            _logger?.LogInformation($"[AB52741] MainSettingsWindow.OnClosing entered. DataContext={DataContext?.GetType().Name ?? "null"}");

            // With no view model, the window closes with no prompt and no cancellation.
            if (DataContext is MainSettingsWindowViewModel viewModel)
            {
                // Commit any in-flight edit onto the bound property before the pending changes are checked.
                bool committed = UIResources.PendingEditCommitter.CommitFocusedEdit(this);
                // A binding that updates on lost focus has not yet written the focused field, so
                // without this commit HasChanges could miss that edit.
                _logger?.LogInformation($"[AB52741] CommitFocusedEdit returned {committed}; vm.HasChanges is now {viewModel.HasChanges}");

                // A false result cancels the close before base.OnClosing, and nothing in the view
                // model is cancelled.
                bool confirm = viewModel.ConfirmWindowClosing();
                _logger?.LogInformation($"[AB52741] ConfirmWindowClosing returned {confirm}");
                if (!confirm)
                {
                    e.Cancel = true;
                    return;
                }

                // Cancel in-progress operations
                try
                {
                    if (viewModel.CancellationTokenSource != null && !viewModel.CancellationTokenSource.IsCancellationRequested)
                    {
                        // Runs only after the close is confirmed; a source that is already
                        // cancelled is left as it is.
                        viewModel.CancellationTokenSource.Cancel();
                        // Brief wait for cancellation to propagate
                        System.Threading.Thread.Sleep(100);
                    }
                }
                catch (Exception)
                {
                    // Ignore cancellation errors
                }
            }
            base.OnClosing(e);
        }

        /// <summary>
        /// Handles window closed.
        /// </summary>
        protected override void OnClosed(EventArgs e)
        {
            try
            {
                MainTabControl.SelectionChanged -= MainTabControl_SelectionChanged;

                // Unhook WndProc
                var hwnd = new WindowInteropHelper(this).Handle;
                // Removes the hook added in OnSourceInitialized; a null source has no hook to
                // remove.
                var source = HwndSource.FromHwnd(hwnd);
                source?.RemoveHook(WndProc);

                // Unsubscribe from events
                if (DataContext is MainSettingsWindowViewModel viewModel)
                {
                    viewModel.RequestClose -= OnViewModelRequestClose;
                    if (_tenantManagerPropertyChangedHandler != null)
                    {
                        viewModel.PropertyChanged -= _tenantManagerPropertyChangedHandler;
                    }

                    // Disposed only after this window's handlers are detached from it.
                    viewModel.Dispose();
                }
            }
            catch (Exception)
            {
                // Ignore cleanup errors
            }
            base.OnClosed(e);
        }

        /// <summary>
        /// Handles source initialized to add WndProc hook.
        /// </summary>
        protected override void OnSourceInitialized(EventArgs e)
        {
            // The window handle exists only after the base call.
            base.OnSourceInitialized(e);

            // Get window handle and hook WndProc
            var hwnd = new WindowInteropHelper(this).Handle;

            // Add WS_MINIMIZEBOX and WS_MAXIMIZEBOX styles
            var style = GetWindowLong(hwnd, GWL_STYLE);
            // WindowStyle None leaves these bits off. Setting them lets the system menu and shell
            // send minimize and maximize commands to this borderless window.
            style |= WS_MINIMIZEBOX | WS_MAXIMIZEBOX;
            SetWindowLong(hwnd, GWL_STYLE, style);

            // Hook WndProc
            var source = HwndSource.FromHwnd(hwnd);
            source?.AddHook(WndProc);
        }

        /// <summary>
        /// Hook for WM_SYSCOMMAND messages to handle window state changes.
        /// </summary>
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (msg == WM_SYSCOMMAND)
            {
                // The system uses the low four bits of wParam, so they are masked off before
                // comparing with the SC_ values.
                int command = wParam.ToInt32() & 0xFFF0;

                switch (command)
                {
                    case SC_MINIMIZE:
                        WindowState = WindowState.Minimized;
                        // Marked handled so default processing does not run the command as well.
                        // WindowState alone changes the window, and StateChanged then refreshes
                        // the maximize button.
                        handled = true;
                        break;

                    case SC_MAXIMIZE:
                        WindowState = WindowState.Maximized;
                        handled = true;
                        break;

                    case SC_RESTORE:
                        WindowState = WindowState.Normal;
                        handled = true;
                        break;
                }
            }

            // Other messages keep handled false and go on to default processing.
            return IntPtr.Zero;
        }

        /// <summary>
        /// Handles mouse down on the title bar to enable dragging and double-click maximize/restore.
        /// </summary>
        private void TitleBar_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            if (e.ClickCount == 2)
            {
                // The second press of a double-click toggles the window instead of starting a
                // drag.
                ToggleMaximize();
            }
            else
            {
                DragMove();
            }
        }

        /// <summary>
        /// Suppresses tooltips on the custom chrome buttons when they open from keyboard focus
        /// while the mouse is not over the control.
        /// </summary>
        private void ChromeControl_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
            // Keyboard focus alone shows no tooltip; hovering with the mouse still does.
            if (sender is UIElement control && control.IsKeyboardFocusWithin && !control.IsMouseOver)
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Handles minimize button click.
        /// </summary>
        private void MinimizeButton_Click(object sender, RoutedEventArgs e)
        {
            WindowState = WindowState.Minimized;
            ClearWindowControlButtonFocus(sender);
        }

        /// <summary>
        /// Handles maximize/restore button click.
        /// </summary>
        private void MaximizeButton_Click(object sender, RoutedEventArgs e)
        {
            ToggleMaximize();
            ClearWindowControlButtonFocus(sender);
        }

        /// <summary>
        /// Keeps mouse activation from leaving keyboard focus on title-bar window controls.
        /// </summary>
        private void ClearWindowControlButtonFocus(object? sender)
        {
            // After keyboard activation, focus stays on the button.
            if (InputManager.Current.MostRecentInputDevice is not MouseDevice)
            {
                return;
            }

            if (sender is UIElement control)
            {
                // First clear the visible focus state, then re-check after the button click has
                // finished restoring or maximizing the window.
                FocusManager.SetFocusedElement(this, this);

                // Input priority runs after the maximize or restore has been processed, when focus
                // may have gone back to the button.
                control.Dispatcher.BeginInvoke(DispatcherPriority.Input, new Action(() =>
                {
                    Keyboard.ClearFocus();
                    Focus();
                }));
            }
        }

        /// <summary>
        /// Handles close button click.
        /// </summary>
        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            // Goes through OnClosing, so unsaved changes still prompt.
            Close();
        }

        private void LogsMenuItem_Click(object sender, RoutedEventArgs e)
        {
            // Close the Logs menu after an item was chosen.
            if (LogsMenuButton != null)
            {
                // IsChecked is bound two-way to the popup's IsOpen, so unchecking closes the
                // popup.
                LogsMenuButton.IsChecked = false;
            }

            // An item without a command names the tab it opens, e.g. Sync history.
            if ((sender as FrameworkElement)?.Tag is string tabKey)
            {
                _navigationService?.NavigateToTab(tabKey);
            }
        }

        /// <summary>
        /// Handles Logs popup opening to give the click-to-open menu logical keyboard management.
        /// </summary>
        private void LogsMenuPopup_Opened(object sender, EventArgs e)
        {
            // Popup content is not always available in the visual tree during Opened.
            Dispatcher.BeginInvoke(DispatcherPriority.Input, new Action(() =>
            {
                // Input priority gives the popup content time to enter the visual tree before it
                // is searched.
                var firstMenuItem = FindFirstFocusableLogsMenuItem();
                if (firstMenuItem != null)
                {
                    Keyboard.Focus(firstMenuItem);
                }
            }));
        }

        /// <summary>
        /// Restores focus to the parent when the popup closes and focus is lost.
        /// </summary>
        private void LogsMenuPopup_Closed(object sender, EventArgs e)
        {
            // Only redirect when focus is gone or has fallen to the Window root.
            var focus = Keyboard.FocusedElement;
            // When the popup closes because of a click elsewhere, focus is already on that element
            // and is left alone.
            if (focus == null || ReferenceEquals(focus, this))
            {
                LogsMenuButton?.Focus();
            }
        }

        /// <summary>
        /// Closes the Logs menu when Escape is pressed.
        /// </summary>
        private void LogsMenu_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key != Key.Escape || LogsMenuButton == null)
            {
                return;
            }

            LogsMenuButton.IsChecked = false;
            e.Handled = true;
        }

        private Button? FindFirstFocusableLogsMenuItem()
        {
            // Null when the popup has no content.
            if (LogsMenuPopup?.Child == null)
            {
                return null;
            }

            // The walk is lazy and depth-first, so FirstOrDefault stops at the first focusable
            // button in visual order.
            return FindFocusableButtons(LogsMenuPopup.Child).FirstOrDefault();
        }

        private static IEnumerable<Button> FindFocusableButtons(DependencyObject root)
        {
            // Buttons that are hidden, disabled or not focusable are skipped, but their children
            // are still searched.
            if (root is Button button && button.IsVisible && button.IsEnabled && button.Focusable)
            {
                yield return button;
            }

            int childCount = VisualTreeHelper.GetChildrenCount(root);
            for (int i = 0; i < childCount; i++)
            {
                foreach (var child in FindFocusableButtons(VisualTreeHelper.GetChild(root, i)))
                {
                    yield return child;
                }
            }
        }

        private void ThemeMenuItem_Click(object sender, RoutedEventArgs e)
        {
            if (ThemeMenuButton != null)
            {
                ThemeMenuButton.IsChecked = false;
            }
        }

        /// <summary>
        /// Handles theme popup opening to give the click-to-open menu logical keyboard management.
        /// </summary>
        private void ThemeMenuPopup_Opened(object sender, EventArgs e)
        {
            // Move focus to the first focusable RadioButton in the popup.
            var firstMenuItem = FindFocusableRadioButtons(ThemeMenuPopup?.Child).FirstOrDefault();
            firstMenuItem?.Focus();
        }

        private static IEnumerable<RadioButton> FindFocusableRadioButtons(DependencyObject? root)
        {
            if (root is RadioButton radioButton
                && radioButton.IsVisible && radioButton.IsEnabled && radioButton.Focusable)
            {
                yield return radioButton;
            }

            // A null root fails the type test above and ends the walk here.
            if (root == null)
            {
                yield break;
            }

            int childCount = VisualTreeHelper.GetChildrenCount(root);
            for (int i = 0; i < childCount; i++)
            {
                foreach (var child in FindFocusableRadioButtons(VisualTreeHelper.GetChild(root, i)))
                {
                    yield return child;
                }
            }
        }

        private void ToggleMaximize()
        {
            // Minimized counts as not maximized, so toggling from there maximizes.
            WindowState = (WindowState == WindowState.Maximized)
                ? WindowState.Normal
                : WindowState.Maximized;
        }

        private void UpdateMaximizeButtonContent()
        {
            if (MaximizeButton != null)
            {
                MaximizeButtonIcon.Text = WindowState == WindowState.Maximized ? "\uE923" : "\uE922";
                MaximizeButton.ToolTip = WindowState == WindowState.Maximized ? "Restore Down" : "Maximize";
            }
        }

        private void ApplyButton_IsEnabledChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (e.NewValue is not bool isEnabled)
            {
                return;
            }

            // When Apply turns disabled while it holds keyboard focus, focus moves to Cancel
            // instead of staying on a disabled button. A focused Apply under the mouse is left
            // alone.
            if (!isEnabled && sender is Button applyButton && applyButton.IsFocused && !applyButton.IsMouseOver)
            {
                CancelButton?.Focus();
            }
        }
    }
}
