using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using static PelbeFen.Enums;
using CalteVan.Controls;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings.Tabs;
using CalteVan.Wrapper;

namespace CalteVan.View.Controls
{
    public partial class BoundProductGridViewControl : UserControl
    {
        #region private fields
        /// <summary>
        /// The product behind the card that was last right-clicked or whose context menu last
        /// opened. For a grouped card this holds the group's primary variant.
        /// </summary>
        private ProductWrapper? _selectedProduct;
        /// <summary>
        /// Collects Previous/Next button clicks. Each click restarts this timer, so a burst of
        /// clicks is applied in a single tick.
        /// </summary>
        private DispatcherTimer _navigationDebounceTimer;
        private DispatcherTimer _sizeChangedDebounceTimer;
        /// <summary>
        /// These are clicks not yet applied. The tick clears them, and so do the First and Last
        /// page jumps.
        /// </summary>
        private int _pendingNextClicks;
        private int _pendingPreviousClicks;
        /// <summary>
        /// Once this is set, changes to the view model's FilterPaneShouldBeOpen no longer move the
        /// filter toggle.
        /// </summary>
        private bool _userToggledFilterPane;
        private Brush? _lbAccentBrush;
        private Brush? _lbAccentDimBrush;
        private Brush? _lbPrimaryTextBrush;
        private Brush? _lbAccentTextBrush;
        /// <summary>
        /// This is created on first hover and shared by every expired icon. It closes whichever
        /// popup is current when it fires.
        /// </summary>
        private DispatcherTimer? _closeTimer;
        /// <summary>
        /// Only one expired popup is tracked at a time. Opening another one closes this one first.
        /// </summary>
        private Popup? _currentExpiredPopup;
        #endregion

        #region dependency properties
        /// <summary>
        /// Gets or sets the callback function to build context menu for selected items.
        /// Action<selectedItem, isSelected, packageSource>.
        /// </summary>
        public static readonly DependencyProperty BuildContextMenuCallbackProperty = DependencyProperty.Register(
            nameof(BuildContextMenuCallback), 
            typeof(Action<object, bool, PelbeFen.Enums.PackageSource>), 
            typeof(BoundProductGridViewControl),
            new PropertyMetadata(null)
        );

        public Action<object, bool, PackageSource> BuildContextMenuCallback
        {
            get => (Action<object, bool, PackageSource>)GetValue(BuildContextMenuCallbackProperty);
            set => SetValue(BuildContextMenuCallbackProperty, value);
        }

        /// <summary>
        /// Gets or sets whether this grid is displaying custom products (true), app catalog products (false), or WinGet / OS-managed products (false, with IsWinGetProducts true).
        /// </summary>
        public static readonly DependencyProperty IsCustomProductsProperty = DependencyProperty.Register(
            nameof(IsCustomProducts), 
            typeof(bool), 
            typeof(BoundProductGridViewControl),
            new PropertyMetadata(false)
        );

        public bool IsCustomProducts
        {
            get => (bool)GetValue(IsCustomProductsProperty);
            set => SetValue(IsCustomProductsProperty, value);
        }

        /// <summary>
        /// True when the grid is displaying WinGet / MicrosoftStore products (RawOsCatalog). Kept separate
        /// from IsCustomProducts so callers and downstream code paths continue to receive the original
        /// wire-byte value (0 = AppCatalog, 1 = Custom) for that property.
        /// </summary>
        public static readonly DependencyProperty IsWinGetProductsProperty = DependencyProperty.Register(
            nameof(IsWinGetProducts),
            typeof(bool),
            typeof(BoundProductGridViewControl),
            new PropertyMetadata(false)
        );

        public bool IsWinGetProducts
        {
            get => (bool)GetValue(IsWinGetProductsProperty);
            set => SetValue(IsWinGetProductsProperty, value);
        }

        /// <summary>
        /// WinGet wins when both flags are true, so IsWinGetProducts plus IsCustomProducts gives
        /// WinGet.
        /// </summary>
        private PackageSource EffectivePackageSource =>
            IsWinGetProducts ? PackageSource.WinGet :
            IsCustomProducts ? PackageSource.Customer : PackageSource.VELVEREN;

        /// <summary>
        /// Gets or sets the items to use as context menu items for the Vendor dropdown button.
        /// </summary>
        public static readonly DependencyProperty VendorContextMenuItemsProperty = DependencyProperty.Register(
            nameof(VendorContextMenuItems),
            typeof(IEnumerable),
            typeof(BoundProductGridViewControl),
            new PropertyMetadata(null)
        );

        public IEnumerable VendorContextMenuItems
        {
            get => (IEnumerable)GetValue(VendorContextMenuItemsProperty);
            set => SetValue(VendorContextMenuItemsProperty, value);
        }

        /// <summary>
        /// Gets or sets the view model for the Advanced Filter Pane.
        /// </summary>
        public static readonly DependencyProperty AdvancedFilterPaneViewModelProperty = DependencyProperty.Register(
            nameof(AdvancedFilterPaneViewModel),
            typeof(object),
            typeof(BoundProductGridViewControl),
            new PropertyMetadata(null, OnAdvancedFilterPaneViewModelChanged)
        );

        public object AdvancedFilterPaneViewModel
        {
            get => GetValue(AdvancedFilterPaneViewModelProperty);
            set => SetValue(AdvancedFilterPaneViewModelProperty, value);
        }

        /// <summary>
        /// Gets or sets the context menu items (IEnumerable or ObservableCollection) for bulk action items in the right-click menu.
        /// </summary>
        public static readonly DependencyProperty ContextMenuItemsProperty = DependencyProperty.Register(
            nameof(ContextMenuItems),
            typeof(IEnumerable),
            typeof(BoundProductGridViewControl),
            new PropertyMetadata(null)
        );

        public IEnumerable ContextMenuItems
        {
            get => (IEnumerable)GetValue(ContextMenuItemsProperty);
            set => SetValue(ContextMenuItemsProperty, value);
        }

        /// <summary>
        /// Gets or sets the Refresh command
        /// </summary>
        public static readonly DependencyProperty RefreshCommandProperty = DependencyProperty.Register(
            nameof(RefreshCommand),
            typeof(System.Windows.Input.ICommand),
            typeof(BoundProductGridViewControl),
            new PropertyMetadata(null)
        );

        public System.Windows.Input.ICommand RefreshCommand
        {
            get => (System.Windows.Input.ICommand)GetValue(RefreshCommandProperty);
            set => SetValue(RefreshCommandProperty, value);
        }

        /// <summary>
        /// Gets or sets the CopyProducts command
        /// </summary>
        public static readonly DependencyProperty CopyProductsCommandProperty = DependencyProperty.Register(
            nameof(CopyProductsCommand),
            typeof(System.Windows.Input.ICommand),
            typeof(BoundProductGridViewControl),
            new PropertyMetadata(null)
        );

        public System.Windows.Input.ICommand CopyProductsCommand
        {
            get => (System.Windows.Input.ICommand)GetValue(CopyProductsCommandProperty);
            set => SetValue(CopyProductsCommandProperty, value);
        }

        /// <summary>
        /// Focuses the product grid's search TextBox
        /// </summary>
        public System.Windows.Input.ICommand FocusSearchCommand { get; private set; }

        /// <summary>
        /// Toggles the advanced filter pane
        /// </summary>
        public System.Windows.Input.ICommand ToggleFilterPaneCommand { get; private set; }

        /// <summary>
        /// Called when AdvancedFilterPaneViewModel property changes
        /// </summary>
        private static void OnAdvancedFilterPaneViewModelChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // The view model is forwarded only when the pane already exists at the moment of the
            // change.
            if (d is BoundProductGridViewControl control && control.AdvancedFilterPane != null)
            {
                // Pass the view model to the Advanced Filter Pane
                control.AdvancedFilterPane.DataContext = e.NewValue;
            }
        }

        #endregion

        #region ctor
        public BoundProductGridViewControl()
        {
            // This must run first so the named elements used by the handlers below exist.
            InitializeComponent();

            // Initialize navigation debounce timer
            _navigationDebounceTimer = new DispatcherTimer
            {
                Interval = TimeSpan.FromMilliseconds(100)
            };
            // Previous/Next clicks that arrive within 100 ms of each other are summed and applied
            // together by NavigationDebounceTimer_Tick.
            _navigationDebounceTimer.Tick += NavigationDebounceTimer_Tick;

            // Initialize SizeChanged debounce timer to prevent excessive recalculations
            _sizeChangedDebounceTimer = new DispatcherTimer
            {
                Interval = TimeSpan.FromMilliseconds(150)
            };
            // During a resize drag, the page size is recalculated only once the size has stopped
            // changing for 150 ms.
            _sizeChangedDebounceTimer.Tick += SizeChangedDebounceTimer_Tick;

            // Auto-focus when control loads
            Loaded += BoundProductGridViewControl_Loaded;
            // Fires when the tab is selected (control goes from collapsed to visible)
            IsVisibleChanged += BoundProductGridViewControl_IsVisibleChanged;

            // Recalculate page size when ViewModel is set (e.g. tab switch sets DataContext after layout)
            DataContextChanged += BoundProductGridViewControl_DataContextChanged;

            // Initialize commands
            FocusSearchCommand = new DelegateCommand(OnFocusSearch);
            ToggleFilterPaneCommand = new DelegateCommand(OnToggleFilterPane);
        }

        protected override System.Windows.Automation.Peers.AutomationPeer OnCreateAutomationPeer()
        {
            return new PaneAutomationPeer(this);
        }

        private void BoundProductGridViewControl_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            // The brushes are cached here so later letter-bar highlight passes use the theme's
            // brushes.
            CacheLetterBarBrushes();
            DeferRecalculateLayout();
            this.Focus();
        }

        private void CacheLetterBarBrushes()
        {
            _lbAccentBrush = TryFindResource("AccentBrush") as Brush;
            _lbPrimaryTextBrush = TryFindResource("PrimaryTextBrush") as Brush;
            // If the theme has no accent foreground, highlighted letters fall back to white text.
            _lbAccentTextBrush = TryFindResource("AccentForegroundBrush") as Brush ?? System.Windows.Media.Brushes.White;
            // Dim accent for "letter has items on this page" — 35% opacity.
            _lbAccentDimBrush = TryFindResource("AccentDimBrush") as Brush;
            if (_lbAccentDimBrush == null && _lbAccentBrush is SolidColorBrush sb)
            {
                // A new brush is built from the accent colour so the shared AccentBrush resource
                // keeps its full opacity. The fallback applies only when the accent is a solid
                // colour.
                _lbAccentDimBrush = new SolidColorBrush(sb.Color) { Opacity = 0.35 };
            }
        }

        private void InitializeTimer()
        {
            if (_closeTimer == null)
            {
                _closeTimer = new DispatcherTimer
                {
                    Interval = TimeSpan.FromMilliseconds(200)
                };
                _closeTimer.Tick += (s, e) =>
                {
                    if (_currentExpiredPopup != null)
                        _currentExpiredPopup.IsOpen = false;
                    _closeTimer.Stop();
                };
            }
        }

        private void ExpiredIcon_MouseEnter(object sender, MouseEventArgs e)
        {
            InitializeTimer();
            // Stopping the timer cancels a close still pending from leaving the previous icon.
            _closeTimer!.Stop();

            // Close any currently open popup first
            if (_currentExpiredPopup != null)
                _currentExpiredPopup.IsOpen = false;

            // The popup is looked up through the icon's parent Grid, which is the card template's
            // own name scope, so each card opens its own ExpiredPopup. An icon whose parent is not
            // a Grid opens nothing.
            if (sender is FrameworkElement element && element.Parent is Grid container)
            {
                _currentExpiredPopup = container.FindName("ExpiredPopup") as Popup;
                if (_currentExpiredPopup != null)
                {
                    _currentExpiredPopup.IsOpen = true;
                }
            }
        }

        private void ExpiredPopup_MouseEnter(object sender, MouseEventArgs e)
        {
            // Keep the popup open while hovering over it
            if (_closeTimer != null)
                _closeTimer.Stop();
        }

        /// <summary>
        /// The 200 ms delay lets the pointer cross from the icon to the popup.
        /// ExpiredPopup_MouseEnter then stops the timer so the popup stays open.
        /// </summary>
        private void Container_MouseLeave(object sender, MouseEventArgs e)
        {
            // Start the close timer instead of closing immediately
            if (_closeTimer != null && _currentExpiredPopup != null && _currentExpiredPopup.IsOpen)
                _closeTimer.Start();
        }

        private void ExpiredPopupHyperlink_Click(object sender, RoutedEventArgs e)
        {
            if (_currentExpiredPopup != null)
                _currentExpiredPopup.IsOpen = false;
        }

        private void BoundProductGridViewControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Recalculate page size when the tab becomes visible (MainView tab switch).
            // GridContainer may not have had a real size when Loaded fired, so force
            // another calculation once the control is actually rendered in its tab.
            if ((bool)e.NewValue)
            {
                DeferRecalculateLayout();
                this.Focus();
            }
        }

        private void BoundProductGridViewControl_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Unsubscribing stops a replaced view model from updating this control's letter bar.
            if (e.OldValue is ProductGridBindingViewModel oldVm)
                oldVm.PropertyChanged -= ViewModel_PropertyChanged;

            if (e.NewValue is ProductGridBindingViewModel newVm)
            {
                newVm.PropertyChanged += ViewModel_PropertyChanged;

                // A hidden control has no size here. IsVisibleChanged recalculates once it is
                // shown.
                if (IsVisible)
                    DeferRecalculateLayout();

                // Sync letter bar enabled/disabled state once layout settles. The initial
                // ViewModel_PropertyChanged fires synchronously before the LetterJumpBar
                // buttons exist, so an explicit refresh here wires up the correct enabled
                // state for the first page the user sees.
                Dispatcher.BeginInvoke(DispatcherPriority.Loaded, new Action(() =>
                {
                    UpdateLetterBarEnabledState();
                    UpdateLetterBarHighlight();
                }));
            }
        }

        private void ViewModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(ProductGridBindingViewModel.ActiveLetters))
            {
                UpdateLetterBarEnabledState();
            }
            else if (e.PropertyName == nameof(ProductGridBindingViewModel.PageLetters))
            {
                UpdateLetterBarHighlight();
            }
            else if (e.PropertyName == nameof(ProductGridBindingViewModel.FilterPaneShouldBeOpen)
                     && !_userToggledFilterPane)
            {
                var vm = sender as ProductGridBindingViewModel;
                bool shouldOpen = vm?.FilterPaneShouldBeOpen ?? false;
                // Comparing first avoids raising Checked/Unchecked when the toggle already matches
                // the view model.
                if (FilterPaneToggle.IsChecked != shouldOpen)
                    FilterPaneToggle.IsChecked = shouldOpen;
            }
        }

        /// <summary>
        /// Defers page-size recalculation to the Loaded dispatcher priority so the layout pass
        /// has definitely completed. Using Render priority can fire before the final ActualWidth
        /// is committed on the very first Visibility.Visible transition.
        /// </summary>
        private void DeferRecalculateLayout()
        {
            Dispatcher.BeginInvoke(DispatcherPriority.Loaded, new Action(() =>
            {
                if (GridContainer == null) return;
                double w = GridContainer.ActualWidth;
                double h = GridContainer.ActualHeight;
                // Sizes of zero before layout would give a meaningless page size. Loaded,
                // visibility and size changes each try again later.
                if (w <= 0 || h <= 0) return;
                // These arguments must match SizeChangedDebounceTimer_Tick so both paths compute
                // the same page size.
                if (DataContext is ProductGridBindingViewModel viewModel)
                    viewModel.UpdateItemsPerPageBasedOnSize(w, h, 88, 6, 4, 320, 260);
            }));
        }
        #endregion
    }
}
