using System.Windows;
using System.Windows.Automation.Peers;

namespace CalteVan.Controls
{
    /// <summary>
    /// Reports a settings page to UI automation (Narrator) as a pane named after its class, so a
    /// screen reader announces the page as one region.
    /// </summary>
    public class PaneAutomationPeer : FrameworkElementAutomationPeer
    {
        public PaneAutomationPeer(FrameworkElement owner) : base(owner)
        {
        }

        protected override AutomationControlType GetAutomationControlTypeCore() => AutomationControlType.Pane;

        protected override string GetClassNameCore() => Owner.GetType().Name;
    }
}
