/*
 * Scan settings tab where text boxes reached by Tab select all their text and wheel input over a
 * data grid scrolls the containing elements instead.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace CalteVan.View.Settings.Tabs.Intune
{
    public partial class IntuneScanTab : UserControl
    {
        public IntuneScanTab()
        {
            this.InitializeComponent();
            this.DataContextChanged += OnDataContextChanged;
        }

        private void OnDataContextChanged(object sender, System.Windows.DependencyPropertyChangedEventArgs e)
        {
        }

        /// <summary>
        /// Selecting only when Tab is held means keyboard navigation replaces the whole value,
        /// while a mouse click keeps the caret where it lands.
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
        /// Marking the preview handled blocks the grid's own scroll viewer; the fresh MouseWheel
        /// event starts at the grid and bubbles to its ancestors.
        /// </summary>
        private void DataGrid_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            e.Handled = true;

            var eventArg = new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
            {
                RoutedEvent = UIElement.MouseWheelEvent,
                Source = sender
            };
            ((UIElement)sender).RaiseEvent(eventArg);
        }
    }
}
