/*
 * Code-behind for a window that, once its content first renders, brings itself to the front,
 * awaits the view model's LoadAsync, then brings itself forward again and sets a flag so later
 * activations repeat that raise. Closing through the close button or any other way asks the view
 * model to cancel ongoing operations. Header clicks and the minimize and maximize buttons drive
 * WindowState, and the maximize button's tooltip follows each state change.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using CalteVan.ViewModel.Intune;

namespace CalteVan.View.Intune
{
    public partial class IntuneAppManagerView
    {
        /// <summary>
        /// Stays false until the startup load sequence ends, so OnActivated leaves raising the
        /// window to that sequence until then.
        /// </summary>
        private bool _initialLoadComplete = false;

        public IntuneAppManagerView()
        {
            this.InitializeComponent();
            this.StateChanged += (s, e) => this.UpdateMaximizeButtonContent();
            this.ContentRendered += OnContentRenderedAsync;
        }

        protected override void OnActivated(EventArgs e)
        {
            base.OnActivated(e);
            if (this._initialLoadComplete)
            {
                // Turning Topmost on and straight off lifts the window above others without
                // leaving it pinned on top.
                this.Topmost = true;
                this.Topmost = false;
            }
        }

        private async void OnContentRenderedAsync(object sender, EventArgs e)
        {
            // Unhooked first so the load sequence runs at most once for this window.
            this.ContentRendered -= OnContentRenderedAsync;

            // Initial visibility focus to ensure window is active before data starts loading
            await this.Dispatcher.InvokeAsync(() =>
            {
                this.Topmost = true;
                this.Topmost = false;
                this.Activate();
                this.Focus();
            }, System.Windows.Threading.DispatcherPriority.ApplicationIdle);

            // Without an IntuneAppManagerViewModel as DataContext nothing loads, but both focus
            // steps and the flag still run.
            if (this.DataContext is IntuneAppManagerViewModel vm)
            {
                try
                {
                    // Any exception from loading is discarded, so the window still ends up focused
                    // and marked as loaded.
                    await vm.LoadAsync();
                }
                catch { }
            }

            // Re-assert focus once data is loaded
            await this.Dispatcher.InvokeAsync(() =>
            {
                this.Topmost = true;
                this.Topmost = false;
                this.Activate();
                this.Focus();
            }, System.Windows.Threading.DispatcherPriority.ApplicationIdle);

            _initialLoadComplete = true;
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            this.CancelLoadIfNeeded();
            base.OnClosing(e);
        }

        private void Header_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // Only an exact double click toggles; a third click in a row has ClickCount 3 and goes
            // to the drag path.
            if (e.ClickCount == 2)
            {
                this.ToggleMaximize();
            }
            else
            {
                this.SafeDragMove(e);
            }
        }

        private void MinimizeButton_Click(object sender, RoutedEventArgs e) => this.WindowState = System.Windows.WindowState.Minimized;

        private void MaximizeButton_Click(object sender, RoutedEventArgs e) => this.ToggleMaximize();

        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            this.CancelLoadIfNeeded();
            this.Close();
        }

        private void CancelLoadIfNeeded()
        {
            if (this.DataContext is IntuneAppManagerViewModel vm)
            {
                vm.CancelOngoingOperations();
            }
        }

        private void ToggleMaximize()
        {
            this.WindowState = this.WindowState == System.Windows.WindowState.Maximized
                ? System.Windows.WindowState.Normal
                : System.Windows.WindowState.Maximized;
        }

        /// <summary>
        /// Only the tooltip is updated, and this runs on every StateChanged.
        /// </summary>
        private void UpdateMaximizeButtonContent()
        {
            if (this.MaximizeButton != null)
            {
                this.MaximizeButton.ToolTip = this.WindowState == System.Windows.WindowState.Maximized
                    ? "Restore Down"
                    : "Maximize";
            }
        }

        private void DataGrid_PreviewMouseWheel(object sender, System.Windows.Input.MouseWheelEventArgs e)
        {
            // Handling the preview keeps the grid's own scrolling from consuming the wheel; the
            // new MouseWheel event is raised on the grid itself and bubbles upward, so an
            // enclosing scroll container scrolls instead.
            e.Handled = true;
            var eventArg = new System.Windows.Input.MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
            {
                RoutedEvent = UIElement.MouseWheelEvent,
                Source = sender
            };
            ((UIElement)sender).RaiseEvent(eventArg);
        }
    }
}
