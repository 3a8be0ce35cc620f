using CalteVan.UIResources;
using CalteVan.ViewModel.ConfigMgr;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace CalteVan.View.ConfigMgr
{
    /// <summary>
    /// View that lists ConfigMgr applications.
    ///
    /// The view uses the shared <see cref="BaseWindow"/> chrome with its own title bar
    /// for drag-to-move and minimize/maximize/close. Closing the window cancels any
    /// ongoing operations of the view model.
    /// </summary>
    public partial class ConfigMgrAppManagerView : BaseWindow
    {
        /// <summary>
        /// Closing through any path first cancels the view model's running operations.
        /// </summary>
        public ConfigMgrAppManagerView()
        {
            InitializeComponent();

            // Keeps the maximize button tooltip in line with the state, including changes made by
            // double-click or the system.
            StateChanged += (s, e) => UpdateMaximizeButtonContent();

            // Subscribe in Loaded so the DataContext assigned before showing
            // the window is already wired up.
            Loaded += (s, e) =>
            {
                // A DataContext set after Loaded is not subscribed, and one replaced later stays
                // subscribed until close.
                if (DataContext is ConfigMgrAppManagerViewModel vm)
                    vm.RequestClose += OnViewModelRequestClose;
            };
        }

        private void OnViewModelRequestClose(object sender, EventArgs e)
        {
            // Cancels before Close; OnClosing cancels again, so CancelOngoingOperations is called
            // twice on this path.
            CancelLoadIfNeeded();
            Close();
        }

        /// <summary>
        /// Also covers closing by Alt+F4 or the taskbar, which bypass the buttons.
        /// </summary>
        protected override void OnClosing(CancelEventArgs e)
        {
            CancelLoadIfNeeded();
            base.OnClosing(e);
        }

        protected override void OnClosed(EventArgs e)
        {
            // Unsubscribes so the view model does not hold the closed window through RequestClose.
            if (DataContext is ConfigMgrAppManagerViewModel vm)
                vm.RequestClose -= OnViewModelRequestClose;
            base.OnClosed(e);
        }

        // ------------------------------------------------------- chrome events --

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Double-click on the title bar toggles maximize. Single click drags.
            if (e.ClickCount == 2)
                ToggleMaximize();
            else
                SafeDragMove(e);
        }

        private void MinimizeButton_Click(object sender, RoutedEventArgs e)
        {
            WindowState = WindowState.Minimized;
        }

        private void MaximizeButton_Click(object sender, RoutedEventArgs e)
        {
            ToggleMaximize();
        }

        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            CancelLoadIfNeeded();
            Close();
        }

        private void CancelLoadIfNeeded()
        {
            if (DataContext is ConfigMgrAppManagerViewModel vm)
                vm.CancelOngoingOperations();
        }

        private void ToggleMaximize()
        {
            WindowState = WindowState == WindowState.Maximized
                ? WindowState.Normal
                : WindowState.Maximized;
        }

        private void UpdateMaximizeButtonContent()
        {
            // Null check covers StateChanged firing before the named button exists.
            if (MaximizeButton != null)
                MaximizeButton.ToolTip = WindowState == WindowState.Maximized ? "Restore Down" : "Maximize";
        }

        private void DataGrid_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            // Re-raise the wheel as a bubbling MouseWheel event so an enclosing
            // ScrollViewer receives the scroll rather than the DataGrid swallowing it.
            e.Handled = true;
            // Delta is copied unchanged; Source set to the grid lets handlers tell where the wheel
            // came from.
            var forwarded = new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
            {
                RoutedEvent = UIElement.MouseWheelEvent,
                Source = sender,
            };
            ((UIElement)sender).RaiseEvent(forwarded);
        }
    }
}
