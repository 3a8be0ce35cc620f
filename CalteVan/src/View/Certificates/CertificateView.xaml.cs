/*
 * Code-behind for the certificate window, which builds its XAML content and lets the header drag
 * the window.
 */
namespace CalteVan.View.Certificates
{
    using System.Windows.Input;
    using CalteVan.UIResources;

    /// <summary>
    /// Interaction logic for CertificateView.xaml.
    /// </summary>
    public partial class CertificateView : BaseWindow
    {
        public CertificateView()
        {
            this.InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Delegates to the BaseWindow drag helper with the original event args.
            this.SafeDragMove(e);
        }
    }
}
