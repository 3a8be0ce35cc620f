using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    /// <summary>
    /// Lists the devices on which a scanned application was found.
    /// </summary>
    public partial class ManagedDeviceView : BaseWindow
    {
        public ManagedDeviceView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
