/*
 * Code-behind for the SMS Provider connection window, which loads its XAML and drags on header
 * presses.
 */
namespace CalteVan.View.ConfigMgr
{
    using System.Windows.Input;
    using CalteVan.UIResources;

    public partial class SmsProviderConnectionView : BaseWindow
    {
        public SmsProviderConnectionView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Relies on the BaseWindow helper for dragging.
            SafeDragMove(e);
        }
    }
}
