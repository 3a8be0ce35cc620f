using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    /// <summary>
    /// Takes the host, port, certificate and proxy of a remote publishing service.
    /// </summary>
    public partial class RemoteServiceConnectionWindow : BaseWindow
    {
        public RemoteServiceConnectionWindow()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
