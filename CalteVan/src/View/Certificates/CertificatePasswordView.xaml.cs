/*
 * Code-behind for the certificate password window, which loads its XAML content and routes header
 * presses into window dragging.
 */
namespace CalteVan.View.Certificates
{
    using CalteVan.UIResources;
    using System.Windows.Input;
    using System.Windows.Threading;

    /// <summary>
    /// Interaction logic for CertificatePasswordView.xaml.
    /// </summary>
    public partial class CertificatePasswordView : BaseWindow
    {
        public CertificatePasswordView()
        {
            this.InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Uses the shared BaseWindow drag helper, passing the event through unchanged.
            this.SafeDragMove(e);
        }
    }
}
