/*
 * Tab that loads its XAML and reports itself to UI automation through a PaneAutomationPeer instead
 * of the default peer.
 */
using System.Windows.Controls;

namespace CalteVan.View.Settings.Tabs.ConfigMgr
{
    public partial class BaseInstallOptionsTab : UserControl
    {
        public BaseInstallOptionsTab()
        {
            this.InitializeComponent();
        }

        protected override System.Windows.Automation.Peers.AutomationPeer OnCreateAutomationPeer()
        {
            return new CalteVan.Controls.PaneAutomationPeer(this);
        }
    }
}
