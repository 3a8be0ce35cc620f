using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using CalteVan.Controls;
using CalteVan.ViewModel.ProductTree;

namespace CalteVan.View.Controls
{
    /// <summary>
    /// Shared Advanced Filters control used by Catalog and My Products panes.
    /// </summary>
    public partial class AdvancedFilterPane : UserControl
    {
        public AdvancedFilterPane()
        {
            InitializeComponent();
        }

        protected override AutomationPeer OnCreateAutomationPeer()
        {
            return new PaneAutomationPeer(this);
        }

        /// <summary>
        /// Null when the DataContext is missing or of another type.
        /// </summary>
        public AdvancedFilterPaneViewModel ViewModel => DataContext as AdvancedFilterPaneViewModel;

        private void PresetComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Try to read the selected preset's name from the typed item
            string selectedValue = (PresetComboBox.SelectedItem as AdvancedFilterPaneViewModel.FilterPresetItem)?.Name;

            // Apply the saved filter configuration
            if (ViewModel == null)
                return;

            // Handle NULL or placeholder selection safely
            if (string.IsNullOrEmpty(selectedValue) || selectedValue == "- select a preset -")
            {
                ViewModel.SelectedSavedFilter = "- select a preset -";
                return;
            }

            // Preset selected
            ViewModel.SelectedSavedFilter = selectedValue;
        }
    }
}
