namespace CalteVan.View.Settings
{
    using System;
    using System.Windows;
    using System.Windows.Automation.Peers;
    using System.Windows.Controls;
    using System.Windows.Media.Effects;

    using CalteVan.Controls;
    using CalteVan.ViewModel;

    public partial class GeneralTab : UserControl
    {
        private bool _isInitialized = false;

        public GeneralTab()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Initialize the view once by letting the ViewModel load its data
        /// </summary>
        public async void InitializeView()
        {
            // Only a successful load sets the flag, so repeated calls after that do nothing.
            if (_isInitialized)
            {
                return;
            }

            // Let the ViewModel handle all the initialization logic
            if (this.DataContext is GeneralTabViewModel viewModel)
            {
                try
                {
                    await viewModel.InitializeAsync();
                    // Set after the await so a failed load leaves the view able to retry on the
                    // next call.
                    _isInitialized = true;
                }
                catch (Exception)
                {
                    // Don't mark as initialized so it can retry
                }
            }
        }

        protected override AutomationPeer OnCreateAutomationPeer()
        {
            // Exposes the tab to UI automation as a pane.
            return new PaneAutomationPeer(this);
        }
    }
}
