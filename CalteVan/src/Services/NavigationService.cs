using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using AlroRex.Events;

namespace CalteVan.Services
{
    /// <summary>
    /// Service for managing tab navigation with support for main tabs and sub-tabs.
    /// Also handles command-type sub-items that trigger actions without content (Help, System Prep Tool, No Updates Storage).
    /// </summary>
    public class NavigationService
    {
        #region Fields

        /// <summary>
        /// These maps are not thread-safe. The service expects all registration and navigation to
        /// happen on the UI thread.
        /// </summary>
        private readonly TabControl _tabControl;
        private readonly Dictionary<string, TabItem> _tabRegistry;
        private readonly Dictionary<TabItem, string> _tabToKey;
        /// <summary>
        /// Holds both content sub-tabs and command sub-items, so any key here counts as "not a main
        /// tab".
        /// </summary>
        private readonly Dictionary<TabItem, TabItem> _subItemToParent; // sub-tab → parent main tab
        private readonly Dictionary<TabItem, Action> _commandHandlers; // command sub-item → action
        private readonly HashSet<TabItem> _commandSubItems; // sub-items that are commands, not tabs

        private TabItem? _lastMainTab;
        /// <summary>
        /// Re-entrancy guard for programmatic selection changes. It is always reset in a finally
        /// block.
        /// </summary>
        private bool _isNavigating;

        // Maps a parent main tab to its first registered content sub-tab.
        private readonly Dictionary<TabItem, TabItem> _parentToFirstContentSubTab;
        #endregion Fields

        #region Public Properties

        /// <summary>
        /// Gets whether a programmatic navigation is currently in progress.
        /// Use this to avoid re-entrancy like SaveCurrentTenantSettings during sub-tab selection changes.
        /// </summary>
        public bool IsNavigatingProgrammatically => _isNavigating;

        #endregion Public Properties

        /// <summary>
        /// Occurs when a tab navigation occurs. Provides the target tab key.
        /// </summary>
        public event Action<string>? TabNavigated;

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the NavigationService class.
        /// </summary>
        /// <param name="tabControl">The tab control to manage navigation for.</param>
        public NavigationService(TabControl tabControl)
        {
            _tabControl = tabControl ?? throw new ArgumentNullException(nameof(tabControl));
            _tabRegistry = new Dictionary<string, TabItem>();
            _tabToKey = new Dictionary<TabItem, string>();
            _subItemToParent = new Dictionary<TabItem, TabItem>();
            _commandHandlers = new Dictionary<TabItem, Action>();
            _commandSubItems = new HashSet<TabItem>();
            _parentToFirstContentSubTab = new Dictionary<TabItem, TabItem>();
        }

        #endregion Constructor

        #region Registration Methods

        /// <summary>
        /// Registers a main tab for navigation.
        /// </summary>
        /// <param name="key">Unique key to identify this tab.</param>
        /// <param name="tabItem">The TabItem to register.</param>
        /// <returns>This NavigationService instance for fluent method chaining.</returns>
        public NavigationService RegisterMainTab(string key, TabItem tabItem)
        {
            if (string.IsNullOrEmpty(key))
                throw new ArgumentException("Tab key cannot be null or empty", nameof(key));
            if (tabItem == null)
                throw new ArgumentNullException(nameof(tabItem));

            // Registering the same key again overwrites the earlier tab. The old tab's reverse
            // entry in _tabToKey stays.
            _tabRegistry[key] = tabItem;
            _tabToKey[tabItem] = key;
            return this;
        }

        /// <summary>
        /// Registers a sub-tab (TabItem inside a sub-TabControl) for navigation.
        /// </summary>
        /// <param name="key">Unique key for this sub-tab.</param>
        /// <param name="subTab">The sub-TabItem to register.</param>
        /// <param name="parentTab">The parent main TabItem that owns this sub-tab.</param>
        /// <returns>This NavigationService instance for fluent method chaining.</returns>
        public NavigationService RegisterContentSubTab(string key, TabItem subTab, TabItem parentTab)
        {
            if (string.IsNullOrEmpty(key))
                throw new ArgumentException("Tab key cannot be null or empty", nameof(key));
            if (subTab == null)
                throw new ArgumentNullException(nameof(subTab));
            if (parentTab == null)
                throw new ArgumentNullException(nameof(parentTab));

            // Content sub-tabs share the key namespace with main tabs, so a sub-tab key can
            // replace a main tab key.
            _tabRegistry[key] = subTab;
            _tabToKey[subTab] = key;
            _subItemToParent[subTab] = parentTab;

            // First registered content sub-tab wins
            if (!_parentToFirstContentSubTab.ContainsKey(parentTab))
            {
                // The parent's first sub-tab is fixed on first registration and is never replaced
                // by later ones.
                _parentToFirstContentSubTab[parentTab] = subTab;
            }

            return this;
        }

        /// <summary>
        /// Registers a command sub-item that triggers an action instead of selecting content.
        /// Use for Help ..., System Prep Tool ..., No Updates Storage ... style sub-items.
        /// </summary>
        /// <param name="subItem">The sub-TabItem that acts as a command trigger.</param>
        /// <param name="parentTab">The parent main TabItem.</param>
        /// <param name="commandHandler">Action to execute when the sub-item is activated.</param>
        /// <returns>This NavigationService instance for fluent method chaining.</returns>
        public NavigationService RegisterCommandSubItem(TabItem subItem, TabItem parentTab, Action commandHandler)
        {
            if (subItem == null)
                throw new ArgumentNullException(nameof(subItem));
            if (parentTab == null)
                throw new ArgumentNullException(nameof(parentTab));
            if (commandHandler == null)
                throw new ArgumentNullException(nameof(commandHandler));

            // Command sub-items get no key, so they cannot be reached through
            // NavigateToTab(string). They are found only by TabItem.
            _subItemToParent[subItem] = parentTab;
            _commandHandlers[subItem] = commandHandler;
            _commandSubItems.Add(subItem);

            // Wire up click/enter events to fire the command
            subItem.PreviewMouseLeftButtonDown += CommandSubItem_PreviewMouseLeftButtonDown;
            // Registering the same sub-item twice attaches the handlers twice, so the command
            // fires twice per click or key press.
            subItem.PreviewKeyDown += CommandSubItem_PreviewKeyDown;

            return this;
        }

        #endregion Registration Methods

        #region Navigation Methods

        /// <summary>
        /// Navigates to a tab by its key.
        /// Handles sub-tabs, command sub-items, and re-entrancy protection automatically.
        /// </summary>
        /// <param name="tabKey">The key of the tab to navigate to.</param>
        /// <returns>True if navigation succeeded; otherwise false.</returns>
        public bool NavigateToTab(string tabKey)
        {
            if (string.IsNullOrEmpty(tabKey))
                return false;

            if (!_tabRegistry.TryGetValue(tabKey, out var tabItem))
                return false;

            return NavigateToTab(tabItem);
        }

        /// <summary>
        /// Navigates to a specific TabItem.
        /// If the tab is a command sub-item, fires its command handler instead.
        /// </summary>
        /// <param name="targetTab">The TabItem to navigate to.</param>
        /// <returns>True if navigation succeeded; otherwise false.</returns>
        public bool NavigateToTab(TabItem targetTab)
        {
            if (targetTab == null)
                return false;

            // Prevent re-entrancy
            if (_isNavigating)
                return false;

            try
            {
                _isNavigating = true;

                // Command sub-items fire their handler instead of getting selected
                if (_commandSubItems.Contains(targetTab))
                {
                    // A command sub-item reports success even when no handler is found.
                    if (_commandHandlers.TryGetValue(targetTab, out var handler) && handler != null)
                    {
                        handler();
                    }
                    return true;
                }

                // If this is a content sub-tab whose parent is flagged as not initialized, mark it initialized
                if (_subItemToParent.TryGetValue(targetTab, out var parentTab))
                {
                    // Tag is treated as an "initialized" flag only when it holds a bool. Any other
                    // Tag value is left alone.
                    if (parentTab.Tag is bool isInitialized && !isInitialized)
                    {
                        parentTab.Tag = true;
                    }
                }

                // Selection happens while _isNavigating is true, so HandleSelectionChanged skips
                // this change and TabNavigated does not fire for programmatic navigation.
                if (parentTab != null && !_tabControl.Items.Contains(targetTab))
                {
                    _tabControl.SelectedItem = parentTab;
                    targetTab.IsSelected = true;
                }
                else
                {
                    _tabControl.SelectedItem = targetTab;
                }

                // Track the last main tab (not a sub-item)
                if (!_subItemToParent.ContainsKey(targetTab))
                {
                    _lastMainTab = targetTab;
                }

                return true;
            }
            catch (Exception)
            {
                // Swallow to avoid crashing the UI
                return false;
            }
            finally
            {
                // Reset even after an exception, so a failed navigation cannot block all later
                // ones.
                _isNavigating = false;
            }
        }

        /// <summary>
        /// Navigates to a target tab using the settings tab target enum.
        /// </summary>
        /// <param name="target">The target tab identifier.</param>
        /// <returns>True if navigation succeeded; otherwise false.</returns>
        public bool NavigateToTarget(NavigateToSettingsTabEvent.TargetTab target)
        {
            // Unmapped targets give null, and NavigateToTab then returns false.
            var key = MapTargetToKey(target);
            return NavigateToTab(key);
        }

        /// <summary>
        /// Navigates back to the last main tab that was active.
        /// </summary>
        /// <returns>True if navigation succeeded; otherwise false.</returns>
        public bool NavigateToLastMainTab()
        {
            if (_lastMainTab == null)
                return false;

            return NavigateToTab(_lastMainTab);
        }

        #endregion Navigation Methods

        #region Event Handlers

        /// <summary>
        /// Handles the TabControl's SelectionChanged event.
        /// Updates internal tracking and fires TabNavigated when user browses tabs.
        /// </summary>
        /// <param name="newSelection">The newly selected TabItem.</param>
        public void HandleSelectionChanged(TabItem? newSelection)
        {
            // Don't process during programmatic navigation
            if (_isNavigating)
                return;

            // Only user-driven changes reach here, so TabNavigated fires for browsing and not for
            // NavigateToTab.
            if (newSelection == null)
                return;

            // Track last main tab (not a sub-item)
            if (!_subItemToParent.ContainsKey(newSelection))
            {
                _lastMainTab = newSelection;
            }

            // Fire TabNavigated event so the host can perform side-effects.
            if (_tabToKey.TryGetValue(newSelection, out var key))
            {
                // Tabs without a key, such as command sub-items, update tracking but raise no
                // event.
                TabNavigated?.Invoke(key);
            }
        }

        /// <summary>
        /// Intercepts mouse clicks on command sub-items and fires their command.
        /// </summary>
        private void CommandSubItem_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (sender is not TabItem subItem)
                return;

            // Marked handled so the default TabItem click handling does not also run. The sub-item
            // is still selected below, but this selection is kept from counting as user
            // navigation.
            e.Handled = true; // Suppress default mouse handling

            // Select the sub-item without triggering navigation handling
            _isNavigating = true;
            try
            {
                _tabControl.SelectedItem = subItem;
            }
            finally
            {
                _isNavigating = false;
            }

            // Capture windows before the command fires
            var windowsBefore = new HashSet<Window>(Application.Current?.Windows.OfType<Window>() ?? Enumerable.Empty<Window>());

            if (_commandHandlers.TryGetValue(subItem, out var handler) && handler != null)
            {
                handler();
            }

            // Bring any newly-opened window to the front and return focus to the sub-item
            var ownerWindow = Window.GetWindow(subItem);
            if (ownerWindow == null)
                return;

            // Runs at Background priority so a window opened by the handler has been created and
            // added to Application.Windows first.
            subItem.Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() =>
            {
                // Only the first new window found is activated. Windows closed in the meantime are
                // not considered.
                var newWindow = Application.Current?.Windows.OfType<Window>().FirstOrDefault(w => !windowsBefore.Contains(w));
                if (newWindow != null)
                {
                    newWindow.Activate();

                    // Defer focus return until after the user closes the newly-opened window.
                    // Otherwise we'd yank focus back to the owner while its child dialog is still open.
                    EventHandler? activatedHandler = null;
                    // Removes itself on the first activation, so focus returns to the sub-item
                    // only once.
                    activatedHandler = (s, args) =>
                    {
                        ownerWindow.Activated -= activatedHandler;
                        if (subItem.IsEnabled && subItem.Visibility == Visibility.Visible)
                        {
                            subItem.Focus();
                        }
                    };
                    ownerWindow.Activated += activatedHandler;
                }
                else if (subItem.IsEnabled && subItem.Visibility == Visibility.Visible)
                {
                    subItem.Focus();
                }
            }));
        }

        /// <summary>
        /// Intercepts Enter/Space key on command sub-items to prevent tab selection.
        /// </summary>
        private void CommandSubItem_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (sender is not TabItem subItem)
                return;

            // Only Enter and Space fire the command. Other keys, including arrow-key navigation,
            // keep their default handling.
            if (e.Key != Key.Return && e.Key != Key.Space)
                return;

            // Unlike the click path, the sub-item is not selected here.
            e.Handled = true; // Prevent tab from becoming selected

            var windowsBefore = new HashSet<Window>(Application.Current?.Windows.OfType<Window>() ?? Enumerable.Empty<Window>());

            if (_commandHandlers.TryGetValue(subItem, out var handler) && handler != null)
            {
                handler();
            }

            var ownerWindow = Window.GetWindow(subItem);
            if (ownerWindow == null)
                return;

            subItem.Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() =>
            {
                var newWindow = Application.Current?.Windows.OfType<Window>().FirstOrDefault(w => !windowsBefore.Contains(w));
                if (newWindow != null)
                {
                    newWindow.Activate();

                    // Defer focus return until the newly-opened window closes (see click handler above).
                    EventHandler? activatedHandler = null;
                    activatedHandler = (s, args) =>
                    {
                        ownerWindow.Activated -= activatedHandler;
                        if (subItem.IsEnabled && subItem.Visibility == Visibility.Visible)
                        {
                            subItem.Focus();
                        }
                    };
                    ownerWindow.Activated += activatedHandler;
                }
                else if (subItem.IsEnabled && subItem.Visibility == Visibility.Visible)
                {
                    subItem.Focus();
                }
            }));
        }

        #endregion Event Handlers

        #region Helper Methods

        /// <summary>
        /// The returned strings must match the keys passed to RegisterMainTab and
        /// RegisterContentSubTab. WSUS targets map to "Wsus" in mixed case.
        /// </summary>
        private static string? MapTargetToKey(NavigateToSettingsTabEvent.TargetTab target)
        {
            return target switch
            {
                NavigateToSettingsTabEvent.TargetTab.General => "General",
                NavigateToSettingsTabEvent.TargetTab.Cloud => "Cloud",
                NavigateToSettingsTabEvent.TargetTab.ConfigMgr => "ConfigMgr",
                NavigateToSettingsTabEvent.TargetTab.ConfigMgrOptions => "ConfigMgrOptions",
                NavigateToSettingsTabEvent.TargetTab.Wsus => "Wsus",
                NavigateToSettingsTabEvent.TargetTab.WsusOptions => "WsusOptions",
                NavigateToSettingsTabEvent.TargetTab.IntuneApps => "IntuneApps",
                NavigateToSettingsTabEvent.TargetTab.IntuneAppsOptions => "IntuneAppsOptions",
                NavigateToSettingsTabEvent.TargetTab.IntuneUpdates => "IntuneUpdates",
                NavigateToSettingsTabEvent.TargetTab.IntuneUpdatesOptions => "IntuneUpdatesOptions",
                NavigateToSettingsTabEvent.TargetTab.Advanced => "Advanced",
                NavigateToSettingsTabEvent.TargetTab.About => "About",
                NavigateToSettingsTabEvent.TargetTab.SyncTimeline => "SyncTimeline",
                _ => null
            };
        }

        #endregion Helper Methods

        #region Query Methods

        /// <summary>
        /// Gets the parent main TabItem for a given sub-item, or null if it's a main tab.
        /// </summary>
        /// <param name="subItem">The sub-item to query.</param>
        /// <returns>The parent TabItem, or null.</returns>
        public TabItem? GetParentTab(TabItem? subItem)
        {
            if (subItem == null)
                return null;

            _subItemToParent.TryGetValue(subItem, out var parent);
            return parent;
        }

        /// <summary>
        /// Checks whether a TabItem is a registered command sub-item.
        /// </summary>
        /// <param name="tab">The TabItem to check.</param>
        /// <returns>True if this TabItem is a command sub-item; otherwise false.</returns>
        public bool IsCommandSubItem(TabItem? tab)
        {
            return tab != null && _commandSubItems.Contains(tab);
        }

        /// <summary>
        /// Gets all registered tab keys.
        /// </summary>
        /// <returns>An enumerable of all registered tab keys.</returns>
        public IEnumerable<string> GetRegisteredTabKeys()
        {
            // Returns a copy, so callers can register tabs while iterating over it.
            return _tabRegistry.Keys.ToList();
        }

        /// <summary>
        /// Checks if a TabItem has registered sub-items.
        /// </summary>
        /// <param name="tab">The TabItem to check.</param>
        /// <returns>True if the tab has registered sub-items; otherwise false.</returns>
        public bool HasSubItems(TabItem? tab)
        {
            // True for command sub-items as well as content sub-tabs. This is a linear scan over
            // all sub-items.
            return tab != null && _subItemToParent.ContainsValue(tab);
        }

        #endregion Query Methods
    }
}
