/*
 * Scan settings tab that turns the view model's SQL validation on and loads data when it enters
 * the visual tree, and turns validation off when it leaves. Text boxes reached by Tab select their
 * whole text, and wheel input over a data grid is passed on to the containing elements.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using CalteVan.ViewModel.ConfigMgr;

namespace CalteVan.View.Settings.Tabs.ConfigMgr
{
    public partial class ConfigMgrScanTab : UserControl
    {
        public ConfigMgrScanTab()
        {
            this.InitializeComponent();
            this.Loaded += OnLoaded;
            this.Unloaded += OnUnloaded;
        }

        /// <summary>
        /// Loaded can fire again each time the tab is shown, so validation is re-enabled and
        /// LoadAsync runs again on every showing.
        /// </summary>
        private async void OnLoaded(object sender, RoutedEventArgs e)
        {
            if (this.DataContext is ConfigMgrBaseScanTabViewModel vm)
            {
                vm.SetSqlValidationActive(true);
                await vm.LoadAsync();
            }
        }

        private void OnUnloaded(object sender, RoutedEventArgs e)
        {
            if (this.DataContext is ConfigMgrBaseScanTabViewModel vm)
            {
                vm.SetSqlValidationActive(false);
            }
        }

        /// <summary>
        /// Text is selected only when focus arrived while Tab is held, so a mouse click keeps its
        /// caret position.
        /// </summary>
        private void TextBox_KeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            if (e.KeyboardDevice.IsKeyDown(Key.Tab))
            {
                var box = (TextBox)sender;
                box.SelectAll();
            }
        }

        protected override System.Windows.Automation.Peers.AutomationPeer OnCreateAutomationPeer()
        {
            return new CalteVan.Controls.PaneAutomationPeer(this);
        }

        /// <summary>
        /// The grid stops its own scrolling and re-raises the wheel as a bubbling MouseWheel event,
        /// letting an outer scroll container scroll.
        /// </summary>
        private void DataGrid_PreviewMouseWheel(object sender, System.Windows.Input.MouseWheelEventArgs e)
        {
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
