/*
 * Code-behind for the synchronization configuration view: it loads the view's XAML markup and
 * supplies a PaneAutomationPeer for UI automation.
 */
using System.Windows;
using System.Windows.Controls;
using CalteVan.Controls;

namespace CalteVan.View
{
    /// <summary>View for synchronization configuration.</summary>
    public partial class SyncConfigurationView : UserControl
    {
        public SyncConfigurationView()
        {
            InitializeComponent();
        }

        protected override System.Windows.Automation.Peers.AutomationPeer OnCreateAutomationPeer()
        {
            return new PaneAutomationPeer(this);
        }
    }
}
