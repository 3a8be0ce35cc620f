/*
 * Code-behind for a user control that exposes two bindable object slots, TopView and BottomView,
 * as dependency properties so markup and bindings can place content in each, and that reports
 * itself to UI Automation through a PaneAutomationPeer.
 */
using CalteVan.Controls;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;

namespace CalteVan.View
{
    /// <summary>
    /// Interaction logic for AlertsTabView.xaml
    /// </summary>
    public partial class AlertsTabView : UserControl
    {
        /// <summary>
        /// Registered without metadata, so the default value is null and no change callback runs.
        /// </summary>
        public static readonly DependencyProperty TopViewProperty =
            DependencyProperty.Register("TopView", typeof(object), typeof(AlertsTabView));

        public static readonly DependencyProperty BottomViewProperty =
            DependencyProperty.Register("BottomView", typeof(object), typeof(AlertsTabView));

        public AlertsTabView() => InitializeComponent();

        public object TopView { get => GetValue(TopViewProperty); set => SetValue(TopViewProperty, value); }
        public object BottomView { get => GetValue(BottomViewProperty); set => SetValue(BottomViewProperty, value); }

        protected override AutomationPeer OnCreateAutomationPeer() => new PaneAutomationPeer(this);
    }
}
