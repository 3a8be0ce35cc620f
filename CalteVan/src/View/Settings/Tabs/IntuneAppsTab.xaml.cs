using System.Windows.Controls;

namespace CalteVan.View.Settings.Tabs
{
    /// <summary>
    /// The Intune apps product page.
    /// </summary>
    public partial class IntuneAppsTab : UserControl
    {
        public IntuneAppsTab()
        {
            InitializeComponent();
        }
    }
}
