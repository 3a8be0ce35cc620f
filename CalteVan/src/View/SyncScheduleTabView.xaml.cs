/*
 * Code-behind for a user control that loads its markup and reports itself to UI Automation through
 * a PaneAutomationPeer instead of the default peer.
 */
using CalteVan.Controls;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;

namespace CalteVan.View
{
    /// <summary>
    /// Interaction logic for SyncScheduleTabView.xaml
    /// </summary>
    public partial class SyncScheduleView : UserControl
    {
        public SyncScheduleView()
        {
            InitializeComponent();
        }

        protected override AutomationPeer OnCreateAutomationPeer() => new PaneAutomationPeer(this);
    }
}
