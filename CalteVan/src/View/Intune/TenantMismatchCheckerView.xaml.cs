using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View.Intune
{
    /// <summary>
    /// Lists the published apps whose tenant does not match the settings.
    /// </summary>
    public partial class TenantMismatchCheckerView : BaseWindow
    {
        public TenantMismatchCheckerView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
