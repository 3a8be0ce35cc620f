using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View.Settings.General
{
    /// <summary>
    /// Takes a licence key and hands it to the service for validation.
    /// </summary>
    public partial class LicenseKeyWindow : BaseWindow
    {
        public LicenseKeyWindow()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
