using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using static PelbeFen.Enums;
using CalteVan.UIResources;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings.Tabs;
using CalteVan.Wrapper;

namespace CalteVan.View.Controls
{
    public partial class BoundProductGridViewControl
    {
        #region input handlers
        /// <summary>
        /// Clicks outside input controls pull keyboard focus back to this control, so page keys and
        /// type-to-search keep working after a click on a card or empty space.
        /// </summary>
        private void UserControl_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            if (e.OriginalSource is DependencyObject source)
            {
                // Leave focus alone while one of the filter pane's dropdowns is open
                if (AdvancedFilterPane != null)
                {
                    // A ComboBox dropdown opens in a popup outside the pane's visual tree, so the
                    // ancestor check below would miss clicks in it. Any open dropdown therefore
                    // ends the handler.
                    foreach (var comboBox in FindVisualChildren<ComboBox>(AdvancedFilterPane))
                    {
                        if (comboBox.IsDropDownOpen)
                            return;
                    }
                }

                if (FindAncestorOrSelf<AdvancedFilterPane>(source) != null)
                    return;

                // Interactive controls keep the focus they take themselves
                DependencyObject? interactive = FindAncestorOrSelf<TextBox>(source)
                    ?? (DependencyObject?)FindAncestorOrSelf<CheckBox>(source)
                    ?? FindAncestorOrSelf<Button>(source)
                    ?? FindAncestorOrSelf<ComboBox>(source)
                    ?? FindAncestorOrSelf<Slider>(source)
                    ?? (DependencyObject?)FindAncestorOrSelf<ToggleButton>(source);
                // The casts give the ?? chain a common type. The first matching ancestor type
                // found is enough to leave focus alone.
                if (interactive != null)
                    return;
            }

            this.Focus();
        }

        /// <summary>
        /// Type-to-search: text typed anywhere else in the control starts or extends the search
        /// text.
        /// </summary>
        private void UserControl_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            // Don't redirect to FilterTextBox when the user is typing into the Advanced
            // Filter Pane — the user control is the common ancestor so PreviewTextInput
            // bubbles from both, but clobbering the main filter text would be wrong.
            if (IsFocusWithinAdvancedFilterPane()) return;

            if (FilterTextBox.IsFocused)
                return; // Already focused on search box, let it handle naturally

            // Don't intercept input when the user is already typing in a TextBox (e.g., in-grid editing)
            if (e.OriginalSource is TextBox)
                return;

            // Focus the TextBox and append the character
            FilterTextBox.Focus();
            // The character that triggered the redirect is appended by hand. The caret goes to the
            // end so later input, which now reaches the focused box directly, follows it.
            FilterTextBox.AppendText(e.Text);
            FilterTextBox.CaretIndex = FilterTextBox.Text.Length;
            e.Handled = true;
        }

        private void UserControl_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Ignore all keyboard nav while the user is working inside the Advanced
            // Filter Pane — Left/Right/Home/End/Space would otherwise flip pages and
            // toggle selection, and Backspace/Escape would wipe the main search text.
            if (IsFocusWithinAdvancedFilterPane()) return;

            if (FilterTextBox.IsFocused)
                return; // TextBox handles its own keys

            // Don't intercept keys when the user is editing inside a card text box.
            if (e.OriginalSource is TextBox)
                return;

            var viewModel = DataContext as ProductGridBindingViewModel;
            bool cardFocused = IsFocusOnProductCard();

            switch (e.Key)
            {
                case Key.Escape:
                    // The text is cleared through the view model so the bound box follows. The key
                    // is marked handled even when the text is already empty.
                    if (!string.IsNullOrEmpty(FilterTextBox.Text) && viewModel != null)
                        viewModel.FilterText = string.Empty;
                    e.Handled = true;
                    break;

                case Key.Back:
                    if (!string.IsNullOrEmpty(FilterTextBox.Text))
                    {
                        FilterTextBox.Focus();
                        // This removes the last character regardless of caret position. The empty
                        // check above keeps Length - 1 from going negative.
                        FilterTextBox.Text = FilterTextBox.Text.Substring(0, FilterTextBox.Text.Length - 1);
                        FilterTextBox.CaretIndex = FilterTextBox.Text.Length;
                        e.Handled = true;
                    }
                    break;

                case Key.Return:
                case Key.Space:
                    // With a card focused, toggle its selection.
                    // When focus is on a nested button/hyperlink inside the card, let that control's
                    // own activation handle the key.
                    if (cardFocused && !IsFocusOnInteractiveChild())
                    {
                        ToggleFocusedCardSelection();
                        e.Handled = true;
                    }
                    break;

                case Key.Left:
                case Key.Up:
                case Key.Right:
                // Up and Down never flip pages. Without a focused card they fall through
                // unhandled.
                case Key.Down:
                    // With a card focused, let arrow keys flow through to WPF's
                    // native UniformGrid focus navigation instead of flipping pages.
                    if (cardFocused)
                        break;

                    if (e.Key == Key.Left && viewModel != null && viewModel.CanGoToPreviousPage)
                    {
                        viewModel.GoToPreviousPage();
                        e.Handled = true;
                    }
                    else if (e.Key == Key.Right && viewModel != null && viewModel.CanGoToNextPage)
                    {
                        viewModel.GoToNextPage();
                        e.Handled = true;
                    }
                    break;

                case Key.PageUp:
                    if (viewModel != null && viewModel.CanGoToPreviousPage)
                    {
                        viewModel.GoToPreviousPage();
                        e.Handled = true;
                    }
                    break;

                case Key.PageDown:
                    if (viewModel != null && viewModel.CanGoToNextPage)
                    {
                        viewModel.GoToNextPage();
                        e.Handled = true;
                    }
                    break;

                case Key.Home:
                    // Home and End are handled even when the grid is already on that page.
                    if (viewModel != null)
                    {
                        viewModel.GoToFirstPage();
                        e.Handled = true;
                    }
                    break;

                case Key.End:
                    if (viewModel != null)
                    {
                        viewModel.GoToLastPage();
                        e.Handled = true;
                    }
                    break;

                default:
                    // Modifier keys (Shift, Ctrl, Alt) — let them pass through for shortcuts
                    break;
            }
        }

        /// <summary>
        /// Each wheel event moves at most one page, whatever the size of Delta. A positive Delta
        /// (wheel up) goes back and a negative one goes forward.
        /// </summary>
        private void GridContainer_MouseWheel(object sender, MouseWheelEventArgs e)
        {
            var viewModel = DataContext as ProductGridBindingViewModel;
            if (viewModel == null) return;

            if (e.Delta > 0 && viewModel.CanGoToPreviousPage)
            {
                viewModel.GoToPreviousPage();
            }
            else if (e.Delta < 0 && viewModel.CanGoToNextPage)
            {
                viewModel.GoToNextPage();
            }

            // The event is always handled, even on the first or last page, so the wheel never
            // reaches an outer scroll container.
            e.Handled = true;
        }

        private void ClearFilterButton_Click(object sender, RoutedEventArgs e)
        {
            var viewModel = DataContext as ProductGridBindingViewModel;
            if (viewModel != null)
            {
                viewModel.FilterText = string.Empty;
            }
            FilterTextBox.Focus();
        }

        private void FilterPaneToggle_CheckedChanged(object? sender, RoutedEventArgs e)
        {
            // Only user clicks on the button itself should latch _userToggledFilterPane.
            // Bubbled Checked/Unchecked from child controls (e.g. the group-by picker's
            // internal ToggleButton) shouldn't count — they're not an intent to drive
            // the column animation.
            if (e.OriginalSource == FilterPaneToggle)
                _userToggledFilterPane = true;

            bool isOpen = FilterPaneToggle.IsChecked == true;

            if (isOpen)
            {
                // Show the filter pane
                AdvancedFilterPane.Visibility = Visibility.Visible;
                // 300 is the width of the open pane. The column width is set along with the pane
                // because a collapsed element still leaves a fixed-width column behind.
                FilterPaneColumn.Width = new GridLength(300); // Restore fixed width
            }
            else
            {
                // Hide the filter pane
                AdvancedFilterPane.Visibility = Visibility.Collapsed;
                FilterPaneColumn.Width = new GridLength(0); // Collapse column
            }
        }
        #endregion

        #region commands and context menus
        private void OnFocusSearch()
        {
            FilterTextBox?.Focus();
            FilterTextBox?.SelectAll();
        }

        private void OnToggleFilterPane()
        {
            // Setting IsChecked raises Checked or Unchecked on the toggle itself, so
            // FilterPaneToggle_CheckedChanged shows or hides the pane.
            FilterPaneToggle.IsChecked = !(FilterPaneToggle.IsChecked == true);
        }

        // Handles the AllVendors dropdown click - shows context menu directly on left-click
        private void AllVendorsButton_Click(object sender, RoutedEventArgs e)
        {
            // Both are required: the callback fills ContextMenuItems, which then becomes the
            // menu's source.
            if (this.BuildContextMenuCallback == null || this.ContextMenuItems == null)
                return;

            // Build fresh context menu items and open
            // Get the current AllVendors value from the ViewModel and build menu items
            var viewModel = this.DataContext as ProductGridBindingViewModel;
            // Without a view model, the callback receives the literal "AllProducts".
            object allVendorsCommand = (object)viewModel?.AllVendors ?? "AllProducts";
            this.BuildContextMenuCallback(allVendorsCommand, false, EffectivePackageSource);

            // Bind menu to current context menu items
            AllVendorsContextMenu.ItemsSource = this.ContextMenuItems;
            AllVendorsContextMenu.PlacementTarget = AllVendorsButton;
            AllVendorsContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
            AllVendorsContextMenu.IsOpen = true;
            e.Handled = true; // Prevent LeftButton click from propagating
        }

        private void LetterJump_Click(object sender, RoutedEventArgs e)
        {
            // Only the first character of the Tag is used. An empty or non-string Tag does
            // nothing.
            if (sender is Button btn && btn.Tag is string letterStr && letterStr.Length > 0)
            {
                char letter = letterStr[0];
                var viewModel = DataContext as ProductGridBindingViewModel;
                viewModel?.JumpToLetter(letter);
            }
        }

        /// <summary>
        /// Updates each letter button's IsEnabled based on whether the vendor has any
        /// products starting with that letter. Keeps the full A–Z bar visible (stable
        /// layout) while visually disabling letters that would do nothing when clicked.
        /// </summary>
        private void UpdateLetterBarEnabledState()
        {
            var viewModel = DataContext as ProductGridBindingViewModel;
            if (viewModel == null || LetterJumpBar == null) return;

            // A null set disables every letter.
            var activeLetters = viewModel.ActiveLetters ?? new HashSet<char>();

            foreach (UIElement child in LetterJumpBar.Children)
            {
                if (child is not Button btn) continue;
                if (btn.Tag is not string tagStr || tagStr.Length == 0) continue;

                // Letters are compared in upper case, so ActiveLetters must hold upper-case
                // characters for a button to stay enabled.
                char letter = char.ToUpperInvariant(tagStr[0]);
                btn.IsEnabled = activeLetters.Contains(letter);
            }
        }

        private void UpdateLetterBarHighlight()
        {
            var viewModel = DataContext as ProductGridBindingViewModel;
            if (viewModel == null || LetterJumpBar == null) return;

            // Letters that have items on the current page are highlighted.
            var pageLetters = viewModel.PageLetters ?? new HashSet<char>();

            foreach (UIElement child in LetterJumpBar.Children)
            {
                if (child is not Button btn) continue;
                if (btn.Tag is not string tagStr || tagStr.Length == 0) continue;

                // As with ActiveLetters, PageLetters must hold upper-case characters to light a
                // button.
                char letter = char.ToUpperInvariant(tagStr[0]);
                bool lit = pageLetters.Contains(letter);

                if (lit)
                {
                    // Falls back to the full accent when no dim brush could be built.
                    btn.Background = _lbAccentDimBrush ?? _lbAccentBrush;
                    btn.BorderBrush = _lbAccentBrush;
                    btn.Foreground = _lbAccentTextBrush;
                    btn.FontWeight = System.Windows.FontWeights.Bold;
                }
                else
                {
                    btn.Background = System.Windows.Media.Brushes.Transparent;
                    btn.BorderBrush = System.Windows.Media.Brushes.Transparent;
                    btn.Foreground = _lbPrimaryTextBrush ?? System.Windows.Media.Brushes.Gray;
                    btn.FontWeight = System.Windows.FontWeights.Normal;
                }
            }
        }

        /// <summary>
        /// Selection toggles only on individual product cards. A grouped card uses its primary
        /// variant only to open package info.
        /// </summary>
        private void ProductCard_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Handle mouse left button down on product card - toggle selection
            if (sender is not Border border) return;

            // Determine if this is an individual product or a grouped row,
            // and grab the representative product for selection logic.
            bool isIndividualProduct = border.DataContext is ProductWrapper;
            ProductWrapper? product = border.DataContext as ProductWrapper
                                       ?? (border.DataContext as ProductGroupViewModel)?.PrimaryVariant;

            if (product == null) return;

            // A double-click delivers two presses. The first (ClickCount 1) already toggled
            // selection below, so this second toggle restores the earlier state before package
            // info opens. A null Selected stays null in both places.
            if (e.ClickCount == 2)
            {
                // Double-click: toggle selection (individual only), then open info on the best variant.
                if (isIndividualProduct)
                    product.Selected = product.Selected.HasValue ? !product.Selected.Value : (bool?)null;

                // The press is marked handled only when package info actually opened.
                e.Handled = TryShowPackageInfo(product);
                return;
            }

            // Single click: toggle selection
            if (isIndividualProduct)
                product.Selected = product.Selected.HasValue ? !product.Selected.Value : (bool?)null;
        }

        /// <summary>
        /// Double-click on the missing-cloud-content warning icon opens the URL stored in its
        /// Tag in the system's default browser.
        /// </summary>
        private void MissingCloudContentIcon_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // The icon is nested inside a selectable card Border, so without Handled = true the
            // click bubbles up and toggles the package selection — not what we want for a
            // dedicated remediation icon.
            e.Handled = true;

            // Handled is set before this check, so a single click on the icon also leaves
            // selection alone.
            if (e.ClickCount != 2) return;
            if (sender is not FrameworkElement element) return;
            if (element.Tag is not string url || string.IsNullOrWhiteSpace(url)) return;

            try
            {
                // Shell execute passes the URL to the system's default handler. Any exception is
                // shown to the user instead of escaping the mouse handler.
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo
                {
                    FileName = url,
                    UseShellExecute = true
                });
            }
            catch (Exception ex)
            {
                CalteVan.Services.AccessibleMessageBoxService.ShowError(
                    $"Failed to open link: {ex.Message}",
                    "Error");
            }
        }

        private bool TryShowPackageInfo(ProductWrapper product)
        {
            return ProductContextMenuInvoker.TryInvoke(
                CalteVan.ViewModel.ProductTree.ProductTreeContextMenuAction.ShowPackageInfo,
                product,
                EffectivePackageSource,
                BuildContextMenuCallback,
                ContextMenuItems);
        }

        private void ProductCard_MouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Remember which item was right-clicked so the ContextMenu can bind its
            // commands against the product behind that card.
            if (sender is not Border border) return;

            if (border.DataContext is ProductWrapper product)
            {
                _selectedProduct = product;
            }
            else if (border.DataContext is ProductGroupViewModel group)
            {
                _selectedProduct = group.PrimaryVariant;
            }
        }

        /// <summary>
        /// The menu is rebuilt on every open from three callback calls in a fixed order: product,
        /// vendor, then product again. Each call replaces ContextMenuItems, so each batch is turned
        /// into MenuItems before the next call.
        /// </summary>
        private void ProductCard_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            if (sender is not Border border) return;

            // Extract the representative product and vendor for context menu building.
            // For grouped rows we use the primary variant and its vendor — the group itself
            // doesn't carry a meaningful PackageSource of its own.
            ProductWrapper? product = null;
            VendorWrapper? vendor = null;

            if (border.DataContext is ProductWrapper p)
            {
                product = p;
                vendor = p.Vendor;
            }
            else if (border.DataContext is ProductGroupViewModel group)
            {
                product = group.PrimaryVariant;
                vendor = group.Vendor;
            }

            if (product == null) return;
            _selectedProduct = product;

            var contextMenu = border.ContextMenu;
            if (contextMenu == null) return;

            var pkgSource = EffectivePackageSource;
            var itemStyle = TryFindResource("ThemedMenuItemStyle") as Style;

            // Clear existing items and source binding
            contextMenu.ItemsSource = null;
            // ItemsSource is cleared first because WPF does not allow adding to Items while
            // ItemsSource is set.
            contextMenu.Items.Clear();

            // Build product-specific context menu items
            var isSelected = product.Selected ?? false;
            this.BuildContextMenuCallback?.Invoke(product, isSelected, pkgSource);

            // The lazy Cast is fully consumed by the loop below before the vendor call replaces
            // ContextMenuItems.
            var productVms = this.ContextMenuItems?.Cast<ProductTreeContextMenuItemViewModel>()
                             ?? Enumerable.Empty<ProductTreeContextMenuItemViewModel>();
            foreach (var vm in productVms)
                contextMenu.Items.Add(CreateMenuItemFromViewModel(vm, itemStyle, cloneIcon: true));

            // Add vendor section: separator + vendor flyout
            var vendorSource = pkgSource;
            this.BuildContextMenuCallback?.Invoke(vendor!, false, vendorSource);
            // ToList takes a snapshot of the vendor items before the final callback restores the
            // product items.
            var vendorItems = this.ContextMenuItems?.Cast<ProductTreeContextMenuItemViewModel>().ToList()
                          ?? new List<ProductTreeContextMenuItemViewModel>();
            // The vendor section appears only when at least one non-separator vendor action is
            // visible.
            if (vendorItems.Any(v => !v.IsSeparator && v.IsVisible) && vendor != null)
            {
                contextMenu.Items.Add(new System.Windows.Controls.Separator());

                contextMenu.Items.Add(BuildVendorFlyout(vendor, vendorSource, vendorItems, itemStyle));
            }

            // Restore the product context for subsequent command handling
            this.BuildContextMenuCallback?.Invoke(product, isSelected, pkgSource);
        }

        /// <summary>
        /// Creates a FrameworkElement from a ProductTreeContextMenuItemViewModel.
        /// Returns Separator for separator items, MenuItem for everything else.
        /// </summary>
        private static FrameworkElement CreateMenuItemFromViewModel(
            ProductTreeContextMenuItemViewModel vm, Style? itemStyle, bool cloneIcon = false)
        {
            if (vm.IsSeparator)
            {
                var separator = new System.Windows.Controls.Separator();
                if (!vm.IsVisible)
                    separator.Visibility = Visibility.Collapsed;
                return separator;
            }

            object? icon = vm.Icon;
            // A WPF element can have only one parent. When the view model's Image may already sit
            // in another menu, a new Image with the same size and style is built. An icon without
            // a Style is reused as it is.
            if (cloneIcon && icon is Image fixedImg && fixedImg.Style != null)
                icon = new Image { Width = fixedImg.Width, Height = fixedImg.Height, Style = fixedImg.Style };

            var menuItem = new MenuItem
            {
                Header = vm.Header,
                Icon = icon,
                IsEnabled = vm.IsEnabled,
                IsCheckable = vm.IsCheckable,
                IsChecked = vm.IsChecked,
                Command = vm.Command,
                Visibility = vm.IsVisible ? Visibility.Visible : Visibility.Collapsed
            };

            if (!string.IsNullOrEmpty(vm.ToolTip))
            {
                menuItem.ToolTip = vm.ToolTip;
                // Keep the tooltip visible even when the MenuItem is disabled — otherwise
                // the user can't learn why an action is greyed out. Disabled menu items
                // suppress their ToolTip by default in WPF.
                ToolTipService.SetShowOnDisabled(menuItem, true);
            }

            if (itemStyle != null)
                menuItem.Style = itemStyle;

            return menuItem;
        }

        private void ConfigRow_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (sender is not Border border || border.DataContext is not ProductConfigurationWrapper config) return;

            // Clicking a config row opens the edit dialog, matching left-clicking the green
            // "Configs" button. The event is handled so the outer card's selection toggle
            // doesn't fire.
            var pkgSource = IsCustomProducts ? PackageSource.Customer : PackageSource.VELVEREN;
            // The result is ignored; the click counts as handled whether or not the action ran.
            ProductContextMenuInvoker.TryInvoke(
                CalteVan.ViewModel.ProductTree.ProductTreeContextMenuAction.ManageConfigurations,
                config,
                isSelected: false,
                pkgSource,
                BuildContextMenuCallback,
                ContextMenuItems);
            e.Handled = true;
        }

        private void ConfigRow_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            if (sender is not Border border || border.DataContext is not ProductConfigurationWrapper config) return;

            if (border.ContextMenu is not ContextMenu contextMenu) return;

            var pkgSource = IsCustomProducts ? PackageSource.Customer : PackageSource.VELVEREN;
            // Cleared before Items is used directly, as in ProductCard_ContextMenuOpening.
            contextMenu.ItemsSource = null;
            contextMenu.Items.Clear();

            // Populate ContextMenuItems through the existing callback (this sets IsVisible per action state)
            this.BuildContextMenuCallback?.Invoke(config, false, pkgSource);
            var menuVms = this.ContextMenuItems?.Cast<ProductTreeContextMenuItemViewModel>().ToList()
                          ?? new List<ProductTreeContextMenuItemViewModel>();

            var itemStyle = TryFindResource("ThemedMenuItemStyle") as Style;

            // Show a curated subset of the commands already defined as actions - explicit order,
            // bound to the same underlying commands so behavior stays in sync with the Manage Catalogs tree.
            AddCuratedMenuItem(contextMenu, menuVms, CalteVan.ViewModel.ProductTree.ProductTreeContextMenuAction.ManageConfigurations, "Edit Configuration", itemStyle);
            AddCuratedMenuItem(contextMenu, menuVms, CalteVan.ViewModel.ProductTree.ProductTreeContextMenuAction.DeleteConfiguration, "Delete Configuration", itemStyle);

            // Restore product-context for subsequent command handling
            var product = config.ParentProduct;
            // Without a parent product, ContextMenuItems keeps the configuration's items after the
            // menu opens.
            if (product != null)
                this.BuildContextMenuCallback?.Invoke(product, product.Selected ?? false, pkgSource);
        }

        private static void AddCuratedMenuItem(
            System.Windows.Controls.ContextMenu contextMenu,
            List<ProductTreeContextMenuItemViewModel> menuVms,
            CalteVan.ViewModel.ProductTree.ProductTreeContextMenuAction action,
            string header,
            Style? itemStyle)
        {
            // Takes the first non-separator item for the action. A missing or hidden action adds
            // nothing, so the menu can end up empty.
            var vm = menuVms.FirstOrDefault(item => !item.IsSeparator && item.Action == action);
            if (vm == null || !vm.IsVisible)
                return;

            // The fixed header replaces the view model's own header. CommandParameter is carried
            // over here, unlike in CreateMenuItemFromViewModel.
            var menuItem = new MenuItem
            {
                Header = header,
                IsEnabled = vm.IsEnabled,
                Command = vm.Command,
                CommandParameter = vm.CommandParameter
            };

            if (!string.IsNullOrEmpty(vm.ToolTip))
            {
                menuItem.ToolTip = vm.ToolTip;
                ToolTipService.SetShowOnDisabled(menuItem, true);
            }

            if (itemStyle != null)
                menuItem.Style = itemStyle;

            contextMenu.Items.Add(menuItem);
        }

        private MenuItem BuildVendorFlyout(
            VendorWrapper vendor,
            PackageSource vendorSource,
            List<ProductTreeContextMenuItemViewModel> vendorItems,
            Style? itemStyle)
        {
            var vendorIcon = new MenuItem { Header = $"Vendor: {vendor.Name}" };
            if (TryFindResource("Icon_vendor_Style") is Style iconStyle)
                vendorIcon.Icon = new Image { Width = 16, Height = 16, Style = iconStyle };

            foreach (var vm in vendorItems)
            {
                var wrapped = CreateMenuItemFromViewModel(vm, itemStyle, cloneIcon: true);
                if (wrapped is System.Windows.Controls.MenuItem vendorMi && vendorMi.Command != null)
                {
                    var originalCommand = vendorMi.Command;
                    // When the item is clicked, ContextMenuItems holds the product's items again.
                    // The wrapper therefore reruns the callback for the vendor before executing
                    // the captured original command.
                    vendorMi.Command = new DelegateCommand(() =>
                    {
                        this.BuildContextMenuCallback?.Invoke(vendor, false, vendorSource);
                        originalCommand.Execute(vendorMi.CommandParameter);
                    });
                }
                vendorIcon.Items.Add(wrapped);
            }
            return vendorIcon;
        }
        #endregion

        #region Expander Panel Handlers

        private void GroupExpandButton_Click(object sender, RoutedEventArgs e)
        {
            if (sender is Button btn && btn.Tag is ProductGroupViewModel group)
            {
                bool expanding = !group.IsExpanded;
                // Auto-collapse whatever group was expanded before so the panel never pushes
                // a second card's layout around (and the user doesn't end up with two rows
                // of variants visible at once).
                if (expanding) CollapseAllExpandedGroups(except: group);
                group.IsExpanded = expanding;
            }
            e.Handled = true;
        }

        /// <summary>
        /// Only groups on the current page are visited; groups on other pages keep their expanded
        /// state.
        /// </summary>
        private void CollapseAllExpandedGroups(ProductGroupViewModel? except = null)
        {
            var vm = this.DataContext as ProductGridBindingViewModel;
            if (vm?.PagedProducts == null) return;
            foreach (var item in vm.PagedProducts)
            {
                if (item is ProductGroupViewModel g && !ReferenceEquals(g, except) && g.IsExpanded)
                    g.IsExpanded = false;
            }
        }

        private void DepsButton_Click(object sender, RoutedEventArgs e)
        {
            if (sender is Button btn && btn.Tag is ProductGroupViewModel group)
            {
                bool opening = !group.IsDepsOpen;
                if (opening) group.IsConfigsOpen = false; // mutual exclusion
                group.IsDepsOpen = opening;
            }
            e.Handled = true;
        }

        private void ConfigsButton_Click(object sender, RoutedEventArgs e)
        {
            if (sender is Button btn && btn.Tag is ProductGroupViewModel group)
            {
                bool opening = !group.IsConfigsOpen;
                if (opening) group.IsDepsOpen = false; // mutual exclusion
                group.IsConfigsOpen = opening;
            }
            e.Handled = true;
        }

        private void FlyoutPopup_Opened(object? sender, EventArgs e)
        {
            // Move focus into the popup so Escape and keyboard nav work while it is open.
            if (sender is Popup popup && popup.Child is { } child)
            {
                // Deferred at Input priority so it runs after the Opened event has returned.
                Dispatcher.BeginInvoke(
                    System.Windows.Threading.DispatcherPriority.Input,
                    new Action(() => child.MoveFocus(new System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.First))));
            }
        }

        private void FlyoutPopup_Closed(object? sender, EventArgs e)
        {
            // Return focus to the card's ContentPresenter (which has Focusable=True) so
            // UserControl_PreviewKeyDown's cardFocused check still works after the popup
            // closes. Deferred to let any click event finish propagating first.
            if (sender is Popup popup && popup.PlacementTarget is { } target)
            {
                var container = FindAncestorContentPresenter(target);
                if (container != null)
                {
                    Dispatcher.BeginInvoke(
                        System.Windows.Threading.DispatcherPriority.Input,
                        new Action(() => container.Focus()));
                }
            }
        }

        private static System.Windows.Controls.ContentPresenter? FindAncestorContentPresenter(DependencyObject element)
        {
            for (DependencyObject? current = element; current != null; current = VisualTreeHelper.GetParent(current))
            {
                if (current is System.Windows.Controls.ContentPresenter cp && cp.Focusable)
                    return cp;
                // VisualTreeHelper.GetParent throws for anything that is not a Visual or Visual3D,
                // so the walk stops at the first content element.
                if (current is not System.Windows.Media.Visual && current is not System.Windows.Media.Media3D.Visual3D)
                    break;
            }
            return null;
        }

        #endregion
    }
}
