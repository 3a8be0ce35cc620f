using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View.Settings.Advanced
{
    /// <summary>
    /// Sets whether and how the Config API answers other machines.
    /// </summary>
    public partial class ConfigApiExternalAccessWindow : BaseWindow
    {
        public ConfigApiExternalAccessWindow()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
