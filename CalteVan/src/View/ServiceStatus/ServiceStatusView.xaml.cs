using System.Windows.Controls;

namespace CalteVan.View.ServiceStatus
{
    /// <summary>
    /// View for service status monitoring.
    /// </summary>
    public partial class ServiceStatusView : UserControl
    {
        public ServiceStatusView()
        {
            this.InitializeComponent();
        }
    }
}
