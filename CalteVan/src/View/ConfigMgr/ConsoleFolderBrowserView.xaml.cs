/*
 * Window built on BaseWindow that loads its markup and passes header presses to the base
 * SafeDragMove helper to move the window.
 */
using CalteVan.UIResources;
using CalteVan.ViewModel.ConfigMgr;
using System.Windows.Input;

namespace CalteVan.View.ConfigMgr
{
    public partial class ConsoleFolderBrowserView : BaseWindow
    {
        public ConsoleFolderBrowserView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e) => SafeDragMove(e);
    }
}
