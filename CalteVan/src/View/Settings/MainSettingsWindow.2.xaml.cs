using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.ViewModel.Settings;
using AlroRex.Events;
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace CalteVan.View.Settings
{
    /// <summary>
    /// Interaction logic for MainSettingsWindow.xaml
    /// </summary>
    public partial class MainSettingsWindow : BaseWindow
    {
        private NavigationService _navigationService = null!;
        private PropertyChangedEventHandler? _tenantManagerPropertyChangedHandler;
        private readonly IServiceAvailabilityChecker _serviceAvailabilityChecker = null!;
        private VelverenLogger? _logger;

        #region WM_SYSCOMMAND

        // Tray context-menu Restore/Minimize/Maximize use WM_SYSCOMMAND, not WM_SIZE.
        private const int GWL_STYLE = -16;
        private const int WS_MAXIMIZEBOX = 0x00010000;
        private const int WS_MINIMIZEBOX = 0x00020000;
        private const int WM_SYSCOMMAND = 0x0112;
        private const int SC_MINIMIZE = 0xF020;
        private const int SC_MAXIMIZE = 0xF030;
        private const int SC_RESTORE = 0xF120;

        [DllImport("user32.dll")]
        private static extern int GetWindowLong(IntPtr hWnd, int nIndex);

        [DllImport("user32.dll")]
        private static extern int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong);

        #endregion WM_SYSCOMMAND

        public MainSettingsWindow()
        {
            InitializeComponent();

            // Update maximize button text when window state changes (keeps icon + tooltip in sync)
            StateChanged += (_, _) => UpdateMaximizeButtonContent();
        }

        public MainSettingsWindow(MainSettingsWindowViewModel viewModel, IServiceAvailabilityChecker serviceAvailabilityChecker, ILoggerFactory? loggerFactory = null)
            : this()
        {
            _serviceAvailabilityChecker = serviceAvailabilityChecker ?? throw new ArgumentNullException(nameof(serviceAvailabilityChecker));
            _logger = loggerFactory?.CreateInstance(nameof(MainSettingsWindow));

            DataContext = viewModel;
            viewModel.RequestClose += OnViewModelRequestClose;
            Loaded += OnWindowLoaded;

            // Track user activity to manage auto-refresh
            PreviewMouseMove += (_, _) => viewModel.NotifyUserActivity();
            PreviewKeyDown += (_, _) => viewModel.NotifyUserActivity();
        }
        /// <summary>
        /// Window loaded - check the service and load data
        /// </summary>
        private async void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            if (DataContext is not MainSettingsWindowViewModel viewModel) return;

            try
            {
                // Check if service is running
                var isRunning = await _serviceAvailabilityChecker.IsServiceRunningAsync(showMessage: true);

                if (!isRunning)
                {
                    Close();
                    return;
                }

                var wsusAdministrationToolsInstalled = await _serviceAvailabilityChecker.AreWsusAdministrationToolsInstalledAsync(showMessage: true);
                if (!wsusAdministrationToolsInstalled)
                {
                    viewModel.ForceReadOnlyForMissingWsusPrerequisite();
                }

                // Initialize navigation now that visual tree is loaded
                InitializeNavigation(viewModel);

                // Wire inline progress overlay to the content host grid
                viewModel.SetInlineProgressHost(SettingsContentHost);

                // Hydrate reusable controls
                if (SmtpSettingsContent != null)
                {
                    viewModel.InitializeSmtpSettings(SmtpSettingsContent);
                }

                if (WebhookListContent != null)
                {
                    viewModel.InitializeWebhookList(WebhookListContent);
                }

                // Defer preload to background so first tab renders immediately
                _ = Dispatcher.InvokeAsync(async () => await viewModel.PreloadTabDataAsync(),
                    System.Windows.Threading.DispatcherPriority.Background);
            }
            catch (Exception)
            {
                // Silent fail on window load
            }
        }

        private void InitializeNavigation(MainSettingsWindowViewModel viewModel)
        {
            _navigationService = new NavigationService(MainTabControl);
            _navigationService.TabNavigated += viewModel.TrackFeatureUsage;

            // Register main navigation tabs
            _navigationService
                .RegisterMainTab("General", GeneralTab)
                .RegisterMainTab("Wsus", WsusParentTab)
                .RegisterMainTab("ConfigMgr", ConfigMgrParentTab)
                .RegisterMainTab("IntuneApps", IntuneAppsParentTab)
                .RegisterMainTab("IntuneUpdates", IntuneUpdatesParentTab)
                .RegisterMainTab("Sync", SyncParentTab)
                .RegisterMainTab("Alerts", AlertsTab)
                .RegisterMainTab("Advanced", AdvancedTab)
                .RegisterMainTab("Cloud", CloudTab)
                .RegisterMainTab("About", AboutTab);

            // WSUS group sub-tabs
            _navigationService
                .RegisterContentSubTab("WsusOptions", WsusOptionsTab, WsusParentTab)
                .RegisterCommandSubItem(WsusCveTab, WsusParentTab,
                    () => viewModel.WsusUpdatesTabViewModel?.ImportCVEIds?.Execute(null))
                .RegisterContentSubTab("WsusScan", WsusScanTab, WsusParentTab)
                .RegisterCommandSubItem(WsusUpdateMgrTab, WsusParentTab,
                    () => viewModel.WsusOptionsViewModel?.RunWizardCommand?.Execute(null));

            // ConfigMgr group sub-tabs
            _navigationService
                .RegisterContentSubTab("ConfigMgrOptions", ConfigMgrOptionsTab, ConfigMgrParentTab)
                .RegisterContentSubTab("ConfigMgrScan", ConfigMgrScanTab, ConfigMgrParentTab)
                .RegisterCommandSubItem(ConfigMgrAppMgrTab, ConfigMgrParentTab,
                    () => viewModel.ConfigMgrAppsTabViewModel?.ConfigMgrAppManagerCommand?.Execute(null));

            // Intune Apps group sub-tabs
            _navigationService
                .RegisterContentSubTab("IntuneAppsOptions", IntuneAppsOptionsTab, IntuneAppsParentTab)
                .RegisterContentSubTab("IntuneAppsScan", IntuneAppsScanTab, IntuneAppsParentTab)
                .RegisterCommandSubItem(IntuneAppsAppMgrTab, IntuneAppsParentTab,
                    () => viewModel.IntuneAppsTabViewModel?.IntuneAppManagerCommand?.Execute(null));

            // Intune Updates group sub-tabs
            _navigationService
                .RegisterContentSubTab("IntuneUpdatesOptions", IntuneUpdatesOptionsTab, IntuneUpdatesParentTab)
                .RegisterContentSubTab("IntuneUpdatesScan", IntuneUpdatesScanTab, IntuneUpdatesParentTab)
                .RegisterCommandSubItem(IntuneUpdatesAppMgrTab, IntuneUpdatesParentTab,
                    () => viewModel.IntuneUpdatesTabViewModel?.IntuneUpdateManagerCommand?.Execute(null));

            // Tenant manager: register the "Intune Tenants" group only when it is enabled
            RegisterTenantManagerTabs(viewModel);

            // The handler is kept in a field so OnClosed can detach it. A toggle to disabled
            // registers nothing.
            _tenantManagerPropertyChangedHandler = (_, e) =>
            {
                if (e.PropertyName == nameof(MainSettingsWindowViewModel.TenantManagerEnabled))
                {
                    RegisterTenantManagerTabs(viewModel);
                }
            };
            viewModel.PropertyChanged += _tenantManagerPropertyChangedHandler;

            // About group sub-tabs
            _navigationService
                .RegisterContentSubTab("ServiceStatus", ServiceStatusTab, AboutTab)
                .RegisterCommandSubItem(FeedbackTab, AboutTab, () => viewModel.SuggestionFeedbackCommand?.Execute(null));

            // Alerts group sub-tabs
            _navigationService
                .RegisterContentSubTab("AlertsEmail", AlertsEmailTab, AlertsTab)
                .RegisterContentSubTab("AlertsWebhooks", AlertsWebhookTab, AlertsTab);

            // Sync group sub-tabs
            _navigationService
                .RegisterContentSubTab("SyncSchedule", SyncScheduleTab, SyncParentTab)
                .RegisterContentSubTab("SyncTimeline", SyncTimelineTab, SyncParentTab)
                .RegisterContentSubTab("SyncConfiguration", SyncConfigurationTab, SyncParentTab)
                .RegisterContentSubTab("SyncHistory", SyncHistoryTab, SyncParentTab);

            // Handle tab selection changes - swap content instead of reparenting
            MainTabControl.SelectionChanged += MainTabControl_SelectionChanged;

            // Load initial content
            if (MainTabControl.SelectedItem is TabItem initialTab)
            {
                // Page content is moved into ContentHost instead of being shown inside the rail's
                // TabItems, because the rail template has no content presenter.
                ContentHost.Content = initialTab.Content;
            }

            // Keyboard navigation: shortcuts and focus management for the NavRail.
            MainTabControl.PreviewKeyDown += MainTabControl_PreviewKeyDown;
            KeyDown += MainSettingsWindow_KeyDown;
            ContentHost.PreviewKeyDown += ContentHost_PreviewKeyDown;

            // A mouse-down outside the nav tabs drops any pending nav focus.
            PreviewMouseDown += (_, e) =>
            {
                if (FindNavTabItem(e.OriginalSource as DependencyObject) == null)
                {
                    _pendingNavFocus = null;
                }
            };

            // Selection follows keyboard focus on the nav tabs (handled events included).
            MainTabControl.AddHandler(UIElement.GotKeyboardFocusEvent,
                new KeyboardFocusChangedEventHandler(NavTabItem_GotKeyboardFocus), true);

            // A press on a group's expand/collapse button toggles the group without navigating;
            // any other press on the nav rail remembers the pressed tab for mouse-up.
            MainTabControl.PreviewMouseLeftButtonDown += (_, e) =>
            {
                _mouseDownWasCollapseButton = IsCollapseButtonClick(e.OriginalSource as DependencyObject);
                // A press on the expander must not be remembered as a nav tab, otherwise mouse-up
                // would focus that tab and selection-follows-focus would navigate to it.
                _mouseDownNavTab = _mouseDownWasCollapseButton
                    ? null
                    : FindNavTabItem(e.OriginalSource as DependencyObject);
                _logger?.LogDebug($"Nav mouse-down: capturedTab='{_mouseDownNavTab?.Name ?? "<none>"}', isCollapseButton={_mouseDownWasCollapseButton}");

                if (!_mouseDownWasCollapseButton) return;

                var tab = FindNavTabItem(e.OriginalSource as DependencyObject);
                // Only groups with sub-items have a collapse state. A press on the expander of any
                // other tab falls through as an ordinary press.
                if (tab == null || _navigationService?.HasSubItems(tab) != true) return;

                // Marking the press handled stops the TabItem from selecting itself, which would
                // undo the toggle.
                e.Handled = true;

                var selectedTab = MainTabControl.SelectedItem as TabItem;
                var currentlySelected = ReferenceEquals(selectedTab, tab) ||
                    ReferenceEquals(_navigationService.GetParentTab(selectedTab), tab);
                // When neither the group nor one of its children is selected, the press selects
                // the group expanded instead of toggling it.
                if (!currentlySelected)
                {
                    // Normal click — select and show default child
                    tab.Tag = true;
                    tab.IsSelected = true;
                    return;
                }

                // Toggle collapse state
                var isCollapsed = tab.Tag is bool t && !t;
                // While the flag is set, the focus moves and selection changes below do not
                // trigger selection-follows-focus or swap the content host. It is cleared at the
                // end of the handler.
                _suppressFocusSelection = true;
                if (isCollapsed)
                {
                    tab.Tag = true;
                    if (_collapsedChildSelection != null)
                    {
                        _collapsedChildSelection.IsSelected = true;
                        _collapsedChildSelection.Focus();
                        _collapsedChildSelection = null;
                    }
                }
                else
                {
                    // Collapsing: remember a selected child so it can be restored on expand.
                    if (selectedTab != null && !ReferenceEquals(selectedTab, tab)
                        && ReferenceEquals(_navigationService.GetParentTab(selectedTab), tab))
                    {
                        _collapsedChildSelection = selectedTab;
                    }
                    else
                    {
                        _collapsedChildSelection = null;
                    }

                    tab.Tag = false;
                    tab.Focus();
                }
                _suppressFocusSelection = false;
            };

            // On mouse-up, focus the pressed nav tab unless it is a command item (which opens a window).
            MainTabControl.PreviewMouseLeftButtonUp += (_, e) =>
            {
                // Both press fields are read and reset first, so a mouse-up whose press was not on
                // the rail cannot act on stale state.
                var downedTab = _mouseDownNavTab;
                var downWasCollapseButton = _mouseDownWasCollapseButton;
                _mouseDownNavTab = null;
                _mouseDownWasCollapseButton = false;

                if (downWasCollapseButton) return;

                // Command items open a window, so focusing them on mouse-up would fire them
                // through the focus path a second time.
                if (downedTab != null && _navigationService?.IsCommandSubItem(downedTab) != true)
                {
                    _logger?.LogDebug($"Nav mouse-up: focusing pressed tab '{downedTab.Name}'");
                    FocusNavItem(downedTab);
                }
            };

            // Group header tabs that only redirect to their default sub-tab must never
            // keep selection; selecting one navigates to the redirect target.
            _redirectingGroupDefaults = new Dictionary<TabItem, string>
            {
                [AlertsTab] = "AlertsEmail",
                [SyncParentTab] = "SyncSchedule"
            };
            // This second SelectionChanged handler is attached after
            // MainTabControl_SelectionChanged, so it runs after the header's own content swap and
            // then moves the selection to the default sub-tab.
            MainTabControl.SelectionChanged += (_, e) =>
            {
                // SelectionChanged bubbles up from TabControls nested inside the page content, so
                // only this control's own event is used.
                if (!ReferenceEquals(e.Source, MainTabControl)) return;
                if (MainTabControl.SelectedItem is TabItem tab
                    && _redirectingGroupDefaults.TryGetValue(tab, out var defaultTabName))
                {
                    _navigationService.NavigateToTab(defaultTabName);
                }
            };

            // Navigation requests are only honoured after this point. OnNavigationRequested
            // returns early while no navigation service exists.
            viewModel.EventAggregator.Subscribe<NavigateToSettingsTabEvent>(OnNavigationRequested);
        }

        /// <summary>
        /// Registers the "Intune Tenants" group, with the Intune engine tabs as its sub-tabs,
        /// when the tenant manager is enabled.
        /// </summary>
        private void RegisterTenantManagerTabs(MainSettingsWindowViewModel viewModel)
        {
            if (!viewModel.TenantManagerEnabled)
            {
                return;
            }

            // This runs again each time TenantManagerEnabled changes, so the same registrations
            // can be repeated.
            _navigationService
                .RegisterMainTab("IntuneTenants", IntuneTenantsParentTab)
                .RegisterContentSubTab("IntuneApps", IntuneAppsParentTab, IntuneTenantsParentTab)
                .RegisterContentSubTab("IntuneUpdates", IntuneUpdatesParentTab, IntuneTenantsParentTab);
        }

        // True when the last left-button press on the nav rail hit a group's expand/collapse button.
        private bool _mouseDownWasCollapseButton;
        // The nav tab under the last left-button press; it is focused again on mouse-up.
        private TabItem? _mouseDownNavTab;

        // The nav tab that should hold keyboard focus once layout settles.
        private TabItem? _pendingNavFocus;
        // Set while focus or group state is changed programmatically so the handlers ignore it.
        bool _suppressFocusSelection;

        // Group header tabs that only redirect to a default sub-tab (e.g. "Sync" -> "Sync Schedule").
        private Dictionary<TabItem, string> _redirectingGroupDefaults = null!;

        // The child that was selected before collapsing a group, so it can be restored on expand.
        private TabItem? _collapsedChildSelection;

        // Results of NavRailTraversal that are not item indexes.
        private const int NoMove = -2;
        private const int DiveInto = -1;

        private void NavTabItem_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            var tab = FindNavTabItem(e.NewFocus as DependencyObject);
            if (tab == null) return;
            if (!tab.IsEnabled || tab.Visibility != Visibility.Visible) return;
            // Command items are skipped so that tabbing onto them never runs their command by
            // selecting them.
            if (_navigationService?.IsCommandSubItem(tab) == true) return;

            // Programmatic focus moves while toggling a group must not change the selection.
            if (_suppressFocusSelection) return;

            if (!tab.IsSelected)
            {
                _logger?.LogDebug($"Selection-follows-focus selecting nav tab '{tab.Name}' (SelectedItem was '{(MainTabControl.SelectedItem as TabItem)?.Name ?? "<none>"}')");
                tab.IsSelected = true;
            }

            // The deferred reassert is armed once per newly focused tab; when focus returns to the
            // pending tab, no second dispatcher callback is queued.
            if (!ReferenceEquals(_pendingNavFocus, tab))
            {
                _pendingNavFocus = tab;
                ArmPendingNavFocusReassert(tab);
            }
        }

        /// <summary>
        /// Walks up from the focused element to the nav-rail TabItem it lives in, or null when
        /// focus is outside the rail. Stops at a TabItem of another TabControl so tabs nested
        /// inside page content never count as nav tabs.
        /// </summary>
        private TabItem? FindNavTabItem(DependencyObject? focused)
        {
            for (var node = focused; node != null; node = GetParentObject(node))
            {
                if (node is TabItem tab)
                {
                    // The first TabItem found decides the result. If it belongs to a nested
                    // TabControl, the search stops with null instead of climbing on to the rail.
                    return ItemsControl.ItemsControlFromItemContainer(tab) == MainTabControl ? tab : null;
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the content parent of content elements, the visual parent of visuals and the
        /// logical parent otherwise.
        /// </summary>
        private static DependencyObject? GetParentObject(DependencyObject child)
        {
            if (child is null) return null;
            // VisualTreeHelper.GetParent rejects ContentElements such as Run or Hyperlink, so they
            // get their parent through ContentOperations or the logical tree.
            if (child is ContentElement content)
            {
                var parent = ContentOperations.GetParent(content);
                if (parent is not null) return parent;
                return content is FrameworkContentElement fce ? fce.Parent : null;
            }
            return child is Visual || child is System.Windows.Media.Media3D.Visual3D
                ? VisualTreeHelper.GetParent(child) : LogicalTreeHelper.GetParent(child);
        }

        /// <summary>
        /// Walks up the visual tree from a press to its nav-rail TabItem and tells the expander
        /// apart from other TabItem chrome by its tooltip, which only the expander carries.
        /// </summary>
        private static bool IsCollapseButtonClick(DependencyObject? source)
        {
            for (var node = source; node != null; node = VisualTreeHelper.GetParent(node))
            {
                // The expander is recognised only by this exact tooltip text; changing the tooltip
                // in the template would turn expander presses into ordinary tab presses.
                if (node is ContentControl cc && cc.ToolTip as string == "Expand or collapse") return true;
                if (node is TabItem) return false;
            }
            return false;
        }

        private void MainTabControl_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Ignore SelectionChanged bubbled from descendant TabControls.
            // Only react to the main-nav TabControl's own event.
            if (!ReferenceEquals(e.Source, MainTabControl)) return;

            if (_suppressFocusSelection)
            {
                return;
            }

            if (MainTabControl.SelectedItem is TabItem selectedTab)
            {
                // Do not swap content host for command-only items
                if (_navigationService?.IsCommandSubItem(selectedTab) != true)
                {
                    ContentHost.Content = selectedTab.Content;
                }
                UpdateIntuneOptionsTenantContext(selectedTab);
                _navigationService?.HandleSelectionChanged(selectedTab);
            }
        }

        private void UpdateIntuneOptionsTenantContext(TabItem? selectedTab)
        {
            if (DataContext is not MainSettingsWindowViewModel viewModel)
            {
                return;
            }

            var multitenancyEnabled = IsIntuneMultitenancyEnabled(viewModel);

            if (ReferenceEquals(selectedTab, IntuneAppsOptionsTab))
            {
                viewModel.SetRequestedIntuneOptionsTenant(
                    multitenancyEnabled ? viewModel.IntuneAppsTabViewModel?.SelectedTenant?.Id : null,
                    forceLoad: !multitenancyEnabled);
                return;
            }

            if (ReferenceEquals(selectedTab, IntuneUpdatesOptionsTab))
            {
                viewModel.SetRequestedIntuneOptionsTenant(
                    multitenancyEnabled ? viewModel.IntuneUpdatesTabViewModel?.SelectedTenant?.Id : null,
                    forceLoad: !multitenancyEnabled);
                return;
            }

            // Leaving either Intune options page clears the requested tenant.
            viewModel.SetRequestedIntuneOptionsTenant(null, false);
        }

        private static bool IsIntuneMultitenancyEnabled(MainSettingsWindowViewModel viewModel)
        {
            return viewModel.IntuneAppsTabViewModel?.IsMSP == true ||
                   viewModel.IntuneUpdatesTabViewModel?.IsMSP == true;
        }

        private void MainTabControl_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Page-switch gestures (Ctrl+PageDown/PageUp) work anywhere inside the window,
            // including fields and DataGrids, so route them before the nav-shortcut gate below.
            if (NavRailTraversal.IsPageSwitchGesture(e.Key, Keyboard.Modifiers, out var pageSwitchBackward))
            {
                if (SwitchPageFromKeyboard(pageSwitchBackward))
                {
                    e.Handled = true;
                }

                return;
            }

            var tabPressed = e.Key == Key.Tab;
            var upPressed = e.Key == Key.Up;
            var downPressed = e.Key == Key.Return || e.Key == Key.Right;
            // Left steps backward by collapsing groups, and Enter or Right step forward or into
            // the page.
            var shiftTabPressed = e.Key == Key.Left;

            if (!tabPressed && !upPressed && !downPressed && !shiftTabPressed) return;

            var focusedTab = FindNavTabItem(Keyboard.FocusedElement as DependencyObject);
            if (focusedTab == null) return;

            // Left: Close (collapse) grouped item unless it is already collapsed
            if (shiftTabPressed && _navigationService?.HasSubItems(focusedTab) == true
                && !(focusedTab.Tag is bool isGroupExpanded && !isGroupExpanded))
            {
                _suppressFocusSelection = true;
                focusedTab.Tag = false;
                _suppressFocusSelection = false;
                e.Handled = true;
                return;
            }

            // Enter/Right: Open (expand) a collapsed group, otherwise enter the page content
            if (downPressed)
            {
                // Enter on a command item is left unhandled so the item's own handling can run it.
                if (_navigationService != null && _navigationService.IsCommandSubItem(focusedTab)) return;

                if (e.Key == Key.Right && _navigationService?.HasSubItems(focusedTab) == true
                    && focusedTab.Tag is bool isGroupOpen && !isGroupOpen)
                {
                    _suppressFocusSelection = true;
                    focusedTab.Tag = true;
                    _suppressFocusSelection = false;
                    e.Handled = true;
                    return;
                }

                if (DiveIntoContent()) e.Handled = true;
                return;
            }

            var items = GetNavigableItems();
            var index = items.IndexOf(focusedTab);
            if (index < 0) return;

            var backwardStep = NavRailTraversal.IsBackwardStep(e.Key, Keyboard.Modifiers);
            var destination = NavRailTraversal.Resolve(index, items.Count, backwardStep);

            // A backward step may land on a redirect-only group header, which never renders
            // content of its own; let the traversal step over it.
            if (backwardStep && destination >= 0)
            {
                // Stepping back from a child onto its redirect-only header would immediately
                // redirect forward again, so the traversal is told that the header was reached
                // from below.
                var dismissedFromBelow = _redirectingGroupDefaults != null && _redirectingGroupDefaults.ContainsKey(items[destination])
                    && ReferenceEquals(_navigationService?.GetParentTab(focusedTab), items[destination]);
                var steppedOff = NavRailTraversal.StepOverRedirectingHeader(destination, items.Count, dismissedFromBelow);
                if (steppedOff != destination)
                {
                    _logger?.LogDebug($"Backward nav step from '{focusedTab.Name}' stepping over redirecting group header '{items[destination].Name}' onto '{(steppedOff >= 0 ? items[steppedOff].Name : "<none>")}'");
                    destination = steppedOff;
                }
            }

            // NoMove and DiveInto are negative sentinels, so they must be checked before
            // items[destination] is indexed.
            if (destination == NoMove) return;

            if (destination == DiveInto)
            {
                if (DiveIntoContent()) e.Handled = true;
                return;
            }

            if (backwardStep)
            {
                FocusPreviousNavItem(items[destination]);
            }
            else
            {
                FocusNavItem(items[destination]);
            }
            e.Handled = true;
        }

        /// <summary>
        /// Window-level page-switch fallback (Ctrl+PageDown/PageUp from anywhere, including
        /// the top chrome). Bubbles from descendants that didn't consume the gesture.
        /// </summary>
        private void MainSettingsWindow_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Handled) return;

            if (!NavRailTraversal.IsPageSwitchGesture(e.Key, Keyboard.Modifiers, out var backward)) return;

            if (SwitchPageFromKeyboard(backward))
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Ctrl+PageDown/PageUp page switching: moves focus to the next or previous content page
        /// in the nav rail, skipping command items.
        /// </summary>
        private bool SwitchPageFromKeyboard(bool backward)
        {
            if (_navigationService == null || !MainTabControl.IsEnabled)
            {
                return false;
            }

            var items = GetNavigableItems();
            // Without a focused rail tab, page switching starts from the selected tab. With
            // neither, the index is -1.
            var focusedItem = FindNavTabItem(Keyboard.FocusedElement as DependencyObject)
                ?? MainTabControl.SelectedItem as TabItem;
            var currentIndex = focusedItem == null ? -1 : items.IndexOf(focusedItem);
            // The list is parallel to items: entry i is true when items[i] is a content page that
            // page switching may land on.
            var contentItems = items.Select(t => !_navigationService.IsCommandSubItem(t)).ToList();
            var destination = NavRailTraversal.ResolvePageStep(currentIndex, contentItems, backward);

            if (destination == NoMove)
            {
                _logger?.LogDebug($"Keyboard page switch ignored: current='{focusedItem?.Name ?? "<none>"}', index={currentIndex}, items={items.Count}");
                return false;
            }

            _logger?.LogDebug($"Keyboard page switch ({(backward ? "previous" : "next")}): '{focusedItem?.Name}' -> '{items[destination].Name}'");
            FocusNavItem(items[destination]);
            return true;
        }

        /// <summary>
        /// Backward step onto a parent tab: focus goes to the tab itself, and if that revealed
        /// its sub-items, focus continues to the last of them. If the group was already open,
        /// focus stays on the parent.
        /// </summary>
        private void FocusPreviousNavItem(TabItem previous)
        {
            // The group counts as revealed by this step only if none of its children were
            // navigable before the focus move.
            var expanded = (_navigationService?.HasSubItems(previous) ?? false)
                && !GetNavigableItems().Any(t => ReferenceEquals(_navigationService.GetParentTab(t), previous));
            FocusNavItem(previous);
            if (!expanded)
            {
                return;
            }

            var items = GetNavigableItems();
            var parentIndex = items.IndexOf(previous);
            if (parentIndex < 0)
            {
                return;
            }

            // Children are assumed to follow their parent directly in the rail, so the count stops
            // at the first tab with another parent.
            var childCount = items
                .Skip(parentIndex + 1)
                .TakeWhile(t => ReferenceEquals(_navigationService.GetParentTab(t), previous))
                .Count();

            var destination = NavRailTraversal.ResolveRevealedGroupTail(parentIndex, childCount, items.Count);
            if (destination == NoMove)
            {
                return;
            }

            _logger?.LogDebug($"Shift+Tab opened nav group '{previous.Name}' ({childCount} sub-item(s)); " +
                              $"continuing to its last one '{items[destination].Name}'");
            FocusNavItem(items[destination]);
        }

        /// <summary>
        /// Moves focus from the nav rail into the current page content.
        /// </summary>
        private bool DiveIntoContent()
        {
            _pendingNavFocus = null;
            // Clearing the pending nav focus first stops the deferred reassert from pulling focus
            // back out of the page.
            return ContentHost?.MoveFocus(new TraversalRequest(FocusNavigationDirection.First)) == true;
        }

        /// <summary>
        /// Leaving page content: outside text fields (which handle Backspace themselves),
        /// Back returns control to the nav rail.
        /// </summary>
        private void ContentHost_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key != Key.Back) return;
            // TextBoxBase and PasswordBox are excluded so Backspace still deletes text.
            if (Keyboard.FocusedElement is System.Windows.Controls.Primitives.TextBoxBase or System.Windows.Controls.PasswordBox) return;

            if (MainTabControl.SelectedItem is TabItem item)
            {
                FocusNavItem(item);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Puts keyboard focus on a nav tab and keeps it there once the visual tree settles.
        /// </summary>
        private void FocusNavItem(TabItem item)
        {
            _pendingNavFocus = item;
            item.Focus();
            ArmPendingNavFocusReassert(item);
        }

        /// <summary>
        /// Re-applies a pending nav focus once Background-priority work has run, but only when
        /// focus is not already on a nav tab and the tab is still enabled and visible.
        /// </summary>
        private void ArmPendingNavFocusReassert(TabItem item)
        {
            // Background priority runs after layout and input, so the tab regains focus if a page
            // load or template change took it away. A newer FocusNavItem call replaces the pending
            // tab and cancels this one.
            Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
            {
                if (!ReferenceEquals(_pendingNavFocus, item)) return;
                // Focus is not taken back when the user has moved it to another rail tab, or when
                // the tab has been hidden or disabled in the meantime.
                if (FindNavTabItem(Keyboard.FocusedElement as DependencyObject) == null
                    && item.IsEnabled && item.Visibility == Visibility.Visible)
                {
                    item.Focus();
                    Keyboard.Focus(item);
                }
            }));
        }

        private List<TabItem> GetNavigableItems()
        {
            // Hidden and disabled tabs (collapsed groups, unregistered tenant tabs) are left out,
            // so indexes here differ from MainTabControl item indexes.
            return MainTabControl.Items
                .OfType<TabItem>()
                .Where(t => t.IsEnabled && t.Visibility == Visibility.Visible)
                .ToList();
        }

        private void OnNavigationRequested(NavigateToSettingsTabEvent navigationEvent)
        {
            if (_navigationService == null)
            {
                return;
            }

            if (DataContext is MainSettingsWindowViewModel viewModel)
            {
                var isIntuneOptionsTarget =
                    navigationEvent.Target == NavigateToSettingsTabEvent.TargetTab.IntuneAppsEngineOptions ||
                    navigationEvent.Target == NavigateToSettingsTabEvent.TargetTab.IntuneUpdatesEngineOptions;

                // A forced load is requested only for a single-tenant engine options target that
                // carries no tenant id.
                var forceLoad = isIntuneOptionsTarget &&
                                navigationEvent.TenantId == null &&
                                !IsIntuneMultitenancyEnabled(viewModel);

                viewModel.SetRequestedIntuneOptionsTenant(navigationEvent.TenantId, forceLoad);
            }

            var handled = _navigationService.NavigateToTarget(navigationEvent.Target);
        }

        private void OnViewModelRequestClose(object sender, bool saveChanges)
        {
            Close();
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            _logger?.LogInformation($"[AB52741] MainSettingsWindow.OnClosing entered. DataContext={DataContext?.GetType().Name ?? "null"}");
            if (DataContext is MainSettingsWindowViewModel viewModel)
            {
                // Commit any in-progress cell or password edit before deciding whether the
                // view model has unsaved changes.
                var committed = PendingEditCommitter.CommitFocusedEdit(this);
                _logger?.LogInformation($"[AB52741] CommitFocusedEdit returned {committed}; vm.HasChanges is now {viewModel.HasChanges}");

                var confirmed = viewModel.ConfirmWindowClosing();
                _logger?.LogInformation($"[AB52741] ConfirmWindowClosing returned {confirmed}");
                // Setting Cancel and returning before base.OnClosing keeps the window open and
                // skips the cancellation of the auto-refresh work.
                if (!confirmed)
                {
                    e.Cancel = true;
                    return;
                }

                // Cancel any pending auto-refresh timer/task operations before the window closes
                try
                {
                    if (viewModel.CancellationTokenSource != null &&
                        !viewModel.CancellationTokenSource.IsCancellationRequested)
                    {
                        viewModel.CancellationTokenSource.Cancel();
                        // The short block on the UI thread gives work observing the token a chance
                        // to stop before Dispose runs in OnClosed. Any continuation that needs the
                        // UI thread cannot run during this wait.
                        System.Threading.Thread.Sleep(100); // Brief wait for async operations to respond
                    }
                }
                catch (Exception)
                {
                    // OnClosing triggered, do nothing
                }
            }
            base.OnClosing(e);
        }

        protected override void OnClosed(EventArgs e)
        {
            try
            {
                // The other SelectionChanged and focus handlers are lambdas and stay attached.
                // They go away with the window itself.
                MainTabControl.SelectionChanged -= MainTabControl_SelectionChanged;

                // Remove WndProc hook
                var hWnd = new WindowInteropHelper(this).Handle;
                var source = HwndSource.FromHwnd(hWnd);
                source?.RemoveHook(WndProc);

                if (DataContext is MainSettingsWindowViewModel viewModel)
                {
                    viewModel.RequestClose -= OnViewModelRequestClose;
                    if (_tenantManagerPropertyChangedHandler != null)
                    {
                        viewModel.PropertyChanged -= _tenantManagerPropertyChangedHandler;
                    }
                    // The view model is disposed only after its handlers are detached, so no late
                    // event reaches this closed window.
                    viewModel.Dispose();
                }
            }
            catch (Exception)
            {
                // OnClosed triggered, do nothing
            }
            base.OnClosed(e);
        }

        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);

            // Add maximize/minimize to style so SC_MINIMIZE / SC_MAXIMIZE still fire for the tray menu
            var hWnd = new WindowInteropHelper(this).Handle;
            // WindowStyle="None" leaves the native window without the minimize and maximize boxes,
            // and without them Windows ignores SC_MINIMIZE and SC_MAXIMIZE. Adding the two bits
            // back keeps the tray menu's commands working.
            var style = GetWindowLong(hWnd, GWL_STYLE);
            style |= WS_MAXIMIZEBOX | WS_MINIMIZEBOX;
            SetWindowLong(hWnd, GWL_STYLE, style);

            var source = HwndSource.FromHwnd(hWnd);
            // The hook is added only after the handle exists; OnClosed removes it again.
            source?.AddHook(WndProc);
        }

        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (msg == WM_SYSCOMMAND)
            {
                // WM_SYSCOMMAND packs extra state in the low four bits of wParam, so they are
                // masked off before matching; e.g. 0xF032 (maximize from a title-bar double-click)
                // becomes 0xF030 = SC_MAXIMIZE.
                var cmd = wParam.ToInt32() & 0xFFF0;
                switch (cmd)
                {
                    case SC_MINIMIZE:
                        WindowState = WindowState.Minimized;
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
            // Messages that are not handled above leave handled false, so the default window
            // procedure still processes them.
            return IntPtr.Zero;
        }

        private void TitleBar_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Double-click to maximize/restore
            if (e.ClickCount == 2)
            {
                ToggleMaximize();
            }
            else
            {
                // Drag to move window
                DragMove();
            }
        }

        private void MinimizeButton_Click(object sender, RoutedEventArgs e)
        {
            WindowState = WindowState.Minimized;
            ClearWindowControlButtonFocus(sender);
        }

        private void MaximizeButton_Click(object sender, RoutedEventArgs e)
        {
            ToggleMaximize();

            ClearWindowControlButtonFocus(sender);
        }

        /// <summary>
        /// After a mouse click, moves keyboard focus off the title-bar button back to the window.
        /// </summary>
        private void ClearWindowControlButtonFocus(object sender)
        {
            // Keyboard activation keeps focus on the button, and only mouse clicks move it away.
            if (InputManager.Current.MostRecentInputDevice is not MouseDevice) return;

            if (sender is UIElement button)
            {
                FocusManager.SetFocusedElement(this, this);

                // Focus is cleared at Input priority, after the click has finished being
                // processed, so the button does not take focus back.
                button.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, new Action(() =>
                {
                    Keyboard.ClearFocus();
                    Focus();
                }));
            }
        }

        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Closes the Logs menu after one of its items is clicked.
        /// </summary>
        private void LogsMenuItem_Click(object sender, RoutedEventArgs e)
        {
            if (LogsMenuButton != null)
            {
                LogsMenuButton.IsChecked = false;
            }
        }

        /// <summary>
        /// Moves keyboard focus into the Logs dropdown (or back to its toggle on close) so it
        /// matches the Theme dropdown's keyboard behavior.
        /// </summary>
        private void LogsMenuPopup_Opened(object sender, EventArgs e)
        {
            // The focus move waits until the popup's content has been laid out and can take focus.
            Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, new Action(() =>
            {
                var firstButton = FindFirstFocusableLogsMenuItem();
                if (firstButton != null)
                {
                    Keyboard.Focus(firstButton);
                }
            }));
        }

        private void LogsMenuPopup_Closed(object sender, EventArgs e)
        {
            // Preserve any focus the click-route handlers already moved elsewhere; only fall back
            // to the toggle button when focus is still on the (now gone) dropdown.
            var focused = Keyboard.FocusedElement;
            // When the popup closes, focus falls back to the window or to nothing. Only in that
            // case does it return to the toggle.
            if (focused == null || ReferenceEquals(focused, this))
            {
                LogsMenuButton?.Focus();
            }
        }

        /// <summary>
        /// Escape dismisses the dropdown without changing the action, like the Theme dropdown.
        /// Tunneling so the log click-handlers never see the Escape press.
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
            return LogsMenuPopup?.Child == null
                ? null
                : FindFocusableButtons(LogsMenuPopup.Child).FirstOrDefault();
        }

        private static IEnumerable<Button> FindFocusableButtons(DependencyObject root)
        {
            if (root is Button { IsVisible: true, IsEnabled: true, Focusable: true } button)
            {
                yield return button;
            }

            var childCount = VisualTreeHelper.GetChildrenCount(root);
            for (var i = 0; i < childCount; i++)
            {
                foreach (var descendant in FindFocusableButtons(VisualTreeHelper.GetChild(root, i)))
                {
                    yield return descendant;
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

        private void ThemeMenuPopup_Opened(object sender, EventArgs e)
        {
            var firstRadio = FindFocusableRadioButtons(ThemeMenuPopup?.Child).FirstOrDefault();
            firstRadio?.Focus();
        }

        private static IEnumerable<RadioButton> FindFocusableRadioButtons(DependencyObject? root)
        {
            if (root is RadioButton { IsVisible: true, IsEnabled: true, Focusable: true } radio)
            {
                yield return radio;
            }

            // This guard comes after the type check because the popup child may be null;
            // GetChildrenCount does not accept null.
            if (root == null)
            {
                yield break;
            }

            var childCount = VisualTreeHelper.GetChildrenCount(root);
            for (var i = 0; i < childCount; i++)
            {
                foreach (var descendant in FindFocusableRadioButtons(VisualTreeHelper.GetChild(root, i)))
                {
                    yield return descendant;
                }
            }
        }

        private void ToggleMaximize()
        {
            WindowState = WindowState == WindowState.Maximized ? WindowState.Normal : WindowState.Maximized;
        }

        private void UpdateMaximizeButtonContent()
        {
            if (MaximizeButton != null)
            {
                MaximizeButtonIcon.Text = WindowState == WindowState.Maximized
                    ? "\uE923" // Restore icon
                    : "\uE922"; // Maximize icon

                MaximizeButton.ToolTip = WindowState == WindowState.Maximized ? "Restore Down" : "Maximize";
            }
        }

        /// <summary>
        /// When the Apply button is disabled while it holds keyboard focus (and the mouse is not
        /// over it), move focus to Cancel so nothing is left on a disabled element.
        /// </summary>
        private void ApplyButton_IsEnabledChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Focus is moved only when the button holds keyboard focus and the pointer is not over
            // it, which leaves mouse interaction alone.
            if (e.NewValue is bool enabled && !enabled
                && sender is Button { IsFocused: true, IsMouseOver: false })
            {
                CancelButton?.Focus();
            }
        }
    }
}
