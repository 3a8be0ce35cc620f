/*
 * Code-behind for a product tab control that lets Enter toggle its publishing checkbox and
 * supplies a PaneAutomationPeer for UI Automation.
 */
using System.Windows.Controls;
using System.Windows.Input;
using CalteVan.Controls;

namespace CalteVan.View.Controls
{
    public partial class ProductTabContentControl
    {
        public ProductTabContentControl()
        {
            InitializeComponent();
        }

        // Handle pressing Enter on the checkbox to toggle it
        private void PublishingCheckBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                if (sender is CheckBox checkBox)
                {
                    // IsChecked is a bool?, and negating null gives null, so an indeterminate
                    // checkbox stays indeterminate.
                    checkBox.IsChecked = !checkBox.IsChecked;
                    // Marking the event handled stops Enter from reaching other handlers.
                    e.Handled = true;
                }
            }
        }

        protected override System.Windows.Automation.Peers.AutomationPeer OnCreateAutomationPeer()
                => new PaneAutomationPeer(this);
    }
}
