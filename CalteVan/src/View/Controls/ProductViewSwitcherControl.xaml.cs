using System;
using System.Collections;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Input;
using CalteVan.Controls;
using CalteVan.ViewModel.ProductTree;
using static PelbeFen.Enums;

namespace CalteVan.View.Controls
{
    /// <summary>
    /// Container control that switches between TreeView and GridView based on ViewMode.
    /// </summary>
    public partial class ProductViewSwitcherControl : UserControl
    {
        /// <summary>
        /// Dependency property for context menu callback
        /// </summary>
        public static readonly DependencyProperty BuildContextMenuCallbackProperty =
            DependencyProperty.Register(
                nameof(BuildContextMenuCallback), 
                typeof(Action<object, bool, PackageSource>), 
                typeof(ProductViewSwitcherControl),
                new PropertyMetadata(null));

        /// <summary>
        /// Action to build context menu based on selection
        /// Parameters: (selectedItem, isMultiSelect, packageSource)
        /// </summary>
        public Action<object, bool, PackageSource> BuildContextMenuCallback
        {
            get => (Action<object, bool, PackageSource>)GetValue(BuildContextMenuCallbackProperty);
            set => SetValue(BuildContextMenuCallbackProperty, value);
        }

        /// <summary>
        /// Dependency property for shared Advanced Filters pane.
        /// </summary>
        public static readonly DependencyProperty AdvancedFilterPaneViewModelProperty =
            DependencyProperty.Register(
                nameof(AdvancedFilterPaneViewModel),
                typeof(object),
                typeof(ProductViewSwitcherControl),
                new PropertyMetadata(null));

        /// <summary>
        /// Shared Advanced Filters pane view model.
        /// </summary>
        public object AdvancedFilterPaneViewModel
        {
            // Typed as object so any view model can be bound. The sorting sync below applies only
            // when it is an AdvancedFilterPaneViewModel.
            get => GetValue(AdvancedFilterPaneViewModelProperty);
            set => SetValue(AdvancedFilterPaneViewModelProperty, value);
        }

        /// <summary>
        /// Dependency property for context menu items
        /// </summary>
        public static readonly DependencyProperty ContextMenuItemsProperty =
            DependencyProperty.Register(
                nameof(ContextMenuItems),
                typeof(System.Collections.IEnumerable),
                typeof(ProductViewSwitcherControl),
                new PropertyMetadata(null));

        /// <summary>
        /// Context menu items.
        /// </summary>
        public System.Collections.IEnumerable ContextMenuItems
        {
            get => (System.Collections.IEnumerable)GetValue(ContextMenuItemsProperty);
            set => SetValue(ContextMenuItemsProperty, value);
        }

        /// <summary>
        /// Dependency property for refresh command
        /// </summary>
        public static readonly DependencyProperty RefreshCommandProperty =
            DependencyProperty.Register(
                nameof(RefreshCommand), 
                typeof(ICommand), 
                typeof(ProductViewSwitcherControl),
                new PropertyMetadata(null));

        /// <summary>
        /// Refresh command for tree view
        /// </summary>
        public ICommand RefreshCommand
        {
            get => (ICommand)GetValue(RefreshCommandProperty);
            set => SetValue(RefreshCommandProperty, value);
        }

        /// <summary>
        /// Dependency property for copy products
        /// </summary>
        public static readonly DependencyProperty CopyProductsCommandProperty =
            DependencyProperty.Register(
                nameof(CopyProductsCommand), 
                typeof(ICommand), 
                typeof(ProductViewSwitcherControl),
                new PropertyMetadata(null));

        /// <summary>
        /// Copy products command for tree view
        /// </summary>
        public ICommand CopyProductsCommand
        {
            get => (ICommand)GetValue(CopyProductsCommandProperty);
            set => SetValue(CopyProductsCommandProperty, value);
        }

        /// <summary>
        /// Dependency property for view mode
        /// </summary>
        public static readonly DependencyProperty UseGridViewProperty =
            DependencyProperty.Register(
                nameof(UseGridView), 
                typeof(bool), 
                typeof(ProductViewSwitcherControl),
                new PropertyMetadata(false, OnUseGridViewChanged));

        /// <summary>
        /// Whether to use GridView (false = TreeView)
        /// </summary>
        public bool UseGridView
        {
            get => (bool)GetValue(UseGridViewProperty);
            set => SetValue(UseGridViewProperty, value);
        }

        /// <summary>
        /// Handler for when UseGridView changes - update view visibility and sort method
        /// </summary>
        private static void OnUseGridViewChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is ProductViewSwitcherControl control)
            {
                var useGridView = (bool)e.NewValue;
                // Visibility is updated before the filter flag. Both children share one Grid cell,
                // so only one may be visible at a time.
                control.UpdateViewVisibility(useGridView);
                
                // Update sort method when toggling view modes
                if (control.AdvancedFilterPaneViewModel is AdvancedFilterPaneViewModel filterVM)
                {
                    // Sorting is offered only in grid view. For example, switching to the tree
                    // view sets SupportsSorting to false.
                    filterVM.SupportsSorting = useGridView;
                }
            }
        }

        /// <summary>
        /// Update visibility of TreeView and GridView based on UseGridView
        /// </summary>
        private void UpdateViewVisibility(bool useGridView)
        {
            // Guard: Ensure controls are initialized
            if (TreeViewControl != null && GridViewControl != null)
            {
                // Named children exist only after InitializeComponent. A change that arrives
                // earlier is skipped and not replayed.
                if (useGridView)
                {
                    // Show GridView, hide TreeView
                    TreeViewControl.Visibility = Visibility.Collapsed;
                    GridViewControl.Visibility = Visibility.Visible;
                }
                else
                {
                    // Show TreeView, hide GridView
                    TreeViewControl.Visibility = Visibility.Visible;
                    GridViewControl.Visibility = Visibility.Collapsed;
                }
            }
        }

        /// <summary>
        /// Data context to propagate to child controls
        /// </summary>
        public static readonly DependencyProperty TreeDataContextProperty =
            DependencyProperty.Register(
                nameof(TreeDataContext), 
                typeof(object), 
                typeof(ProductViewSwitcherControl),
                new PropertyMetadata(null, OnTreeDataContextChanged));

        /// <summary>
        /// Set data context for child controls
        /// </summary>
        public object TreeDataContext
        {
            get => GetValue(TreeDataContextProperty);
            set => SetValue(TreeDataContextProperty, value);
        }

        /// <summary>
        /// Handler for when TreeDataContext changes - propagate to child controls
        /// </summary>
        private static void OnTreeDataContextChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // A null context is ignored, so the children keep the previous DataContext.
            if (d is ProductViewSwitcherControl control && e.NewValue != null)
            {
                // Update both child controls' DataContext
                if (control.TreeViewControl != null)
                {
                    // Both children get the same object whichever one is visible, so switching
                    // views needs no rebinding.
                    control.TreeViewControl.DataContext = e.NewValue;
                }
                
                if (control.GridViewControl != null)
                {
                    control.GridViewControl.DataContext = e.NewValue;
                }
                
                // Update sort method based on current view
                if (control.AdvancedFilterPaneViewModel is AdvancedFilterPaneViewModel filterVM)
                {
                    // The flag is synced again here because the filter pane view model may have
                    // been set after UseGridView last changed.
                    filterVM.SupportsSorting = control.UseGridView;
                }
            }
        }

        /// <summary>
        /// Dependency property for custom products mode
        /// </summary>
        public static readonly DependencyProperty IsCustomProductsProperty =
            DependencyProperty.Register(
                nameof(IsCustomProducts), 
                typeof(bool), 
                typeof(ProductViewSwitcherControl),
                new PropertyMetadata(false));

        /// <summary>
        /// Whether this is Custom Products mode
        /// </summary>
        public bool IsCustomProducts
        {
            get => (bool)GetValue(IsCustomProductsProperty);
            set => SetValue(IsCustomProductsProperty, value);
        }

        /// <summary>
        /// Dependency property for WinGet products mode
        /// </summary>
        public static readonly DependencyProperty IsWinGetProductsProperty =
            DependencyProperty.Register(
                nameof(IsWinGetProducts), 
                typeof(bool), 
                typeof(ProductViewSwitcherControl),
                new PropertyMetadata(false));

        /// <summary>
        /// Whether this is WinGet Products mode
        /// </summary>
        public bool IsWinGetProducts
        {
            get => (bool)GetValue(IsWinGetProductsProperty);
            set => SetValue(IsWinGetProductsProperty, value);
        }

        public ProductViewSwitcherControl()
        {
            InitializeComponent();
        }

        protected override AutomationPeer OnCreateAutomationPeer()
        {
            // Exposes the control through PaneAutomationPeer instead of the default UserControl
            // peer.
            return new PaneAutomationPeer(this);
        }
    }
}
