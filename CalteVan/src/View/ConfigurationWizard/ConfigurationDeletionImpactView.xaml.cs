/*
 * Code-behind for a BaseWindow dialog that loads its XAML and lets the user drag the window by its
 * header.
 */
using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View.ConfigurationWizard
{
    public partial class ConfigurationDeletionImpactView : BaseWindow
    {
        public ConfigurationDeletionImpactView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
