/*
 * Code-behind for a drawer control that exposes a bindable FilterCommand and supplies a
 * PaneAutomationPeer for UI Automation.
 */
using System.Windows;
using System.Windows.Input;
using CalteVan.Controls;

namespace CalteVan.View.Controls
{
    public partial class ProductStatsDrawerControl
    {
        /// <summary>
        /// The default value is null, so FilterCommand stays null until a binding or a setter
        /// supplies a command.
        /// </summary>
        public static readonly DependencyProperty FilterCommandProperty =
            DependencyProperty.Register(
                nameof(FilterCommand),
                typeof(ICommand),
                typeof(ProductStatsDrawerControl),
                new PropertyMetadata(null));

        public ICommand FilterCommand
        {
            get => (ICommand)GetValue(FilterCommandProperty);
            set => SetValue(FilterCommandProperty, value);
        }

        public ProductStatsDrawerControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Replaces the default automation peer, so accessibility tools see this control through
        /// PaneAutomationPeer.
        /// </summary>
        protected override System.Windows.Automation.Peers.AutomationPeer OnCreateAutomationPeer()
                => new PaneAutomationPeer(this);
    }
}
