using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using CalteVan.ViewModel.Settings.Tabs;
using CalteVan.Wrapper;

namespace CalteVan.View.Controls
{
    public partial class BoundProductGridViewControl
    {
        #region paging
        /// <summary>
        /// Next clicks run before Previous clicks, each as a separate view-model call. For example,
        /// 3 Next and 1 Previous pending give three GoToNextPage calls and then one
        /// GoToPreviousPage.
        /// </summary>
        private void NavigationDebounceTimer_Tick(object? sender, EventArgs e)
        {
            // Stopped first so a burst is applied only once.
            _navigationDebounceTimer.Stop();

            var viewModel = DataContext as ProductGridBindingViewModel;
            if (viewModel == null) return;

            // Execute all pending navigation clicks as a single operation
            for (int i = 0; i < _pendingNextClicks; i++)
            {
                viewModel.GoToNextPage();
            }
            for (int i = 0; i < _pendingPreviousClicks; i++)
            {
                viewModel.GoToPreviousPage();
            }

            // Reset pending counts
            _pendingNextClicks = 0;
            // The loops and the reset run on the dispatcher thread, so no click handler can run
            // between them and a click cannot be lost.
            _pendingPreviousClicks = 0;
        }

        private void FirstPageButton_Click(object sender, RoutedEventArgs e)
        {
            var viewModel = DataContext as ProductGridBindingViewModel;
            if (viewModel != null)
            {
                // Clear any pending navigation so it doesn't run after the jump
                _pendingNextClicks = 0;
                _pendingPreviousClicks = 0;
                _navigationDebounceTimer.Stop();

                viewModel.GoToFirstPage();
            }
        }

        private void PreviousPageButton_Click(object sender, RoutedEventArgs e)
        {
            // Stop followed by Start restarts the 100 ms window, so the tick waits until the
            // clicks pause.
            _pendingPreviousClicks++;
            _navigationDebounceTimer.Stop();
            _navigationDebounceTimer.Start();
        }

        private void NextPageButton_Click(object sender, RoutedEventArgs e)
        {
            _pendingNextClicks++;
            _navigationDebounceTimer.Stop();
            _navigationDebounceTimer.Start();
        }

        private void LastPageButton_Click(object sender, RoutedEventArgs e)
        {
            var viewModel = DataContext as ProductGridBindingViewModel;
            if (viewModel != null)
            {
                // Clear any pending navigation so it doesn't run after the jump
                _pendingNextClicks = 0;
                _pendingPreviousClicks = 0;
                _navigationDebounceTimer.Stop();

                viewModel.GoToLastPage();
            }
        }

        /// <summary>
        /// Uses the same direction mapping as GridContainer_MouseWheel, one page per event.
        /// </summary>
        private void PageSlider_MouseWheel(object sender, MouseWheelEventArgs e)
        {
            var viewModel = DataContext as ProductGridBindingViewModel;
            if (viewModel == null) return;

            if (e.Delta < 0 && viewModel.CanGoToNextPage)
            {
                viewModel.GoToNextPage();
            }
            else if (e.Delta > 0 && viewModel.CanGoToPreviousPage)
            {
                viewModel.GoToPreviousPage();
            }

            e.Handled = true;
        }

        private void GridContainer_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Skip while sizes are zero to avoid dead recalcs during tab hide/show transitions.
            if (e.NewSize.Width > 0.0 && e.NewSize.Height > 0.0)
            {
                // Restarting the timer on every change defers the recalculation until resizing
                // pauses for 150 ms.
                _sizeChangedDebounceTimer.Stop();
                _sizeChangedDebounceTimer.Start();
            }
        }

        private void SizeChangedDebounceTimer_Tick(object? sender, EventArgs e)
        {
            _sizeChangedDebounceTimer.Stop();

            if (DataContext is not ProductGridBindingViewModel viewModel) return;
            if (GridContainer is null) return;

            double actualHeight = GridContainer.ActualHeight;
            double actualWidth = GridContainer.ActualWidth;
            // A collapse that happens between the size change and the tick leaves sizes of zero,
            // so nothing is recalculated.
            if (actualWidth <= 0 || actualHeight <= 0) return;

            // Same arguments as DeferRecalculateLayout; change both together.
            viewModel.UpdateItemsPerPageBasedOnSize(
                actualWidth, actualHeight,
                88, 6, 4,
                320, 260);
        }
        #endregion

        #region visual-tree helpers
        /// <summary>
        /// Enumerates all descendants of the given dependency object that match T, in pre-order.
        /// </summary>
        private static IEnumerable<T> FindVisualChildren<T>(DependencyObject? depObj) where T : DependencyObject
        {
            // A null root yields nothing.
            if (depObj == null) yield break;
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(depObj); i++)
            {
                var child = VisualTreeHelper.GetChild(depObj, i);
                if (child is T match) yield return match;
                // The recursion visits every descendant. UserControl_PreviewMouseDown walks the
                // whole filter pane this way on every mouse press.
                foreach (var descendant in FindVisualChildren<T>(child))
                    yield return descendant;
            }
        }

        /// <summary>
        /// Walks up from the given element (visual parents, or logical parents for content
        /// elements) and returns the first element of type T, including the element itself.
        /// </summary>
        private static T? FindAncestorOrSelf<T>(DependencyObject? obj) where T : DependencyObject
        {
            while (obj != null)
            {
                if (obj is T match)
                    return match;

                // Content elements such as Hyperlink or Run have no visual parent, so their
                // logical Parent is followed instead. Anything else ends the walk with null.
                if (obj is Visual || obj is System.Windows.Media.Media3D.Visual3D)
                    obj = VisualTreeHelper.GetParent(obj);
                else if (obj is FrameworkContentElement contentElement)
                    obj = contentElement.Parent;
                else
                    break;
            }
            return null;
        }
        #endregion

        #region focus-routing helpers
        /// <summary>
        /// True when keyboard focus sits anywhere inside the Advanced Filter Pane.
        /// Used to suppress the catalog's document-level PreviewTextInput /
        /// PreviewKeyDown handlers, which would otherwise hijack keystrokes aimed
        /// at filter-pane TextBoxes, comboboxes, and the expand button.
        /// </summary>
        private bool IsFocusWithinAdvancedFilterPane()
        {
            if (AdvancedFilterPane == null) return false;
            var focused = Keyboard.FocusedElement as DependencyObject;
            // Returns false when nothing has keyboard focus or the pane does not exist.
            return focused != null && FindAncestorOrSelf<AdvancedFilterPane>(focused) != null;
        }

        /// <summary>
        /// True when keyboard focus is currently inside the hosted ProductCardItemsControl.
        /// Lets arrow keys and Space/Return defer to the focused card instead of flipping
        /// pages — matches WPF's native UniformGrid focus-nav.
        /// </summary>
        private bool IsFocusOnProductCard()
        {
            var focused = Keyboard.FocusedElement as DependencyObject;
            if (focused == null || ProductGrid == null) return false;

            // A focused content element such as a Hyperlink is not a Visual, so the walk stops at
            // once and returns false.
            for (DependencyObject? current = focused; current != null; current = VisualTreeHelper.GetParent(current))
            {
                if (ReferenceEquals(current, ProductGrid)) return true;
                if (current is not System.Windows.Media.Visual && current is not System.Windows.Media.Media3D.Visual3D)
                    break; // non-visual parent — can't walk further through the visual tree
            }
            return false;
        }

        /// <summary>
        /// Toggles the card currently holding keyboard focus: flips the selection of the
        /// focused element's ProductGroupViewModel or ProductWrapper.
        /// </summary>
        private void ToggleFocusedCardSelection()
        {
            if (Keyboard.FocusedElement is not FrameworkElement focused) return;

            if (focused.DataContext is ProductGroupViewModel group)
            {
                // A null IsAnySelected counts as unselected and becomes true.
                group.IsAnySelected = !(group.IsAnySelected ?? false);
                return;
            }
            if (focused.DataContext is ProductWrapper product)
            {
                // A null Selected counts as unselected and becomes true.
                product.Selected = !(product.Selected ?? false);
            }
        }

        private static bool IsFocusOnInteractiveChild()
        {
            var focused = Keyboard.FocusedElement as DependencyObject;
            // Only the focused element itself is tested, not its ancestors.
            return focused is ButtonBase || focused is System.Windows.Documents.Hyperlink;
        }
        #endregion
    }
}
