/*
 * Code-behind for a product tree user control: a host supplies a context-menu callback, menu
 * items, commands, source flags and a filter-pane view model through dependency properties, and
 * the control subscribes to the bound ProductTreeBindingViewModelBase whenever DataContext
 * changes. Around view-model container refreshes it records the selected row's focus path in
 * OnContainersRefreshing and restores that selection without scrolling in OnContainersRefreshed,
 * so those two events work as a pair. Right-click, keyboard context-menu, Enter and double-click
 * handlers each resolve a TreeViewItem and pass it, with EffectivePackageSource, to
 * BuildContextMenuCallback or ProductContextMenuInvoker. The remaining handlers run the
 * expired-item popup on a short close timer and handle expand/collapse, filter pane width, focus
 * recovery and type-to-search keystrokes.
 */
using static PelbeFen.Enums;
using CalteVan.Behaviors;
using CalteVan.Controls;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings.Tabs;
using CalteVan.Wrapper;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;

namespace CalteVan.View.Controls
{
    /// <summary>
    /// Interaction logic for BoundProductTreeViewControl.xaml
    /// </summary>
    public partial class BoundProductTreeViewControl : UserControl
    {
        #region Dependency Properties
        /// <summary>
        /// Host callback run when the tree's context menu opens, with the clicked node's data
        /// context, whether that node is selected, and the effective package source. It defaults to
        /// null, and then opening the menu invokes nothing.
        /// </summary>
        public static readonly DependencyProperty BuildContextMenuCallbackProperty =
        DependencyProperty.Register(
            nameof(BuildContextMenuCallback),
            typeof(Action<object, bool, PackageSource>),
            typeof(BoundProductTreeViewControl),
            new PropertyMetadata());

        public Action<object, bool, PackageSource> BuildContextMenuCallback
        {
            get => (Action<object, bool, PackageSource>)GetValue(BuildContextMenuCallbackProperty);
            set => SetValue(BuildContextMenuCallbackProperty, value);
        }

        /// <summary>
        /// Read together with IsWinGetProducts to produce EffectivePackageSource, which reaches
        /// both the context-menu callback and the package-info invoker.
        /// </summary>
        public static readonly DependencyProperty IsCustomProductsProperty =
            DependencyProperty.Register(
                nameof(IsCustomProducts),
                typeof(bool),
                typeof(BoundProductTreeViewControl),
                new PropertyMetadata(false));

        public bool IsCustomProducts
        {
            get => (bool)GetValue(IsCustomProductsProperty);
            set => SetValue(IsCustomProductsProperty, value);
        }

        public static readonly DependencyProperty IsWinGetProductsProperty =
            DependencyProperty.Register(
                nameof(IsWinGetProducts),
                typeof(bool),
                typeof(BoundProductTreeViewControl),
                new PropertyMetadata(false));

        public bool IsWinGetProducts
        {
            get => (bool)GetValue(IsWinGetProductsProperty);
            set => SetValue(IsWinGetProductsProperty, value);
        }

        /// <summary>
        /// WinGet takes precedence when both flags are set. With neither flag set the source is
        /// VELVEREN.
        /// </summary>
        private PackageSource EffectivePackageSource => IsWinGetProducts
            ? PackageSource.WinGet
            : IsCustomProducts ? PackageSource.Customer : PackageSource.VELVEREN;

        /// <summary>
        /// Registered with a literal name rather than nameof, so the string must keep matching the
        /// CLR property name for XAML to resolve it.
        /// </summary>
        public static readonly DependencyProperty AdvancedFilterPaneViewModelProperty =
            DependencyProperty.Register(
                "AdvancedFilterPaneViewModel",
                typeof(object),
                typeof(BoundProductTreeViewControl),
                new PropertyMetadata(null, OnAdvancedFilterPaneViewModelChanged));

        public object AdvancedFilterPaneViewModel
        {
            get => GetValue(AdvancedFilterPaneViewModelProperty);
            set => SetValue(AdvancedFilterPaneViewModelProperty, value);
        }

        /// <summary>
        /// Only non-null values are forwarded, so setting the property back to null leaves the pane
        /// bound to its previous view model.
        /// </summary>
        private static void OnAdvancedFilterPaneViewModelChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is BoundProductTreeViewControl control && e.NewValue != null)
            {
                control.AdvancedFilterPane.DataContext = e.NewValue;
            }
        }



        public static readonly DependencyProperty ContextMenuItemsProperty =
        DependencyProperty.Register(
            nameof(ContextMenuItems),
            typeof(IEnumerable),
            typeof(BoundProductTreeViewControl),
            new PropertyMetadata(null, OnContextMenuItemsChanged));

        public IEnumerable ContextMenuItems
        {
            get => (IEnumerable)GetValue(ContextMenuItemsProperty);
            set => SetValue(ContextMenuItemsProperty, value);
        }

        /// <summary>
        /// Unlike the filter-pane callback, a null value is passed through and clears the context
        /// menu's ItemsSource.
        /// </summary>
        private static void OnContextMenuItemsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is BoundProductTreeViewControl control)
            {
                control.TreeViewContextMenu.ItemsSource = e.NewValue as IEnumerable;
            }
        }

        public static readonly DependencyProperty RefreshCommandProperty =
        DependencyProperty.Register(
            nameof(RefreshCommand),
            typeof(ICommand),
            typeof(BoundProductTreeViewControl));

        public ICommand RefreshCommand
        {
            get => (ICommand)GetValue(RefreshCommandProperty);
            set => SetValue(RefreshCommandProperty, value);
        }

        public static readonly DependencyProperty CopyProductsCommandProperty =
        DependencyProperty.Register(
            nameof(CopyProductsCommand),
            typeof(ICommand),
            typeof(BoundProductTreeViewControl));

        public ICommand CopyProductsCommand
        {
            get => (ICommand)GetValue(CopyProductsCommandProperty);
            set => SetValue(CopyProductsCommandProperty, value);
        }
        #endregion

        #region Accessibility Commands
        /// <summary>Command to focus the search textbox.</summary>
        public ICommand FocusSearchCommand { get; private set; }

        /// <summary>Command to toggle the filter pane.</summary>
        public ICommand ToggleFilterPaneCommand { get; private set; }
        #endregion

        /// <summary>
        /// InitializeComponent runs first so named elements such as ProductTreeView exist before
        /// any handler can touch them; the commands are built here because their setters are
        /// private.
        /// </summary>
        public BoundProductTreeViewControl()
        {
            InitializeComponent();

            DataContextChanged += OnDataContextChanged;

            Loaded += OnLoaded;
            IsVisibleChanged += OnIsVisibleChanged;

            FocusSearchCommand = new DelegateCommand(OnFocusSearch);
            ToggleFilterPaneCommand = new DelegateCommand(OnToggleFilterPane);
        }

        /// <summary>
        /// Exposes the control to UI automation through PaneAutomationPeer instead of the default
        /// UserControl peer.
        /// </summary>
        protected override AutomationPeer OnCreateAutomationPeer()
        {
            return new PaneAutomationPeer(this);
        }

        /// <summary>
        /// Focus is deferred to Input priority so it runs after pending layout and input;
        /// ShouldAutoFocus is checked inside the callback because focus may have moved by then.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            Dispatcher.BeginInvoke(new Action(() =>
            {
                if (!ShouldAutoFocus())
                {
                    return;
                }

                ProductTreeView.Focus();
            }), System.Windows.Threading.DispatcherPriority.Input);
        }

        /// <summary>
        /// Runs only on the change to visible, with the same deferred and re-checked focus as on
        /// load.
        /// </summary>
        private void OnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (IsVisible)
            {
                Dispatcher.BeginInvoke(new Action(() =>
                {
                    if (!ShouldAutoFocus())
                    {
                        return;
                    }

                    ProductTreeView.Focus();
                }), System.Windows.Threading.DispatcherPriority.Input);
            }
        }

        /// <summary>
        /// Handlers come off the old view model before going onto the new one, so a replaced view
        /// model no longer drives this control; a DataContext of any other type gets no
        /// subscriptions.
        /// </summary>
        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (e.OldValue is ProductTreeBindingViewModelBase oldVm)
            {
                oldVm.PropertyChanged -= OnViewModelPropertyChanged;
                oldVm.ContainersRefreshing -= OnContainersRefreshing;
                oldVm.ContainersRefreshed -= OnContainersRefreshed;
            }

            if (e.NewValue is ProductTreeBindingViewModelBase newVm)
            {
                newVm.PropertyChanged += OnViewModelPropertyChanged;
                newVm.ContainersRefreshing += OnContainersRefreshing;
                newVm.ContainersRefreshed += OnContainersRefreshed;

                // Brings the expand/collapse icon in line with the new view model's vendors at
                // once instead of waiting for a filter change.
                UpdateExpandCollapseIconState();

                Dispatcher.BeginInvoke(new Action(() =>
                {
                    if (!ShouldAutoFocus())
                    {
                        return;
                    }

                    ProductTreeView.Focus();
                }), System.Windows.Threading.DispatcherPriority.Input);
            }
        }

        /// <summary>
        /// The tree takes focus only when no element in the application holds keyboard focus; focus
        /// inside this control or anywhere else leaves it alone.
        /// </summary>
        private bool ShouldAutoFocus()
        {
            if (IsKeyboardFocusWithin)
            {
                return false;
            }

            return Keyboard.FocusedElement == null;
        }

        /// <summary>
        /// Close timer shared by every row's expired popup, created lazily by InitializeTimer.
        /// </summary>
        private DispatcherTimer _closeTimer;
        /// <summary>
        /// The popup now shown; opening another row's popup closes this one first, so only one is
        /// open through these handlers.
        /// </summary>
        private Popup _currentExpiredPopup;
        /// <summary>
        /// Focus path captured before a container refresh and consumed once after it.
        /// </summary>
        private IReadOnlyList<object> _selectionPathBeforeRefresh;

        private void InitializeTimer()
        {
            if (_closeTimer == null)
            {
                // The 200 ms delay gives the pointer time to move from the icon into the popup,
                // where ExpiredPopup_MouseEnter stops the timer before it fires.
                _closeTimer = new DispatcherTimer { Interval = TimeSpan.FromMilliseconds(200) };
                _closeTimer.Tick += (s, e) =>
                {
                    if (_currentExpiredPopup != null)
                        _currentExpiredPopup.IsOpen = false;
                    // Stops itself after one tick, so each mouse-leave produces one delayed close.
                    _closeTimer.Stop();
                };
            }
        }

        /// <summary>
        /// Cancels any pending close, closes the previous popup, then looks up ExpiredPopup by name
        /// from the icon's parent Grid; if the icon's parent is not a Grid or no popup is found,
        /// nothing opens.
        /// </summary>
        private void ExpiredIcon_MouseEnter(object sender, MouseEventArgs e)
        {
            InitializeTimer();
            _closeTimer.Stop();

            if (_currentExpiredPopup != null)
                _currentExpiredPopup.IsOpen=false;


            if (sender is FrameworkElement fe)
            {
                if (fe.Parent is Grid grid)
                {
                    _currentExpiredPopup = grid.FindName("ExpiredPopup") as Popup;
                    if (_currentExpiredPopup != null)
                        _currentExpiredPopup.IsOpen = true;
                }
            }
        }

        private void ExpiredPopup_MouseEnter(object sender, MouseEventArgs e)
        {
            if (_closeTimer != null)
                _closeTimer.Stop();
        }

        /// <summary>
        /// Starts the delayed close only while a popup is open; the timer is still null if no icon
        /// was ever hovered.
        /// </summary>
        private void Container_MouseLeave(object sender, MouseEventArgs e)
        {
            if (_closeTimer != null && _currentExpiredPopup != null && _currentExpiredPopup.IsOpen)
                _closeTimer.Start();
        }

        /// <summary>
        /// Closes the popup at once when its link is clicked, without waiting for the timer.
        /// </summary>
        private void ExpiredPopupHyperlink_Click(object sender, RoutedEventArgs e)
        {
            if (_currentExpiredPopup != null)
                _currentExpiredPopup.IsOpen = false;
        }

        /// <summary>
        /// The press is marked handled on every click so it doesn't reach the tree; only a double
        /// click on an element whose Tag is a non-blank string launches it.
        /// </summary>
        private void MissingCloudContentIcon_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            e.Handled = true;

            if (e.ClickCount != 2)
                return;

            if (sender is FrameworkElement fe && fe.Tag is string url && !string.IsNullOrWhiteSpace(url))
            {
                try
                {
                    // UseShellExecute lets the operating system open the string with its default
                    // handler instead of treating it as an executable; a failure shows an error
                    // box instead of throwing.
                    Process.Start(new ProcessStartInfo
                    {
                        FileName = url,
                        UseShellExecute = true
                    });
                }
                catch (Exception ex)
                {
                    AccessibleMessageBoxService.ShowError($"Failed to open link: {ex.Message}", "Error");
                }
            }
        }

        /// <summary>
        /// Only FilterText changes refresh the expand/collapse icon; other property changes are
        /// ignored here.
        /// </summary>
        private void OnViewModelPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(ProductTreeBindingViewModelBase.FilterText))
            {
                UpdateExpandCollapseIconState();
            }
        }

        /// <summary>
        /// Order matters: selection first moves to a row that survives the refresh, and the focus
        /// path is built from that moved selection, so OnContainersRefreshed restores the survivor
        /// rather than a removed row.
        /// </summary>
        private void OnContainersRefreshing(object sender, EventArgs e)
        {
            MigrateSelectionToSurvivingRow();

            TreeViewItem previouslyFocused =
                TreeViewFocusRetentionBehavior.FindContainer(ProductTreeView, ProductTreeView.SelectedItem);
            // Null when the selected item has no realized container, which turns the post-refresh
            // restore into a no-op.
            _selectionPathBeforeRefresh = previouslyFocused != null
                ? TreeViewFocusRetentionBehavior.BuildFocusPath(previouslyFocused)
                : null;
        }

        /// <summary>
        /// Asks the view model for an anchor item for the current selection; when the anchor is
        /// missing, is the selection itself, or has no realized container, the selection stays as
        /// it is.
        /// </summary>
        private void MigrateSelectionToSurvivingRow()
        {
            if (!(DataContext is ProductTreeBindingViewModelBase vm))
            {
                return;
            }

            object selected = ProductTreeView.SelectedItem;
            if (selected == null)
            {
                return;
            }

            object anchor = vm.FindSurvivingTreeAnchor(selected);
            if (anchor == null || anchor == selected)
            {
                return;
            }

            TreeViewItem anchorItem = TreeViewFocusRetentionBehavior.FindContainer(ProductTreeView, anchor);
            if (anchorItem == null)
            {
                return;
            }

            // The tree's keyboard-focus state is read before the restore and handed to it along
            // with the anchor container.
            bool treeHasKeyboardFocus = ProductTreeView.IsKeyboardFocusWithin;

            TreeViewFocusRetentionBehavior.RestoreWithoutScrolling(anchorItem, treeHasKeyboardFocus);
        }

        /// <summary>
        /// The stored path is cleared before use, so a second refreshed event without a new
        /// refreshing event does nothing.
        /// </summary>
        private void OnContainersRefreshed(object sender, EventArgs e)
        {
            IReadOnlyList<object> path = _selectionPathBeforeRefresh;
            _selectionPathBeforeRefresh = null;

            if (path == null)
            {
                return;
            }

            // Deferred to Input priority so the regenerated containers exist before the path is
            // resolved.
            Dispatcher.BeginInvoke(DispatcherPriority.Input, new Action(() =>
            {
                TreeViewItem restoreTarget =
                    TreeViewFocusRetentionBehavior.ResolveRestoreTarget(ProductTreeView, path);

                TreeViewFocusRetentionBehavior.RestoreWithoutScrolling(restoreTarget);

                // Any other realized container still marked selected is cleared, leaving only the
                // restored row selected, or none if no target resolved.
                foreach (TreeViewItem other in TreeViewFocusRetentionBehavior.EnumerateRealizedContainers(ProductTreeView))
                {
                    if (!ReferenceEquals(other, restoreTarget) && other.IsSelected)
                    {
                        other.IsSelected = false;
                    }
                }
            }));
        }

        /// <summary>
        /// The icon shows Collapse when at least one vendor is expanded and Expand when none are;
        /// for example, three vendors with one expanded shows Collapse.
        /// </summary>
        private void UpdateExpandCollapseIconState()
        {
            if (!(DataContext is ProductTreeBindingViewModelBase vm))
                return;

            bool anyExpanded = vm.AllVendors.Vendors.Any(v => v.Expanded);
            _isExpanded = anyExpanded;

            if (_isExpanded)
            {
                ExpandCollapseIcon.Content = FindResource("Icon_Tree Collapse");
                ExpandCollapseButton.ToolTip = "Collapse all tree nodes";
            }
            else
            {
                ExpandCollapseIcon.Content = FindResource("Icon_Tree Expand");
                ExpandCollapseButton.ToolTip = "Expand all tree nodes";
            }
        }
        /// <summary>
        /// Node named by the last right-click or keyboard menu request; TreeViewContextMenu_Opened
        /// closes the menu at once when this is null.
        /// </summary>
        private TreeViewItem _rightClickedNode;
        /// <summary>
        /// Holds the vendor expansion state last computed by UpdateExpandCollapseIconState or the
        /// expand/collapse button.
        /// </summary>
        private bool _isExpanded = false;

        /// <summary>
        /// Clears the filter through the view model, then puts focus back in the textbox so the
        /// user can type again straight away.
        /// </summary>
        private void ClearFilterButton_Click(object sender, RoutedEventArgs e)
        {
            if (DataContext is ProductTreeBindingViewModelBase vm)
                vm.FilterText = string.Empty;
            FilterTextBox.Focus();
        }

        /// <summary>
        /// Toggles against the current state: any expanded vendor means collapse all, none means
        /// expand all. For example, one of three vendors expanded gives _isExpanded false and all
        /// three collapse.
        /// </summary>
        private void ExpandCollapseButton_Click(object sender, RoutedEventArgs e)
        {
            if (!(DataContext is ProductTreeBindingViewModelBase vm))
                return;

            bool anyExpanded = vm.AllVendors.Vendors.Any(v => v.Expanded);
            _isExpanded = !anyExpanded;
            vm.SetExpandedState(_isExpanded);

            foreach (VendorWrapper vendor in vm.AllVendors.Vendors)
            {
                vendor.Expanded = _isExpanded;
            }

            // The root node stays expanded either way, so vendor rows remain visible after a
            // collapse-all.
            vm.AllVendors.Expanded = true;
            UpdateExpandCollapseIconState();
        }

        /// <summary>
        /// Shows the pane in a fixed 300-pixel column, or collapses both the pane and its column to
        /// zero width so the tree takes the space.
        /// </summary>
        private void FilterPaneToggle_CheckedChanged(object sender, RoutedEventArgs e)
        {
            bool isChecked = FilterPaneToggle.IsChecked == true;
            if (isChecked)
            {
                AdvancedFilterPane.Visibility = Visibility.Visible;
                FilterPaneColumn.Width = new System.Windows.GridLength(300);
            }
            else
            {
                AdvancedFilterPane.Visibility = Visibility.Collapsed;
                FilterPaneColumn.Width = new System.Windows.GridLength(0);
            }
        }

        #region Accessibility Shortcut Handlers
        /// <summary>
        /// Focus the search textbox and select all text.
        /// </summary>
        private void OnFocusSearch()
        {
            FilterTextBox?.Focus();
            FilterTextBox?.SelectAll();
        }

        /// <summary>
        /// Toggle the filter pane open/closed.
        /// </summary>
        private void OnToggleFilterPane()
        {
            // An indeterminate (null) state counts as unchecked, so toggling from null checks the
            // button.
            FilterPaneToggle.IsChecked = FilterPaneToggle.IsChecked != true;
        }

        #endregion

        /// <summary>
        /// Selects and focuses the node under the pointer before the menu opens, so the menu acts
        /// on that node rather than the prior selection; a click on empty space clears
        /// _rightClickedNode, which later suppresses the menu.
        /// </summary>
        private void ProductTreeView_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            TreeViewItem clickedItem = TallaLin.FindOwningNode(e.OriginalSource as DependencyObject, ProductTreeView);

            if (clickedItem != null)
            {
                clickedItem.IsSelected = true;
                _rightClickedNode = clickedItem;
                clickedItem.Focus();
            }
            else
            {
                _rightClickedNode = null;
            }
        }

        private void TreeViewContextMenu_Opened(object sender, RoutedEventArgs e)
        {
            if (_rightClickedNode == null)
            {
                TreeViewContextMenu.IsOpen = false;
                return;
            }

            object dataContext = _rightClickedNode.DataContext;
            // Each Selected value is compared with true, so null and false both count as not
            // selected, and any other data context type is treated as not selected.
            bool isSelected = dataContext switch
            {
                AllVendorsWrapper v => v.Selected == true,
                VendorWrapper v => v.Selected == true,
                ProductWrapper p => p.Selected == true,
                _ => false
            };

            BuildContextMenuCallback?.Invoke(dataContext, isSelected, EffectivePackageSource);
        }

        /// <summary>
        /// After the menu closes the target node is reselected and keyboard focus returns to the
        /// tree; with no target nothing is restored.
        /// </summary>
        private void TreeViewContextMenu_Closed(object sender, RoutedEventArgs e)
        {
            if (_rightClickedNode == null)
            {
                return;
            }

            _rightClickedNode.IsSelected = true;
            Keyboard.Focus(ProductTreeView);
        }

        /// <summary>
        /// Double-click: Show package info on product
        /// </summary>
        private void ProductTreeView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Only left-button double-clicks open package info.
            if (e.ChangedButton != MouseButton.Left)
                return;

            // A double-click on the expand toggle is left to the tree for expanding or collapsing
            // rather than opening package info.
            if (e.OriginalSource is DependencyObject source && IsExpanderToggleDoubleClickSource(source))
            {
                return;
            }

            DependencyObject current = e.OriginalSource as DependencyObject;
            // Walks up to the owning TreeViewItem; meeting a CheckBox first abandons the action.
            // Visual parents are used where they exist and logical parents otherwise, so content
            // elements such as Run still reach their container.
            while (current != null && !(current is TreeViewItem))
            {
                if (current is CheckBox)
                    return;

                current = current is Visual
                    ? VisualTreeHelper.GetParent(current)
                    : LogicalTreeHelper.GetParent(current);
            }

            TreeViewItem clickedItem = current as TreeViewItem;
            if (!(clickedItem?.DataContext is ProductWrapper product))
            {
                return;
            }

            // Marks the event handled only when the invoker reports success, so other
            // double-clicks route as usual.
            if (TryShowPackageInfo(product))
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Shared by double-click and Enter; calls ProductContextMenuInvoker with the
        /// ShowPackageInfo action and the same callback, menu items and package source the context
        /// menu uses, and returns its success flag.
        /// </summary>
        private bool TryShowPackageInfo(ProductWrapper product)
        {
            return ProductContextMenuInvoker.TryInvoke(
                ProductTreeContextMenuAction.ShowPackageInfo,
                product,
                EffectivePackageSource,
                BuildContextMenuCallback,
                ContextMenuItems);
        }

        /// <summary>
        /// Searches from the click source up to, but not including, the nearest TreeViewItem for an
        /// expander toggle; reaching the TreeViewItem or the top of the tree returns false.
        /// </summary>
        internal static bool IsExpanderToggleDoubleClickSource(DependencyObject source)
        {
            while (source is not null && source is not TreeViewItem)
            {
                if (IsExpanderToggle(source))
                {
                    return true;
                }

                source = source is Visual
                    ? VisualTreeHelper.GetParent(source)
                    : LogicalTreeHelper.GetParent(source);
            }

            return false;
        }

        /// <summary>
        /// Only a ToggleButton named exactly Expander qualifies, and one templated by a
        /// TreeViewItem is accepted at once. Otherwise its ancestors decide: an Expander control
        /// met first rejects it, a TreeViewItem accepts it, and running out of parents also accepts
        /// it.
        /// </summary>
        private static bool IsExpanderToggle(DependencyObject source)
        {
            if (source is not ToggleButton toggle)
            {
                return false;
            }

            if (!string.Equals(toggle.Name, "Expander", StringComparison.Ordinal))
            {
                return false;
            }

            if (toggle.TemplatedParent is TreeViewItem)
            {
                return true;
            }

            for (DependencyObject current = toggle; current is not null; current = current is Visual
                ? VisualTreeHelper.GetParent(current)
                : LogicalTreeHelper.GetParent(current))
            {
                if (current is Expander)
                {
                    return false;
                }

                if (current is TreeViewItem)
                {
                    return true;
                }
            }

            return true;
        }

        /// <summary>
        /// WPF reports negative cursor coordinates for context menus opened from the keyboard,
        /// which is how these are told apart from mouse right-clicks.
        /// </summary>
        public static bool IsKeyboardInvokedContextMenu(double cursorLeft, double cursorTop)
        {
            return cursorLeft < 0 || cursorTop < 0;
        }

        /// <summary>
        /// Prefers the node owning the focused element and falls back to the selected item's
        /// container; returns null for a null tree or when neither resolves.
        /// </summary>
        public static TreeViewItem ResolveKeyboardContextMenuTarget(TreeView tree)
        {
            if (tree == null)
            {
                return null;
            }

            TreeViewItem focused =
                TallaLin.FindOwningNode(Keyboard.FocusedElement as DependencyObject, tree);
            if (focused != null)
            {
                return focused;
            }

            return TreeViewFocusRetentionBehavior.FindContainer(tree, tree.SelectedItem);
        }

        /// <summary>
        /// Mouse-opened menus are skipped because PreviewMouseRightButtonDown already set the
        /// target; for keyboard ones, a missing target cancels the menu by marking the event
        /// handled, otherwise the target is selected and recorded for TreeViewContextMenu_Opened.
        /// </summary>
        private void ProductTreeView_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            if (!IsKeyboardInvokedContextMenu(e.CursorLeft, e.CursorTop))
            {
                return;
            }

            TreeViewItem target = ResolveKeyboardContextMenuTarget(ProductTreeView);
            if (target == null)
            {
                _rightClickedNode = null;
                e.Handled = true;
                return;
            }

            target.IsSelected = true;
            _rightClickedNode = target;
        }

        /// <summary>
        /// Plain Enter on a product row opens package info; with a modifier held, or on a
        /// non-product row, the key is left for the tree.
        /// </summary>
        private void ProductTreeView_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key != Key.Enter || Keyboard.Modifiers != ModifierKeys.None)
            {
                return;
            }

            TreeViewItem target = TallaLin.FindOwningNode(e.OriginalSource as DependencyObject, ProductTreeView);
            if (!(target?.DataContext is ProductWrapper product))
            {
                return;
            }

            if (TryShowPackageInfo(product))
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Pulls focus back to the tree after a click on a blank part of the control while focus is
        /// elsewhere; clicks on tree nodes, the filter pane, text boxes, buttons and combo boxes
        /// keep their normal focus behavior.
        /// </summary>
        private void UserControl_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            if (IsKeyboardFocusWithin)
            {
                return;
            }

            if (e.OriginalSource is not DependencyObject normalizedSource)
            {
                return;
            }

            if (TallaLin.FindOwningNode(normalizedSource, this) != null)
            {
                return;
            }

            DependencyObject current = normalizedSource;

            while (current != null)
            {
                if (current == AdvancedFilterPane || current is TextBoxBase || current is ButtonBase || current is ComboBox)
                {
                    return;
                }

                // NextVisualParent returns null for non-visual elements, so a click whose source
                // is a content element ends the walk and still focuses the tree.
                current = NextVisualParent(current);
            }

            ProductTreeView.Focus();
        }

        /// <summary>
        /// VisualTreeHelper.GetParent accepts only Visual or Visual3D, so other objects return null
        /// here instead of reaching it.
        /// </summary>
        private static DependencyObject NextVisualParent(DependencyObject node)
        {
            if (node is not Visual && node is not global::System.Windows.Media.Media3D.Visual3D)
            {
                return null;
            }

            return VisualTreeHelper.GetParent(node);
        }

        /// <summary>
        /// Accumulated type-to-search text and the time it was last extended, both read by
        /// ProductTreeTypeToSearch to decide whether the prefix still applies.
        /// </summary>
        private string _typeToSearchPrefix = string.Empty;
        private DateTime _typeToSearchLastInputUtc = DateTime.MinValue;

        /// <summary>
        /// Sends keystrokes typed over the tree into incremental search, except when they come from
        /// a text box, the filter field, the filter pane, or while the context menu is open.
        /// </summary>
        private void UserControl_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            if (e.OriginalSource is TextBoxBase)
            {
                return;
            }

            if ((FilterTextBox?.IsKeyboardFocusWithin ?? false) ||
                (AdvancedFilterPane?.IsKeyboardFocusWithin ?? false))
            {
                return;
            }

            if (TreeViewContextMenu?.IsOpen ?? false)
            {
                return;
            }

            // ResolveActivePrefix weighs the stored prefix against the stored and current times;
            // an empty result starts a new search, and IsSearchText is told whether this keystroke
            // continues one.
            string previousPrefix = ProductTreeTypeToSearch.ResolveActivePrefix(
                _typeToSearchPrefix,
                _typeToSearchLastInputUtc,
                DateTime.UtcNow);

            bool isContinuation = previousPrefix.Length > 0;
            if (!ProductTreeTypeToSearch.IsSearchText(e.Text, isContinuation))
            {
                return;
            }

            ProductTreeTypeToSearch.KeystrokeResult result = ProductTreeTypeToSearch.Search(
                ProductTreeView,
                previousPrefix,
                e.Text);

            // Prefix and time are saved only for accepted keystrokes, and the event is handled so
            // the character doesn't also reach the tree.
            _typeToSearchPrefix = result.Prefix;
            _typeToSearchLastInputUtc = DateTime.UtcNow;
            e.Handled = true;
        }
    }
}
