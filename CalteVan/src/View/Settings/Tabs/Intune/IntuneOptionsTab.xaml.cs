/*
 * Options tab that loads its view model whenever one is assigned and, after the restore button is
 * clicked, moves focus to the authentication URL box.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using CalteVan.Controls;
using CalteVan.ViewModel.Intune;

namespace CalteVan.View.Settings.Tabs.Intune
{
    public partial class IntuneOptionsTab : UserControl
    {
        public IntuneOptionsTab()
        {
            this.InitializeComponent();
            this.DataContextChanged += OnDataContextChanged;
        }

        /// <summary>
        /// Runs for every DataContext change; values that are not an IntuneOptionsViewModel,
        /// including null, trigger no load.
        /// </summary>
        private async void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (e.NewValue is IntuneOptionsViewModel viewModel)
            {
                await viewModel.LoadAsync();
            }
        }

        private void RestoreAuthUrlButton_Click(object sender, RoutedEventArgs e)
        {
            // Focus is posted at Input priority so it runs after the current click handling
            // finishes rather than inside it.
            this.Dispatcher.BeginInvoke(
                DispatcherPriority.Input,
                new System.Action(() =>
                {
                    AuthenticationUrlTextBox?.Focus();
                }));
        }

        protected override System.Windows.Automation.Peers.AutomationPeer OnCreateAutomationPeer()
        {
            return new PaneAutomationPeer(this);
        }
    }
}
