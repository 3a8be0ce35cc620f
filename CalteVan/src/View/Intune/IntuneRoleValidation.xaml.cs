using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View.Intune
{
    /// <summary>
    /// Shows which permissions the app registration of a tenant has and lacks.
    /// </summary>
    public partial class IntuneRoleValidation : BaseWindow
    {
        public IntuneRoleValidation()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
