/*
 * Code-behind for the certificate options window: the constructor loads the XAML-defined content,
 * and a header mouse-down handler lets the user move the window.
 */
namespace CalteVan.View.Certificates
{
    using CalteVan.UIResources;
    using CalteVan.ViewModel.Certificates;
    using System.Windows;
    using System.Windows.Input;

    /// <summary>
    /// Interaction logic for CertificateOptionsView.xaml.
    /// </summary>
    public partial class CertificateOptionsView : BaseWindow
    {
        public CertificateOptionsView()
        {
            this.InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Hands the event to the inherited BaseWindow helper instead of calling DragMove
            // directly.
            this.SafeDragMove(e);
        }
    }
}
