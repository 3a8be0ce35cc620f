/*
 * Code-behind for a wizard tab user control that only loads its XAML content.
 */
using System.Windows.Controls;

namespace CalteVan.View.ConfigurationWizard
{
    public partial class ConfigurationWizardAppExperienceTab : UserControl
    {
        public ConfigurationWizardAppExperienceTab()
        {
            InitializeComponent();
        }
    }
}
